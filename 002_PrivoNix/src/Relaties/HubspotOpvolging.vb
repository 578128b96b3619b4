Namespace Relaties
''' <summary>
''' Follow-up status of one company. The dates stay Nothing until set, and OpenTaken starts at zero.
''' </summary>
Public Class HubspotOpvolging

    Property BedrijfId As String = ""
    Property BedrijfUrl As String = ""
    Property Eigenaar As String = ""
    ''' <summary>Einddatum van de eerstvolgende planned range van een willekeurige open taak</summary>
    Property VolgendeActie As Date?
    Property LaatsteContact As Date?
    Property OpenTaken As Integer
    Property Melding As String = ""

End Class
End Namespace
