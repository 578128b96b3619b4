Imports System.Globalization

Namespace Aankoop

    ''' <summary>
    ''' Berekent het volgende journaalnummer, afgeleid van het vorige.
    '''
    ''' Het getal in het nummer wordt opgehoogd met behoud van de voorloopnullen;
    ''' de tekst ervoor of erna blijft staan. Een leeg nummer krijgt het huidige
    ''' jaar gevolgd door 000001.
    ''' </summary>
    Friend Module Journaalnummer

        ''' <summary>
        ''' Parsing uses the fixed nl-BE culture rather than the thread culture, so decimal and
        ''' thousands separators in multi-character numeric checks follow Belgian Dutch conventions.
        ''' </summary>
        Private ReadOnly Belgisch As CultureInfo = CultureInfo.GetCultureInfo("nl-BE")

        Public Function Volgende(vorige As String,
                                 Optional nu As Date = Nothing) As String
            ' A Date parameter cannot default to Date.Now, so Nothing (Date.MinValue) stands for
            ' "no date given"; passing MinValue explicitly also falls back to Now.
            If nu = Nothing Then nu = Date.Now
            Dim oud$ = If(vorige, "")
            Dim lengte = oud.Length
            If IsNumeriek(oud) Then
                ' The whole string is one number, so it is incremented and padded to the old
                ' length, e.g. "0099" gives "0100"; a longer result such as "9999" to "10000"
                ' simply grows.
                Return Formatteer(Getal(oud) + 1, New String("0"c, lengte))
            End If
            If IsNumeriek(Links(oud, 1)) Then
                'Begint met getal, naast getal eventueel tekst
                'bv. 1/0001/2003
                Dim positie As Integer = 1
                ' Scans the leading digit run; positie ends one past the last leading digit, and
                ' the decrement then turns it into the run's length, e.g. "12/0001" gives 2 and
                ' returns "13/0001".
                Do While IsNumeriek(MidS(oud, positie, 1))
                    If positie >= lengte Then
                        Exit Do
                    Else
                        positie = positie + 1
                    End If
                Loop
                positie = positie - 1
                Return Formatteer(CLng(Getal(Links(oud, positie))) + 1, New String("0"c, Math.Max(positie, 0))) & oud.Substring(positie)
            End If
            ' Empty or whitespace-only input starts a new series: the four-digit year of nu
            ' followed by 000001.
            If oud.Trim() = "" Then
                Return nu.ToString("yyyy", CultureInfo.InvariantCulture) & "000001"
            End If
            'Eerste getal opzoeken
            Dim beginGetal As Integer = 1
            ' Finds the 1-based index of the first digit; after the decrement beginGetal is the
            ' length of the text prefix. With no digit at all it stops at the last character.
            Do Until IsNumeriek(MidS(oud, beginGetal, 1))
                If beginGetal >= lengte Then
                    Exit Do
                Else
                    beginGetal = beginGetal + 1
                End If
            Loop
            beginGetal = beginGetal - 1
            Dim fixed As String = Links(oud, beginGetal)
            ' The text ends in a non-digit: prefix, first digit run and trailing text.
            If Not IsNumeriek(oud.Substring(lengte - 1)) Then
                Dim ap As Integer = beginGetal
                Do While IsNumeriek(MidS(oud, ap + 1, 1))
                    ap = ap + 1
                Loop
                Dim cijfers As String = MidS(oud, beginGetal + 1, ap - beginGetal)
                If cijfers <> "" Then
                    Dim n As Long = CLng(Getal(cijfers)) + 1
                    ' The padding width depends on the prefix length: "ABC7X" gives n = 8,
                    ' lengtegetal = 2, and since 3 > 2 the result is "ABC8".
                    Dim lengtegetal As Integer = n.ToString(CultureInfo.InvariantCulture).Length + 1
                    If beginGetal > lengtegetal Then
                        Return fixed & Formatteer(n, "0")
                    Else
                        Return fixed & Formatteer(n, New String("0"c, Math.Max(lengtegetal - beginGetal, 0)))
                    End If
                Else
                    ' No digits were found, so a fresh year-based number is appended to the whole
                    ' text.
                    Return oud & nu.ToString("yyyy", CultureInfo.InvariantCulture) & "000001"
                End If
            Else
                ' The text ends in a digit; only the first digit run is incremented, e.g.
                ' "F12/0005" gives "F13/0005".
                Dim eindgetal As Integer = beginGetal
                Do While IsNumeriek(MidS(oud, eindgetal + 1, 1))
                    eindgetal = eindgetal + 1
                Loop
                If eindgetal < lengte Then
                    Dim s$ = MidS(oud, beginGetal + 1, eindgetal - beginGetal)
                    Dim n As Long = CLng(Getal(s)) + 1
                    Return fixed & Formatteer(n, New String("0"c, s.Length)) & oud.Substring(eindgetal)
                Else
                    ' The first digit run reaches the end, so it keeps its width: "F0099" gives
                    ' "F0100".
                    Return fixed & Formatteer(Getal(oud.Substring(beginGetal)) + 1, New String("0"c, lengte - beginGetal))
                End If
            End If
        End Function

#Region "Helpers"

        Private Function IsNumeriek(s As String) As Boolean
            If String.IsNullOrEmpty(s) Then Return False
            ' Single characters use Char.IsDigit, so the character scans treat signs, separators
            ' and spaces as non-digits.
            If s.Length = 1 Then Return Char.IsDigit(s(0))
            Dim out As Double
            Return Double.TryParse(s, NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint Or NumberStyles.AllowThousands Or NumberStyles.AllowExponent, Belgisch, out)
        End Function

        Private Function Getal(s As String) As Decimal
            ' Decimal.Parse throws a FormatException if the text does not parse with these styles.
            Return Decimal.Parse(s.Trim(), NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint Or NumberStyles.AllowThousands Or NumberStyles.AllowExponent, Belgisch)
        End Function

        ''' <summary>Format(getal, sFormat) voor de gebruikte formaten (enkel nullen).</summary>
        Private Function Formatteer(n As Decimal, formaat As String) As String
            ' The number is rounded away from zero before formatting; a zero-only format sets a
            ' minimum width and never truncates.
            n = Math.Round(n, 0, MidpointRounding.AwayFromZero)
            If formaat <> "" Then Return n.ToString(formaat, CultureInfo.InvariantCulture)
            Return n.ToString("0", CultureInfo.InvariantCulture)
        End Function

        Private Function Links(s As String, n As Integer) As String
            ' Returns the whole string when it is shorter than n; n = 0 gives "".
            If s.Length <= n Then Return s
            Return s.Substring(0, n)
        End Function

        ''' <summary>1-indexed MID zoals in VB6/VBA.</summary>
        Private Function MidS(s As String, start As Integer, lengte As Integer) As String
            ' start is 1-based; a start past the end or a non-positive length gives "", and the
            ' length is clamped to the remaining characters.
            If start > s.Length OrElse lengte <= 0 Then Return ""
            Return s.Substring(start - 1, Math.Min(lengte, s.Length - start + 1))
        End Function

#End Region

    End Module

End Namespace
