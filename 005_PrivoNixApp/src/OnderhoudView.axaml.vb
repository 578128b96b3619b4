' Builds the maintenance-contract screen: a header with a new-contract button, a row of four KPI
' cards, and tabs holding a searchable contract grid, a to-invoice panel and an open-visits panel.
' Typing in the search box or toggling the passive checkbox restarts a 200 ms timer, and its tick
' runs ZoekAsync, so a burst of keystrokes produces a single query. LaadAsync fetches the overview
' figures and then calls ZoekAsync. It runs once after construction, and again through Vernieuw on
' each later attach to the visual tree or when the to-invoice panel calls back. Opening a contract
' from the button, Enter, double-click or the list actions goes through Open, which navigates to
' the contract detail view with a way back to this screen.
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports PrivoNix.Onderhoud

Public Class OnderhoudView
    Inherits UserControl
    Implements ILijstScherm

    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Debounce timer: each filter change restarts it, so it ticks only after 200 ms without new
    ''' input, and the Tick handler stops it so it fires once per pause.
    ''' </summary>
    Private ReadOnly _pauze As New Avalonia.Threading.DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(200)}
    Private ReadOnly _zoek As New TextBox With {.Watermark = "Zoek op contract, klant, gemeente, type, omschrijving, project of component (artikelcode)…", .MinHeight = 36, .FontSize = 14}
    Private ReadOnly _passief As New CheckBox With {.Content = "Ook passieve contracten", .Margin = New Avalonia.Thickness(12, 0, 0, 0), .VerticalAlignment = VerticalAlignment.Center}
    Private ReadOnly _aantal As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _grid As New DataGrid With {.AutoGenerateColumns = False, .SelectionMode = DataGridSelectionMode.Single, .IsReadOnly = True, .CanUserSortColumns = True}
    Private ReadOnly _kpis As New ContentControl
    Private ReadOnly _tabs As New TabControl With {.Padding = New Avalonia.Thickness(0, 10, 0, 0)}
    Private ReadOnly _contractenTab As New TabItem With {.Header = "Contracten", .FontSize = 14}
    Private ReadOnly _teFacturerenTab As New TabItem With {.Header = "Te factureren", .FontSize = 14}
    Private ReadOnly _beurtenTab As New TabItem With {.Header = "Beurten", .FontSize = 14}
    Private ReadOnly _teFactureren As TeFacturerenPaneel
    ''' <summary>
    ''' False until the first attach, so OnAttachedToVisualTree skips a reload the first time the
    ''' control is shown, because the constructor already queues LaadAsync.
    ''' </summary>
    Private _alGetoond As Boolean

    Public Sub New(diensten As Diensten)
        _diensten = diensten

        Dim kopBalk As New StackPanel With {.Spacing = 4}
        kopBalk.Children.Add(Kaart.CreateTextBlock("Onderhoudscontracten", "PageTitle"))
        Dim ondertitel = Kaart.CreateTextBlock("Contracten met hun geplande facturen en onderhoudsbeurten. Factuur = de eerstvolgende geplande. Zelfde gegevens als TALTENIX en TALTENIX Cloud; dubbelklik of Enter opent een contract.", "PageSubtitle")
        ondertitel.TextWrapping = Avalonia.Media.TextWrapping.Wrap
        kopBalk.Children.Add(ondertitel)
        ' The button is shown only when the permission check for write access passes; a click
        ' passes an empty id to Open, which hands it to the detail view as its contract id.
        Dim nieuw As New Button With {.Content = "+  Contract", .VerticalAlignment = VerticalAlignment.Top, .IsVisible = _diensten.Mag(74, Aanmelding.Toegang.Schrijven)}
        nieuw.Classes.Add("Primary") : nieuw.Classes.Add("Nieuw") : AddHandler nieuw.Click, Sub() Open("")

        Dim kopGrid As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto"), .Margin = New Avalonia.Thickness(0, 0, 0, 12)}
        kopGrid.Children.Add(kopBalk) : Grid.SetColumn(nieuw, 1) : kopGrid.Children.Add(nieuw)

        _grid.Columns.Add(Kolom.Tekst("Contract", NameOf(OnderhoudKort.Id), 105, 0, Nothing))
        _grid.Columns.Add(Kolom.Lang("Klant", NameOf(OnderhoudKort.KlantPlaats), 160, Nothing, 2, True))
        _grid.Columns.Add(Kolom.Lang("Type", NameOf(OnderhoudKort.Type), 100, Nothing, 1, True))
        _grid.Columns.Add(Kolom.Lang("Omschrijving", NameOf(OnderhoudKort.Omschrijving), 140, Nothing, 2, True))
        _grid.Columns.Add(Kolom.Rechts("Bedrag", NameOf(OnderhoudKort.Bedrag), "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 112, False))
        _grid.Columns.Add(Kolom.Tekst("Factuur", NameOf(OnderhoudKort.VolgendeFactuur), 100, 0, "{0:dd/MM/yyyy}"))
        _grid.Columns.Add(Kolom.Badge(Of OnderhoudKort)("Toestand", Function(c) c.Toestand, 130))

        Dim zoekRij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto"), .Margin = New Avalonia.Thickness(0, 0, 0, 8)}
        zoekRij.Children.Add(_zoek) : Grid.SetColumn(_passief, 1) : zoekRij.Children.Add(_passief)

        _aantal.Margin = New Avalonia.Thickness(0, 0, 0, 6)
        Dim lijstZone As New Grid With {.RowDefinitions = New RowDefinitions("Auto,Auto,*")}
        lijstZone.Children.Add(zoekRij)
        Grid.SetRow(_aantal, 1) : lijstZone.Children.Add(_aantal)
        Grid.SetRow(_grid, 2) : lijstZone.Children.Add(_grid)

        ' Vernieuw is passed as the callback so the KPI cards and the grid are reloaded when the
        ' panel reports a change.
        _teFactureren = New TeFacturerenPaneel(_diensten, AddressOf Vernieuw) ' een goedgekeurde factuur verlaat het filter: opnieuw laden
        _tabs.Items.Add(_contractenTab) : _contractenTab.Content = lijstZone
        ' This is called after the contracts tab is added and before the to-invoice and visits
        ' tabs are appended; Open is passed so this view opens contracts the same way the grid
        ' does.
        Overzichtschermen.VoegEigenToe(_tabs, New EigenWeergave("Onderhoud", "contracten", _diensten.Onderhoud, AddressOf Open, ""), -1)
        _teFacturerenTab.Content = _teFactureren : _tabs.Items.Add(_teFacturerenTab)
        _beurtenTab.Content = New OpenBeurtenPaneel(_diensten) : _tabs.Items.Add(_beurtenTab) ' de open beurten

        Standaardtab.Koppel(_tabs, "Onderhoud")
        ' Program.OpenTab uses 2 and 3 here, and subtracting 1 maps them onto ToonTab's indexes;
        ' for example, OpenTab = 3 gives ToonTab(2), the visits tab. Any other value leaves the
        ' tab chosen by Standaardtab.Koppel.
        If Program.OpenOnderhoud = "lijst" AndAlso Program.OpenTab >= 2 AndAlso Program.OpenTab <= 3 Then ToonTab(Program.OpenTab - 1) ' tab op de overzichtspagina (2 = te factureren, 3 = beurten)

        Dim pagina As New Grid With {.RowDefinitions = New RowDefinitions("Auto,Auto,*")}
        pagina.Children.Add(kopGrid)
        Grid.SetRow(_kpis, 1) : pagina.Children.Add(_kpis)
        Grid.SetRow(_tabs, 2) : pagina.Children.Add(_tabs) : Content = pagina

        ' The timer is stopped before the await so it cannot tick again while a slow search is
        ' still running.
        AddHandler _pauze.Tick, Async Sub(s, e)
                                    _pauze.Stop()
                                    Await ZoekAsync()
                                End Sub
        ' Every text change restarts the debounce instead of searching immediately.
        AddHandler _zoek.TextChanged, Sub() Herstart()
        AddHandler _passief.IsCheckedChanged, Sub() Herstart()

        EnterOpent.Aan(_grid)
        AddHandler _grid.DoubleTapped, Sub() OpenGekozen()
        Lijstacties.KoppelLijstacties(_grid, _diensten, "Onderhoud", Function(r) TryCast(r, OnderhoudKort)?.Id, AddressOf Open, AddressOf ZoekAsync, Nothing)
        ' Down or Enter in the search box selects the first row when nothing is selected. Enter
        ' then opens that row, and Down moves focus into the grid. Nothing happens before any
        ' result has been loaded, because ItemsSource is still Nothing.
        AddHandler _zoek.KeyDown, Sub(s, e)
                                      If e.Key = Avalonia.Input.Key.Down OrElse e.Key = Avalonia.Input.Key.Enter Then
                                          If _grid.ItemsSource IsNot Nothing Then
                                              If _grid.SelectedItem Is Nothing Then _grid.SelectedIndex = 0
                                              If e.Key = Avalonia.Input.Key.Enter Then OpenGekozen() Else _grid.Focus()
                                          End If
                                      End If
                                  End Sub
        ' Focus is posted at Input priority, so it runs after the attach has finished rather than
        ' during it.
        AddHandler AttachedToVisualTree, Sub() Avalonia.Threading.Dispatcher.UIThread.Post(Sub() _zoek.Focus(), Avalonia.Threading.DispatcherPriority.Input)

        ' The first load is posted, so it starts after the constructor returns. LaadAsync and
        ' ZoekAsync each catch their own errors and show them as text.
        Avalonia.Threading.Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

    ''' <summary>Opent het lijstscherm gefilterd op de meegegeven zoekterm.</summary>
    Public Sub ToonLijst(filter As Integer, zoek As String) Implements ILijstScherm.ToonLijst
        Standaardtab.Kies(_tabs, _contractenTab)
        ' The passive filter is cleared, so the list shows the default scope for the given search
        ' term.
        _passief.IsChecked = False
        _zoek.Text = If(zoek, "")
        ' Herstart is called directly so a search is queued even when neither setter above changes
        ' a value.
        Herstart()
    End Sub

    ''' <summary>Dit onderdeel kent één soort zichten, dus niets te wijzigen.</summary>
    Public Sub ToonLijstTab() Implements ILijstScherm.ToonLijstTab
    End Sub

    ''' <summary>Kiest tab: 0 = contracten (lijst), 1 = te factureren, 2 = beurten.</summary>
    Public Sub ToonTab(index As Integer)
        ' Any index other than 1 or 2 selects the contracts tab.
        Standaardtab.Kies(_tabs, If(index = 2, _beurtenTab, If(index = 1, _teFacturerenTab, _contractenTab)))
    End Sub

    Protected Overrides Sub OnAttachedToVisualTree(e As Avalonia.VisualTreeAttachmentEventArgs)
        MyBase.OnAttachedToVisualTree(e)
        ' Every attach after the first reloads the figures and the list, so data changed in the
        ' detail view shows up on return.
        If _alGetoond Then Vernieuw()
        _alGetoond = True
    End Sub

    ''' <summary>Maakt een element klikbaar met een handcursor.</summary>
    Private Shared Sub Klikbaar(c As Control, actie As Action)
        c.Cursor = New Avalonia.Input.Cursor(Avalonia.Input.StandardCursorType.Hand)
        ' The action runs on any pointer press on the control.
        AddHandler c.PointerPressed, Sub() actie()
    End Sub

    Private Sub Herstart()
        ' Calling Stop before Start resets the interval, so the 200 ms count starts again from
        ' this call.
        _pauze.Stop() : _pauze.Start()
    End Sub
    Private Sub OpenGekozen()
        ' When no row is selected, or the selection is not an OnderhoudKort, nothing is opened.
        Dim c = TryCast(_grid.SelectedItem, OnderhoudKort) : If c IsNot Nothing Then Open(c.Id)
    End Sub

    Private Sub Open(id As String)
        _diensten.GaMetTerug(Function() New OnderhoudFicheView(_diensten, id, 0), Me)
    End Sub

    ''' <summary>
    ''' The Async Sub swallows every exception, so a failing fire-and-forget reload cannot escape to
    ''' the dispatcher.
    ''' </summary>
    Private Async Sub Vernieuw()
        Try
            Await LaadAsync()
        Catch
        End Try
    End Sub

    ''' <summary>Laadt de kerncijfers en daarna de lijst met contracten.</summary>
    Private Async Function LaadAsync() As Task
        Try
            ' If the overview fails, the catch shows the message in the KPI area, and the contract
            ' search at the end still runs.
            Dim o = Await _diensten.Onderhoud.OverzichtAsync()
            Dim raster As New Primitives.UniformGrid With {.Columns = 4, .Margin = New Avalonia.Thickness(0, 0, -12, 4)} ' vier kaarten op één rij
            raster.Children.Add(Kaart.KpiCard("Actieve contracten", o.Actief.ToString("N0"), VertaalFuncties.VtF($"samen {Fmt.Euro(o.Jaarbedrag)} per jaar"), "Actief en niet opgezegd; bedrag per factuur × facturen per jaar.", "#5F6773", "#0A72C2"))
            ' The value colour switches to the warning colour only when there is something to
            ' invoice; otherwise it uses the same grey as the other cards.
            Dim teFactureren = Kaart.KpiCard("Te factureren", o.TeFactureren.ToString("N0"), VertaalFuncties.VtF($"{Fmt.Euro(o.TeFacturerenBedrag)} gepland tot vandaag"), "Geplande facturen tot vandaag die nog niet gefactureerd zijn. Klik om ze te factureren.", If(o.TeFactureren > 0, "#B7791F", "#5F6773"), "#E3A21A")
            ' Clicking this card selects the to-invoice tab.
            Klikbaar(teFactureren, Sub() _tabs.SelectedItem = _teFacturerenTab)
            raster.Children.Add(teFactureren)
            raster.Children.Add(Kaart.KpiCard("Zonder geplande factuur", o.ZonderPlanning.ToString("N0"), "actief, maar geen factuur meer gepland", "Actieve contracten met facturen per jaar, maar zonder geplande factuur: kalender aanvullen op het contract.", "#5F6773", "#B8C0CA"))
            ' The vervallen-beurten count is highlighted only when it is above zero.
            raster.Children.Add(Kaart.KpiCard("Vervallen beurten", o.VervallenBeurten.ToString("N0"), "gepland vóór vandaag, zonder werkbon", "Onderhoudsbeurten in het verleden zonder werkbon.", If(o.VervallenBeurten > 0, "#C53030", "#5F6773"), "#D64545"))
            _kpis.Content = raster
        Catch ex As Exception
            _kpis.Content = Kaart.CreateTextBlock(VertaalFuncties.Vt("Kerncijfers laden lukte niet: ") & ex.Message, "Muted")
        End Try
        Await ZoekAsync()
    End Function

    Private Async Function ZoekAsync() As Task
        Try
            ' Results are capped at 3000 rows, and the passive checkbox counts as unchecked while
            ' its value is indeterminate.
            Dim lijst = Await _diensten.Onderhoud.ZoekAsync(_zoek.Text, _passief.IsChecked.GetValueOrDefault(), 0, Nothing, 3000)
            _grid.ItemsSource = lijst
            ' The count text adds a narrowing hint once the cap is reached. The annual total sums
            ' only active contracts that have no Opgezegd date; for example, active rows of €1200
            ' and €600 plus a cancelled row of €300 show €1,800.
            _aantal.Text = VertaalFuncties.VtF($"{lijst.Count} contracten") & If(lijst.Count >= 3000, VertaalFuncties.Vt(" (de eerste 3000: zoek gerichter)"), "") & VertaalFuncties.VtF($" · samen {Fmt.Euro(lijst.Where(Function(c) c.Actief AndAlso Not c.Opgezegd.HasValue).Sum(Function(c) c.Jaarbedrag))} per jaar")
        Catch ex As Exception
            ' On failure, the grid keeps showing the results of the previous successful search.
            _aantal.Text = VertaalFuncties.Vt("Zoeken mislukt: ") & ex.Message
        End Try
    End Function
End Class
