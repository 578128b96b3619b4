' Builds the purchase-order list screen: a header with navigation buttons, a search box, a status
' combo box and a filter bar above a read-only grid, all wrapped with an overview dashboard and
' two extra tabs. Text edits, combo changes and filter-bar changes all go through Herstart, which
' restarts a 250 ms timer whose tick runs ZoekAsync. ZoekAsync queries _diensten.Bestelbonnen with
' the search text, the combo index cast to BestelbonFilter and the bar's filter, capped at Maximum
' rows. Overzicht turns a BestelbonOverzicht into KPI cards and charts whose clicks call ToonLijst
' or ToonFilter, which reset the inputs, select tab index 1 and restart the search. Double-tapping
' or pressing Enter on a row opens it in a BestelbonView.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Threading
Imports PrivoNix.Aankoop
Imports PrivoNix.Afdrukken
Imports PrivoNix.Etiketten
Imports PrivoNix.Lijsten
Imports System.ComponentModel
Imports System.Threading
Imports Avalonia.Media

Public Class BestelbonnenView : Inherits UserControl : Implements ILijstScherm

    ''' <summary>
    ''' Row cap for the visible search and for the filter bar; a result of exactly this many rows is
    ''' reported as truncated.
    ''' </summary>
    Private Const Maximum As Integer = 300

    Private ReadOnly _diensten As Diensten
    ' Een lopende zoekopdracht mag de nieuwere niet laten overschrijven
    Private ReadOnly _pauze As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(250)}
    ''' <summary>
    ''' Source of the most recent search; each ZoekAsync replaces it and hands the previous one to
    ''' ZoekVak.StopVorige.
    ''' </summary>
    Private _bezig As CancellationTokenSource
    Private ReadOnly _zoek As New TextBox With {.Watermark = "Zoek op nummer, leverancier, project, referentie, status of artikel…", .MinHeight = 36, .FontSize = 14}
    Private ReadOnly _filter As New ComboBox With {.MinWidth = 200, .VerticalAlignment = VerticalAlignment.Stretch, .Margin = New Thickness(10, 0, 0, 0)}
    Private ReadOnly _aantal As New TextBlock With {.Margin = New Thickness(0, 0, 0, 6)}
    Private ReadOnly _grid As New DataGrid With {.AutoGenerateColumns = False, .SelectionMode = DataGridSelectionMode.Single, .IsReadOnly = True}
    Private _tabs As TabControl
    Private ReadOnly _balk As Lijstfilterbalk


    Public Sub New(diensten As Diensten)
        _diensten = diensten

        Dim koptekst As New StackPanel With {.Spacing = 4}
        koptekst.Children.Add(Kaart.CreateTextBlock("Bestelbonnen", "PageTitle"))
        Dim uitleg = Kaart.CreateTextBlock("Bestellingen bij leveranciers: wat er nog moet binnenkomen en wat te laat is. Open een bestelbon om te ontvangen naar het project of de voorraad.", "PageSubtitle")
        uitleg.TextWrapping = TextWrapping.Wrap
        koptekst.Children.Add(uitleg)
        Dim kop As New Grid With {.Margin = New Thickness(0, 0, 0, 14), .ColumnDefinitions = New ColumnDefinitions("*,Auto")}
        kop.Children.Add(koptekst)
        Dim rechts As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8, .VerticalAlignment = VerticalAlignment.Top}
        Dim bestelhistoriek As New Button With {.Content = "Bestelhistoriek…"}
        bestelhistoriek.Classes.Add("Secondary")
        ToolTip.SetTip(bestelhistoriek, "Alle bestellijnen over de bestelbonnen heen: wat besteld, geleverd, nog te leveren en al gefactureerd is (zoals Bestelhistoriek in TALTENIX).")
        ' GaMetTerug is given a factory rather than a finished view, together with Me.
        AddHandler bestelhistoriek.Click, Sub(s, e) _diensten.GaMetTerug(Function() New BestelhistoriekView(_diensten, ""), Me)
        rechts.Children.Add(bestelhistoriek)
        ' The new-order button is only added when _diensten.Mag grants Maken access.
        If _diensten.Mag(35, Aanmelding.Toegang.Maken) Then
            Dim nieuw As New Button With {.Content = "+  Nieuwe bestelbon"}
            nieuw.Classes.AddRange({"Primary", "Nieuw"})
            AddHandler nieuw.Click, Sub(s, e) _diensten.GaMetTerug(Function() New BestelbonView(_diensten, "", 0, ""), Me)
            rechts.Children.Add(nieuw)
        End If
        Grid.SetColumn(rechts, 1)
        kop.Children.Add(rechts)

        ' The order of these items must match the BestelbonFilter values, because SelectedIndex is
        ' cast straight to that enum. The ToonLijst and ToonFilter calls also depend on this order.
        _filter.ItemsSource = New String() {"Nog te ontvangen", "Te laat (laatste 3 jaar)", "Alle bestelbonnen"}
        _filter.SelectedIndex = BestelbonFilter.Open

        Dim balk As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto,Auto"), .Margin = New Thickness(0, 0, 0, 10)}
        balk.Children.Add(_zoek)
        Grid.SetColumn(_filter, 1)
        balk.Children.Add(_filter)
        _balk = New Lijstfilterbalk("Bestelbonnen", Filtervelden(),
            Function() _diensten.Bestelbonnen.FilterKeuzesAsync(If(_zoek.Text, ""), DirectCast(Math.Max(0, _filter.SelectedIndex), BestelbonFilter), _balk.Filter), True)
        Grid.SetColumn(_balk.Knoppen, 2)
        balk.Children.Add(_balk.Knoppen)
        AddHandler _balk.Gewijzigd, Sub(s, e) Herstart()

        _aantal.Classes.Add("Muted")
        _grid.Columns.Add(Kolom.Tekst("Nummer", "Nummer", 105))
        _grid.Columns.Add(Kolom.Tekst("Datum", "Datum", 100, , "{0:dd/MM/yyyy}"))
        _grid.Columns.Add(Kolom.Lang("Leverancier", "Leverancier", 180, , 2))
        _grid.Columns.Add(Kolom.Tekst("Project", "ProjectId", 100))
        _grid.Columns.Add(Kolom.Lang("Referentie", "Referentie", 120))
        _grid.Columns.Add(Kolom.Tekst("Status", "Status", 140))
        _grid.Columns.Add(Kolom.Tekst(Vt("Leverdatum", "kort"), "Leverdatum", 100, , "{0:dd/MM/yyyy}"))
        _grid.Columns.Add(Kolom.Badge(Of BestelbonKort)(Vt("Toestand", "naast status"), Function(b) b.Toestand, 170))
        ' Aankoopprijzen kan de gebruiker verbergen (zoals "Toon kostprijzen voor"
        ' in TALTENIX): dan blijven enkel nummer, leverancier, data en statussen.
        If Not _diensten.AankoopprijzenVerborgen Then
            ' The format has three sections: positive values, negative values with a minus sign,
            ' and zero shown as "€ 0"; amounts are rounded to whole euros.
            _grid.Columns.Add(Kolom.Rechts(Vt("Besteld", "kort"), "Waarde", "{0:€ #,##0;−€ #,##0;€ 0}", 105))
            _grid.Columns.Add(Kolom.Rechts(Vt("Nog open", "kort"), "OpenWaarde", "{0:€ #,##0;−€ #,##0;€ 0}", 105))
        End If

        Dim raster As New Grid With {.RowDefinitions = New RowDefinitions("Auto,Auto,Auto,*")}
        raster.Children.Add(balk)
        Grid.SetRow(_balk.Labels, 1)
        raster.Children.Add(_balk.Labels)
        Grid.SetRow(_aantal, 2)
        raster.Children.Add(_aantal)
        Grid.SetRow(_grid, 3)
        raster.Children.Add(_grid)
        _balk.KoppelAan(_grid)
        _balk.Maximum = Maximum
        ' Unlike ZoekAsync, this fetch uses a limit of 100000 and CancellationToken.None, so it is
        ' neither capped at Maximum nor cancelled by a newer search.
        _balk.AllesOphalen = Async Function() Await _diensten.Bestelbonnen.ZoekAsync(If(_zoek.Text, ""), DirectCast(Math.Max(0, _filter.SelectedIndex), BestelbonFilter), 100000, CancellationToken.None, _balk.Filter)
        Dim weergave As New EigenWeergave("Bestelbonnen", "bestelbonnen", _diensten.Bestelbonnen, Sub(nr) _diensten.GaMetTerug(Function() New BestelbonView(_diensten, nr, 0, ""), Me), "12m")
        Dim ui = Overzichtschermen.MetOverzicht(kop, raster, Async Function() Overzicht(Await _diensten.Bestelbonnen.OverzichtAsync()), weergave)
        _tabs = ui.Item2
        _tabs.Items.Add(New TabItem With {.Header = "Orderbevestigingen", .FontSize = 14, .Content = New BevestigingenPaneel(_diensten)})
        _tabs.Items.Add(New TabItem With {.Header = "Koppelingen", .FontSize = 14, .Content = New KoppelingenPaneel(_diensten)})
        ' Post queues the tab switch on the UI thread, so it runs only after the constructor has
        ' finished and Content is set.
        If Schermafdruk <> "" AndAlso OpenBestelbon = "lijst" AndAlso OpenTab > 0 Then Dispatcher.UIThread.Post(Sub() _tabs.SelectedIndex = OpenTab)
        Content = ui.Item1

        ' The timer is stopped first so each pause fires only once. Because Herstart restarts it,
        ' keystrokes 100 ms apart produce a single search 250 ms after the last one.
        AddHandler _pauze.Tick, Async Sub(s, e)
                                    _pauze.Stop()
                                    Await ZoekAsync()
                                End Sub
        AddHandler _zoek.TextChanged, Sub(s, e) Herstart()
        AddHandler _filter.SelectionChanged, Sub(s, e) Herstart()
        EnterOpent.Aan(_grid)
        AddHandler _grid.DoubleTapped, Sub(s, e) Open()
        ' Passes the row-key selector and Herstart so the list can be refreshed when this screen
        ' is shown again.
        Lijstschermen.VernieuwBijTerugkeer(Me, _grid, Function(r) TryCast(r, BestelbonKort)?.Nummer, AddressOf Herstart)
        Lijstacties.KoppelLijstacties(_grid, _diensten, "Bestelbonnen", Function(r) TryCast(r, BestelbonKort)?.Nummer,
            Sub(nr) _diensten.GaMetTerug(Function() New BestelbonView(_diensten, nr, 0, ""), Me), AddressOf ZoekAsync,
            Function() New List(Of Lijstactie) From {
                New Lijstactie With {.Tekst = "PDF's maken", .Uitleg = "Van elke gekozen lijn een PDF, samen in één map.", .Doe = Function(v, ks) Lijstacties.PdfsAsync(v, _diensten, ks, Function(k) (DocumentSoort.Bestelbon, k))},
                New Lijstactie With {.Tekst = "Etiketten…", .Uitleg = "Etiketten van de artikels op de gekozen bestelbonnen (per lijn of per besteld stuk), bv. bij het ontvangen.", .Doe = AddressOf EtikettenAsync}})
        ' Enter or Down in the search box only acts once results are loaded. It selects the first
        ' row if none is selected; Enter then opens that row, while Down moves focus into the
        ' grid.
        AddHandler _zoek.KeyDown, Sub(s, e)
                                      If e.Key = Key.Enter OrElse e.Key = Key.Down Then
                                          If _grid.ItemsSource IsNot Nothing Then
                                              If _grid.SelectedItem Is Nothing Then _grid.SelectedIndex = 0
                                              If e.Key = Key.Enter Then Open() Else _grid.Focus()
                                          End If
                                      End If
                                  End Sub

        ' The first search is queued rather than awaited, because a constructor cannot await and
        ' the controls must exist first.
        Dispatcher.UIThread.Post(Async Sub() Await ZoekAsync())
    End Sub

    ''' <summary>
    ''' Each field's Waarden lambda reads one BestelbonKort property. The ?. operator yields Nothing
    ''' for rows of another type instead of throwing.
    ''' </summary>
    Private Shared Function Filtervelden() As List(Of FilterVeld)
        Return New List(Of FilterVeld) From {
            New FilterVeld With {.Naam = "Toestand", .Titel = Vt("Toestand", "naast status"), .Kolom = Vt("Toestand", "naast status"), .InPaneel = True, .Waarden = Function(r) {TryCast(r, BestelbonKort)?.Toestand}},
            New FilterVeld With {.Naam = "Status", .Titel = "Status", .Kolom = "Status", .InPaneel = True, .Waarden = Function(r) {TryCast(r, BestelbonKort)?.Status}},
            New FilterVeld With {.Naam = "Leverancier", .Titel = "Leverancier", .Kolom = "Leverancier", .Waarden = Function(r) {TryCast(r, BestelbonKort)?.Leverancier}},
            New FilterVeld With {.Naam = "Project", .Titel = "Project", .Kolom = "Project", .Waarden = Function(r) {TryCast(r, BestelbonKort)?.ProjectId}}}
    End Function

    ''' <summary>
    ''' Uses the same tab index 1 that ToonLijst and ToonFilter select.
    ''' </summary>
    Private Sub ToonLijstTab() Implements ILijstScherm.ToonLijstTab
        _tabs.SelectedIndex = 1
    End Sub

    ''' <summary>
    ''' Setting _filter and _zoek also fires their change handlers, which each call Herstart. The
    ''' explicit call makes a restart happen even when neither value changes. Since Herstart only
    ''' restarts the timer, all these calls collapse into one search.
    ''' </summary>
    Private Sub ToonLijst(filter As Integer, zoek As String) Implements ILijstScherm.ToonLijst
        _balk.Wis()
        _filter.SelectedIndex = filter
        _zoek.Text = zoek
        _tabs.SelectedIndex = 1
        Herstart()
    End Sub

    ''' <summary>Toont enkel bestelbonnen met een bepaald veld-waarde, bv.
    ''' enkel de te late van een project. <paramref name="vanaf"/> beperkt extra
    ''' tot bestelbonnen vanaf die datum.</summary>
    Private Sub ToonFilter(keuze As Integer, veld As String, waarde As String, vanaf As Date?)
        ' Unlike ToonLijst, this clears the search text and narrows the filter bar to a single
        ' field value, optionally limited to rows from vanaf onward.
        _balk.ToonEnkel(veld, waarde, vanaf)
        _filter.SelectedIndex = keuze
        _zoek.Text = ""
        _tabs.SelectedIndex = 1
        Herstart()
    End Sub

    ''' <summary>
    ''' Stop followed by Start resets the 250 ms interval, so only the last change within a pause
    ''' triggers ZoekAsync.
    ''' </summary>
    Private Sub Herstart()
        _pauze.Stop()
        _pauze.Start()
    End Sub

    Private Function EtikettenAsync(vanaf As Control, nummers As List(Of String)) As Task(Of String)
        ' ToList copies the numbers, so later changes to the caller's list do not affect the
        ' labels built afterwards.
        Dim gekozen = nummers.ToList()
        _diensten.GaMetTerug(Function()
                                 Return New EtikettenView(_diensten,
                                     Async Function(prijs As Integer)
                                         Dim resultaat As New List(Of EtiketArtikel)
                                         For Each nr In gekozen
                                             ' Labels are fetched one order number at a time and
                                             ' in order, each call receiving the price argument
                                             ' the label view supplies.
                                             resultaat.AddRange(Await _diensten.Etiketten.VanBestelbonAsync(nr, False, prijs))
                                         Next
                                         Return resultaat
                                     End Function,
                                     VtF($"Bestelbon {String.Join(", ", gekozen)}"), gekozen)
                             End Function, Me)
        ' The task completes at once with an empty string; loading happens later, inside the label
        ' view's callback.
        Return Task.FromResult("")
    End Function

    Private Sub Open()
        ' Nothing happens when no row is selected or when the selection is not a BestelbonKort.
        Dim gekozen = TryCast(_grid.SelectedItem, BestelbonKort)
        If gekozen IsNot Nothing Then _diensten.GaMetTerug(Function() New BestelbonView(_diensten, gekozen.Nummer, 0, ""), Me)
    End Sub

    ''' <summary>Maakt een element klikbaar, met korte uitleg bij de muis.</summary>
    Private Function Klik(c As Control, actie As Action, uitleg As String) As Control
        c.Cursor = New Cursor(StandardCursorType.Hand)
        ToolTip.SetTip(c, uitleg)
        ' PointerPressed fires on any pointer button, not only on a left click.
        AddHandler c.PointerPressed, Sub(s, e) actie()
        Return c
    End Function

    Private Function Overzicht(o As BestelbonOverzicht) As Control
        Dim blok As New StackPanel
        ' Aankoopprijzen verborgen: enkel aantallen, geen euro's.
        If _diensten.AankoopprijzenVerborgen Then
            Dim tellingen As New UniformGrid With {.Columns = 2, .Margin = New Thickness(0, 0, -12, 4)}
            tellingen.Children.Add(Klik(Kaart.KpiCard("Nog te ontvangen", o.OpenAantal.ToString, "bestelbonnen (laatste 3 jaar)", "Bestelbonnen die nog niet (volledig) binnen zijn. Klik voor de lijst.", "#5F6773", "#0A72C2"), Sub() ToonLijst(BestelbonFilter.Open, ""), "Toon de bestelbonnen die nog binnen moeten komen"))
            tellingen.Children.Add(Klik(Kaart.KpiCard("Te laat", o.TeLaatAantal.ToString, "bestelbonnen voorbij de leverdatum", "Nog niet (volledig) binnen terwijl de leverdatum voorbij is. Klik voor de lijst, de oudste eerst.", If(o.TeLaatAantal > 0, "#C53030", "#5F6773"), "#D64545"), Sub() ToonLijst(BestelbonFilter.TeLaat, ""), "Toon wat te laat is"))
            blok.Children.Add(tellingen)
            blok.Children.Add(Kaart.CreateTextBlock("Aankoopprijzen zijn voor jou verborgen (instelling van je gebruiker in TALTENIX).", "Muted"))
            Return blok
        End If
        Dim kpis As New UniformGrid With {.Columns = 3, .Margin = New Thickness(0, 0, -12, 4)}
        kpis.Children.Add(Klik(Kaart.KpiCard("Nog te ontvangen", Fmt.Euro(o.OpenWaarde), VtF($"{o.OpenAantal} bestelbonnen (laatste 3 jaar)"), "Wat besteld is en nog niet (volledig) binnen, aan aankoopprijs. Zoals TALTENIX: niet doorgeboekt = de hele lijn, doorgeboekt = de backorder. Klik voor de lijst.", "#5F6773", "#0A72C2"), Sub() ToonLijst(BestelbonFilter.Open, ""), "Toon de bestelbonnen die nog binnen moeten komen"))
        kpis.Children.Add(Klik(Kaart.KpiCard("Te laat", Fmt.Euro(o.TeLaatWaarde), VtF($"{o.TeLaatAantal} bestelbonnen voorbij de leverdatum"), "Nog niet (volledig) binnen terwijl de leverdatum voorbij is. Klik voor de lijst, de oudste eerst.", If(o.TeLaatAantal > 0, "#C53030", "#5F6773"), "#D64545"), Sub() ToonLijst(BestelbonFilter.TeLaat, ""), "Toon wat te laat is"))
        ' Left empty when last month is 0 to avoid dividing by zero. For example, DezeMaand 1200
        ' and VorigeMaand 1000 gives "▲ 20%"; 800 against 1000 gives "▼ 20%".
        Dim verschil = If(o.VorigeMaand = 0, "", VtF($"{If(o.DezeMaand >= o.VorigeMaand, "▲", "▼")} {Math.Abs(o.DezeMaand - o.VorigeMaand) / Math.Abs(o.VorigeMaand):P0} t.o.v. vorige maand (zelfde dagen)"))
        kpis.Children.Add(Kaart.KpiCard("Besteld deze maand", Fmt.Euro(o.DezeMaand), verschil, "Waarde van de bestelbonnen van deze maand, aan aankoopprijs.", "#5F6773", "#81C019"))
        blok.Children.Add(kpis)

        ' Besteld versus ontvangen per maand (aankoopwaarde).
        Dim eerste As Date = New Date(Date.Today.Year, Date.Today.Month, 1).AddMonths(-11)
        Dim labels As New List(Of String)
        Dim ontvangen, openstaand As New List(Of Double)
        For i = 0 To 11
            Dim maand = eerste.AddMonths(i)
            Dim item = o.Maanden.FirstOrDefault(Function(x) x.Item1 = maand)
            labels.Add(Fmt.MaandKort(maand))
            ' Received is the ordered value minus the open value, floored at zero. Ordered 5000
            ' with 1500 open gives 3500; if the open value exceeds the ordered value, the result
            ' is 0.
            ontvangen.Add(Math.Max(0, item.Item2 - item.Item3))
            openstaand.Add(item.Item3)
        Next
        blok.Children.Add(Projectoverzicht.Naast(
            Projectoverzicht.Kaartje("Besteld per maand", "Waarde van de bestelbonnen per maand: wat al binnen is en wat nog openstaat.",
            Staafgrafiek.Maak(labels, {("Binnen", "#81C019", ontvangen), ("Nog te ontvangen", "#E3A21A", openstaand)}, AddressOf Fmt.EuroKort, 170)),
            Projectoverzicht.Kaartje("Oudste te late bestellingen", "Klik om de bestelbon te openen.",
            Balkenlijst.Maak(o.OudsteTeLaat.Select(Function(x) ($"{x.Nummer} · {x.Leverancier}", x.OpenWaarde, VtF($"leverdatum {Fmt.Datum(x.Leverdatum)}"))).ToList, "#D64545", AddressOf Fmt.EuroKort, Sub(i) _diensten.GaMetTerug(Function() New BestelbonView(_diensten, o.OudsteTeLaat(i).Nummer, 0, ""), Me)))))
        ' Clicks on suppliers or projects show only open orders from the last three years. A
        ' project label starting with "(" is passed as an empty project value.
        blok.Children.Add(Projectoverzicht.Naast(
            Projectoverzicht.Kaartje("Nog te ontvangen per leverancier", "Klik voor zijn bestelbonnen.",
            Balkenlijst.Maak(o.PerLeverancier.Select(Function(x) (x.Item1, x.Item3, VtF($"{x.Item2} bonnen"))).ToList, "#0A72C2", AddressOf Fmt.EuroKort, Sub(i) ToonFilter(BestelbonFilter.Open, "Leverancier", o.PerLeverancier(i).Item1, Date.Today.AddYears(-3)))),
            Projectoverzicht.Kaartje("Nog te ontvangen per project", "Klik voor de bestelbonnen van dat project.",
            Balkenlijst.Maak(o.PerProject.Select(Function(x) (x.Item1, x.Item3, VtF($"{x.Item2} bonnen"))).ToList, "#E3A21A", AddressOf Fmt.EuroKort, Sub(i) ToonFilter(BestelbonFilter.Open, "Project", If(o.PerProject(i).Item1.StartsWith("("), "", o.PerProject(i).Item1), Date.Today.AddYears(-3))))))
        Return blok
    End Function

    Private Async Function ZoekAsync() As Task
        ' The new source is stored before the await. After the await, bron.IsCancellationRequested
        ' tells whether this search was superseded, in which case its results are dropped.
        ZoekVak.StopVorige(_bezig)
        Dim bron As New CancellationTokenSource
        _bezig = bron
        Try
            Dim sw = Stopwatch.StartNew()
            Dim bonnen = Await _diensten.Bestelbonnen.ZoekAsync(If(_zoek.Text, ""), DirectCast(Math.Max(0, _filter.SelectedIndex), BestelbonFilter), Maximum, bron.Token, _balk.Filter)
            If bron.IsCancellationRequested Then Exit Function
            _grid.ItemsSource = bonnen
            ' Exactly 300 rows gives "De eerste 300 — verfijn de zoekopdracht", while 42 rows
            ' gives "42 bestelbonnen". The open-value total is added only when prices are visible,
            ' followed by the elapsed milliseconds.
            _aantal.Text = If(bonnen.Count >= Maximum, VtF($"De eerste {Maximum} — verfijn de zoekopdracht"), VtF($"{bonnen.Count} bestelbonnen")) & If(_diensten.AankoopprijzenVerborgen, "", VtF($" · nog open {Fmt.Euro(bonnen.Sum(Function(b) b.OpenWaarde))}")) & $" · {sw.ElapsedMilliseconds} ms"
        Catch ex As OperationCanceledException
        Catch ex As Exception
            ' Cancellation is swallowed silently. Other errors are shown only if this search is
            ' still current, so a stale failure cannot overwrite newer text.
            If Not bron.IsCancellationRequested Then _aantal.Text = Vt("Zoeken mislukt: ") & ex.Message
        End Try
    End Function
End Class
