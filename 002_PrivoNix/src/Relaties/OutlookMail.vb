' Holds one Outlook mail with its sender, recipients and text, reusing HubspotAdres for addresses
' and flagging outgoing mails.
Namespace Relaties
Public Class OutlookMail

    Property EntryId As String = ""
    Property GesprekId As String = ""
    Property Van As New HubspotAdres
    Property Aan As New List(Of HubspotAdres)
    Property Cc As New List(Of HubspotAdres)
    Property Onderwerp As String = ""
    Property Tekst As String = ""
    Property Tijd As Date
    Property Bijlagen As Integer

    Property IsUitgaand As Boolean

End Class
End Namespace
