' Shows the work-order list screen: a search box, a status combo and column filters feed a
' debounced, cancellable search whose results fill a grid capped at 200 rows. Every input change
' calls Herstart, which restarts a 250 ms timer; the timer tick runs ZoekAsync, and each new
' search cancels the one before it so only the latest result reaches the grid. Selected rows open
' the sales-document editor or are invoiced per customer through FacturerenAsync, which also
' covers an empty selection. The list shares a tab control with an overview panel and a picking
' panel, and the overview drives the list through ToonLijst and ToonFilter.
Imports System.Threading
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Aanmelding
Imports PrivoNix.Afdrukken
Imports PrivoNix.Documenten
Imports PrivoNix.Lijsten

''' <summary>De lijst van werkbonnen: zoeken, filteren, openen en factureren.</summary>
Public Class WerkbonnenView
    Inherits UserControl
    Implements ILijstScherm

    '''<summary>De lijst toont steeds de eerste N — verfijnen is beter werk.</summary>
    Private Const Maximum As Integer = 200

    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Debounce timer: Herstart restarts it on every change, and its tick runs one search after 250
    ''' ms of quiet.
    ''' </summary>
    Private ReadOnly _pauze As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(250)}
    ''' <summary>
    ''' Cancellation source of the search now running; ZoekAsync replaces it on each call, so a
    ''' stale search can tell it was overtaken.
    ''' </summary>
    Private _bezig As CancellationTokenSource
    Private ReadOnly _zoek As New TextBox With {
        .Watermark = "Zoek op nummer, klant, gemeente, referentie of wat er moet gebeuren…",
        .MinHeight = 36,
        .FontSize = 14
    }
    Private ReadOnly _filter As New ComboBox With {
        .MinWidth = 190,
        .VerticalAlignment = VerticalAlignment.Stretch,
        .Margin = New Thickness(10, 0, 0, 0)
    }
    Private ReadOnly _aantal As New TextBlock With {.Margin = New Thickness(0, 0, 0, 6)}
    Private ReadOnly _grid As New DataGrid With {
        .AutoGenerateColumns = False,
        .SelectionMode = DataGridSelectionMode.Extended,
        .IsReadOnly = True
    }
    ''' <summary>
    ''' Tab control returned by Overzichtschermen.MetOverzicht; ToonLijst, ToonFilter and
    ''' ToonLijstTab switch it to index 1.
    ''' </summary>
    Private _tabs As TabControl

    '''<summary>Het filterbalkje: filters per kolom (zie <see cref="Lijstfilterbalk"/>).</summary>
    Private ReadOnly _balk As Lijstfilterbalk

    Public Sub New(diensten As Diensten)
        Me._diensten = diensten

        Dim nieuw As New Button With {
            .Content = "+  Nieuwe werkbon",
            .VerticalAlignment = VerticalAlignment.Top,
            .Margin = New Thickness(16, 0, 0, 0)
        }
        nieuw.Classes.AddRange({"Primary", "Nieuw"})
        ' Visibility is decided once here from the user's rights; it does not change while the
        ' screen lives.
        nieuw.IsVisible = _diensten.Mag(71, Toegang.Schrijven)
        AddHandler nieuw.Click, Sub(s, e) _diensten.GaMetTerug(
            Function() VerkoopdocumentView.Werkbon(_diensten, ""), Me)

        'Een of meer gekozen werkbonnen factureren (Ctrl/Shift voor
        'meerdere); per klant één factuur. Niets gekozen, dan alle
        'afgewerkte werkbonnen die nog gefactureerd moeten worden.
        Dim factureren As New Button With {
            .Content = "Factureren",
            .VerticalAlignment = VerticalAlignment.Top
        }
        factureren.Classes.Add("Secondary")
        factureren.IsVisible = _diensten.Mag(14, Toegang.Schrijven)
        ToolTip.SetTip(factureren, "De gekozen werkbonnen factureren " &
            "(Ctrl+klik of Shift+klik voor meerdere): per klant één factuur. " &
            "Niets gekozen: alle afgewerkte werkbonnen die nog gefactureerd moeten worden.")
        ' Async Sub is needed because a Click handler must be a Sub; FacturerenAsync shows its own
        ' dialogs for failures it catches.
        AddHandler factureren.Click, Async Sub(s, e) Await FacturerenAsync()

        Dim bovenknoppen As New StackPanel With {
            .Orientation = Orientation.Horizontal,
            .VerticalAlignment = VerticalAlignment.Top
        }
        bovenknoppen.Children.Add(factureren)
        bovenknoppen.Children.Add(nieuw)

        Dim titel As New StackPanel With {.Spacing = 4}
        titel.Children.Add(Kaart.CreateTextBlock("Werkbonnen", "PageTitle"))
        Dim uitleg = Kaart.CreateTextBlock("Wat moet er gebeuren, wie doet het, en wat werd er " &
            "gebruikt en gepresteerd? Dubbelklik of Enter opent de werkbon; kies er een " &
            "of meer en klik Factureren.", "PageSubtitle")
        uitleg.TextWrapping = TextWrapping.Wrap
        titel.Children.Add(uitleg)

        Dim bovenrij As New Grid With {
            .ColumnDefinitions = New ColumnDefinitions("*,Auto"),
            .Margin = New Thickness(0, 0, 0, 14)
        }
        bovenrij.Children.Add(titel)
        Grid.SetColumn(bovenknoppen, 1)
        bovenrij.Children.Add(bovenknoppen)

        ' The combo position is cast straight to WerkbonFilter further down, so this item order
        ' decides which filter each entry requests.
        _filter.ItemsSource = {"Open", "Afgewerkt, nog te factureren", "Alle werkbonnen"}
        _filter.SelectedIndex = 0

        Dim zoekrij As New Grid With {
            .ColumnDefinitions = New ColumnDefinitions("*,Auto,Auto"),
            .Margin = New Thickness(0, 0, 0, 10)
        }
        zoekrij.Children.Add(_zoek)
        Grid.SetColumn(_filter, 1)
        zoekrij.Children.Add(_filter)

        ' The lambda reads _balk, the search text and the combo only when it runs, after
        ' construction has assigned _balk, so the choices offered reflect the current search and
        ' filters.
        _balk = New Lijstfilterbalk("Werkbonnen", Filtervelden(),
            Function() _diensten.Werkbonnen.FilterKeuzesAsync(If(_zoek.Text, ""),
                CType(Math.Max(0, _filter.SelectedIndex), WerkbonFilter), _balk.Filter, Nothing), True)
        Grid.SetColumn(_balk.Knoppen, 2)
        zoekrij.Children.Add(_balk.Knoppen)
        ' Any change in the column filters restarts the debounce timer like typing does.
        AddHandler _balk.Gewijzigd, Sub(s, e) Herstart()

        _aantal.Classes.Add("Muted")

        _grid.Columns.Add(Kolom.Tekst("Nummer", "Nummer", 110, 0, Nothing))
        ' Dates show as day/month/year, for example 07/03/2024.
        _grid.Columns.Add(Kolom.Tekst("Datum", "Datum", 105, 0, "{0:dd/MM/yyyy}"))
        _grid.Columns.Add(Kolom.Lang("Klant", "Klant", 180, Nothing, 2, True))
        _grid.Columns.Add(Kolom.Tekst("Gemeente", "Gemeente", 120, 0, Nothing))
        _grid.Columns.Add(Kolom.Lang("Wat", "Beschrijving", 200, Nothing, 3, True))
        _grid.Columns.Add(Kolom.Lang("Techniekers", "Techniekers", 140, Nothing, 1, True))
        _grid.Columns.Add(Kolom.Tekst("Status", "Status", 120, 0, Nothing))
        'De toestand naast de status.
        _grid.Columns.Add(Kolom.Badge(Of WerkbonKort)(VertaalFuncties.Vt("Toestand", "naast status"),
            Function(w As WerkbonKort) w.Toestand, 110))
        ' Three format sections: positive, negative and zero; 1234.5 gives "€ 1,234.50" and -10
        ' gives "−€ 10.00" (separators follow the current culture), and 0 gives "€ 0".
        _grid.Columns.Add(Kolom.Rechts("Excl. btw", "Totaal", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 110, False))

        Dim inhoud As New Grid With {
            .RowDefinitions = New RowDefinitions("Auto,Auto,Auto,*")}
        inhoud.Children.Add(zoekrij)
        Grid.SetRow(_balk.Labels, 1)
        inhoud.Children.Add(_balk.Labels)
        Grid.SetRow(_aantal, 2)
        inhoud.Children.Add(_aantal)
        Grid.SetRow(_grid, 3)
        inhoud.Children.Add(_grid)

        _balk.KoppelAan(_grid)
        ' The bar gets the same 200-row cap the grid uses.
        _balk.Maximum = Maximum
        ' Fetches up to 100000 rows with the current search, combo filter and column filters,
        ' uncancellable, for bar operations that need the full set and not only the first 200
        ' rows.
        _balk.AllesOphalen = Async Function() As Task(Of IEnumerable)
                                 Return Await _diensten.Werkbonnen.ZoekAsync(If(_zoek.Text, ""),
                                    CType(Math.Max(0, _filter.SelectedIndex), WerkbonFilter),
                                    100000, CancellationToken.None, _balk.Filter)
                             End Function

        Dim weergave As New EigenWeergave("Werkbonnen", "werkbonnen", _diensten.Werkbonnen,
            Sub(nr) _diensten.GaMetTerug(Function() VerkoopdocumentView.Werkbon(_diensten, nr), Me),
            "12m") With {
            .ExtraActies = Function() New List(Of Lijstactie) From {
                New Lijstactie With {
                    .Tekst = "PDF's maken",
                    .Uitleg = "Van elke gekozen lijn een PDF, samen in één map.",
                    .Doe = Function(v, ks) Lijstacties.PdfsAsync(v, _diensten, ks,
                        Function(k) (DocumentSoort.Werkbon, k))}}}

        ' Item1 is the control that becomes the screen content; Item2 is the tab control holding
        ' the overview and the list.
        Dim view = Overzichtschermen.MetOverzicht(bovenrij, inhoud,
            Async Function() As Task(Of Control)
                ' The overview is built on demand; ToonLijst and ToonFilter let it switch to the
                ' list with a preset filter.
                Dim overzicht = Await _diensten.Werkbonnen.OverzichtAsync()
                Return Overzichtschermen.Werkbonnen(overzicht, _diensten,
                    AddressOf ToonLijst, AddressOf ToonFilter)
            End Function, weergave)
        _tabs = view.Item2

        Dim bonnen As New PickPaneel(_diensten)
        Dim tabBonnen = New TabItem With {.Header = "Picken", .FontSize = 14, .Content = bonnen}
        ' The picking panel is added as an extra tab after those from MetOverzicht.
        _tabs.Items.Add(tabBonnen)
        AddHandler _tabs.SelectionChanged, Async Sub(s, e)
                                               ' SelectionChanged is a routed event, so selection
                                               ' changes in nested controls inside the tabs bubble
                                               ' up here; the Source check keeps only the tab
                                               ' control's own changes, and the panel loads each
                                               ' time its tab is chosen.
                                               If e.Source IsNot _tabs OrElse _tabs.SelectedItem IsNot tabBonnen Then Return
                                               Await bonnen.LaadAsync()
                                           End Sub

        Content = view.Item1

        AddHandler _pauze.Tick, Async Sub(s, e)
                                    ' Stopping first makes the tick fire once per pause instead of
                                    ' repeating every 250 ms.
                                    _pauze.Stop()
                                    Await ZoekAsync()
                                End Sub
        AddHandler _zoek.TextChanged, Sub(s, e) Herstart()
        AddHandler _filter.SelectionChanged, Sub(s, e) Herstart()
        EnterOpent.Aan(_grid)
        'Dubbelklik opent ook de werkbon.
        AddHandler _grid.DoubleTapped, Sub(s, e) Open()
        ' The row key is the work-order number; rows that are not a WerkbonKort give Nothing.
        Lijstschermen.VernieuwBijTerugkeer(Me, _grid, Function(r) TryCast(r, WerkbonKort)?.Nummer, AddressOf Herstart)

        Lijstacties.KoppelLijstacties(_grid, _diensten, "Werkbonnen", Function(r) TryCast(r, WerkbonKort)?.Nummer,
            Sub(nr) _diensten.GaMetTerug(Function() VerkoopdocumentView.Werkbon(_diensten, nr), Me),
            AddressOf ZoekAsync,
            Function() New List(Of Lijstactie) From {
                New Lijstactie With {
                    .Tekst = "Factureren",
                    .Uitleg = "De gekozen werkbonnen factureren: per klant één factuur.",
                    .Doe = Async Function(v, ks)
                               ' The action ignores the keys it receives: FacturerenAsync reads
                               ' the grid's selection itself.
                               Await FacturerenAsync()
                               ' An empty string is returned because FacturerenAsync reports its
                               ' own outcome in dialogs.
                               Return ""
                           End Function},
                New Lijstactie With {
                    .Tekst = "PDF's maken",
                    .Uitleg = "Van elke gekozen lijn een PDF, samen in één map.",
                    .Doe = Function(v, ks) Lijstacties.PdfsAsync(v, _diensten, ks,
                        Function(k) (DocumentSoort.Werkbon, k))}})

        AddHandler _zoek.KeyDown, Sub(s, e)
                                      ' Only Enter and Down act; other keys keep normal text
                                      ' editing.
                                      If e.Key <> Key.Enter AndAlso e.Key <> Key.Down Then Return
                                      If _grid.ItemsSource Is Nothing Then Return
                                      ' With no row selected, the first row is chosen, so Enter
                                      ' opens the top result and Down lands on it.
                                      If _grid.SelectedItem Is Nothing Then _grid.SelectedIndex = 0
                                      If e.Key = Key.Enter Then
                                          Open()
                                          Return
                                      End If
                                      ' Down moves focus into the grid, where the arrow keys and
                                      ' Enter take over.
                                      _grid.Focus()
                                  End Sub
        ' Focus goes to the search box when the control is shown, so typing starts at once.
        AddHandler AttachedToVisualTree, Sub(s, e) _zoek.Focus()

        ' Posting delays the first search until the constructor is done and the dispatcher is
        ' free; awaiting is not allowed in a constructor.
        Dispatcher.UIThread.Post(
            Async Sub()
                Await ZoekAsync()
            End Sub)
    End Sub

    ''' <summary>
    ''' Each field maps a row to the values the filter bar matches on; a row that is not a
    ''' WerkbonKort yields Nothing through the null-conditional access.
    ''' </summary>
    Private Shared Function Filtervelden() As List(Of FilterVeld)
        Dim alsWerkbon = Function(r As Object) TryCast(r, WerkbonKort)
        ' Only the first three fields set InPaneel; Klant and Gemeente leave it at its default.
        Return New List(Of FilterVeld) From {
            New FilterVeld With {.Naam = "Toestand", .Titel = VertaalFuncties.Vt("Toestand", "naast status"),
                .Kolom = VertaalFuncties.Vt("Toestand", "naast status"), .InPaneel = True,
                .Waarden = Function(r) {alsWerkbon(r)?.Toestand}},
            New FilterVeld With {.Naam = "Status", .Titel = "Status", .Kolom = "Status", .InPaneel = True,
                .Waarden = Function(r) {alsWerkbon(r)?.Status}},
            New FilterVeld With {.Naam = "Technieker", .Titel = "Technieker",
                .Kolom = "Techniekers", .InPaneel = True,
                .Waarden = Function(r) If(alsWerkbon(r)?.Techniekers, "").
                    Split(","c, StringSplitOptions.RemoveEmptyEntries Or StringSplitOptions.TrimEntries)},
            New FilterVeld With {.Naam = "Klant", .Titel = "Klant", .Kolom = "Klant",
                .Waarden = Function(r) {alsWerkbon(r)?.Klant}},
            New FilterVeld With {.Naam = "Gemeente", .Titel = "Gemeente", .Kolom = "Gemeente",
                .Waarden = Function(r) {alsWerkbon(r)?.Gemeente}}}
    End Function

    Private Sub ToonLijstTab() Implements ILijstScherm.ToonLijstTab
        ' Index 1 is the tab these methods treat as the list.
        _tabs.SelectedIndex = 1
    End Sub

    ''' <summary>
    ''' Called from the overview: earlier column filters are cleared, then the combo and search text
    ''' are set; those assignments also fire their own change handlers, but every path only restarts
    ''' the same timer, so one search follows.
    ''' </summary>
    Private Sub ToonLijst(filter As Integer, zoek As String) Implements ILijstScherm.ToonLijst
        _balk.Wis()
        _filter.SelectedIndex = filter
        _zoek.Text = zoek
        _tabs.SelectedIndex = 1
        Herstart()
    End Sub

    Private Sub ToonFilter(keuze As Integer, veld As String, waarde As String, vanaf As Date?)
        ' The column filters are replaced by a single field and value, optionally from a start
        ' date, and the search text is emptied so it does not narrow the result further.
        _balk.ToonEnkel(veld, waarde, vanaf)
        _filter.SelectedIndex = keuze
        _zoek.Text = ""
        _tabs.SelectedIndex = 1
        Herstart()
    End Sub

    ''' <summary>
    ''' Typing five characters 100 ms apart stops and restarts the timer five times, so one search
    ''' runs 250 ms after the last keystroke.
    ''' </summary>
    Private Sub Herstart()
        _pauze.Stop()
        _pauze.Start()
    End Sub

    Private Sub Open()
        ' Only the current item is opened, even when several rows are selected.
        Dim werkbon = TryCast(_grid.SelectedItem, WerkbonKort)
        If werkbon IsNot Nothing Then
            _diensten.GaMetTerug(Function() VerkoopdocumentView.Werkbon(_diensten, werkbon.Nummer), Me)
        End If
    End Sub

    Private Async Function ZoekAsync() As Task
        ' The previous search's source goes to ZoekVak.StopVorige before the new source replaces
        ' it in _bezig.
        ZoekVak.StopVorige(_bezig)
        Dim bron As New CancellationTokenSource()
        _bezig = bron

        Try
            Dim sw = Stopwatch.StartNew()
            ' A SelectedIndex of -1 (nothing chosen) is clamped to 0 before the cast; the query
            ' asks for at most Maximum rows.
            Dim r = Await _diensten.Werkbonnen.ZoekAsync(If(_zoek.Text, ""),
                CType(Math.Max(0, _filter.SelectedIndex), WerkbonFilter),
                Maximum, bron.Token, _balk.Filter)
            ' A newer call cancelled this source while the query ran, so this older result is
            ' dropped and cannot overwrite the newer one.
            If bron.IsCancellationRequested Then Return

            _grid.ItemsSource = r
            ' A full page means more rows may exist: 200 rows gives "De eerste 200 — verfijn de
            ' zoekopdracht", while 37 rows gives "37 werkbonnen"; both get the elapsed
            ' milliseconds appended.
            _aantal.Text = If(r.Count >= Maximum,
                VertaalFuncties.VtF($"De eerste {Maximum} — verfijn de zoekopdracht"),
                VertaalFuncties.VtF($"{r.Count} werkbonnen")) &
                $" · {sw.ElapsedMilliseconds} ms"
        Catch ex As OperationCanceledException
        Catch ex As Exception
            ' Cancelled searches fail silently; other errors replace the count line with the
            ' message, unless a newer search has already taken over.
            If Not bron.IsCancellationRequested Then _aantal.Text = VertaalFuncties.Vt("Zoeken mislukt: ") & ex.Message
        End Try
    End Function

    '''<summary>Factureert de gekozen werkbonnen: één factuur per klant, en de
    '''gebruiker kiest het bedrijf. Niets gekozen? Dan, na vragen, alle
    '''afgewerkte werkbonnen die nog gefactureerd moeten worden.</summary>
    Private Async Function FacturerenAsync() As Task
        ' Uses every selected row, not only the current one; rows that are not WerkbonKort are
        ' dropped.
        Dim gekozen = _grid.SelectedItems.OfType(Of WerkbonKort)().ToList()

        'Niets gekozen? Dan alle afgewerkte werkbonnen die nog gefactureerd
        'moeten worden, binnen de zoektekst en de filters, na vragen.
        If gekozen.Count = 0 Then
            Dim alles As List(Of WerkbonKort) = Nothing
            Dim ophaalfout = ""
            Try
                ' This fallback query ignores the combo and always asks for finished,
                ' not-yet-invoiced orders, but keeps the search text and the column filters; the
                ' 200 cap does not apply here.
                alles = Await _diensten.Werkbonnen.ZoekAsync(If(_zoek.Text, ""), WerkbonFilter.AfgewerktNogTeFactureren,
                    100000, CancellationToken.None, _balk.Filter)
            Catch ex As Exception
                ophaalfout = ex.Message
            End Try
            ' The failure is shown after the Try block because Visual Basic does not allow Await
            ' inside a Catch.
            If ophaalfout <> "" Then
                Await Dialoog.VraagAsync(Me, "Factureren lukte niet", ophaalfout, "Sluiten")
                Return
            End If
            If alles.Count = 0 Then
                Await Dialoog.VraagAsync(Me, "Niets te factureren",
                    VertaalFuncties.Vt("Er zijn geen afgewerkte werkbonnen die nog gefactureerd moeten worden") &
                    If(If(_zoek.Text, "") <> "" OrElse Not _balk.Filter.IsLeeg,
                       VertaalFuncties.Vt(" (binnen je zoektekst en filters)."), "."),
                    "Sluiten")
                Return
            End If
            ' The question gives the order count and the number of distinct customers, for example
            ' 7 orders for 3 customers; only a result of 1 goes on.
            If (Await Dialoog.VraagAsync(Me, "Alles factureren?",
                    VertaalFuncties.VtF($"Je koos geen werkbonnen. Alle {alles.Count} afgewerkte werkbon(nen) die nog gefactureerd moeten worden, voor {alles.Select(Function(w) w.Klant).Distinct().Count()} klant(en)") &
                    If(If(_zoek.Text, "") <> "" OrElse Not _balk.Filter.IsLeeg, VertaalFuncties.Vt(" (binnen je zoektekst en filters)"), "") &
                    VertaalFuncties.Vt(", factureren? Wil je er maar enkele, kies ze dan eerst in de lijst."),
                    "Annuleren", "Alles factureren")) <> 1 Then Return
            gekozen = alles
        End If

        'Al gefactureerde of geannuleerde werkbonnen worden overgeslagen.
        Dim kandidaat = gekozen.Where(
            Function(w) Not w.IsGefactureerd AndAlso Not w.IsGeannuleerd).ToList()
        ' Invoiced or cancelled orders are dropped here; if nothing is left, nothing is sent for
        ' invoicing.
        If kandidaat.Count = 0 Then
            Await Dialoog.VraagAsync(Me, "Niets te factureren",
                If(gekozen.Count = 0,
                   "Kies eerst een of meer werkbonnen in de lijst (Ctrl+klik of Shift+klik voor meerdere).",
                   "De gekozen werkbonnen zijn al gefactureerd of geannuleerd."), "Sluiten")
            Return
        End If

        ' One invoice per distinct customer name: five chosen orders, one already invoiced, leave
        ' four from two customers, so two invoices, and the text also counts one order skipped.
        Dim klanten = kandidaat.Select(Function(w) w.Klant).Distinct().Count()
        ' Orders that are not finished are only warned about in the text; they still go through.
        Dim nietAfgewerkt = kandidaat.Where(Function(w) Not w.IsAfgewerkt).Count()
        Dim uitleg = VertaalFuncties.VtF($"{klanten} klant(en), dus {klanten} factu(u)r(en).") &
            If(nietAfgewerkt > 0, VertaalFuncties.VtF($" Let op: {nietAfgewerkt} werkbon(nen) staan nog niet op afgewerkt."), "") &
            If(kandidaat.Count < gekozen.Count, VertaalFuncties.VtF($" {gekozen.Count - kandidaat.Count} gekozen werkbon(nen) zijn al gefactureerd of geannuleerd en worden overgeslagen."), "")

        Dim opties = Await WerkbonFacturatie.VraagAsync(Me,
            VertaalFuncties.VtF($"{kandidaat.Count} werkbon(nen) factureren"), uitleg, False, Nothing, Nothing, Nothing)
        ' Nothing means the user cancelled the options dialog.
        If opties Is Nothing Then Return

        Dim bedrijf = Await Facturatie.KiesBedrijfAsync(Me, _diensten)
        ' A negative result means no company was chosen.
        If bedrijf < 0 Then Return

        Dim fouten = ""
        Try
            ' Numbers are sent sorted by customer, then by number, so each customer's orders
            ' arrive together in a fixed order.
            Dim resultaat = Await _diensten.Facturen.WerkbonnenDoorboekenAsync(
                kandidaat.OrderBy(Function(w) w.Klant).ThenBy(Function(w) w.Nummer).Select(Function(w) w.Nummer), bedrijf, opties, "")

            ' The list is refreshed first so invoiced orders show their new state before the
            ' follow-up dialogs.
            Await ZoekAsync()
            Await BtwNazicht.NaDoorboekenAsync(Me, _diensten, resultaat.Facturen)
            ' Item1 of each created invoice is listed as its identifier; each skipped order shows
            ' as its Item1 with Item2 in brackets.
            Dim samenvatting = If(resultaat.Facturen.Count <> 0,
                VertaalFuncties.Vt("Gemaakt: ") & String.Join(", ", resultaat.Facturen.Select(Function(f) f.Item1)) & ".",
                VertaalFuncties.Vt("Er werd geen factuur gemaakt.")) &
                If(resultaat.Overgeslagen.Count > 0,
                   VertaalFuncties.Vt(" Niet gefactureerd: ") & String.Join(", ",
                       resultaat.Overgeslagen.Select(Function(o) $"{o.Item1} ({o.Item2})")) & ".", "")
            ' Only a single invoice offers an open button; with more there is no one invoice to
            ' pick.
            If resultaat.Facturen.Count = 1 Then
                If (Await Dialoog.VraagAsync(Me, "Gefactureerd", samenvatting,
                        "Sluiten", "Factuur openen")) = 1 Then
                    ' Ga is used here, not GaMetTerug as in the other navigations.
                    _diensten.Ga(VerkoopdocumentView.Factuur(_diensten, resultaat.Facturen(0).Item1,
                        resultaat.Facturen(0).Item2))
                End If
            Else
                Await Dialoog.VraagAsync(Me, "Gefactureerd", samenvatting, "Sluiten")
            End If
        Catch ex As Exception
            ' Any failure while posting, refreshing or showing results ends here, and its message
            ' is shown once below, outside the Catch, where Await is allowed.
            fouten = ex.Message
        End Try

        If fouten = "" Then Return
        Await Dialoog.VraagAsync(Me, "Factureren lukte niet", fouten, "Sluiten")
    End Function

End Class
