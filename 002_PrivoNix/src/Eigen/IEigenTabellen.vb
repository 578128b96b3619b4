Namespace Eigen

''' <summary>Beheren van eigen tabellen en hun rijen.</summary>
Public Interface IEigenTabellen

    ''' <summary>Alle eigen tabellen.</summary>
    ''' <param name="ookInactief">True → ook de inactieve tabellen, false → enkel de actieve.</param>
    Function TabellenAsync(Optional ookInactief As Boolean = False, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of EigenTabel))

    ''' <summary>Eigen tabel bewaren.</summary>
    ''' <returns>De bewaarde tabel.</returns>
    Function BewaarTabelAsync(t As EigenTabel) As Task(Of EigenTabel)

    ''' <summary>Een eigen tabel en alle rijen ervan verwijderen.</summary>
    Function VerwijderTabelAsync(id As Integer) As Task

    ''' <summary>De rijen van een eigen tabel.</summary>
    ''' <param name="relatieId">Enkel elementen gekoppeld aan de relatie met dit nummer.</param>
    ''' <param name="max">Begrenst aantal rijen</param>
    Function RijenAsync(tabelId As Integer, Optional relatieId As Integer? = Nothing, Optional projectId As String = Nothing, Optional max As Integer = 5000, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of EigenRij))

    ''' <summary>Een eigen rij, met details.</summary>
    Function RijAsync(id As Long) As Task(Of EigenRij)

    ''' <summary>Rij bewaren.</summary>
    ''' <returns>De id van de rij.</returns>
    Function BewaarRijAsync(r As EigenRij) As Task(Of Long)

    ''' <summary>Een eigen rij verwijderen.</summary>
    Function VerwijderRijAsync(id As Long) As Task

    ''' <summary>Een eigen tabel als json-tekst exporteren.</summary>
    Function ExporteerAsync(tabelId As Integer) As Task(Of String)

    ''' <summary>Een eigen tabel uit een json-tekst aanmaken.</summary>
    Function ImporteerAsync(json As String) As Task(Of EigenTabel)

    ''' <summary>Of eigen views beschikbaar zijn op basis van de huidige systeeminstellingen.</summary>
    Function ViewsMogelijkAsync() As Task(Of Boolean)

End Interface

End Namespace
