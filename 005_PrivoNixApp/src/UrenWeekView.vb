' Shows and edits one week of hour lines for one employee: a header bar with week navigation and
' day totals, a grid of the week's lines, and a form for one line. The constructor only builds the
' layout and then posts StartAsync, which loads the choice lists and calls LaadAsync. LaadAsync
' fetches the week, fills the grid and the day badges, and then either reselects a requested line
' or starts a new one through Nieuw, which calls Toon. The form is read back through Lijn(), which
' Bereken, BewaarAsync and StandaardAsync rely on. Every action calls the hours service and then
' reloads through LaadAsync. The shared state is _maandag, _medewerker, _week, _keuzes and
' _huidig.
Imports System.Globalization
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Aanmelding
Imports PrivoNix.Uren
''' <summary>
''' Eén week van de uren van een medewerker: bovenaan de navigatie en een balk
''' met de uren per dag, links de lijnen van de week en rechts het formulier
''' voor de gekozen (of een nieuwe) lijn.
''' </summary>
Public Class UrenWeekView
    Inherits UserControl

    ''' <summary>
    ''' Single entry point for navigation (Ga, NeemTerug), rights (Mag) and all hour data calls
    ''' (Uren).
    ''' </summary>
    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Taken once at construction. When it is Nothing, the back button opens a fresh UrenView for
    ''' the week being shown.
    ''' </summary>
    Private ReadOnly _terugNaar As Control
    Private _medewerker As Integer
    ''' <summary>
    ''' Start of the shown week. It is set through UrenRegels.Maandag and afterwards only moved in
    ''' steps of seven days by NaarAsync.
    ''' </summary>
    Private _maandag As Date
    ''' <summary>
    ''' Starts as an empty instance, so the lookups in Nieuw, Toon and LaadAsync still work before
    ''' StartAsync has finished or when it failed.
    ''' </summary>
    Private _keuzes As New UrenKeuzes
    ''' <summary>
    ''' Starts empty for the same reason: Toon reads _week.Afgesloten even before the first load
    ''' completes.
    ''' </summary>
    Private _week As New UrenWeek

    ''' <summary>
    ''' The line in the form; Volgnr 0 marks a line not yet stored. Lijn() copies it as its base, so
    ''' fields that have no control in the form survive a save.
    ''' </summary>
    Private _huidig As UrenLijn
    ''' <summary>
    ''' Read once in the constructor. It hides the action buttons and makes Toon read-only, so a
    ''' change of rights only shows up in a new view.
    ''' </summary>
    Private ReadOnly _mag As Boolean
    ' Telt de laadbeurten: alleen de laatste mag het scherm vullen.
    Private _laadBeurt As Integer

    ''' <summary>
    ''' Employee picker. A change reloads the week for the newly chosen employee.
    ''' </summary>
    Private ReadOnly _wie As New ComboBox With {.MinWidth = 240}
    Private ReadOnly _weekTekst As TextBlock = Kaart.CreateTextBlock("", "SectionTitle")
    ''' <summary>
    ''' Emptied and rebuilt on every successful load: one badge per day plus the week total.
    ''' </summary>
    Private ReadOnly _dagen As New StackPanel With {
        .Orientation = Orientation.Horizontal, .Spacing = 6,
        .Margin = New Thickness(0, 0, 0, 8)
    }
    ''' <summary>
    ''' Read-only list. Selecting a row is the only way an existing line reaches the form.
    ''' </summary>
    Private ReadOnly _grid As New DataGrid With {
        .AutoGenerateColumns = False, .SelectionMode = DataGridSelectionMode.Single, .IsReadOnly = True
    }
    ''' <summary>
    ''' Toggles between closing and reopening the week. Its text and enabled state are set in
    ''' LaadAsync.
    ''' </summary>
    Private ReadOnly _afsluiten As New Button
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")

    ''' <summary>
    ''' Item i stands for _maandag plus i days. The items are rebuilt per week in LaadAsync, and the
    ''' control is only enabled for new lines.
    ''' </summary>
    Private ReadOnly _dag As New ComboBox With {.HorizontalAlignment = HorizontalAlignment.Stretch}
    ''' <summary>
    ''' Two optional time blocks (first block and second block). They are read by LeesTijd, and
    ''' empty text counts as no time.
    ''' </summary>
    Private ReadOnly _van1 As New TextBox With {.Watermark = "07:00"}
    Private ReadOnly _tot1 As New TextBox With {.Watermark = "12:00"}
    Private ReadOnly _van2 As New TextBox With {.Watermark = "12:30"}
    Private ReadOnly _tot2 As New TextBox With {.Watermark = "16:00"}
    ''' <summary>
    ''' Disabled by Bereken whenever the times yield hours, because its value is then computed.
    ''' </summary>
    Private ReadOnly _uren As New TextBox With {.Watermark = "uren"}
    ''' <summary>
    ''' Shown in minutes but stored in hours. Toon multiplies by 60 and Lijn divides by 60, so 30 on
    ''' screen becomes 0.5.
    ''' </summary>
    Private ReadOnly _pauze As New TextBox With {.Watermark = "0"}
    ''' <summary>
    ''' FilterMode None leaves all matching to the service query. The text uses the form "id ·
    ''' name", which Lijn splits back to get the id.
    ''' </summary>
    Private ReadOnly _project As New AutoCompleteBox With {
        .Watermark = "project (nummer, naam of klant)", .MinimumPrefixLength = 1,
        .FilterMode = AutoCompleteFilterMode.None, .HorizontalAlignment = HorizontalAlignment.Stretch
    }
    Private ReadOnly _looncode As New ComboBox With {.HorizontalAlignment = HorizontalAlignment.Stretch}
    Private ReadOnly _fase As New ComboBox With {.HorizontalAlignment = HorizontalAlignment.Stretch}
    ''' <summary>
    ''' The selected index is the stored Validatie value itself; index 0 is labelled "(geen)".
    ''' </summary>
    Private ReadOnly _validatie As New ComboBox With {.HorizontalAlignment = HorizontalAlignment.Stretch}
    Private ReadOnly _factureren As New CheckBox With {.Content = "Te factureren"}
    Private ReadOnly _km As New TextBox With {.Watermark = "0"}
    ''' <summary>
    ''' Same index-as-value scheme as _validatie.
    ''' </summary>
    Private ReadOnly _vervoer As New ComboBox With {.HorizontalAlignment = HorizontalAlignment.Stretch}
    Private ReadOnly _kmFactureren As New CheckBox With {.Content = "Km factureren"}
    Private ReadOnly _omschrijving As New TextBox With {.Watermark = "omschrijving"}
    Private ReadOnly _formTitel As TextBlock = Kaart.CreateTextBlock("Nieuwe lijn", "SectionTitle")
    Private ReadOnly _formMelding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _bewaar As New Button With {.Content = "Bewaren"}
    Private ReadOnly _verwijder As New Button With {.Content = "Verwijderen"}

    ' Het Uurcode veld van de gekozen lijn.
    Private _uurcode As Integer

    ''' <summary>
    ''' Builds every control synchronously and defers all data loading, so the view can be shown
    ''' before any service call returns.
    ''' </summary>
    Public Sub New(diensten As Diensten, medewerkerId As Integer, maandag As Date)
        _diensten = diensten
        ' NeemTerug is called exactly once here; the result decides both the back button's label
        ' and its target.
        _terugNaar = diensten.NeemTerug()
        _medewerker = medewerkerId
        ' Normalises whatever date was passed to a week start, so day index 0 in _dag and in the
        ' badges always means that start.
        _maandag = UrenRegels.Maandag(maandag)
        _mag = _diensten.Mag(46, Toegang.Wijzigen)

        _melding.TextWrapping = TextWrapping.Wrap
        _formMelding.TextWrapping = TextWrapping.Wrap

        ' Bovenbalk: terug, persoon, week-navigatie, titel, afsluiten.
        Dim terug As New Button With {
            .Content = If(_terugNaar Is Nothing, "← Uren", "← Terug"),
            .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(0, 0, 12, 0)
        }
        terug.Classes.Add("Terug")
        ' _maandag is read when the button is clicked, so going back to the overview lands on the
        ' week currently shown, not the one first opened.
        AddHandler terug.Click, Sub(s, e) _diensten.Ga(If(_terugNaar, New UrenView(_diensten, _maandag)))

        Dim vorige As New Button With {.Content = "◀"}
        vorige.Classes.Add("Secondary")
        AddHandler vorige.Click, Async Sub(s, e) Await NaarAsync(-7)
        Dim volgende As New Button With {.Content = "▶"}
        volgende.Classes.Add("Secondary")
        AddHandler volgende.Click, Async Sub(s, e) Await NaarAsync(7)

        _afsluiten.Classes.Add("Secondary")
        ' Without edit rights the close/reopen action is not shown at all.
        _afsluiten.IsVisible = _mag
        AddHandler _afsluiten.Click, Async Sub(s, e) Await AfsluitenAsync()

        ' De lijnen van een hele dag (bv. dezelfde werf als gisteren) naar een
        ' andere dag van de week kopiëren.
        Dim kopieer As New Button With {.Content = "Dag kopiëren…", .IsVisible = _mag}
        kopieer.Classes.Add("Secondary")
        ToolTip.SetTip(kopieer, "De lijnen van een dag naar een andere dag kopiëren " &
                       "(bv. dezelfde werf als gisteren).")
        AddHandler kopieer.Click, Async Sub(s, e) Await KopieerAsync()
        Dim balk As New StackPanel With {
            .Orientation = Orientation.Horizontal, .Spacing = 8,
            .Margin = New Thickness(0, 0, 0, 10)
        }
        _weekTekst.VerticalAlignment = VerticalAlignment.Center
        ' The order of this array is the left-to-right order of the header bar.
        For Each stuk As Control In New Control() {terug, _wie, vorige, _weekTekst, volgende, kopieer, _afsluiten}
            stuk.VerticalAlignment = VerticalAlignment.Center
            balk.Children.Add(stuk)
        Next
        ' StartAsync selects the current employee in this box, which raises this event. The Id
        ' check stops that from starting a second LaadAsync, and Nothing (a cleared box) is
        ' ignored.
        AddHandler _wie.SelectionChanged, Async Sub(s, e)
                                              Dim m As Medewerker = TryCast(_wie.SelectedItem, Medewerker)
                                              If m Is Nothing OrElse m.Id = _medewerker Then Exit Sub
                                              _medewerker = m.Id
                                              Await LaadAsync()
                                          End Sub

        ' Middenste kolom: dagbalk en lijst met kolommen.
        _grid.Columns.Add(Kolom.Tekst("Dag", "DagKort", 70, 0, Nothing))
        _grid.Columns.Add(Kolom.Lang("Tijd", "Lijn.TijdTekst", 110, Nothing, 1, False))
        _grid.Columns.Add(Kolom.Rechts(Vt("Uren", "kolom"), "Lijn.Uren", "{0:0.##}", 60, False))
        _grid.Columns.Add(Kolom.Lang("Project", "ProjectTekst", 140, Nothing, 2, False))
        _grid.Columns.Add(Kolom.Lang("Looncode", "LooncodeTekst", 90, Nothing, 1, False))
        ' Afgesloten, gefactureerd, werkbon of import in één badge.
        _grid.Columns.Add(Kolom.Badge(Of LijnRij)("", Function(r) r.Toestand, 100))
        ' Also fires when Nieuw clears the selection; rij is then Nothing and the form is left
        ' alone. When LaadAsync reselects a row, Toon runs through this handler.
        AddHandler _grid.SelectionChanged, Sub(s, e)
                                               Dim rij As LijnRij = TryCast(_grid.SelectedItem, LijnRij)
                                               If rij IsNot Nothing Then Toon(rij.Lijn)
                                           End Sub
        ' Three rows: day badges (auto height), grid (fills the space), status message (auto
        ' height).
        Dim middenkant As New Grid With {.RowDefinitions = New RowDefinitions("Auto,*,Auto")}
        middenkant.Children.Add(_dagen)
        Grid.SetRow(_grid, 1)
        middenkant.Children.Add(_grid)
        Grid.SetRow(_melding, 2)
        middenkant.Children.Add(_melding)
        _melding.Margin = New Thickness(0, 8, 0, 0)

        ' Rechts: het formulier voor de gekozen lijn.
        Dim rechts As Control = Formulier()

        ' Lijst links, formulier rechts.
        Dim lijstEnFormulier As New Grid With {
            .ColumnDefinitions = New ColumnDefinitions("*,16,380")
        }
        lijstEnFormulier.Children.Add(middenkant)
        Grid.SetColumn(rechts, 2)
        lijstEnFormulier.Children.Add(rechts)

        Dim geheel As New Grid With {.RowDefinitions = New RowDefinitions("Auto,*")}
        geheel.Children.Add(balk)
        Grid.SetRow(lijstEnFormulier, 1)
        geheel.Children.Add(lijstEnFormulier)

        Content = geheel

        ' Eerst tekenen, het echte laden daarna.
        Dispatcher.UIThread.Post(Async Sub() Await StartAsync())
    End Sub

#Region "Opbouw"

    ' Een veld met zijn label erboven.
    Private Function Veld(label As String, c As Control) As Control
        ' A label placed above its control, with a spacing of 3.
        Dim lijn As New StackPanel With {.Spacing = 3}
        lijn.Children.Add(Kaart.CreateTextBlock(label, "FieldLabel"))
        lijn.Children.Add(c)
        Return lijn
    End Function

    ' Stuk voor stuk naast elkaar met gelijke breedte: Uren en Pauze, Looncode en Fase, …
    Private Function Naast(ParamArray c() As Control) As Grid
        ' For n controls this builds n star columns joined by 8-pixel gaps; for three it gives
        ' "*,8,*,8,*". The controls go into the even columns 0, 2, 4, so the gaps stay empty.
        Dim rooster As New Grid With {
            .ColumnDefinitions = New ColumnDefinitions(String.Join(",8,", c.Select(Function(x) "*")))
        }
        For i As Integer = 0 To c.Length - 1
            Grid.SetColumn(c(i), i * 2)
            rooster.Children.Add(c(i))
        Next
        Return rooster
    End Function

#End Region

#Region "Opbouw formulier"

    ''' <summary>
    ''' Called once from the constructor. It wires the form's events and returns the scrollable card
    ''' that sits in the right-hand column.
    ''' </summary>
    Private Function Formulier() As Control
        ' De keuzelijsten: index 0 is "(geen)".
        _validatie.ItemsSource = UrenRegels.Validaties.
            Select(Function(v, i) If(i = 0, "(geen)", v)).ToList()
        _vervoer.ItemsSource = UrenRegels.Vervoer.
            Select(Function(v, i) If(i = 0, "(geen)", v)).ToList()

        ' Each time text is typed, up to 25 matching projects are fetched; the result is cast to
        ' Object because the AutoCompleteBox expects that item type.
        _project.AsyncPopulator = Async Function(tekst, annuleer)
                                      Return (Await _diensten.Uren.ProjectenAsync(tekst, 25)).Cast(Of Object)()
                                  End Function
        ' Project defaults only fill in for a new line (Volgnr 0), so picking a project on a
        ' stored line never overwrites its other fields.
        AddHandler _project.SelectionChanged, Async Sub(s, e)
                                                  Dim k As ProjectKeuze = TryCast(_project.SelectedItem, ProjectKeuze)
                                                  If k Is Nothing OrElse _huidig Is Nothing OrElse _huidig.Volgnr <> 0 Then Exit Sub
                                                  Await StandaardAsync(k.Id)
                                              End Sub

        ' Na het wijzigen van een tijd of de pauze de uren herberekenen.
        For Each tijdVeld In {_van1, _tot1, _van2, _tot2}
            AddHandler tijdVeld.LostFocus, Sub(s, e) Bereken()
        Next
        AddHandler _pauze.LostFocus, Sub(s, e) Bereken()

        _bewaar.Classes.Add("Primary")
        AddHandler _bewaar.Click, Async Sub(s, e) Await BewaarAsync()
        _verwijder.Classes.Add("Secondary")
        AddHandler _verwijder.Click, Async Sub(s, e) Await VerwijderAsync()

        Dim nieuwKnop As New Button With {.Content = "Nieuwe lijn"}
        nieuwKnop.Classes.Add("Secondary")
        ' A new line starts on the day of the line in the form, or on Monday when no line is
        ' shown.
        AddHandler nieuwKnop.Click, Sub(s, e) Nieuw(If(_huidig?.Datum, _maandag))

        Dim lijnen As New StackPanel With {.Spacing = 10}
        lijnen.Children.Add(Ouder.Los(_formTitel))
        lijnen.Children.Add(Veld("Dag", _dag))
        lijnen.Children.Add(Veld("Tijden (van – tot, en eventueel een tweede blok)",
                                 Naast(_van1, _tot1, _van2, _tot2)))
        lijnen.Children.Add(Naast(Veld("Uren", _uren), Veld("Pauze (min)", _pauze)))
        lijnen.Children.Add(Veld("Project", _project))
        lijnen.Children.Add(Naast(Veld("Looncode", _looncode), Veld("Fase", _fase)))
        lijnen.Children.Add(Naast(Veld("Validatie", _validatie), Veld(" ", _factureren)))
        lijnen.Children.Add(Naast(Veld("Km", _km), Veld("Vervoer", _vervoer)))
        lijnen.Children.Add(Ouder.Los(_kmFactureren))
        lijnen.Children.Add(Veld("Omschrijving", _omschrijving))
        Dim knoppen As New StackPanel With {
            .Orientation = Orientation.Horizontal, .Spacing = 8,
            .IsVisible = _mag
        }
        ' Without rights the whole row of buttons is hidden, not just disabled.
        For Each knop In {_bewaar, nieuwKnop, _verwijder}
            knoppen.Children.Add(knop)
        Next
        lijnen.Children.Add(knoppen)
        lijnen.Children.Add(Ouder.Los(_formMelding))

        Dim kader As New Border With {.Child = lijnen, .Padding = New Thickness(16)}
        kader.Classes.Add("Card")

        ' Het formulier scrolt als het niet past.
        Dim geheel As New ScrollViewer With {.Content = kader}
        ' Returns the result by assigning it to the function name.
        Formulier = geheel
    End Function

    ''' <summary>
    ''' Row wrapper for the grid. ProjectTekst and LooncodeTekst are filled in by LaadAsync, while
    ''' the other texts are derived from Lijn on read.
    ''' </summary>
    Public Class LijnRij
        Public Property Lijn As UrenLijn

        Public Property DagTekst As String = ""
        Public ReadOnly Property DagKort As String
            Get
                ' Short day text in the hours culture, the grid's Dag column.
                Return Lijn.Datum.ToString("ddd d", UrenTaal.Datumcultuur)
            End Get
        End Property

        Public Property ProjectTekst As String = ""
        Public Property LooncodeTekst As String = ""

        Public ReadOnly Property ValidatieTekst As String
            Get
                ' Index 0 ("geen") and any out-of-range value both give an empty text instead of
                ' an index error.
                If Lijn.Validatie <= 0 OrElse Lijn.Validatie >= UrenRegels.Validaties.Length Then Return ""
                Return UrenRegels.Validaties(Lijn.Validatie)
            End Get
        End Property

        ' De toestand van de lijn als korte badge-tekst: afgesloten,
        ' gefactureerd, van een werkbon of geïmporteerd.
        Public ReadOnly Property Toestand As String
            Get
                ' The checks run in priority order, so a closed line that is also invoiced shows
                ' only "Afgesloten".
                If Lijn.Afgesloten Then Return "Afgesloten"
                If Lijn.Gefactureerd Then Return "Gefactureerd"
                If Lijn.IsVanWerkbon Then Return "Werkbon"
                If Lijn.Bron = UrenBron.TaltenixTrack Then Return "TaltenixTrack"
                Return ""
            End Get
        End Property
    End Class

#End Region

#Region "Laden"

    ''' <summary>
    ''' Loads the choice lists first so that LaadAsync can translate wage codes. The week is still
    ''' loaded when this step fails, just with empty lists.
    ''' </summary>
    Private Async Function StartAsync() As Task
        Try
            Dim k = Await _diensten.Uren.KeuzesAsync()
            _keuzes = k
            _wie.ItemsSource = _keuzes.Medewerkers
            ' Assigning this raises _wie.SelectionChanged; the Id check there prevents a double
            ' load.
            _wie.SelectedItem = _keuzes.Medewerkers.FirstOrDefault(Function(m) m.Id = _medewerker)
            _looncode.ItemsSource = _keuzes.Looncodes
            ' Fases, met "(geen)" vooraan.
            Dim fases As New List(Of Keuze) From {New Keuze With {.Id = 0, .Naam = "(geen)"}}
            fases.AddRange(_keuzes.Fases)
            _fase.ItemsSource = fases
        Catch ex As Exception
            _melding.Text = Vt("Laden lukte niet: ") & ex.Message
        End Try
        Await LaadAsync()
    End Function

    ''' <summary>
    ''' Shifts the shown week by the given number of days (±7 from the arrow buttons) and reloads.
    ''' </summary>
    Private Async Function NaarAsync(dagen As Integer) As Task
        _maandag = _maandag.AddDays(dagen)
        Await LaadAsync()
    End Function

    ''' <summary>
    ''' Reloads the shown week. The optional kies picks a line by (Datum, Volgnr) after the reload;
    ''' without it, or when that line is gone, the form starts a new line.
    ''' </summary>
    Private Async Function LaadAsync(Optional kies As (Datum As Date, Volgnr As Integer)? = Nothing) As Task
        ' Uses the ISO week number, so a Monday late in December can be labelled week 1 of the
        ' next year.
        _weekTekst.Text = VtF($"Week {ISOWeek.GetWeekOfYear(_maandag)} · {_maandag:dd/MM} – {_maandag.AddDays(6):dd/MM/yyyy}")
        ' Rebuilt for each week so that index i stays _maandag plus i.
        _dag.ItemsSource = Enumerable.Range(0, 7).Select(Function(i) Dagnaam(_maandag.AddDays(i))).ToList()

        Try
            ' Each load takes a number before awaiting and compares it afterwards. If ▶ is clicked
            ' twice quickly, the result of load 1 arriving after load 2 started sees 1 ≠ 2 and
            ' leaves the screen to load 2.
            _laadBeurt += 1
            Dim beurt As Integer = _laadBeurt
            Dim week = Await _diensten.Uren.WeekAsync(_medewerker, _maandag)
            If beurt <> _laadBeurt Then Exit Function
            _week = week
            ' Wage codes keyed by Id for the text column. A duplicate Id makes ToDictionary throw,
            ' and that lands in the Catch below.
            Dim looncodes = _keuzes.Looncodes.ToDictionary(Function(x) x.Id)
            ' Sorted by date, then by first start time; lines without Van1 come last within their
            ' day. A line without a project shows its description or "(geen project)". Wage code 0
            ' shows nothing, and an unknown code shows its bare number.
            Dim lijnen = _week.Lijnen.OrderBy(Function(l) l.Datum).
                ThenBy(Function(l) If(l.Van1, TimeSpan.MaxValue)).
                Select(Function(l) New LijnRij With {
                    .Lijn = l, .DagTekst = Dagnaam(l.Datum),
                    .ProjectTekst = If(l.ProjectId = "", If(l.Omschrijving <> "", l.Omschrijving, Vt("(geen project)")),
                                       String.Format("{0} {1}", l.ProjectId, l.ProjectNaam)),
                    .LooncodeTekst = If(l.Looncode = 0, "",
                                        If(looncodes.TryGetValue(l.Looncode, Nothing), looncodes(l.Looncode).ToString,
                                           l.Looncode.ToString))
                    }).ToList()
            _grid.ItemsSource = lijnen

            ' Dagbadges: hoeveel uren elke dag deze week.
            _dagen.Children.Clear()
            ' One badge per day from Monday to Sunday. A weekday up to today with 0 hours shows a
            ' dash on a light red background. A weekend day or a future day with 0 hours shows
            ' only the day.
            For i As Integer = 0 To 6
                Dim d As Date = _maandag.AddDays(i)
                Dim h As Double = _week.UrenOp(d)
                Dim badge = Kaart.Badge($"{UrenTaal.DagKort(d)} {If(h = 0, If(i < 5 AndAlso d <= Date.Today, "—", ""), h.ToString("0.##"))}")
                If i < 5 AndAlso h = 0 AndAlso d <= Date.Today Then badge.Background = Thema.Borstel("#FCE3E3")
                _dagen.Children.Add(badge)
            Next
            ' En de weektotaal + mogelijke afsluiting/melding.
            _dagen.Children.Add(Kaart.CreateTextBlock(VtF($"   {_week.Lijnen.Sum(Function(l) l.Uren):0.##} u deze week"),
                                                      "Muted"))
            _afsluiten.Content = If(_week.Afgesloten, "Week heropenen", "Week afsluiten")
            ' An empty week cannot be closed; the same check also disables reopening a closed week
            ' that has no lines.
            _afsluiten.IsEnabled = _week.Lijnen.Count > 0
            _melding.Text = If(_week.Afgesloten, "Deze week is afgesloten: heropen ze om iets te wijzigen.", "")

            ' Kies de gevraagde lijn; anders een nieuwe lijn op de huidige dag
            ' (als die in deze week valt) of op maandag.
            Dim gekozen As LijnRij = If(kies.HasValue,
                                        lijnen.FirstOrDefault(Function(r) r.Lijn.Datum = kies.Value.Datum AndAlso
                                                                          r.Lijn.Volgnr = kies.Value.Volgnr), Nothing)
            If gekozen IsNot Nothing Then
                _grid.SelectedItem = gekozen
            Else
                Nieuw(If(_huidig?.Datum >= _maandag AndAlso _huidig?.Datum < _maandag.AddDays(7), _huidig.Datum,
                         _maandag))
            End If
        Catch ex As Exception
            _melding.Text = Vt("Laden lukte niet: ") & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Longer day text ("ddd dd/MM") used in the grid rows, the day picker and the dialogs.
    ''' </summary>
    Private Function Dagnaam(d As Date) As String
        Return d.ToString("ddd dd/MM", UrenTaal.Datumcultuur)
    End Function

    ''' <summary>
    ''' Two-digit hours and minutes; no value gives an empty field.
    ''' </summary>
    Private Shared Function TijdTekst(t As TimeSpan?) As String
        If Not t.HasValue Then Return ""
        Return t.Value.ToString("hh\:mm")
    End Function

#End Region

#Region "Formulier"

    ''' <summary>
    ''' Fills every form field from l, sets the read-only state and the reason text, and finally
    ''' calls Bereken so the hours field matches the new line's times.
    ''' </summary>
    Private Sub Toon(l As UrenLijn)
        _huidig = l
        _formTitel.Text = If(l.Volgnr = 0, "Nieuwe lijn", VtF($"Lijn {Dagnaam(l.Datum)}"))
        ' A date before _maandag clamps to index 0; only the lower bound is guarded.
        _dag.SelectedIndex = Math.Max(0, (l.Datum - _maandag).Days)
        _dag.IsEnabled = l.Volgnr = 0 ' een bestaande lijn ‘verhuist’ niet van dag
        _van1.Text = TijdTekst(l.Van1)
        _tot1.Text = TijdTekst(l.Tot1)
        _van2.Text = TijdTekst(l.Van2)
        _tot2.Text = TijdTekst(l.Tot2)
        _uren.Text = If(l.Uren = 0, "", l.Uren.ToString("0.##"))
        ' Stored hours are shown as whole minutes: 0.5 becomes "30" and 0 leaves the field empty.
        _pauze.Text = If(l.Pauze = 0, "", Math.Round(l.Pauze * 60).ToString())
        _project.Text = If(l.ProjectId = "", "", String.Format("{0} · {1}", l.ProjectId, l.ProjectNaam))
        _looncode.SelectedItem = _keuzes.Looncodes.FirstOrDefault(Function(x) x.Id = l.Looncode)
        ' The phase list is read back from ItemsSource. The ?. covers the time before StartAsync
        ' has set it.
        _fase.SelectedItem = CType(_fase.ItemsSource, List(Of Keuze))?.FirstOrDefault(Function(x) x.Id = l.Fase)
        ' Clamped to the list, so an out-of-range stored value shows as "(geen)" or as the last
        ' entry.
        _validatie.SelectedIndex = Math.Max(0, Math.Min(UrenRegels.Validaties.Length - 1, l.Validatie))
        _factureren.IsChecked = l.Factureren
        _km.Text = If(l.Km = 0, "", l.Km.ToString("0.#"))
        _vervoer.SelectedIndex = Math.Max(0, Math.Min(UrenRegels.Vervoer.Length - 1, l.Vervoer))
        _kmFactureren.IsChecked = l.KmFactureren
        _omschrijving.Text = l.Omschrijving
        _uurcode = l.Uurcode

        ' Vaste lijnen, een afgesloten week of geen recht: alleen-lezen.
        Dim vast = l.IsVast OrElse _week.Afgesloten OrElse Not _mag
        _bewaar.IsEnabled = Not vast
        _verwijder.IsEnabled = Not vast AndAlso (l.Volgnr <> 0)

        ' Onderaan waarom een lijn niet te wijzigen is.
        _formMelding.Text = If(l.IsVanWerkbon,
                               VtF($"Komt van werkbon {l.Document}: pas de werkbon aan."),
                               If(l.Gefactureerd, "Al gefactureerd.",
                                  If(l.Afgesloten, "Week afgesloten.",
                                     If(l.Bron = UrenBron.TaltenixTrack, "Geïmporteerd uit TaltenixTrack.", ""))))

        Bereken()
    End Sub

    ''' <summary>
    ''' A new line takes wage code 1 and, when the employee is found in the choices, that employee's
    ''' default transport. Otherwise transport is 0.
    ''' </summary>
    Private Sub Nieuw(dag As Date)
        Dim m As Medewerker = _keuzes.Medewerkers.FirstOrDefault(Function(x) x.Id = _medewerker)
        Dim l As New UrenLijn With {
            .Datum = dag, .MedewerkerId = _medewerker, .Looncode = 1,
            .Vervoer = If(m Is Nothing, 0, CInt(m.StandaardVervoer))
        }
        Toon(l)
        ' The grid handler ignores Nothing, so clearing the selection does not overwrite the form
        ' just filled.
        _grid.SelectedItem = Nothing ' de lijst toont geen gekozen rij meer
    End Sub

    ' Lees 7:30, 07:30, 730, 07u30 … een tijd in (“” telt als geen tijd).
    Friend Shared Function LeesTijd(tekst As String) As TimeSpan?
        Dim d As String = (If(tekst, "")).Trim.Replace(".", ":").Replace("u", ":").Replace("h", ":")
        If d = "" Then Return Nothing
        If Not d.Contains(":"c) Then
            If d.Length <= 2 Then
                d = d & ":00"
            Else
                ' The last two digits are taken as minutes: "1015" becomes "10:15".
                d = d.Substring(0, d.Length - 2) & ":" & d.Substring(d.Length - 2)
            End If
        End If
        Dim stuk = d.Split(":"c)
        Dim uur As Integer, min As Integer
        If stuk.Length >= 2 AndAlso Integer.TryParse(stuk(0), uur) AndAlso Integer.TryParse(If(stuk(1) = "", "0", stuk(1)), min) AndAlso
           uur >= 0 AndAlso uur <= 24 AndAlso min >= 0 AndAlso min < 60 Then
            If uur = 24 Then uur = 0
            Return New TimeSpan(uur, min, 0)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Comma and dot both act as the decimal sign, so "1,5" gives 1.5. Anything unreadable,
    ''' including empty text, gives 0.
    ''' </summary>
    Private Shared Function LeesGetal(tekst As String) As Double
        Dim resultaat As Double
        If Double.TryParse((If(tekst, "")).Trim.Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, resultaat) Then
            Return resultaat
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Builds the line from the form on top of a copy of _huidig. The form is never written back
    ''' into _huidig itself, and without a current line a blank line is used.
    ''' </summary>
    Private Function Lijn() As UrenLijn
        Dim l = If(_huidig?.Kopie(), New UrenLijn)
        l.MedewerkerId = _medewerker
        ' Only a new line takes its day from the picker; a stored line keeps its date.
        If l.Volgnr = 0 Then l.Datum = _maandag.AddDays(Math.Max(0, _dag.SelectedIndex))
        l.Van1 = LeesTijd(_van1.Text) : l.Tot1 = LeesTijd(_tot1.Text)
        l.Van2 = LeesTijd(_van2.Text) : l.Tot2 = LeesTijd(_tot2.Text)
        l.Pauze = LeesGetal(_pauze.Text) / 60
        l.Uren = LeesGetal(_uren.Text)
        Dim project = If(_project.Text, "").Trim
        ' The id is the text before " · ", so "P12 · Werf" gives "P12". Text typed without that
        ' separator is used whole as the id.
        l.ProjectId = If(project = "", "", project.Split(New String() {" · "}, StringSplitOptions.None)(0).Trim)
        l.Looncode = If(TryCast(_looncode.SelectedItem, Looncode)?.Id, 0)
        l.Fase = If(TryCast(_fase.SelectedItem, Keuze)?.Id, 0)
        ' Index stored as the value; no selection (-1) becomes 0.
        l.Validatie = Math.Max(0, _validatie.SelectedIndex)
        l.Factureren = _factureren.IsChecked.GetValueOrDefault
        l.Km = LeesGetal(_km.Text)
        l.Vervoer = Math.Max(0, _vervoer.SelectedIndex)
        l.KmFactureren = _kmFactureren.IsChecked.GetValueOrDefault
        l.Omschrijving = If(_omschrijving.Text, "")
        ' The hour code has no control; it is carried over from Toon or StandaardAsync.
        l.Uurcode = _uurcode
        Return l
    End Function

    ' Zijn er tijden ingevuld, dan volgen de uren daaruit (min de pauze).
    Private Sub Bereken()
        Dim l = Lijn()
        Dim berekend = l.UrenUitTijden()
        _uren.IsEnabled = Not berekend.HasValue
        If berekend.HasValue Then _uren.Text = Math.Max(0, Math.Round(berekend.Value - l.Pauze, 2)).ToString("0.##")
    End Sub

    ' Bij een nieuwe lijn de standaardwaarden van het gekozen project invullen.
    Private Async Function StandaardAsync(projectId As String) As Task
        Try
            Dim standaard As ProjectStandaard = Await _diensten.Uren.ProjectStandaardAsync(projectId)
            _validatie.SelectedIndex = Math.Max(0, Math.Min(UrenRegels.Validaties.Length - 1, standaard.Validatie))
            _factureren.IsChecked = standaard.Factureren
            _kmFactureren.IsChecked = standaard.KmFactureren
            If standaard.Looncode <> 0 Then
                _looncode.SelectedItem = _keuzes.Looncodes.FirstOrDefault(Function(x) x.Id = standaard.Looncode)
            End If
            _fase.SelectedItem = CType(_fase.ItemsSource, List(Of Keuze))?.FirstOrDefault(Function(x) x.Id = standaard.Fase)
            If standaard.Km > 0 AndAlso _km.Text = "" Then _km.Text = standaard.Km.ToString("0.#")
            If standaard.Omschrijving <> "" AndAlso _omschrijving.Text = "" Then _omschrijving.Text = standaard.Omschrijving
            _uurcode = standaard.Uurcode
        Catch
            ' Geen standaard: het formulier blijft zoals het is.
        End Try
    End Function

#End Region

#Region "Actie"

    ''' <summary>
    ''' Calls Bereken first so the hours are current. It then rejects unreadable times, asks for
    ''' confirmation above 12 hours, and saves with the button disabled during the call.
    ''' </summary>
    Private Async Function BewaarAsync() As Task
        Bereken()
        Dim l = Lijn()

        ' Eerst nakijken of elke ingevulde tijd te lezen is.
        Dim velden = {
            (_van1, l.Van1), (_tot1, l.Tot1),
            (_van2, l.Van2), (_tot2, l.Tot2)
        }
        For Each tijdVeld In velden
            ' Compares the typed text with the parsed value: filled text that LeesTijd returns
            ' Nothing for is an error, while empty text is simply no time.
            If If(tijdVeld.Item1.Text, "").Trim <> "" AndAlso Not tijdVeld.Item2.HasValue Then
                _formMelding.Text = VtF($"'{tijdVeld.Item1.Text}' is geen tijd (bv. 7:30).")
                Exit Function
            End If
        Next
        ' Hours come from the times when available, else from the typed value; 13 asks for
        ' confirmation. Result 1 is the second button, "Ja, bewaren".
        Dim uren = If(l.UrenUitTijden(), l.Uren)
        If uren > 12 Then
            If Await Dialoog.VraagAsync(Me, "Veel uren",
                                       VtF($"{uren:0.##} uur op één lijn: klopt dat?"),
                                       "Nee", "Ja, bewaren") <> 1 Then Exit Function
        End If

        _bewaar.IsEnabled = False
        Try
            Dim resultaat = Await _diensten.Uren.BewaarAsync(l)
            ' Item2 holds error text (empty means success); Item1 is used as the saved line's
            ' Volgnr for reselecting it.
            If resultaat.Item2 <> "" Then
                _formMelding.Text = resultaat.Item2
            Else
                Await LaadAsync((l.Datum, resultaat.Item1))
                _formMelding.Text = "Bewaard."
                ' After saving a new line the form starts another new line on the same day; a
                ' stored line stays selected.
                If l.Volgnr = 0 Then Nieuw(l.Datum)
            End If
        Catch ex As Exception
            _formMelding.Text = Vt("Bewaren lukte niet: ") & ex.Message
        Finally
            _bewaar.IsEnabled = True
        End Try
    End Function

    ''' <summary>
    ''' Only a stored line can be deleted. After confirmation the service returns error text, where
    ''' empty means success. The week is then reloaded and a new line is started on the deleted
    ''' line's day.
    ''' </summary>
    Private Async Function VerwijderAsync() As Task
        If _huidig Is Nothing OrElse _huidig.Volgnr = 0 Then Exit Function
        If Await Dialoog.VraagAsync(Me, "Lijn verwijderen",
                              VtF($"De lijn van {Dagnaam(_huidig.Datum)} ({_huidig.Uren:0.##} u {_huidig.ProjectId}) verwijderen?"),
                              "Annuleren", "Verwijderen") <> 1 Then Exit Function
        Dim fout As String
        Try
            fout = Await _diensten.Uren.VerwijderAsync(_medewerker, _huidig.Datum, _huidig.Volgnr)
        Catch ex As Exception
            _formMelding.Text = Vt("Verwijderen lukte niet: ") & ex.Message
            Exit Function
        End Try
        If fout <> "" Then
            _formMelding.Text = fout
            Exit Function
        End If
        Dim dag = _huidig.Datum
        ' Cleared before reloading so LaadAsync cannot reselect the deleted line; Nieuw(dag) then
        ' places the new line on the right day.
        _huidig = Nothing
        Await LaadAsync()
        Nieuw(dag)
    End Function

    ' Kopieer de lijnen van de ene dag naar de andere.
    Private Async Function KopieerAsync() As Task
        Dim dagen = Enumerable.Range(0, 7).Select(Function(i) Dagnaam(_maandag.AddDays(i))).ToList()
        Dim van As New ComboBox With {
            .ItemsSource = dagen,
            .SelectedIndex = Math.Max(0, If(_huidig Is Nothing, 0, (_huidig.Datum - _maandag).Days)),
            .MinWidth = 160}
        Dim naar As New ComboBox With {
            .ItemsSource = dagen,
            .SelectedIndex = Math.Min(6, van.SelectedIndex + 1),
            .MinWidth = 160}
        Dim inhoud As New StackPanel With {.Spacing = 8}
        inhoud.Children.Add(Veld("Van", van))
        inhoud.Children.Add(Veld("Naar", naar))
        inhoud.Children.Add(Kaart.CreateTextBlock(
            "Werkbonuren worden niet mee gekopieerd.", "Muted"))
        If Await Dialoog.ToonAsync(Me, "Dag kopiëren", inhoud, 380,
                                   "Annuleren", "Kopiëren") <> 1 Then Exit Function
        Try
            Dim resultaat = Await _diensten.Uren.KopieerDagAsync(
                _medewerker, _maandag.AddDays(van.SelectedIndex), _maandag.AddDays(naar.SelectedIndex))
            ' Reloads before setting the message, because LaadAsync overwrites _melding. Item1 is
            ' the number of copied lines and Item2 is error text.
            Await LaadAsync()
            _melding.Text = If(resultaat.Item2 <> "", resultaat.Item2,
                               VtF($"{resultaat.Item1} lijn(en) gekopieerd."))
        Catch ex As Exception
            _melding.Text = Vt("Kopiëren lukte niet: ") & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Toggles the week. Only closing asks for confirmation; the service receives True when closing
    ''' and False when reopening. A reload then updates the button text and the read-only state.
    ''' </summary>
    Private Async Function AfsluitenAsync() As Task
        Dim open As Boolean = Not _week.Afgesloten
        If open Then
            If Await Dialoog.VraagAsync(Me, "Week afsluiten",
                                  VtF($"De week van {_maandag:dd/MM} ({_week.Lijnen.Sum(Function(l) l.Uren):0.##} u) afsluiten? Daarna kan niemand ze nog wijzigen tot ze heropend wordt."),
                                  "Annuleren", "Afsluiten") <> 1 Then Exit Function
        End If
        Dim fout As String
        Try
            fout = Await _diensten.Uren.AfsluitenAsync(_medewerker, _maandag, open)
        Catch ex As Exception
            _melding.Text = Vt("Afsluiten lukte niet: ") & ex.Message
            Exit Function
        End Try
        If fout <> "" Then
            _melding.Text = fout
            Exit Function
        End If
        Await LaadAsync()
    End Function

#End Region

End Class
