' Shows purchase order lines from many orders in one grid, with ordered, delivered,
' still-to-deliver and invoiced quantities per line, loaded through
' _diensten.Bestelbonnen.HistoriekAsync. Every filter change goes through Herstart, which restarts
' a 300 ms timer, so a burst of typing or picking leads to a single search. The timer tick runs
' ZoekAsync. ZoekAsync cancels the previous search and ignores the results of any search that has
' been replaced, then fills the grid, the count line and the totals. After construction,
' StartAsync is posted once: it fills the status list and runs the first search. Opening a line
' shows its order with a way back to this view.
Imports System.Threading
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Aankoop
Imports PrivoNix.Relaties

''' <summary>
''' Bestelhistoriek: een scherm van bestellijnen, niet van bonnen. Hier rollen we
''' de bestelbonnen uit tot hun lijnen, met wat per lijn besteld, geleverd, nog te
''' leveren en al gefactureerd is.
''' </summary>
Public Class BestelhistoriekView
    Inherits UserControl

    ''' <summary>Maximum aantal lijnen in beeld.</summary>
    Private Const Maximum As Integer = 2000

    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Taken once from diensten.NeemTerug; the back button returns here, or to the order list when
    ''' this is Nothing.
    ''' </summary>
    Private ReadOnly _terugNaar As Control
    ''' <summary>
    ''' Debounce timer: Herstart stops and restarts it, so the search starts 300 ms after the last
    ''' change.
    ''' </summary>
    Private ReadOnly _pauze As New DispatcherTimer() With {.Interval = TimeSpan.FromMilliseconds(300)}
    ''' <summary>
    ''' Token source of the newest search; each ZoekAsync cancels it and replaces it with its own.
    ''' </summary>
    Private _bezig As CancellationTokenSource

    Private ReadOnly _leverancier As New ZoekVak() With {.Watermark = "Leverancier (alle)"}
    Private ReadOnly _project As New ZoekVak() With {.Watermark = "Project (alle)"}
    Private ReadOnly _artikel As New TextBox() With {.Watermark = "Artikel: code of omschrijving"}
    Private ReadOnly _status As New ComboBox() With {.HorizontalAlignment = HorizontalAlignment.Stretch}
    Private ReadOnly _soort As New ComboBox() With {.HorizontalAlignment = HorizontalAlignment.Stretch}
    Private ReadOnly _datum As New ComboBox() With {.HorizontalAlignment = HorizontalAlignment.Stretch}
    Private ReadOnly _van As New CalendarDatePicker() With {.HorizontalAlignment = HorizontalAlignment.Stretch}
    Private ReadOnly _tot As New CalendarDatePicker() With {.HorizontalAlignment = HorizontalAlignment.Stretch}

    Private ReadOnly _enkelActief As New CheckBox() With {.Content = "Enkel actieve bestelbonnen (zoals TALTENIX)",
                                                          .Margin = New Thickness(0, 8, 0, 0)}

    Private ReadOnly _grid As New DataGrid() With {.AutoGenerateColumns = False,
                                                   .SelectionMode = DataGridSelectionMode.Extended,
                                                   .IsReadOnly = True}
    ''' <summary>
    ''' Holds "Zoeken…" during a search, then the line and order counts, or the error message when
    ''' loading fails.
    ''' </summary>
    Private ReadOnly _aantal As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _totalen As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 28,
                                                        .Margin = New Thickness(0, 10, 0, 0)}

    ''' <summary>
    ''' 0 means no supplier filter; the clear button sets it back to 0, which matches the "(alle)"
    ''' watermark.
    ''' </summary>
    Private _leverancierId As Integer
    Private _projectId As String = ""
    ''' <summary>
    ''' The last loaded list, which is also the grid's ItemsSource; ToonTotalen sums over it.
    ''' </summary>
    Private _lijnen As New List(Of BestelHistoriekLijn)

    ''' <param name="artikel">Optioneel: vooraf gezocht op dit artikel.</param>
    Public Sub New(diensten As Diensten, Optional artikel As String = "")
        _diensten = diensten
        _terugNaar = diensten.NeemTerug()
        ' TextChanged is attached only later, so a preset article does not start a search here;
        ' StartAsync runs the first one.
        _artikel.Text = artikel

        ' -- KOPREGEL: terugknop, titel, Excel -------------------------------------
        Dim terug As New Button() With {.Content = Lijstschermen.TerugTekst(_terugNaar),
                                       .VerticalAlignment = VerticalAlignment.Top,
                                       .Margin = New Thickness(0, 0, 12, 0)}
        terug.Classes.Add("Terug")
        AddHandler terug.Click, Sub(s, e)
                                    ' Without a remembered screen, goes to a new order list view
                                    ' wrapped by Lijstschermen.OpLijst.
                                    _diensten.Ga(If(_terugNaar, Lijstschermen.OpLijst(New BestelbonnenView(_diensten))))
                                End Sub

        Dim kop As New StackPanel With {.Spacing = 4}
        kop.Children.Add(Kaart.CreateTextBlock("Bestelhistoriek", "PageTitle"))
        Dim uitleg = Kaart.CreateTextBlock(
            "Alle bestellijnen over de bestelbonnen heen: wat besteld, geleverd, nog te leveren en al gefactureerd is, zoals 'Bestelhistoriek' in TALTENIX. Dubbelklik opent de bestelbon.",
            "PageSubtitle")
        uitleg.TextWrapping = TextWrapping.Wrap
        kop.Children.Add(uitleg)

        Dim excel As New Button() With {.Content = "Excel", .VerticalAlignment = VerticalAlignment.Top}
        excel.Classes.Add("Secondary")
        ToolTip.SetTip(excel, "Deze lijnen in Excel.")
        AddHandler excel.Click, Async Sub(s, e) Await TabelExport.ExporteerAsync(_grid, Nothing, "Bestelhistoriek")

        Dim rij As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("Auto,*,Auto"),
                                    .Margin = New Thickness(0, 0, 0, 12)}
        rij.Children.Add(terug)
        Grid.SetColumn(kop, 1) : rij.Children.Add(kop)
        Grid.SetColumn(excel, 2) : rij.Children.Add(excel)

        ' -- De filters: wat gezocht wordt, hoe het weergegeven wordt en wanneer.
        _leverancier.Snel = Async Function(t As String, annuleer As CancellationToken) Await _diensten.Relaties.ZoekAsync(t,
                        RelatieFilter.LeverancierBestellingen, False, 30, annuleer)
        ' Shows the name, and adds "  ·  " and the municipality only when the municipality is not
        ' empty.
        _leverancier.Weergave = Function(o) Kaart.CreateTextBlock(
            DirectCast(o, RelatieKort).Naam &
            If(DirectCast(o, RelatieKort).Gemeente <> "", "  ·  " & DirectCast(o, RelatieKort).Gemeente, ""), "Body")
        ' A pick stores the id for the filter and puts the name in the box, then schedules a
        ' search.
        AddHandler _leverancier.Gekozen, Sub(o)
                                             Dim r = DirectCast(o, RelatieKort)
                                             _leverancierId = r.Id
                                             _leverancier.Tekst = r.Naam
                                             Herstart()
                                         End Sub

        _project.Snel = Async Function(t As String, annuleer As CancellationToken) Await _diensten.Bestelbonnen.ZoekProjectenAsync(t, 30, annuleer)
        _project.Weergave = Function(o) Kaart.CreateTextBlock(DirectCast(o, BestelProject).Id & "  " & DirectCast(o, BestelProject).Omschrijving, "Body")
        AddHandler _project.Gekozen, Sub(o)
                                         Dim p = DirectCast(o, BestelProject)
                                         _projectId = p.Id
                                         ' The box shows the project id, not its description.
                                         _project.Tekst = p.Id
                                         Herstart()
                                     End Sub

        ' The item order must match BestelHistoriekSoort, because ZoekAsync casts SelectedIndex
        ' straight to that enum; reordering would change what each choice filters on.
        _soort.ItemsSource = New String() {"Te leveren", "Besteld", "Geleverd"}
        _soort.SelectedIndex = 0

        ' Same rule as above for BestelHistoriekDatum; index 0 ("Alle data") is the case with no
        ' period.
        _datum.ItemsSource = New String() {"Alle data", "Besteldatum", "Leverdatum"}
        _datum.SelectedIndex = 0

        ' Default period is January 1 of the current year up to today. The pickers stay disabled
        ' until a date kind is chosen, but their values are always copied into the filter.
        _van.SelectedDate = New DateTime(Date.Today.Year, 1, 1)
        _tot.SelectedDate = Date.Today
        _van.IsEnabled = False : _tot.IsEnabled = False
        ' Any index above 0 (order date or delivery date) enables the period pickers.
        AddHandler _datum.SelectionChanged, Sub(s, e)
                                                _van.IsEnabled = _datum.SelectedIndex > 0
                                                _tot.IsEnabled = _datum.SelectedIndex > 0
                                                Herstart()
                                            End Sub

        ' De filters ordenen: acht filters naast elkaar, met smalle tussenkolommen;
        ' het vinkje eronder over de volle breedte.
        Dim filters As New Grid() With {
            .ColumnDefinitions = New ColumnDefinitions("2*,10,2*,10,2*,10,1.3*,10,1.2*,10,1.2*,10,1.1*,10,1.1*"),
            .RowDefinitions = New RowDefinitions("Auto,Auto,Auto")}
        ' Places a label in row 0 and its control in row 1 of one column. Fields use the even
        ' columns 0 to 14, and the odd 10-pixel columns are gaps.
        Dim veld = Sub(label As String, c As Control, kol As Integer)
                       Dim l = Kaart.CreateTextBlock(label, "FieldLabel")
                       Grid.SetColumn(l, kol) : filters.Children.Add(l)
                       c.Margin = New Thickness(0, 4, 0, 0)
                       Grid.SetColumn(c, kol) : Grid.SetRow(c, 1) : filters.Children.Add(c)
                   End Sub
        ' Supplier and project get a clear button. Clearing resets the stored id as well as the
        ' text, otherwise the old id would stay in the filter.
        veld("Leverancier", MetWissen(_leverancier,
             Sub()
                 _leverancierId = 0
                 _leverancier.Leeg()
                 Herstart()
             End Sub), 0)
        veld("Project", MetWissen(_project,
             Sub()
                 _projectId = ""
                 _project.Leeg()
                 Herstart()
             End Sub), 2)
        veld("Artikel", _artikel, 4)
        veld("Status bestelbon", _status, 6)
        veld("Toon", _soort, 8)
        veld("Periode op", _datum, 10)
        veld("Van", _van, 12)
        veld("Tot en met", _tot, 14)

        ' Enkel actieve bestelbonnen: standaard uit, zodat ook oudere, niet-actieve
        ' bestelbonnen in beeld komen.
        ToolTip.SetTip(_enkelActief,
            "TALTENIX toont in de historiek enkel bestelbonnen die op actief staan. " &
            "Oudere bestelbonnen staan vaak op niet-actief; zonder dit vinkje zie je ze ook.")
        ' Spans all 15 columns, so the checkbox runs under the whole filter row.
        Grid.SetRow(_enkelActief, 2) : Grid.SetColumnSpan(_enkelActief, 15)
        filters.Children.Add(_enkelActief)

        Dim filterKader As New Border() With {.Child = filters, .Margin = New Thickness(0, 0, 0, 10)}
        filterKader.Classes.Add("Card") : filterKader.Classes.Add("Compact")

        ' -- DE TABEL: één rij per bestellijn.
        ' De kostprijs verschijnt enkel als de aankoopprijzen niet verborgen zijn.
        _grid.Columns.Add(Kolom.Tekst(VertaalFuncties.Vt("Bestelbon", "kort"), "Bestelbon", 100, 0, Nothing))
        _grid.Columns.Add(Kolom.Tekst("Besteld op", "Besteldatum", 95, 0, "{0:dd/MM/yyyy}"))
        _grid.Columns.Add(Kolom.Lang("Leverancier", "Leverancier", 140, Nothing, 1, False))
        _grid.Columns.Add(Kolom.Tekst("Code", "Code", 110, 0, Nothing))
        _grid.Columns.Add(Kolom.Lang("Omschrijving", "Omschrijving", 240, Nothing, 3, True))
        ' Quantities show up to three decimals with no trailing zeros and a thousands separator.
        _grid.Columns.Add(Kolom.Rechts(VertaalFuncties.Vt("Besteld", "kort"), "Besteld", "{0:#,##0.###}", 75, False))
        _grid.Columns.Add(Kolom.Rechts("Geleverd", "Geleverd", "{0:#,##0.###}", 80, False))
        _grid.Columns.Add(Kolom.Rechts("Te leveren", "TeLeveren", "{0:#,##0.###}", 85, False))
        _grid.Columns.Add(Kolom.Rechts("Gefactureerd", "Gefactureerd", "{0:#,##0.###}", 95, False))
        _grid.Columns.Add(Kolom.Tekst("Eenh.", "Eenheid", 55, 0, Nothing))
        ' The three format sections cover positive, negative and zero: negatives get a leading
        ' minus sign, and zero shows "€ 0".
        If Not _diensten.AankoopprijzenVerborgen Then _grid.Columns.Add(Kolom.Rechts("Kostprijs", "Kostprijs", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 90, False))
        _grid.Columns.Add(Kolom.Tekst("Doel", "Doel", 80, 0, Nothing))
        _grid.Columns.Add(Kolom.Lang("Bestemming", "Bestemming", 130, Nothing, 1, False))
        _grid.Columns.Add(Kolom.Tekst(VertaalFuncties.Vt("Leverdatum", "kort"), "Leverdatum", 95, 0, "{0:dd/MM/yyyy}"))
        _grid.Columns.Add(Kolom.Tekst("Doorgeboekt", "Doorgeboekt", 100, 0, Nothing))
        EnterOpent.Aan(_grid)
        ' Double-tapping a row opens its order through Open.
        AddHandler _grid.DoubleTapped, Sub(s, e) Open()
        ' The totals include a selection line, so they are rebuilt on every selection change.
        AddHandler _grid.SelectionChanged, Sub(s, e) ToonTotalen()

        ' Boven de kopregel en de filters; daaronder het aantal, de tabel en de
        ' totalen, in één kolom op volle breedte.
        Dim beeld As New Grid() With {.RowDefinitions = New RowDefinitions("Auto,Auto,Auto,*,Auto")}
        beeld.Children.Add(rij)               ' rij boven is die met titel en Excel-knop

        Grid.SetRow(filterKader, 1) : beeld.Children.Add(filterKader)

        _aantal.Margin = New Thickness(0, 0, 0, 6)
        Grid.SetRow(_aantal, 2) : beeld.Children.Add(_aantal)

        Grid.SetRow(_grid, 3) : beeld.Children.Add(_grid)

        Grid.SetRow(_totalen, 4) : beeld.Children.Add(_totalen)

        Content = beeld

        '--- HERSTART ----------------------------------------------------------------
        AddHandler _pauze.Tick, Async Sub(s, e)
                                    _pauze.Stop()
                                    Await ZoekAsync()
                                End Sub
        AddHandler _artikel.TextChanged, Sub(s, e) Herstart()
        ' Filling the status list in StartAsync raises this too, so a debounced search follows the
        ' first direct one and cancels it if it is still running.
        AddHandler _status.SelectionChanged, Sub(s, e) Herstart()
        AddHandler _soort.SelectionChanged, Sub(s, e) Herstart()
        AddHandler _enkelActief.IsCheckedChanged, Sub(s, e) Herstart()
        AddHandler _van.SelectedDateChanged, Sub(s, e) Herstart()
        AddHandler _tot.SelectedDateChanged, Sub(s, e) Herstart()

        ' Posted to the UI thread so the statuses load and the first search starts after the
        ' constructor has built the view.
        Dispatcher.UIThread.Post(Async Sub() Await StartAsync())
    End Sub

    ''' <summary>
    ''' Puts the field in a star column and a "×" button in an Auto column beside it; a click runs
    ''' the given clear action.
    ''' </summary>
    Private Shared Function MetWissen(vak As Control, wis As Action) As Control
        Dim x As New Button() With {.Content = "×", .Padding = New Thickness(10, 4),
                                    .Margin = New Thickness(4, 0, 0, 0), .VerticalAlignment = VerticalAlignment.Stretch}
        x.Classes.Add("Secondary") : ToolTip.SetTip(x, "Wissen: alle")
        AddHandler x.Click, Sub(s, e) wis()
        Dim rij As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("*,Auto")}
        rij.Children.Add(vak) : Grid.SetColumn(x, 1) : rij.Children.Add(x)
        Return rij
    End Function

    Private Sub Herstart()
        ' Stop then Start restarts the full 300 ms interval, even when the timer was already
        ' running.
        _pauze.Stop() : _pauze.Start()
    End Sub

    ''' <summary>
    ''' Totalen van de lijnen in beeld: besteld, geleverd en nog te leveren. Wat
    ''' er geselecteerd is krijgt een eigen regel met de bestelde waarde.
    ''' </summary>
    Private Sub ToonTotalen()
        ' Cleared before the hidden-prices check, so the panel stays empty when purchase prices
        ' are hidden.
        _totalen.Children.Clear()
        ' Een aankoopbedrag hoort alleen in beeld als het niet verborgen is.
        If _diensten.AankoopprijzenVerborgen Then Return
        Dim som = Sub(label As String, bedrag As Double)
                      Dim p As New StackPanel() With {.Spacing = 1}
                      p.Children.Add(Kaart.CreateTextBlock(label, "FieldLabel"))
                      p.Children.Add(Kaart.CreateTextBlock(Fmt.Euro(bedrag), "SectionTitle"))
                      _totalen.Children.Add(p)
                  End Sub
        ' Sums cover all loaded lines, up to Maximum, not just the selected ones; for example,
        ' lines worth 10, 20 and 30 give 60.
        som("Totaal besteld", _lijnen.Sum(Function(l) l.WaardeBesteld))
        som("Totaal geleverd", _lijnen.Sum(Function(l) l.WaardeGeleverd))
        som("Totaal te leveren", _lijnen.Sum(Function(l) l.WaardeTeLeveren))

        ' The extra line appears only when something is selected, and it shows only the ordered
        ' value of the selection.
        Dim selectie = _grid.SelectedItems.OfType(Of BestelHistoriekLijn)().ToList()
        If selectie.Count > 0 Then
            som(VertaalFuncties.VtF($"Selectie ({selectie.Count})"),
                selectie.Sum(Function(l) l.WaardeBesteld))
        End If
    End Sub

    Private Sub Open()
        ' Uses SelectedItem, so with several rows selected only one order opens; nothing happens
        ' without a selection or with an empty order number.
        Dim l = TryCast(_grid.SelectedItem, BestelHistoriekLijn)
        If l IsNot Nothing AndAlso l.Bestelbon <> "" Then
            ' Builds the order view lazily through a factory and passes this view along as the
            ' place to come back to.
            _diensten.GaMetTerug(Function() New BestelbonView(_diensten, l.Bestelbon, 0, ""),
                                 Me)
        End If
    End Sub

    ''' <summary>De statusfilters vullen: de bijgehouden statussen, vooraan '(alle)'.</summary>
    Private Async Function StartAsync() As Task
        ' "(alle)" carries value 0, the same value ZoekAsync uses when no status is selected.
        Dim statussen As New List(Of Keuze) From {
            New Keuze() With {.Waarde = 0, .Tekst = VertaalFuncties.Vt("(alle)")}}
        ' If the statuses cannot be loaded, the error is swallowed: the list keeps only "(alle)"
        ' and the search still runs.
        Try
            statussen.AddRange(Await _diensten.Bestelbonnen.StatussenAsync())
        Catch
        End Try
        _status.ItemsSource = statussen
        _status.SelectedIndex = 0
        Await ZoekAsync()
    End Function

    Private Async Function ZoekAsync() As Task
        ' The previous search is cancelled first. The local bron is checked after the await, so a
        ' search that was replaced but still returned normally does not overwrite newer results.
        _bezig?.Cancel()
        Dim bron As New CancellationTokenSource()
        _bezig = bron
        Dim filter As New BestelHistoriekFilter() With {
            .LeverancierId = _leverancierId,
            .ProjectId = _projectId,
            .Artikel = If(_artikel.Text, ""),
            .StatusCode = If(TryCast(_status.SelectedItem, Keuze)?.Waarde, 0),
            .Soort = CType(Math.Max(0, _soort.SelectedIndex), BestelHistoriekSoort),
            .Datum = CType(Math.Max(0, _datum.SelectedIndex), BestelHistoriekDatum),
            .Van = _van.SelectedDate,
            .Tot = _tot.SelectedDate,
            .EnkelActief = _enkelActief.IsChecked.GetValueOrDefault()}
        _aantal.Text = "Zoeken…"
        Try
            ' Maximum caps the number of returned lines; the token lets a newer search stop this
            ' one.
            Dim lijst = Await _diensten.Bestelbonnen.HistoriekAsync(filter, Maximum, bron.Token)
            If bron.IsCancellationRequested Then Return
            _lijnen = lijst
            _grid.ItemsSource = lijst
            ' Reaching the cap adds a hint. For example, 2000 lines over 150 distinct order
            ' numbers reads "2000 lijn(en) (de eerste 2000: verfijn de filters) · 150
            ' bestelbon(nen)".
            _aantal.Text = VertaalFuncties.VtF($"{lijst.Count} lijn(en)") &
                If(lijst.Count >= Maximum, VertaalFuncties.VtF($" (de eerste {Maximum}: verfijn de filters)"), "") &
                VertaalFuncties.VtF($" · {lijst.Select(Function(l) l.Bestelbon).Distinct().Count()} bestelbon(nen)")
            ToonTotalen()
        Catch ex As OperationCanceledException
        Catch ex As Exception
            ' Cancellations are ignored silently. Other errors show only in the count line, and
            ' the grid keeps the previous lines.
            _aantal.Text = VertaalFuncties.Vt("Laden mislukt: ") & ex.Message
        End Try
    End Function

End Class
