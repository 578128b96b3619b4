' Turns stock figures into one status text. The checks run in a fixed order, and only the first
' condition that matches is reported.
Namespace Voorraad
    Public Module VoorraadRegels
        Public Const ZonderBewegingMaanden As Integer = 12

        Public Function Toestand(aantal As Double, minimum As Double, maximum As Double, laatste As DateTime?) As String
            If aantal <= 0 Then Return "Geen voorraad"
            ' A minimum or maximum of 0 or less turns its check off. For example, aantal 3 with
            ' minimum 5 returns Onder minimum, however old the last movement is.
            If minimum > 0 AndAlso aantal < minimum Then Return "Onder minimum"
            If maximum > 0 AndAlso aantal > maximum Then Return "Boven maximum"
            ' A missing date counts as no movement. The 12 in the text is written out separately
            ' from the constant.
            If Not laatste.HasValue OrElse laatste.Value < DateTime.Today.AddMonths(-ZonderBewegingMaanden) Then Return "Geen beweging (12 mnd)"
            Return ""
        End Function
    End Module
End Namespace
