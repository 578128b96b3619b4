Imports System.ComponentModel
Imports System.Threading
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Presenters
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Aanmelding
Imports PrivoNix.Afdrukken
Imports PrivoNix.Data
Imports PrivoNix.Documenten

''' <summary>Het lijstscherm voor de verkoopoffertes.</summary>
Public Class VerkoopoffertesView
    Inherits UserControl
    Implements ILijstScherm

    Private Const Maximum As Integer = 200

    ' ——— Velden ———
    Private ReadOnly _diensten As Diensten
    Private ReadOnly _pauze As DispatcherTimer = New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(250)}
    Private _bezig As CancellationTokenSource
    Private ReadOnly _zoek As TextBox = New TextBox With {.Watermark = "Zoek op nummer, klant, referentie, project of status…", .MinHeight = 36, .FontSize = 14}
    Private ReadOnly _filter As ComboBox = New ComboBox With {.MinWidth = 190, .VerticalAlignment = VerticalAlignment.Stretch, .Margin = New Thickness(10, 0, 0, 0)}
    Private ReadOnly _aantal As TextBlock = New TextBlock With {.Margin = New Thickness(0, 0, 0, 6)}
    Private ReadOnly _grid As DataGrid = New DataGrid With {.AutoGenerateColumns = False, .SelectionMode = DataGridSelectionMode.Single, .IsReadOnly = True}
    Private _tabs As TabControl
    ''' <summary>Het optionele zoek- en filterpaneel boven de lijst</summary>
    Private ReadOnly _balk As Lijstfilterbalk

    Public Sub New(diensten As Diensten)
        _diensten = diensten

        ' De knop voor een nieuwe offerte. Het toegangsteken 3 (schrijven)
        ' bepaalt of ze zichtbaar is.
        Dim nieuwe = New Button With {.Content = "+  Nieuwe offerte", .VerticalAlignment = VerticalAlignment.Top}
        nieuwe.Classes.AddRange({"Primary", "Nieuw"})
        nieuwe.IsVisible = _diensten.Mag(51, Toegang.Schrijven)
        AddHandler nieuwe.Click, Sub(s, e) _diensten.GaMetTerug(
            Function() VerkoopdocumentView.Offerte(_diensten, ""), Me)

        ' De titel en het weetje knopen aan weerszijden van de knop aan.
        Dim titel As New StackPanel With {.Spacing = 4}
        titel.Children.Add(Kaart.CreateTextBlock("Verkoopoffertes", "PageTitle"))
        Dim uitleg = Kaart.CreateTextBlock("Verkoopoffertes: wat staat er nog open, en wat wordt er een factuur, leveringsbon of werkbon? " &
                             "Dubbelklik of Enter opent de offerte.", "PageSubtitle")
        uitleg.TextWrapping = TextWrapping.Wrap
        titel.Children.Add(uitleg)
        Dim kop As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto"), .Margin = New Thickness(0, 0, 0, 14)}
        kop.Children.Add(titel)
        Grid.SetColumn(nieuwe, 1)
        kop.Children.Add(nieuwe)

        ' Het zoek- en filtervak.
        _filter.ItemsSource = {"Open (nog geldig)", "Omgezet", "Alle offertes"}
        _filter.SelectedIndex = 0
        Dim balk As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto,Auto"), .Margin = New Thickness(0, 0, 0, 10)}
        balk.Children.Add(_zoek)
        Grid.SetColumn(_filter, 1)
        balk.Children.Add(_filter)

        ' Het optionele zoek- en filterpaneel boven de lijst.
        _balk = New Lijstfilterbalk("Verkoopoffertes", Filtervelden(),
            Function() _diensten.Verkoopoffertes.FilterKeuzesAsync(
                If(_zoek.Text, ""), CType(Math.Max(0, _filter.SelectedIndex), OfferteFilter),
                _balk.Filter, Nothing), True)
        Grid.SetColumn(_balk.Knoppen, 2)
        balk.Children.Add(_balk.Knoppen)
        ' Panel changes go through the same typing delay as the search box.
        AddHandler _balk.Gewijzigd, Sub(s, e) Herstart()

        _aantal.Classes.Add("Muted")

        ' De kolommen; de toestand krijgt een eigen kolom naast de status.
        _grid.Columns.Add(Kolom.Tekst("Nummer", "Nummer", 110, 0, Nothing))
        _grid.Columns.Add(Kolom.Tekst("Datum", "Datum", 105, 0, "{0:dd/MM/yyyy}"))
        _grid.Columns.Add(Kolom.Lang("Klant", "Klant", 200, Nothing, 2, True))
        _grid.Columns.Add(Kolom.Lang("Referentie", "Referentie", 160, Nothing, 2, True))
        _grid.Columns.Add(Kolom.Tekst("Geldig tot", "GeldigTot", 105, 0, "{0:dd/MM/yyyy}"))
        _grid.Columns.Add(Kolom.Tekst("Status", "Status", 130, 0, Nothing))
        _grid.Columns.Add(Kolom.Badge(Of VerkoopofferteKort)(VertaalFuncties.Vt("Toestand", "naast status"), Function(o) o.Toestand, 110))
        ' The three format sections cover positive, negative and zero. A zero total shows "€
        ' 0", and a negative one gets a leading minus sign before the euro sign.
        _grid.Columns.Add(Kolom.Rechts("Incl. btw", "TotaalIncl", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 120, False))
        _grid.Columns.Add(PdfKolom.Maak(Of VerkoopofferteKort)(_diensten, DocumentSoort.Verkoopofferte, Function(o) o.Nummer))

        ' De lijst: zoekbalk, filterlabels, aantal en het raster onder elkaar.
        Dim lijst As New Grid With {.RowDefinitions = New RowDefinitions("Auto,Auto,Auto,*")}
        lijst.Children.Add(balk)
        Grid.SetRow(_balk.Labels, 1)
        lijst.Children.Add(_balk.Labels)
        Grid.SetRow(_aantal, 2)
        lijst.Children.Add(_aantal)
        Grid.SetRow(_grid, 3)
        lijst.Children.Add(_grid)

        _balk.KoppelAan(_grid)
        ' The panel gets the same row limit as the screen's own search.
        _balk.Maximum = Maximum
        ' Alles ophalen zoekt met dezelfde opdracht, maar zonder de grens
        ' van het scherm.
        _balk.AllesOphalen = Async Function() As Task(Of IEnumerable)
                                 ' Fetch all uses a limit of 100000 instead of the screen's
                                 ' Maximum. No token is passed, so a new search does not
                                 ' cancel it.
                                 Return Await _diensten.Verkoopoffertes.ZoekAsync(If(_zoek.Text, ""), CType(Math.Max(0, _filter.SelectedIndex), OfferteFilter), 100000, CancellationToken.None, _balk.Filter)
                             End Function

        ' De knoppenbalk met weergaven en het overzicht naast de lijst.
        Dim weergave As New EigenWeergave("Verkoopoffertes", "verkoopoffertes", _diensten.Verkoopoffertes, Sub(nr) _diensten.GaMetTerug(Function() VerkoopdocumentView.Offerte(_diensten, nr), Me), "12m")
        Dim kijker = Overzichtschermen.MetOverzicht(kop, lijst, Async Function() Overzichtschermen.Offertes(Await _diensten.Verkoopoffertes.OverzichtAsync(), AddressOf ToonLijst, AddressOf ToonFilter), weergave)
        _tabs = kijker.Item2
        Content = kijker.Item1

        ' Met de timer wacht het zoeken even na de laatste toets.
        AddHandler _pauze.Tick, Async Sub(s, e)
                                    ' Stop first, because the timer repeats. Without this, a
                                    ' slow search would be started again every 250 ms.
                                    _pauze.Stop()
                                    Await ZoekAsync()
                                End Sub

        ' Elke wijziging in het zoekvak start de timer opnieuw.
        AddHandler _zoek.TextChanged, Sub(s, e) Herstart()

        ' Een andere filterkeuze zoekt eveneens opnieuw.
        AddHandler _filter.SelectionChanged, Sub(s, e) Herstart()

        ' Enter opent het gekozen document, dubbelklik doet hetzelfde.
        EnterOpent.Aan(_grid)
        AddHandler _grid.DoubleTapped, Sub(s, e) Open()

        ' Komt men vanuit een daaraan gekoppeld scherm terug, dan geeft
        ' de timer uit de lijst de actuele stand.
        Lijstschermen.VernieuwBijTerugkeer(Me, _grid, Function(r) TryCast(r, VerkoopofferteKort)?.Nummer, AddressOf Herstart)

        ' Het rechtsklikmenu met alle gekende bewerkingen van een rij.
        Lijstacties.KoppelLijstacties(_grid, _diensten, "Verkoopoffertes", Function(r) TryCast(r, VerkoopofferteKort)?.Nummer,
            Sub(nr) _diensten.GaMetTerug(Function() VerkoopdocumentView.Offerte(_diensten, nr), Me),
            AddressOf ZoekAsync,
            Function() New List(Of Lijstactie) From {
                New Lijstactie With {
                    .Tekst = "PDF's maken",
                    .Uitleg = "Van elke gekozen lijn een PDF, samen in één map.",
                    .Doe = Function(v, ks) Lijstacties.PdfsAsync(v, _diensten, ks, Function(k) (DocumentSoort.Verkoopofferte, k))}})

        ' Enter of pijl-omlaag in het zoekvak kiest de eerste lijn als er
        ' nog geen gekozen is; Enter opent ze, pijl-omlaag gaat naar de lijst.
        AddHandler _zoek.KeyDown, Sub(s, e)
                                      If e.Key = Key.Enter OrElse e.Key = Key.Down Then
                                          ' Before the first search finishes there is no
                                          ' ItemsSource. Enter and arrow-down then do nothing.
                                          If _grid.ItemsSource IsNot Nothing Then
                                              ' Select the first row when none is selected, so
                                              ' Enter can open it. Open itself does nothing when
                                              ' there is still no selection.
                                              If _grid.SelectedItem Is Nothing Then _grid.SelectedIndex = 0
                                              If e.Key = Key.Enter Then
                                                  Open()
                                              Else
                                                  _grid.Focus()
                                              End If
                                          End If
                                      End If
                                  End Sub

        ' Na het opstarten wordt meteen gezocht, pas nadat in het raam
        ' alles gemeten en gelegd is.
        Dispatcher.UIThread.Post(Async Sub()
                                     Await ZoekAsync()
                                 End Sub, Nothing)
    End Sub

    ' ——— Het filterpaneel: de velden waarop men de offertes kan filteren ———

    Private Shared Function Filtervelden() As List(Of FilterVeld)
        ' Rows of any other type give Nothing here. The ?. then yields a Nothing value instead
        ' of throwing.
        Dim k = Function(r As Object) TryCast(r, VerkoopofferteKort)
        Return New List(Of FilterVeld) From {
            New FilterVeld With {.Naam = "Toestand", .Titel = VertaalFuncties.Vt("Toestand", "naast status"), .Kolom = VertaalFuncties.Vt("Toestand", "naast status"), .InPaneel = True,
                                 .Waarden = Function(r) {k(r)?.Toestand}},
            New FilterVeld With {.Naam = "Status", .Titel = "Status", .Kolom = "Status", .InPaneel = True,
                                 .Waarden = Function(r) {k(r)?.Status}},
            New FilterVeld With {.Naam = "Klant", .Titel = "Klant", .Kolom = "Klant",
                                 .Waarden = Function(r) {k(r)?.Klant}}}
    End Function

    ' ——— ILijstScherm: het zoekvenster toont een lijst in deze stand ———

    Private Sub ToonLijstTab() Implements ILijstScherm.ToonLijstTab
        _tabs.SelectedIndex = 1
    End Sub

    Private Sub ToonLijst(filter As Integer, zoek As String) Implements ILijstScherm.ToonLijst
        ' Clear the panel filters first so only the chosen filter and search text apply.
        ' Setting the filter and text below fires their own change handlers. These only
        ' restart the timer, so everything still ends in one search.
        _balk.Wis()
        _filter.SelectedIndex = filter
        _zoek.Text = zoek
        _tabs.SelectedIndex = 1
        Herstart()
    End Sub

    ''' <summary>Toont de lijst met de offertes van de geklikte filtervoorwaarde.</summary>
    Private Sub ToonFilter(keuze As Integer, veld As String, waarde As String, vanaf As Date?)
        ' Show only this one panel condition. The search text is emptied so it cannot narrow
        ' the result further.
        _balk.ToonEnkel(veld, waarde, vanaf)
        _filter.SelectedIndex = keuze
        _zoek.Text = ""
        _tabs.SelectedIndex = 1
        Herstart()
    End Sub

    ''' <summary>Begint de zoektimer opnieuw, alsof de gebruiker is gestopt met typen.</summary>
    Private Sub Herstart()
        ' Stop before Start so the interval begins again. Each keystroke or filter change
        ' pushes the search a further 250 ms away, and a burst of changes ends in one search.
        _pauze.Stop()
        _pauze.Start()
    End Sub

    Private Sub Open()
        Dim gekozen = TryCast(_grid.SelectedItem, VerkoopofferteKort)
        If gekozen Is Nothing Then Exit Sub
        _diensten.GaMetTerug(Function() VerkoopdocumentView.Offerte(_diensten, gekozen.Nummer), Me)
    End Sub

    ''' <summary>Toont de offertes die aan de zoekopdracht voldoen.</summary>
    Private Async Function ZoekAsync() As Task
        ' Cancel the search that is still running and record this one as the current search. A
        ' later call to this method will cancel it in turn.
        ZoekVak.StopVorige(_bezig)
        Dim cancel = New CancellationTokenSource
        _bezig = cancel
        Try
            Dim w = Stopwatch.StartNew
            ' A null search text is sent as an empty string.
            Dim lijst = Await _diensten.Verkoopoffertes.ZoekAsync(If(_zoek.Text, ""), CType(Math.Max(0, _filter.SelectedIndex), OfferteFilter), Maximum, cancel.Token, _balk.Filter)
            ' A newer search has started while this one awaited. Leave the grid and count
            ' alone so the stale result does not overwrite the newer one.
            If cancel.IsCancellationRequested Then Exit Function
            _grid.ItemsSource = lijst
            ' Het aantal, het totaal incl. btw en de zoektijd.
            _aantal.Text = If(lijst.Count >= Maximum,
                VertaalFuncties.VtF($"De eerste {Maximum} — verfijn de zoekopdracht"),
                VertaalFuncties.VtF($"{lijst.Count} offertes")) &
                VertaalFuncties.VtF($" · {Fmt.Euro(lijst.Sum(Function(o) o.TotaalIncl))} incl. btw · {w.ElapsedMilliseconds} ms")
        Catch ex As OperationCanceledException
        Catch ex As Exception
            ' A failure in a search that has already been superseded is not shown, so it
            ' cannot hide the status of the current search.
            If Not cancel.IsCancellationRequested Then
                _aantal.Text = VertaalFuncties.Vt("Zoeken mislukt: ") & ex.Message
            End If
        End Try
    End Function

End Class
