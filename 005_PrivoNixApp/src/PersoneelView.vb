' Shows the staff list as a searchable, filterable grid with three headline cards above it, and
' opens a worker's detail view from the grid or for a new worker. Each change to the search text
' or the filter combo restarts a 250 ms timer, and only its tick runs the search, so a burst of
' typing produces a single query. Each search replaces the shared _bezig token source, and a
' result whose source was cancelled in the meantime is dropped. The cards load once after
' construction; clicking one sends a filter index and an empty search back through ToonLijst.
Imports System.Threading
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Aanmelding
Imports PrivoNix.Personeel

''' <summary>Personeel: de werknemers: contact, contract, prijzen en opleiding. <b>Passief</b> = uit dienst, behouden voor de historiek (uren, werkbonnen…). Bovenaan <b>kerncijfers</b> — actief, vraagt aandacht (medische keuring, uit dienst), passief. Pijl omlaag in de zoekbalk gaat naar de grid; een dubbelklik of Enter opent de fiche.</summary>
Public Class PersoneelView
    Inherits UserControl
    Implements ILijstScherm

    Private ReadOnly _diensten As Diensten
    Private ReadOnly _zoek As New TextBox With {.Watermark = "Zoek op naam, nummer, functie, afdeling, gsm, e-mail of gemeente…"}
    Private ReadOnly _filter As New ComboBox With {.MinWidth = 200, .VerticalAlignment = VerticalAlignment.Stretch, .Margin = New Thickness(10, 0, 0, 0)}
    Private ReadOnly _grid As New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True, .SelectionMode = DataGridSelectionMode.Single}
    Private ReadOnly _kpis As New UniformGrid With {.Columns = 3, .Margin = New Thickness(0, 0, -12, 4)}
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    ''' <summary>
    ''' Debounce timer: Herstart restarts it, and the Tick handler stops it before searching, so a
    ''' burst of changes leads to one search.
    ''' </summary>
    Private ReadOnly _pauze As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(250)}
    ''' <summary>
    ''' Token source of the search in flight; each ZoekAsync call hands the previous one to
    ''' ZoekVak.StopVorige before replacing it.
    ''' </summary>
    Private _bezig As CancellationTokenSource

    Sub New(diensten As Diensten)
        _diensten = diensten

        Dim titel As New StackPanel With {.Spacing = 4}
        titel.Children.Add(Kaart.CreateTextBlock("Personeel", "PageTitle"))
        Dim ondertitel = Kaart.CreateTextBlock("De werknemers: contact, contract, prijzen per uur en km, opleiding en medische keuring. Wie met het programma werkt, beheer je bij Gebruikers. Dubbelklik of Enter opent de fiche.", "PageSubtitle")
        ondertitel.TextWrapping = TextWrapping.Wrap
        titel.Children.Add(ondertitel)

        ' The button is shown only to users with edit rights; it opens WerknemerView with 0, where
        ' Open passes the Id of the selected row.
        Dim nieuw As New Button With {.Content = "+  Nieuwe werknemer", .VerticalAlignment = VerticalAlignment.Top, .IsVisible = _diensten.Mag(42, Toegang.Bewerken)}
        nieuw.Classes.AddRange({"Primary", "Nieuw"})
        AddHandler nieuw.Click, Sub(s, e) _diensten.Ga(New WerknemerView(_diensten, 0))

        Dim kop As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto"), .Margin = New Thickness(0, 0, 0, 14)}
        kop.Children.Add(titel)
        Grid.SetColumn(nieuw, 1)
        kop.Children.Add(nieuw)

        ' The item order matters: ZoekAsync casts the selected index straight to WerknemerFilter,
        ' and the cards call ToonLijst with 0, 3 and 1 for Actief, Vraagt aandacht and Passief.
        _filter.ItemsSource = New String() {"Actief", "Passief", "Alle", "Vraagt aandacht"}
        _filter.SelectedIndex = 0
        Dim zoekRij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto"), .Margin = New Thickness(0, 0, 0, 8)}
        zoekRij.Children.Add(_zoek)
        Grid.SetColumn(_filter, 1)
        zoekRij.Children.Add(_filter)

        _grid.Columns.Add(Kolom.Tekst("Nr", "Nummer", 80, 0, Nothing))
        _grid.Columns.Add(Kolom.Lang("Naam", "Naam", 180, Nothing, 1.5, True))
        _grid.Columns.Add(Kolom.Lang("Functie", "Functie", 120, Nothing, 1, True))
        _grid.Columns.Add(Kolom.Tekst("Afdeling", "Afdeling", 120, 0, Nothing))
        _grid.Columns.Add(Kolom.Tekst("GSM", "Gsm", 130, 0, Nothing))
        _grid.Columns.Add(Kolom.Lang("E-mail", "Email", 160, Nothing, 1, False))
        _grid.Columns.Add(Kolom.Tekst("In dienst", "InDienst", 105, 0, "{0:dd/MM/yyyy}"))
        ' Passive workers show the badge "Passief" instead of their attention text.
        _grid.Columns.Add(Kolom.Badge(Of WerknemerKort)("Aandacht", Function(w) If(w.IsActief, w.Aandacht, "Passief"), 150))
        EnterOpent.Aan(_grid)
        AddHandler _grid.DoubleTapped, Sub(s, e) Open()

        AddHandler _zoek.TextChanged, Sub(s, e) Herstart()
        ' Arrow down moves from the search box into the grid and selects the first row if none is
        ' selected, but only once a search has filled the grid.
        AddHandler _zoek.KeyDown, Sub(s, e)
                                      If e.Key = Key.Down AndAlso _grid.ItemsSource IsNot Nothing Then
                                          If _grid.SelectedItem Is Nothing Then _grid.SelectedIndex = 0
                                          _grid.Focus()
                                      End If
                                  End Sub
        AddHandler _filter.SelectionChanged, Sub(s, e) Herstart()
        AddHandler _pauze.Tick, Async Sub(s, e)
                                    _pauze.Stop()
                                    Await ZoekAsync()
                                End Sub

        Dim body As New Grid With {.RowDefinitions = New RowDefinitions("Auto,Auto,Auto,Auto,*")}
        body.Children.Add(kop)
        Grid.SetRow(_kpis, 1)
        body.Children.Add(_kpis)
        Grid.SetRow(zoekRij, 2)
        body.Children.Add(zoekRij)
        _melding.Margin = New Thickness(0, 0, 0, 6)
        Grid.SetRow(_melding, 3)
        body.Children.Add(_melding)
        Grid.SetRow(_grid, 4)
        body.Children.Add(_grid)
        Content = body

        ' Focus is set on attach rather than in the constructor because the box must be in the
        ' visual tree to take focus.
        AddHandler AttachedToVisualTree, Sub(s, e) _zoek.Focus()
        ' Posting defers loading until the constructor has returned. The cards load first and the
        ' list after, so a card error written to _melding is then replaced by the search's result
        ' line.
        Dispatcher.UIThread.Post(Async Sub()
                                     Await KpisAsync()
                                     Await ZoekAsync()
                                 End Sub)
    End Sub

    Private Sub ToonLijstTab() Implements ILijstScherm.ToonLijstTab
    End Sub

    ''' <summary>Toont de lijst met dit filter en deze zoekterm. Gebruikt door een klik op een kerncijfer.</summary>
    Public Sub ToonLijst(filter As Integer, zoek As String) Implements ILijstScherm.ToonLijst
        ' Both assignments fire their change handlers, which also call Herstart; together with the
        ' explicit call, all three restarts fold into a single search 250 ms later.
        _filter.SelectedIndex = filter
        _zoek.Text = zoek
        Herstart()
    End Sub

    Private Sub Herstart()
        ' Stop then Start resets the timer, so with one key every 100 ms the search runs only 250
        ' ms after the last key.
        _pauze.Stop()
        _pauze.Start()
    End Sub

    Private Function Klik(c As Control, filter As Integer) As Control
        c.Cursor = New Cursor(StandardCursorType.Hand)
        ' A card click clears the search text and shows the list with that card's filter index.
        AddHandler c.PointerPressed, Sub(s, e) ToonLijst(filter, "")
        Return c
    End Function

    Private Sub Open()
        ' TryCast yields Nothing when no row is selected, so a double-click or Enter on an empty
        ' grid does nothing.
        Dim w = TryCast(_grid.SelectedItem, WerknemerKort)
        If w IsNot Nothing Then _diensten.Ga(New WerknemerView(_diensten, w.Id))
    End Sub

    Private Async Function KpisAsync() As Task
        Try
            ' The cards count from one unfiltered load: with 40 workers of whom 34 are active,
            ' Actief shows 34 and Passief shows 40 − 34 = 6.
            Dim alle = Await _diensten.Personeel.ZoekAsync("", WerknemerFilter.Alle)
            Dim actief = alle.Where(Function(w) w.IsActief).ToList()
            ' Attention counts only active workers with a non-empty Aandacht. The sub-counts take
            ' texts starting with "Keuring" or equal to "Gaat uit dienst", so any other text adds
            ' to the total only.
            Dim aandacht = actief.Where(Function(w) w.Aandacht <> "").ToList()
            ' The cards are cleared only after the load succeeded, so a failed load leaves the
            ' previous cards in place.
            _kpis.Children.Clear()
            _kpis.Children.Add(Klik(Kaart.KpiCard("Actief", actief.Count.ToString("N0"), VertaalFuncties.VtF($"{actief.Where(Function(w) w.HeeftLogin).Count()} met login voor de app"), "Werknemers die actief zijn (in lijsten, planning en uren).", "#5F6773", "#0A72C2"), 0))
            _kpis.Children.Add(Klik(Kaart.KpiCard("Vraagt aandacht", aandacht.Count.ToString("N0"), VertaalFuncties.VtF($"{aandacht.Where(Function(w) w.Aandacht.StartsWith("Keuring")).Count()} medische keuring · {aandacht.Where(Function(w) w.Aandacht = "Gaat uit dienst").Count()} uit dienst"), "Medische keuring verlopen of binnen 30 dagen, of gaat binnen 30 dagen uit dienst.", "#5F6773", If(aandacht.Count > 0, "#E3A21A", "#81C019")), 3))
            _kpis.Children.Add(Klik(Kaart.KpiCard("Passief", (alle.Count - actief.Count).ToString("N0"), "niet meer in dienst", "Passief gezet: blijven bewaard voor de historiek (uren, werkbonnen).", "#5F6773", "#B8C0CA"), 1))
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("Kerncijfers laden lukte niet: ") & ex.Message
        End Try
    End Function

    Private Async Function ZoekAsync() As Task
        ' The new source is kept in a local because a later call can replace _bezig while this one
        ' awaits.
        ZoekVak.StopVorige(_bezig)
        Dim cancellation As New CancellationTokenSource
        _bezig = cancellation
        Try
            ' A null search text becomes empty, and a SelectedIndex of -1 (nothing selected) is
            ' raised to 0, the first filter.
            Dim lijst = Await _diensten.Personeel.ZoekAsync(If(_zoek.Text, ""), CType(Math.Max(0, _filter.SelectedIndex), WerknemerFilter))
            ' If this search's source was cancelled while it awaited, its result is discarded so
            ' it cannot overwrite a newer list.
            If cancellation.IsCancellationRequested Then Exit Function
            _grid.ItemsSource = lijst
            _melding.Text = VertaalFuncties.VtF($"{lijst.Count} werknemer(s)")
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("Zoeken lukte niet: ") & ex.Message
        End Try
    End Function
End Class
