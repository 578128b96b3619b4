' Shows and edits monthly price-revision indexes for one year at a time, either as the
' construction table (loonindex s, I-2021 and old I) in `_grid` or as one other chosen series in
' `_reeksGrid`. The constructor builds the layout, applies edit rights and wires the handlers. It
' then posts a start-up step that fills the wage and electrician choices from stored settings and
' loads the current year. Year changes, series switches, fetching, Agoria import and going back
' all call BewaarAsync first and stop if it fails. Values that are fetched or imported pass
' through a checkbox dialog in ToonGevondenAsync before they are saved and the year is reloaded.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Platform.Storage
Imports Avalonia.Threading
Imports PrivoNix.Aanmelding
Imports PrivoNix.Projecten

Public Class IndexenView
    Inherits UserControl

    ''' <summary>
    ''' Gives this view its rights checks (Mag), its data calls (Vorderingen) and its navigation
    ''' (NeemTerug, Ga).
    ''' </summary>
    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Taken once at construction. TerugAsync goes back to it, or to a new ProjectenView when it is
    ''' Nothing.
    ''' </summary>
    Private ReadOnly _terugNaar As Control
    ''' <summary>
    ''' Only NaarJaarAsync changes this, and only after any pending edits were saved.
    ''' </summary>
    Private _jaar As Integer = Date.Today.Year
    ''' <summary>
    ''' Load counter. Each NaarJaarAsync takes the next number, and a load whose number is no longer
    ''' current after its await throws its result away.
    ''' </summary>
    Private _laadNr As Integer
    ''' <summary>
    ''' The same list instances are cleared and refilled on every load, which is why the grids reset
    ''' ItemsSource to Nothing before assigning them again.
    ''' </summary>
    Private ReadOnly _rijen As New List(Of IndexRij)
    Private ReadOnly _reeksRijen As New List(Of ReeksRij)
    ''' <summary>
    ''' Grid for the construction table. ToonUitleg makes either this grid or `_reeksGrid` visible,
    ''' and BewaarAsync uses `_grid.IsVisible` to decide which row list to save.
    ''' </summary>
    Private ReadOnly _grid As New DataGrid With {
        .AutoGenerateColumns = False,
        .IsReadOnly = False,
        .CanUserSortColumns = False,
        .SelectionMode = DataGridSelectionMode.Single}
    Private ReadOnly _reeksGrid As New DataGrid With {
        .AutoGenerateColumns = False,
        .IsReadOnly = False,
        .CanUserSortColumns = False,
        .SelectionMode = DataGridSelectionMode.Single, .IsVisible = False}
    ''' <summary>
    ''' The first item is BouwKeuzeTekst, which GekozenReeks maps to Nothing (construction table).
    ''' The other items are series names, matched by name.
    ''' </summary>
    Private ReadOnly _reeks As New ComboBox With {.MinWidth = 380}
    Private ReadOnly _jaarTekst As TextBlock = Kaart.CreateTextBlock("", "SectionTitle")
    ''' <summary>
    ''' Loon takes the first character of the chosen letter and uses "D" when nothing is selected.
    ''' </summary>
    Private ReadOnly _categorie As New ComboBox With {.ItemsSource = {"A", "B", "C", "D"}, .Width = 70}
    ''' <summary>
    ''' Item position plus one gives Loonreeks.Grootte, so items 0..2 stand for sizes 1..3.
    ''' </summary>
    Private ReadOnly _grootte As New ComboBox With {
        .ItemsSource = {Loonreeks.GrootteTekst(1), Loonreeks.GrootteTekst(2), Loonreeks.GrootteTekst(3)},
        .MinWidth = 210}
    Private ReadOnly _elekCategorie As New ComboBox With {.ItemsSource = Elektriciensreeks.Categorieen, .MinWidth = 230}
    ''' <summary>
    ''' Item 0 means TienOfMeer = True. Elek treats every index except 1, including -1 for no
    ''' selection, as True.
    ''' </summary>
    Private ReadOnly _elekGrootte As New ComboBox With {.ItemsSource = {"10 of meer werklieden", "minder dan 10 werklieden"}, .MinWidth = 190}
    Private ReadOnly _bouwKeuze As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
    Private ReadOnly _elekKeuze As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8, .IsVisible = False}
    Private ReadOnly _uitleg As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _melding As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .FontWeight = FontWeight.SemiBold}
    Private ReadOnly _meldingKader As New Border With {.IsVisible = False, .Margin = New Thickness(0, 0, 0, 12)}
    Private ReadOnly _ophalen As New Button With {.Content = $"🌐  Ophalen bij de FOD Economie"}
    Private ReadOnly _agoria As New Button With {.Content = $"Agoria-bestand inlezen…"}
    Private ReadOnly _bewaar As New Button With {.Content = $"Bewaren"}
    ''' <summary>
    ''' `_vullen` is True while start-up fills the combo boxes, so their change handlers do not
    ''' save. `_gewijzigd` is set by any row's Gewijzigd event and cleared after a load or a
    ''' successful save.
    ''' </summary>
    Private _vullen, _gewijzigd As Boolean
    ''' <summary>
    ''' Serves both as the first list item and as the marker GekozenReeks checks for, so both uses
    ''' always stay in step.
    ''' </summary>
    Private Const BouwKeuzeTekst As String = "Bouw (FOD): loonindex s en I-2021 — ook voor TALTENIX"
    Public Const MenuIndexen As Integer = 52
    Sub New(diensten As Diensten)
        _diensten = diensten
        _terugNaar = diensten.NeemTerug()
        _meldingKader.Classes.Add("Uitleg")
        _meldingKader.Child = _melding
        _ophalen.Classes.Add("Primary")
        _agoria.Classes.Add("Secondary")
        _bewaar.Classes.Add("Secondary")
        _bewaar.Classes.Add("Bewaar")
        _uitleg.TextWrapping = TextWrapping.Wrap
        _uitleg.Margin = New Thickness(0, 10, 0, 0)
        ' Editing is allowed with Wijzigen rights on MenuIndexen or on menu 49. Without them the
        ' grids are read-only and the action buttons and choices are disabled. The series list and
        ' year buttons stay enabled, so viewing still works.
        Dim mag = _diensten.Mag(MenuIndexen, Toegang.Wijzigen) OrElse _diensten.Mag(49, Toegang.Wijzigen)
        _grid.IsReadOnly = Not mag
        _reeksGrid.IsReadOnly = Not mag
        For Each r As Control In {_ophalen, _agoria, _bewaar, _categorie, _grootte, _elekCategorie, _elekGrootte}
            r.IsEnabled = mag
        Next
        ' Column bindings use property names of IndexRij, while `_reeksGrid` binds Naam, Waarde
        ' and Bron of ReeksRij.
        _grid.Columns.Add(Kolom.Tekst("Maand", "Naam", 160))
        _grid.Columns.Add(Kolom.Bewerkbaar("Loonindex s (€/u)", "StandardValue", 160))
        _grid.Columns.Add(Kolom.Bewerkbaar("I-2021", "Value2021", 130))
        _grid.Columns.Add(Kolom.Bewerkbaar("I (oud, tot 2022)", "InstrumentValue", 150))
        _grid.Columns.Add(Kolom.Lang("", "Bron", 120))
        _reeksGrid.Columns.Add(Kolom.Tekst("Maand", "Naam", 160))
        _reeksGrid.Columns.Add(Kolom.Bewerkbaar("Waarde", "Waarde", 160))
        _reeksGrid.Columns.Add(Kolom.Lang("Bron", "Bron", 200))
        Dim keuzes As New List(Of String) From {BouwKeuzeTekst}
        ' The S_BOUW and I2021 series are left out because they already appear as columns of the
        ' construction table behind the first choice.
        keuzes.AddRange(IndexReeks.Alle.Where(Function(r) r.Code <> "S_BOUW" AndAlso r.Code <> "I2021").Select(Function(r) r.Naam))
        _reeks.ItemsSource = keuzes
        ' Set before the SelectionChanged handler is attached further down, so this initial choice
        ' does not trigger a save.
        _reeks.SelectedIndex = 0
        Dim terug As Button = New Button With {
            .Content = "← Terug", .VerticalAlignment = VerticalAlignment.Top, .Margin = New Thickness(-10, 0, 8, 0)}
        terug.Classes.Add("Terug")
        ' TerugAsync saves pending edits first and stays on this view if that fails.
        AddHandler terug.Click, Async Sub(s, e) Await TerugAsync()
        Dim koptekst As New StackPanel With {.Spacing = 4}
        koptekst.Children.Add(Kaart.CreateTextBlock("Indexen voor prijsherziening", "PageTitle"))
        koptekst.Children.Add(Kaart.CreateTextBlock("Per maand: de loonindexen (bouw, elektriciens, Agoria) en de materiaalindex I-2021. Gebruikt door de vorderingen met herziening.", "PageSubtitle"))
        Dim kop As New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,*,Auto"), .Margin = New Thickness(0, 0, 0, 14)}
        kop.Children.Add(terug)
        Grid.SetColumn(koptekst, 1)
        kop.Children.Add(koptekst)
        Dim knopRij As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8, .VerticalAlignment = VerticalAlignment.Top}
        knopRij.Children.Add(_bewaar)
        knopRij.Children.Add(_agoria)
        knopRij.Children.Add(_ophalen)
        Grid.SetColumn(knopRij, 2)
        kop.Children.Add(knopRij)
        Dim vorig As New Button With {.Content = "◀"}
        vorig.Classes.Add("Secondary")
        Dim volgend As New Button With {.Content = "▶"}
        volgend.Classes.Add("Secondary")
        ' NaarJaarAsync saves pending edits before switching. If saving fails, the year stays
        ' unchanged.
        AddHandler vorig.Click, Async Sub(s, e) Await NaarJaarAsync(_jaar - 1)
        AddHandler volgend.Click, Async Sub(s, e) Await NaarJaarAsync(_jaar + 1)
        Dim jaarRij As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 10}
        jaarRij.Children.Add(_reeks)
        jaarRij.Children.Add(vorig)
        _jaarTekst.VerticalAlignment = VerticalAlignment.Center
        jaarRij.Children.Add(_jaarTekst)
        jaarRij.Children.Add(volgend)
        _bouwKeuze.Children.Add(Kaart.Detach(Kaart.CreateTextBlock("Loonindex bouw: categorie", "Muted")))
        _bouwKeuze.Children.Add(_categorie)
        _bouwKeuze.Children.Add(Kaart.Detach(Kaart.CreateTextBlock("werkgever met", "Muted")))
        _bouwKeuze.Children.Add(_grootte)
        ToolTip.SetTip(_categorie, "D = ‘andere werken’ (de gewone keuze). Staat in uw bestek of contract.")
        _elekKeuze.Children.Add(Kaart.Detach(Kaart.CreateTextBlock("Loon van", "Muted")))
        _elekKeuze.Children.Add(_elekCategorie)
        _elekKeuze.Children.Add(Kaart.Detach(Kaart.CreateTextBlock("lasten voor", "Muted")))
        _elekKeuze.Children.Add(_elekGrootte)
        Dim loonKeuzes As New WrapPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 10, 0, 10)}
        loonKeuzes.Children.Add(_bouwKeuze)
        loonKeuzes.Children.Add(_elekKeuze)
        Dim inhoud As New StackPanel()
        inhoud.Children.Add(jaarRij)
        inhoud.Children.Add(loonKeuzes)
        inhoud.Children.Add(_grid)
        inhoud.Children.Add(_reeksGrid)
        inhoud.Children.Add(_uitleg)
        Dim kader As New Border() With {.Child = inhoud}
        kader.Classes.Add("Card")
        Dim paneel As New Grid With {.RowDefinitions = New RowDefinitions("Auto,Auto,*")}
        paneel.Children.Add(kop)
        Grid.SetRow(_meldingKader, 1)
        paneel.Children.Add(_meldingKader)
        Grid.SetRow(kader, 2)
        paneel.Children.Add(kader)
        Content = New ScrollViewer With {.Content = paneel, .Padding = New Thickness(0, 0, 14, 0)}
        AddHandler _bewaar.Click, Async Sub(s, e) Await BewaarAsync()
        AddHandler _ophalen.Click, Async Sub(s, e) Await OphalenAsync()
        AddHandler _agoria.Click, Async Sub(s, e) Await AgoriaAsync()
        ' All change handlers are attached only after the initial selections are made, so building
        ' the view stores nothing.
        AddHandler _reeks.SelectionChanged, Async Sub(s, e) Await ReeksGewijzigdAsync()
        AddHandler _categorie.SelectionChanged, Async Sub(s, e) Await LoonreeksGewijzigdAsync()
        AddHandler _grootte.SelectionChanged, Async Sub(s, e) Await LoonreeksGewijzigdAsync()
        AddHandler _elekCategorie.SelectionChanged, Async Sub(s, e) Await ElektriciensGewijzigdAsync()
        AddHandler _elekGrootte.SelectionChanged, Async Sub(s, e) Await ElektriciensGewijzigdAsync()
        ' Posted so it runs after construction on the UI thread. `_vullen` keeps the combo-box
        ' handlers from writing the stored choices straight back. If loading the choices fails, a
        ' message is shown and the year is still loaded.
        Dispatcher.UIThread.Post(Async Sub()
                                     _vullen = True
                                     Try
                                         Dim loon = Await _diensten.Vorderingen.LoonreeksAsync()
                                         _categorie.SelectedItem = loon.Categorie.ToString()
                                         ' Stored Grootte 1..3 maps back to items 0..2, the
                                         ' reverse of the Loon property.
                                         _grootte.SelectedIndex = loon.Grootte - 1
                                         Dim elek = Await _diensten.Vorderingen.ElektriciensreeksAsync()
                                         _elekCategorie.SelectedIndex = elek.Categorie
                                         ' Mirrors Elek: TienOfMeer True selects item 0, False
                                         ' selects item 1.
                                         _elekGrootte.SelectedIndex = If(elek.TienOfMeer, 0, 1)
                                     Catch ex As Exception
                                         Melding(Vt("Laden lukte niet: ") & ex.Message)
                                     Finally
                                         ' Cleared in Finally, before NaarJaarAsync runs, so later
                                         ' user changes are saved again even after a loading
                                         ' error.
                                         _vullen = False
                                     End Try
                                     ToonUitleg()
                                     Await NaarJaarAsync(_jaar)
                                 End Sub)
    End Sub
    ''' <summary>
    ''' Nothing means the construction table, which covers the first entry, no selection, or a name
    ''' that matches no series. Otherwise it returns the series whose Naam equals the selected text.
    ''' </summary>
    Private ReadOnly Property GekozenReeks As IndexReeks
        Get
            Dim code = TryCast(_reeks.SelectedItem, String)
            If code Is Nothing OrElse code = BouwKeuzeTekst Then Return Nothing
            Return IndexReeks.Alle.FirstOrDefault(Function(r) r.Naam = code)
        End Get
    End Property
    Private ReadOnly Property Loon As Loonreeks
        Get
            Dim c = TryCast(_categorie.SelectedItem, String)
            ' Builds the wage choice from the combo boxes with fallbacks. For example, no category
            ' and no size selected gives Categorie "D"(0) = 'D' and Grootte Max(1, -1 + 1) = 1.
            Return New Loonreeks With {.Categorie = If(c, "D")(0), .Grootte = Math.Max(1, _grootte.SelectedIndex + 1)}
        End Get
    End Property
    Private ReadOnly Property Elek As Elektriciensreeks
        Get
            ' With no selection, index -1 becomes Categorie 0 and TienOfMeer True.
            Return New Elektriciensreeks With {.Categorie = Math.Max(0, _elekCategorie.SelectedIndex), .TienOfMeer = _elekGrootte.SelectedIndex <> 1}
        End Get
    End Property
    ''' <summary>
    ''' Shows the construction grid and bouw choices only for the construction table. The
    ''' electrician choices appear only for series ELEK_149. Sets the matching source explanation.
    ''' </summary>
    Private Sub ToonUitleg()
        Dim r = GekozenReeks
        _grid.IsVisible = r Is Nothing
        _reeksGrid.IsVisible = r IsNot Nothing
        _bouwKeuze.IsVisible = r Is Nothing
        _elekKeuze.IsVisible = (r IsNot Nothing AndAlso r.Code = "ELEK_149")
        _uitleg.Text = If(r Is Nothing,
                          "Bron: FOD Economie: index I-2021 (maandelijks, rond het einde van de volgende maand) en de waarden s van het Paritair Comité Bouw voor offertes vanaf 11/06/2007 (bij elke loonwijziging). Deze waarden staan in TALTENIX's eigen tabel: TALTENIX gebruikt ze ook.",
                          If(r.Code = "ELEK_149",
                             "Bron: FOD Economie, tabel ‘Lonen en lasten PSC 149.01 elektriciens’: het uurloon van de gekozen categorie × (1 + sociale lasten voor contracten vanaf 01/01/1996). Met ‘Ophalen bij de FOD’ komen ze er vanzelf bij.",
                             "Agoria publiceert de referteloonkosten voor zijn leden. Download het Excel-bestand op agoria.be (Referteloonkosten › Overzichtstabellen) en kies ‘Agoria-bestand inlezen…’: de app herkent de reeks (Manufacturing, Digital, landsgemiddelde, montage en kranen) en vult de maanden in."))
    End Sub
    Private Sub Melding(t As String)
        _melding.Text = t
        ' An empty text hides the message frame entirely.
        _meldingKader.IsVisible = t <> ""
    End Sub
    ''' <summary>
    ''' Saves before ToonUitleg switches the visible grid. BewaarAsync chooses its row list by
    ''' `_grid.IsVisible`, so switching first would save the wrong list.
    ''' </summary>
    Private Async Function ReeksGewijzigdAsync() As Task
        If _vullen Then Exit Function
        If Not Await BewaarAsync() Then Exit Function
        ToonUitleg()
        Await NaarJaarAsync(_jaar)
    End Function
    ''' <summary>
    ''' Stores the new wage choice at once, independent of the grid rows. Loon is rebuilt from the
    ''' combo boxes for the message, so both use the same current choice.
    ''' </summary>
    Private Async Function LoonreeksGewijzigdAsync() As Task
        If _vullen Then Exit Function
        Try
            Await _diensten.Vorderingen.BewaarLoonreeksAsync(Loon)
            Melding(VtF($"Voortaan wordt de loonindex bouw voor {Loon.Omschrijving} opgehaald."))
        Catch ex As Exception
            Melding(Vt("Bewaren lukte niet: ") & ex.Message)
        End Try
    End Function
    Private Async Function ElektriciensGewijzigdAsync() As Task
        If _vullen Then Exit Function
        Try
            Await _diensten.Vorderingen.BewaarElektriciensreeksAsync(Elek)
            Melding(VtF($"Voortaan wordt de reeks elektriciens voor {Elek.Omschrijving} opgehaald."))
        Catch ex As Exception
            Melding(Vt("Bewaren lukte niet: ") & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The save check only runs when something changed. The method then builds exactly twelve rows,
    ''' one per month, and fills months missing from storage with empty values. For example, if
    ''' storage has only months 1–3, rows 4–12 are empty.
    ''' </summary>
    Private Async Function NaarJaarAsync(jaar As Integer) As Task
        If _gewijzigd AndAlso Not Await BewaarAsync() Then Exit Function
        _jaar = jaar
        _jaarTekst.Text = jaar.ToString()
        _laadNr += 1
        Dim nr As Integer = _laadNr
        Dim reeks = GekozenReeks
        If reeks Is Nothing Then
            Dim tabel = Await _diensten.Vorderingen.IndexenAsync(jaar, jaar)
            ' A newer load (another year or series) has started meanwhile; its rows take precedence.
            If nr <> _laadNr Then Exit Function
            _rijen.Clear()
            For m = 1 To 12
                Dim ingevuld = tabel.FirstOrDefault(Function(x) x.Maand = m)
                Dim r = If(ingevuld, New IndexMaand With {.Jaar = jaar, .Maand = m})
                Dim rij As New IndexRij(r)
                ' Only the new rows get this handler. Old rows are dropped with the cleared list.
                AddHandler rij.Gewijzigd, Sub() _gewijzigd = True
                _rijen.Add(rij)
            Next
            ' Resetting to Nothing first makes the grid rebind, because the same list instance is
            ' assigned again.
            _grid.ItemsSource = Nothing
            _grid.ItemsSource = _rijen
        Else
            Dim stand = Await _diensten.Vorderingen.ReeksWaardenAsync(reeks.Code, jaar, jaar)
            If nr <> _laadNr Then Exit Function
            _reeksRijen.Clear()
            For m = 1 To 12
                Dim gevonden = stand.FirstOrDefault(Function(g) g.Maand = m)
                ' A month without a stored value gets a Nothing value and an empty source.
                Dim rij As New ReeksRij(reeks.Code, jaar, m, gevonden?.Waarde, If(gevonden?.Bron, ""))
                AddHandler rij.Gewijzigd, Sub() _gewijzigd = True
                _reeksRijen.Add(rij)
            Next
            _reeksGrid.ItemsSource = Nothing
            _reeksGrid.ItemsSource = _reeksRijen
        End If
        ' Cleared after the new rows are shown, so a freshly loaded year counts as unchanged.
        _gewijzigd = False
    End Function
    ''' <summary>
    ''' Commits cell edits in progress first, so a value still being typed reaches its row before
    ''' the check. Returns True when nothing needed saving or saving succeeded, and False on
    ''' failure, which makes every caller stop.
    ''' </summary>
    Private Async Function BewaarAsync() As Task(Of Boolean)
        _grid.CommitEdit()
        _reeksGrid.CommitEdit()
        If Not _gewijzigd Then Return True
        Try
            If _grid.IsVisible Then
                ' Saves only touched rows. Their Aangeraakt flags are cleared only after a
                ' successful save, so after a failure the same rows are offered again on the next
                ' attempt.
                Await _diensten.Vorderingen.BewaarIndexenAsync(_rijen.Where(Function(r) r.Aangeraakt).Select(Function(r) r.Maand))
                For Each r In _rijen
                    r.Aangeraakt = False
                Next
            Else
                ' Touched series rows are converted with Alsgevonden and saved through the same
                ' call that ToonGevondenAsync uses for fetched values.
                Await _diensten.Vorderingen.BewaarReeksWaardenAsync(_reeksRijen.Where(Function(r) r.Aangeraakt).Select(Function(r) r.Alsgevonden()))
                For Each r In _reeksRijen
                    r.Aangeraakt = False
                Next
            End If
            _gewijzigd = False
            Melding(VtF($"Indexen van {_jaar} bewaard."))
            Return True
        Catch ex As Exception
            Melding(Vt("Bewaren lukte niet: ") & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Saves first, then fetches from January of the year before the shown one. For example, with
    ''' 2024 shown, the fetch starts at 01/01/2023. The current wage choice is passed along.
    ''' </summary>
    Private Async Function OphalenAsync() As Task
        If Not Await BewaarAsync() Then Exit Function
        _ophalen.IsEnabled = False
        _ophalen.Content = "Ophalen…"
        Dim r As IndexOphaling
        Try
            r = Await _diensten.Vorderingen.ZoekIndexenOpInternetAsync(New Date(_jaar - 1, 1, 1), Loon)
        Catch ex As Exception
            Melding(Vt("Ophalen lukte niet: ") & ex.Message)
            ' Leaving from the Catch still runs Finally, so the button is restored even on errors.
            ' `r` is only used when the fetch succeeded.
            Exit Function
        Finally
            _ophalen.Content = $"🌐  Ophalen bij de FOD Economie"
            _ophalen.IsEnabled = True
        End Try
        Await ToonGevondenAsync(r, "Gevonden bij de FOD Economie", "FOD Economie")
    End Function
    ''' <summary>
    ''' Saves first. Without a top-level window no file picker can open, so nothing happens.
    ''' </summary>
    Private Async Function AgoriaAsync() As Task
        If Not Await BewaarAsync() Then Exit Function
        Dim venster = TopLevel.GetTopLevel(Me)
        If venster Is Nothing Then Exit Function
        Dim gekozen = Await venster.StorageProvider.OpenFilePickerAsync(New FilePickerOpenOptions With {
            .Title = Vt("Agoria-bestanden (referteloonkosten, .xlsx)"),
            .AllowMultiple = True,
            .FileTypeFilter = {New FilePickerFileType("Excel") With {.Patterns = {"*.xlsx"}}}})
        If gekozen Is Nothing OrElse gekozen.Count = 0 Then Exit Function
        Dim samen = New IndexOphaling()
        ' Each file is read fully into memory and parsed separately, and the findings and messages
        ' are merged. A file that fails adds a message, and the remaining files are still read.
        For Each bestand As IStorageFile In gekozen
            Try
                Using stroom = Await bestand.OpenReadAsync()
                    Using mem As New System.IO.MemoryStream()
                        Await stroom.CopyToAsync(mem)
                        Dim deel = Await _diensten.Vorderingen.LeesAgoriaBestandAsync(mem.ToArray(), bestand.Name)
                        samen.Gevonden.AddRange(deel.Gevonden)
                        samen.Meldingen.AddRange(deel.Meldingen)
                    End Using
                End Using
            Catch ex As Exception
                samen.Meldingen.Add(VtF($"{bestand.Name} lezen lukte niet: {ex.Message}"))
            End Try
        Next
        Await ToonGevondenAsync(samen, "Gevonden in de Agoria-bestanden", "het bestand")
    End Function
    ''' <summary>
    ''' Keeps only values that are new or differ from what is stored, sorted by series, year and
    ''' month. If none remain, only a message is shown: the count of found values plus any notes, or
    ''' just the notes when nothing was found. With no notes, the message frame is hidden.
    ''' </summary>
    Private Async Function ToonGevondenAsync(r As IndexOphaling, titel As String, bron As String) As Task
        Dim nieuwen = r.Gevonden.Where(Function(g) g.Nieuw OrElse g.Anders).OrderBy(Function(g) g.Reeks).ThenBy(Function(g) g.Jaar).ThenBy(Function(g) g.Maand).ToList()
        If nieuwen.Count = 0 Then
            Melding(If(r.Gevonden.Count <> 0,
                              VtF($"Alles is al bij: {r.Gevonden.Count} waarden gevonden, allemaal gelijk aan wat er al staat.") & If(r.Meldingen.Count > 0, " " & String.Join(" ", r.Meldingen.Select(Function(x) Vt(x))), ""),
                              String.Join(" ", r.Meldingen.Select(Function(x) Vt(x)))))
            Exit Function
        End If
        Dim cultuur = System.Globalization.CultureInfo.GetCultureInfo("nl-BE")
        Dim vink As New List(Of (CheckBox, GevondenIndex))
        Dim lijst As New StackPanel With {.Spacing = 2}
        ' The header and every row share these widths so the columns line up. Column 0 holds the
        ' checkbox in each row.
        Dim breedtes As String = "36,90,*,110,110"
        Dim kops As New Grid With {.ColumnDefinitions = New ColumnDefinitions(breedtes)}
        Dim kop = Sub(t As String, k As Integer)
                      Dim koptitel = Kaart.CreateTextBlock(t, "FieldLabel")
                      Grid.SetColumn(koptitel, k)
                      kops.Children.Add(koptitel)
                  End Sub
        kop("Maand", 1)
        kop("Reeks", 2)
        kop("Nu", 3)
        kop("Nieuw", 4)
        lijst.Children.Add(kops)
        For Each g In nieuwen
            Dim rij As New Grid With {.ColumnDefinitions = New ColumnDefinitions(breedtes)}
            Dim vinkhok As New CheckBox With {.IsChecked = True, .VerticalAlignment = VerticalAlignment.Center}
            rij.Children.Add(vinkhok)
            Dim cel = Sub(t As String, k As Integer, kleur As String)
                          Dim celTekst = New TextBlock With {.Text = t, .VerticalAlignment = VerticalAlignment.Center, .TextTrimming = TextTrimming.CharacterEllipsis}
                          If kleur IsNot Nothing Then celTekst.Foreground = Thema.Borstel(kleur)
                          Grid.SetColumn(celTekst, k)
                          rij.Children.Add(celTekst)
                      End Sub
            cel($"{g.Maand:00}/{g.Jaar}", 1, Nothing)
            cel(IndexReeks.Van(g.Reeks).Naam, 2, Nothing)
            ' The current value is red when it differs and grey otherwise. With nl-BE and
            ' "0.####", 123.4500 prints as "123,45".
            cel(If(g.Huidig.HasValue, g.Huidig.Value.ToString("0.####", cultuur), Vt("leeg")), 3, If(g.Anders, "#C53030", "#5F6773"))
            cel(g.Waarde.ToString("0.####", cultuur), 4, Nothing)
            lijst.Children.Add(rij)
            vink.Add((vinkhok, g))
        Next
        ' A value flagged both Nieuw and Anders counts as new. For example, 5 listed with 3 new
        ' gives 2 different.
        Dim nieuwAantal = nieuwen.Where(Function(g) g.Nieuw).Count
        Dim anders = nieuwen.Count - nieuwAantal
        Dim uitleg As TextBlock = Kaart.CreateTextBlock(VtF($"{nieuwAantal} nieuwe waarden en {anders} die anders zijn dan wat er nu staat (in het rood). Alles staat aangevinkt: ") & VtF($"dan komt overal de waarde van {Vt(bron)}, in zijn eigen maand. Vink uit wat je wil houden. ") & String.Join(" ", r.Meldingen.Select(Function(x) Vt(x))), "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        Dim alles As New CheckBox With {.Content = $"Alles aan- of uitvinken", .IsChecked = True}
        ' Sets every row checkbox to the master checkbox's new state.
        AddHandler alles.Click, Sub(o, e)
                                    For Each keuze In vink
                                        keuze.Item1.IsChecked = alles.IsChecked
                                    Next
                                End Sub
        Dim inhoud As New StackPanel With {.Spacing = 10}
        inhoud.Children.Add(uitleg)
        inhoud.Children.Add(alles)
        inhoud.Children.Add(New ScrollViewer With {.Content = lijst, .MaxHeight = 420})
        ' The dialog returns the button position. Only 1 ("Overnemen") continues, and cancelling
        ' or closing stops here without saving.
        If Await Dialoog.ToonAsync(Me, titel, inhoud, 760, {"Annuleren", "Overnemen"}) <> 1 Then Exit Function
        Dim ingevinkt = vink.Where(Function(x) x.Item1.IsChecked.GetValueOrDefault()).Select(Function(x) x.Item2).ToList()
        If ingevinkt.Count = 0 Then Exit Function
        Try
            ' Reloads the shown year after saving so the grid shows the values just taken over.
            Await _diensten.Vorderingen.BewaarReeksWaardenAsync(ingevinkt)
            Await NaarJaarAsync(_jaar)
            ' Reports the total plus a count per series. For example, "5 waarden overgenomen
            ' (SeriesA: 3, SeriesB: 2)." where the series names stand for the actual names shown.
            Melding(VtF($"{ingevinkt.Count} waarden overgenomen ({String.Join(", ", ingevinkt.GroupBy(Function(g) g.Reeks).Select(Function(x) $"{Vt(IndexReeks.Van(x.Key).Naam)}: {x.Count}"))})."))
        Catch ex As Exception
            Melding(Vt("Bewaren lukte niet: ") & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Navigates away only when pending edits were saved. Otherwise the error message stays visible
    ''' on this view.
    ''' </summary>
    Private Async Function TerugAsync() As Task
        If Await BewaarAsync() Then _diensten.Ga(If(_terugNaar, New ProjectenView(_diensten)))
    End Function
End Class
