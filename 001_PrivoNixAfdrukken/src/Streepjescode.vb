Imports System.Globalization
Imports System.Text
Imports ZXing.OneD

''' <summary>
''' Een streepjescode uit een tekst: EAN-13 voor 12 of 13 cijfers (met een kloppend controlecijfer),
''' anders Code 128. Als patroon van modules (voor het scherm) of als SVG (voor de afdruk).
''' </summary>
Public NotInheritable Class Streepjescode

    ''' <summary>Kiest de soort en codeert de tekst.</summary>
    ''' <returns>De soort ("EAN-13" of "Code 128"), de leesbare tekst onder de balken en per module "1" (balk) of "0" (ruimte), zonder de witte marges. Een leeg patroon als de tekst niet te coderen is.</returns>
    Public Shared Function Kies(code As String) As (Soort As String, Tekst As String, Patroon As String)
        Dim tekst = If(code, "").Trim()
        If tekst = "" Then Return ("", "", "")
        If (tekst.Length = 12 OrElse tekst.Length = 13) AndAlso tekst.All(Function(c) c >= "0"c AndAlso c <= "9"c) Then
            Try
                Dim ean = New EAN13Writer().encode(tekst)
                ' Twaalf cijfers krijgen hun controlecijfer erbij, ook in de leesbare tekst.
                If tekst.Length = 12 Then tekst &= CStr((10 - tekst.Select(Function(c, i) (AscW(c) - 48) * If(i Mod 2 = 0, 1, 3)).Sum() Mod 10) Mod 10)
                Return ("EAN-13", tekst, Patroon(ean))
            Catch ex As ArgumentException
                ' Een fout controlecijfer: dan als gewone Code 128.
            End Try
        End If
        Try
            Return ("Code 128", tekst, Patroon(New Code128Writer().encode(tekst)))
        Catch ex As ArgumentException
            ' Tekens buiten ASCII of een te lange tekst.
            Return ("", tekst, "")
        End Try
    End Function

    Private Shared Function Patroon(modules As Boolean()) As String
        Return New String(modules.Select(Function(b) If(b, "1"c, "0"c)).ToArray())
    End Function

    ''' <summary>De streepjescode als SVG van <paramref name="breedte"/> × <paramref name="hoogte"/> mm, met de tekst eronder als <paramref name="metTekst"/>.</summary>
    ''' <returns>Een lege tekst als er niets te coderen is.</returns>
    Public Shared Function Svg(code As String, breedte As Double, hoogte As Double, metTekst As Boolean, kleur As String) As String
        Dim gekozen = Kies(code)
        If gekozen.Patroon = "" OrElse breedte <= 0 OrElse hoogte <= 0 Then Return ""
        ' Witte marge voor en na de balken, in modules: EAN-13 11 en 7, Code 128 10 en 10.
        Dim begin = If(gekozen.Soort = "EAN-13", 11, 10), staart = If(gekozen.Soort = "EAN-13", 7, 10)
        Dim moduleBreedte = breedte / (begin + gekozen.Patroon.Length + staart)
        ' Met tekst gaat 22 % van de hoogte naar de leesbare code onder de balken.
        Dim balk = If(metTekst, hoogte * 0.78, hoogte)
        Dim g = Function(d As Double) d.ToString("0.####", CultureInfo.InvariantCulture)
        Dim uit As New StringBuilder()
        uit.Append($"<svg xmlns=""http://www.w3.org/2000/svg"" width=""{g(breedte)}mm"" height=""{g(hoogte)}mm"" viewBox=""0 0 {g(breedte)} {g(hoogte)}"" shape-rendering=""crispEdges""><path fill=""{kleur}"" d=""")
        Dim k = 0
        While k < gekozen.Patroon.Length
            If gekozen.Patroon(k) = "1"c Then
                Dim m = k
                While m < gekozen.Patroon.Length AndAlso gekozen.Patroon(m) = "1"c
                    m += 1
                End While
                uit.Append($"M{g((begin + k) * moduleBreedte)} 0h{g((m - k) * moduleBreedte)}v{g(balk)}h-{g((m - k) * moduleBreedte)}z")
                k = m
            Else
                k += 1
            End If
        End While
        uit.Append(""" />")
        If metTekst Then
            uit.Append($"<text x=""{g(breedte / 2)}"" y=""{g(hoogte * 0.97)}"" font-size=""{g(hoogte * 0.22 * 0.8)}"" text-anchor=""middle"" font-family=""Consolas, 'Courier New', monospace"" fill=""{kleur}"">{Net.WebUtility.HtmlEncode(gekozen.Tekst)}</text>")
        End If
        uit.Append("</svg>")
        Return uit.ToString()
    End Function

End Class
