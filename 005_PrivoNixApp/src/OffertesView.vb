' Builds the quotes list screen: a header with an optional new-quote button, then a search box, an
' outcome dropdown and a filter bar above a read-only grid, all placed beside an overview tab of
' KPI cards and charts. Typing, changing the dropdown or toggling a filter-bar button all go
' through Herstart, which restarts a 250 ms timer. Its tick runs ZoekAsync, which replaces the
' shared _bezig token source, abandons any earlier search and fills the grid with at most Maximum
' rows. Clicks in the overview call ToonLijst or ToonStatus, which set the filters, switch the
' internal tab to index 1 and restart the timer. Opening a row always goes through OpenOfferte,
' with a way back to this screen.
Imports System.Threading
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Offertes

''' <summary>
''' Het scherm 'Offertes': de lijst van alle offertes, met een
''' zoekvak en een filter op uitkomst. Dubbelklikken (of Enter)
''' opent de offerte.
''' </summary>
Public Class OffertesView
    Inherits UserControl
    Implements ILijstScherm

    ' Het grootste aantal rijen in de lijst.
    Private Const Maximum As Integer = 300
    ''' <summary>
    ''' Source of every data query, permission check and navigation step on this screen.
    ''' </summary>
    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Debounce timer: each Herstart stops and restarts it, so a search runs only 250 ms after the
    ''' last change. The tick handler stops it first, so each burst of changes triggers a single
    ''' search.
    ''' </summary>
    Private ReadOnly _pauze As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(250)}
    ''' <summary>
    ''' Token source of the search in progress. ZoekAsync replaces it on each call and checks its
    ''' own local copy, so a result that arrives after a newer search has started is dropped.
    ''' </summary>
    Private _bezig As CancellationTokenSource
    Private ReadOnly _zoek As New TextBox With {
        .Watermark = "Zoek op nummer, klant, omschrijving, referentie, project of status…",
        .MinHeight = 36, .FontSize = 14}
    ''' <summary>
    ''' Every query casts the selected index of this dropdown to OffertesFilter, so its items map to
    ''' that enumeration by position. Math.Max(0, …) turns an empty selection (-1) into the first
    ''' value.
    ''' </summary>
    Private ReadOnly _filter As New ComboBox With {.MinWidth = 220,
        .VerticalAlignment = VerticalAlignment.Stretch, .Margin = New Thickness(10, 0, 0, 0)}
    Private ReadOnly _aantal As New TextBlock With {.Margin = New Thickness(0, 0, 0, 6)}
    Private ReadOnly _grid As New DataGrid With {.AutoGenerateColumns = False,
        .SelectionMode = DataGridSelectionMode.Single, .IsReadOnly = True}
    'Het interne tabblad (Overzicht of Lijst).
    Private _tabs As TabControl
    'De filterbalk van de lijst.
    Private ReadOnly _balk As Lijstfilterbalk

    ''' <summary>
    ''' Lays out the header, search bar, filter bar and grid, wires every event, and posts the first
    ''' search. The overview is loaded through the function handed to
    ''' Overzichtschermen.MetOverzicht.
    ''' </summary>
    Sub New(diensten As Diensten)
        _diensten = diensten

        Dim paneel As New StackPanel With {.Spacing = 4}
        paneel.Children.Add(Kaart.CreateTextBlock("Offertes", "PageTitle"))
        Dim ondertitel = Kaart.CreateTextBlock(
            "De calculatie-offertes van TALTENIX: titels, posten en elementen, " &
            "gerekend zoals TALTENIX. Dubbelklik of Enter opent de offerte.", "PageSubtitle")
        ondertitel.TextWrapping = TextWrapping.Wrap
        paneel.Children.Add(ondertitel)
        Dim koptekst As New Grid With {.Margin = New Thickness(0, 0, 0, 14),
            .ColumnDefinitions = New ColumnDefinitions("*,Auto")}
        koptekst.Children.Add(paneel)
        ' The new-quote button appears only with write access to the quotes menu. Without it, the
        ' header keeps only the title column and the Auto column stays empty.
        If _diensten.Mag(Aanmelding.TaltenixMenu.Offertes, Aanmelding.Toegang.Schrijven) Then
            Dim nieuw As New Button With {.Content = "+  Nieuwe offerte",
                .VerticalAlignment = VerticalAlignment.Top}
            nieuw.Classes.AddRange({"Primary", "Nieuw"})
            AddHandler nieuw.Click, Sub(s, e)
                                        ' Het lege nieuwe-offerte-scherm.
                                        _diensten.GaMetTerug(Function() New NieuweOfferteView(_diensten, Nothing), Me)
                                    End Sub
            Grid.SetColumn(nieuw, 1)
            koptekst.Children.Add(nieuw)
        End If

        ' The order matters: the KPI cards use indexes 0 and 1, the ring chart uses 2 and 3, and
        ' the status breakdown uses 4 (all quotes).
        _filter.ItemsSource = {"Lopend (laatste 6 maanden)", "Op te volgen (binnen 7 dagen of voorbij)",
                               "Gewonnen", "Verloren of geannuleerd", "Alle offertes"}
        _filter.SelectedIndex = 0

        Dim zoekbalk As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto,Auto"),
            .Margin = New Thickness(0, 0, 0, 10)}
        zoekbalk.Children.Add(_zoek)
        Grid.SetColumn(_filter, 1)
        zoekbalk.Children.Add(_filter)
        ' The filter bar gets the field definitions and a function that asks the service for
        ' choice values under the current search text, dropdown and the bar's own filter. The
        ' lambda reads _balk only when it is called, after this assignment has finished.
        _balk = New Lijstfilterbalk("Offertes", Filtervelden(),
            Function() _diensten.Offertes.FilterKeuzesAsync(If(_zoek.Text, ""),
                CType(Math.Max(0, _filter.SelectedIndex), OffertesFilter), _balk.Filter, Nothing), True)
        Grid.SetColumn(_balk.Knoppen, 2)
        zoekbalk.Children.Add(_balk.Knoppen)
        ' Inklikken van een filterknop ververst de lijst.
        AddHandler _balk.Gewijzigd, Sub(s, e) Herstart()

        _aantal.Classes.Add("Muted")

        _grid.Columns.Add(Kolom.Tekst("Nummer", NameOf(OfferteKort.Id), 110, 0, Nothing))
        _grid.Columns.Add(Kolom.Tekst("Datum", NameOf(OfferteKort.Datum), 100, 0, "{0:dd/MM/yyyy}"))
        _grid.Columns.Add(Kolom.Lang("Klant", NameOf(OfferteKort.Klant), 180, Nothing, 2, True))
        _grid.Columns.Add(Kolom.Lang("Omschrijving", NameOf(OfferteKort.Omschrijving), 200, Nothing, 3, True))
        _grid.Columns.Add(Kolom.Tekst("Status", NameOf(OfferteKort.Status), 150, 0, Nothing))
        _grid.Columns.Add(Kolom.Badge(Of OfferteKort)("Uitkomst", Function(o) o.Uitkomst, 110))
        ' Three format sections, for positive, negative and zero: a negative total is shown with
        ' the minus sign from the second section, and zero is shown as € 0 with no decimals.
        _grid.Columns.Add(Kolom.Rechts("Excl. btw", "Totaal", "{0:€ #,##0;−€ #,##0;€ 0}", 120, False))
        ' When cost prices are hidden, the margin column is left out. Overzicht drops the margin
        ' KPI card for the same reason.
        If Not _diensten.KostprijzenVerborgen Then
            _grid.Columns.Add(Kolom.Rechts("Marge", "MargePct", "{0:0.0} %", 80, False))
        End If
        _grid.Columns.Add(Kolom.Tekst(Vt("Opvolgen", "datum"), NameOf(OfferteKort.Opvolgen), 100, 0, "{0:dd/MM/yyyy}"))
        _grid.Columns.Add(Kolom.Tekst("Project", NameOf(OfferteKort.ProjectId), 100, 0, Nothing))
        _grid.Columns.Add(Kolom.Tekst("Open bij", "InGebruikDoor", 130, 0, Nothing))

        ' Het hele scherm in één grid; de lijst zit in de Lijst-tab van het
        ' interne tabblad, het Overzicht erboven in de eerste (standaard-) tab.
        Dim schermindeling As New Grid With {.RowDefinitions = New RowDefinitions("Auto,Auto,Auto,*")}
        schermindeling.Children.Add(zoekbalk)
        Grid.SetRow(_balk.Labels, 1)
        schermindeling.Children.Add(_balk.Labels)
        Grid.SetRow(_aantal, 2)
        schermindeling.Children.Add(_aantal)
        Grid.SetRow(_grid, 3)
        schermindeling.Children.Add(_grid)

        ' Koppel de lijst aan de balk.
        _balk.KoppelAan(_grid)
        ' The bar learns the row limit. AllesOphalen repeats the same query with a limit of 100000
        ' and no cancellation, to fetch the full set.
        _balk.Maximum = Maximum
        ' Alles ophalen: dezelfde zoekopdracht zonder de grens van de lijst.
        _balk.AllesOphalen = Async Function() As Task(Of IEnumerable)
                                 Dim kort = Await _diensten.Offertes.ZoekAsync(If(_zoek.Text, ""), CType(Math.Max(0, _filter.SelectedIndex), OffertesFilter), 100000, CancellationToken.None, _balk.Filter)
                                 ' Geef de volle lijst als resultaat
                                 Return kort
                             End Function

        Dim weergave As New EigenWeergave("Offertes", "offertes", _diensten.Offertes, AddressOf OpenOfferte, "12m")
        ' MetOverzicht returns the screen content and the internal TabControl. The overview
        ' control is built by loading OverzichtAsync and passing the result to Overzicht.
        Dim indeling As (Control, TabControl) = Overzichtschermen.MetOverzicht(koptekst, schermindeling,
            Async Function() Overzicht(Await _diensten.Offertes.OverzichtAsync()), weergave)
        _tabs = indeling.Item2
        Content = indeling.Item1

        ' Een getypte letter haalt de lijst op na 250 ms.
        AddHandler _pauze.Tick, Async Sub(s, e)
                                    _pauze.Stop()
                                    Await ZoekAsync()
                                End Sub
        AddHandler _zoek.TextChanged, Sub(s, e) Herstart()
        AddHandler _filter.SelectionChanged, Sub(s, e) Herstart()
        EnterOpent.Aan(_grid)
        AddHandler _grid.DoubleTapped, Sub(s, e) Open()
        ' When this screen is shown again, the list is refreshed through Herstart. Rows are keyed
        ' by the quote Id.
        Lijstschermen.VernieuwBijTerugkeer(Me, _grid, Function(r) TryCast(r, Offertes.OfferteKort)?.Id, AddressOf Herstart)
        Lijstacties.KoppelLijstacties(_grid, _diensten, "Offertes", Function(r) TryCast(r, Offertes.OfferteKort)?.Id,
                          AddressOf OpenOfferte, AddressOf ZoekAsync, Nothing)

        ' Vanuit het zoekvak: Enter opent de offerte, pijl omlaag gaat naar de lijst.
        AddHandler _zoek.KeyDown, Sub(s, e)
                                       If e.Key = Key.Enter OrElse e.Key = Key.Down Then
                                           If _grid.ItemsSource IsNot Nothing Then
                                               If _grid.SelectedItem Is Nothing Then _grid.SelectedIndex = 0
                                               If e.Key = Key.Enter Then
                                                   Open()
                                               Else
                                                   _grid.Focus(NavigationMethod.Unspecified, KeyModifiers.None)
                                               End If
                                           End If
                                       End If
                                   End Sub

        ' Posting to the UI dispatcher runs the first search after the constructor has returned,
        ' instead of inside it.
        Dispatcher.UIThread.Post(Async Sub()
                                     Await ZoekAsync()
                                 End Sub, Nothing)
    End Sub

    ' De kolom-filtervelden van deze lijst.
    Private Shared Function Filtervelden() As List(Of FilterVeld)
        ' Casts a grid row to OfferteKort. Any other row yields Nothing through the ?. operators
        ' below, so its value array holds a single Nothing.
        Dim alsOfferte As RowFunc(Of Object, OfferteKort) = Function(r) TryCast(r, OfferteKort)
        ' Only Uitkomst and Status set InPaneel; Klant and Project are filter fields without it.
        Return New List(Of FilterVeld) From {
            New FilterVeld With {.Naam = "Uitkomst", .Titel = "Uitkomst", .Kolom = "Uitkomst", .InPaneel = True,
                .Waarden = Function(r) {alsOfferte(r)?.Uitkomst}},
            New FilterVeld With {.Naam = "Status", .Titel = "Status", .Kolom = "Status", .InPaneel = True,
                .Waarden = Function(r) {alsOfferte(r)?.Status}},
            New FilterVeld With {.Naam = "Klant", .Titel = "Klant", .Kolom = "Klant",
                .Waarden = Function(r) {alsOfferte(r)?.Klant}},
            New FilterVeld With {.Naam = "Project", .Titel = "Project", .Kolom = "Project",
                .Waarden = Function(r) {alsOfferte(r)?.ProjectId}}
        }
    End Function

    ' Vanuit de broodkruimel: naar de lijst-tab van dit interne tabblad.
    Private Sub ToonLijstTab() Implements ILijstScherm.ToonLijstTab
        ' Index 1 is the list tab; index 0 is the overview.
        _tabs.SelectedIndex = 1
    End Sub

    ' Vanuit een filterknop van een weergave: dit filter + zoektekst,
    ' naar de lijst (meteen, ook bij hetzelfde filter).
    Private Sub ToonLijst(filter As Integer, zoek As String) Implements ILijstScherm.ToonLijst
        ' Clearing the bar first keeps earlier column filters from silently narrowing the list
        ' that was asked for.
        _balk.Wis()
        _filter.SelectedIndex = filter
        _zoek.Text = zoek
        _tabs.SelectedIndex = 1
        ' Called explicitly because setting an unchanged index or text raises no change event, and
        ' the list must still refresh. If the values did change, their events restart the same
        ' timer, which is harmless.
        Herstart()
    End Sub

    ' Vanuit de uitsplitsing per status: toont enkel die status (leeg bij
    ' '(geen status)') in de lijst, met het gegeven filter en zonder zoektekst.
    Private Sub ToonStatus(filter As Integer, status As String)
        ' The '(geen status)' label stands for quotes whose status is empty.
        _balk.ToonEnkel("Status", If(status = "(geen status)", "", status), Nothing)
        _filter.SelectedIndex = filter
        _zoek.Text = ""
        _tabs.SelectedIndex = 1
        Herstart()
    End Sub

    ' Elke wijziging herstart de timer.
    Private Sub Herstart()
        ' Stop followed by Start resets the interval, so the 250 ms always counts from the most
        ' recent change.
        _pauze.Stop()
        _pauze.Start()
    End Sub

    Private Sub Open()
        ' Does nothing when no row is selected or the row is not an OfferteKort.
        Dim o = TryCast(_grid.SelectedItem, OfferteKort)
        If o IsNot Nothing Then OpenOfferte(o.Id)
    End Sub

    ' Open een bepaalde offerte; terug naar dit scherm.
    Private Sub OpenOfferte(id As String)
        _diensten.GaMetTerug(Function() New OfferteView(_diensten, id, False), Me)
    End Sub

    ' Een klikbare kaart of dot: met vingertje en uitleg, opent de lijst.
    Private Function Klik(c As Control, actie As Action, uitleg As String) As Control
        ' The click handler runs on any pointer press, not only on a left-button release.
        c.Cursor = New Cursor(StandardCursorType.Hand)
        ToolTip.SetTip(c, uitleg)
        AddHandler c.PointerPressed, Sub(s, e) actie()
        Return c
    End Function

    ' Het Overzicht-deel van het interne tabblad: de KPI's, een grafiek over
    ' de laatste 12 maanden (waarde per maand + wat ervan gewonnen of verloren
    ' is) naast het beeld naar uitkomst, daaronder de grootste lopende offertes
    ' en de uitsplitsing per status.
    Private Function Overzicht(o As OffertesOverzicht) As Control
        Dim deel As New StackPanel
        ' Four equal columns. The negative right margin pulls the row 12 pixels wider to the
        ' right.
        Dim getallen As New UniformGrid With {.Columns = 4, .Margin = New Thickness(0, 0, -12, 4)}
        getallen.Children.Add(Klik(Kaart.KpiCard("Lopend", Fmt.Euro(o.LopendWaarde),
            VtF($"{o.LopendAantal} offertes van de laatste 6 maanden"),
            "Offertes zonder uitkomst (niet gewonnen, verloren of geannuleerd volgens hun " &
            "status), gemaakt in de laatste 6 maanden. Oudere 'lopende' offertes tellen niet " &
            "meer mee. Klik voor de lijst.", "#5F6773", "#0A72C2"),
            Sub() ToonLijst(0, ""), "Toon de lopende offertes"))
        getallen.Children.Add(Klik(Kaart.KpiCard("Op te volgen", o.OpvolgenAantal.ToString(),
            "opvolgdatum binnen 7 dagen of voorbij",
            "Lopende offertes met een opvolgdatum die vandaag, deze week of al voorbij is. Klik voor de lijst.",
            If(o.OpvolgenAantal > 0, "#C53030", "#5F6773"), "#E3A21A"),
            Sub() ToonLijst(1, ""), "Toon de op te volgen offertes"))
        ' Unlike the first two cards, the score card gets no Klik handler. Empty ratios show "—".
        ' A ratio of 0.4 formats with P0 as 40 percent.
        getallen.Children.Add(Kaart.KpiCard("Score",
            If(o.ScoreAantal Is Nothing, "—", o.ScoreAantal.Value.ToString("P0")),
            If(o.ScoreWaarde Is Nothing, "nog geen uitkomsten", VtF($"{o.ScoreWaarde.Value:P0} van de waarde")),
            "Laatste 12 maanden: gewonnen ÷ (gewonnen + verloren + geannuleerd), in aantal en " &
            "in waarde. Gewonnen of verloren volgt uit de omschrijving van de status.", "#5F6773", "#81C019"))
        If _diensten.KostprijzenVerborgen Then
            ' Without the margin card, three columns let the remaining cards fill the row.
            getallen.Columns = 3
        Else
            getallen.Children.Add(Kaart.KpiCard("Gemiddelde marge",
                If(o.GemiddeldeMarge Is Nothing, "—", Fmt.Pct(o.GemiddeldeMarge, 1)),
                "offertes van de laatste 12 maanden",
                "(Verkoop − kost) ÷ verkoop, gemiddeld over de offertes met een kostprijs.",
                "#5F6773", "#B8C0CA"))
        End If
        deel.Children.Add(getallen)

        ' First day of the month 11 months back. If today falls in month 6, start is the first of
        ' month 7 of the previous year, and x = 0…11 runs up to the current month.
        Dim start = New Date(Date.Today.Year, Date.Today.Month, 1).AddMonths(-11)
        ' Vaste 12 maanden; een maand zonder offertes telt als 0.
        Dim maanden As New List(Of String)
        Dim gewonnen, verloren, zonderUitkomst As New List(Of Double)
        For x = 0 To 11
            Dim maandStart = start.AddMonths(x)
            ' Item1 is the month start, Item2 its total value, Item3 the won value and Item4 the
            ' lost value. The zero-for-missing-month rule depends on FirstOrDefault returning an
            ' element whose numbers are 0.
            Dim rij = o.Maanden.
                       FirstOrDefault(Function(mnd) mnd.Item1 = maandStart)
            maanden.Add(Fmt.MaandKort(maandStart))
            gewonnen.Add(rij.Item3)
            verloren.Add(rij.Item4)
            ' Clamped at 0: a total of 10000 with 4000 won and 7000 lost would give -1000, so the
            ' bar shows 0.
            zonderUitkomst.Add(Math.Max(0, rij.Item2 - rij.Item3 - rij.Item4))
        Next
        Dim uitkomstGrafiek = Staafgrafiek.Maak(maanden, {
                ("Gewonnen", "#81C019", gewonnen),
                ("Verloren of geannuleerd", "#D64545", verloren),
                ("Nog geen uitkomst", "#0A72C2", zonderUitkomst)}, Function(w) Fmt.EuroKort(w), 170, Nothing, False, Nothing)

        ' Uitkomst (12 maanden): het aantal offertes per uitkomst; een klik
        ' toont de lijst met het bijhorende filter.
        Dim uitkomsten As (String, String, Integer)() = {
            ("Gewonnen", "#81C019", 2), ("Verloren", "#D64545", 3), ("Geannuleerd", "#B8C0CA", 3),
            ("Lopend", "#0A72C2", 0)}
        ' Each slice adds up the counts (Item3) of the PerStatus entries whose outcome label
        ' (Item2) equals the slice name.
        Dim uitkomstStukken = uitkomsten.Select(Function(u) (u.Item1, u.Item2,
                                   CDbl(o.PerStatus.Where(Function(s) s.Item2 = u.Item1).Sum(Function(s) s.Item3)))).ToList()
        ' The click index i points into uitkomsten, which has the same order as the slices.
        Dim uitkomstCirkel = Ringgrafiek.Maak(uitkomstStukken, Function(n) n.ToString("0"), "offertes",
            Sub(i) ToonLijst(uitkomsten(i).Item3, ""), 150)

        deel.Children.Add(Projectoverzicht.Naast(
            Projectoverzicht.Kaartje("Offertes per maand",
                "Waarde excl. btw van de offertes van die maand, en wat ervan gewonnen of verloren is.",
                uitkomstGrafiek),
            Projectoverzicht.Kaartje("Uitkomst (12 maanden)", "Volgens de status van de offerte. Klik voor de lijst.",
                uitkomstCirkel)))

        ' Daaronder: de grootste lopende offertes en de uitsplitsing per status.
        Dim grootste = o.GrootsteLopend
        ' Only the first ten status entries are shown.
        Dim perStatus = o.PerStatus.Take(10).ToList
        deel.Children.Add(Projectoverzicht.Naast(
            Projectoverzicht.Kaartje("Grootste lopende offertes", "Klik om de offerte te openen.",
                Balkenlijst.Maak(grootste.Select(Function(x) (x.Id & " · " &
                    If(x.Omschrijving <> "", x.Omschrijving, x.Klant),
                    x.Totaal, x.Klant)).ToList(), "#0A72C2", Function(w) Fmt.EuroKort(w),
                    Sub(i) OpenOfferte(grootste(i).Id))),
            Projectoverzicht.Kaartje("Per status (12 maanden)",
                "Aantal offertes per TALTENIX-status. Klik voor de lijst.",
                Balkenlijst.Maak(perStatus.Select(Function(x) (x.Item1, CDbl(x.Item3), Vt(x.Item2) & " · " & Fmt.EuroKort(x.Item4))).ToList(),
                    "#B8C0CA", Function(w) w.ToString("0"),
                    Sub(i) ToonStatus(4, perStatus(i).Item1)))))
        Return deel
    End Function

    ' Zoekt de offertes op (hoogstens Maximum); een vorige zoekopdracht wordt
    ' afgebroken. Toont het aantal, het totaal en de zoektijd.
    Private Async Function ZoekAsync() As Task
        ' The previous token source goes to ZoekVak.StopVorige before a new one replaces it in
        ' _bezig.
        ZoekVak.StopVorige(_bezig)
        Dim nieuw As New CancellationTokenSource
        _bezig = nieuw
        Try
            Dim tijd = Stopwatch.StartNew()
            Dim kort = Await _diensten.Offertes.ZoekAsync(If(_zoek.Text, ""), CType(Math.Max(0, _filter.SelectedIndex), OffertesFilter),
                                    Maximum, nieuw.Token, _balk.Filter)
            ' After the await, a cancelled source means a newer search now owns the grid, so this
            ' result is dropped.
            If nieuw.IsCancellationRequested Then Exit Try
            _grid.ItemsSource = kort
            ' A count at or above Maximum means the limit was reached: 300 rows reads "the first
            ' 300". The euro total covers only the rows shown.
            _aantal.Text = If(kort.Count >= Maximum,
                VtF($"De eerste {Maximum} — verfijn de zoekopdracht"),
                VtF($"{kort.Count} offertes")) &
                VtF($" · {Fmt.Euro(kort.Sum(Function(o) o.Totaal))} excl. btw · {tijd.ElapsedMilliseconds} ms")
        Catch ex As OperationCanceledException
        Catch ex As Exception
            ' Cancellation is ignored. Other errors appear in the count line only if this search
            ' has not been superseded by a newer one.
            If Not nieuw.IsCancellationRequested Then _aantal.Text = Vt("Zoeken mislukt: ") & ex.Message
        End Try
    End Function

End Class
