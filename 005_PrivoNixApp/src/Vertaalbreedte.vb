' Measures rendered text width in the Inter typeface and lists translation pairs whose translated
' text renders noticeably wider than their source, largest excess first.
Imports Avalonia.Media
Imports Avalonia.Media.TextFormatting

Public Module Vertaalbreedte
    Public Function Breedte(tekst As String, grootte As Double) As Double
        Using layout As New TextLayout(tekst, New Typeface("Inter", FontStyle.Normal, FontWeight.Normal, FontStretch.Normal),
                grootte, Brushes.Black)
            Breedte = layout.Width
        End Using
    End Function

    Public Function TeBreed(grootte As Double) As List(Of String)
        Dim r As New List(Of (verschil As Double, regel As String))
        For Each paar In Vertaling.AlleFrans()

            Dim bron = paar.Key
            ' A leading key part before "|" that is under 30 characters and contains no space is
            ' stripped, so only the displayed source text is measured.
            Dim prefix = bron.IndexOf("|"c)
            If prefix > 0 AndAlso prefix < 30 AndAlso Not bron.Substring(0, prefix).Contains(" "c) Then
                bron = bron.Substring(prefix + 1)

            End If
            Dim bw = Breedte(bron, grootte)
            Dim vw = Breedte(paar.Value, grootte)
            ' The tolerance is 5% for texts up to 60 characters and 15% beyond that, and at least
            ' 3 units overall. For example, a short source 100 wide flags translations above 105.
            Dim marge = If(bron.Length > 60, 1.15, 1.05)
            If vw > Math.Max(bw * marge, bw + 3) Then
                ' Math.Max(1, bw) keeps an empty source from dividing by zero.
                r.Add((vw - bw, $"{vw - bw,6:0} px  {vw / Math.Max(1, bw) * 100,4:0} %  {bron}  →  {paar.Value}"))

            End If
        Next
        Return (From t In r Order By t.verschil Descending Select t.regel).ToList()
    End Function
End Module
