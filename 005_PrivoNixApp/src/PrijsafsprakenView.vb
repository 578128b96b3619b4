' Builds a searchable list screen of price agreements per customer, with buttons to create a new
' agreement and to recalculate all prices. The constructor assembles the layout: a title bar with
' buttons, an optional explanation area, a search box, a count line and a read-only grid. Typing
' in the search box restarts a short timer whose tick calls ZoekAsync, which reloads the list
' through _diensten.Prijsafspraken and ignores results from outdated calls by means of a version
' counter. Opening a row or clicking the new button navigates with GaMetTerug to
' PrijsafspraakView, passing this view so the app can come back to it, and returning reloads the
' list.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Aanmelding
Imports PrivoNix.Documenten

''' <summary>
''' Overzicht van de prijsafspraken: de vaste prijzen en kortingen per klant.
''' Zoeken, openen, een nieuwe afspraak en alle prijzen bijwerken.
''' </summary>
Public Class PrijsafsprakenView
    Inherits UserControl

    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Debounce timer: each keystroke stops and restarts it, so a search runs only after 250 ms
    ''' without typing.
    ''' </summary>
    Private ReadOnly _pauze As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(250)}
    Private ReadOnly _zoek As New TextBox With {.Watermark = "Zoek op klant, klantnummer, nummer of omschrijving…", .MinHeight = 36, .FontSize = 14}
    Private ReadOnly _aantal As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _optie As New ContentControl()
    Private ReadOnly _grid As New DataGrid() With {.AutoGenerateColumns = False, .SelectionMode = DataGridSelectionMode.Single, .IsReadOnly = True}
    ''' <summary>
    ''' Incremented by every ZoekAsync call; a call applies its result only if no newer call has
    ''' started since.
    ''' </summary>
    Private _versie As Integer

    ''' <summary>
    ''' Bouwt het overzicht op.
    ''' </summary>
    ''' <param name="diensten">De centrale toegang tot het geheel.</param>
    Public Sub New(diensten As Diensten)
        _diensten = diensten

        Dim nieuw As New Button() With {.Content = "+  Nieuwe prijsafspraak", .VerticalAlignment = VerticalAlignment.Top}
        nieuw.Margin = New Thickness(8, 0, 0, 0)
        nieuw.Classes.AddRange(New String() {"Primary", "Nieuw"})
        ' Each button's visibility depends on a different access level: writing for a new
        ' agreement, adjusting for the bulk price update.
        nieuw.IsVisible = _diensten.Mag(51, Toegang.Schrijven)
        AddHandler nieuw.Click, Sub(s, e) _diensten.GaMetTerug(Function() New PrijsafspraakView(_diensten, "", 0), Me)

        Dim bijwerken As New Button() With {.Content = "Alle prijzen bijwerken…", .VerticalAlignment = VerticalAlignment.Top}
        bijwerken.IsVisible = _diensten.Mag(51, Toegang.Aanpassen)
        bijwerken.Classes.Add("Secondary")
        ToolTip.SetTip(bijwerken, "De prijzen van alle afspraken opnieuw uit de artikels (bv. na nieuwe prijslijsten), zoals 'Prijsaanpassing prijszettingen' in TALTENIX. Een vaste prijs blijft. Je ziet eerst wat er verandert.")
        AddHandler bijwerken.Click, Async Sub(s, e)
            Try
                ' ToonAsync returning False means nothing was applied, so no reload; otherwise the
                ' list is reloaded so prices and counts are current. Errors land in the count line
                ' because an exception escaping an Async Sub handler is not caught by the caller.
                If Not Await PrijsafspraakBijwerken.ToonAsync(Me, _diensten, "") Then Exit Sub
                Await ZoekAsync()
            Catch ex As Exception
                _aantal.Text = VertaalFuncties.Vt("Bijwerken lukte niet: ") & ex.Message
            End Try
        End Sub

        ' De titel en uitleg staan als kaart los naast de bedieningsknoppen.
        Dim uitleg As New StackPanel() With {.Spacing = 4}
        uitleg.Children.Add(Kaart.CreateTextBlock("Prijsafspraken", "PageTitle"))
        Dim subtitel = Kaart.CreateTextBlock("Vaste prijzen en kortingen per klant, bv. voor syndici en aannemers " &
            "(in TALTENIX: prijszettingen). Artikels uit de afspraak krijgen op elk verkoopdocument van " &
            "die klant de afgesproken prijs. Dubbelklik of Enter opent een afspraak; ook op de " &
            "klantfiche, tabblad Prijsafspraak.", "PageSubtitle")
        subtitel.TextWrapping = TextWrapping.Wrap
        uitleg.Children.Add(subtitel)
        Dim knoppen As New StackPanel() With {.Orientation = Orientation.Horizontal, .VerticalAlignment = VerticalAlignment.Top}
        knoppen.Children.Add(bijwerken)
        knoppen.Children.Add(nieuw)
        ' The star column gives the explanation all remaining width, while the Auto column keeps
        ' the buttons at their natural size on the right.
        Dim bovenbalk As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("*,Auto")}
        bovenbalk.Margin = New Thickness(0, 0, 0, 14)
        bovenbalk.Children.Add(uitleg)
        Grid.SetColumn(knoppen, 1)
        bovenbalk.Children.Add(knoppen)

        ' ---- De lijst ---------------------------------------------------------
        _grid.Columns.Add(Kolom.Tekst("Nummer", NameOf(PrijsafspraakKort.Nummer), 110, 0, Nothing))
        _grid.Columns.Add(Kolom.Lang("Klant", NameOf(PrijsafspraakKort.Klant), 200, Nothing, 2, False))
        _grid.Columns.Add(Kolom.Tekst("Klantnr.", NameOf(PrijsafspraakKort.Klantnummer), 100, 0, Nothing))
        _grid.Columns.Add(Kolom.Lang("Omschrijving", NameOf(PrijsafspraakKort.Referentie), 160, Nothing, 2, False))
        _grid.Columns.Add(Kolom.Rechts("Artikels", NameOf(PrijsafspraakKort.Artikels), "{0:#,##0}", 85, False))
        ' "Ook voor" - de extra klanten waarvoor de afspraak nog geldt.
        _grid.Columns.Add(Kolom.Lang("Ook voor", NameOf(PrijsafspraakKort.OokVoor), 180, Nothing, 2, True))
        _grid.Columns.Add(Kolom.Tekst("Gewijzigd", NameOf(PrijsafspraakKort.GewijzigdOp), 105, 0, "{0:dd/MM/yyyy}"))
        _grid.Columns.Add(Kolom.Tekst("Door", NameOf(PrijsafspraakKort.GewijzigdDoor), 100, 0, Nothing))
        EnterOpent.Aan(_grid)
        AddHandler _grid.DoubleTapped, Sub(s, e) Open()

        ' ---- De zoekbalk boven de lijst ----
        _optie.Margin = New Thickness(0, 0, 0, 10)
        _aantal.Margin = New Thickness(0, 8, 0, 6)
        Dim pagina As New Grid()
        ' Rows in order: top bar, optional explanation, search box, count line, and the grid,
        ' which fills the remaining height.
        pagina.RowDefinitions = New RowDefinitions("Auto,Auto,Auto,Auto,*")
        pagina.Children.Add(bovenbalk)
        Grid.SetRow(_optie, 1)
        pagina.Children.Add(_optie)
        Grid.SetRow(_zoek, 2)
        pagina.Children.Add(_zoek)
        Grid.SetRow(_aantal, 3)
        pagina.Children.Add(_aantal)
        Grid.SetRow(_grid, 4)
        pagina.Children.Add(_grid)

        Content = pagina

        AddHandler _pauze.Tick, Async Sub(s, e)
            ' Stopped before awaiting, so the timer does not tick again while a slow query is
            ' still running.
            _pauze.Stop()
            Await ZoekAsync()
        End Sub
        AddHandler _zoek.TextChanged, Sub(s, e)
            _pauze.Stop()
            _pauze.Start()
        End Sub
        AddHandler _zoek.KeyDown, Sub(s, e)
            ' Enter and Down in the search box select the first row if none is selected; Enter
            ' then opens it, Down moves focus to the grid. Before the first load has set
            ' ItemsSource, nothing happens.
            If e.Key = Key.Enter OrElse e.Key = Key.Down Then
                If _grid.ItemsSource Is Nothing Then Exit Sub
                If _grid.SelectedItem Is Nothing Then _grid.SelectedIndex = 0
                If e.Key = Key.Enter Then Open() Else _grid.Focus()
            End If
        End Sub
        ' Bij terugkomst uit een prijsafspraak (bijvoorbeeld nadat je een klant
        ' koppelde, of een afspraak hebt aangepast): alles vers laden, want de
        ' view-instantie wordt hergebruikt.
        Lijstschermen.VernieuwBijTerugkeer(Me, _grid, Function(r) TryCast(r, PrijsafspraakKort)?.Nummer,
                                           Sub() Dispatcher.UIThread.Post(Async Sub() Await ZoekAsync()))
        ' Posted so that the first load runs on the UI thread once the constructor has finished.
        Dispatcher.UIThread.Post(Async Sub() Await ZoekAsync())
    End Sub

    ''' <summary>
    ''' Opent de afspraak van de geselecteerde regel (op het nummer).
    ''' </summary>
    Private Sub Open()
        ' Without a selected row there is nothing to open, so the call does nothing.
        Dim k = TryCast(_grid.SelectedItem, PrijsafspraakKort)
        If k Is Nothing Then Exit Sub
        _diensten.GaMetTerug(Function() New PrijsafspraakView(_diensten, k.Nummer, 0), Me)
    End Sub

    ''' <summary>
    ''' Herlaadt de lijst volgens de zoekwaarde (een verouderd resultaat wordt genegeerd).
    ''' </summary>
    Private Async Function ZoekAsync() As Task
        ' Example: typing starts call A with version 1, then call B with version 2; if A finishes
        ' last, it sees 1 <> 2 and exits, so B's result stays on screen.
        _versie += 1
        Dim versie = _versie
        Try
            Dim aan = Await _diensten.Prijsafspraken.AanAsync()
            ' If(...) passes an empty string when the box's text is Nothing.
            Dim afspraken = Await _diensten.Prijsafspraken.LijstAsync(If(_zoek.Text, ""))
            If versie <> _versie Then Exit Function
            ' When AanAsync returns False, an explanation panel is shown whose callback reloads
            ' this list; when it returns True, the area is cleared.
            _optie.Content = If(aan, Nothing, PrijsafspraakPaneel.OptieUitleg(_diensten, Async Sub() Await ZoekAsync()))
            _grid.ItemsSource = afspraken
            ' De teller: "n prijsafspraken · x artikels".
            _aantal.Text = If(afspraken.Count <> 0,
                VertaalFuncties.VtF($"{afspraken.Count} {VertaalFuncties.Vt(If(afspraken.Count = 1, "prijsafspraak", "prijsafspraken"), "aantal")} · {afspraken.Sum(Function(p) p.Artikels):#,##0} artikels"),
                If(_zoek.Text = "", "Nog geen prijsafspraken. Klik op + Nieuwe prijsafspraak, of open een klant en kies het tabblad Prijsafspraak.", "Niets gevonden."))
        Catch ex As Exception
            ' The error is shown only if this is still the latest call, so a stale failure cannot
            ' overwrite a newer result.
            If versie = _versie Then _aantal.Text = VertaalFuncties.Vt("Laden mislukt: ") & ex.Message
        End Try
    End Function

End Class
