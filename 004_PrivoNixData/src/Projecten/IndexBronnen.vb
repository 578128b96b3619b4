Imports System.IO
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports PrivoNix.Projecten
Imports UglyToad.PdfPig
Imports UglyToad.PdfPig.Content

Namespace Projecten

  ''' <summary>
  '''   Haalt de prijsindexen op bij de FOD Economie:
  '''   - index I-2021 (hoofdtabel),
  '''   - loonindex s van arbeiders van de bouw (omzendbrieven, pc 124) en
  '''   - index 149 van elektriciens (pc 149.01, bouwplaatsen).
  '''   Leest daarnaast de Agoria-indexcijfers uit een apart excelbestand (XLSX).
  ''' </summary>
  Public Class IndexBronnen

    Public Const UrlI2021 As String =
      "https://economie.fgov.be/sites/default/files/Files/Entreprises/prix-construction-Indice-I-2021.xlsx"
    Public Const UrlS As String =
      "https://economie.fgov.be/sites/default/files/Files/Entreprises/prijzen-bouw-waarden-S-s.pdf"
    Public Const UrlSHistoriek As String =
      "https://economie.fgov.be/sites/default/files/Files/Entreprises/prijzen-bouw-waarden-S-s-Historiek.pdf"
    Public Const UrlElektriciens As String =
      "https://economie.fgov.be/sites/default/files/Files/Entreprises/prijzen-bouw-lonen-sociale-lasten-verzekering-elektriciens.pdf"
    Public Const UrlElektriciensHistoriek As String =
      "https://economie.fgov.be/sites/default/files/Files/Entreprises/prijzen-bouw-lonen-sociale-lasten-verzekering-elektriciens-Historiek.pdf"

    Private Shared ReadOnly Http As New HttpClient With {.Timeout = TimeSpan.FromSeconds(60)}

    ''' <summary>The folder that replaces the FOD's files folder in the addresses above; empty keeps them.</summary>
    Public Shared Property Map As String = ""

    Private Shared Function Adres(url As String) As String
      If String.IsNullOrWhiteSpace(Map) Then Return url
      Return Map.Trim().TrimEnd("/"c) & url.Substring(url.LastIndexOf("/"c))
    End Function

    Private Shared ReadOnly MaandKoppen As String() =
      {"Jan", "Feb", "Mrt", "Apr", "Mei", "Jun", "Jul", "Aug", "Sep", "Okt", "Nov", "Dec"}

