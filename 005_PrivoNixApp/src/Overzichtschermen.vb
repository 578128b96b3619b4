' Builds Avalonia overview screens: a header above a tab control whose first tab loads a summary
' in the background, next to a list tab and optionally a custom view tab. The invoice, quote and
' work order builders turn overview data into KPI cards, bar charts, ring charts, bar lists and
' read-only grids, placed two cards per row. Clicks on cards, chart segments and bars call back
' into the screen through the ToonLijst and ToonFilter delegates with a filter number and values.
' Double-clicks on grid rows open the document through the services object.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Markup.Xaml.MarkupExtensions
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Documenten

''' <summary>
''' Bouwblokken voor overzichtschermen met grafieken: kaartjes, een rij
''' naast elkaar en het samenstellen van een volledig overzicht.
''' </summary>
Public Module Overzichtschermen
    ''' <summary>
    ''' Callback that switches the screen to its list with a filter number and search text; the
    ''' summaries here always pass an empty search text.
    ''' </summary>
    Public Delegate Sub ToonLijst(filter As Integer, zoek As String)
    ''' <summary>
    ''' Callback that narrows a list to one field value; every call in this module passes Nothing as
    ''' the date.
    ''' </summary>
    Public Delegate Sub ToonFilter(keuze As Integer, veld As String, waarde As String, vanaf As Date?)

    ' ---------- een scherm samenstellen ----------
    ' Een begin-overzicht ("wat is er aan de hand?") met een lijst ernaast.

    Public Function MetOverzicht(kop As Control, lijst As Control, laad As Func(Of Task(Of Control)), Optional eigen As EigenWeergave = Nothing) As (Control, TabControl)
        ' The overview tab shows a skeleton placeholder until laad completes, so the screen
        ' appears before the data arrives.
        Dim begin = New ContentControl With {.Content = Kaart.Skelet(4)}
        Dim tabs As New TabControl With {.Padding = New Thickness(0, 10, 0, 0)}
        Dim overzicht As New TabItem With {.Header = "Overzicht", .FontSize = 14}
        overzicht.Content = New ScrollViewer With {.Content = begin, .Padding = New Thickness(0, 0, 14, 0)}
        tabs.Items.Add(overzicht)
        Dim lijstTabje As New TabItem With {.Header = "Lijst", .FontSize = 14, .Content = lijst}
        tabs.Items.Add(lijstTabje)
        If eigen IsNot Nothing Then VoegEigenToe(tabs, eigen)
        ' The lambdas capture bezig, which stops overlapping loads: if the tab is selected again
        ' while an await is pending, the new call returns at once.
        Dim bezig As Boolean = False
        Dim laadBegin = Async Sub()
                            If bezig Then Exit Sub
                            bezig = True
                            Try
                                ' Each selection of the overview tab rebuilds the content from a
                                ' new laad call, so the figures are reloaded and not kept from an
                                ' earlier visit.
                                begin.Content = Await laad()
                            Catch ex As Exception
                                ' A failed load replaces the skeleton with a muted message that
                                ' holds the exception text. The Finally still clears bezig, so the
                                ' next selection tries again.
                                begin.Content = Kaart.CreateTextBlock(VertaalFuncties.Vt("Overzicht laden lukte niet: ") & ex.Message, "Muted")
                            Finally
                                bezig = False
                            End Try
                        End Sub
        ' The Source check ignores SelectionChanged events that bubble up from controls inside the
        ' tabs, such as a grid in the list. Without it they would start reloads.
        AddHandler tabs.SelectionChanged, Sub(s, e)
                                              If e.Source Is tabs AndAlso tabs.SelectedItem Is overzicht Then laadBegin()
                                          End Sub
        Dim paneel As New Grid With {.RowDefinitions = New RowDefinitions("Auto,*")}
        paneel.Children.Add(kop)
        Grid.SetRow(tabs, 1)
        paneel.Children.Add(tabs)
        tabs.SelectedIndex = 0
        Standaardtab.Koppel(tabs, Standaardtab.TitelVan(kop))
        ' The first load is posted to the dispatcher, so it runs after this setup and after
        ' Koppel. It runs only if the overview tab is still selected then.
        Dispatcher.UIThread.Post(Sub() If tabs.SelectedItem Is overzicht Then laadBegin())
        ' The grid and the tab control are both returned, so the caller can add tabs or change the
        ' selection later.
        Return (paneel, tabs)
    End Function

    ' Een extra tabblad "Mijn weergave" bij een bestaande reeks tabbladen.
    Public Sub VoegEigenToe(tabs As TabControl, eigen As EigenWeergave, Optional positie As Integer = -1)
        Dim mijn As New TabItem With {.Header = "Mijn weergave", .FontSize = 14, .Content = eigen}
        ToolTip.SetTip(mijn, "Zelf kolommen kiezen, filteren zoals in Excel en bewaren. De lijst ernaast blijft zoals ze is.")
        ' Valid positions run from 0 to Items.Count inclusive. The default -1 and any out-of-range
        ' value append the tab, so with two tabs both 2 and 5 put it last.
        If positie >= 0 AndAlso positie <= tabs.Items.Count Then
            tabs.Items.Insert(positie, mijn)
        Else
            tabs.Items.Add(mijn)
        End If
        ' EersteKeerAsync is awaited each time this tab is selected, with the same Source filter
        ' used for the overview tab.
        AddHandler tabs.SelectionChanged, Async Sub(s, e)
                                              If e.Source Is tabs AndAlso tabs.SelectedItem Is mijn Then Await eigen.EersteKeerAsync()
                                          End Sub
    End Sub

    ' Herschikt een scherm waar het overzicht eerst de hele breedte had: lijst en
    ' eigen weergave komen in een tabblad "Lijst" naast elkaar.
    Public Sub MetLijstEnEigen(scherm As Grid, eigen As EigenWeergave)
        ' The header is the first child in row 0. Every other child counts as list content,
        ' including further children in row 0.
        Dim kop = scherm.Children.FirstOrDefault(Function(c) Grid.GetRow(c) = 0)
        Dim lijst = scherm.Children.Where(Function(c) c IsNot kop).ToList
        ' The heights of all rows after the first are copied, so the list keeps its own layout
        ' inside the nested grid.
        Dim rijen = scherm.RowDefinitions.Skip(1).Select(Function(r) r.Height).ToList
        ' The children are detached here before they go into lijstPaneel, because an Avalonia
        ' control can have only one parent.
        scherm.Children.Clear()
        Dim lijstPaneel As New Grid
        For Each h In rijen
            lijstPaneel.RowDefinitions.Add(New RowDefinition(h))
        Next
        For Each c In lijst
            ' Each list child moves up one row because the header row is gone. Math.Max keeps
            ' extra row-0 children at 0; a child in row 2 ends up in row 1.
            Grid.SetRow(c, Math.Max(0, Grid.GetRow(c) - 1))
            lijstPaneel.Children.Add(c)
        Next
        Dim tabs As TabControl = New TabControl With {.Padding = New Thickness(0, 10, 0, 0)}
        tabs.Items.Add(New TabItem With {.Header = "Lijst", .FontSize = 14, .Content = lijstPaneel})
        VoegEigenToe(tabs, eigen)
        ' When no header was found, kop is Nothing and goes to TitelVan as it is.
        Standaardtab.Koppel(tabs, Standaardtab.TitelVan(kop))
        ' The screen is cut down to a header row and one row that fills the rest and holds the new
        ' tabs.
        scherm.RowDefinitions = New RowDefinitions("Auto,*")
        If kop IsNot Nothing Then scherm.Children.Add(kop)
        Grid.SetRow(tabs, 1)
        scherm.Children.Add(tabs)
    End Sub

    ' Een control klikbaar maken.
    Private Function Klikbaar(c As Control, actie As Action, uitleg As String) As Control
        ' The handler runs actie on any pointer press on the control. The hand cursor and tooltip
        ' show the user that the control can be clicked.
        c.Cursor = New Cursor(StandardCursorType.Hand)
        ToolTip.SetTip(c, uitleg)
        AddHandler c.PointerPressed, Sub(s, e) actie()
        Return c
    End Function

    ' ---------- kaartjes en hun rangschikking ----------

    Private Function Kop(titel As String, uitleg As String) As Control
        ' A section title above a muted explanation that wraps, so long explanations stay inside
        ' the card width.
        Dim hoofd As New StackPanel With {.Spacing = 2}
        hoofd.Children.Add(Kaart.CreateTextBlock(titel, "SectionTitle"))
        Dim uitlegTekst = Kaart.CreateTextBlock(uitleg, "Muted")
        uitlegTekst.TextWrapping = TextWrapping.Wrap
        hoofd.Children.Add(uitlegTekst)
        Return hoofd
    End Function

    ' Een kaartje met een titel en een uitleg: de uitleg staat meteen bij de
    ' grafiek, niet verstopt in een tooltip van die kaart.
    Private Function Kaartje(titel As String, uitleg As String, inhoud As Control) As Border
        ' The Card style class gives the border its look; the title block and the content are
        ' stacked 12 apart.
        Dim r As New Border
        r.Classes.Add("Card")
        Dim l As New StackPanel With {.Spacing = 12}
        l.Children.Add(Kop(titel, uitleg))
        l.Children.Add(inhoud)
        r.Child = l
        Return r
    End Function

    ' Naast elkaar, zoals op het projectoverzicht.
    Private Function Naast(links As Control, rechts As Control) As Control
        ' Passes the work to Projectoverzicht.Naast, so these screens use the same two-column
        ' layout.
        Return Projectoverzicht.Naast(links, rechts)
    End Function

    ''' <summary>
    ''' Gives the relative change as an arrow and a whole percentage. For nu 1200 and vorig 1000 it
    ''' shows ▲ 20%; for nu 800 it shows ▼ 20%. A zero previous value gives an empty string, which
    ''' also avoids dividing by zero.
    ''' </summary>
    Private Function Vergelijk(nu As Double, vorig As Double) As String
        If vorig = 0 Then Return ""
        Return VertaalFuncties.VtF($"{If(nu >= vorig, "▲", "▼")} {Math.Abs(nu - vorig) / Math.Abs(vorig):P0} t.o.v. vorige maand (zelfde dagen)")
    End Function

    ' ---------- de facturensamenvatting ----------

    Public Function Facturen(o As FactuurOverzicht, diensten As Diensten, toon As ToonLijst, toonFilter As ToonFilter) As Control
        ' Four KPI cards at the top, then two rows that each hold two cards.
        Dim r As New StackPanel With {.Spacing = 0}

        Dim kpis As New UniformGrid With {.Columns = 4, .Margin = New Thickness(0, 0, -12, 4)}
        ' Filter 1 lists unpaid invoices and filter 2 lists overdue ones. The ring chart below
        ' uses the same two numbers.
        kpis.Children.Add(Klikbaar(Kaart.KpiCard("Openstaand", Fmt.Euro(o.OpenBedrag), VertaalFuncties.VtF($"{o.OpenAantal} facturen nog niet (volledig) betaald"),
                "Alles wat klanten nog moeten betalen (incl. btw), min openstaande creditnota's. Klik voor de lijst.",
                "#5F6773", "#E3A21A"), Sub() toon(1, ""), "Toon de niet betaalde facturen"))
        ' The amount turns red only when at least one invoice is overdue.
        kpis.Children.Add(Klikbaar(Kaart.KpiCard("Vervallen", Fmt.Euro(o.VervallenBedrag), VertaalFuncties.VtF($"{o.VervallenAantal} facturen voorbij de vervaldag"),
                "Openstaand en de vervaldag is voorbij: hier horen aanmaningen bij. Klik voor de lijst.",
                If(o.VervallenAantal > 0, "#C53030", "#5F6773"), "#D64545"), Sub() toon(2, ""), "Toon de vervallen facturen"))
        kpis.Children.Add(Kaart.KpiCard("Gefactureerd deze maand", Fmt.Euro(o.DezeMaand), Vergelijk(o.DezeMaand, o.VorigeMaand),
                "Excl. btw, facturen min creditnota's, vergeleken met dezelfde dagen van vorige maand.", "#5F6773", "#0A72C2"))
        ' DagenTotBetaling can be Nothing when no payment falls in the period; a dash is shown
        ' instead of a number.
        kpis.Children.Add(Kaart.KpiCard("Betaald na gemiddeld", If(o.DagenTotBetaling Is Nothing, "—", VertaalFuncties.VtF($"{o.DagenTotBetaling.Value:0} dagen")),
                "factuurdatum tot laatste betaling, laatste 12 maanden",
                "Hoe snel klanten betalen: het gemiddelde aantal dagen tussen de factuurdatum en de laatste betaling, voor facturen die het voorbije jaar betaald werden.",
                "#5F6773", "#81C019"))
        r.Children.Add(kpis)

        ' de laatste 12 maanden als staafjes: betaald + nog open, samen één factuurbedrag
        Dim eerste = New Date(Date.Today.Year, Date.Today.Month, 1).AddMonths(-11)
        Dim maanden As New List(Of String), betaald As New List(Of Double), open As New List(Of Double)
        For i = 0 To 11
            Dim d = eerste.AddMonths(i)
            ' Months are matched by exact date, so Maand must be a first-of-month date at
            ' midnight. A month with no entry gives 0 for both series through ?. and If.
            Dim m = o.Maanden.FirstOrDefault(Function(x) x.Maand = d)
            maanden.Add(Fmt.MaandKort(d))
            betaald.Add(If(m?.Betaald, 0))
            open.Add(If(m?.Open, 0))
        Next
        Dim maandGrafiek = Kaartje("Gefactureerd per maand (incl. btw)", "De laatste 12 maanden. Oranje = van die facturen nog niet betaald.",
            Staafgrafiek.Maak(maanden,
                              {("Betaald", "#81C019", CType(betaald, IList(Of Double))), ("Nog open", "#E3A21A", CType(open, IList(Of Double)))},
                              AddressOf Fmt.EuroKort, 170, Nothing, False, Nothing))

        ' de ouderdom van het openstaand als ringgrafiek: hoeveel is van
        ' vandaag, hoeveel is een beetje te laat, hoeveel veel te laat
        Dim vakjes As New List(Of (String, String, Double)) From {
            ("Nog niet vervallen", "#81C019", o.Ouderdom(0)),
            ("1 - 30 dagen te laat", "#E3A21A", o.Ouderdom(1)),
            ("31 - 60 dagen", "#E07B39", o.Ouderdom(2)),
            ("61 - 90 dagen", "#D64545", o.Ouderdom(3)),
            ("Meer dan 90 dagen", "#8B1E1E", o.Ouderdom(4))
        }
        ' Segment 0 (not yet due) opens filter 1. Every later age segment opens filter 2, the full
        ' overdue list, not just that age range.
        Dim ringen = Kaartje("Hoe oud is wat open staat?", "Dagen na de vervaldag. Klik op een stuk voor de facturen.",
            Ringgrafiek.Maak(vakjes, AddressOf Fmt.EuroKort, "openstaand", Sub(i) toon(If(i = 0, 1, 2), ""), 150))
        r.Children.Add(Naast(maandGrafiek, ringen))

        ' wie draait op het openstaand: de top 10 als balken, en de allergrootste
        ' vervallen facturen als lijst
        Dim topKlanten = Balkenlijst.Maak((From k In o.Klanten
                                           Select (k.Klant, k.Bedrag,
                                                   VertaalFuncties.VtF($"{k.Aantal} fact.") & If(k.OudsteVervaldag.HasValue AndAlso k.OudsteVervaldag.Value < Date.Today,
                                                                            VertaalFuncties.VtF($", {(Date.Today - k.OudsteVervaldag.Value).Days} d te laat"), ""))).ToList,
            "#E3A21A", AddressOf Fmt.EuroKort, Sub(i) toonFilter(1, "Klant", o.Klanten(i).Klant, Nothing))

        ' A read-only grid with single selection; MaxHeight keeps a long list from stretching the
        ' card.
        Dim grootste As New DataGrid With {.AutoGenerateColumns = False,
            .IsReadOnly = True, .SelectionMode = DataGridSelectionMode.Single, .MaxHeight = 420}
        grootste.Columns.Add(Kolom.Tekst("Nummer", "Nummer", 100, 0, Nothing))
        grootste.Columns.Add(Kolom.Lang("Klant", "Klant", 140, Nothing, 2, True))
        grootste.Columns.Add(Kolom.Tekst("Vervaldag", "Vervaldag", 100, 0, "{0:dd/MM/yyyy}"))
        ' The amount format has three sections: positive, negative with a minus sign, and zero
        ' shown as € 0.
        grootste.Columns.Add(Kolom.Rechts("Open", "Openstaand", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 130, False))
        grootste.ItemsSource = o.Grootste
        EnterOpent.Aan(grootste)
        AddHandler grootste.DoubleTapped, Sub(s, e)
                                              ' If the double-tap happens without a selected
                                              ' FactuurKort row, TryCast gives Nothing and nothing
                                              ' opens. Otherwise the number and Soort choose the
                                              ' invoice view.
                                              Dim f = TryCast(grootste.SelectedItem, FactuurKort)
                                              If f IsNot Nothing Then diensten.Ga(VerkoopdocumentView.Factuur(diensten, f.Nummer, f.Soort))
                                          End Sub
        r.Children.Add(Naast(Kaartje("Wie moet het meeste betalen?", "Top 10 openstaand per klant. Klik op een klant voor zijn facturen.", topKlanten),
                             Kaartje("Grootste vervallen facturen", "Dubbelklik opent de factuur.", grootste)))

        Return r
    End Function

    ' ---------- de offertesamenvatting ----------

    Public Function Offertes(o As OfferteOverzicht, toon As ToonLijst, toonFilter As ToonFilter) As Control
        Dim r As New StackPanel

        ' Three cards. Only open offers (filter 0) and converted offers (filter 1) can be clicked;
        ' the card for this month cannot.
        Dim kpis As New UniformGrid With {.Columns = 3, .Margin = New Thickness(0, 0, -12, 4)}
        kpis.Children.Add(Klikbaar(Kaart.KpiCard("Open offertes", Fmt.Euro(o.OpenWaarde), VertaalFuncties.VtF($"{o.OpenAantal} offertes, nog geldig en niet omgezet"),
                "Offertes waar de klant nog op moet antwoorden (incl. btw). Klik voor de lijst.",
                "#5F6773", "#0A72C2"), Sub() toon(0, ""), "Toon de open offertes"))
        kpis.Children.Add(Kaart.KpiCard("Deze maand gemaakt", Fmt.Euro(o.DezeMaandWaarde), VertaalFuncties.VtF($"{o.DezeMaandAantal} offertes"),
                "Offertes met een datum deze maand (incl. btw).", "#5F6773", "#B8C0CA"))
        kpis.Children.Add(Klikbaar(Kaart.KpiCard("Omgezet", o.OmgezetPct.ToString("P0"), "van de waarde, offertes van de laatste 12 maanden",
                "Welk deel van de offertes (in waarde) een factuur, leveringsbon, bestelling of werkbon werd.",
                "#5F6773", "#81C019"), Sub() toon(1, ""), "Toon de omgezette offertes"))
        r.Children.Add(kpis)

        Dim eerste = New Date(Date.Today.Year, Date.Today.Month, 1).AddMonths(-11)
        Dim maanden As New List(Of String), omgezet As New List(Of Double), nietOmgezet As New List(Of Double)
        For i = 0 To 11
            Dim d = eerste.AddMonths(i)
            ' Months are matched on the tuple's first item, a first-of-month date. The second and
            ' third items are the converted and not-converted amounts.
            Dim m = o.Maanden.FirstOrDefault(Function(x) x.Item1 = d)
            maanden.Add(Fmt.MaandKort(d))
            omgezet.Add(m.Item2)
            nietOmgezet.Add(m.Item3)
        Next
        Dim maandGrafiek = Kaartje("Offertes per maand (incl. btw)", "Groen = omgezet, blauw = (nog) niet.",
            Staafgrafiek.Maak(maanden,
                              {("Omgezet", "#81C019", CType(omgezet, IList(Of Double))), ("Niet omgezet", "#0A72C2", CType(nietOmgezet, IList(Of Double)))},
                              AddressOf Fmt.EuroKort, 170, Nothing, False, Nothing))

        ' The third tuple item gives the bar value and the second gives the offer count in the
        ' note. A click on bar i filters on the customer o.Klanten(i).Item1.
        Dim grootste = Kaartje("Grootste open offertes per klant", "Klik op een klant voor zijn offertes.",
            Balkenlijst.Maak((From k In o.Klanten
                              Select (k.Item1, k.Item3, VertaalFuncties.VtF($"{k.Item2} off."))).ToList,
                "#0A72C2", AddressOf Fmt.EuroKort, Sub(i) toonFilter(0, "Klant", o.Klanten(i).Item1, Nothing)))
        r.Children.Add(Naast(maandGrafiek, grootste))

        Return r
    End Function

    ' ---------- de werkbonsamenvatting ----------

    Public Function Werkbonnen(o As WerkbonOverzicht, diensten As Diensten, toon As ToonLijst, toonFilter As ToonFilter) As Control
        Dim r As New StackPanel

        ' Four cards. Open work orders use filter 0 and finished, not yet invoiced ones use filter
        ' 1; the last two cards cannot be clicked.
        Dim kpis As New UniformGrid With {.Columns = 4, .Margin = New Thickness(0, 0, -12, 4)}
        kpis.Children.Add(Klikbaar(Kaart.KpiCard("Open werkbonnen", o.OpenAantal.ToString("N0"), "nog niet afgewerkt",
                "Werkbonnen die nog niet op afgewerkt staan (zonder geannuleerde). Klik voor de lijst.",
                "#5F6773", "#0A72C2"), Sub() toon(0, ""), "Toon de open werkbonnen"))
        ' The amount turns amber only when work orders are waiting to be invoiced.
        kpis.Children.Add(Klikbaar(Kaart.KpiCard("Af, nog te factureren", Fmt.Euro(o.TeFacturerenWaarde), VertaalFuncties.VtF($"{o.TeFacturerenAantal} werkbonnen"),
                "Afgewerkt maar nog niet gefactureerd: geld dat klaarligt. Klik voor de lijst (en factureer ze in één keer).",
                If(o.TeFacturerenAantal > 0, "#B7791F", "#5F6773"), "#E3A21A"), Sub() toon(1, ""), "Toon de werkbonnen om te factureren"))
        kpis.Children.Add(Kaart.KpiCard("Gepland komende 7 dagen", o.KomendeWeek.ToString("N0"), "open werkbonnen met een datum deze week",
                "Open werkbonnen met een uitvoeringsdatum van vandaag tot binnen 7 dagen.", "#5F6773", "#B8C0CA"))
        kpis.Children.Add(Kaart.KpiCard("Uren deze maand", o.UrenDezeMaand.ToString("N1"), Vergelijk(o.UrenDezeMaand, o.UrenVorigeMaand),
                "Gepresteerde uren op werkbonnen deze maand, vergeleken met dezelfde dagen van vorige maand.", "#5F6773", "#81C019"))
        r.Children.Add(kpis)

        ' werkbonnen per week: gefactureerd, afgewerkt en open samen per week
        Dim maandag = Date.Today.AddDays(-CInt((Date.Today.DayOfWeek + 6) Mod 7)).AddDays(-77)
        Dim weken As New List(Of String), gefact As New List(Of Double), afgew As New List(Of Double), open As New List(Of Double)
        For i = 0 To 11
            Dim start = maandag.AddDays(7 * i)
            ' Weeks are matched on their exact Monday date. Weeks with no entry count 0 in all
            ' three series.
            Dim w = o.Weken.FirstOrDefault(Function(x) x.Maandag = start)
            weken.Add(start.ToString("dd/MM"))
            gefact.Add(If(w?.Gefactureerd, 0))
            afgew.Add(If(w?.Afgewerkt, 0))
            open.Add(If(w?.Open, 0))
        Next
        Dim weekGrafiek = Kaartje("Werkbonnen per week", "Op uitvoeringsdatum, de laatste 12 weken: gefactureerd, afgewerkt (nog te factureren) en open.",
            Staafgrafiek.Maak(weken, {("Gefactureerd", "#81C019", CType(gefact, IList(Of Double))), ("Afgewerkt", "#E3A21A", CType(afgew, IList(Of Double))),
                                      ("Open", "#0A72C2", CType(open, IList(Of Double)))}, Function(v) v.ToString("N0"), 170, Nothing, False, Nothing))

        ' de status uit TALTENIX: de eerste zes, de rest samengevoegd
        Dim kleuren = {"#0A72C2", "#E3A21A", "#81C019", "#7C5CC4", "#D64545", "#2BA3A3", "#B8C0CA"}
        ' The loop uses stukken.Count as the colour index, so the six statuses take the first six
        ' colours. The grey seventh colour matches the Overige segment.
        Dim stukken As New List(Of (String, String, Double))
        For Each sl In o.PerStatus.Take(6)
            stukken.Add((sl.Item1, kleuren(stukken.Count), CDbl(sl.Item2)))
        Next
        ' Statuses after the first six are added together into one Overige segment; with eight
        ' statuses the chart has seven segments.
        If o.PerStatus.Count > 6 Then stukken.Add(("Overige", "#B8C0CA", CDbl(o.PerStatus.Skip(6).Sum(Function(s) s.Item2))))
        Dim statusGrafiek = Kaartje("Open werkbonnen per status", "De status uit TALTENIX. Klik op een status voor die werkbonnen.",
            Ringgrafiek.Maak(stukken, Function(v) v.ToString("N0"), "open",
                             Sub(i)
                                 ' A click on Overige (index 6) does nothing, because that segment
                                 ' has no single status. The Min also covers lists with fewer than
                                 ' six statuses.
                                 If i < Math.Min(6, o.PerStatus.Count) Then
                                     ' The label (geen status) is turned back into an empty status
                                     ' value for the filter.
                                     toonFilter(0, "Status", If(o.PerStatus(i).Item1 = "(geen status)", "", o.PerStatus(i).Item1), Nothing)
                                 End If
                             End Sub, 150))
        r.Children.Add(Naast(weekGrafiek, statusGrafiek))

        ' The bars carry no note. A click uses filter 2 with the name of the technician at that
        ' index.
        Dim uren = Kaartje("Uren deze maand per technieker", "Klik op een technieker voor de werkbonnen waarop hij staat.",
            Balkenlijst.Maak((From t In o.UrenPerTechnieker Select (t.Item1, t.Item2, "")).ToList,
                             "#81C019", Function(v) VertaalFuncties.VtF($"{v:N1} u"), Sub(i) toonFilter(2, "Technieker", o.UrenPerTechnieker(i).Item1, Nothing)))

        ' The same read-only grid pattern as the invoice grid, here for finished work orders that
        ' are not yet invoiced.
        Dim oudste As New DataGrid With {.AutoGenerateColumns = False,
            .IsReadOnly = True, .SelectionMode = DataGridSelectionMode.Single, .MaxHeight = 420}
        oudste.Columns.Add(Kolom.Tekst("Nummer", "Nummer", 100, 0, Nothing))
        oudste.Columns.Add(Kolom.Tekst("Datum", "Datum", 115, 0, "{0:dd/MM/yyyy}"))
        oudste.Columns.Add(Kolom.Lang("Klant", "Klant", 140, Nothing, 2, True))
        oudste.Columns.Add(Kolom.Rechts("Excl. btw", "Totaal", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 100, False))
        oudste.ItemsSource = o.OudsteTeFactureren
        EnterOpent.Aan(oudste)
        AddHandler oudste.DoubleTapped, Sub(s, e)
                                            ' Rows that are not WerkbonKort, or a double-tap with
                                            ' no selection, open nothing; otherwise the work order
                                            ' opens by its number.
                                            Dim b = TryCast(oudste.SelectedItem, WerkbonKort)
                                            If b IsNot Nothing Then diensten.Ga(VerkoopdocumentView.Werkbon(diensten, b.Nummer))
                                        End Sub
        r.Children.Add(Naast(uren, Kaartje("Langst wachtend op een factuur", "Afgewerkt, nog niet gefactureerd. Dubbelklik opent de werkbon.", oudste)))

        Return r
    End Function
End Module
