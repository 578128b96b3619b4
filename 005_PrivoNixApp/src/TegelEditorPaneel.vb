' Builds an Avalonia editing panel for one dashboard tile, with a scrollable form on the left and
' a live preview on the right. Vul copies the tile's Instelling into the controls, Lees copies the
' controls back, and ToonZichtbaar shows only the rows that apply to the chosen shape and dataset.
' Control events are ignored while _bezig is set; otherwise they call Gewijzigd, which restarts a
' 450 ms timer whose tick runs ToonVoorbeeld, so a burst of edits produces one preview. Filter
' rows are built by VoegFilterToe, kept in _filterRegels and load their value suggestions
' asynchronously.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Dashboards

Friend Class TegelEditorPaneel
    Inherits Grid

    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Holds the datasets sorted by Groepvolgorde, then group, then name; Vul falls back to its
    ''' first entry, so the list must not be empty.
    ''' </summary>
    Private ReadOnly _datasets As List(Of DashboardDataset)
    Private ReadOnly _tegel As DashboardTegel

    ''' <summary>
    ''' Set by Vul for its whole run so that selection and text events raised by filling controls
    ''' from code do not read back, reset settings or schedule a preview.
    ''' </summary>
    Private _bezig As Boolean

#Region "Velden"

    Private ReadOnly _titel As New TextBox
    Private ReadOnly _dataset As New ComboBox With {.HorizontalAlignment = HorizontalAlignment.Stretch}
    Private ReadOnly _uitleg As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _vormen As New WrapPanel With {.Orientation = Orientation.Horizontal}
    Private ReadOnly _maat As New ComboBox With {.HorizontalAlignment = HorizontalAlignment.Stretch}
    Private ReadOnly _maat2 As New ComboBox With {.HorizontalAlignment = HorizontalAlignment.Stretch}
    Private ReadOnly _groep As New ComboBox With {.HorizontalAlignment = HorizontalAlignment.Stretch}
    Private ReadOnly _reeks As New ComboBox With {.HorizontalAlignment = HorizontalAlignment.Stretch}

    Private ReadOnly _datum As New ComboBox With {.HorizontalAlignment = HorizontalAlignment.Stretch}
    Private ReadOnly _periode As New ComboBox With {.HorizontalAlignment = HorizontalAlignment.Stretch}
    Private ReadOnly _van As New CalendarDatePicker
    Private ReadOnly _tot As New CalendarDatePicker
    Private ReadOnly _vergelijk As New ComboBox With {.HorizontalAlignment = HorizontalAlignment.Stretch}
    Private ReadOnly _doel As New TextBox With {.Watermark = "bv. 50000"}
    ''' <summary>
    ''' These eight counts must match the list Vul checks when restoring Top; a saved value outside
    ''' them is shown as 10.
    ''' </summary>
    Private ReadOnly _top As New ComboBox With {.ItemsSource = New Integer() {3, 5, 8, 10, 15, 20, 30, 50}}
    Private ReadOnly _filters As New StackPanel With {.Spacing = 6}
    Private ReadOnly _filterRegels As New List(Of FilterRegel)
    Private ReadOnly _mijn As New CheckBox
    Private ReadOnly _kleuren As New WrapPanel With {.Orientation = Orientation.Horizontal}
    Private ReadOnly _breedte As New ComboBox With {.ItemsSource = New String() {"1 kolom", "2 kolommen", "3 kolommen", "4 kolommen (vol)"}}
    Private ReadOnly _hoogte As New ComboBox With {.ItemsSource = New String() {"1 rij", "2 rijen", "3 rijen"}}
    Private ReadOnly _notitie As New TextBox With {.Watermark = "Uitleg bij de ⓘ van de titel (mag leeg)", .AcceptsReturn = True, .TextWrapping = TextWrapping.Wrap, .Height = 54}

    Private ReadOnly _voorbeeld As New ContentControl
    ''' <summary>
    ''' Debounce timer: Gewijzigd restarts it on each edit, and its tick stops it and draws the
    ''' preview once.
    ''' </summary>
    Private ReadOnly _pauze As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(450)}

    ''' <summary>
    ''' Wrapper panels returned by the veld helper; ToonZichtbaar toggles their IsVisible, and Lees
    ''' reads the visibility of _rijMaat2 and _rijReeks to decide whether to keep those values.
    ''' </summary>
    Private _rijMaat2, _rijGroep, _rijReeks, _rijDatum, _rijPeriode, _rijVanTot As Control
    Private _rijVergelijk, _rijDoel, _rijTop, _rijMijn As Control

    Private Shared ReadOnly Kleurkeuzes As String() = {"#0A72C2", "#81C019", "#E3A21A", "#D64545", "#7E57C2", "#26A69A", "#5F6773"}