#Region "Elektriciens – PC 149.01"

    ''' <summary>
    '''   Leest de loontabel PSC 149.01 (bouwplaatsen) uit de tabel "LONEN EN
    '''   LASTEN" van de FOD Economie. Per maandkolom ("Jan" … "Dec") wordt het
    '''   loon van de gekozen categorie gelezen uit het deel tussen de maandkoppen
    '''   en de kop "B)", en het percentage uit het deel onder "B)": het voorlaatste
    '''   getal bij 10 of meer werknemers, anders het laatste.
    '''   Retourneert per maand loon x (1 + percentage / 100), afgerond op drie
    '''   decimalen.
    ''' </summary>
    Public Shared Function LeesElektriciens(pdf As Byte(), elek As Elektriciensreeks) _
      As Dictionary(Of Date, Double)

      Dim resultaat As New Dictionary(Of Date, Double)

      Using document = PdfDocument.Open(pdf)

        For Each pagina In document.GetPages()

          ' De losse woorden en hun plaats op het blad opnemen.
          Dim woorden = pagina.GetWords().ToList()
          Dim jaar As Integer
          Dim maandcentra As List(Of (Kolom As Integer, X As Double, Bodem As Double))

          Dim kop = Regex.Match(String.Join(" ", woorden.Select(Function(w) w.Text)),
                                "LONEN EN LASTEN (\d{4}) PSC")
          If kop.Success Then

            jaar = Integer.Parse(kop.Groups(1).Value, Globalization.CultureInfo.InvariantCulture)
            maandcentra = New List(Of (Kolom As Integer, X As Double, Bodem As Double))

            ' De maandkoppen ("Jan" … "Dec") op hun horizontale middelpunt vastleggen.
            For kolom = 0 To 11

              Dim maandKop = (From w In woorden Where w.Text = MaandKoppen(kolom) Order By w.BoundingBox.Bottom Descending).
               FirstOrDefault()
              If maandKop IsNot Nothing Then _
                maandcentra.Add((kolom + 1, maandKop.BoundingBox.Centroid.X, maandKop.BoundingBox.Bottom))
            Next

            If maandcentra.Count >= 12 Then

              ' De lonen staan tussen de maandkoppen en de kop "B)"; de percentages eronder.
              Dim bVanaf As Double
              Dim ankerWoord = woorden.FirstOrDefault(Function(w) w.Text.Contains("LONEN") AndAlso w.Text.StartsWith("A)"))
              Dim bWoord = woorden.FirstOrDefault(Function(w) w.Text = "B)")
              If bWoord Is Nothing Then bWoord = woorden.FirstOrDefault(Function(w) w.Text.StartsWith("B)"))
              If bWoord IsNot Nothing Then
                bVanaf = maandcentra.Min(Function(k) k.Bodem) ' onderkant van de maandkoppen
                Dim bTot = bWoord.BoundingBox.Bottom
                Dim rijHoogte = (maandcentra.Max(Function(k) k.X) - maandcentra.Min(Function(k) k.X)) / 11.0

                ' Alle getallen "1.753,97" op het blad.
                Dim tabelGetallen = woorden.Where(Function(w) Regex.IsMatch(w.Text, "^\d{1,3},\d{2}$")).ToList()

                ' De maandkolom die het dichtst bij een horizontale positie ligt, of 0 als geen kolom dichtbij genoeg ligt.
                Dim kolomVan = Function(x As Double) As Integer
                                 Dim dichtste = maandcentra.OrderBy(Function(k) Math.Abs(k.X - x)).First()
                                 Return If(Math.Abs(dichtste.X - x) <= rijHoogte * 0.6, dichtste.Kolom, 0)
                               End Function

                For maand = 1 To 12

                  ' De getallen in de kolom van deze maand.
                  Dim maandGetallen = tabelGetallen.Where(Function(w) kolomVan(w.BoundingBox.Centroid.X) = maand).ToList()

                  ' De lonen per categorie, van boven naar onder.
                  Dim waarden = maandGetallen.
                              Where(Function(w) w.BoundingBox.Bottom < bVanaf AndAlso w.BoundingBox.Bottom > bTot).
                              OrderByDescending(Function(w) w.BoundingBox.Bottom).
                              Select(Function(w) Getal(w.Text)).
                              ToList()

                  ' De percentages onder de kop "B)", van boven naar onder.
                  Dim percentages = maandGetallen.
                              Where(Function(w) w.BoundingBox.Bottom < bTot).
                              OrderByDescending(Function(w) w.BoundingBox.Bottom).
                              Select(Function(w) Getal(w.Text)).
                              ToList()

                  Dim basisloon As Double
                  Dim index As Double
                  If waarden.Count = Elektriciensreeks.Categorieen.Count AndAlso percentages.Count >= 2 Then
                    basisloon = waarden(elek.Categorie)
                    index = If(elek.TienOfMeer, percentages(percentages.Count - 2), percentages(percentages.Count - 1))
                    resultaat(New Date(jaar, maand, 1)) = Math.Round(basisloon * (1.0 + index / 100.0), 3, MidpointRounding.AwayFromZero)
                  End If

                Next
              End If
            End If
          End If
        Next
      End Using

      Return resultaat
    End Function

    Private Shared Function Getal(t As String) As Double
      Return Double.Parse(t.Replace(",", "."), Globalization.CultureInfo.InvariantCulture)
    End Function

#End Region

#Region "Agoria-indexcijfers en loonontwikkeling in de metalen (XLSX)"

    ''' <summary>
    '''   Leest de Agoria-indexcijfers uit het excelbestand van Agoria.
    '''   Retourneert alle waarnemingen als (reeks, maand, waarde), per reeks en
    '''   maand de laatst gelezen waarde:
    '''   - AGORIA_MANUFACTURING of AGORIA_DIGITAL: een tabel met de maandnamen
    '''     ("January" …) in de kopregel en de jaartallen in een kolom links daarvan,
    '''   - AGORIA_NAT_10P en AGORIA_NAT_10M: de landsgemiddelden op werkbladen
    '''     waarvan de naam met "+" begint, per blok "10 WERKNEMERS"; een blok
    '''     waarvan de kop met "-" begint, geeft de reeks 10M,
    '''   - AGORIA_MONTAGE_10P en AGORIA_MONTAGE_10M: montage van kranen, per
    '''     datum in kolom A de waarden uit de kolommen H en I.
    ''' </summary>
    Public Shared Function LeesAgoria(xlsx As Byte(), bestandsnaam As String) As List(Of (Reeks As String, Maand As Date, Waarde As Double))
      Dim resultaat As New List(Of (Reeks As String, Maand As Date, Waarde As Double))
      Dim tabellen = XlsxLezer.Lees(xlsx)

      ' De waarde in een cel: teksten getrimd, getallen als getal; andere waarden zijn leeg.
      Dim tekst = Function(c As Dictionary(Of (Integer, Integer), Object), r As Integer, k As Integer) As String
                    Dim w As Object = Nothing
                    Return If(c.TryGetValue((r, k), w) AndAlso TypeOf w Is String, CStr(w).Trim(), "")
                  End Function
      Dim getal = Function(c As Dictionary(Of (Integer, Integer), Object), r As Integer, k As Integer) As Double?
                    Dim w As Object = Nothing
                    Return If(c.TryGetValue((r, k), w) AndAlso TypeOf w Is Double, CDbl(w), New Double?)
                  End Function

      ' Een maandnaam vertalen naar het maandnummer.
      Dim maand = Function(t As String) Array.IndexOf({"january", "february", "march", "april", "may", "june",
                                                       "july", "august", "september", "october", "november",
                                                       "december"}, t.ToLowerInvariant()) + 1

      For Each tabel In tabellen

        Dim c = tabel.Value
        Dim alleTekst As String = String.Join(" ", c.Values.OfType(Of String)()).ToUpperInvariant()

        ' De indexcijfers: een kopregel met de maandnamen en links daarvan een kolom met de jaartallen.
        If alleTekst.Contains("AGORIA MANUFACTURING") OrElse alleTekst.Contains("AGORIA DIGITAL") Then

          Dim reeks = If(alleTekst.Contains("AGORIA DIGITAL"), "AGORIA_DIGITAL", "AGORIA_MANUFACTURING")
          Dim ankerWoord = c.FirstOrDefault(Function(x) TypeOf x.Value Is String AndAlso CStr(x.Value).Trim() = "January")
          If ankerWoord.Value IsNot Nothing Then

            Dim maandKolommen = c.Where(Function(x) x.Key.Item1 = ankerWoord.Key.Item1 AndAlso
                                                  TypeOf x.Value Is String AndAlso maand(CStr(x.Value).Trim()) > 0).ToDictionary(Function(x) x.Key.Item2,
                                                   Function(x) maand(CStr(x.Value).Trim()))

            For Each j In (From x In c
                           Where x.Key.Item1 > ankerWoord.Key.Item1 AndAlso
                                               TypeOf x.Value Is Double AndAlso
                                               1990 <= CDbl(x.Value) AndAlso CDbl(x.Value) <= 2100 AndAlso
                                               CDbl(x.Value).Equals(Math.Floor(CDbl(x.Value))) AndAlso
                                               x.Key.Item2 < maandKolommen.Keys.Min())

              Dim jaar = CInt(j.Value)
              For Each k In maandKolommen
                Dim w = getal(c, j.Key.Item1, k.Key)

                If w.HasValue AndAlso w.Value > 0.0 Then
                  resultaat.Add((reeks, New Date(jaar, k.Value, 1), Math.Round(w.Value, 4)))
                End If
              Next
            Next

          End If

        ElseIf alleTekst.Contains("LANDSGEMIDDELDE") AndAlso tabel.Key.Trim().StartsWith("+") Then
          Dim rijCel = c.Where(Function(x) TypeOf x.Value Is String AndAlso CStr(x.Value).Contains("10 WERKNEMERS"))

          Dim ankerRijen = rijCel.GroupBy(Function(x) CStr(x.Value).Trim().StartsWith("-")).
                         Select(Function(g) g.OrderBy(Function(x) x.Key.Item1).First()).ToList()

          For Each i In ankerRijen
            Dim reeks = If(CStr(i.Value).Trim().StartsWith("-"), "AGORIA_NAT_10M", "AGORIA_NAT_10P")

            Dim maandKolommen = c.Where(Function(x) x.Key.Item1 = i.Key.Item1 AndAlso
                                                  x.Key.Item2 > i.Key.Item2 AndAlso
                                                  TypeOf x.Value Is Double AndAlso
                                                  1990 <= CDbl(x.Value) AndAlso CDbl(x.Value) <= 2100).ToDictionary(Function(x) x.Key.Item2, Function(x) CInt(x.Value))

            Dim tellerIngevuldeKolommen = 0
            For r = i.Key.Item1 + 1 To i.Key.Item1 + 20

              Dim mnd = maand(tekst(c, r, i.Key.Item2))

              If mnd = 0 Then
                If tellerIngevuldeKolommen > 0 AndAlso tellerIngevuldeKolommen >= 12 Then Exit For
                Continue For
              End If

              tellerIngevuldeKolommen += 1

              For Each k In maandKolommen
                Dim w = getal(c, r, k.Key)

                If w.HasValue AndAlso w.Value > 0.0 Then

                  resultaat.Add((reeks, New Date(k.Value, mnd, 1), Math.Round(w.Value, 4)))
                End If

              Next
              If tellerIngevuldeKolommen = 12 Then Exit For
            Next
          Next

        ElseIf alleTekst.Contains("MONTAGE") AndAlso alleTekst.Contains("KRANEN") Then

          For Each i In c.Keys.Where(Function(k) k.Item2 = 1).Select(Function(k) k.Item1).Distinct()
            Dim datCel = getal(c, i, 1)

            If datCel.HasValue AndAlso Not (datCel.Value < 30000 OrElse datCel.Value > 80000) Then
              Dim datum = Date.FromOADate(datCel.Value),
                  periode = New Date(datum.Year, datum.Month, 1)

              Dim proc = getal(c, i, 8), min = getal(c, i, 9)

              If proc.HasValue AndAlso proc.Value > 0.0 Then _
                resultaat.Add(("AGORIA_MONTAGE_10P", periode, Math.Round(proc.Value, 4)))
              If min.HasValue AndAlso min.Value > 0.0 Then _
                resultaat.Add(("AGORIA_MONTAGE_10M", periode, Math.Round(min.Value, 4)))
            End If
          Next
        End If

      Next

      Return resultaat.GroupBy(Function(x) (x.Reeks, x.Maand)).
                Select(Function(g) g.Last()).
                OrderBy(Function(x) x.Reeks).
                ThenBy(Function(x) x.Maand).
                ToList()
    End Function

#End Region

#Region "Index I-2021 (hoofdtabel)"

    ''' <summary>
    '''   Leest de index I-2021 uit het excelbestand van de FOD Economie. Van de
    '''   werkbladen met "(Nl)" of "(Fr)" in de naam wordt de rij met de meeste
    '''   datums als kopregel genomen en de rij waarvan kolom B met "INDEX I-2021"
    '''   begint als waarden. Het eerste werkblad dat waarden oplevert, volstaat.
    '''   Retourneert per maand de index, afgerond op twee decimalen.
    ''' </summary>
    Public Shared Function LeesI2021(xlsx As Byte()) As Dictionary(Of Date, Double)

      Dim resultaat As New Dictionary(Of Date, Double)()
      Dim tabellen = XlsxLezer.Lees(xlsx)

      For Each s In tabellen

        If s.Key.Contains("(Nl)") OrElse s.Key.Contains("(Fr)") Then
          Dim c = s.Value

          ' De rij met de meeste datums (als serienummer) is de kopregel met de maanden.
          Dim rij = c.Where(Function(d) TypeOf d.Value Is Double AndAlso CDbl(d.Value) > 44000 AndAlso CDbl(d.Value) < 80000).
                      GroupBy(Function(d) d.Key.Item1).
                      OrderByDescending(Function(g) g.Count()).
                      FirstOrDefault()

          Dim kolomCel = From k In c
                  Where k.Key.Item2 = 2 AndAlso TypeOf k.Value Is String AndAlso
                        Regex.IsMatch(CStr(k.Value), "^\s*INDEX\s+I[-\s]?2021", RegexOptions.IgnoreCase)

          Dim kolom = kolomCel.
                       Select(Function(k) k.Key.Item1).DefaultIfEmpty(0).First()

          ' Per datum in de kopregel het getal uit de rij van de index opnemen.
          If rij IsNot Nothing AndAlso kolom <> 0 Then

            For Each datum In rij
              Dim periode = Date.FromOADate(CDbl(datum.Value))
              Dim waardeCel As Object = Nothing
              If c.TryGetValue((kolom, datum.Key.Item2), waardeCel) AndAlso
                 TypeOf waardeCel Is Double AndAlso CDbl(waardeCel) > 0.0 Then
                resultaat(New Date(periode.Year, periode.Month, 1)) =
                Math.Round(CDbl(waardeCel), 2)
              End If
            Next

            If resultaat.Count > 0 Then Exit For

          End If
        End If
      Next

      Return resultaat
    End Function

