' Holds one HubSpot task and reports whether its due date has passed.
Namespace Relaties
Public Class HubspotTaak

    Property Id As String = ""
    Property Onderwerp As String = ""
    Property Soort As String = ""
    Property Vervaldag As Date?
    Property Eigenaar As String = ""
    Property Prioriteit As String = ""
    Property Inhoud As String = ""
    Property Klant As String = ""
    Property KlantRelatieId As Integer

    ReadOnly Property IsTeLaat As Boolean
        Get
            If Vervaldag.HasValue Then
                ' Compares dates only, so a task due today is not late; a task without a due date
                ' never is.
                Return Vervaldag.Value.Date < Date.Today
            Else
                Return False
            End If
        End Get
    End Property

End Class
End Namespace
