' Imports punch records for a chosen date range, either from an export file or from a cloud
' source, turns them into work blocks and books the ticked blocks as hours. KiesAsync, CloudAsync
' and LeesAsync each replace _tikkingen and then call OmzettenAsync. OmzettenAsync converts the
' punches with the options read by Opties into _blokken, has the hours service match them, binds
' them to the grid and calls Tel to refresh the button and the status line. A change to an option
' runs the conversion again, except while StartAsync sets the _laden flag. KoppelAsync stores an
' employee mapping and converts again, and BoekAsync saves the options and books the ticked blocks
' that are ready.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Platform.Storage
Imports Avalonia.Threading
Imports PrivoNix.Uren

Public Class TikkingImportView
    Inherits UserControl

    ' Tikkingen van TaltenixTrack toevoegen aan de uren. Bronnen zijn een CSV/XLSX-export,
    ' of rechtstreeks de TaltenixMobile-database voor de gekozen periode (enkel gelezen).
    ' De werknemer en het project komen via de MAPPING van TaltenixMobile.
    ' "Kiezen" bepaalt wat mee mag - altijd te overschrijven voor het boeken.

    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Comes from diensten.NeemTerug. When it is set, the back button returns to that control; when
    ''' it is Nothing, the button opens a new UrenView instead.
    ''' </summary>
    Private ReadOnly _terugNaar As Control
    Private ReadOnly _bestand As New TextBox With {.Watermark = "export van TaltenixTrack of tijdsregistratie (.xlsx of .csv)", .IsReadOnly = True}
    ''' <summary>
    ''' The selected index is used directly as OmzetOpties.Ritten, and StartAsync clamps stored
    ''' values to 0–2, so the order of these three items must match that range.
    ''' </summary>
    Private ReadOnly _ritten As New ComboBox With {.ItemsSource = {"Ritten niet tellen", "Rit tussen werven bij het volgende project", "Alle ritten als aparte lijn"}, .MinWidth = 280}
    Private ReadOnly _ritLooncode As New ComboBox With {.MinWidth = 200}
    Private ReadOnly _looncode As New ComboBox With {.MinWidth = 200}
    ''' <summary>
    ''' Whole minutes of break. Opties reads it, and only its losing focus triggers a new
    ''' conversion.
    ''' </summary>
    Private ReadOnly _pauze As New TextBox With {.Width = 60}
    ''' <summary>
    ''' The day length in hours from which the break applies. A comma or a dot is accepted as the
    ''' decimal separator.
    ''' </summary>
    Private ReadOnly _pauzeVanaf As New TextBox With {.Width = 60}
    Private ReadOnly _kwartier As New CheckBox With {.Content = "Afronden op een kwartier (begin naar boven, einde naar beneden)"}
    Private ReadOnly _grid As New DataGrid With {.AutoGenerateColumns = False, .SelectionMode = DataGridSelectionMode.Single, .CanUserSortColumns = True}
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _boek As New Button With {.Content = "Boeken"}

    ''' <summary>
    ''' The raw punches of the last successful read. Each read replaces the whole list.
    ''' </summary>
    Private _tikkingen As New List(Of Tikking)
    ''' <summary>
    ''' The converted lines bound to the grid. Each conversion builds a new list, so the objects
    ''' change after every option change or mapping.
    ''' </summary>
    Private _blokken As New List(Of Werkblok)
    ''' <summary>
    ''' Holds the wage codes and employees for the combos and the mapping dialog. It is filled by
    ''' StartAsync and stays empty if loading fails.
    ''' </summary>
    Private _keuzes As New UrenKeuzes
    ' Bij het laden toggelen de combo's en checkboxen; dan wordt er niet omgezet.
    Private _laden As Boolean
    ''' <summary>
    ''' The default range runs from seven days before to one day before the date UrenRegels.Maandag
    ''' returns for today, which is seven days inclusive.
    ''' </summary>
    Private ReadOnly _van As New CalendarDatePicker With {.SelectedDate = UrenRegels.Maandag(Date.Today).AddDays(-7), .Width = 130}
    Private ReadOnly _tot As New CalendarDatePicker With {.SelectedDate = UrenRegels.Maandag(Date.Today).AddDays(-1), .Width = 130}

    ''' <summary>
    ''' Builds the layout and wires the events. Loading is posted to the UI dispatcher, so the
    ''' constructor returns before any options or lookup lists are available.
    ''' </summary>
    Public Sub New(diensten As Diensten)
        Me._diensten = diensten
        Me._terugNaar = diensten.NeemTerug
        _melding.TextWrapping = TextWrapping.Wrap

        Dim terug As New Button With {.Content = If(Me._terugNaar IsNot Nothing, "← Terug", "← Uren"), .VerticalAlignment = VerticalAlignment.Top, .Margin = New Thickness(0, 0, 12, 0)}
        terug.Classes.Add("Terug")
        ' The fallback UrenView is only created when the button is clicked, not when the view is
        ' built.
        AddHandler terug.Click, Sub(s, e) Me._diensten.Ga(If(Me._terugNaar, New UrenView(Me._diensten)))

        Dim kop As New StackPanel With {.Spacing = 4}
        kop.Children.Add(Kaart.CreateTextBlock("Tikkingen importeren", "PageTitle"))
        Dim intro As TextBlock = Kaart.CreateTextBlock("Opeenvolgende tikkingen op hetzelfde project worden één werkblok; ritten tel je naar keuze mee. Kijk de meldingen na, vink aan wat mag en boek. Wat al geboekt is, komt er niet dubbel in.", "PageSubtitle")
        intro.TextWrapping = TextWrapping.Wrap
        kop.Children.Add(intro)
        Dim rij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,*"), .Margin = New Thickness(0, 0, 0, 12)}
        rij.Children.Add(terug)
        Grid.SetColumn(kop, 1)
        rij.Children.Add(kop)

        Dim bestand As New Button With {.Content = "Bestand kiezen…"}
        bestand.Classes.Add("Secondary")
        AddHandler bestand.Click, Async Sub(s, e) Await KiesAsync()
        Dim cloud As New Button With {.Content = "Tikkingen uit TaltenixMobile"}
        cloud.Classes.Add("Primary")
        ToolTip.SetTip(cloud, "Leest de tikkingen (TaltenixTrack) van de gekozen periode rechtstreeks uit de clouddatabase (Instellingen), enkel lezend: medewerker en project komen uit de MAPPING van TaltenixMobile.")
        ' Passing Nothing for both dates makes CloudAsync use whatever the two date pickers show.
        AddHandler cloud.Click, Async Sub(s, e) Await CloudAsync(Nothing, Nothing)
        Dim datums As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        For Each ctrl As Control In {cloud, Kaart.CreateTextBlock("van", "Muted"), _van, Kaart.CreateTextBlock("tot", "Muted"), _tot, Kaart.CreateTextBlock("of", "Muted"), bestand}
            ctrl.VerticalAlignment = VerticalAlignment.Center
            datums.Children.Add(ctrl)
        Next
        Dim keuze As New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,8,*")}
        keuze.Children.Add(datums)
        Grid.SetColumn(_bestand, 2)
        keuze.Children.Add(_bestand)

        Dim optiePaneel As New WrapPanel With {.Orientation = Orientation.Horizontal}
        optiePaneel.Children.Add(OptieRij("Ritten", _ritten))
        optiePaneel.Children.Add(OptieRij("Looncode rit", _ritLooncode))
        optiePaneel.Children.Add(OptieRij("Looncode werk", _looncode))
        optiePaneel.Children.Add(OptieRij("Pauze", _pauze, Kaart.CreateTextBlock("min, vanaf", "Muted"), _pauzeVanaf, Kaart.CreateTextBlock("u per dag", "Muted")))
        optiePaneel.Children.Add(_kwartier)
        ' Wijzigen van de keuzes herrekent de voorstelling.
        For Each ctrl As Control In {_ritten, _ritLooncode, _looncode, _kwartier}
            ' The list also holds the checkbox, but only the combos are wired here; the checkbox
            ' is wired on the next line. The text boxes react only on LostFocus, so typing does
            ' not reconvert on every keystroke.
            If TypeOf ctrl Is ComboBox Then AddHandler CType(ctrl, ComboBox).SelectionChanged, Async Sub(s, e) Await OmzettenAsync()
        Next
        AddHandler _kwartier.IsCheckedChanged, Async Sub(s, e) Await OmzettenAsync()
        AddHandler _pauze.LostFocus, Async Sub(s, e) Await OmzettenAsync()
        AddHandler _pauzeVanaf.LostFocus, Async Sub(s, e) Await OmzettenAsync()

        ' The only editable column. Its callback runs Tel, so the button total follows each tick.
        _grid.Columns.Add(Kolom.Vink("", "Kiezen", Sub() Tel(), 44))
        _grid.Columns.Add(Kolom.Tekst("Werknemer", "Werknemer", 150, 0, Nothing))
        _grid.Columns.Add(Kolom.Tekst("Datum", "Datum", 108, 0, "{0:dd/MM/yyyy}"))
        _grid.Columns.Add(Kolom.Tekst("Tijd", "TijdTekst", 130, 0, Nothing))
        _grid.Columns.Add(Kolom.Rechts(VertaalFuncties.Vt("Uren", "kolom"), "Uren", "{0:0.##}", 60, False))
        ' The third format section is for zero, so lines with no hours already booked show an
        ' empty cell instead of 0.
        _grid.Columns.Add(Kolom.Rechts("In TALTENIX", "InTaltenix", "{0:0.##;;''}", 75, False))
        _grid.Columns.Add(Kolom.Tekst("Project", "ProjectId", 95, 0, Nothing))
        _grid.Columns.Add(Kolom.Lang("Projectnaam", "ProjectNaam", 120, Nothing, 1, False))
        _grid.Columns.Add(Kolom.Badge(Of Werkblok)("Toestand", Function(b) If(b.Toestand = "Klaar", VertaalFuncties.Vt("Klaar", "tikking"), b.Toestand), 105))
        _grid.Columns.Add(Kolom.Lang("Meldingen", "MeldingTekst", 160, Nothing, 2, False))
        ToolTip.SetTip(_grid, "Dubbelklik op een lijn om de werknemer te koppelen.")
        For Each kol As DataGridColumn In _grid.Columns
            ' In VB a Nothing header compares equal to an empty string, so only columns without a
            ' header text, such as the tick column, stay editable.
            If kol.Header?.ToString <> "" Then kol.IsReadOnly = True
        Next
        ' Dubbelklik op een lijn koppelt de werknemer.
        AddHandler _grid.DoubleTapped, Async Sub(s, e) Await KoppelAsync()

        _boek.Classes.Add("Primary")
        ' Stays disabled until Tel finds at least one ticked line that is ready.
        _boek.IsEnabled = False
        AddHandler _boek.Click, Async Sub(s, e) Await BoekAsync()
        Dim koppel As New Button With {.Content = "Werknemer koppelen…"}
        koppel.Classes.Add("Secondary")
        ToolTip.SetTip(koppel, "De werknemer van de gekozen lijn aan een medewerker in TALTENIX koppelen (wordt onthouden). Dubbelklik kan ook.")
        AddHandler koppel.Click, Async Sub(s, e) Await KoppelAsync()
        Dim acties As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8, .Margin = New Thickness(0, 10, 0, 0)}
        acties.Children.Add(_boek)
        acties.Children.Add(koppel)
        _melding.VerticalAlignment = VerticalAlignment.Center
        acties.Children.Add(_melding)

        Dim plaats As New Grid With {.RowDefinitions = New RowDefinitions("Auto,Auto,Auto,*,Auto")}
        plaats.Children.Add(rij)
        keuze.Margin = New Thickness(0, 0, 0, 8)
        Grid.SetRow(keuze, 1)
        plaats.Children.Add(keuze)
        optiePaneel.Margin = New Thickness(0, 0, 0, 8)
        Grid.SetRow(optiePaneel, 2)
        plaats.Children.Add(optiePaneel)
        Grid.SetRow(_grid, 3)
        plaats.Children.Add(_grid)
        Grid.SetRow(acties, 4)
        plaats.Children.Add(acties)
        Me.Content = plaats

        ' De opties en keuzes laden.
        Dispatcher.UIThread.Post(Async Sub() Await StartAsync())
    End Sub

    ''' <summary>
    ''' Puts a field label and any number of controls on one horizontal row, all centred vertically.
    ''' </summary>
    Private Shared Function OptieRij(label As String, ParamArray c As Control()) As Control
        Dim p As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 6, .Margin = New Thickness(0, 4, 20, 4)}
        Dim naam As TextBlock = Kaart.CreateTextBlock(label, "FieldLabel")
        naam.VerticalAlignment = VerticalAlignment.Center
        p.Children.Add(naam)
        For Each ctrl In c
            ctrl.VerticalAlignment = VerticalAlignment.Center
            p.Children.Add(ctrl)
        Next
        Return p
    End Function

    ''' <summary>
    ''' Builds a fresh OmzetOpties from the controls at the moment of the call, with a fallback for
    ''' each unusable input. No trip choice (index -1) becomes 0, a wage code that is not selected
    ''' becomes 7 or 1, a break that is not an integer becomes 0, and an unreadable threshold
    ''' becomes 6.0.
    ''' </summary>
    Private Function Opties() As OmzetOpties
        Dim o As New OmzetOpties
        o.Ritten = Math.Max(0, _ritten.SelectedIndex)
        ' De rit neemt de ritlooncode en de werktijd de looncode uit de keuzes (standaard).
        o.RitLooncode = If(TryCast(_ritLooncode.SelectedItem, Looncode)?.Id, 7)
        o.Looncode = If(TryCast(_looncode.SelectedItem, Looncode)?.Id, 1)
        ' For example, "30" gives 30 while "30.5" or an empty box gives 0.
        o.PauzeMinuten = If(Integer.TryParse(_pauze.Text, Nothing), CInt(_pauze.Text), 0)
        Dim vanaf As Double
        ' The comma is swapped for a dot before parsing with the invariant culture. So "5,5" and
        ' "5.5" both give 5.5, while an empty box gives 6.0.
        o.PauzeVanafUren = If(Double.TryParse(If(_pauzeVanaf.Text, "").Replace(",", "."), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, vanaf), vanaf, 6.0)
        o.Kwartier = _kwartier.IsChecked.GetValueOrDefault
        Return o
    End Function

    ''' <summary>
    ''' Recomputes the booking button and the status line from _blokken. For example, three ticked
    ''' ready lines of 2, 1.5 and 4.25 hours give the label "3 lijnen boeken (7.75 u)". The button
    ''' is also gated by the user's access right.
    ''' </summary>
    Private Sub Tel()
        Dim teBoeken As List(Of Werkblok) = Me._blokken.Where(Function(b) b.Kiezen AndAlso b.IsKlaar).ToList
        _boek.Content = If(teBoeken.Count <> 0, VertaalFuncties.VtF($"{teBoeken.Count} lijnen boeken ({teBoeken.Sum(Function(b) b.Uren):0.##} u)"), "Boeken")
        _boek.IsEnabled = teBoeken.Count > 0 AndAlso _diensten.Mag(46, Aanmelding.Toegang.Opt)
        ' Het aantal werknemers in de export dat niet met een TALTENIX-medewerker is gekoppeld.
        Dim nietGekoppeld As Integer = Me._blokken.Where(Function(b) b.MedewerkerId = 0).Select(Function(b) b.Werknemer).Distinct.Count
        ' De lijnen waarop nog beslist moet worden (een melding) of waarvan uren al geboekt zijn.
        Dim naTeKijken As Integer = Me._blokken.Where(Function(b) b.Meldingen.Count > 0).Count
        ' Lines whose hours are already booked, counted separately from the lines that need
        ' checking.
        Dim geboekt As Integer = Me._blokken.Where(Function(b) b.AlGeboekt).Count
        ' Each part after the line count is added only when its count is above zero, so a clean
        ' import shows only "x tikkingen → y lijnen".
        _melding.Text = VertaalFuncties.VtF($"{_tikkingen.Count} tikkingen → {_blokken.Count} lijnen") & If(nietGekoppeld > 0, VertaalFuncties.VtF($" · {nietGekoppeld} werknemer(s) niet gekoppeld"), "") & If(naTeKijken > 0, VertaalFuncties.VtF($" · {naTeKijken} na te kijken"), "") & If(geboekt > 0, VertaalFuncties.VtF($" · {geboekt} al geboekt"), "")
    End Sub

    ''' <summary>
    ''' Sets _laden for the whole load so that filling the combos and the checkbox does not start a
    ''' conversion. Finally clears the flag even when loading fails.
    ''' </summary>
    Private Async Function StartAsync() As Task
        Me._laden = True
        Try
            Me._keuzes = Await Me._diensten.Uren.KeuzesAsync()
            Dim o As OmzetOpties = Await Me._diensten.Uren.OmzetOptiesAsync
            _ritLooncode.ItemsSource = Me._keuzes.Looncodes
            _looncode.ItemsSource = Me._keuzes.Looncodes
            ' A stored value of 5 becomes 2 and a value of -1 becomes 0, keeping the index inside
            ' the three trip choices.
            _ritten.SelectedIndex = Math.Max(0, Math.Min(2, o.Ritten))
            ' A stored wage code that is not in the list leaves the combo empty, and Opties then
            ' falls back to its default.
            _ritLooncode.SelectedItem = Me._keuzes.Looncodes.FirstOrDefault(Function(x) x.Id = o.RitLooncode)
            _looncode.SelectedItem = Me._keuzes.Looncodes.FirstOrDefault(Function(x) x.Id = o.Looncode)
            _pauze.Text = o.PauzeMinuten.ToString
            ' For example, 6 is shown as "6" and 5.5 as "5.5" or "5,5" depending on the culture;
            ' Opties reads both forms back.
            _pauzeVanaf.Text = o.PauzeVanafUren.ToString("0.#")
            _kwartier.IsChecked = o.Kwartier
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("Laden lukte niet: ") & ex.Message
        Finally
            Me._laden = False
        End Try
    End Function

    ''' <summary>
    ''' Needs the hosting TopLevel for the file picker. A cancelled pick, or a file with no local
    ''' path, leaves everything unchanged.
    ''' </summary>
    Private Async Function KiesAsync() As Task
        Dim tl As TopLevel = TopLevel.GetTopLevel(Me)
        If tl Is Nothing Then Return
        Dim gekozen = Await tl.StorageProvider.OpenFilePickerAsync(New FilePickerOpenOptions With {.Title = VertaalFuncties.Vt("Export van TaltenixTrack of tijdsregistratie"), .AllowMultiple = False, .FileTypeFilter = New FilePickerFileType() {New FilePickerFileType(VertaalFuncties.Vt("Excel of CSV")) With {.Patterns = {"*.xlsx", "*.csv", "*.txt"}}}})
        Dim pad As String = gekozen?.FirstOrDefault?.TryGetLocalPath
        If String.IsNullOrEmpty(pad) Then Return
        _bestand.Text = pad
        Await LeesAsync(pad)
    End Function

    ''' <summary>De tikkingen van de gekozen periode uit TaltenixMobile: rechtstreeks uit de clouddatabase,
    ''' anders via de export. Enkel lezend: medewerker en project komen uit de MAPPING.</summary>
    Friend Async Function CloudAsync(Optional van As Date? = Nothing, Optional tot As Date? = Nothing) As Task
        ' Dates passed by a caller are written into the pickers, so the label and the read use the
        ' same range.
        If van.HasValue Then _van.SelectedDate = van
        If tot.HasValue Then _tot.SelectedDate = tot
        ' A non-empty setting selects the direct database read; an empty one selects the export
        ' download.
        Dim c As String = Instellingen.Huidig.CloudRechtstreeks
        ' An empty picker counts as today.
        Dim vanDt As Date = If(_van.SelectedDate, Date.Today).Date
        Dim totDt As Date = If(_tot.SelectedDate, Date.Today).Date
        ' A reversed range stops here before any sign-in or network call. Equal dates are allowed
        ' and read a single day.
        If totDt < vanDt Then _melding.Text = "De einddatum ligt voor de begindatum." : Return
        _melding.Text = "Tikkingen ophalen…"
        Try
            ' Eerst de aanmelding bij TaltenixMobile.
            Dim m As TaltenixMobileVerbinding = Await Me._diensten.TaltenixMobile.SyncAanmeldingAsync()
            Dim bron As TikkingImport
            If c <> "" Then
                ' Voorkeur: rechtstreeks de clouddatabase.
                bron = Await Me._diensten.Uren.LeesCloudAsync(c, m.Bedrijf, vanDt, totDt, "MAPPING")
            Else
                ' Fallback: de export ophalen.
                bron = Await Me._diensten.Uren.LeesExportAsync(If(Instellingen.Huidig.TaltenixMobileExportUrl <> "", Instellingen.Huidig.TaltenixMobileExportUrl, "https://www.tikkingen.example/Util/ErpExport.ashx"), m, vanDt, totDt)
            End If
            Dim bestand As TikkingImport = bron
            ' The file box shows the source and the range read, since there is no file path in
            ' this case.
            _bestand.Text = VertaalFuncties.VtF($"TaltenixMobile {m.Bedrijf}: {vanDt:dd/MM/yyyy} – {totDt:dd/MM/yyyy} ({If(c <> "", VertaalFuncties.Vt("clouddatabase"), "export")}, enkel gelezen)")
            _tikkingen = bestand.Tikkingen
            Await OmzettenAsync()
            ' Runs after OmzettenAsync has written the counts, so up to three source messages are
            ' added after them.
            If bestand.Meldingen.Count > 0 Then _melding.Text &= " " & String.Join(" ", bestand.Meldingen.Take(3).Select(Function(x) VertaalFuncties.Vt(x)))
        Catch ex As Exception
            ' Catches sign-in and read failures. In that case _tikkingen and the grid keep their
            ' earlier contents, because conversion errors are handled inside OmzettenAsync.
            _melding.Text = VertaalFuncties.Vt("Ophalen lukte niet: ") & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Follows the same steps as CloudAsync, but for a local path. Friend access allows callers
    ''' outside this view to open a file directly.
    ''' </summary>
    Friend Async Function LeesAsync(pad As String) As Task
        _melding.Text = "Inlezen…"
        Try
            _bestand.Text = pad
            Dim bestand As TikkingImport = Await Me._diensten.Uren.LeesAsync(pad)
            _tikkingen = bestand.Tikkingen
            Await OmzettenAsync()
            If bestand.Meldingen.Count > 0 Then _melding.Text &= " " & String.Join(" ", bestand.Meldingen.Take(3).Select(Function(x) VertaalFuncties.Vt(x)))
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("Inlezen lukte niet: ") & ex.Message
        End Try
    End Function

    ''' <summary>Zet de tikkingen om in werkblokken en toont ze in het raster.</summary>
    Private Async Function OmzettenAsync() As Task
        ' _laden is true while StartAsync fills the combos and the checkbox, and each of those
        ' fires a change event. Without this guard every such event would rebuild the lines
        ' from half-loaded options. With no punches there is nothing to convert, so the grid
        ' and the counts are emptied.
        If Me._laden Then Return
        If Me._tikkingen.Count = 0 Then
            Me._blokken = New List(Of Werkblok)
            _grid.ItemsSource = Me._blokken
            Tel()
            Return
        End If
        Try
            ' Opties is read at this moment, so each conversion uses the current control values.
            Me._blokken = TikkingOmzetter.Zet(Me._tikkingen, Opties)
            ' The match runs before the grid is bound and before Tel counts, so the grid and the
            ' counts show its result.
            Await Me._diensten.Uren.KoppelAsync(Me._blokken)   ' match aan de uren
            _grid.ItemsSource = Me._blokken
            Tel()
        Catch ex As Exception
            ' If the match fails after Zet, _blokken already holds the new list while the grid
            ' keeps its earlier binding.
            _melding.Text = VertaalFuncties.Vt("Omzetten lukte niet: ") & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Needs a selected line. The dialog preselects the current employee, or none when no employee
    ''' has that Id. Only the second button (result 1) stores the mapping.
    ''' </summary>
    Private Async Function KoppelAsync() As Task
        Dim b As Werkblok = TryCast(_grid.SelectedItem, Werkblok)
        If b Is Nothing Then _melding.Text = "Kies eerst een lijn." : Return
        Dim keuze As New ComboBox With {.ItemsSource = Me._keuzes.Medewerkers, .MinWidth = 300, .SelectedItem = Me._keuzes.Medewerkers.FirstOrDefault(Function(x) x.Id = b.MedewerkerId)}
        Dim d As New StackPanel With {.Spacing = 8}
        d.Children.Add(Kaart.CreateTextBlock(VertaalFuncties.VtF($"Werknemer in de export: {b.Werknemer}") & If(b.Badge <> "", $" (badge {b.Badge})", ""), "Muted"))
        d.Children.Add(keuze)
        If Await Dialoog.ToonAsync(Me, "Werknemer koppelen", d, 440, "Annuleren", "Koppelen") <> 1 Then Return
        Dim m = TryCast(keuze.SelectedItem, Medewerker)
        If m Is Nothing Then Return
        ' The mapping is keyed on the employee name from the export, so it applies to every line
        ' with that name, now and in later imports.
        Await Me._diensten.Uren.OnthoudKoppelingAsync(b.Werknemer, m.Id)
        ' Sets the tick on the current objects. OmzettenAsync then builds a new list of lines.
        For Each x As Werkblok In Me._blokken.Where(Function(y) y.Werknemer = b.Werknemer)
            x.Kiezen = True
        Next
        Await OmzettenAsync()   ' herberekent en toont opnieuw
    End Function

    ''' <summary>
    ''' Books only the lines that are ticked and ready. Lines that still have a message are booked
    ''' too, but the confirmation question counts them.
    ''' </summary>
    Private Async Function BoekAsync() As Task
        ' Applies a tick that is still being edited, so Kiezen is current before the lines are
        ' selected.
        _grid.CommitEdit()
        Dim teBoeken As List(Of Werkblok) = Me._blokken.Where(Function(b) b.Kiezen AndAlso b.IsKlaar).ToList
        If teBoeken.Count = 0 Then Return
        Dim naTeKijken As Integer = teBoeken.Where(Function(b) b.Meldingen.Count > 0).Count
        If Await Dialoog.VraagAsync(Me, "Uren boeken", VertaalFuncties.VtF($"{teBoeken.Count} lijnen ({teBoeken.Sum(Function(b) b.Uren):0.##} u) boeken als uren (bron track & trace)?") & If(naTeKijken > 0, VertaalFuncties.VtF($" Bij {naTeKijken} ervan staat nog een melding."), ""), "Annuleren", "Boeken") <> 1 Then Return
        Try
            ' De gekozen opties bewaren voor een volgende keer.
            Await Me._diensten.Uren.BewaarOmzetOptiesAsync(Opties)
            ' Item1 is the number of lines booked and Item2 holds the reasons for lines that were
            ' not booked.
            Dim r = Await Me._diensten.Uren.BoekAsync(teBoeken)
            ' Het raster verversen zodat de toestand van de geboekte lijnen klopt.
            _grid.ItemsSource = Nothing
            _grid.ItemsSource = Me._blokken
            Tel()
            ' Shows at most five reasons, separated by " | ".
            Me._melding.Text = VertaalFuncties.VtF($"{r.Item1} lijnen geboekt.") & If(r.Item2.Count > 0, VertaalFuncties.Vt(" Niet geboekt: ") & String.Join(" | ", r.Item2.Take(5)), "")
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("Boeken lukte niet: ") & ex.Message
        End Try
    End Function

End Class