#End Region

    Public Sub New(d As Diensten, datasets As List(Of DashboardDataset), t As DashboardTegel)
        _diensten = d
        ' Groups with no special rank get 0 and come first alphabetically, followed by the two
        ' groups ranked 8 and 9.
        _datasets = datasets.OrderBy(Function(x) Groepvolgorde(x.Groep)).ThenBy(Function(x) x.Groep).ThenBy(Function(x) x.Naam).ToList()
        _tegel = t

        ColumnDefinitions = New ColumnDefinitions("420,24,*")
        Height = 560

        Dim form As New StackPanel With {.Spacing = 8}

        ' Wraps a control with a label, appends it to the form in call order and returns the
        ' wrapper, so the form follows the order of these calls.
        Dim veld = Function(label As String, c As Control) As Control
                       Dim s As New StackPanel With {.Spacing = 3}
                       s.Children.Add(Kaart.CreateTextBlock(label, "FieldLabel"))
                       s.Children.Add(c)
                       form.Children.Add(s)
                       Return s
                   End Function

        _uitleg.TextWrapping = TextWrapping.Wrap
        _uitleg.FontSize = 11
        Dim sectieOmschrijving As New StackPanel With {.Spacing = 3}
        sectieOmschrijving.Children.Add(_dataset)
        sectieOmschrijving.Children.Add(_uitleg)
        veld("Gegevens", sectieOmschrijving)

        For Each s In PrivoNix.Dashboards.TegelVorm.Alle
            Dim keuze = s
            Dim b As New Button With {.Content = s.Item2, .Tag = keuze.Item1,
                                      .Margin = New Thickness(0, 0, 6, 6), .Padding = New Thickness(10, 4)}
            b.Classes.Add("Secondary")
            ' Each shape button passes its key (Item1 of the TegelVorm entry) to KiesVorm, while
            ' Item2 is only the button caption.
            AddHandler b.Click, Sub() KiesVorm(keuze.Item1)
            _vormen.Children.Add(b)
        Next
        veld("Vorm", _vormen)

        veld("Meetwaarde", _maat)
        _rijMaat2 = veld("Tweede meetwaarde (ernaast)", _maat2)

        _rijGroep = veld("Groeperen", _groep)
        _rijReeks = veld("Opsplitsen per (gestapeld, een lijn per waarde)", _reeks)

        _rijDatum = veld("Datum voor de periode", _datum)
        _rijPeriode = veld("Periode", _periode)

        Dim sectieBereik As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        sectieBereik.Children.Add(_van)
        sectieBereik.Children.Add(Kaart.CreateTextBlock("tot", "Muted"))
        sectieBereik.Children.Add(_tot)
        _rijVanTot = veld("Van … tot …", sectieBereik)

        _rijVergelijk = veld("Vergelijken", _vergelijk)
        _rijDoel = veld("Doel", _doel)
        _rijTop = veld("Hoeveel tonen (de rest wordt ‘Overige’)", _top)

        Dim nieuwFilter As New Button With {.Content = "+  Filter"}
        nieuwFilter.Classes.Add("Ghost")
        AddHandler nieuwFilter.Click, Sub()
                                          VoegFilterToe(New TegelFilter)
                                          Gewijzigd()
                                      End Sub
        Dim sectieFilters As New StackPanel With {.Spacing = 4}
        sectieFilters.Children.Add(_filters)
        sectieFilters.Children.Add(nieuwFilter)
        veld("Filters", sectieFilters)

        _mijn.Content = "Enkel mijn …"
        _rijMijn = veld("Voor wie", _mijn)

        veld("Titel (leeg = automatisch)", _titel)

        For Each kleur In Kleurkeuzes
            Dim k = kleur
            Dim b As New Button With {.Width = 26, .Height = 26, .Margin = New Thickness(0, 0, 6, 0),
                                      .Background = Thema.Borstel(k), .Tag = k,
                                      .CornerRadius = New CornerRadius(13), .BorderThickness = New Thickness(0)}
            AddHandler b.Click, Sub()
                                    ' The first colour in Kleurkeuzes is stored as an empty
                                    ' string, and ToonKleuren maps an empty Kleur back to that
                                    ' colour when marking the selection.
                                    _tegel.Instelling.Kleur = If(k = "#0A72C2", "", k)
                                    ToonKleuren()
                                    Gewijzigd()
                                End Sub
            _kleuren.Children.Add(b)
        Next
        veld("Kleur", _kleuren)

        Dim sectieMaat As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        sectieMaat.Children.Add(_breedte)
        sectieMaat.Children.Add(_hoogte)
        veld("Grootte op het bord", sectieMaat)

        veld("Notitie", _notitie)

        Dim links As New ScrollViewer With {.Content = form, .Padding = New Thickness(0, 0, 14, 0)}
        Children.Add(links)

        Dim rechts As New StackPanel With {.Spacing = 6}
        rechts.Children.Add(Kaart.CreateTextBlock("Voorbeeld", "SectionTitle"))
        Dim hint = Kaart.CreateTextBlock("Met de echte cijfers. Klikken op een staaf of regel opent later de lijst.", "Muted")
        hint.TextWrapping = TextWrapping.Wrap
        rechts.Children.Add(hint)
        rechts.Children.Add(_voorbeeld)
        Grid.SetColumn(rechts, 2)
        Children.Add(rechts)

        ' Periode and Vergelijk lists are filled once here; Vul reuses these same lists through
        ' their ItemsSource instead of rebuilding them.
        _dataset.ItemsSource = _datasets.Select(Function(x) New EditorKeuze With {.Sleutel = x.Sleutel, .Tekst = $"{x.Groep} › {x.Naam}"}).ToList()
        _periode.ItemsSource = PrivoNix.Dashboards.Periodes.Alle.Select(Function(x) New EditorKeuze With {.Sleutel = x.Item1, .Tekst = x.Item2}).ToList()
        _vergelijk.ItemsSource = PrivoNix.Dashboards.Vergelijkingen.Alle.Select(Function(x) New EditorKeuze With {.Sleutel = x.Item1, .Tekst = x.Item2}).ToList()

        ' Choosing another dataset discards the measure, grouping, series, date field, filters and
        ' the Mijn flag and loads that dataset's defaults, because keys from the old dataset may
        ' not exist in the new one.
        AddHandler _dataset.SelectionChanged, Sub()
                                                  If _bezig Then Return
                                                  Dim ds = Gekozen()
                                                  If ds Is Nothing Then Return
                                                  With _tegel.Instelling
                                                      .Dataset = ds.Sleutel
                                                      .Maat = ds.StandaardMaat
                                                      .Maat2 = ""
                                                      .Reeks = ""
                                                      .DatumVeld = ""
                                                      .Filters.Clear()
                                                      .Mijn = False
                                                      .Groep = ds.StandaardGroep
                                                      .Periode = ds.StandaardPeriode
                                                  End With
                                                  Vul()
                                                  Gewijzigd()
                                              End Sub
        ' Lees runs first so ToonZichtbaar works on the updated Instelling and the currently
        ' selected keys, and only then is a preview scheduled.
        For Each c In New ComboBox() {_maat, _maat2, _groep, _reeks, _datum, _periode, _vergelijk, _top, _breedte, _hoogte}
            AddHandler c.SelectionChanged, Sub()
                                               If _bezig Then Return
                                               Lees()
                                               ToonZichtbaar()
                                               Gewijzigd()
                                           End Sub
        Next
        AddHandler _van.SelectedDateChanged, Sub()
                                                 If _bezig Then Return
                                                 Lees()
                                                 Gewijzigd()
                                             End Sub
        AddHandler _tot.SelectedDateChanged, Sub()
                                                 If _bezig Then Return
                                                 Lees()
                                                 Gewijzigd()
                                             End Sub
        ' Text edits only schedule a preview; their values reach the Instelling when ToonVoorbeeld
        ' calls Lees.
        For Each t2 In New TextBox() {_titel, _doel, _notitie}
            AddHandler t2.TextChanged, Sub()
                                           If _bezig Then Return
                                           Gewijzigd()
                                       End Sub
        Next
        AddHandler _mijn.IsCheckedChanged, Sub()
                                               If _bezig Then Return
                                               Gewijzigd()
                                           End Sub

        AddHandler _pauze.Tick, Sub()
                                    _pauze.Stop()
                                    ToonVoorbeeld()
                                End Sub

        ' Controls must be filled before the first preview, since ToonVoorbeeld starts with Lees
        ' and would otherwise read empty controls back into the tile.
        Vul()
        ToonVoorbeeld()
    End Sub

    '------------------------------------------------------------------
    ' Wat de editor leest en toont
    '------------------------------------------------------------------

    Private Shared Function Groepvolgorde(groep As String) As Integer
        ' Returns a sort rank: "Eigen tabellen" 8, the other named group 9, every other group 0.
        Select Case groep
            Case "Eigen tabellen" : Return 8
            Case "TALTENIX Inzicht" : Return 9
            Case Else : Return 0
        End Select
    End Function

    ''' <summary>
    ''' Maps the selected EditorKeuze back to its dataset by key; returns Nothing when nothing is
    ''' selected.
    ''' </summary>
    Private Function Gekozen() As DashboardDataset
        Dim k = TryCast(_dataset.SelectedItem, EditorKeuze)
        Return If(k Is Nothing, Nothing, _datasets.FirstOrDefault(Function(x) x.Sleutel = k.Sleutel))
    End Function

    Private Shared Sub Zet(c As ComboBox, keuzes As List(Of EditorKeuze), gezochteSleutel As String)
        c.ItemsSource = keuzes
        ' Selects the choice whose key equals the wanted key (Nothing counts as ""), otherwise the
        ' first choice; with an empty list nothing is selected.
        c.SelectedItem = If(keuzes.FirstOrDefault(Function(k) k.Sleutel = (If(gezochteSleutel, ""))), keuzes.FirstOrDefault())
    End Sub

    Private Shared Function Sleutel(c As ComboBox) As String
        ' Returns "" when nothing is selected, which Lees and ToonZichtbaar treat as no choice.
        Return If(TryCast(c.SelectedItem, EditorKeuze)?.Sleutel, "")
    End Function

    Private Sub Vul()
        ' The Finally block clears _bezig even when filling throws, so the editor's events do not
        ' stay muted.
        _bezig = True
        Try
            Dim t = _tegel.Instelling
            Dim ds = _datasets.FirstOrDefault(Function(x) x.Sleutel = t.Dataset)
            ' A dataset key that no longer exists is replaced by the first dataset, and that key
            ' is written back into the Instelling.
            If ds Is Nothing Then ds = _datasets(0) : t.Dataset = ds.Sleutel

            _dataset.SelectedItem = CType(_dataset.ItemsSource, List(Of EditorKeuze)).FirstOrDefault(Function(k) k.Sleutel = ds.Sleutel)

            _uitleg.Text = VertaalFuncties.Vt(ds.Uitleg)

            ' Only measures that DashboardHulp.MagMaat allows for these services are offered, both
            ' as first and as second measure.
            Dim maten = ds.Maten.Where(Function(m) DashboardHulp.MagMaat(_diensten, m)) _
                                .Select(Function(m) New EditorKeuze With {.Sleutel = m.Sleutel, .Tekst = VertaalFuncties.Vt(m.Naam)}).ToList()
            Zet(_maat, maten, If(String.IsNullOrEmpty(t.Maat), ds.StandaardMaat, t.Maat))
            ' The "(geen)" entry has an empty key, so an empty Maat2 selects it and Lees stores ""
            ' for it.
            Zet(_maat2, New EditorKeuze() {New EditorKeuze With {.Tekst = "(geen)"}}.Concat(maten).ToList(), t.Maat2)

            Dim datumvelden = ds.Datumvelden
            ' Time groupings are only offered when the dataset has a default date or at least one
            ' date field.
            Dim heeftPeriode = (ds.Datum <> "" OrElse datumvelden.Count > 0)

            Dim groepen As New List(Of EditorKeuze)
            If heeftPeriode Then
                groepen.AddRange(Tijdgroep.Alle.Select(Function(x) New EditorKeuze With {.Sleutel = x.Item1, .Tekst = VertaalFuncties.Vt(x.Item2)}))
            End If
            ' Non-date fields are offered as "Per …" groupings and date fields as "Per dag: …",
            ' all in the same list after the time groupings.
            groepen.AddRange(ds.Velden.Where(Function(v) v.Soort <> "datum").Select(Function(v) _
                             New EditorKeuze With {.Sleutel = v.Sleutel, .Tekst = VertaalFuncties.Vt("Per ") & VertaalFuncties.Vt(v.Naam).ToLowerInvariant()}))
            groepen.AddRange(datumvelden.Select(Function(v) _
                             New EditorKeuze With {.Sleutel = v.Sleutel, .Tekst = VertaalFuncties.Vt("Per dag: ") & VertaalFuncties.Vt(v.Naam).ToLowerInvariant()}))
            Zet(_groep, groepen, If(String.IsNullOrEmpty(t.Groep), ds.StandaardGroep, t.Groep))
            Zet(_reeks, New EditorKeuze() {New EditorKeuze With {.Tekst = "(niet opsplitsen)"}}.Concat(
                          ds.Velden.Where(Function(v) v.Soort <> "datum").Select(Function(v) _
                              New EditorKeuze With {.Sleutel = v.Sleutel, .Tekst = VertaalFuncties.Vt(v.Naam)})).ToList(), t.Reeks)

            Dim datumlijst = datumvelden.Select(Function(v) New EditorKeuze With {.Sleutel = v.Sleutel, .Tekst = v.Naam & If(v.Sleutel = ds.Datum, " (standaard)", "")}).ToList()
            ' With no default date, an empty-key entry is inserted first so the tile can stay
            ' without a date filter; empty DatumVeld then selects it.
            If ds.Datum = "" Then datumlijst.Insert(0, New EditorKeuze With {.Sleutel = "", .Tekst = "(geen: alles zoals nu)"})
            Zet(_datum, datumlijst, If(String.IsNullOrEmpty(t.DatumVeld), ds.Datum, t.DatumVeld))
            Zet(_periode, CType(_periode.ItemsSource, List(Of EditorKeuze)), t.Periode)
            _van.SelectedDate = t.Van
            _tot.SelectedDate = t.Tot
            Zet(_vergelijk, CType(_vergelijk.ItemsSource, List(Of EditorKeuze)), t.Vergelijk)
            ' Doel is shown in nl-BE format with at most two decimals, so 50000.5 appears as
            ' "50000,5", the form Lees parses back.
            _doel.Text = If(t.Doel Is Nothing, "", t.Doel.Value.ToString("0.##", System.Globalization.CultureInfo.GetCultureInfo("nl-BE")))
            _top.SelectedItem = If(New Integer() {3, 5, 8, 10, 15, 20, 30, 50}.Contains(t.Top), CObj(t.Top), CObj(10))

            ' Old filter rows are removed before rebuilding from the Instelling, so _filterRegels
            ' and the panel stay in step.
            _filters.Children.Clear()
            _filterRegels.Clear()
            For Each f In t.Filters
                VoegFilterToe(f)
            Next
            _mijn.Content = If(ds.MijnTekst <> "", ds.MijnTekst, "Enkel mijn …")
            Dim verplicht = DashboardHulp.ForceerMijn(_diensten, ds)
            ' The box is checked when the tile asks for it or when ForceerMijn requires it; when
            ' forced it is disabled, and Lees then stores Mijn as False.
            _mijn.IsChecked = If(t.Mijn, True, verplicht)
            _mijn.IsEnabled = Not verplicht
            ToolTip.SetTip(_mijn, If(verplicht, "Je mag in TALTENIX enkel je eigen documenten zien.", Nothing))
            _titel.Text = t.Titel
            ' The watermark shows the automatic title built from dataset, shape, measure and
            ' grouping, which applies when Titel is left empty.
            _titel.Watermark = DashboardHulp.Titel(ds, New TegelInstelling With {
                                                       .Dataset = t.Dataset, .Vorm = t.Vorm, .Maat = t.Maat, .Groep = t.Groep})
            _notitie.Text = t.Notitie
            ' Size values are clamped onto the lists: Breedte 5 gives Min(3, 4) = 3, "4 kolommen
            ' (vol)"; Breedte 0 gives Max(0, -1) = 0, "1 kolom".
            _breedte.SelectedIndex = Math.Max(0, Math.Min(3, _tegel.Breedte - 1))
            _hoogte.SelectedIndex = Math.Max(0, Math.Min(2, _tegel.Hoogte - 1))

            ToonKleuren()
            ToonZichtbaar()
        Finally
            _bezig = False
        End Try
    End Sub

    Private Sub ToonKleuren()
        Dim geselecteerd = If(_tegel.Instelling.Kleur = "", "#0A72C2", _tegel.Instelling.Kleur)
        For Each k As Button In _kleuren.Children.OfType(Of Button)()
            Dim actief = String.Equals(CStr(k.Tag), geselecteerd, StringComparison.OrdinalIgnoreCase)
            ' Only the active colour gets a 3-pixel border; the comparison ignores case, so a
            ' lower-case hex value still matches its button.
            k.BorderThickness = New Thickness(If(actief, 3, 0))
            k.BorderBrush = Thema.Borstel("#1F2933")
        Next
    End Sub

    Private Sub KiesVorm(vorm As String)
        ' Lees runs before the shape changes so edits not yet read back survive the Vul at the
        ' end, which refills every control from the Instelling.
        Lees()
        With _tegel.Instelling
            Dim vorige = .Vorm
            .Vorm = vorm
            ' Leaving kpi from a 1×1 tile grows it to 2×2; choosing kpi from another shape always
            ' shrinks it to 1×1, whatever its size.
            If vorige = "kpi" AndAlso vorm <> "kpi" AndAlso _tegel.Breedte = 1 AndAlso _tegel.Hoogte = 1 Then
                _tegel.Breedte = 2
                _tegel.Hoogte = 2
            End If
            If vorm = "kpi" AndAlso vorige <> "kpi" Then
                _tegel.Breedte = 1
                _tegel.Hoogte = 1
            End If
            Dim ds = Gekozen()
            ' Bar and ring shapes do not keep a time grouping: it becomes the first non-date
            ' field, or stays as it was if the dataset has none.
            If ds IsNot Nothing AndAlso (vorm = "balk" OrElse vorm = "ring") AndAlso PrivoNix.Dashboards.Tijdgroep.IsTijd(.Groep) Then
                .Groep = If(ds.Velden.FirstOrDefault(Function(v) v.Soort <> "datum")?.Sleutel, .Groep)
            End If
            ' A line shape with a non-time grouping switches to monthly time grouping, but only
            ' when the dataset has a date to group on.
            If ds IsNot Nothing AndAlso vorm = "lijn" AndAlso Not PrivoNix.Dashboards.Tijdgroep.IsTijd(.Groep) _
               AndAlso (ds.Datum <> "" OrElse ds.Datumvelden.Count > 0) Then
                .Groep = "tijd:maand"
            End If
        End With
        Vul()
        Gewijzigd()
    End Sub

    Private Sub ToonZichtbaar()
        Dim t = _tegel.Instelling
        Dim ds = Gekozen()
        For Each b As Button In _vormen.Children.OfType(Of Button)()
            If CStr(b.Tag) = t.Vorm Then
                If Not b.Classes.Contains("Actief") Then b.Classes.Add("Actief")
            Else
                b.Classes.Remove("Actief")
            End If
        Next
        Dim maatKpi = (t.Vorm = "kpi")
        Dim groepBedrag = PrivoNix.Dashboards.Tijdgroep.IsTijd(Sleutel(_groep))
        _rijMaat2.IsVisible = (t.Vorm = "lijn" OrElse t.Vorm = "staaf" OrElse t.Vorm = "tabel")
        _rijGroep.IsVisible = Not maatKpi
        _rijReeks.IsVisible = (t.Vorm = "lijn" OrElse t.Vorm = "staaf")
        ' The date picker row appears only with at least one date field and either several of them
        ' or no default date; one field that is the default hides it.
        _rijDatum.IsVisible = (ds IsNot Nothing AndAlso ds.Datumvelden.Count > 0 AndAlso (ds.Datumvelden.Count > 1 OrElse ds.Datum = ""))
        ' Period is offered when a date field is chosen, or when a default date exists and the
        ' date row is hidden, as in the one-default-field case above.
        Dim tonenPeriode = (ds IsNot Nothing AndAlso (Sleutel(_datum) <> "" OrElse (ds.Datum <> "" AndAlso Not _rijDatum.IsVisible)))
        _rijPeriode.IsVisible = tonenPeriode
        _rijVanTot.IsVisible = (tonenPeriode AndAlso Sleutel(_periode) = "eigen")
        _rijVergelijk.IsVisible = maatKpi
        ' Without parentheses this reads as (kpi with "doel" comparison) or any line shape; a line
        ' shows a target regardless of comparison.
        _rijDoel.IsVisible = (maatKpi AndAlso Sleutel(_vergelijk) = "doel") OrElse t.Vorm = "lijn"
        ' Top is hidden for kpi and for time groupings, where every period is shown.
        _rijTop.IsVisible = Not maatKpi AndAlso Not groepBedrag
        _rijMijn.IsVisible = (ds IsNot Nothing AndAlso ds.MijnMogelijk)
    End Sub

    '------------------------------------------------------------------
    ' Wat de editor de instelling geeft
    '------------------------------------------------------------------

    Public Sub Lees()
        ' Writes every control back into _tegel.Instelling and the tile size; public, so callers
        ' can take the edited values.
        Dim t = _tegel.Instelling
        Dim ds = Gekozen()
        If ds IsNot Nothing Then t.Dataset = ds.Sleutel
        t.Titel = If(_titel.Text, "").Trim()
        t.Maat = Sleutel(_maat)
        ' Hidden rows yield an empty value, so Maat2 and Reeks are cleared when the shape does not
        ' use them; this relies on ToonZichtbaar having set visibility.
        t.Maat2 = If(_rijMaat2.IsVisible, Sleutel(_maat2), "")
        t.Groep = Sleutel(_groep)
        t.Reeks = If(_rijReeks.IsVisible, Sleutel(_reeks), "")
        Dim datum = Sleutel(_datum)
        ' A date field equal to the dataset default is stored as "", so the tile keeps following
        ' the dataset's default.
        t.DatumVeld = If(ds IsNot Nothing AndAlso datum = ds.Datum, "", datum)
        ' With no period selected the tile gets "12maanden".
        t.Periode = If(Sleutel(_periode) = "", "12maanden", Sleutel(_periode))
        t.Van = _van.SelectedDate
        t.Tot = _tot.SelectedDate
        t.Vergelijk = Sleutel(_vergelijk)
        Dim doel As Double
        ' Euro signs and spaces are stripped and the rest parsed in nl-BE, so "€ 50.000,5" gives
        ' 50000.5; text that does not parse leaves Doel as Nothing.
        t.Doel = If(Double.TryParse(If(_doel.Text, "").Replace("€", "").Replace(" ", "").Trim(),
                                    Globalization.NumberStyles.Number, Globalization.CultureInfo.GetCultureInfo("nl-BE"), doel), New Double?(doel), Nothing)
        t.Top = If(TypeOf _top.SelectedItem Is Integer, CInt(_top.SelectedItem), 10)
        t.Mijn = (_mijn.IsChecked.GetValueOrDefault() AndAlso _mijn.IsEnabled)
        t.Notitie = If(_notitie.Text, "").Trim()
        ' Values are split on ';', trimmed, emptied ones dropped, "(leeg)" turned into "" and
        ' duplicates removed: "a; (leeg); a" gives {"a", ""}; rows without a field or values are
        ' discarded.
        t.Filters = _filterRegels.Select(Function(f) New TegelFilter With {
                                            .Veld = If(TryCast(f.Veld.SelectedItem, EditorKeuze)?.Sleutel, ""),
                                            .Niet = f.Niet.IsChecked.GetValueOrDefault(),
                                            .Waarden = (If(f.Waarde.Text, "")).Split(";"c).Select(Function(w) w.Trim()).Where(Function(w) w <> "").Select(Function(w) If(w = "(leeg)", "", w)).Distinct().ToList()}).Where(Function(f) f.Veld <> "" AndAlso f.Waarden.Count > 0).ToList()

        ' With nothing selected (index -1) the size falls back to 1.
        _tegel.Breedte = Math.Max(1, _breedte.SelectedIndex + 1)
        _tegel.Hoogte = Math.Max(1, _hoogte.SelectedIndex + 1)
    End Sub

    '------------------------------------------------------------------
    ' Filters
    '------------------------------------------------------------------

    Private Sub VoegFilterToe(f As TegelFilter)
        ' Without a selected dataset no filter row is added, since the field list comes from that
        ' dataset.
        Dim ds = Gekozen()
        If ds Is Nothing Then Return
        Dim regel As New FilterRegel
        Dim veldKeuzes = ds.Velden.Select(Function(v) New EditorKeuze With {.Sleutel = v.Sleutel, .Tekst = v.Naam}).ToList()
        regel.Veld = New ComboBox With {.Width = 150}
        regel.Waarde = New AutoCompleteBox With {.MinWidth = 150, .FilterMode = AutoCompleteFilterMode.Contains,
                                                 .MinimumPrefixLength = 0, .Watermark = "waarde (meerdere met ;)"}
        ' Empty filter values are shown as "(leeg)", the inverse of the mapping in Lees.
        regel.Waarde.Text = String.Join("; ", f.Waarden.Select(Function(w) If(w = "", "(leeg)", w)))
        regel.Niet = New CheckBox With {.Content = "niet", .IsChecked = f.Niet, .Margin = New Thickness(4, 0, 0, 0)}
        Dim verwijderKnop As New Button With {.Content = "✕", .Padding = New Thickness(6, 2)}
        verwijderKnop.Classes.Add("Ghost")

        Dim rij As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 4}
        rij.Children.Add(regel.Veld)
        rij.Children.Add(regel.Waarde)
        rij.Children.Add(regel.Niet)
        rij.Children.Add(verwijderKnop)
        regel.Rij = rij

        ' The field is selected before the SelectionChanged handler is attached, so this first
        ' selection neither clears the text nor schedules a preview.
        Zet(regel.Veld, veldKeuzes, f.Veld)

        ' Loads the distinct values of the chosen field as suggestions, shown with "(leeg)" for
        ' empty; a failing request just leaves the row without suggestions.
        Dim zetWaarden = Async Function()
                             Dim k = If(TryCast(regel.Veld.SelectedItem, EditorKeuze)?.Sleutel, "")
                             If k = "" Then Return
                             Try
                                 Dim waarden = Await _diensten.Dashboards.WaardenAsync(ds.Sleutel, k, DashboardHulp.Context(_diensten, ds))
                                 regel.Waarde.ItemsSource = waarden.Select(Function(w) If(w = "", "(leeg)", w)).ToList()
                             Catch ex As Exception
                                 regel.Waarde.ItemsSource = Nothing
                             End Try
                         End Function

        AddHandler regel.Veld.SelectionChanged, Async Sub()
                                                    ' A field changed by the user clears the old values,
                                                    ' which belong to the previous field; during Vul the
                                                    ' restored text is kept.
                                                    If Not _bezig Then regel.Waarde.Text = ""
                                                    Await zetWaarden()
                                                    If Not _bezig Then Gewijzigd()
                                                End Sub
        AddHandler regel.Waarde.TextChanged, Sub()
                                                 If _bezig Then Return
                                                 Gewijzigd()
                                             End Sub
        AddHandler regel.Niet.IsCheckedChanged, Sub()
                                                    If _bezig Then Return
                                                    Gewijzigd()
                                                End Sub
        AddHandler verwijderKnop.Click, Sub()
                                  ' Removing the row from both the list and the panel keeps Lees
                                  ' from reading a filter that is no longer shown.
                                  _filterRegels.Remove(regel)
                                  _filters.Children.Remove(rij)
                                  Gewijzigd()
                              End Sub
        _filterRegels.Add(regel)
        _filters.Children.Add(rij)
        ' Suggestions for the initial field are loaded here, because the handler attached above
        ' missed that selection.
        Dispatcher.UIThread.Post(Async Sub()
                                     Await zetWaarden()
                                 End Sub)
    End Sub

    '------------------------------------------------------------------
    ' Voorbeeld
    '------------------------------------------------------------------

    Private Sub Gewijzigd()
        ' Stopping and restarting resets the 450 ms wait, so typing several characters leads to a
        ' single preview after the last one.
        _pauze.Stop()
        _pauze.Start()
    End Sub

    Private Sub ToonVoorbeeld()
        ' The Instelling is first brought up to date, because the text boxes and filter rows only
        ' schedule a preview and are read back here.
        Lees()
        Dim ds = Gekozen()
        _titel.Watermark = DashboardHulp.Titel(ds, New TegelInstelling With {
                                                   .Dataset = _tegel.Instelling.Dataset, .Vorm = _tegel.Instelling.Vorm,
                                                   .Maat = _tegel.Instelling.Maat, .Groep = _tegel.Instelling.Groep})
        ' The preview receives the result of _tegel.Kopie() rather than _tegel itself, and a new
        ' TegelView replaces the previous content each time.
        Dim proef = _tegel.Kopie()
        Dim voorbeeld As New TegelView(_diensten, proef, Function() _datasets, True) With {
            .Width = Math.Min(590, proef.Breedte * 290 + (proef.Breedte - 1) * 12),
            .Height = proef.Hoogte * 150 + (proef.Hoogte - 1) * 12,
            .HorizontalAlignment = HorizontalAlignment.Left}
        _voorbeeld.Content = voorbeeld
        voorbeeld.Laad(False, False)
    End Sub

    ''' <summary>
    ''' A choice in the editor's combo boxes: Sleutel is what gets stored, Tekst what is shown,
    ''' through ToString.
    ''' </summary>
    Private Class EditorKeuze
        Public Property Sleutel As String = ""
        Public Property Tekst As String = ""
        Public Overrides Function ToString() As String
            Return Tekst
        End Function
    End Class

    ''' <summary>
    ''' The controls of one filter row, kept so Lees can read them and the remove button can drop
    ''' them from the panel.
    ''' </summary>
    Private Class FilterRegel
        Public Veld As ComboBox
        Public Waarde As AutoCompleteBox
        Public Niet As CheckBox
        Public Rij As Control
    End Class

End Class
