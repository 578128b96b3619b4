' Shows stock movements across all articles in a read-only grid, filtered by a date range,
' location, movement kind and search text. The constructor builds the controls and columns but
' loads nothing. EersteKeerAsync fills the location list once, opens the filter handlers and runs
' the first load. After that, changing a date, location or kind, pressing Enter in the search box
' or clicking the search button calls LaadAsync. Each load cancels the previous one, so only the
' newest request updates the grid and the status line.
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Voorraad

''' <summary>De mutaties over alle artikelen: wat erbij kwam en weer af ging, bij welk document,
''' voor welk artikel en wie het heeft gedaan. Dubbelklikken opent het artikel. Gelezen via
''' <see cref="IVoorraadActies.MutatiesAsync"/>; te filteren op periode, locatie, soort en zoektekst.</summary>
Public Class MutatiesPaneel
    Inherits UserControl

    ''' <summary>
    ''' Maps each kind-combo index to the source code sent as MutatieFilter.Bron, so the array order
    ''' is the display order. Index 0 holds 0, the "all kinds" entry; picking the third entry, for
    ''' example, sends 11.
    ''' </summary>
    Private Shared ReadOnly Soorten As Integer() = {0, 1, 11, 2, 3, 4, 5, 7, 8, 6, 9, 10}

    Private ReadOnly _diensten As Diensten
    Private ReadOnly _van, _tot As CalendarDatePicker
    Private ReadOnly _locatie, _soort As ComboBox
    Private ReadOnly _zoek As TextBox
    Private ReadOnly _grid As DataGrid
    Private ReadOnly _melding As TextBlock

    ''' <summary>
    ''' Entry i here matches location-combo index i + 1, because "Alle locaties" takes index 0.
    ''' </summary>
    Private _locaties As New List(Of Locatie)
    ''' <summary>
    ''' _geladen makes EersteKeerAsync run once. _klaar keeps the PropertyChanged handlers from
    ''' loading while the combos are still being filled and their indexes set during setup.
    ''' </summary>
    Private _geladen, _klaar As Boolean
    ''' <summary>
    ''' Belongs to the load currently in flight and is replaced by every LaadAsync call.
    ''' </summary>
    Private _annuleer As System.Threading.CancellationTokenSource

    Public Sub New(diensten As Diensten)
        _diensten = diensten
        _van = New CalendarDatePicker With {.SelectedDate = DateTime.Today.AddMonths(-3), .Watermark = Vt("van"), .Width = 130}
        _tot = New CalendarDatePicker With {.SelectedDate = DateTime.Today, .Watermark = Vt("tot en met"), .Width = 130}
        _locatie = New ComboBox With {.MinWidth = 170}
        _soort = New ComboBox With {.MinWidth = 170}
        _zoek = New TextBox With {.Watermark = "Artikel, omschrijving, document of project", .Width = 280}
        _grid = New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True}
        _melding = Kaart.CreateTextBlock("", "Muted")

        _grid.Columns.Add(Kolom.Tekst("Datum", "Datum", 100, 0, "{0:dd/MM/yyyy}"))
        _grid.Columns.Add(Kolom.Tekst("Artikel", "Code", 120, 0, Nothing))
        _grid.Columns.Add(Kolom.Lang("Omschrijving", "Omschrijving", 180, Nothing, 2, True))
        _grid.Columns.Add(VoorraadTaal.LabelsInTaal(Kolom.Tekst("Soort", "BronNaam", 140, 0, Nothing)))
        _grid.Columns.Add(Kolom.Tekst(Vt("Locatie", "voorraad"), "Locatie", 120, 0, Nothing))
        _grid.Columns.Add(Kolom.Tekst(Vt("Plaats", "voorraad"), "Plaats", 70, 0, Nothing))
        _grid.Columns.Add(Kolom.Rechts("Aantal", "Aantal", "{0:+#,##0.##;-#,##0.##;0}", 80, False))
        _grid.Columns.Add(Kolom.Rechts("Daarna", "Daarna", "{0:#,##0.##}", 80, False))
        ' The same flag also makes the status line leave out the added and removed totals.
        If Not diensten.KostprijzenVerborgen Then
            _grid.Columns.Add(Kolom.Rechts("Prijs", "Aankoopprijs", "{0:#,##0.00##}", 85, False))
            _grid.Columns.Add(Kolom.Rechts("Waarde", "Waarde", "{0:+#,##0.00;-#,##0.00;0}", 95, False))
        End If
        _grid.Columns.Add(Kolom.Tekst("Document", "Document", 110, 0, Nothing))
        _grid.Columns.Add(Kolom.Lang("Relatie", "Relatie", 130, Nothing, 1, True))
        _grid.Columns.Add(Kolom.Tekst("Project", "ProjectNaar", 90, 0, Nothing))
        _grid.Columns.Add(Kolom.Tekst("Door", "Gebruiker", 95, 0, Nothing))
        EnterOpent.Aan(_grid)

        AddHandler _grid.DoubleTapped,
            Sub(s, e)
                ' Only a selected VoorraadMutatieRij opens an article; a double-tap with no row
                ' selected does nothing.
                Dim r = TryCast(_grid.SelectedItem, VoorraadMutatieRij)
                If r IsNot Nothing Then _diensten.GaMetTerug(Function() New VoorraadFicheView(_diensten, r.ArtId, r.ArtType), Me)
            End Sub

        ' Index 0 reads "Alle soorten"; every other entry gets its name from VoorraadBron.Naam.
        _soort.ItemsSource = Soorten.Select(Function(b) If(b = 0, "Alle soorten", VoorraadBron.Naam(b))).ToList()
        _soort.SelectedIndex = 0
        For Each bedien As Control In New Control() {_van, _tot, _locatie, _soort}
            AddHandler bedien.PropertyChanged,
                Async Sub(s, e)
                    ' PropertyChanged fires for many properties, so only a change of date or
                    ' selected index reloads, and only once setup has finished.
                    If Not _klaar OrElse (e.Property IsNot CalendarDatePicker.SelectedDateProperty AndAlso e.Property IsNot SelectingItemsControl.SelectedIndexProperty) Then Return
                    Await LaadAsync()
                End Sub
        Next
        AddHandler _zoek.KeyDown,
            Async Sub(s, e)
                If e.Key = Avalonia.Input.Key.Enter Then Await LaadAsync()
            End Sub
        Dim zoekKnop As New Button With {.Content = "Zoeken"}
        zoekKnop.Classes.Add("Secondary")
        AddHandler zoekKnop.Click, Async Sub(s, e) Await LaadAsync()

        ' Zeef-rijtje over alle breedte, de mutaties eronder; niets schuift uit zicht als het
        ' scherm smaller wordt.
        Dim filterrijtje As New WrapPanel With {.Orientation = Orientation.Horizontal}
        Dim streep = Kaart.CreateTextBlock("–", "Muted")
        streep.VerticalAlignment = VerticalAlignment.Center
        For Each k In {CType(_van, Control), streep, _tot, _locatie, _soort, _zoek, zoekKnop}
            k.Margin = New Avalonia.Thickness(0, 0, 8, 8)
            filterrijtje.Children.Add(k)
        Next
        Dim hoofd As New Grid With {.RowDefinitions = New RowDefinitions("Auto,Auto,*")}
        hoofd.Children.Add(filterrijtje)
        _melding.Margin = New Avalonia.Thickness(0, 0, 0, 6)
        Grid.SetRow(_melding, 1)
        hoofd.Children.Add(_melding)
        Grid.SetRow(_grid, 2)
        hoofd.Children.Add(_grid)
        Content = hoofd
    End Sub

    Public Async Function EersteKeerAsync() As Task
        If _geladen Then Return
        _geladen = True
        Try
            ' If this fails, the error is swallowed: the combo then offers only "Alle locaties"
            ' and loading still goes ahead.
            _locaties = Await _diensten.Voorraadbeheer.LocatiesAsync()
        Catch
        End Try
        _locatie.ItemsSource = (New String() {"Alle locaties"}).Concat(_locaties.Select(Function(l) l.Naam)).ToList()
        _locatie.SelectedIndex = 0
        _klaar = True
        Await LaadAsync()
    End Function

    Public Async Function LaadAsync() As Task
        ' Cancels the previous request so a slow earlier query cannot finish last and overwrite
        ' newer results.
        _annuleer?.Cancel()
        _annuleer = New System.Threading.CancellationTokenSource
        Dim token = _annuleer.Token
        Dim filter As New MutatieFilter With {
            .Van = _van.SelectedDate, .Tot = _tot.SelectedDate,
            .LocatieId = If(_locatie.SelectedIndex > 0, _locaties(_locatie.SelectedIndex - 1).Id, 0),
            .Bron = Soorten(Math.Max(0, _soort.SelectedIndex)), .Zoek = If(_zoek.Text, "")}
        _melding.Text = "Bezig…"
        Try
            Dim rijen = Await _diensten.Voorraadbeheer.MutatiesAsync(filter, token)
            ' A newer call has already replaced the token source, so this stale result is dropped
            ' and does not reach the grid.
            If token.IsCancellationRequested Then Return
            _grid.ItemsSource = rijen
            ' Rows are split by the sign of Aantal; rows with a zero quantity are counted in
            ' neither total. The removed total is shown through Math.Abs.
            Dim waardeBij = rijen.Where(Function(r) r.Aantal > 0).Sum(Function(r) r.Waarde)
            Dim waardeAf = rijen.Where(Function(r) r.Aantal < 0).Sum(Function(r) r.Waarde)
            ' The "newest" note is added when the row count reaches filter.Maximum; for example, a
            ' result exactly equal to Maximum also gets it.
            _melding.Text = If(rijen.Count = 0, Vt("Geen mutaties voor deze keuze."),
                VtF($"{rijen.Count:#,##0} mutatie(s){If(rijen.Count >= filter.Maximum, VtF($" (de {filter.Maximum:#,##0} nieuwste; maak de keuze kleiner voor de rest)"), "")}: ") &
                If(_diensten.KostprijzenVerborgen,
                    Vt("zie de lijst."),
                    VtF($"bij {Fmt.Prijs(waardeBij)}, af {Fmt.Prijs(Math.Abs(waardeAf))}.")))
        Catch ex As OperationCanceledException
        Catch ex As Exception
            ' Errors are shown only for the current load; cancellations, and failures of loads
            ' that a newer call has replaced, leave the status line alone.
            If Not token.IsCancellationRequested Then _melding.Text = Vt("Laden lukte niet: ") & ex.Message
        End Try
    End Function

End Class
