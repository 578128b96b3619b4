' Reads a supplier's order confirmation as plain text lines and compares it with the purchase
' order it answers. ZoekLijnen builds the confirmation's lines. For each order line it finds that
' line's codes in the text, then pulls quantity, price and delivery date out of the matching text
' line with the help of Plat, Datums and LeesGetal. Vergelijk pairs each order line with at most
' one confirmed line and decides which dates, quantities and prices may be taken over. Samenvat
' turns those rows and the change counts into a one-line summary.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports PrivoNix.Aankoop

Namespace Aankoop

    Partial Public Class SqlOrderkoppeling
        Implements PrivoNix.Aankoop.IOrderkoppeling

        ''' <summary>
        ''' Rebuilds b.Lijnen from scratch, so earlier results are discarded; an order line whose
        ''' codes occur in no text line gets no confirmed line at all.
        ''' </summary>
        Public Shared Sub ZoekLijnen(ByVal b As PrivoNix.Aankoop.Leveranciersbevestiging, ByVal regels As List(Of String), ByVal bon As PrivoNix.Aankoop.Bestelbon)
            b.Lijnen.Clear()
            For Each lijn As PrivoNix.Aankoop.BestelLijn In bon.Lijnen
                ' The search patterns are the supplier reference and the own code, and only those
                ' of at least three characters after trimming are kept, since shorter codes would
                ' match too much text.
                Dim patronen As List(Of String) = (New String() {lijn.RefLeverancier, lijn.Code}).
                        Select(Function(c) (If(c, "")).Trim()).Where(Function(c) c.Length >= 3).Distinct().ToList()
                If patronen.Count = 0 Then Continue For
                Dim bron As String = Nothing
                For Each r As String In regels
                    Dim platR = Plat(r)
                    ' Matching is on flattened text, so a code "AB-123" also finds "ab 123". The
                    ' length check stops a pattern made only of punctuation, which flattens to
                    ' empty, from matching every line. The first matching text line wins.
                    If patronen.Any(Function(c) Plat(c).Length > 0 AndAlso platR.Contains(Plat(c))) Then
                        bron = r : Exit For
                    End If
                Next
                If bron Is Nothing Then Continue For
                Dim overig As String = bron
                ' The codes are cut out of the line before numbers are read, so digits inside a
                ' code are not taken for a quantity or price.
                For Each c In patronen
                    overig = Regex.Replace(overig, Regex.Escape(c), " ", RegexOptions.IgnoreCase)
                Next
                Dim datumLijst As List(Of Date) = Datums(overig)
                ' The dates are removed as well, so their day, month and year do not show up as
                ' loose numbers.
                Dim tekst As String = DatumPatroon.Replace(overig, " ")
                Dim getallen As List(Of Double) =
                    GetalPatroon.Matches(tekst).Cast(Of Match)().Select(Function(m) LeesGetal(m.Value)).Where(Function(x) x.HasValue).Select(Function(x) x.Value).ToList()
                Dim v As New BevestigdeLijn With {
                    .LijnId = lijn.SeqNr.ToString(Inv),
                    .CodeLeverancier = lijn.RefLeverancier,
                    .CodeKoper = lijn.Code,
                    .Omschrijving = lijn.Omschrijving,
                    .Bron = bron.Trim()
                }
                ' The quantity is only confirmed, never read: it is set when the ordered amount
                ' appears literally among the numbers.
                If getallen.Any(Function(x) x = lijn.Besteld) Then v.Aantal = lijn.Besteld
                If Not lijn.Aankoopprijs = 0 AndAlso getallen.Any(Function(x) x = lijn.Aankoopprijs) Then
                    v.Prijs = lijn.Aankoopprijs
                Else
                    ' Without a literal price match, the price is guessed from numbers written
                    ' with a decimal comma. For example, "10,00" and "12,50" with 10 ordered leave
                    ' only 12.5, which becomes the price. If two or more candidates remain, the
                    ' price stays empty.
                    Dim prijzen As List(Of Double) = GetalPatroon.Matches(tekst).Cast(Of Match)().
                            Where(Function(m) m.Value.Contains(",")).
                            Select(Function(m) LeesGetal(m.Value)).
                            Where(Function(x) x.HasValue AndAlso x.Value > 0).
                            Select(Function(x) x.Value).ToList()
                    Dim aantal As Double = If(v.Aantal, lijn.Besteld)
                    Dim vergelijkbaar As List(Of Double) = prijzen.Where(Function(x) x <> aantal).ToList()
                    If lijn.Besteld <> 1 Then vergelijkbaar = vergelijkbaar.Where(Function(x) x <> lijn.Besteld).ToList()
                    If vergelijkbaar.Count = 1 Then v.Prijs = vergelijkbaar(0)
                End If
                ' Only dates on or after the confirmation's own date count, or on or after 60 days
                ' back when it has none, and the latest of those becomes the delivery date.
                Dim ref As Date = If(b.Datum, Date.Today.AddDays(-60))
                Dim kandidaten As List(Of Date) = datumLijst.Where(Function(d) d >= ref).ToList()
                If kandidaten.Count > 0 Then v.Leverdatum = kandidaten.Max()
                b.Lijnen.Add(v)
            Next
        End Sub

        ''' <summary>
        ''' Lowercases the text and keeps only a–z and 0–9, so accented letters are dropped as well.
        ''' </summary>
        Private Shared Function Plat(ByVal s As String) As String
            Return Regex.Replace((If(s, "")).ToLowerInvariant(), "[^a-z0-9]", "")
        End Function

        ''' <summary>
        ''' Reads groups 1, 2 and 3 of DatumPatroon as day, month and year. A two-digit year such as
        ''' 24 becomes 2024. Impossible dates, such as day 31 in month 2 or a year outside
        ''' 2000–2100, are skipped rather than thrown.
        ''' </summary>
        Private Shared Function Datums(ByVal s As String) As List(Of Date)
            Dim l As New List(Of Date)
            For Each m As Match In DatumPatroon.Matches(If(s, ""))
                Dim d As Integer = Integer.Parse(m.Groups(1).Value, Inv)
                Dim mo As Integer = Integer.Parse(m.Groups(2).Value, Inv)
                Dim j As Integer = Integer.Parse(m.Groups(3).Value, Inv)
                If j < 100 Then j += 2000
                ' The year is clamped before DaysInMonth because AndAlso evaluates that call
                ' before the year range check, and DaysInMonth throws for years outside 1–9999.
                If mo >= 1 AndAlso mo <= 12 AndAlso d >= 1 AndAlso d <= Date.DaysInMonth(Math.Max(1, Math.Min(9999, j)), mo) AndAlso j >= 2000 AndAlso j <= 2100 Then
                    l.Add(New Date(j, mo, d))
                End If
            Next
            Return l
        End Function

        ''' <summary>
        ''' Accepts both comma-decimal and invariant notation. "1.234,50" gives 1234.5. "1.234" and
        ''' "12.345.678" are read as thousand groups, giving 1234 and 12345678. "12.5" stays 12.5.
        ''' Empty or unparseable text returns Nothing.
        ''' </summary>
        Public Shared Function LeesGetal(ByVal s As String) As Double?
            Dim t As String = (If(s, "")).Trim().Replace(" ", "")
            If t = "" Then Return Nothing
            If t.Contains(",") Then
                t = t.Replace(".", "").Replace(",", ".")
            ElseIf Regex.IsMatch(t, "^-?\d{1,3}(\.\d{3})+$") Then
                t = t.Replace(".", "")
            End If
            Dim x As Double
            If Double.TryParse(t, NumberStyles.Float, Inv, x) Then Return x
            Return Nothing
        End Function

        ''' <summary>
        ''' Produces one row per order line, in order, whether or not the confirmation mentions that
        ''' line.
        ''' </summary>
        Public Shared Function Vergelijk(ByVal bon As PrivoNix.Aankoop.Bestelbon, ByVal b As PrivoNix.Aankoop.Leveranciersbevestiging) As List(Of PrivoNix.Aankoop.BevestigingRij)
            Dim rijen As New List(Of PrivoNix.Aankoop.BevestigingRij)
            Dim gebruikt As New HashSet(Of PrivoNix.Aankoop.BevestigdeLijn)
            For Each lijn As PrivoNix.Aankoop.BestelLijn In bon.Lijnen
                Dim nr As String = lijn.SeqNr.ToString(Inv)
                ' Looks for an unused confirmed line by sequence number first, then by supplier
                ' code, then by own code. The gebruikt set keeps a confirmed line from being
                ' paired twice, so a duplicate code falls through to its next copy.
                Dim l As PrivoNix.Aankoop.BevestigdeLijn = b.Lijnen.FirstOrDefault(Function(x) Not gebruikt.Contains(x) AndAlso x.LijnId = nr)
                If l Is Nothing AndAlso Not String.IsNullOrWhiteSpace(lijn.RefLeverancier) Then l = b.Lijnen.FirstOrDefault(Function(x) Not gebruikt.Contains(x) AndAlso x.CodeLeverancier = lijn.RefLeverancier)
                If l Is Nothing AndAlso Not String.IsNullOrWhiteSpace(lijn.Code) Then l = b.Lijnen.FirstOrDefault(Function(x) Not gebruikt.Contains(x) AndAlso x.CodeKoper = lijn.Code)
                If l IsNot Nothing Then gebruikt.Add(l)
                ' A row counts as refused when the whole confirmation is refused or when its
                ' matched line carries code "7".
                Dim r As New PrivoNix.Aankoop.BevestigingRij With {
                    .SeqNr = lijn.SeqNr,
                    .Code = lijn.Code,
                    .CodeLeverancier = lijn.RefLeverancier,
                    .Omschrijving = lijn.Omschrijving,
                    .Besteld = lijn.Besteld,
                    .Prijs = lijn.Aankoopprijs,
                    .Leverdatum = lijn.Leverdatum,
                    .KanWijzigen = lijn.KanWijzigen,
                    .Gevonden = (l IsNot Nothing),
                    .Geweigerd = (b.Antwoord = PrivoNix.Aankoop.Bevestigingsantwoord.Geweigerd) OrElse (l?.Code = "7"),
                    .Bevestigd = l?.Aantal,
                    .BevestigdePrijs = l?.Prijs,
                    .Bron = (If(l?.Bron, ""))
                }
                If Not r.Geweigerd Then
                    ' The matched line's own date is used first; otherwise the header delivery
                    ' date applies. The exception is an order line that was not found while the
                    ' confirmation does list lines, which gets no new date.
                    r.NieuweLeverdatum = If(l?.Leverdatum, If(Not r.Gevonden AndAlso b.Lijnen.Count <> 0, Nothing, b.Leverdatum))
                End If
                ' A date is only proposed when it differs from the current one; Nullable.Equals
                ' treats two empty values as equal.
                r.NeemDatum = r.NieuweLeverdatum.HasValue AndAlso Not Nullable.Equals(r.NieuweLeverdatum, r.Leverdatum)
                ' Quantity and price changes are only taken over for confirmations of type "UBL",
                ' on lines that may still change, and never on refused lines.
                r.NeemAantal = (b.Soort = "UBL") AndAlso r.KanWijzigen AndAlso r.AnderAantal AndAlso Not r.Geweigerd
                r.NeemPrijs = (b.Soort = "UBL") AndAlso r.KanWijzigen AndAlso r.AnderePrijs AndAlso Not r.Geweigerd
                rijen.Add(r)
            Next
            Return rijen
        End Function

        ''' <summary>
        ''' Joins the parts with " · ". For example, a plain confirmation with 5 rows, 1 of them
        ''' unmatched, and one changed date gives "Bevestigd · 4 van 5 lijnen in de bevestiging · 1
        ''' leverdatum aangepast".
        ''' </summary>
        Private Shared Function Samenvat(ByVal b As PrivoNix.Aankoop.Leveranciersbevestiging, ByVal rijen As List(Of PrivoNix.Aankoop.BevestigingRij), ByVal datums As Integer, ByVal aantallen As Integer, ByVal prijzen As Integer) As String
            Dim s As New List(Of String)
            Select Case b.Antwoord
                Case PrivoNix.Aankoop.Bevestigingsantwoord.Geweigerd
                    s.Add("Geweigerd door de leverancier")
                Case PrivoNix.Aankoop.Bevestigingsantwoord.MetWijzigingen
                    s.Add("Bevestigd met wijzigingen")
                Case PrivoNix.Aankoop.Bevestigingsantwoord.Bevestigd
                    s.Add("Bevestigd")
                Case Else
                    s.Add("Bevestiging ontvangen")
            End Select
            If Not b.NummerLeverancier = "" Then s.Add($"order {b.NummerLeverancier}")
            Dim ontbrekend As Integer = rijen.AsEnumerable().Count(Function(r) Not r.Gevonden)
            s.Add($"{rijen.Count - ontbrekend} van {rijen.Count} lijnen in de bevestiging")
            If datums > 0 Then s.Add($"{datums} leverdatum{If(datums = 1, "", "s")} aangepast")
            If aantallen > 0 Then s.Add($"{aantallen} aantal{If(aantallen = 1, "", "len")} aangepast")
            If prijzen > 0 Then s.Add($"{prijzen} prijs{If(prijzen = 1, "", "zen")} aangepast")
            ' Counts matched rows that have a quantity or price difference not marked to be taken
            ' over, such as differences on confirmations that are not UBL.
            Dim overgeslagen As Integer = rijen.AsEnumerable().Count(Function(r) r.Gevonden AndAlso ((r.AnderAantal AndAlso Not r.NeemAantal) OrElse (r.AnderePrijs AndAlso Not r.NeemPrijs)))
            If overgeslagen > 0 Then s.Add($"{overgeslagen} verschil{If(overgeslagen = 1, "", "len")} niet overgenomen")
            Return String.Join(" · ", s)
        End Function

        ''' <summary>
        ''' Truncates to at most n characters; a null string gives an empty string.
        ''' </summary>
        Private Shared Function Kort(ByVal s As String, ByVal n As Integer) As String
            s = If(s, "") : If s.Length <= n Then Return s
            Return s.Substring(0, n)
        End Function

        Private Shared Function Left(ByVal s As String, ByVal n As Integer) As String
            Return Kort(s, n)
        End Function

        Public Class Partij
            Public Property Naam As String = ""
            Public Property Straat As String = ""
            Public Property Postcode As String = ""
            Public Property Gemeente As String = ""
            Public Property Btw As String = ""
            Public Property Email As String = ""
            Public Property Tel As String = ""
            Public Property EndpointSchema As String = ""
            Public Property EndpointId As String = ""
            Public Property Id As String = ""
            ''' <summary>
            ''' Uses the first two letters of the VAT number as the country code, after removing
            ''' spaces and dots, so "nl 12" gives "NL". Without two leading letters it falls back to
            ''' "BE".
            ''' </summary>
            Public ReadOnly Property Land As String
                Get
                    Dim v As String = Btw.Replace(" ", "").Replace(".", "").ToUpperInvariant()
                    If v.Length >= 2 AndAlso Char.IsLetter(v(0)) AndAlso Char.IsLetter(v(1)) Then Return v.Substring(0, 2)
                    Return "BE"
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Reports UTF-8 without a byte-order mark as its encoding, instead of the UTF-16 that a
        ''' plain StringWriter reports, so writers that read this property declare UTF-8.
        ''' </summary>
        Private Class Utf8Writer
            Inherits StringWriter
            Public Sub New()
            End Sub
            Public Overrides ReadOnly Property Encoding As Encoding
                Get
                    Return New UTF8Encoding(False)
                End Get
            End Property
        End Class

        Public Class Kandidaat
            Public Property Nummer As String = ""
            Public Property Leverancier As String = ""
            Public Property Btw As String = ""
        End Class

    End Class

End Namespace
