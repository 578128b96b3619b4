' Bundles a list of tasks with a URL and a message.
Namespace Relaties
Public Class HubspotTaken

    Property BedrijfUrl As String = ""
    Property Taken As New List(Of HubspotTaak)
    Property Melding As String = ""

End Class
End Namespace
