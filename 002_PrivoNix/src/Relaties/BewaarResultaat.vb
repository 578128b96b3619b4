Namespace Relaties
''' <summary>Resultaat van een opdracht om een relatie te bewaren.</summary>
Public Class BewaarResultaat

    ''' <summary>Id van de relatie.</summary>
    Public Property Id As Integer

    ''' <summary>Foutmelding.</summary>
    Public Property Fout As String = ""

    ''' <summary>Melding over fout voeren of bestaan van zoekresultaten.</summary>
    Public Property Melding As String = ""

End Class

End Namespace
