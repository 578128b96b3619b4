' Holds one HubSpot message with its sender, recipients, text and attachments.
Namespace Relaties
Public Class HubspotBericht

    ''' <summary>De id van het bericht of de e-mail in Hubspot.</summary>
    Property ExternId As String = ""
    Property Tijd As Date
    Property Soort As String = ""
    Property Van As New HubspotAdres
    Property Aan As New List(Of HubspotAdres)
    Property Cc As New List(Of HubspotAdres)
    Property Onderwerp As String = ""
    Property Tekst As String = ""
    Property Volledig As String = ""
    Property Bijlagen As Integer

    Public ReadOnly Property IsIntern As Boolean
        Get
            ' Only the exact Soort values "Notitie" and "Commentaar" count as internal; any other
            ' kind, including empty, does not.
            Return Soort = "Notitie" OrElse Soort = "Commentaar"
        End Get
    End Property

End Class
End Namespace
