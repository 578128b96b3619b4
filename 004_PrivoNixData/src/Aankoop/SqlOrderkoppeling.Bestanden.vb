' Converts purchase order lines into a customer CSV and reads supplier order confirmations into a
' Leveranciersbevestiging. It can check whether uploaded bytes look like a PDF or XML. XML is
' parsed as a UBL OrderResponse through the path helpers Kind and Tekst and the parsers Datum and
' Getal. A PDF is first flattened to text rows by PdfRegels, and those rows then go to
' LeesPdfTekst, which scores candidate order numbers. Every function is Shared and keeps no state
' between calls.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports UglyToad.PdfPig
Imports UglyToad.PdfPig.Content

Namespace Aankoop
Partial Public Class SqlOrderkoppeling
    Implements PrivoNix.Aankoop.IOrderkoppeling

#Region "Bestelbon → klant-CSV"

    ''' <summary>Maakt een puntkomma-gescheiden CSV met de lijnen van de
    ''' bestelbon. Cellen met een puntkomma of een aanhalingsteken komen
    ''' tussen aanhalingstekens.</summary>
    Public Shared Function MaakCsv(b As PrivoNix.Aankoop.Bestelbon,
                                   klantnummer As String) As String
        ' Null becomes empty and CR/LF become spaces, so a value can never split a CSV row. A
        ' value containing ; or " is quoted with its inner quotes doubled, so 12" becomes "12""".
        Dim Cel = Function(s As String) As String
                      s = If(s, "").Replace(vbCr, " ").Replace(vbLf, " ")
                      Return If(s.IndexOfAny(New Char() {";"c, """"c}) >= 0,
                                """" & s.Replace("""", """""") & """",
                                s)
                  End Function
        Dim regels As New StringBuilder
        ' The header's column order must match the order of the values joined below.
        regels.AppendLine("Bestelbon;Klantnummer;Lijn;Code leverancier;Onze code;Omschrijving;Aantal;Eenheid;Prijs;Leverdatum")
        For Each L In b.Lijnen
            ' Numbers skip Cel and are formatted with Inv. "0.####" drops trailing zeros, so 3
            ' gives 3 and 2.5 gives 2.5. "0.00##" keeps at least two decimals, so 4 gives 4.00 and
            ' 1.23456 gives 1.2346. A missing delivery date leaves an empty cell.
            regels.AppendLine(String.Join(";",
                              Cel(b.Nummer),
                              Cel(klantnummer),
                              L.SeqNr.ToString(Inv),
                              Cel(L.RefLeverancier),
                              Cel(L.Code),
                              Cel(L.Omschrijving),
                              L.Besteld.ToString("0.####", Inv),
                              Cel(L.Eenheid),
                              L.Aankoopprijs.ToString("0.00##", Inv),
                              If(L.Leverdatum.HasValue, L.Leverdatum.Value.ToString("yyyy-MM-dd", Inv), "")))
        Next
        Return regels.ToString
    End Function

#End Region

#Region "Bestand bepalen"

    Private Shared Function IsPdf(inhoud As Byte()) As Boolean
        ' More than four bytes are required, and the first four are compared with the ASCII codes
        ' of the signature.
        Return inhoud IsNot Nothing AndAlso inhoud.Length > 4 AndAlso
               inhoud(0) = 37 AndAlso inhoud(1) = 80 AndAlso
               inhoud(2) = 68 AndAlso inhoud(3) = 70 '"%PDF"
    End Function

    Private Shared Function IsXml(inhoud As Byte()) As Boolean
        If inhoud Is Nothing OrElse inhoud.Length < 5 Then Return False
        ' Only the first 200 bytes at most are decoded. After a leading BOM and whitespace are
        ' trimmed, any content starting with < counts as XML.
        Dim begin = System.Text.Encoding.UTF8.GetString(inhoud, 0, Math.Min(inhoud.Length, 200))
        Return begin.TrimStart(ChrW(&HFEFF), " "c, ControlChars.Cr, ControlChars.Lf, ControlChars.Tab).StartsWith("<")
    End Function

#End Region

#Region "UBL OrderResponse"

    ''' <summary>Leest een UBL OrderResponse en zet hem om naar een
    ''' PrivoNix.Aankoop.Leveranciersbevestiging. Offline en leverancier-
    ''' agnostisch: we lezen enkel OrderReference, SalesOrderID, IssueDate,
    ''' Note, OrderResponseCode, AcceptedIndicator, de leverdata en per lijn
    ''' OrderLineReference, status, sellers/buyers item identification, naam,
    ''' aantal en prijs.</summary>
    Public Shared Function LeesUbl(xml As String) As PrivoNix.Aankoop.Leveranciersbevestiging
        ' XDocument.Parse throws on malformed XML, and that exception reaches the caller. All
        ' names here are compared by LocalName, so any namespace prefix is accepted.
        Dim root = XDocument.Parse(xml).Root
        If root Is Nothing OrElse
           (root.Name.LocalName <> "OrderResponse" AndAlso
            root.Name.LocalName <> "OrderResponseSimple") Then
            Throw New InvalidOperationException(
                "Dit XML-bestand is geen orderbevestiging (UBL OrderResponse)" &
                If(root IsNot Nothing, $", maar een {root.Name.LocalName}", "") & ".")
        End If

        Dim b As New PrivoNix.Aankoop.Leveranciersbevestiging With {.Soort = "UBL"}

        ' 1. Koppeling met onze bestelbon
        Dim ref = Tekst(root, "OrderReference", "ID")
        ' At most one order reference is taken. Without one, Bestelbonnen stays empty and only a
        ' message is added.
        If ref <> "" Then
            b.Bestelbonnen.Add(ref)
        Else
            b.Meldingen.Add("De bevestiging verwijst niet naar een bestelbonnummer (OrderReference).")
        End If
        ' SalesOrderID is preferred, with the document's own ID as the fallback.
        b.NummerLeverancier = If(Tekst(root, "SalesOrderID") <> "",
                                 Tekst(root, "SalesOrderID"),
                                 Tekst(root, "ID"))
        b.Datum = Datum(Tekst(root, "IssueDate"))
        ' Only direct Note children are joined, with single spaces. If there are none, the result
        ' is an empty string.
        b.Opmerking = String.Join(" ",
            root.Elements().Where(Function(e) e.Name.LocalName = "Note").
                             Select(Function(e) e.Value.Trim))

        ' 2. Antwoord
        Select Case Tekst(root, "OrderResponseCode").ToUpperInvariant
            Case "AP" : b.Antwoord = PrivoNix.Aankoop.Bevestigingsantwoord.Bevestigd
            Case "CA" : b.Antwoord = PrivoNix.Aankoop.Bevestigingsantwoord.Gedeeltelijk
            Case "RE" : b.Antwoord = PrivoNix.Aankoop.Bevestigingsantwoord.Geweigerd
            Case Else
                ' Without a known code, only an AcceptedIndicator of false sets a value, namely
                ' Geweigerd. A value of true still gives Onbekend.
                b.Antwoord = If(root.Elements().
                    Any(Function(e) e.Name.LocalName = "AcceptedIndicator" AndAlso
                                     e.Value.Trim.ToLowerInvariant = "false"),
                    PrivoNix.Aankoop.Bevestigingsantwoord.Geweigerd,
                    PrivoNix.Aankoop.Bevestigingsantwoord.Onbekend)
        End Select

        ' 3. Leverdatum
        b.Leverdatum = LeverdatumUit(Kind(root, "Delivery"))

        ' 4. Lijnen
        For Each ol In root.Elements().Where(Function(e) e.Name.LocalName = "OrderLine")
            ' An OrderLine without a LineItem is skipped entirely.
            Dim lijn = Kind(ol, "LineItem")
            If lijn Is Nothing Then Continue For
            ' LijnId prefers OrderLineReference/LineID over LineItem/ID. Aantal and Prijs become
            ' Nothing when the value is missing or not numeric.
            b.Lijnen.Add(New PrivoNix.Aankoop.BevestigdeLijn With {
                .LijnId = If(Tekst(ol, "OrderLineReference", "LineID") <> "",
                             Tekst(ol, "OrderLineReference", "LineID"),
                             Tekst(lijn, "ID")),
                .Code = Tekst(lijn, "LineStatusCode"),
                .CodeLeverancier = Tekst(lijn, "Item", "SellersItemIdentification", "ID"),
                .CodeKoper = Tekst(lijn, "Item", "BuyersItemIdentification", "ID"),
                .Omschrijving = Tekst(lijn, "Item", "Name"),
                .Aantal = Getal(Tekst(lijn, "Quantity")),
                .Prijs = Getal(Tekst(lijn, "Price", "PriceAmount")),
                .Leverdatum = LeverdatumUit(Kind(lijn, "Delivery"))})
        Next

        ' Fall-back: de laatste leverdatum van de lijnen
        If Not b.Leverdatum.HasValue Then
            ' The Where removes lines without a date. If no line has one, Max over the nullable
            ' sequence returns Nothing and Leverdatum stays empty.
            b.Leverdatum = b.Lijnen.Where(Function(l) l.Leverdatum.HasValue).
                                   Select(Function(l) l.Leverdatum).Max
        End If

        Return b
    End Function

    ' ---- XML-hulpjes --------------------------------------------------------

    Private Shared Function Kind(e As XElement, ParamArray pad() As String) As XElement
        ' Each step takes the first direct child with that local name. A missing step returns
        ' Nothing, and an empty path returns e itself.
        Dim geheel = e
        For Each naam In pad
            Dim naamPlaatselijk = naam
            If geheel Is Nothing Then Return Nothing
            geheel = geheel.Elements().FirstOrDefault(
                Function(x) x.Name.LocalName = naamPlaatselijk)
        Next
        Return geheel
    End Function

    Private Shared Function Tekst(e As XElement, ParamArray pad() As String) As String
        ' A missing element yields "" rather than Nothing. Value includes the text of all
        ' descendants.
        Return If(Kind(e, pad)?.Value, "").Trim
    End Function

    Private Shared Function LeverdatumUit(levering As XElement) As Date?
        If levering Is Nothing Then Return Nothing
        ' The order sets the preference: promised end, promised start, latest, actual, then
        ' requested end and start. An element whose text is not yyyy-MM-dd falls through to the
        ' next choice.
        Dim keuzes As String()() = {
            New String() {"PromisedDeliveryPeriod", "EndDate"},
            New String() {"PromisedDeliveryPeriod", "StartDate"},
            New String() {"LatestDeliveryDate"},
            New String() {"ActualDeliveryDate"},
            New String() {"RequestedDeliveryPeriod", "EndDate"},
            New String() {"RequestedDeliveryPeriod", "StartDate"}}
        For Each k In keuzes
            Dim geheel = levering
            For Each naam In k
                Dim naamPlaatselijk = naam
                geheel = If(geheel Is Nothing, Nothing,
                            geheel.Elements().FirstOrDefault(
                                Function(x) x.Name.LocalName = naamPlaatselijk))
            Next
            Dim d = Datum(If(geheel?.Value, ""))
            If d.HasValue Then Return d
        Next
        Return Nothing
    End Function

    ' ---- Datum / getal normaliseren -----------------------------------------

    Private Shared Function Datum(s As String) As Date?
        Dim d As Date
        ' Only the exact yyyy-MM-dd form parses. A value with a time part returns Nothing.
        If Date.TryParseExact(If(s, "").Trim, "yyyy-MM-dd",
                              Inv, DateTimeStyles.None, d) Then Return d
        Return Nothing
    End Function

    Private Shared Function Getal(s As String) As Double?
        Dim d As Double
        ' NumberStyles.Float allows a sign, a decimal point and an exponent, but no thousands
        ' separator, so 1,234.5 returns Nothing.
        If Double.TryParse(If(s, "").Trim, NumberStyles.Float,
                           Inv, d) Then Return d
        Return Nothing
    End Function

#End Region

#Region "PDF → tekst"

    ''' <summary>Tekst uit de PDF, regel per regel (woorden op dezelfde hoogte
    ''' samengevoegd, van boven naar onder, van links naar rechts).</summary>
    Public Shared Function PdfRegels(inhoud As Byte()) As List(Of String)
        Dim regels As New List(Of String)
        ' The document is opened from the byte array and disposed after all its pages are read.
        Using doc = PdfDocument.Open(inhoud)
            For Each pagina In doc.GetPages()
                Dim woorden = pagina.GetWords().ToList
                Dim rijen As New List(Of (Hoogte As Double, Woorden As List(Of Word)))
                ' PDF y-coordinates grow upward, so descending Bottom runs from top to bottom. A
                ' word joins the first row within 2.5 units of that row's first word. With bottoms
                ' 700, 698.5 and 696, the first two share a row and 696 starts a new one.
                For Each w In woorden.OrderByDescending(Function(x) x.BoundingBox.Bottom)
                    Dim rij = rijen.FirstOrDefault(
                        Function(r) Math.Abs(r.Hoogte - w.BoundingBox.Bottom) <= 2.5)
                    ' When no row matches, FirstOrDefault returns a default tuple whose Woorden is
                    ' Nothing. Adding to a copied tuple still works because the list is a shared
                    ' reference.
                    If rij.Woorden Is Nothing Then
                        rijen.Add((w.BoundingBox.Bottom, New List(Of Word) From {w}))
                    Else
                        rij.Woorden.Add(w)
                    End If
                Next
                ' Rows come out in creation order, top to bottom, with words sorted left to right.
                ' All pages feed one list.
                For Each rij In rijen
                    regels.Add(String.Join(" ",
                        rij.Woorden.OrderBy(Function(w) w.BoundingBox.Left).Select(Function(w) w.Text)))
                Next
            Next
        End Using
        Return regels
    End Function

#End Region

#Region "PDF-parsing"

    Public Shared Function LeesPdfTekst(regels As List(Of String),
                                        kandidaten As IEnumerable(Of Kandidaat)) _
                               As PrivoNix.Aankoop.Leveranciersbevestiging
        Dim b As New PrivoNix.Aankoop.Leveranciersbevestiging With {.Soort = "PDF", .Tekstregels = regels}
        Dim tekst = String.Join(vbLf, regels)
        Dim platteTekst = Plat(tekst)

        ' 1. Welke kandidaat-nummers komen voor?
        Dim gevonden As New List(Of (Nr As String, Punten As Integer))
        For Each k In kandidaten
            ' Numbers shorter than 3 characters after trimming are skipped.
            If k.Nummer.Trim.Length < 3 Then Continue For
            ' Nummers korter dan 3 tekens zijn te ambigu.
            Dim patroon = "(?<![A-Za-z0-9])" & Regex.Escape(k.Nummer.Trim) & "(?![A-Za-z0-9])"
            Dim treffers = Regex.Matches(tekst, patroon, RegexOptions.IgnoreCase)
            If treffers.Count = 0 Then Continue For

            ' The score is 10 plus the number of hits, plus 20 for the VAT number, 10 for the
            ' supplier name and 15 for a reference word nearby. Two hits with VAT and "uw ref"
            ' give 10+2+20+15=47.
            Dim punten = 10 + treffers.Count
            ' The VAT number is reduced to digits and needs at least 9. Its leading zeros are
            ' stripped, and it is searched in all the text's digits run together.
            Dim btw = Regex.Replace(k.Btw, "\D", "")
            If btw.Length >= 9 AndAlso Regex.Replace(tekst, "\D", "").Contains(btw.TrimStart("0"c)) Then
                punten += 20                                  ' BTW van de leverancier gevonden
            End If
            Dim lev = Plat(k.Leverancier)
            ' Up to the first 12 characters of the Plat form of the supplier name are searched,
            ' and at least 4 are required.
            If lev.Length >= 4 AndAlso platteTekst.Contains(lev.Substring(0, Math.Min(lev.Length, 12))) Then
                punten += 10
            End If
            ' Staat er ergens in de buurt iets als "uw referentie",
            ' "bestelnummer", "order …", "commande …"?
            For Each t As Match In treffers
                ' The window is up to 40 characters before the hit. Exit For makes the bonus count
                ' at most once.
                If Regex.IsMatch(tekst.Substring(Math.Max(0, t.Index - 40),
                                                 Math.Min(40, t.Index)).ToLowerInvariant,
                                 "(uw|votre|your|klant)\s*(ref|bestel|order|commande|po)|" &
                                 "referentie|référence|bestelbon|\bpo(\s*(nr|n°|number)|\b)") Then
                    punten += 15 : Exit For
                End If
            Next
            gevonden.Add((k.Nummer.Trim, punten))
        Next

        ' Ties in score go to the longer number. Distinct keeps the first, highest-scored copy of
        ' a duplicate.
        b.Bestelbonnen = gevonden.OrderByDescending(Function(s) s.Punten).
                                  ThenByDescending(Function(s) s.Nr.Length).
                                  Select(Function(s) s.Nr).Distinct.ToList
        If b.Bestelbonnen.Count = 0 Then
            b.Meldingen.Add("In de PDF staat geen nummer van een bestelbon (van de laatste 18 maanden of nog open). Kies de bestelbon zelf.")
        End If

        ' 2. Nummer van de bevestiging (nummer van de leverancier)
        Dim m As Match = Regex.Match(tekst,
                "(?i)(orderbevestiging|bevestiging|order|bestelling|commande|confirmation|" &
                "ordernummer|ordernr)\s*(n[°or]\.?|nr\.?|nummer|number|no\.?)?\s*[:#]?\s*([A-Z0-9][A-Z0-9\-/]{3,})")
        ' The first match whose number token contains a digit and is not one of the found order
        ' numbers wins. With (?i) the token may also contain lowercase letters.
        Do While m.Success
            Dim nummer = m.Groups(3).Value
            If Not b.Bestelbonnen.Contains(nummer, StringComparer.OrdinalIgnoreCase) AndAlso
               nummer.Any(Function(c) Char.IsDigit(c)) Then
                b.NummerLeverancier = nummer
                Exit Do
            End If
            m = m.NextMatch()
        Loop

        ' 3. Datum van de bevestiging
        Dim datumBevestiging = Datums(tekst).FirstOrDefault
        ' FirstOrDefault gives Date.MinValue when Datums finds nothing, and then Datum stays
        ' unset.
        If datumBevestiging <> Date.MinValue Then b.Datum = datumBevestiging

        ' 4. Leverdatum
        For i = 0 To regels.Count - 1
            Dim lower = regels(i).ToLowerInvariant
            ' The line holding a delivery word is searched first, then the next line, because a
            ' label and its date can land on separate rows.
            If Not LeverWoorden.Any(Function(w) lower.Contains(w)) Then Continue For
            Dim d = Datums(regels(i)).Concat(
                        If(i + 1 < regels.Count, Datums(regels(i + 1)), New List(Of Date))).FirstOrDefault
            ' The first labelled line that yields a date wins.
            If d <> Nothing Then
                b.Leverdatum = d
                Exit For
            End If
        Next

        ' The whole text is searched, but only a message is added and Antwoord is left as it was.
        If Regex.IsMatch(tekst.ToLowerInvariant,
            "geweigerd|geannuleerd|refusé|annulé|rejected|cancelled") Then
            b.Meldingen.Add("De PDF vermeldt een weigering of annulering: kijk het na.")
        End If

        Return b
    End Function

#End Region

End Class
End Namespace