#End Region

#Region "Loonindex s van arbeiders (PC 124)"

    ''' <summary>
    '''   Leest de loonindex s bouw uit de omzendbrieven van de FOD Economie,
    '''   bladzijde per bladzijde. Per datum blijft de eerst gevonden waarde over.
    ''' </summary>
    Public Shared Function LeesS(pdf As Byte(), loon As Loonreeks) As List(Of (Maand As Date, Waarde As Double))
      Dim resultaat As New List(Of (Maand As Date, Waarde As Double))

      Using document = PdfDocument.Open(pdf)
        For Each pagina In document.GetPages()
          Dim tekst = String.Join(" ", pagina.GetWords().Select(Function(w) w.Text))
          resultaat.AddRange(LeesSUitTekst(tekst, loon))
        Next
      End Using

      Return resultaat.GroupBy(Function(x) x.Maand).
        Select(Function(g) g.First()).
        OrderBy(Function(x) x.Maand).
        ToList()
    End Function

    ''' <summary>
    '''   Vindt in de platte tekst van een omzendbrief elke waarde van s: de vier
    '''   bedragen na "s op" (kolommen A tot D) en de datum erna. De grootte van de
    '''   sectie (minder dan 10, 10 tot 20 of meer dan 20 werklieden) die ervoor
    '''   staat, moet overeenkomen met de gekozen loonreeks.
    ''' </summary>
    Public Shared Function LeesSUitTekst(tekst As String, loon As Loonreeks) _
      As List(Of (Maand As Date, Waarde As Double))
      Dim resultaat As New List(Of (Maand As Date, Waarde As Double))
      Dim alleTekst = Regex.Replace(tekst, "\s+", " ")

      If Not Regex.IsMatch(alleTekst, "neergelegd vanaf 11/06/2007") Then
        ' Enkel de waarden neergelegd vanaf 11 juni 2007.
        Return resultaat
      End If

      Dim losseLonen = Regex.Matches(alleTekst, "(minder dan 10|10 tot 20|meer dan 20) werklieden")
      Dim loonSchijven = Regex.Matches(alleTekst, "s op ((?:\d{1,3},\d{3} ){4})(?:.*?)(\d{2}/\d{2}/\d{4})")

      For Each schijven As Match In loonSchijven
        Dim grootteMatch = losseLonen.Cast(Of Match).LastOrDefault(Function(x) x.Index < schijven.Index)
        ' De sectie die het dichtst vóór de waarden staat, bepaalt de grootte.
        If grootteMatch IsNot Nothing Then
          Dim grootte As Integer = 3
          If grootteMatch.Groups(1).Value.StartsWith("minder") Then
            grootte = 1
          ElseIf grootteMatch.Groups(1).Value.StartsWith("10") Then
            grootte = 2
          End If

          If grootte = loon.Grootte Then
            Dim bedragen = schijven.Groups(1).Value.Trim().Split(" "c)
            Dim kolom As Integer = "ABCD".IndexOf(loon.Categorie)
            Dim datum As Date
            If kolom >= 0 AndAlso bedragen.Length >= 4 AndAlso
               Date.TryParseExact(schijven.Groups(2).Value,
                                  "dd/MM/yyyy",
                                  Globalization.CultureInfo.InvariantCulture,
                                  Globalization.DateTimeStyles.None,
                                  datum) Then
              resultaat.Add((datum, Double.Parse(bedragen(kolom).Replace(",", "."),
                                                 Globalization.CultureInfo.InvariantCulture)))
            End If
          End If
        End If
      Next

      Return resultaat
    End Function

    ''' <summary>
    '''   Brengt de reeks van 'index s' op maandniveau en vult de lacunes
    '''   met de laatst opgegeven index s bouw. Maanden vóór de eerste opgegeven index s
    '''   blijven onbekend.
    ''' </summary>
    Public Shared Function SPerMaand(omzendbrieven As IEnumerable(Of (Maand As Date, Waarde As Double)),
                                           van As Date, tot As Date) As SortedDictionary(Of Date, Double)
      Dim gesorteerd = omzendbrieven.OrderBy(Function(o) o.Maand).ToList()
      Dim resultaat As New SortedDictionary(Of Date, Double)
      Dim opBasisVanMaand As Date = New Date(van.Year, van.Month, 1)

      While opBasisVanMaand <= tot
        Dim x = gesorteerd.Where(Function(o) o.Maand <= opBasisVanMaand).LastOrDefault()
        If x.Item1 <> Nothing Then resultaat(opBasisVanMaand) = x.Waarde

        opBasisVanMaand = opBasisVanMaand.AddMonths(1)
      End While

      Return resultaat
    End Function

#End Region

#Region "Zoekopdracht"

    ''' <summary>
    '''   Haalt in één keer alle indexcijfers op vanaf de gegeven maand. Maanden
    '''   die al in de database staan, krijgen hun huidige waarde ter vergelijking mee.
    ''' </summary>
    Public Shared Async Function ZoekAsync(
        vanaf As Date, loon As Loonreeks, huidig As IEnumerable(Of IndexMaand),
        Optional elek As Elektriciensreeks = Nothing) As Task(Of IndexOphaling)

      Dim resultaat As New IndexOphaling()
      Dim maandIndex As Dictionary(Of (Integer, Integer), IndexMaand) = huidig.ToDictionary(
              Function(m) (m.Jaar, m.Maand))
      vanaf = New Date(vanaf.Year, vanaf.Month, 1)

      Try
        Dim be = Await Http.GetByteArrayAsync(Adres(UrlI2021))
        Dim reeks = LeesI2021(be)
        For Each m In (From x In reeks
                       Where x.Key >= vanaf
                       Order By x.Key)

          Dim opgeslagen As IndexMaand = Nothing
          maandIndex.TryGetValue((m.Key.Year, m.Key.Month), opgeslagen)
          resultaat.Gevonden.Add(New GevondenIndex With {.Jaar = m.Key.Year,
              .Maand = m.Key.Month,
              .Reeks = "I2021",
              .Waarde = m.Value,
              .Huidig = opgeslagen?.I2021,
              .Bron = "FOD Economie, index I-2021"})
        Next

        If reeks.Count = 0 Then resultaat.Meldingen.Add("I-2021: het bestand van de FOD is " &
                                                        "gelezen, maar de reeks werd er niet in gevonden.")
      Catch ex As Exception
        resultaat.Meldingen.Add("I-2021 ophalen lukte niet: " & ex.Message)
      End Try

      Try
        Dim reeks2 As New List(Of (Maand As Date, Waarde As Double))()
        reeks2.AddRange(LeesS(Await Http.GetByteArrayAsync(Adres(UrlS)), loon))
        ' De historiek enkel inlezen wanneer de lopende omzendbrieven niet tot de gevraagde maand teruggaan.
        If vanaf.Year < Date.Today.Year OrElse reeks2.Count = 0 OrElse
           reeks2.Min(Function(o) o.Maand) > vanaf Then
          reeks2.AddRange(LeesS(Await Http.GetByteArrayAsync(Adres(UrlSHistoriek)), loon))
        End If
        Dim map As SortedDictionary(Of Date, Double) = SPerMaand(reeks2, vanaf, New Date(Date.Today.Year, Date.Today.Month, 1))

        For Each x In map
          Dim opgeslagen As IndexMaand = Nothing
          maandIndex.TryGetValue((x.Key.Year, x.Key.Month), opgeslagen)
          resultaat.Gevonden.Add(New GevondenIndex With {.Jaar = x.Key.Year,
              .Maand = x.Key.Month,
              .Reeks = "S_BOUW",
              .Waarde = x.Value,
              .Huidig = opgeslagen?.S,
              .Bron = $"FOD Economie, PC 124, {loon.Omschrijving}"})
        Next

        If reeks2.Count = 0 Then resultaat.Meldingen.Add("Loonindex s: de omzendbrieven van de FOD " &
                                                         "zijn gelezen, maar er werd geen waarde in gevonden.")
      Catch ex As Exception
        resultaat.Meldingen.Add("Loonindex s ophalen lukte niet: " & ex.Message)
      End Try

      If elek IsNot Nothing Then
        Try
          Dim be = Await Http.GetByteArrayAsync(Adres(UrlElektriciens))
          Dim reeks3 = LeesElektriciens(be, elek)

          ' Voor vroegere jaren ook de historiek inlezen.
          If vanaf.Year < Date.Today.Year Then
            Dim be2 = Await Http.GetByteArrayAsync(Adres(UrlElektriciensHistoriek))
            For Each z In LeesElektriciens(be2, elek)
              If Not reeks3.ContainsKey(z.Key) Then reeks3(z.Key) = z.Value
            Next
          End If

          For Each m In (From x In reeks3
                         Where x.Key >= vanaf
                         Order By x.Key)
            resultaat.Gevonden.Add(New GevondenIndex With {.Jaar = m.Key.Year,
                .Maand = m.Key.Month,
                .Reeks = "ELEK_149",
                .Waarde = m.Value,
                .Bron = $"FOD Economie, PSC 149.01, {elek.Omschrijving}"})
          Next

          If reeks3.Count = 0 Then resultaat.Meldingen.Add("Elektriciens: de tabel van de FOD is " &
                                                           "gelezen, maar er werd geen waarde " &
                                                           "in gevonden.")
        Catch ex As Exception
          resultaat.Meldingen.Add("Elektriciens ophalen lukte niet: " & ex.Message)
        End Try

      End If

      Return resultaat
    End Function

#End Region

    ''' <summary>
    '''   Leest een werkboek (.xlsx) zonder extra bibliotheek. Het is een pakket
    '''   met in een map xl de werkboekgegevens, een tabel met de gedeelde teksten
    '''   en een tabel per werkblad.
    ''' </summary>
    Private NotInheritable Class XlsxLezer

      Private Shared ReadOnly Ns As XNamespace =
        "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
      Private Shared ReadOnly NsR As XNamespace =
        "http://schemas.openxmlformats.org/officeDocument/2006/relationships"
      Private Shared ReadOnly NsRel As XNamespace =
        "http://schemas.openxmlformats.org/package/2006/relationships"

      Private Sub New()
      End Sub

      ''' <summary>Retourneert per werkblad (op naam) de gevulde cellen als (rij, kolom) met hun waarde.</summary>
      Public Shared Function Lees(bytes As Byte()) As _
        Dictionary(Of String, Dictionary(Of (Integer, Integer), Object))

        Dim resultaat As New Dictionary(Of String, Dictionary(Of (Integer, Integer), Object))

        Using zip As New ZipArchive(New MemoryStream(bytes), ZipArchiveMode.Read)

          Dim stukje = Function(pad As String) As XDocument
                         Dim item = zip.GetEntry(pad)
                         If item Is Nothing Then Return Nothing
                         Using stream = item.Open()
                           Return XDocument.Load(stream)
                         End Using
                       End Function

          ' De gedeelde teksten eerst inlezen; cellen verwijzen ernaar met hun volgnummer.
          Dim gedeeldeOnderdelen As New List(Of String)(),
            gedeeldeTekstBrok As XDocument = stukje("xl/sharedStrings.xml")
          If gedeeldeTekstBrok IsNot Nothing Then
            For Each tekstWaarde In gedeeldeTekstBrok.Root.Elements(Ns + "si")
              gedeeldeOnderdelen.Add(
              String.Concat(tekstWaarde.Descendants(Ns + "t").
                            Select(Function(x) x.Value)))
            Next
          End If

          Dim bladKoppel = stukje("xl/_rels/workbook.xml.rels").Root.Elements(NsRel + "Relationship").
                           ToDictionary(Function(x) CStr(x.Attribute("Id")),
                                        Function(x) CStr(x.Attribute("Target")))

          ' Elk werkblad via zijn relatie opzoeken en de cellen inlezen.
          For Each blad In stukje("xl/workbook.xml").Root.Element(Ns + "sheets").
                               Elements(Ns + "sheet")

            Dim doel = bladKoppel(CStr(blad.Attribute(NsR + "id")))
            Dim pad = If(doel.StartsWith("/"), doel.TrimStart("/"c), "xl/" & doel)
            Dim data = stukje(pad)

            If data IsNot Nothing Then
              Dim gevuldeCellen As Dictionary(Of (Integer, Integer), Object) = New Dictionary(Of (Integer, Integer), Object)()
              For Each cell In data.Descendants(Ns + "c")
                Dim r = CStr(cell.Attribute("r")), v = cell.Element(Ns + "v")?.Value, t = CStr(cell.Attribute("t"))
                Dim w As Object = Nothing

                If t = "s" AndAlso v IsNot Nothing Then ' Een gedeelde tekst
                  w = gedeeldeOnderdelen(Integer.Parse(v, Globalization.CultureInfo.InvariantCulture))
                ElseIf t = "inlineStr" Then ' Een tekst in de cel zelf
                  w = String.Concat(cell.Descendants(Ns + "t").Select(Function(x) x.Value))
                ElseIf t = "str" Then
                  w = v
                Else

                  Dim d As Double
                  ' Een getal
                  If v IsNot Nothing AndAlso Double.TryParse(v,
                           Globalization.NumberStyles.Float,
                           Globalization.CultureInfo.InvariantCulture, d) Then
                    w = d
                  End If
                End If

                ' De celverwijzing ("B12") omzetten naar rij en kolom.
                If w IsNot Nothing AndAlso r IsNot Nothing Then
                  Dim celverwijzing = Regex.Match(r, "^([A-Z]+)(\d+)$")
                  Dim kolom As Integer = 0
                  For Each letter As Char In celverwijzing.Groups(1).Value
                    kolom = kolom * 26 + (AscW(letter) - AscW("A"c) + 1)
                  Next
                  gevuldeCellen((Integer.Parse(celverwijzing.Groups(2).Value,
                                               Globalization.CultureInfo.InvariantCulture), kolom)) = w
                End If
              Next
              resultaat(CStr(blad.Attribute("name"))) = gevuldeCellen
            End If
          Next

        End Using

        Return resultaat
      End Function

    End Class

  End Class

End Namespace
