' Provides shared calculation helpers for hour entries: the choice lists for validation and
' transport, finding the Monday of a week, cost and sales pricing rounded to four decimals, and
' time-range overlap checks.
Namespace Uren
Public NotInheritable Class UrenRegels
    Private Sub New()
    End Sub

    Public Shared ReadOnly Validaties As String() = {"", "Offerte", "Meerwerk", "Regie", "Garantie", "Onderhoud",
                                              "Niet productief"}

    Public Shared ReadOnly Vervoer As String() = {"", "Chauffeur met passagiers", "Passagier", "Eigen vervoer", "Geen",
                                           "Chauffeur zonder passagiers"}

    Public Shared Function Maandag(d As Date) As Date
        ' DayOfWeek puts Sunday at 0, so adding 6 modulo 7 maps Monday to 0 and Sunday to 6. This
        ' moves a Sunday back six days.
        Dim dagVanWeek As Integer = (d.DayOfWeek + 6) Mod 7
        Return d.Date.AddDays(-dagVanWeek)
    End Function

    ''' <summary>
    ''' For example, 20 with toeslag 10 and factorKost 50 gives 20 × 1.1 × 1.5 = 33.
    ''' </summary>
    Public Shared Function Kost(brutoloon As Double, toeslag As Double, factorKost As Double) As Double
        Return Math.Round(brutoloon * (1 + toeslag / 100) * (1 + factorKost / 100), 4)
    End Function

    Public Shared Function Verkoop(factureren As Boolean, validatie As Integer, verkoopprijs As Double, factorVerkoop As Double) As Double
        ' Non-billable lines and validatie values 1 and 2 yield zero sales.
        If Not factureren OrElse validatie = 1 OrElse validatie = 2 Then Return 0

        Return Math.Round(verkoopprijs * (1 + factorVerkoop / 100), 4)
    End Function

    Public Shared Function Overlapt(a1 As TimeSpan, a2 As TimeSpan, b1 As TimeSpan, b2 As TimeSpan) As Boolean
        ' Empty or reversed ranges never overlap. Ranges that only touch, where a2 equals b1, do
        ' not count either.
        If a2 <= a1 OrElse b2 <= b1 Then Return False

        Return a1 < b2 AndAlso b1 < a2
    End Function
End Class
End Namespace
