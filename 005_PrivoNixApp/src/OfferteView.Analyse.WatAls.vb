Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Afdrukken
Imports PrivoNix.Contract
Imports PrivoNix.Offertes

Partial Public Class OfferteView
    Inherits UserControl
    Implements IHerkenbaar, ILaadbaar

    '=====================================================================================
    '  De analyse van de offerte: verkoop, kost en marge, met een "wat als"-deel.
    '
    '  Per soort (materiaal, arbeid, materieel, onderaanneming) verschuift een schuiver de
    '  opslag in procentpunten; posten met een vergrendelde prijs blijven zoals ze zijn.
    '  Met een doelmarge ("ik wil op de hele offerte 28 %") wordt zelf de opslag gezocht
    '  die nodig is. De posten veranderen pas bij expliciet drukken op Toepassen, in één
    '  klap terug te nemen met Ctrl+Z.
    '=====================================================================================

#Region "Analyse"

    ''' <summary>Het interactieve venster: verkoop, kost en marge van de offerte naast elkaar,
    ''' met per soort een schuiver die zegt hoeveel opslag die post krijgt. Wijzigingen hier
    ''' veranderen de offerte pas bij bevestigen, dus open staan terwijl je de rest van de
    ''' offerte bewerkt is ongevaarlijk.</summary>
    Partial Private Class Analyse
        Inherits Window

        Private ReadOnly _scherm As OfferteView
        ''' <summary>De lopende prijsberekening; wordt afgebroken als het venster sluit.</summary>
        Private _prijsStop As System.Threading.CancellationTokenSource

        Private _watAlsUitkomst As ContentControl
        Private _watAlsLater As DispatcherTimer                   ' de debounce voor ToonWatAls

        ''' <summary>
        ''' Markup on cost, unlike the margin on sales further on. A sale of 125 on a cost of 100
        ''' gives 25 %. With no cost it returns Nothing.
        ''' </summary>
        Private Shared Function Opslag(verkoop As Double, kost As Double) As Double?
            If kost = 0 Then Return Nothing
            Return (verkoop - kost) / kost * 100
        End Function

#Region "wat als"

        ''' <summary>Het "wat als"-vak: kolommen per soort (opslag nu + schuiver + "meenemen
        ''' voor de doelmarge"), daarnaast de doelmarge-invoer met de knop "Opslag zoeken",
        ''' en daaronder de uitkomst: verkoop, winst, marge, winst per uur, marge per soort en
        ''' hoeveel posten vergrendeld zijn. Het berekent enkel op de kopie; op de posten
        ''' verandert het pas bij Toepassen.</summary>
        Private Function WatAlsVak(totaal As Cijfers) As Control
            Dim toon As New StackPanel With {.Spacing = 10}
            Dim uitleg = Kaart.CreateTextBlock(
                "Schuif aan de opslag per soort (in procentpunten: 25 % wordt 30 % bij +5) " &
                "en zie meteen wat de offerte dan opbrengt. Of geef een doelmarge: dan " &
                "zoekt de ERP de opslag die nodig is. Pas bij Toepassen verandert de " &
                "offerte (Ctrl+Z maakt het ongedaan). Posten met een vergrendelde prijs " &
                "blijven zoals ze zijn.", "Muted")
            uitleg.TextWrapping = TextWrapping.Wrap
            toon.Children.Add(uitleg)

            ' per soort: (verkoop, kost) uit de totalen, zo te zien wat de schuiver verandert
            Dim verkoopEnKost = {
                (totaal.VerkoopMat, totaal.KostMat),
                (totaal.VerkoopArb, totaal.KostArb),
                (totaal.VerkoopMatl, totaal.KostMatl),
                (totaal.VerkoopOa, totaal.KostOa)
            }
            Dim kolommen As New WrapPanel With {.Orientation = Orientation.Horizontal,
                                                .ItemSpacing = 18, .LineSpacing = 10}
            For i = 0 To 3
                ' A category without cost is hidden, unless it still carries a shift; then it
                ' stays visible so the shift can be seen and moved back.
                If verkoopEnKost(i).Item2 = 0 AndAlso _delta(i) = 0 Then Continue For
                ' VB shares one loop variable across iterations. Without this copy, every handler
                ' below would see the final value 4 and index out of range.
                Dim soort = i
                Dim bestaandeOpslag = Opslag(verkoopEnKost(i).Item1, verkoopEnKost(i).Item2)

                Dim kolom = New StackPanel With {.Spacing = 4, .Width = 230}
                kolom.Children.Add(New TextBlock With {
                    .Text = VTF($"Opslag {Vt(OpslagSoorten(i)).ToLowerInvariant()}"),
                    .FontWeight = FontWeight.SemiBold})
                kolom.Children.Add(Kaart.CreateTextBlock(If(bestaandeOpslag.HasValue,
                    VTF($"nu gemiddeld {Fmt.Pct(bestaandeOpslag, 1)}"), "geen kost"), "Muted"))
                Dim percentLabel = New TextBlock With {.FontWeight = FontWeight.SemiBold}
                Dim toonPercentage = New Action(Sub()
                                           ' Without cost there is no current markup, so only the
                                           ' points are shown. Otherwise it shows the new markup,
                                           ' e.g. 25 % with +5 gives 30 %.
                                           percentLabel.Text = If(bestaandeOpslag Is Nothing,
                                               $"+{_delta(soort):0.0} %", $"→ {Fmt.Pct(bestaandeOpslag + _delta(soort), 1)}")
                                       End Sub)
                toonPercentage()

                ' These bounds match the clamp in ZoekDoelmarge. Snapping keeps values on 0.5
                ' steps.
                Dim schuif As New Slider With {
                    .Minimum = -30, .Maximum = 60, .Value = _delta(soort),
                    .SmallChange = 0.5, .LargeChange = 5, .TickFrequency = 0.5,
                    .IsSnapToTickEnabled = True}
                ToolTip.SetTip(schuif, "Procentpunten bij de opslag van elke post. " &
                    "Pijltjes: per 0,5; PageUp/PageDown: per 5.")
                ' The label updates at once; the result card waits for the debounce.
                AddHandler schuif.ValueChanged, Sub(s, e)
                                                    _delta(soort) = schuif.Value
                                                    toonPercentage()
                                                    WatAlsLater()
                                                End Sub
                kolom.Children.Add(schuif)
                kolom.Children.Add(percentLabel)

                ' meenemen voor de doelmarge
                Dim meenemen As New CheckBox With {
                    .Content = "meenemen voor de doelmarge",
                    .IsChecked = _doelMee(soort), .FontSize = 12}
                ' IsChecked is nullable; comparing with True turns an undetermined state into
                ' False.
                AddHandler meenemen.IsCheckedChanged, Sub(s, e) _doelMee(soort) = meenemen.IsChecked = True
                kolom.Children.Add(meenemen)

                kolommen.Children.Add(kolom)
            Next
            Dim doelmargeKolom As New StackPanel With {.Spacing = 6, .Width = 260}
            doelmargeKolom.Children.Add(New TextBlock With {.Text = "Doelmarge",
                                                .FontWeight = FontWeight.SemiBold})
            doelmargeKolom.Children.Add(Kaart.CreateTextBlock(
                VTF($"nu {If(totaal.Marge.HasValue, Fmt.Pct(totaal.Marge, 1), "—")} op de hele offerte"),
                "Muted"))
            Dim doelmargeRij = New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 6}
            Dim doelmargeVak As New TextBox With {.Text = _doelmarge, .Width = 70,
                                                  .HorizontalContentAlignment = HorizontalAlignment.Right,
                                                  .Watermark = "bv. 28"}
            AddHandler doelmargeVak.TextChanged, Sub(s, e) _doelmarge = doelmargeVak.Text
            doelmargeRij.Children.Add(doelmargeVak)
            doelmargeRij.Children.Add(New TextBlock With {.Text = "%",
                                                      .VerticalAlignment = VerticalAlignment.Center})
            Dim zoekKnop As New Button With {.Content = "Opslag zoeken"}
            zoekKnop.Classes.Add("Secondary")
            ToolTip.SetTip(zoekKnop, "Zoekt hoeveel procentpunt de aangevinkte soorten " &
                "samen moeten stijgen (of dalen) om die marge te halen.")
            AddHandler zoekKnop.Click, Sub(s, e) ZoekDoelmarge()
            doelmargeRij.Children.Add(zoekKnop)
            doelmargeKolom.Children.Add(doelmargeRij)
            ' Handled, so Enter goes no further than starting the search.
            AddHandler doelmargeVak.KeyDown, Sub(s, e)
                                                 If e.Key = Key.Enter Then
                                                     e.Handled = True
                                                     ZoekDoelmarge()
                                                 End If
                                             End Sub
            kolommen.Children.Add(doelmargeKolom)
            toon.Children.Add(kolommen)

            _watAlsUitkomst = New ContentControl()
            toon.Children.Add(_watAlsUitkomst)
            ToonWatAls()
            Return toon
        End Function

        ''' <summary>Kort na de laatste van een reeks "wat als"-wijzigingen wordt de uitkomst
        ''' opnieuw getoond, zodat een toets ingedrukt houden de kaart niet telkens opnieuw
        ''' opbouwt.</summary>
        Private Sub WatAlsLater()
            ' The timer is created once. Stop then Start restarts the 120 ms window, so only the
            ' last change in a burst redraws.
            If _watAlsLater Is Nothing Then
                _watAlsLater = New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(120)}
                AddHandler _watAlsLater.Tick, Sub(s, e)
                                                  ' Stopped in Tick so each start yields a single
                                                  ' redraw.
                                                  _watAlsLater.Stop()
                                                  ToonWatAls()
                                              End Sub
            End If
            _watAlsLater.Stop()
            _watAlsLater.Start()
        End Sub

        ''' <summary>"Opslag zoeken": de opslag van de aangevinkte soorten samen die nodig is
        ''' om die marge te halen. Zet de aangevinkte soorten eerst op nul en dan op 10
        ''' procentpunt, en leidt uit het verschil in verkoop de stijging per procentpunt af
        ''' (die is recht evenredig). Alleen de aangevinkte soorten gaan mee in de berekening
        ''' en stijgen, de rest blijft zoals ze stond; de schuivers lopen mee.</summary>
        Private Sub ZoekDoelmarge()
            Dim doel As Double
            ' The % sign is stripped so "28 %" parses. At 100 the divisor 1 − target/100 becomes
            ' zero, so the range excludes both ends.
            If Not OfferteRij.LeesGetal(_doelmarge.Replace("%", ""), doel) OrElse doel <= -100 OrElse doel >= 100 Then
                _watAlsUitkomst.Content = Kaart.CreateTextBlock("Geef een doelmarge tussen −100 en 100 %, bv. 28.", "Muted")
                Return
            End If

            ' de kost per soort nu
            Dim totaal = Offerteberekening.Totalen(_scherm._rijen.Select(Function(x) x.Lijn).ToList())
            Dim kostVan() As Double = {totaal.KostMateriaal, totaal.KostArbeid,
                                       totaal.KostMaterieel, totaal.KostOnderaanneming}
            ' Only checked categories with cost can move the sale; unchecked ones stay out of the
            ' search.
            Dim soorten = Enumerable.Range(0, 4).Where(Function(i) _doelMee(i) AndAlso kostVan(i) <> 0).ToList()
            If soorten.Count = 0 Then
                _watAlsUitkomst.Content = Kaart.CreateTextBlock("Vink minstens één soort aan om mee te nemen.", "Muted")
                Return
            End If

            ' de verkoopstijging per procentpunt van de aangevinkte soorten, gemeten tussen
            ' 0 en 10 procentpunt
            Dim opNul = CType(_delta.Clone(), Double())
            For Each i In soorten : opNul(i) = 0 : Next
            Dim opTien = CType(opNul.Clone(), Double())
            For Each i In soorten : opTien(i) = 10 : Next
            Dim bijNul = _scherm.OpslagVoorbeeld(opNul)
            ' The sale gain per point is measured over 10 points and then taken as linear. For
            ' example, a sale 2,000 higher at +10 than at 0 gives 200 per point.
            Dim stijgingBij1 = (_scherm.OpslagVoorbeeld(opTien).Verkoop - bijNul.Verkoop) / 10
            ' If there is no gain, the division below would blow up. That happens when the checked
            ' categories only hold locked prices.
            If stijgingBij1 <= 0.000001 Then
                _watAlsUitkomst.Content = Kaart.CreateTextBlock(
                    "De aangevinkte soorten hebben geen kost (of enkel " &
                    "vergrendelde prijzen): daar valt niets te verschuiven.", "Muted")
                Return
            End If

            ' kost / (1 − doelmarge) is de verkoop die de doelmarge geeft; het verschil met de
            ' verkoop nu, gedeeld door de stijging per procentpunt, is de opslag die de
            ' aangevinkte soorten daarvoor samen nodig hebben.
            Dim nodig = Math.Round((bijNul.Kost / (1 - doel / 100) - bijNul.Verkoop) / stijgingBij1, 1)
            For Each i In soorten
                ' Every checked category gets the same shift, clamped to the slider range of −30
                ' to 60. Once clamped, the target margin is not reached.
                _delta(i) = Math.Max(-30, Math.Min(60, nodig))
            Next
            ' Rebuild so the sliders show the new shifts.
            Bouw()
        End Sub

        ''' <summary>De kaart onder de "Wat als"-invoer: verkoop, winst, marge... van de kopie
        ''' met de toegevoegde opslag, naast die van de offerte nu. Berekent dus enkel op de
        ''' kopie; wijzigingen op de offerte veranderen de kaart pas als je erna iets intikt of
        ''' verschuift. Toepassen op de posten doet de eigenaar, in één klap ongedaan te maken
        ''' met Ctrl+Z.</summary>
        Private Sub ToonWatAls()
            ' Nothing to fill until WatAlsVak has created the host.
            If _watAlsUitkomst Is Nothing Then Return
            ' Totals are taken from the current rows on each call, so edits to the quote show up
            ' at the next redraw.
            Dim totaal = Offerteberekening.Totalen(_scherm._rijen.Select(Function(x) x.Lijn).ToList())
            Dim toon As New StackPanel With {.Spacing = 8, .Margin = New Thickness(0, 4, 0, 0)}
            ' With no shift at all, the preview would equal the quote, so only a hint is shown.
            If _delta.All(Function(x) x = 0) Then
                toon.Children.Add(Kaart.CreateTextBlock("Schuif aan een opslag of geef een doelmarge om te zien wat het opbrengt.", "Muted"))
                _watAlsUitkomst.Content = toon
                Return
            End If
            Dim watAls = _scherm.OpslagVoorbeeld(_delta)

            ' Margin is on sales: 125 sale on 100 cost gives 20 %, where the markup is 25 %. With
            ' no sale it is Nothing and shows as "—".
            Dim marge = If(totaal.Verkoop = 0, CType(Nothing, Double?), (totaal.Verkoop - totaal.Kost) / totaal.Verkoop * 100)
            Dim margeAls = If(watAls.Verkoop = 0, CType(Nothing, Double?), (watAls.Verkoop - watAls.Kost) / watAls.Verkoop * 100)
            Dim stijging = watAls.Verkoop - totaal.Verkoop

            Dim overzicht As New WrapPanel With {.Orientation = Orientation.Horizontal, .ItemSpacing = 28}
            overzicht.Children.Add(Vergelijking("Verkoop", Fmt.Euro(totaal.Verkoop), Fmt.Euro(watAls.Verkoop),
                String.Concat(If(stijging >= 0, "+", "−"), Fmt.Euro(Math.Abs(stijging))), stijging >= 0))
            overzicht.Children.Add(Vergelijking("Winst", Fmt.Euro(totaal.Verkoop - totaal.Kost),
                Fmt.Euro(watAls.Verkoop - watAls.Kost), "", watAls.Verkoop - watAls.Kost >= totaal.Verkoop - totaal.Kost))
            overzicht.Children.Add(Vergelijking("Marge",
                If(marge.HasValue, Fmt.Pct(marge, 1), "—"), If(margeAls.HasValue, Fmt.Pct(margeAls, 1), "—"),
                "", Not IsLaag(margeAls, watAls.Verkoop - watAls.Kost)))
            If watAls.Uren > 0 Then
                overzicht.Children.Add(Vergelijking("Winst per uur (arbeid)",
                    Fmt.Prijs((totaal.VerkoopArbeid - totaal.KostArbeid) / totaal.Uren),
                    Fmt.Prijs((watAls.VerkoopArbeid - watAls.KostArbeid) / watAls.Uren), "", True))
            End If
            toon.Children.Add(overzicht)

            ' de marge per soort, als één zin
            Dim soorten = {("Materiaal", totaal.VerkoopMateriaal, watAls.VerkoopMateriaal, totaal.KostMateriaal),
                           ("Arbeid", totaal.VerkoopArbeid, watAls.VerkoopArbeid, totaal.KostArbeid),
                           ("Materieel", totaal.VerkoopMaterieel, watAls.VerkoopMaterieel, totaal.KostMaterieel),
                           ("Onderaanneming", totaal.VerkoopOnderaanneming, watAls.VerkoopOnderaanneming, totaal.KostOnderaanneming)}.
                Where(Function(s) s.Item4 <> 0).
                Select(Function(s)
                           Dim margeNu = If(s.Item2 <> 0, (s.Item2 - s.Item4) / s.Item2 * 100, 0.0)
                           Dim watAlsMarge = If(s.Item3 <> 0, (s.Item3 - s.Item4) / s.Item3 * 100, 0.0)
                           Return $"{Vt(s.Item1)} {Fmt.Pct(margeNu, 1)} → {Fmt.Pct(watAlsMarge, 1)}"
                       End Function)
            toon.Children.Add(Kaart.CreateTextBlock(Vt("Marge per soort: ") & String.Join("  ·  ", soorten), "Muted"))

            ' Only posts are counted, and only the locked ones.
            Dim vergrendeld = _scherm._rijen.Where(Function(x) x.Lijn.IsPost AndAlso x.Lijn.Vergrendeld).Count()
            If vergrendeld > 0 Then
                toon.Children.Add(Kaart.CreateTextBlock(VTF(
                    $"{vergrendeld} post{VerkoopTaal.PluralSuffix(vergrendeld, "en")} met een vergrendelde prijs {If(vergrendeld = 1, Vt("blijft", "ww"), Vt("blijven", "ww"))} zoals {If(vergrendeld = 1, Vt("ze is", "ww"), Vt("ze zijn", "ww"))}."), "Muted"))
            End If

            ' de slotkaart: de toegevoegde opslag de offerte in, of het terugzetten
            Dim knoppen As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
            ' Disabled when the quote may not be changed; the tooltip below gives the reason.
            Dim toepassen As New Button With {.Content = "Toepassen op de posten", .IsEnabled = _scherm.KanStappen}
            toepassen.Classes.Add("Primary")
            ToolTip.SetTip(toepassen, If(_scherm.KanStappen,
                "Zet deze opslag op de posten van de offerte (één stap: Ctrl+Z maakt het ongedaan). " &
                "Daarna nog bewaren.", "Je kan deze offerte niet wijzigen (rechten, vergrendeld of in gebruik)."))
            AddHandler toepassen.Click, Sub(s, e)
                                            ' Take the copy first, because Array.Clear zeroes
                                            ' _delta in place. The posts get the shift and the
                                            ' sliders return to zero, since the shift now sits in
                                            ' the posts.
                                            Dim delta = CType(_delta.Clone(), Double())
                                            Array.Clear(_delta, 0, 4)
                                            _scherm.PasOpslagToeOpOfferte(delta)
                                        End Sub
            Dim terugzetten As New Button With {.Content = "Terugzetten"}
            terugzetten.Classes.Add("Secondary")
            AddHandler terugzetten.Click, Sub(s, e)
                                              ' All four shifts go back to 0. A rebuild is needed
                                              ' because the sliders hold their own values.
                                              Array.Clear(_delta, 0, 4)
                                              Bouw()
                                          End Sub
            knoppen.Children.Add(toepassen)
            knoppen.Children.Add(terugzetten)
            toon.Children.Add(knoppen)
            _watAlsUitkomst.Content = toon
        End Sub

        ''' <summary>Een titel met daaronder de waarde nu → de waarde met de opslag, optioneel
        ''' met een gekleurde toelichting ernaast; wat slechter wordt, staat in het rood.</summary>
        Private Shared Function Vergelijking(titel As String, toen As String, dan As String,
                                             extra As String, goed As Boolean) As Control
            Dim blok As New StackPanel With {.Spacing = 1}
            blok.Children.Add(New TextBlock With {.Text = titel, .FontSize = 12,
                                                  .Foreground = Thema.Borstel("#5F6773")})
            Dim waardes As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
            waardes.Children.Add(New TextBlock With {.Text = toen, .FontSize = 15,
                .Foreground = Thema.Borstel("#5F6773"), .VerticalAlignment = VerticalAlignment.Center})
            waardes.Children.Add(New TextBlock With {.Text = "→", .FontSize = 15,
                .Foreground = Thema.Borstel("#9AA3AE"), .VerticalAlignment = VerticalAlignment.Center})
            waardes.Children.Add(New TextBlock With {.Text = dan, .FontSize = 18, .FontWeight = FontWeight.SemiBold,
                .Foreground = Thema.Borstel(If(goed, "#1F2933", "#C53030")), .VerticalAlignment = VerticalAlignment.Center})
            ' An empty note adds no element.
            If extra <> "" Then
                waardes.Children.Add(New TextBlock With {
                    .Text = extra, .FontSize = 12,
                    .Foreground = Thema.Borstel(If(goed, "#2F7D32", "#C53030")),
                    .VerticalAlignment = VerticalAlignment.Center
                })
            End If
            blok.Children.Add(waardes)
            Return blok
        End Function
#End Region

        Private Sub OnLaterTick(s As Object, e As EventArgs)
            ' Stopped first so each start leads to a single rebuild.
            _later.Stop()
            Bouw()
        End Sub

        Private Sub OnKeyDownSluit(s As Object, e As KeyEventArgs)
            ' Escape and F9 both close the window.
            If e.Key = Key.Escape OrElse e.Key = Key.F9 Then
                e.Handled = True
                MyBase.Close()
            End If
        End Sub

        Private Sub OnWindowClosing(s As Object, e As WindowClosingEventArgs)
            ' Saved while closing, before the window is gone.
            OnthoudPositie()
        End Sub

        Private Sub OnWindowClosedAnnuleer(s As Object, e As EventArgs)
            ' The price calculation may not have started, hence the null check.
            _prijsStop?.Cancel()
        End Sub

        Private Sub OnBouwVerzoek(s As Object, e As EventArgs)
            Bouw()
        End Sub
    End Class
#End Region
End Class
