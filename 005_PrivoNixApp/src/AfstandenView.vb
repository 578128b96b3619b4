' Lists client addresses and, optionally, their delivery addresses, then works out the one-way car
' distance in km from the company's starting point to each one. It uses OpenRouteService, first
' looking up each address and then requesting routes in blocks of 50. The rows share one
' collection, `_regels`, which is bound to the grid: `LaadAsync` fills it, `BerekenAsync` and
' `RekenAsync` write the new km into it, and `BewaarAsync` stores only the ticked rows before
' loading again. The `_bezig` flag stops a second calculation from starting, and `_stop` lets the
' Stop button and the Back button end one that is running.
Imports System.Collections.ObjectModel
Imports System.Threading
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Data
Imports PrivoNix.Data.Routes

Public Class AfstandenView
    Inherits UserControl

    ''' <summary>
    ''' Pause in milliseconds between two address lookups; it is never applied before the first
    ''' lookup or to addresses already in the lookup cache.
    ''' </summary>
    Private Shared ReadOnly Wacht As Integer = WachtTijd()

    Private ReadOnly _d As Diensten
    ''' <summary>
    ''' Client ids to list; Nothing selects all clients, as the subtitle says.
    ''' </summary>
    Private ReadOnly _ids As IList(Of Integer)
    ''' <summary>
    ''' Builds the control to show again when the user goes back.
    ''' </summary>
    Private ReadOnly _terug As Func(Of Control)
    Private ReadOnly _regels As New ObservableCollection(Of AfstandRegel)()
    Private ReadOnly _grid As New DataGrid() With {.AutoGenerateColumns = False, .CanUserResizeColumns = True}
    Private ReadOnly _metAdressen As New CheckBox() With {.Content = "Ook de leveringsadressen", .IsChecked = True}
    Private ReadOnly _enkelZonder As New CheckBox() With {.Content = "Enkel adressen zonder km", .IsChecked = True}
    Private ReadOnly _info As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _staat As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _bereken As New Button() With {.Content = "Berekenen"}
    Private ReadOnly _stoppen As New Button() With {.Content = "Stoppen", .IsVisible = False}
    Private ReadOnly _bewaar As New Button() With {.Content = "Bewaren", .IsEnabled = False}
    Private ReadOnly _alles As New CheckBox() With {.Content = "Alles aanvinken", .IsEnabled = False}
    Private _stop As CancellationTokenSource
    Private _bezig As Boolean
    ''' <summary>
    ''' While True, the select-all handler ignores changes; `TelGekozen` sets it around its own
    ''' update of that box.
    ''' </summary>
    Private _vullen As Boolean

    Public Sub New(d As Diensten, ids As IList(Of Integer), wat As String, terug As Func(Of Control))
        _d = d : _ids = ids : _terug = terug
        _staat.TextWrapping = TextWrapping.Wrap
        _info.TextWrapping = TextWrapping.Wrap

        Dim terugKnop As New Button() With {.Content = "← Terug", .VerticalAlignment = VerticalAlignment.Top, .Margin = New Thickness(0, 0, 12, 0)}
        terugKnop.Classes.Add("Terug")
        AddHandler terugKnop.Click, Async Sub(s, e) Await TerugAsync()

        Dim kop As New StackPanel() With {.Spacing = 4}
        kop.Children.Add(Kaart.CreateTextBlock("Km berekenen", "PageTitle"))
        ' The subtitle shows the passed `wat` text, or a fixed "all clients" text when no ids were
        ' given.
        kop.Children.Add(Kaart.CreateTextBlock((If(ids Is Nothing, VertaalFuncties.Vt("Alle klanten (niet gearchiveerd)"), wat) & " · " & VertaalFuncties.Vt("de km met de auto van je bedrijf naar elk adres, enkele rit, met OpenStreetMap. Kijk ze na en bewaar wat aangevinkt is: zonder Bewaren verandert er niets.")), "PageSubtitle"))
        DirectCast(kop.Children(1), TextBlock).TextWrapping = TextWrapping.Wrap

        _bereken.Classes.Add("Primary")
        _stoppen.Classes.Add("Secondary")
        _bewaar.Classes.Add("Primary")
        ToolTip.SetTip(_bewaar, "De aangevinkte km bewaren bij de relaties en leveringsadressen (TALTENIX rekent er de verplaatsing mee).")
        Dim knoppen As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 8, .VerticalAlignment = VerticalAlignment.Top}
        knoppen.Children.Add(_bereken) : knoppen.Children.Add(_stoppen) : knoppen.Children.Add(_bewaar)
        Dim bovenlijn As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("Auto,*,Auto"), .Margin = New Thickness(0, 0, 0, 14)}
        bovenlijn.Children.Add(terugKnop)
        Grid.SetColumn(kop, 1) : bovenlijn.Children.Add(kop)
        Grid.SetColumn(knoppen, 2) : bovenlijn.Children.Add(knoppen)

        Dim keuze As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 18, .Margin = New Thickness(0, 0, 0, 8)}
        keuze.Children.Add(_metAdressen) : keuze.Children.Add(_enkelZonder) : keuze.Children.Add(_alles)
        ToolTip.SetTip(_enkelZonder, "Adressen waar al km staan, overslaan. Uitvinken om ook die opnieuw te berekenen (je ziet dan de oude en de nieuwe km).")

        _grid.Columns.Add(Kolom.Vink("Bewaren", "Overnemen", Sub() TelGekozen(), 76))
        _grid.Columns.Add(Kolom.Lang("Relatie", "Relatie", 110, Nothing, 2, False))
        _grid.Columns.Add(Kolom.Lang("Adres van", "Waar", 90, Nothing, 2, False))
        _grid.Columns.Add(Kolom.Lang("Adres", "Adres", 130, Nothing, 3, False))
        _grid.Columns.Add(Kolom.Rechts("Nu (km)", "Nu", "{0:0.#}", 74, False))
        _grid.Columns.Add(Kolom.Rechts("Nieuw (km)", "Nieuw", "{0:0}", 88, False))
        _grid.Columns.Add(Kolom.Rechts("Min", "Minuten", "{0:0}", 56, False))
        _grid.Columns.Add(Kolom.Lang("Gevonden", "Gevonden", 120, Nothing, 3, False))
        _grid.Columns.Add(Kolom.Lang("Opmerking", "Opmerking", 110, Nothing, 2, True))
        _grid.ItemsSource = _regels

        Dim stam As New Grid() With {.RowDefinitions = New RowDefinitions("Auto,Auto,Auto,Auto,*")}
        stam.Children.Add(bovenlijn)
        Grid.SetRow(keuze, 1) : stam.Children.Add(keuze)
        _info.Margin = New Thickness(0, 0, 0, 4)
        Grid.SetRow(_info, 2) : stam.Children.Add(_info)
        _staat.Margin = New Thickness(0, 0, 0, 8)
        Grid.SetRow(_staat, 3) : stam.Children.Add(_staat)
        Grid.SetRow(_grid, 4) : stam.Children.Add(_grid)
        Content = stam

        ' Both filter boxes reload the list, which clears any km calculated but not yet saved.
        AddHandler _metAdressen.IsCheckedChanged, Async Sub(s, e) Await LaadAsync()
        AddHandler _enkelZonder.IsCheckedChanged, Async Sub(s, e) Await LaadAsync()
        AddHandler _alles.IsCheckedChanged, Sub(s, e)
                                                If _vullen Then Return
                                                For Each r In _regels
                                                    ' Ticking the box selects only rows whose new km
                                                    ' exists and differs from the stored value;
                                                    ' unticking clears every row.
                                                    r.Overnemen = _alles.IsChecked.GetValueOrDefault() AndAlso r.Nieuw.HasValue AndAlso r.Nieuw.Value <> r.Bron.Afstand
                                                Next
                                                TelGekozen()
                                            End Sub
        AddHandler _bereken.Click, Async Sub(s, e) Await BerekenAsync()
        AddHandler _stoppen.Click, Sub(s, e) _stop?.Cancel()
        AddHandler _bewaar.Click, Async Sub(s, e) Await BewaarAsync()

        ' Posted to the UI thread so the first load runs after the constructor has finished
        ' building the layout.
        Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

    Private Shared Function WachtTijd() As Integer
        Return 650
    End Function

    ''' <summary>
    ''' Relabels the save button with the ticked count (for example "Bewaren (3)") and enables it
    ''' only when at least one row is ticked and no calculation is running. Select-all becomes
    ''' available once any row has a new km.
    ''' </summary>
    Private Sub TelGekozen()
        Dim aantal = _regels.Where(Function(r) r.Overnemen).Count
        _bewaar.Content = If(aantal = 0, VertaalFuncties.Vt("Bewaren"), VertaalFuncties.VtF($"Bewaren ({aantal})"))
        _bewaar.IsEnabled = aantal > 0 AndAlso Not _bezig
        _vullen = True : _alles.IsEnabled = _regels.Any(Function(r) r.Nieuw.HasValue) AndAlso Not _bezig : _vullen = False
    End Sub

    ''' <summary>
    ''' Swaps Berekenen for Stoppen while busy and locks the filter boxes, because changing them
    ''' would run `LaadAsync` and clear `_regels` in the middle of a run.
    ''' </summary>
    Private Sub ZetKnoppen()
        _bereken.IsVisible = Not _bezig : _stoppen.IsVisible = _bezig
        _metAdressen.IsEnabled = Not _bezig : _enkelZonder.IsEnabled = Not _bezig
        _bewaar.IsEnabled = Not _bezig AndAlso _regels.Any(Function(r) r.Overnemen)
    End Sub

    ''' <summary>
    ''' Rebuilds the rows from the database using the two filter boxes; with "only without km"
    ''' ticked, addresses that already have a stored distance are left out.
    ''' </summary>
    Private Async Function LaadAsync() As Task
        Dim adressen = Await New SqlAfstanden(_d.Database).AdressenAsync(_ids, _metAdressen.IsChecked.GetValueOrDefault(), False)
        ' One address is enough; the info text below reads adressen(0) and adressen(1) only when both exist.
        If adressen.Count = 0 Then _info.Text = VertaalFuncties.Vt("Te weinig adressen om van de afstand te spreken.") : _regels.Clear() : TelGekozen() : Return

        ' When any address already has a stored distance, an extra note about the yellow points is
        ' added to the info text.
        Dim gevuld = adressen.Any(Function(a) a.Afstand <> 0)
        Dim tekst = If(adressen.Count < 2, "", VertaalFuncties.VtF($"Onderweg op {adressen(0).AlsRouteadres()} → {adressen(1).AlsRouteadres()}: de km die de auto van het bedrijf rijdt van die ene naar die andere, enkele rit (24,5 km wil dus 49 km rijden zeggen, heen en weer)."))
        If gevuld Then tekst &= " " & VertaalFuncties.Vt("Bij de gele punten is de afstand al bewaard en telt mee in de te berekenen kilometers.")
        _info.Text = tekst
        _regels.Clear()

        For Each r In adressen
            If _enkelZonder.IsChecked AndAlso r.Afstand <> 0 Then Continue For
            _regels.Add(New AfstandRegel(r))
        Next
        TelGekozen()
        _staat.Text = If(_regels.Count = 0, VertaalFuncties.Vt("Hier is alles al berekend: er is niets meer te doen."), VertaalFuncties.VtF($"{_regels.Count} adres(sen). Klik Berekenen en tel hoeveel er niet gevonden zijn; kijk gerust ook de gevonden adressen (rechts naast de fiche) na."))
    End Function

    ''' <summary>
    ''' Looks up each row's address, caching results by address text plus country, and routes found
    ''' places in blocks of 50. For example, 120 found addresses give route requests of 50, 50 and
    ''' 20. `gedaan` counts rows that got a route; `mis` counts rows whose address was not found.
    ''' </summary>
    Private Async Function BerekenAsync() As Task
        If _bezig Then Return
        ' Without a key it only shows a message; `_bezig` is not set, so nothing needs resetting.
        If Not Await RouteInstellingen.HeeftSleutelAsync(_d.Bedrijfsinstellingen) Then _staat.Text = VertaalFuncties.Vt("Er is nog geen sleutel van OpenRouteService. Vul ze in bij Beheer › Bedrijfsinstellingen › Extensies (gratis).") : Return
        _bezig = True : _stop = New CancellationTokenSource() : Dim tok = _stop.Token : ZetKnoppen()
        Dim gedaan = 0, mis = 0
        Try
            Dim ors = Await RouteInstellingen.DienstAsync(_d.Bedrijfsinstellingen)
            _staat.Text = VertaalFuncties.Vt("Vertrekpunt opzoeken…")
            Dim van = Await Afstandberekening.VertrekAsync(_d, ors)

            ' The cache is case-insensitive and also stores failed lookups as Nothing, so a
            ' repeated address costs no new request and no pause.
            Dim adverbinding As New Dictionary(Of String, Plaats)(StringComparer.OrdinalIgnoreCase)
            Dim blok As New List(Of AfstandRegel)()
            ' Rows with an empty route address are skipped entirely and are counted neither as
            ' calculated nor as not found.
            Dim regels = _regels.Where(Function(r) Not r.Bron.AlsRouteadres().IsLeeg).ToList()
            Dim eerste As Boolean = True
            For i = 0 To regels.Count - 1
                If tok.IsCancellationRequested Then Exit For
                Dim rij = regels(i)
                _staat.Text = VertaalFuncties.VtF($"Adressen opzoeken: {i + 1} van {regels.Count}…")
                Dim adres = rij.Bron.AlsRouteadres()
                Dim sleutel = adres.ToString() & "|" & adres.Land : Dim pin As Plaats = Nothing
                If Not adverbinding.TryGetValue(sleutel, pin) Then
                    ' A stop during this wait ends the loop, so the rows found so far are still
                    ' routed below.
                    If Not eerste Then
                        Try
                            Await Task.Delay(Wacht, tok)
                        Catch ex As OperationCanceledException
                            Exit For
                        End Try
                    End If
                    eerste = False
                    Try
                        ' A `RouteFout` whose `MoetStoppen` is set is not caught here; it ends the
                        ' whole run through the outer handler, which keeps the rows already
                        ' calculated.
                        pin = Await ors.ZoekAsync(adres)
                    Catch f As RouteFout When Not f.MoetStoppen
                        pin = Nothing : rij.Opmerking = VertaalFuncties.Vt("Adres niet gevonden: kijk het na in de fiche.")
                    End Try
                    adverbinding(sleutel) = pin
                ElseIf pin Is Nothing Then
                    rij.Opmerking = VertaalFuncties.Vt("Adres niet gevonden: kijk het na in de fiche.")
                End If
                ' Every row whose address was not found, including cached repeats, adds one to
                ' `mis` and is not routed.
                If pin Is Nothing Then mis += 1 : Continue For
                rij.Plaats = pin
                blok.Add(rij)
                ' The block is cleared only after its routes are written, so each row is routed
                ' once.
                If blok.Count >= 50 Then gedaan += Await RekenAsync(ors, van, blok) : blok.Clear()
            Next
            ' Routes the remaining rows, which also happens after a stop, so lookups already done
            ' are not lost.
            If blok.Count > 0 Then gedaan += Await RekenAsync(ors, van, blok)
            _staat.Text = (If(tok.IsCancellationRequested, VertaalFuncties.Vt("Gestopt.") & " ", "")) & VertaalFuncties.VtF($"{gedaan} adressen berekend, {mis} niet gevonden. Kijk de aangevinkte na en klik op Bewaren.")
        Catch f As OperationCanceledException
            _staat.Text = VertaalFuncties.Vt("Gestopt.") & " " & VertaalFuncties.VtF($"{gedaan} adressen berekend. Bewaar gerust wat er al is.")
        Catch f As RouteFout
            _staat.Text = f.Message & If(gedaan > 0, " " & VertaalFuncties.VtF($"{gedaan} adressen zijn al berekend: die kan je bewaren."), "")
        Catch f As Exception
            _staat.Text = VertaalFuncties.Vt("Berekenen lukte niet: ") & f.Message
        Finally
            ' Runs on every outcome, so the buttons and the save count always return to their idle
            ' state.
            _bezig = False : ZetKnoppen() : TelGekozen()
        End Try
    End Function

    ''' <summary>
    ''' Routes one block from `van` and relies on `routes(i)` belonging to `regels(i)` by position;
    ''' a Nothing entry means no car route to that place. Returns how many rows received a distance.
    ''' </summary>
    Private Async Function RekenAsync(ors As OpenRouteService, van As Plaats, regels As List(Of AfstandRegel)) As Task(Of Integer)
        Dim routes = Await ors.AfstandenAsync(van, regels.Select(Function(r) r.Plaats).ToList())
        Dim gedaan As Integer = 0
        For i = 0 To regels.Count - 1
            Dim rij = regels(i), r = routes(i)
            If r Is Nothing Then rij.Opmerking = VertaalFuncties.Vt("Geen route met de auto gevonden (geen weg in de buurt van het gevonden punt).") : Continue For
            gedaan += 1
            rij.Nieuw = r.Km : rij.Minuten = r.Minuten : rij.Gevonden = rij.Plaats.Label
            ' A place found only approximately gets a warning, even when its km equals the stored
            ' value; otherwise an equal km is marked as unchanged.
            If rij.Plaats.IsBenaderend Then rij.Opmerking = VertaalFuncties.Vt("Enkel de buurt of gemeente gevonden: kijk na voor je bewaart.") Else If r.Km = rij.Bron.Afstand Then rij.Opmerking = VertaalFuncties.Vt("Ongewijzigd.")
            ' Auto-ticked only when the place is exact, the km differs from the stored value and
            ' is above zero. For example, stored 0 and new 12 is ticked, while stored 24 and new
            ' 24 is not.
            rij.Overnemen = Not rij.Plaats.IsBenaderend AndAlso r.Km <> rij.Bron.Afstand AndAlso r.Km > 0
        Next
        TelGekozen()
        Return gedaan
    End Function

    ''' <summary>
    ''' Saves relation id, sequence number and new km for each ticked row, then reloads; with "only
    ''' without km" ticked, the saved rows then drop out of the list.
    ''' </summary>
    Private Async Function BewaarAsync() As Task
        Dim regels = _regels.Where(Function(r) r.Overnemen).ToList()
        If regels.Count = 0 Then Return
        Await New SqlAfstanden(_d.Database).BewaarAsync(regels.Select(Function(r) (r.Bron.RelatieId, r.Bron.Volgnr, r.Nieuw.Value)))
        Await LaadAsync()
    End Function

    ''' <summary>
    ''' Cancels a running calculation, then asks for confirmation only when ticked rows remain
    ''' unsaved. Only answer index 1 ("Weggaan") leaves; any other answer keeps the view open.
    ''' </summary>
    Private Async Function TerugAsync() As Task
        If _bezig Then _stop?.Cancel()
        Dim niet = _regels.Where(Function(r) r.Overnemen).Count
        If niet > 0 Then
            Dim antw = Await Dialoog.VraagAsync(Me, VertaalFuncties.Vt("Niet bewaard"), VertaalFuncties.VtF($"{niet} berekende km zijn nog niet bewaard. Toch weggaan?"), {"Blijven", "Weggaan"})
            If antw <> 1 Then Return
        End If
        _d.Ga(_terug())
    End Function
End Class
