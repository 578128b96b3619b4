Imports PrivoNix.Offertes.Offerteacties

Namespace Offertes

    ''' <summary>
    ''' 'Vervang artikel': artikels in een offerte zoeken, de wissels voor de omschrijvingen bepalen en
    ''' de artikels door andere artikels vervangen.
    ''' </summary>
    Public Module Offertevervangen

        ''' <summary>Stabiele sleutel voor een artikel. Een vervang-doel (zoekveld) is een echt opgezocht
        ''' artikel wanneer zijn sleutel hiermee overeenkomt; anders is het 'ad-hoc'.</summary>
        Public Function Sleutel(soort As Integer, id As Integer, code As String,
                                omschrijving As String) As String
            ' Types 1 to 5 with a positive id get the article key. Anything else is ad hoc, keyed
            ' by code or, without a code, by description. The ":" and "|" separators stop a code
            ' key from equalling a description key with the same text.
            If soort >= 1 AndAlso soort <= 5 AndAlso id > 0 Then Return ArtikelSleutel(soort, id)
            If If(code, "").Trim() <> "" Then Return "0:" & code.Trim().ToUpperInvariant()
            Return "0|" & If(omschrijving, "").Trim().ToUpperInvariant()
        End Function

        Private Function Woorden(tekst As String) As List(Of String)
            ' Splits on space, tab and non-breaking space (160). Runs of separators give no empty
            ' words.
            Return If(tekst, "").Split({" "c, ChrW(9), ChrW(160)}, StringSplitOptions.RemoveEmptyEntries).ToList()
        End Function

        ''' <summary>'Past' teksten op de zoektekst: elk woord (spatie-gescheiden) komt ergens in de tekst voor.
        ''' Woord per woord, niet de hele zoektekst als één deelstring; en willekeurige volgorde.</summary>
        Public Function Past(tekst As String, zoek As String) As Boolean
            Dim zoekWoorden = Woorden(zoek)
            ' An empty or blank search text matches nothing, so Zoek then returns an empty list.
            If zoekWoorden.Count = 0 Then Return False
            ' Each word is a case-insensitive substring test, in any order: "kabel 3x" fits "3x2,5
            ' kabel grijs".
            Return zoekWoorden.All(Function(w) (If(tekst, "")).IndexOf(w, StringComparison.CurrentCultureIgnoreCase) >= 0)
        End Function

        Private Function Doorzoekbaar(code As String, omschrijving As String, info As ArtikelInfo,
                                      velden As VervangVelden) As String
            Dim delen As New List(Of String)
            If velden.HasFlag(VervangVelden.Code) Then
                delen.Add(code)
                delen.Add(info?.Code)
            End If
            If velden.HasFlag(VervangVelden.Omschrijving) Then
                delen.Add(omschrijving)
                delen.Add(info?.Omschrijving)
            End If
            If velden.HasFlag(VervangVelden.Leverancier) Then
                delen.Add(info?.Leverancier)
                delen.Add(info?.Merk)
            End If
            If velden.HasFlag(VervangVelden.Groep) Then delen.Add(info?.Groep)
            ' Missing and empty parts are dropped. A search word holds no spaces, so it can never
            ' match across two joined fields.
            Return String.Join(" ", delen.Where(Function(d) Not String.IsNullOrEmpty(d)))
        End Function

        ''' <summary>'Zoek' (vervanglijst samenstellen).
        ''' Zoeken in de artikels op de posten en in de bestanddelen van de elementen op die posten.
        ''' Gegroepeerd op artikel-sleutel, met het aantal posten, bestanddelen en de totale hoeveelheid.</summary>
        Public Function Zoek(lijnen As IEnumerable(Of OfferteLijn), middelen As IEnumerable(Of ElementMiddel),
                             info As IDictionary(Of String, ArtikelInfo), zoekTekst As String,
                             velden As VervangVelden) As List(Of VervangArtikel)
            Dim zoekInfo As Func(Of Integer, Integer, ArtikelInfo) =
                Function(soort, id)
                    Dim i As ArtikelInfo = Nothing
                    ' Ad hoc articles (type 0 or no positive id) never get info.
                    If info IsNot Nothing AndAlso soort >= 1 AndAlso id > 0 Then info.TryGetValue(ArtikelSleutel(soort, id), i)
                    Return i
                End Function
            Dim vervang As New Dictionary(Of String, VervangArtikel)
            Dim meld As Action(Of Integer, Integer, String, String, ArtikelInfo, Boolean, Double) =
                Sub(soort, id, code, omschrijving, i, post, hoeveel)
                    Dim sl = Sleutel(soort, id, code, omschrijving)
                    Dim v As VervangArtikel = Nothing
                    If Not vervang.TryGetValue(sl, v) Then
                        ' The first occurrence fixes the displayed data. Info wins over the line's
                        ' own code and description, and the brand falls back to the supplier.
                        v = New VervangArtikel With {
                            .Sleutel = sl, .Type = If(id > 0, soort, 0), .Id = id,
                            .Code = If(i?.Code, code), .Omschrijving = If(i?.Omschrijving, omschrijving),
                            .Merk = If(Not String.IsNullOrEmpty(i?.Merk), i.Merk, If(i?.Leverancier, ""))}
                        ' In VB Nothing = "" is true, so this also fills in a missing code. An
                        ' empty info code falls back to the line's own code.
                        If v.Code = "" Then v.Code = If(code, "")
                        If v.Omschrijving = "" Then v.Omschrijving = If(omschrijving, "")
                        vervang(sl) = v
                    End If
                    If post Then v.Posten += 1 Else v.Middelen += 1
                    v.Hoeveelheid += hoeveel
                End Sub

            Dim lijst = lijnen.ToList()

            ' Inzoekbare artikels = de huidige artikels op POSTEN.
            For Each l In lijst
                ' Type 0 is included so ad hoc articles on posts can be found too.
                If Not (l.IsPost AndAlso l.ArtType >= 0 AndAlso l.ArtType <= 5) Then Continue For
                Dim i = zoekInfo(l.ArtType, l.ArtId)
                If Past(Doorzoekbaar(l.Code, l.Omschrijving, i, velden), zoekTekst) Then
                    meld(l.ArtType, l.ArtId, l.Code, l.Omschrijving, i, True, l.Aantal)
                End If
            Next

            ' Bestanddelen: enkel van elementen die als post in de offerte staan; de hoeveelheid wordt
            ' met het aantal van het element vermenigvuldigd.
            Dim posOf = (From l In lijst Where l.IsPost AndAlso l.IsElement AndAlso l.CompositionId <> 0).
                GroupBy(Function(l) l.CompositionId).ToDictionary(Function(g) g.Key, Function(g) g.First())
            Dim alleMiddelen = If(middelen, Enumerable.Empty(Of ElementMiddel)).ToList()
            For Each m In alleMiddelen
                Dim l As OfferteLijn = Nothing
                ' Components of elements that are not on a post are skipped. When several posts
                ' share a composition id, the first post's quantity is used.
                If Not posOf.TryGetValue(m.CompositionId, l) Then Continue For
                Dim i = zoekInfo(m.ArtType, m.ArtId)
                If Not Past(Doorzoekbaar(m.Code, m.Omschrijving, i, velden), zoekTekst) Then Continue For
                ' A missing quantity counts as 1 on level 2 and as 0 otherwise.
                Dim aantal As Double = If(m.Aantal.HasValue, m.Aantal.Value, If(m.Niveau = 2, 1, 0))
                If m.Niveau = 2 Then
                    ' totaal aantal van dit artikel in het element = aantal van het sub-bestanddeel (niveau 2)
                    ' vermenigvuldigd met het aantal van het bovenliggende bestanddeel (niveau 1), vermenigvuldigd
                    ' met het aantal van het element - tenzij een van die bestanddelen 'vast' is
                    Dim ouder = alleMiddelen.FirstOrDefault(Function(x) x.CompositionId = m.CompositionId AndAlso x.Niveau = 1 AndAlso x.SeqNr = m.ParentSeqNr)
                    ' A parent without a quantity makes the total 0. A missing parent leaves the
                    ' quantity unmultiplied.
                    If ouder IsNot Nothing Then aantal *= ouder.Aantal.GetValueOrDefault()
                    ' Example: sub-component 2, parent 3, element 4 gives 24. If the sub-component
                    ' or its parent is fixed, it gives 6.
                    If Not m.Vast AndAlso Not (ouder IsNot Nothing AndAlso ouder.Vast) Then aantal *= l.Aantal
                ElseIf Not m.Vast Then
                    ' Fixed components count once per element, whatever the element's quantity.
                    aantal *= l.Aantal
                End If
                meld(m.ArtType, m.ArtId, m.Code, m.Omschrijving, i, False, aantal)
            Next

            Return vervang.Values.OrderBy(Function(a) a.Omschrijving, StringComparer.CurrentCultureIgnoreCase).ToList()
        End Function

        ''' <summary>Overzicht van de wisselingen: bij evenveel woorden is elk woord dat verschilt een wissel;
        ''' anders wordt de hele zoektekst één wissel naar de hele vervangtekst.</summary>
        Public Function Wissels(zoek As String, vervang As String) As List(Of (Oud As String, Nieuw As String))
            Dim lijst As New List(Of (Oud As String, Nieuw As String))
            Dim zoekWoorden = Woorden(zoek)
            Dim vervangWoorden = Woorden(vervang)
            ' Empty text on either side gives no swaps.
            If zoekWoorden.Count = 0 OrElse vervangWoorden.Count = 0 Then Return lijst
            If zoekWoorden.Count = vervangWoorden.Count Then
                ' Swaps are made position by position: "kabel grijs 3x1,5" to "kabel zwart 3x2,5"
                ' gives grijs→zwart and 3x1,5→3x2,5.
                For i = 0 To zoekWoorden.Count - 1
                    If Not zoekWoorden(i).Equals(vervangWoorden(i), StringComparison.CurrentCultureIgnoreCase) Then
                        lijst.Add((zoekWoorden(i), vervangWoorden(i)))
                    End If
                Next
            Else
                ' The words are rejoined with single spaces, so this swap only hits texts where
                ' they stand one space apart.
                lijst.Add((String.Join(" ", zoekWoorden), String.Join(" ", vervangWoorden)))
            End If
            Return lijst
        End Function

        ''' <summary>Past volgens de wissels de woorden in tekst aan. Een wissel wordt enkel toegepast wanneer
        ''' ze hele woorden raakt (woordgrenzen op letters en cijfers). Een treffer die volledig in hoofdletters
        ''' staat, krijgt de nieuwe tekst in hoofdletters.</summary>
        Public Function Wissel(tekst As String, wissels As IEnumerable(Of (Oud As String, Nieuw As String))) As String
            Dim uit As String = If(tekst, "")
            For Each w In If(wissels, Enumerable.Empty(Of (Oud As String, Nieuw As String)))
                If String.IsNullOrEmpty(w.Oud) Then Continue For
                ' A word boundary is only required on a side where the old text starts or ends
                ' with a letter or digit.
                Dim voor As String = If(Char.IsLetterOrDigit(w.Oud(0)), "(?<![\p{L}\p{N}])", "")
                Dim na As String = If(Char.IsLetterOrDigit(w.Oud(w.Oud.Length - 1)), "(?![\p{L}\p{N}])", "")
                ' Swaps run in order, each on the result of the previous one, so a later swap can
                ' also hit text an earlier one inserted.
                uit = Text.RegularExpressions.Regex.Replace(uit,
                    voor & Text.RegularExpressions.Regex.Escape(w.Oud) & na,
                    Function(m)
                        ' Only a match that is all capitals and holds at least one letter gets the
                        ' new text in capitals. "Grijs" or "123" get the new text exactly as
                        ' given.
                        Return If(m.Value = m.Value.ToUpperInvariant() AndAlso m.Value <> m.Value.ToLowerInvariant(),
                                  w.Nieuw.ToUpperInvariant(), w.Nieuw)
                    End Function,
                    Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.CultureInvariant)
            Next
            Return uit
        End Function

        Private Function Stukken(tekst As String) As List(Of String)
            ' "3x1,5" becomes the words "3x1" and "5".
            Return Text.RegularExpressions.Regex.Split((If(tekst, "")).ToLowerInvariant(), "[^\p{L}\p{N}]+").
                Where(Function(s) s <> "").ToList()
        End Function

        ''' <summary>Woordgelijkenis 0..1: het dubbele van het aantal gedeelde woorden gedeeld door het totale
        ''' aantal woorden. Een woord wordt slechts eenmaal meegeteld (gretig, in de volgorde van de eerste
        ''' tekst); ook een gemeenschappelijk begin van minstens 3 tekens telt als gedeeld.</summary>
        Public Function Gelijkenis(a As String, b As String) As Double
            Dim wa = Stukken(a), wb = Stukken(b)
            If wa.Count = 0 OrElse wb.Count = 0 Then Return 0
            Dim rest = New List(Of String)(wb)
            Dim gedeeld = 0
            For Each woord In wa
                ' An exact match is tried before a prefix match, and each word of b is used at
                ' most once.
                Dim idx = rest.FindIndex(Function(w) w = woord)
                ' Under the prefix rule "kabel" and "kabels" share a word, but "ab" and "abc" do
                ' not.
                If idx < 0 Then idx = rest.FindIndex(Function(w) Math.Min(w.Length, woord.Length) >= 3 AndAlso
                                                               (w.StartsWith(woord) OrElse woord.StartsWith(w)))
                If idx >= 0 Then
                    gedeeld += 1
                    rest.RemoveAt(idx)
                End If
            Next
            ' Example: "kabel grijs" and "kabels zwart mat" share one word, so 2*1/5 = 0.4. The
            ' result never exceeds 1, since shared words are at most the smaller count.
            Return 2.0 * gedeeld / (wa.Count + wb.Count)
        End Function

        ''' <summary>De nieuwe omschrijving na een vervanging. Een omschrijving die leeg is of gelijk aan die
        ''' van het oude artikel wordt die van het nieuwe artikel; een eigen omschrijving krijgt enkel de
        ''' wissels.</summary>
        Public Function NieuweOmschrijving(huidig As String, oudArtikel As String, nieuwArtikel As String,
                                           wissels As IList(Of (Oud As String, Nieuw As String))) As String
            Dim h As String = If(huidig, "").Trim()
            ' The comparison ignores surrounding spaces and case. A missing new article
            ' description yields "".
            If h = "" OrElse h.Equals(If(oudArtikel, "").Trim(), StringComparison.CurrentCultureIgnoreCase) Then Return If(nieuwArtikel, "")
            ' Returns the untrimmed original text.
            If wissels Is Nothing OrElse wissels.Count = 0 Then Return huidig ' van eigen aard: ongewijzigd
            Return Wissel(huidig, wissels)
        End Function

        ''' <summary>'Vervang' (toepassen). Bestanddelen van elementen en posten waarvan de sleutel in de
        ''' doelen staat, krijgen het nieuwe artikel. Wordt een post een element, dan krijgt ze de bestanddelen
        ''' van het nieuwe element (met een voorlopig negatief id als ze nog geen element was); anders vervallen
        ''' haar bestanddelen. Omschrijvingen gaan via NieuweOmschrijving en worden op 255 karakters afgeknot.
        ''' Ook de overige elementen met vervangen bestanddelen worden herberekend.</summary>
        Public Function Vervang(lijnen As IList(Of OfferteLijn), middelen As List(Of ElementMiddel),
                                doelen As IDictionary(Of String, VervangDoel),
                                info As IDictionary(Of String, ArtikelInfo),
                                wissels As IList(Of (Oud As String, Nieuw As String)),
                                ByRef voorlopig As Integer, max255 As Boolean, afbeeldingOvernemen As Boolean) As VervangUitkomst
            Dim uitkomst As New VervangUitkomst
            Dim oudeNaam As Func(Of Integer, Integer, String) =
                Function(soort, id)
                    Dim i As ArtikelInfo = Nothing
                    ' Without info the old name is "". Then only an empty description takes the
                    ' new article's description.
                    If info IsNot Nothing AndAlso soort >= 1 AndAlso id > 0 AndAlso info.TryGetValue(ArtikelSleutel(soort, id), i) Then Return i.Omschrijving
                    Return ""
                End Function
            Dim afkappen As Func(Of String, Integer, String) =
                Function(s, lengte) If(s Is Nothing, "", If(s.Length <= lengte, s, s.Substring(0, lengte)))

            Dim elementen = lijnen.Where(Function(l) l.IsPost AndAlso l.IsElement AndAlso l.CompositionId <> 0).
                Select(Function(l) l.CompositionId).ToHashSet()

            ' 1. Bestanddelen van de elementen vervangen.
            For Each m In middelen.Where(Function(x) elementen.Contains(x.CompositionId)).ToList()
                Dim doel As VervangDoel = Nothing
                ' The key belongs to the component's current article and is matched before the
                ' article is overwritten below.
                If Not doelen.TryGetValue(Sleutel(m.ArtType, m.ArtId, m.Code, m.Omschrijving), doel) Then Continue For
                ' Within an element, elements (type 5) can neither be replaced nor serve as a
                ' replacement. Such targets are counted as skipped.
                If doel.Middel Is Nothing OrElse m.ArtType = 5 OrElse doel.Middel.ArtType = 5 Then
                    uitkomst.Overgeslagen += 1
                    Continue For
                End If
                Dim nieuw = doel.Middel
                ' Component descriptions are always capped at 255, post descriptions only when
                ' max255 is set.
                m.Omschrijving = afkappen(NieuweOmschrijving(m.Omschrijving, oudeNaam(m.ArtType, m.ArtId), nieuw.Omschrijving, wissels), 255)
                m.ArtType = nieuw.ArtType : m.ArtId = nieuw.ArtId : m.Code = nieuw.Code : m.Eenheid = nieuw.Eenheid
                m.KostMateriaal = nieuw.KostMateriaal : m.KostMaterieel = nieuw.KostMaterieel
                m.KostOnderaanneming = nieuw.KostOnderaanneming : m.Norm = nieuw.Norm : m.Uurkost = nieuw.Uurkost : m.ArbeidId = nieuw.ArbeidId
                m.FctMateriaal1 = nieuw.FctMateriaal1 : m.FctMateriaal2 = nieuw.FctMateriaal2 : m.FctMateriaal3 = nieuw.FctMateriaal3
                m.FctMaterieel1 = nieuw.FctMaterieel1 : m.FctMaterieel2 = nieuw.FctMaterieel2 : m.FctMaterieel3 = nieuw.FctMaterieel3
                m.FctOnderaanneming1 = nieuw.FctOnderaanneming1 : m.FctOnderaanneming2 = nieuw.FctOnderaanneming2 : m.FctOnderaanneming3 = nieuw.FctOnderaanneming3
                m.IsNieuw = True
                uitkomst.Middelen += 1 : uitkomst.Elementen.Add(m.CompositionId)
            Next

            ' 2. Posten vervangen.
            For Each lijn In lijnen
                If Not lijn.IsPost Then Continue For
                Dim doel As VervangDoel = Nothing
                ' A target without a post replacement leaves posts with that key unchanged, even
                ' if its components were replaced in step 1.
                If Not doelen.TryGetValue(Sleutel(lijn.ArtType, lijn.ArtId, lijn.Code, lijn.Omschrijving), doel) OrElse doel.Post Is Nothing Then Continue For
                Dim p = doel.Post.Lijn
                Dim vervangenOmschrijving = NieuweOmschrijving(lijn.Omschrijving, oudeNaam(lijn.ArtType, lijn.ArtId), p.Omschrijving, wissels)
                If p.ArtType = 5 Then
                    If Not lijn.IsElement OrElse lijn.CompositionId = 0 Then
                        ' Temporary ids are negative and strictly decreasing: voorlopig 3 gives
                        ' -1, and -2 gives -3. ByRef keeps them unique across calls.
                        voorlopig = Math.Min(voorlopig, 0) - 1 : lijn.CompositionId = voorlopig
                    Else
                        ' The old components go first, including any replaced in step 1, so the
                        ' element keeps only the new ones.
                        Dim cid = lijn.CompositionId : middelen.RemoveAll(Function(x) x.CompositionId = cid)
                    End If
                    For Each m In doel.Post.Middelen
                        ' Each component is copied, so the template's components are not shared
                        ' with this line.
                        Dim kopie = m.Kopie() : kopie.CompositionId = lijn.CompositionId : kopie.IsNieuw = True
                        middelen.Add(kopie)
                    Next
                    uitkomst.Elementen.Add(lijn.CompositionId)
                Else
                    If lijn.IsElement Then
                        Dim cid = lijn.CompositionId : middelen.RemoveAll(Function(x) x.CompositionId = cid)
                        ' The element no longer exists, so step 3 must not recalculate it.
                        uitkomst.Elementen.Remove(cid)
                    End If
                    lijn.CompositionId = 0 ' geen element
                End If
                lijn.ArtType = p.ArtType : lijn.ArtId = p.ArtId : lijn.Code = p.Code : lijn.ArtikelGewijzigd = True
                lijn.GroepId = p.GroepId : lijn.CatalogusId = p.CatalogusId
                lijn.LeverancierId = p.LeverancierId : lijn.Leverancier = p.Leverancier : lijn.Merk = p.Merk : lijn.Referentie = p.Referentie : lijn.Url = p.Url
                If afbeeldingOvernemen Then lijn.AfbeeldingId = p.AfbeeldingId
                ' Een eigen omschrijving blijft behouden, op de wissels na.
                lijn.Omschrijving = If(max255, afkappen(vervangenOmschrijving, 255), vervangenOmschrijving)
                ' An empty unit keeps the post's current unit.
                If p.Eenheid <> "" Then lijn.Eenheid = p.Eenheid
                lijn.KostMateriaal = p.KostMateriaal : lijn.KostMaterieel = p.KostMaterieel
                lijn.KostOnderaanneming = p.KostOnderaanneming : lijn.Norm = p.Norm : lijn.Uurkost = p.Uurkost : lijn.ExtraKost = 0
                lijn.FactorMateriaal = p.FactorMateriaal : lijn.FactorArbeid = p.FactorArbeid : lijn.FactorMaterieel = p.FactorMaterieel
                ' The lock is cleared here and set again only for elements whose target asks for
                ' it, after recalculation.
                lijn.FactorOnderaanneming = p.FactorOnderaanneming : lijn.Prijstype = p.Prijstype : lijn.ArbeidId = p.ArbeidId : lijn.Vergrendeld = False
                If lijn.IsElement Then
                    Dim cid = lijn.CompositionId
                    ' This runs after all cost fields and components are in place, since the
                    ' recalculation works from them.
                    Offerteberekening.HerrekenElement(lijn, middelen.Where(Function(x) x.CompositionId = cid))
                    If doel.Post.PrijsVergrendelen Then lijn.Vergrendeld = True
                Else
                    Offerteberekening.BerekenPost(lijn)
                End If
                uitkomst.Posten += 1 : uitkomst.Gewijzigd.Add(lijn)
            Next

            ' 3. De overige elementen met vervangen bestanddelen herberekenen.
            For Each l In lijnen
                ' Posts already recalculated in step 2 are skipped. This step runs last because
                ' step 2 can still remove or add components.
                If l.IsPost AndAlso l.IsElement AndAlso Not uitkomst.Gewijzigd.Contains(l) AndAlso uitkomst.Elementen.Contains(l.CompositionId) Then
                    Dim cid = l.CompositionId
                    Offerteberekening.HerrekenElement(l, middelen.Where(Function(x) x.CompositionId = cid))
                End If
            Next

            Return uitkomst
        End Function

    End Module
End Namespace
