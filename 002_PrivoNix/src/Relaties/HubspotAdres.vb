' Pairs a name with an e-mail address for display.
Namespace Relaties
Public Class HubspotAdres

    Property Naam As String = ""
    Property Email As String = ""

    Overrides Function ToString() As String
        ' Shows the name alone when there is no e-mail, and the e-mail alone when the name is
        ' empty or matches it case-insensitively.
        If Email = "" Then
            Return Naam

        ElseIf Naam <> "" AndAlso Not Naam.Equals(Email, StringComparison.OrdinalIgnoreCase) Then
            Return String.Format("{0} <{1}>", Naam, Email)

        Else
            Return Email

        End If
    End Function

End Class
End Namespace
