Namespace Eigen

''' <summary>Knoppen van een eigen tabel.</summary>
Public Interface IEigenKnoppen

    ''' <summary>De knoppen van de eigen tabel.</summary>
    Function KnoppenAsync(Optional tabelId As Integer = 0) As Task(Of List(Of EigenKnop))

    ''' <summary>Knop bewaren.</summary>
    ''' <returns>De bewaarde knop.</returns>
    Function BewaarKnopAsync(k As EigenKnop) As Task(Of EigenKnop)

    ''' <summary>Een eigen knop verwijderen.</summary>
    Function VerwijderKnopAsync(id As Integer) As Task

    ''' <summary>Opeisen van de beurt om een dagelijkse knop uit te voeren.</summary>
    ''' <returns>True als de beurt werd opgeëist.</returns>
    Function DagOpeisenAsync(knopId As Integer, dag As Date) As Task(Of Boolean)

    ''' <summary>Opeisen van de beurt om een knop voor een rij en datum uit te voeren.</summary>
    ''' <returns>True als de beurt werd opgeëist.</returns>
    Function DatumOpeisenAsync(knopId As Integer, rijId As Long, datum As Date) As Task(Of Boolean)

    ''' <summary>De uitvoering van knoppen in het logboek noteren.</summary>
    Function LogAsync(regels As IEnumerable(Of KnopLogRegel)) As Task

    ''' <summary>Laatste uitvoeringen van de knoppen van een bepaalde tabel.</summary>
    Function LogboekAsync(tabelId As Integer, Optional maximum As Integer = 500) As Task(Of List(Of KnopLogRegel))

End Interface

End Namespace
