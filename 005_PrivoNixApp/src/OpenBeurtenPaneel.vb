Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Threading
Imports Avalonia.VisualTree
Imports PrivoNix.Data
Imports PrivoNix.Documenten
Imports PrivoNix.Onderhoud

''' <summary>Het paneel met openstaande beurten: de beurten zonder werkbon van actieve contracten,
''' met hun geplande datum. Je vinkt aan wat gebeurd is en laat de werkbonnen maken (reeks):
''' voor elke aangevinkte beurt een werkbon, met de gegevens en componenten van het contract.</summary>
Public Class OpenBeurtenPaneel
    Inherits UserControl

    Private ReadOnly _diensten As Diensten
    Private ReadOnly _vooruit, _route As ComboBox
    Private ReadOnly _grid As DataGrid
    Private ReadOnly _som As TextBlock
    Private ReadOnly _reeks As Button

    Private _alle As List(Of BeurtRij) = New List(Of BeurtRij)
    Private _rijen As List(Of BeurtRij) = New List(Of BeurtRij)
    Private _bezig As Boolean

    Public Sub New(diensten As Diensten)
        _diensten = diensten

        _vooruit = New ComboBox With {.Width = 200,
            .ItemsSource = New String() {"Enkel vervallen", "Tot over 2 weken", "Tot over 1 maand", "Tot over 3 maanden"}}
        ' Set before the SelectionChanged handler is attached, so it does not start a load;
        ' the first load is posted below.
        _vooruit.SelectedIndex = 2
        _route = New ComboBox With {.MinWidth = 180}
        _grid = New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True, .MaxHeight = 560, .CanUserSortColumns = True, .SelectionMode = DataGridSelectionMode.Single}
        _som = Kaart.CreateTextBlock("", "Muted")
        _reeks = New Button With {.Content = "Werkbonnen maken"}

        ' Ticking a row recounts, so the button label and summary follow the ticks.
        _grid.Columns.Add(Kolom.Vink("", "Gekozen", Sub() Tel(), 44.0))
        _grid.Columns.Add(Kolom.Tekst("Gepland", "Datum", 105.0, 0.0, "{0:dd/MM/yyyy}"))
        _grid.Columns.Add(Kolom.Tekst("Contract", "ContractId", 115.0, 0.0, Nothing))
        _grid.Columns.Add(Kolom.Lang("Klant", "Klant", 180.0, Nothing, 2.0, True))
        _grid.Columns.Add(Kolom.Tekst("Gemeente", "Gemeente", 130.0, 0.0, Nothing))
        _grid.Columns.Add(Kolom.Tekst("Route", "Route", 110.0, 0.0, Nothing))
        _grid.Columns.Add(Kolom.Lang("Uit te voeren werk", "Omschrijving", 160.0, Nothing, 2.0, True))
        _grid.Columns.Add(Kolom.Badge(Of BeurtRij)("Toestand", Function(b) b.Toestand, 110.0))
        EnterOpent.Aan(_grid)

        AddHandler _grid.DoubleTapped, Sub(s, e)
                                           Dim b = TryCast(_grid.SelectedItem, BeurtRij)
                                           If b IsNot Nothing Then _diensten.GaMetTerug(Function() New OnderhoudFicheView(_diensten, b.ContractId, 0), Me.FindAncestorOfType(Of OnderhoudView)(False))
                                       End Sub
        ' Without write access the tick-all and create buttons are hidden.
        Dim mag = _diensten.Mag(71, PrivoNix.Aanmelding.Toegang.Schrijven)
        Dim balk As New WrapPanel With {.Orientation = Orientation.Horizontal, .Margin = New Avalonia.Thickness(0, 0, 0, 10)}
        Dim add = Sub(c As Control)
                      c.Margin = New Avalonia.Thickness(0, 0, 8, 6)
                      c.VerticalAlignment = VerticalAlignment.Center
                      balk.Children.Add(c)
                  End Sub
        add(Kaart.Detach(Kaart.CreateTextBlock("Toon", "Muted")))
        add(_vooruit)
        add(_route)
        Dim hele As New Button With {.Content = "Alles aanvinken", .IsVisible = mag}
        hele.Classes.Add("Secondary")
        AddHandler hele.Click, Sub(s, e)
                                   ' If every shown row is ticked, this unticks them all;
                                   ' otherwise it ticks them all. It only affects the rows of
                                   ' the current route filter.
                                   Dim w = Not _rijen.All(Function(r) r.Gekozen)
                                   For Each r In _rijen : r.Gekozen = w : Next
                                   Tel()
                               End Sub
        add(hele)
        _reeks.Classes.Add("Primary") : _reeks.IsVisible = mag
        ToolTip.SetTip(_reeks, "Voor elke aangevinkte beurt een werkbon, met de gegevens en componenten van het contract.")
        AddHandler _reeks.Click, Async Sub(s, e)
                                     Try
                                         Await ReeksAsync()
                                     Catch ex As Exception
                                         _som.Text = VertaalFuncties.Vt("Laden lukte niet: ") & ex.Message
                                     End Try
                                 End Sub
        add(_reeks)

        Dim toelichting = Kaart.CreateTextBlock("Beurten zonder werkbon van actieve contracten. Vink aan (of kies een route en klik op Alles aanvinken) en klik op Werkbonnen maken. Eén voor één kan ook op het planbord: Planning › In te plannen › Onderhoud, en slepen. Dubbelklik opent het contract.", "Muted")
        toelichting.TextWrapping = Media.TextWrapping.Wrap : toelichting.Margin = New Avalonia.Thickness(0, 8, 0, 0)
        _som.Margin = New Avalonia.Thickness(0, 6, 0, 0) : _som.TextWrapping = Media.TextWrapping.Wrap
        Dim stapel = New StackPanel
        stapel.Children.Add(balk)
        stapel.Children.Add(_grid)
        stapel.Children.Add(_som)
        stapel.Children.Add(toelichting)
        Content = New ScrollViewer With {.Content = stapel, .Padding = New Avalonia.Thickness(0, 0, 14, 0)}

        AddHandler _vooruit.SelectionChanged, Async Sub(s, e) Await LaadAsync()
        AddHandler _route.SelectionChanged, Sub(s, e) Filter()
        ' Posted so the first load runs after construction, not inside the constructor.
        Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

    Private Sub Filter()
        Dim r = TryCast(_route.SelectedItem, String)
        ' A blank route is matched as "(geen route)", which must stay the same label that
        ' LaadAsync puts in the route list.
        _rijen = _alle.Where(Function(b) r Is Nothing OrElse r = "Alle routes" _
            OrElse (If(b.Route = "", "(geen route)", b.Route)) = r).ToList()
        _grid.ItemsSource = _rijen
        Tel()
    End Sub

    Private Sub Tel()
        Dim n = _rijen.Where(Function(r) r.Gekozen).Count()
        _reeks.Content = If(n = 0, "Werkbonnen maken", VertaalFuncties.VtF($"{n} werkbonnen maken"))
        _reeks.IsEnabled = n > 0 AndAlso Not _bezig
        If Not _bezig Then
            ' Overdue means planned before today, counted on the filtered rows only.
            Dim vervallen = _rijen.Where(Function(b) b.Datum < Date.Today).Count()
            _som.Text = VertaalFuncties.VtF($"{_rijen.Count} beurten") _
                & If(vervallen > 0, VertaalFuncties.VtF($", waarvan {vervallen} vervallen"), "") _
                & If(_alle.Count >= 2000, VertaalFuncties.Vt(" (de eerste 2000)"), "") _
                & If(n > 0, VertaalFuncties.VtF($" · {n} aangevinkt"), "") & "."
        End If
    End Sub

    Private Async Function LaadAsync() As Task
        Dim datum = TotDatum(_vooruit.SelectedIndex)
        Try
            Dim lijst = Await _diensten.Onderhoud.OpenBeurtenAsync(datum)
            _alle = lijst.Select(Function(b) New BeurtRij(b)).ToList()
            Dim vorige = TryCast(_route.SelectedItem, String)
            Dim routes As New List(Of String) From {"Alle routes"}
            routes.AddRange(_alle.Select(Function(r) If(r.Route = "", "(geen route)", r.Route)).Distinct().OrderBy(Function(r) r))
            _route.ItemsSource = routes
            ' Keep the previous route if it still exists, else fall back to "Alle routes".
            ' Filter is also called below because an unchanged selection raises no event.
            _route.SelectedItem = If(vorige IsNot Nothing AndAlso routes.Contains(vorige), vorige, routes(0))
            Filter()
        Catch ex As Exception
            ' On failure the rows from the previous load stay in place.
            _som.Text = VertaalFuncties.Vt("Laden lukte niet: ") & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' The indexes follow the order of the items in _vooruit. Index 0 gives yesterday, and
    ''' anything else outside 0 to 2 gives three months.
    ''' </summary>
    Private Shared Function TotDatum(i As Integer) As Date
        Select Case i
            Case 2 : Return Date.Today.AddMonths(1)
            Case 1 : Return Date.Today.AddDays(14)
            Case 0 : Return Date.Today.AddDays(-1)
            Case Else : Return Date.Today.AddMonths(3)
        End Select
    End Function

    ''' <summary>Maak voor elke aangevinkte beurt een werkbon, met de gegevens en componenten
    ''' van het contract.</summary>
    Private Async Function ReeksAsync() As Task
        Dim gekozen = _rijen.Where(Function(r) r.Gekozen).ToList()
        ' With nothing ticked the dialog is not shown at all.
        If gekozen.Count = 0 Then Return
        Dim keuzelijsten = Await _diensten.Werkbonnen.KeuzelijstenAsync()
        ' The placeholder goes first so the dialog starts with no technician chosen.
        Dim keuze As New List(Of Werknemer) From {New Werknemer With {.Id = 0, .Naam = VertaalFuncties.Vt("(nog niemand)")}}
        keuze.AddRange(keuzelijsten.Werknemers.OrderBy(Function(w) w.Naam))
        Dim technieker As New ComboBox With {.ItemsSource = keuze, .SelectedIndex = 0, .MinWidth = 220,
                                             .DisplayMemberBinding = New Avalonia.Data.Binding("Naam")}
        Dim van As New TextBox With {.Width = 70, .Text = "08:00"}
        Dim tot As New TextBox With {.Width = 70, .Text = "09:00"}
        Dim inhoud = New StackPanel With {.Spacing = 8}
        inhoud.Children.Add(New RadioButton With {.Content = "Op de geplande datum (vervallen beurten: vandaag)", .IsChecked = True, .GroupName = "reeksdatum"})
        Dim opDatum As New RadioButton With {.Content = "Allemaal op", .GroupName = "reeksdatum"}
        Dim datum As New CalendarDatePicker With {.SelectedDate = Date.Today, .SelectedDateFormat = CalendarDatePickerFormat.Short, .Width = 150}
        Dim datumRij As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        datumRij.Children.Add(opDatum)
        datumRij.Children.Add(datum)
        inhoud.Children.Add(datumRij)
        Dim techniekerRij As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        techniekerRij.Children.Add(Kaart.Detach(Kaart.CreateTextBlock("Technieker", "FieldLabel")))
        techniekerRij.Children.Add(technieker)
        inhoud.Children.Add(techniekerRij)
        Dim afspraakRij As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 6}
        afspraakRij.Children.Add(Kaart.Detach(Kaart.CreateTextBlock("Afspraak", "FieldLabel")))
        afspraakRij.Children.Add(van)
        afspraakRij.Children.Add(Kaart.Detach(Kaart.CreateTextBlock("tot", "Muted")))
        afspraakRij.Children.Add(tot)
        inhoud.Children.Add(afspraakRij)
        Dim uitleg = Kaart.CreateTextBlock(VertaalFuncties.VtF($"Er komen {gekozen.Count} werkbonnen, elk met de klant, het installatieadres, het uit te voeren werk en de componenten van het contract. ") & VertaalFuncties.Vt("Een geblokkeerd contract wordt overgeslagen."), "Muted")
        uitleg.TextWrapping = Media.TextWrapping.Wrap
        inhoud.Children.Add(uitleg)
        ' Only the second button (index 1) goes ahead; cancel or closing stops here.
        If Await Dialoog.ToonAsync(Me, VertaalFuncties.VtF($"{gekozen.Count} werkbonnen maken"), inhoud, 580, "Annuleren", "Werkbonnen maken") <> 1 Then Return
        Dim gebeurtVan, gebeurtTot As TimeSpan
        ' Both times must be exactly hh:mm and the end must be after the start. Otherwise
        ' nothing is created, and the panel is never put into the busy state.
        If Not TimeSpan.TryParseExact((If(van.Text, "")).Trim(), "hh\:mm", System.Globalization.CultureInfo.InvariantCulture, gebeurtVan) OrElse
           Not TimeSpan.TryParseExact((If(tot.Text, "")).Trim(), "hh\:mm", System.Globalization.CultureInfo.InvariantCulture, gebeurtTot) OrElse gebeurtTot <= gebeurtVan Then
            _som.Text = "Het uur moet als 08:00 tot 09:00 ingevuld worden. Er zijn geen werkbonnen gemaakt." : Return
        End If
        Dim gekozenWerknemer = DirectCast(technieker.SelectedItem, Werknemer)
        ' Id 0 is the "(nog niemand)" entry and becomes an empty technician list.
        Dim techniekers = If(gekozenWerknemer Is Nothing OrElse gekozenWerknemer.Id = 0, New Integer() {}, New Integer() {gekozenWerknemer.Id})
        ' Nothing means "on the planned date"; the date picker only counts when the "Allemaal
        ' op" option is ticked.
        Dim dag = If(opDatum.IsChecked, datum.SelectedDate, Nothing)
        ' While _bezig is set, Tel keeps the button disabled and leaves _som alone, so the
        ' progress text is not replaced by the summary.
        _bezig = True : _reeks.IsEnabled = False
        Dim gemaakt As New List(Of String), fouten As New List(Of String)
        Try
            ' One work order at a time. A failure is recorded and the run goes on with the
            ' next visit.
            For i = 0 To gekozen.Count - 1
                Dim b = gekozen(i)
                _som.Text = VertaalFuncties.VtF($"Werkbon {i + 1} van {gekozen.Count} maken ({b.ContractId}, {b.Klant})…")
                ' Without a chosen date, each work order gets its planned date, but an overdue
                ' visit gets today instead. Example: planned three days ago gives today;
                ' planned next Friday stays next Friday.
                Dim datumDoc = If(dag, If(b.Datum.Date < Date.Today, Date.Today, b.Datum.Date))
                Try
                    ' The planned date is passed separately from the work order date. A
                    ' non-empty Item2 is an error text; otherwise Item1 is the new work order
                    ' number.
                    Dim r = Await _diensten.Onderhoud.WerkbonMakenAsync(b.ContractId, b.Datum, datumDoc, techniekers, gebeurtVan, gebeurtTot)
                    If r.Item2 <> "" Then fouten.Add($"{b.ContractId} ({b.Datum:dd/MM/yyyy}): {VertaalFuncties.Vt(r.Item2)}") Else gemaakt.Add(r.Item1)
                Catch ex As Exception
                    fouten.Add($"{b.ContractId} ({b.Datum:dd/MM/yyyy}): {ex.Message}")
                End Try
            Next
        Finally
            ' Reset even when a call throws. The button is re-enabled by the reload below,
            ' through Filter and Tel.
            _bezig = False
        End Try
        If gemaakt.Count > 0 Then SlackMeldingen.Meld(_diensten, "WerkbonOnderhoud", $"{gemaakt.Count} werkbonnen gemaakt voor onderhoudsbeurten ({gemaakt.Min()} tot {gemaakt.Max()})" & If(gekozenWerknemer IsNot Nothing AndAlso gekozenWerknemer.Id <> 0, $" voor {gekozenWerknemer.Naam}", "") & ".")
        ' Reloading drops the visits that now have a work order. Its summary text is then
        ' replaced by the result below.
        Await LaadAsync()
        ' Only the first five failures are listed; " …" marks that there were more.
        _som.Text = VertaalFuncties.VtF($"{gemaakt.Count} werkbonnen gemaakt") & If(gemaakt.Count > 0, VertaalFuncties.VtF($" ({gemaakt.Min()} tot {gemaakt.Max()})"), "") & "." _
            & If(fouten.Count > 0, VertaalFuncties.VtF($" Niet gelukt ({fouten.Count}): ") & String.Join("; ", fouten.Take(5)) & If(fouten.Count > 5, " …", ""), "") _
            & If(gemaakt.Count > 0, VertaalFuncties.Vt(" Je vindt ze bij Werkbonnen en op het planbord."), "")
    End Function

End Class
