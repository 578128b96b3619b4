Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace Offertes

    ' Hulpfuncties om de kolommen van een meetstaat te herkennen en de rijen
    ' om te zetten in lijnen, elk met positie, omschrijving, eenheid,
    ' hoeveelheid, type en prijs.
    Public Module Meetstaat

        ' De voorkomende kopwoorden per kolom, in NL, FR of EN (alles in kleine
        ' letters; ":" en spaties worden ge-trimd).
        Private ReadOnly Koppen As (MeetstaatVeld, String())() = {
            (MeetstaatVeld.Positie, {"pos", "positie", "postnr", "post nr", "artikelnummer",
                "nr", "nummer", "n°", "no", "num", "numéro", "item", "art", "art.", "art.nr",
                "artikel", "code", "réf", "ref", "poste"}),
            (MeetstaatVeld.Omschrijving, {"omschrijving", "beschrijving", "description",
                "désignation", "designation", "libellé", "libelle", "omschr", "werk", "werken",
                "tekst", "text", "intitulé", "titel"}),
            (MeetstaatVeld.Eenheid, {"eenheid", "eenh", "eenh.", "eh", "ehd", "unit",
                "unité", "unite", "un", "u", "maat"}),
            (MeetstaatVeld.Hoeveelheid, {"hoeveelheid", "hoev", "hoev.", "aantal", "hvh",
                "qty", "quantity", "quantité", "quantite", "qté", "qte", "q",
                "vermoedelijke hoeveelheid", "hoeveelheden"}),
            (MeetstaatVeld.Meettype, {"aard", "meetcode", "vh/ff", "vh/fh", "type", "mc",
                "nature", "code mesure", "qp/ff", "soort", "meettype"}),
            (MeetstaatVeld.Eenheidsprijs, {"eenheidsprijs", "eenh.prijs", "eenhprijs",
                "e.p.", "ep", "prijs", "prijs/eenheid", "prix unitaire", "prix unit",
                "p.u.", "pu", "unit price", "unitprijs"}),
            (MeetstaatVeld.Artikelnummer, {"artikelcode", "art.code", "productcode",
                "code artikel"}),
            (MeetstaatVeld.Totaal, {"totaal", "totaalprijs", "total", "totale prijs",
                "bedrag", "montant", "prix total", "som"})}

        Private ReadOnly BekendeMeettypes() As String = {
            "VH", "FF", "FH", "GP", "PM", "SOG", "SOI", "QF", "QP", "PG", "QE",
            "VH/FF", "FF/FH", "TP", "PT", "SdT", "SdI", "VM", "MT", "EP", "SP",
            "PR", "FHst"}

        Private ReadOnly BekendeEenheden() As String = {
            "m", "m1", "m2", "m3", "m²", "m³", "lm", "mm", "cm", "km",
            "st", "st.", "stuk", "stuks", "pst", "post", "pc", "pce",
            "pièce", "piece", "kg", "t", "ton", "l", "liter", "u", "uur",
            "h", "dag", "week", "maand", "ff", "gp", "set", "stel", "pak",
            "rol", "zak", "are", "ha", "lot", "ens", "ens.", "forfait",
            "kw", "kva", "a", "pt", "%"}

        ''' <summary>
        ''' Accepts an optional leading letter, 1 to 4 digits, then up to six more parts joined by
        ''' ".", "-" or "/", each with an optional trailing letter, and an optional final dot.
        ''' "A12.3.4b." matches. With IgnoreCase the letters may be either case.
        ''' </summary>
        Private ReadOnly PositieVorm As New Regex("^\s*[A-Z]?\d{1,4}([.\-/]\d{1,4}[a-z]?){0,6}\.?\s*$",
            RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)

        Private Function Schoon(ByVal s As String) As String
            ' " Eenh.  Prijs: " becomes "eenh. prijs". Whitespace inside is collapsed, so keywords
            ' with one space such as "post nr" still match.
            Return Regex.Replace((If(s, "").Trim).ToLowerInvariant(), "\s+", " ").Trim(":"c, " "c)
        End Function

        ' Score voor de herkenning van een celinhoud als kop van de kolom van het
        ' gegeven veld: 3 bij een volledige overeenkomst met een kopwoord, 2 als de
        ' cel een kopwoord van minstens 4 tekens bevat, anders 0. Een kop met
        ' "tota" of "montant" is nooit de kop van de eenheidsprijs.
        Private Function KopScore(ByVal cel As String, ByVal veld As MeetstaatVeld) As Integer
            Dim txt = Schoon(cel)
            If txt = "" Then
                Return 0
            End If
            ' Without this, "totaalprijs" or "prix total" would score 2 here through the keyword
            ' "prijs" or "prix unit…" and could take the total column as the unit price.
            If veld = MeetstaatVeld.Eenheidsprijs AndAlso (txt.Contains("tota") OrElse
                    txt.Contains("montant")) Then
                Return 0
            End If
            Dim t = Koppen.First(Function(x) x.Item1 = veld).Item2
            If t.Contains(txt) Then
                Return 3
            End If
            ' Only keywords of at least 4 characters are searched inside the text. Short ones such
            ' as "u", "q" or "un" would otherwise match almost any header cell.
            If t.Any(Function(w) w.Length >= 4 AndAlso txt.Contains(w)) Then
                Return 2
            End If
            Return 0
        End Function

        ' Herken de kolommen van een meetstaat aan de hand van de kopwoorden,
        ' en voor de nog onbekende kolommen aan de hand van hun inhoud.
        Public Function Herken(ByVal rijen As IList(Of String())) As MeetstaatHerkenning
            Dim breedte As Integer = If(rijen.Count = 0, 0, rijen.Max(Function(r) r.Length))
            Dim h As New MeetstaatHerkenning()
            ' Eerst de kop zoeken: de rij (binnen de eerste 40) waarin voor de meeste velden een kopwoord staat
            Dim kop As Integer = 1
            For rij = 0 To Math.Min(rijen.Count, 40) - 1
                Dim cellen As String() = rijen(rij)
                ' This counts fields, not cells. Three cells that all match "omschrijving" still
                ' count as 1.
                Dim n As Integer = System.Enum.GetValues(Of MeetstaatVeld)().Where(Function(v) v <> MeetstaatVeld.Niets).Count(
                    Function(v) cellen.Any(Function(c) KopScore(c, v) > 0))
                If n > kop Then
                    kop = n
                    h.KopRij = rij
                End If
            Next
            For i = 0 To breedte - 1
                h.Kolommen.Add(MeetstaatVeld.Niets)
                h.Waarom.Add("")
            Next
            ' De kolommen volgens de kopwoorden
            If h.KopRij >= 0 Then
                Dim kopCellen = rijen(h.KopRij)
                ' The order matters because each field takes the best column not yet claimed.
                ' Fields earlier in this list win a column that also matches a later field.
                For Each v In {MeetstaatVeld.Omschrijving, MeetstaatVeld.Hoeveelheid,
                        MeetstaatVeld.Eenheidsprijs, MeetstaatVeld.Eenheid, MeetstaatVeld.Meettype,
                        MeetstaatVeld.Artikelnummer, MeetstaatVeld.Totaal,
                        MeetstaatVeld.Positie}
                    ' Columns are ranked by score, 3 before 2, and then by position, so ties go to
                    ' the leftmost column.
                    Dim k As Integer = (From j In Enumerable.Range(0, kopCellen.Length)
                                        Where h.Kolommen(j) = MeetstaatVeld.Niets _
                                        AndAlso KopScore(kopCellen(j), v) > 0
                                        Order By KopScore(kopCellen(j), v) Descending,
                                        j).DefaultIfEmpty(-1).First
                    If k >= 0 Then
                        h.Kolommen(k) = v
                        h.Waarom(k) = "kop"
                    End If
                Next
            End If
            ' Kolom voor kolom, de inhoud
            Dim rijenFilter = rijen.Skip(h.KopRij + 1).Take(400).ToList
            ' De niet-lege, getrimde cellen van een kolom
            Dim Verwijderd = Function(k As Integer) As List(Of String)
                                 Dim c As IEnumerable(Of String) =
                                       From r In rijenFilter Select If(k >= r.Length, "", If(r(k), "").Trim)
                                 Return c.Where(Function(x) x <> "").ToList
                             End Function
            ' De kolommen die nog geen veld hebben
            Dim onderzoekLeeg = Function() Enumerable.Range(0, breedte).Where(Function(k) h.Kolommen(k) = MeetstaatVeld.Niets).ToList()
            ' Wijs het veld toe aan de onbekende kolom met de hoogste score, als die de drempel haalt
            Dim kolomBeeld = Sub(veld As MeetstaatVeld, test As Func(Of List(Of String), Double), drempel As Double)
                                 ' A field already found through its header is never searched
                                 ' again by content.
                                 If Not h.Kolommen.Contains(veld) Then
                                     ' A column with no non-empty cells scores 0. Every threshold
                                     ' below is above 0, so such a column is never assigned.
                                     Dim scores = onderzoekLeeg().Select(Function(k) (k, If(Verwijderd(k).Count = 0, 0.0, test(Verwijderd(k))))) _
                                                  .Where(Function(x) x.Item2 >= drempel).ToList()
                                     If scores.Count <> 0 Then
                                         Dim beste = scores.OrderByDescending(Function(x) x.Item2).ThenBy(Function(x) x.Item1).First()
                                         h.Kolommen(beste.Item1) = veld
                                         h.Waarom(beste.Item1) = "inhoud"
                                     End If
                                 End If
                             End Sub
            ' Het aandeel van de cellen dat aan de voorwaarde voldoet
            Dim aandeel = Function(l As List(Of String), f As Func(Of String, Boolean)) As Double
                              ' The list is never empty here, because columns without cells are
                              ' scored 0 before any test runs.
                              Return l.Where(f).Count() / l.Count
                          End Function
            ' Omschrijving: de gemiddelde lengte van de cellen (tot 120 tekens) gedeeld door 120,
            ' plus 0,3 als meer dan 60% van de cellen een spatie bevat.
            kolomBeeld(MeetstaatVeld.Omschrijving,
                       Function(l As List(Of String)) l.Average(Function(x) Math.Min(x.Length, 120)) / 120 +
                           If(aandeel(l, Function(x) x.Contains(" "c)) > 0.6, 0.3, 0.0),
                       0.25)
            ' Meettype: het aandeel bekende meettypes
            kolomBeeld.Invoke(MeetstaatVeld.Meettype,
                              Function(l As List(Of String)) aandeel(l, Function(x) BekendeMeettypes.Contains(x.Trim.TrimEnd("."c), StringComparer.OrdinalIgnoreCase)),
                              0.6)
            ' Positie: het aandeel geldige posities, min 0,3 als hoogstens 30% een "." of "-" bevat
            kolomBeeld.Invoke(MeetstaatVeld.Positie,
                              Function(l As List(Of String)) aandeel(l, Function(x) PositieVorm.IsMatch(x)) -
                                  If(aandeel(l, Function(x) x.Contains("."c) OrElse x.Contains("-"c)) > 0.3, 0.0, 0.3),
                              0.6)
            ' Eenheid: het aandeel bekende eenheden
            kolomBeeld.Invoke(MeetstaatVeld.Eenheid,
                              Function(l As List(Of String)) aandeel(l, Function(x) BekendeEenheden.Contains(x.Trim.ToLowerInvariant)),
                              0.6)
            ' Hoeveelheid: het aandeel cellen dat als getal leesbaar is
            kolomBeeld.Invoke(MeetstaatVeld.Hoeveelheid,
                              Function(l As List(Of String)) aandeel(l, Function(x) Getal(x).HasValue),
                              0.7)
            Return h
        End Function

        ' Lees een getal uit een tekstcel; van punt en komma samen is de laatste de
        ' decimaalscheider. Geeft Nothing indien de tekst geen getal bevat.
        Public Function Getal(ByVal s As String) As Double?
            ' "€ 1 234,50" becomes "1234,50" before the separators are examined.
            Dim t As String = (If(s, "")).Trim().Replace("€", "").Replace(ChrW(160), "").Replace(" ", "").Replace("'", "")
            If t = "" Then Return Nothing
            Dim c As Integer = t.LastIndexOf(","c)
            Dim d As Integer = t.LastIndexOf("."c)
            If c >= 0 AndAlso d >= 0 Then
                ' "1.234,56" and "1,234.56" both give 1234.56.
                t = If(c > d, t.Replace(".", "").Replace(",", "."), t.Replace(",", ""))
            ElseIf c >= 0 Then
                t = t.Replace(",", ".")
            ElseIf d >= 0 AndAlso Regex.IsMatch(t, "^-?[1-9]\d{0,2}(\.\d{3})+$") Then
                t = t.Replace(".", "")
            End If
            Dim r As Double
            ' NumberStyles.Float allows a sign and an exponent but no group separators. Text with
            ' more than one decimal separator left, such as "1,234,567" after the comma
            ' replacement, returns Nothing.
            If Double.TryParse(t, NumberStyles.Float, CultureInfo.InvariantCulture, r) Then
                Return r
            End If
            Return Nothing
        End Function

        ' De diepte van een post: het aantal delen van de positie, gescheiden
        ' door ".", "-" of "/".
        Private Function Diepte(ByVal positie As String) As Integer
            Dim p As String = (If(positie, "")).Trim.TrimEnd("."c)
            If p = "" Then Return 0
            ' Empty parts are not counted, so "1..2" has depth 2 and "A1-2/3" has depth 3.
            Dim delen() As String = Regex.Split(p, "[.\-/]")
            Return (From x In delen Where x <> "").Count
        End Function

        ' Zet de rijen onder de kop om in lijnen volgens de herkende kolommen,
        ' en deel de lijnen zonder prijs in als hoofdstuk, subhoofdstuk of andere.
        Public Function Lijnen(ByVal rijen As IList(Of String()), ByVal h As MeetstaatHerkenning) As List(Of MeetstaatLijn)
            ' Het kolomnummer van een veld, of -1
            Dim kolom = Function(v As MeetstaatVeld) h.Kolommen.IndexOf(v)
            ' De getrimde inhoud van een veld in een rij, of "" als het veld geen kolom heeft
            Dim Inhoud = Function(r As String(), v As MeetstaatVeld) As String
                             Dim k = kolom.Invoke(v)
                             If k < 0 OrElse k >= r.Length Then
                                 Return ""
                             End If
                             Return (If(r(k), "")).Trim
                         End Function
            Dim bladPositie = New List(Of MeetstaatLijn)()
            For rij = h.KopRij + 1 To rijen.Count - 1
                Dim r() As String = rijen(rij)
                Dim omschrijving = Inhoud.Invoke(r, MeetstaatVeld.Omschrijving)
                Dim positie = Inhoud.Invoke(r, MeetstaatVeld.Positie)
                ' lege rij
                If omschrijving = "" AndAlso positie = "" Then
                    Continue For
                End If
                ' Een herhaalde kop (minstens twee cellen gelijk aan die van de kop) wordt overgeslagen.
                If h.KopRij >= 0 AndAlso Enumerable.Range(0, Math.Min(r.Length, rijen(h.KopRij).Length)).Count(Function(k) r(k) <> "" AndAlso
                        String.Equals(r(k)?.Trim(), rijen(h.KopRij)(k)?.Trim(), StringComparison.OrdinalIgnoreCase)) >= 2 Then
                    Continue For
                End If
                Dim lijn = New MeetstaatLijn With {
                    .Rij = rij,
                    .Positie = positie,
                    .Omschrijving = omschrijving,
                    .Eenheid = (Inhoud.Invoke(r, MeetstaatVeld.Eenheid)),
                    .Meettype = Inhoud.Invoke(r, MeetstaatVeld.Meettype),
                    .Artikelnummer = Inhoud.Invoke(r, MeetstaatVeld.Artikelnummer)
                    }

                ' A quantity that cannot be read is kept as text in Opmerking. The line is still
                ' treated as priced.
                Dim hoeveelheidTekst = Inhoud.Invoke(r, MeetstaatVeld.Hoeveelheid)
                Dim hoeveelheidGetal = Getal(hoeveelheidTekst)
                If hoeveelheidGetal.HasValue Then
                    lijn.Hoeveelheid = hoeveelheidGetal.Value
                ElseIf hoeveelheidTekst <> "" Then
                    lijn.Opmerking = $"hoeveelheid ""{hoeveelheidTekst}"" is geen getal"
                End If
                Dim e = Getal(Inhoud.Invoke(r, MeetstaatVeld.Eenheidsprijs))
                If e.HasValue Then
                    lijn.Eenheidsprijs = e.Value
                End If
                ' A unit price alone does not make a line priced. Any quantity text, unit or
                ' measurement type does.
                Dim prijs = hoeveelheidGetal.HasValue OrElse lijn.Eenheid <> "" OrElse
                    lijn.Meettype <> "" OrElse
                    hoeveelheidTekst <> ""
                lijn.Soort = If(prijs, "P", "?")
                ' Zonder omschrijving wordt de positie getoond.
                If lijn.Omschrijving = "" Then
                    ' The position is copied in only after the line has been classified, so it has
                    ' no effect on Soort.
                    lijn.Omschrijving = lijn.Positie
                End If

                bladPositie.Add(lijn)
            Next
            ' Deel de lijnen zonder prijs in volgens de diepte van hun positie:
            ' de kleinste diepte is een hoofdstuk (T), de volgende een subhoofdstuk (S), de rest X.
            Dim titelRijen As List(Of MeetstaatLijn) = bladPositie.Where(Function(x) x.Soort = "?").ToList
            ' Only unpriced lines with a non-empty position set the depth levels. Positions "1",
            ' "1.1" and "1.1.1" give T, S and X. If the only unpriced positions are "2.1" and
            ' "2.1.3", depth 2 becomes T.
            Dim diepten As List(Of Integer) = titelRijen.Select(Function(x) Diepte(x.Positie)).Where(Function(d) d > 0).Distinct().OrderBy(Function(d) d).ToList()
            For Each lijn In titelRijen
                Dim niveau As Integer = Diepte(lijn.Positie)
                ' With no position column, every unpriced line becomes a chapter.
                If kolom.Invoke(MeetstaatVeld.Positie) < 0 Then
                    lijn.Soort = "T"
                ElseIf niveau = 0 Then
                    lijn.Soort = "X"
                ElseIf niveau = diepten(0) Then
                    ' De hoofdposities
                    lijn.Soort = "T"
                ElseIf diepten.Count > 1 AndAlso niveau = diepten(1) Then
                    lijn.Soort = "S"
                Else
                    lijn.Soort = "X"
                End If
            Next
            Return bladPositie
        End Function
    End Module

End Namespace
