' Shows one week of planning as a grid of employees by seven days, lets the user select cells and
' plan, replace or wipe a project in them, and lists per-project hour budgets beside it. The
' constructor builds the layout and wires the handlers, then posts LaadAsync to the UI thread.
' LaadAsync fetches the PlanWeek into _week, rebuilds the team list and calls ToonRaster, then
' LaadBudgetAsync, which fills _budget and redraws the cards through ToonBudget. ToonRaster
' rebuilds the grid and refills _cellen through MaakCel; clicks change _gekozen through Kies, and
' ToonSelectie restyles the cells in _cellen from it. PlanAsync, WisAsync and KopieerAsync call
' the planning service, then reload _week and redraw the grid and budget.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Aanmelding
Imports PrivoNix.Uren

''' <summary>
''' De planning: medewerkers op de rijen, dagen op de kolommen.
'''
''' Je kiest cellen aan (Ctrl: erbij, Shift: een reeks), zoekt een project en
''' zet het erbij. Je kunt ook vervangen wat er staat, of de planning wissen.
''' Een dag-knop kiest iedereen op die dag, een naam-knop de werkdagen van die
''' medewerker. Rechts staat per project het urenbudget uit de offertes
''' tegenover gepresteerd en gepland.
''' </summary>
Public Class PlanningView
    Inherits UserControl

    ''' <summary>
    ''' Used for every number shown to the user, so decimals get a comma: 7.5 hours formatted with
    ''' "0.#" reads "7,5". Only the star widths of the budget bar use InvariantCulture instead.
    ''' </summary>
    Private Shared ReadOnly Be As Globalization.CultureInfo =
        Globalization.CultureInfo.GetCultureInfo("nl-BE")

    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Set in the constructor through UrenRegels.Maandag, and after that only moved by the day
    ''' counts that NaarAsync and KopieerAsync add.
    ''' </summary>
    Private _maandag As Date
    ''' <summary>
    ''' Stays Nothing until the first successful load; Getoond, ToonRaster and PlanAsync return
    ''' early while it is Nothing.
    ''' </summary>
    Private _week As PlanWeek
    ''' <summary>
    ''' Replaced as a whole by each LaadBudgetAsync call; PlanAsync reads it both before and after
    ''' planning to see whether a project has just gone over budget.
    ''' </summary>
    Private _budget As New List(Of ProjectUrenBudget)

    ''' <summary>De aangeklikte cellen, als (medewerker, dag).</summary>
    Private ReadOnly _gekozen As New HashSet(Of (Mw As Integer, Dat As Date))
    ''' <summary>
    ''' Holds only the cells of the grid currently shown. ToonRaster clears it and MaakCel refills
    ''' it, so ToonSelectie can restyle the borders without rebuilding the grid.
    ''' </summary>
    Private ReadOnly _cellen As New Dictionary(Of (Mw As Integer, Dat As Date), Border)
    ''' <summary>
    ''' The last cell clicked without Shift. A Shift-click builds its range from here and does not
    ''' move the anchor.
    ''' </summary>
    Private _anker As (Mw As Integer, Dat As Date)?

    Private ReadOnly _weekTekst As TextBlock = Kaart.CreateTextBlock("", "SectionTitle")
    Private ReadOnly _ploeg As New ComboBox() With {.MinWidth = 200}
    Private ReadOnly _zoek As New TextBox() With {.Watermark = "naam zoeken…", .Width = 170}
    Private ReadOnly _raster As New ContentControl()
    Private ReadOnly _budgetLijst As New StackPanel() With {.Spacing = 6}
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _selectieTekst As TextBlock = Kaart.CreateTextBlock(
        "Klik op cellen om ze te kiezen (Ctrl: erbij, Shift: reeks). Klik op een naam voor de hele week, op een dag voor iedereen.", "Muted")
    Private ReadOnly _project As New AutoCompleteBox() With {
        .Watermark = "project (nummer, naam of klant)",
        .MinimumPrefixLength = 1,
        .FilterMode = AutoCompleteFilterMode.None,
        .HorizontalAlignment = HorizontalAlignment.Stretch
    }
    Private ReadOnly _omschrijving As New TextBox() With {.Watermark = "opmerking (optioneel)"}
    ''' <summary>
    ''' Read once in the constructor and used only to enable the action buttons; selecting cells
    ''' works either way.
    ''' </summary>
    Private ReadOnly _mag As Boolean

    Public Sub New(diensten As Diensten, Optional maandag As Date = Nothing)
        _diensten = diensten
        ' An omitted Date argument arrives as the default date, which means the week of today.
        _maandag = UrenRegels.Maandag(If(maandag = Nothing, Date.Today, maandag))
        _mag = diensten.Mag(TaltenixMenu.Prestaties, Toegang.Aanpassen)

        Dim koptekst As New StackPanel() With {.Spacing = 4}
        koptekst.Children.Add(Kaart.CreateTextBlock("Planning", "PageTitle"))
        Dim uitleg = Kaart.CreateTextBlock(
            "Wie staat wanneer op welk project, met per project het urenbudget uit de offertes tegenover gepresteerd en gepland. Dezelfde planning als in TALTENIX.",
            "PageSubtitle")
        uitleg.TextWrapping = TextWrapping.Wrap
        koptekst.Children.Add(uitleg)

        Dim kopieer As New Button() With {
            .Content = "Naar volgende week kopiëren",
            .IsEnabled = _mag
        }
        kopieer.Classes.Add("Secondary")
        ToolTip.SetTip(kopieer,
            "Zet de planning van deze week ook in de volgende week (wat er al staat blijft).")
        AddHandler kopieer.Click, Async Sub(s, e) Await KopieerAsync()

        Dim kop As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("*,Auto")}
        kop.Margin = New Thickness(0, 0, 0, 10)
        kop.Children.Add(koptekst)
        kopieer.VerticalAlignment = VerticalAlignment.Top
        Grid.SetColumn(kopieer, 1)
        kop.Children.Add(kopieer)

        Dim terug As New Button() With {.Content = "◀"}
        terug.Classes.Add("Secondary")
        AddHandler terug.Click, Async Sub(s, e) Await NaarAsync(-7)
        Dim vooruit As New Button() With {.Content = "▶"}
        vooruit.Classes.Add("Secondary")
        AddHandler vooruit.Click, Async Sub(s, e) Await NaarAsync(7)
        Dim deze As New Button() With {.Content = "Deze week"}
        deze.Classes.Add("Secondary")
        AddHandler deze.Click,
            Async Sub(s, e) Await NaarAsync((UrenRegels.Maandag(Date.Today) - _maandag).Days)

        Dim keuzeBalk As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        keuzeBalk.Margin = New Thickness(0, 0, 0, 10)
        _weekTekst.MinWidth = 230
        For Each c As Control In {terug, _weekTekst, vooruit, deze, _ploeg, _zoek, _melding}
            c.VerticalAlignment = VerticalAlignment.Center
            keuzeBalk.Children.Add(c)
        Next
        ' A team or search change only redraws from the loaded _week; nothing is fetched, and
        ' cells that are hidden stay in _gekozen.
        AddHandler _ploeg.SelectionChanged, Sub(s, e) ToonRaster()
        AddHandler _zoek.TextChanged, Sub(s, e) ToonRaster()

        ' The service gets the typed text and the number 25, and its results are cast to Object
        ' for the box. FilterMode None makes the box show those results as they come, without
        ' filtering them again on the text.
        _project.AsyncPopulator =
            Async Function(t As String, annuleer As System.Threading.CancellationToken) As Task(Of IEnumerable(Of Object))
                Return (Await _diensten.Uren.ProjectenAsync(t, 25)).Cast(Of Object)()
            End Function

        ' Het inplan-paneel
        Dim paneel As New StackPanel() With {.Spacing = 8}
        _selectieTekst.TextWrapping = TextWrapping.Wrap
        paneel.Children.Add(_selectieTekst)
        paneel.Children.Add(_project)
        paneel.Children.Add(_omschrijving)
        Dim inzetten As New Button() With {.Content = "Inplannen", .IsEnabled = _mag}
        inzetten.Classes.Add("Primary")
        ToolTip.SetTip(inzetten,
            "Het project bij de gekozen cellen zetten (wat er al staat blijft).")
        AddHandler inzetten.Click, Async Sub(s, e) Await PlanAsync(False)
        Dim vervang As New Button() With {.Content = "Vervangen", .IsEnabled = _mag}
        vervang.Classes.Add("Secondary")
        ToolTip.SetTip(vervang,
            "Wat er in de gekozen cellen staat vervangen door dit project.")
        AddHandler vervang.Click, Async Sub(s, e) Await PlanAsync(True)
        Dim wis As New Button() With {.Content = "Wissen", .IsEnabled = _mag}
        wis.Classes.Add("Secondary")
        ToolTip.SetTip(wis,
            "De planning in de gekozen cellen weghalen.")
        AddHandler wis.Click, Async Sub(s, e) Await WisAsync()
        Dim rij As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        rij.Children.Add(inzetten)
        rij.Children.Add(vervang)
        rij.Children.Add(wis)
        paneel.Children.Add(rij)

        Dim rechter As New StackPanel() With {.Spacing = 10}
        rechter.Children.Add(Projectoverzicht.Kaartje("Inplannen", "", paneel))
        rechter.Children.Add(Projectoverzicht.Kaartje(
            "Projecten en budget",
            "Budget (offertes) tegenover gepresteerd en gepland vanaf vandaag. Klik om in te plannen.",
            New ScrollViewer() With {.Content = _budgetLijst, .MaxHeight = 520}))

        Dim rasterKaart As New Border() With {.Child = _raster, .Padding = New Thickness(8)}
        rasterKaart.Classes.Add("Card")

        ' The grid takes the remaining width, then a 16-pixel gap, then a fixed 340-pixel column
        ' for the planning and budget cards.
        Dim werkvlak As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("*,16,340")}
        ' With horizontal scrolling disabled, the grid's star columns shrink to the available
        ' width instead of growing past it.
        werkvlak.Children.Add(New ScrollViewer() With {.Content = rasterKaart,
            .HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled})
        Dim rechterSchuif As New ScrollViewer() With {.Content = rechter}
        Grid.SetColumn(rechterSchuif, 2)
        werkvlak.Children.Add(rechterSchuif)

        Dim onderdeel As New Grid() With {.RowDefinitions = New RowDefinitions("Auto,Auto,*")}
        onderdeel.Children.Add(kop)
        Grid.SetRow(keuzeBalk, 1)
        onderdeel.Children.Add(keuzeBalk)
        Grid.SetRow(werkvlak, 2)
        onderdeel.Children.Add(werkvlak)
        Content = onderdeel

        ' The keys are read on the way down, before a button can mark the press as handled.
        Me.AddHandler(InputElement.PointerPressedEvent,
            New EventHandler(Of PointerPressedEventArgs)(Sub(s, e) LaatsteModifiers = e.KeyModifiers),
            RoutingStrategies.Tunnel)

        ' Posting defers the first load until the constructor has returned and the layout exists;
        ' its result is written into the controls built above.
        Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

    ''' <summary>De getoonde medewerkers, na de keuze van ploeg en zoektekst.</summary>
    Private Function Getoond() As List(Of (Mw As Integer, Naam As String))
        ' Without a loaded week there are no rows, so header clicks and Reeks then work on an
        ' empty list.
        If _week Is Nothing Then
            Return New List(Of (Mw As Integer, Naam As String))()
        End If

        Dim lijst As IEnumerable(Of (Mw As Integer, Naam As String)) =
            _week.Medewerkers.AsEnumerable()
        ' Index 0 is "Alle medewerkers", 1 is "Enkel ingepland", and from 2 on each index is a
        ' team at index minus 2, matching the list LaadAsync builds.
        Dim keuze = _ploeg.SelectedIndex
        If keuze = 1 Then
            ' "Enkel ingepland" keeps employees with at least one PlanItem anywhere in the loaded
            ' week.
            Dim ingepland = _week.Items.Select(Function(i) i.MedewerkerId).ToHashSet()
            lijst = lijst.Where(Function(m) ingepland.Contains(m.Mw))
        ElseIf keuze > 1 AndAlso keuze - 2 < _week.Ploegen.Count Then
            Dim ids = _week.Ploegen(keuze - 2).Medewerkers
            lijst = lijst.Where(Function(m) ids.Contains(m.Mw))
        End If

        ' Text can be Nothing. The match is a case-insensitive substring, so "an" keeps a name
        ' like "Jan".
        Dim zoek = If(_zoek.Text, "").Trim()
        If zoek <> "" Then
            lijst = lijst.Where(
                Function(m) m.Naam.IndexOf(zoek, StringComparison.OrdinalIgnoreCase) >= 0)
        End If

        Return lijst.ToList()
    End Function

    Private Shared Function Kleur(c As String) As IBrush
        Return Thema.Borstel(c)
    End Function

    ''' <summary>Elk project krijgt een vaste kleur.</summary>
    Private Shared Function ProjectKleur(id As String) As String
        Dim palet = {"#DCE9FB", "#DFF3E4", "#FDEBD3", "#EDE4FB", "#FBE0EA",
            "#D9F2F2", "#F3F0D2", "#E6E9EE"}
        ' Polynomial string hash kept below 1000003, so hash * 31 + char always fits in a Long.
        ' The same id always gets the same colour in the grid and on the budget cards. For "A",
        ' hash = 65 and 65 Mod 8 = 1 gives the second colour. Nothing or "" gives the first.
        Dim hash As Long = 0
        For Each c In If(id, "")
            hash = (hash * 31 + AscW(c)) Mod 1000003
        Next
        Return palet(CInt(hash Mod palet.Length))
    End Function

    ''' <summary>
    ''' Rebuilds the whole grid from _week on every call; no cell is updated in place.
    ''' </summary>
    Private Sub ToonRaster()
        If _week Is Nothing Then Return
        ' Cleared first so _cellen never refers to borders of a grid that is no longer shown.
        _cellen.Clear()

        Dim w = _week
        Dim medewerkers = Getoond()

        ' Column 0 holds the name buttons, day i goes in column i + 1, so days 0 to 4 get the star
        ' columns and days 5 and 6 the narrow 52-pixel ones.
        Dim raster As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("170,*,*,*,*,*,52,52")}
        raster.RowDefinitions.Add(New RowDefinition(GridLength.Auto))
        For i = 0 To 6
            Dim dag = _maandag.AddDays(i)
            Dim feest As String = Nothing
            ' TryGetValue leaves feest as Nothing on an ordinary day, so only holidays get a
            ' second line with their translated name.
            w.Feestdagen.TryGetValue(dag, feest)
            Dim hoofd As New Button() With {
                .Content = $"{UrenTaal.DagKort(dag)} {dag:dd/MM}{If(feest IsNot Nothing, Environment.NewLine & VertaalFuncties.Vt(feest), "")}",
                .HorizontalAlignment = HorizontalAlignment.Stretch,
                .HorizontalContentAlignment = HorizontalAlignment.Center,
                .Padding = New Thickness(4, 3), .Margin = New Thickness(1),
                .MinWidth = If(i < 5, 90, 48)
            }
            hoofd.Classes.Add("Secondary")
            If dag = Date.Today Then hoofd.FontWeight = FontWeight.Bold
            ToolTip.SetTip(hoofd, "Deze dag voor alle getoonde medewerkers kiezen")
            Dim gekozenDag = dag
            ' Click arguments carry no key state, so the Ctrl check reads LaatsteModifiers, set at
            ' the press. Getoond is called at click time, so the day is chosen only for the rows
            ' shown then.
            AddHandler hoofd.Click,
                Sub(s, e) Kies(Getoond().Select(
                    Function(m) (m.Mw, gekozenDag)), (LaatsteModifiers And KeyModifiers.Control) <> 0)
            Grid.SetColumn(hoofd, i + 1)
            raster.Children.Add(hoofd)
        Next
        Dim rij = 1
        For Each m In medewerkers
            raster.RowDefinitions.Add(New RowDefinition(GridLength.Auto))
            Dim mw = m.Mw
            Dim naam As New Button() With {
                .Content = m.Naam, .HorizontalAlignment = HorizontalAlignment.Stretch,
                .HorizontalContentAlignment = HorizontalAlignment.Left,
                .Padding = New Thickness(6, 2), .Margin = New Thickness(0, 1, 4, 1),
                .VerticalAlignment = VerticalAlignment.Stretch
            }
            naam.Classes.Add("Secondary")
            ToolTip.SetTip(naam, "De werkdagen van deze medewerker kiezen")
            ' Only the first five days from _maandag are chosen, so the two weekend columns stay
            ' out of a name click.
            AddHandler naam.Click,
                Sub(s, e) Kies(Enumerable.Range(0, 5).Select(
                    Function(i) (mw, _maandag.AddDays(i))), (LaatsteModifiers And KeyModifiers.Control) <> 0)
            Grid.SetRow(naam, rij)
            raster.Children.Add(naam)
            For i = 0 To 6
                Dim cel = MaakCel(m.Mw, _maandag.AddDays(i))
                Grid.SetRow(cel, rij)
                Grid.SetColumn(cel, i + 1)
                raster.Children.Add(cel)
            Next
            rij += 1
        Next
        ' With no rows, a single message row spans all eight columns under the day headers.
        If medewerkers.Count = 0 Then
            raster.RowDefinitions.Add(New RowDefinition(GridLength.Auto))
            Dim leeg = Kaart.CreateTextBlock("Geen medewerkers voor deze keuze.", "Muted")
            Grid.SetRow(leeg, 1)
            Grid.SetColumnSpan(leeg, 8)
            raster.Children.Add(leeg)
        End If
        _raster.Content = raster
        ' The new cells start unstyled, so the kept selection is drawn onto them again.
        ToonSelectie()
    End Sub

    ''' <summary>De ingedrukte toetsen bij de laatste muisdruk.</summary>
    Private LaatsteModifiers As KeyModifiers

    ''' <summary>
    ''' Only sees presses that bubble up to the view; the tunnel handler added in the constructor
    ''' already caught the ones a button marks as handled.
    ''' </summary>
    Protected Overrides Sub OnPointerPressed(e As PointerPressedEventArgs)
        LaatsteModifiers = e.KeyModifiers
        MyBase.OnPointerPressed(e)
    End Sub

    Private Function MaakCel(mw As Integer, d As Date) As Border
        Dim w = _week
        Dim inhoud As New StackPanel() With {.Spacing = 2}
        Dim afwezig As String = Nothing
        Dim feest As String = Nothing
        w.Feestdagen.TryGetValue(d, feest)

        ' Cells where DagtaakVan is 0 get a muted background; an absence or a holiday then
        ' overrides this colour.
        Dim achtergrond = If(w.DagtaakVan(mw, d) = 0, "#F3F4F6", "#FFFFFF")
        ' Absence takes precedence over a holiday. Codes V, Z and F get their own label, and any
        ' other code shows the generic "afwezig".
        If w.Afwezig.TryGetValue((mw, d), afwezig) Then
            inhoud.Children.Add(New TextBlock() With {
                .Text = If(afwezig = "V", "verlof", If(afwezig = "Z", "ziek",
                    If(afwezig = "F", "feestdag", "afwezig"))),
                .FontSize = 12, .Foreground = Kleur("#1E4F99"), .FontWeight = FontWeight.SemiBold})
            achtergrond = "#E8F0FC"
        ElseIf feest IsNot Nothing Then
            achtergrond = "#EEF0F3"
        End If

        ' Each PlanItem gets a label coloured by ProjectKleur, the same colour as the left edge of
        ' that project's budget card.
        For Each item As PlanItem In w.Op(mw, d)
            Dim etiket As New Border() With {
                .Background = Kleur(ProjectKleur(item.ProjectId)),
                .CornerRadius = New CornerRadius(4),
                .Padding = New Thickness(5, 2),
                .Child = New TextBlock() With {
                    .Text = item.ProjectId, .FontSize = 12, .FontWeight = FontWeight.SemiBold,
                    .Foreground = Kleur("#1F2937")
                }
            }
            ToolTip.SetTip(etiket,
                $"{item.ProjectId} {item.ProjectNaam}" &
                If(item.Omschrijving <> "", Environment.NewLine & item.Omschrijving, "") &
                If(item.Werfleider, Environment.NewLine & VertaalFuncties.Vt("werfleider"), ""))
            inhoud.Children.Add(etiket)
        Next

        ' Wat er al geboekt is, onder de planning (niet bij afwezigheid)
        Dim geboekt As Double
        ' Booked hours show only when above zero and the cell has no absence; 7.5 shows as "7,5 u
        ' geboekt".
        If w.Geboekt.TryGetValue((mw, d), geboekt) AndAlso geboekt > 0 AndAlso
           afwezig Is Nothing Then
            inhoud.Children.Add(New TextBlock() With {
                .Text = VertaalFuncties.VtF($"{geboekt.ToString("0.##", Be)} u geboekt"),
                .FontSize = 10.5, .Foreground = Kleur("#6B7280")})
        End If

        Dim cel As New Border() With {
            .Background = Kleur(achtergrond), .BorderBrush = Kleur("#E5E7EB"),
            .BorderThickness = New Thickness(1), .Margin = New Thickness(1),
            .Padding = New Thickness(4), .MinHeight = 38, .Child = inhoud,
            .Cursor = New Cursor(StandardCursorType.Hand)
        }
        ' A plain click replaces the selection and moves the anchor. Ctrl adds the cell, or
        ' removes it if it was already chosen. Shift with an anchor adds the whole rectangle from
        ' Reeks; if every cell in it was already chosen, the rectangle is removed instead.
        AddHandler cel.PointerPressed,
            Sub(s, e)
                ' Zonder toets een nieuwe keuze, Ctrl voegt erbij, Shift kiest
                ' een reeks vanaf het anker
                Dim aangeklikt = (mw, d)
                If (e.KeyModifiers And KeyModifiers.Shift) <> 0 AndAlso
                   _anker.HasValue Then
                    Kies(Reeks(_anker.Value, aangeklikt), True)
                Else
                    Kies({aangeklikt}, (e.KeyModifiers And KeyModifiers.Control) <> 0)
                    _anker = aangeklikt
                End If
            End Sub
        ' Opens the hours week of this employee on this day through GaMetTerug, passing Me as the
        ' view to return to.
        AddHandler cel.DoubleTapped,
            Sub(s, e) _diensten.GaMetTerug(Function() New UrenWeekView(_diensten, mw, d), Me)
        ' Registers the cell so ToonSelectie can restyle it later.
        _cellen((mw, d)) = cel
        Return cel
    End Function

    ''' <summary>
    ''' Alle cellen van het anker tot de aangeklikte cel, enkel bij de getoonde
    ''' medewerkers (Shift).
    ''' </summary>
    Private Function Reeks(a As (Mw As Integer, Dat As Date),
                           b As (Mw As Integer, Dat As Date)) _
                           As IEnumerable(Of (Mw As Integer, Dat As Date))
        ' The rectangle follows the rows as currently shown, so a filtered-out employee between
        ' the two rows is skipped.
        Dim volgorde = Getoond().Select(Function(m) m.Mw).ToList()
        Dim rijA = volgorde.IndexOf(a.Mw)
        Dim rijB = volgorde.IndexOf(b.Mw)
        ' If either end is no longer in the shown rows, only the clicked cell is returned.
        If rijA < 0 OrElse rijB < 0 Then Return {b}
        ' The dates are ordered so a range works in both directions. An anchor in row 1 on day 2
        ' and a click in row 3 on day 1 give rows 1 to 3 on days 1 and 2, six cells.
        Dim vanaf As Date = If(a.Dat < b.Dat, a.Dat, b.Dat)
        Dim tot As Date = If(a.Dat < b.Dat, b.Dat, a.Dat)
        Dim cellen As New List(Of (Mw As Integer, Dat As Date))()
        For rij = Math.Min(rijA, rijB) To Math.Max(rijA, rijB)
            Dim d = vanaf
            Do While d <= tot
                cellen.Add((volgorde(rij), d))
                d = d.AddDays(1)
            Loop
        Next
        Return cellen
    End Function

    ''' <summary>
    ''' Kiest de cellen: opnieuw, of erbij. Zijn ze bij het erbij kiezen al
    ''' allemaal gekozen, dan gaan ze eruit.
    ''' </summary>
    Private Sub Kies(cellen As IEnumerable(Of (Mw As Integer, Dat As Date)), erbij As Boolean)
        ' Materialised once, because the list is read both by All and by one of the loops.
        Dim lijst = cellen.ToList()
        If Not erbij Then _gekozen.Clear()
        ' Adding cells that are all already chosen turns into removing them, so a second
        ' Ctrl-click on the same day header deselects that day. An empty list counts as all chosen
        ' and changes nothing.
        If erbij AndAlso lijst.All(Function(c) _gekozen.Contains(c)) Then
            For Each c In lijst
                _gekozen.Remove(c)
            Next
        Else
            For Each c In lijst
                _gekozen.Add(c)
            Next
        End If
        ToonSelectie()
    End Sub

    ''' <summary>
    ''' Selected cells get a thicker, coloured border; all others go back to the normal one.
    ''' </summary>
    Private Sub ToonSelectie()
        For Each paar In _cellen
            Dim gekozen = _gekozen.Contains(paar.Key)
            paar.Value.BorderBrush = Kleur(If(gekozen, "#0A72C2", "#E5E7EB"))
            paar.Value.BorderThickness = New Thickness(If(gekozen, 2, 1))
        Next
        If _gekozen.Count = 0 Then
            _selectieTekst.Text =
                "Klik op cellen om ze te kiezen (Ctrl: erbij, Shift: reeks). Klik op een naam voor de hele week, op een dag voor iedereen. Dubbelklik opent de uren."
            Return
        End If
        ' Counts distinct employees, so three days of one person read "3 cellen gekozen (1
        ' medewerker…)".
        Dim aantalMw = _gekozen.Select(Function(c) c.Mw).Distinct().Count()
        ' The hour total sums DagtaakVan over every chosen cell, including absent ones and cells
        ' in rows hidden by the filter.
        Dim uren = _gekozen.Sum(Function(c) _week.DagtaakVan(c.Mw, c.Dat))
        Dim celTekst = If(_gekozen.Count = 1,
            VertaalFuncties.VtF($"{_gekozen.Count} cel"),
            VertaalFuncties.VtF($"{_gekozen.Count} cellen"))
        Dim mwTekst = If(aantalMw = 1,
            VertaalFuncties.VtF($"{aantalMw} medewerker"),
            VertaalFuncties.VtF($"{aantalMw} medewerkers"))

        _selectieTekst.Text = VertaalFuncties.VtF(
            $"{celTekst} gekozen ({mwTekst}, ± {uren.ToString("0.#", Be)} u).")
    End Sub

    ''' <summary>Het aangeduide project: de keuze of het ingetikte nummer.</summary>
    Private Function GekozenProject() As String
        ' A suggestion picked from the list wins; otherwise the typed text is cut at its first " ·
        ' ", so "1234 · Naam" gives "1234". Empty text gives "".
        Dim gekozen = TryCast(_project.SelectedItem, ProjectKeuze)
        If gekozen IsNot Nothing Then Return gekozen.Id
        Return If(_project.Text, "").Split({" · "}, StringSplitOptions.None)(0).Trim()
    End Function

    ''' <summary>
    ''' De budgetkaartjes: budget uit de offertes tegenover gepresteerd en
    ''' gepland. Klikken op een kaartje zet dat project klaar in het
    ''' inplan-paneel.
    ''' </summary>
    Private Sub ToonBudget()
        ' Rebuilt from _budget on every call, in the order of that list.
        _budgetLijst.Children.Clear()
        If _budget.Count = 0 Then
            _budgetLijst.Children.Add(Kaart.CreateTextBlock(
                "Nog geen projecten rond deze week. Zoek een project hierboven om het in te plannen.",
                "Muted"))
            Return
        End If
        For Each p In _budget
            Dim inhoud As New StackPanel() With {.Spacing = 3}
            Dim rij As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("*,Auto")}
            rij.Children.Add(New TextBlock() With {
                .Text = $"{p.ProjectId} {p.Naam}", .FontSize = 12.5,
                .FontWeight = FontWeight.SemiBold, .TextTrimming = TextTrimming.CharacterEllipsis
            })
            Dim deze As New TextBlock() With {
                .Text = If(p.DezeWeek > 0,
                    VertaalFuncties.VtF($"{p.DezeWeek.ToString("0.#", Be)} u deze week"), ""),
                .FontSize = 11.5, .Foreground = Kleur("#0A72C2"), .Margin = New Thickness(8, 0, 0, 0)
            }
            Grid.SetColumn(deze, 1)
            rij.Children.Add(deze)
            inhoud.Children.Add(rij)

            If p.HeeftBudget Then
                ' Dividing by the larger of the budget and the used hours keeps the three shares
                ' at most 1 in total. With budget 100, performed 60 and planned 20 the bar is
                ' 0.6*, 0.2*, 0.2*. With 80 and 40 the total is 120, giving about 0.67*, 0.33* and
                ' no free part.
                Dim totaal = Math.Max(p.BudgetUren, p.GepresteerdeUren + p.GeplandeUren)
                Dim balk As New Grid() With {.Height = 8}
                ' Each share is at least 0.001 so every star width stays positive;
                ' InvariantCulture gives a decimal point that the grid length parser reads.
                balk.ColumnDefinitions = New ColumnDefinitions(
                    $"{Math.Max(0.001, p.GepresteerdeUren / totaal).ToString(Globalization.CultureInfo.InvariantCulture)}*," &
                    $"{Math.Max(0.001, p.GeplandeUren / totaal).ToString(Globalization.CultureInfo.InvariantCulture)}*," &
                    $"{Math.Max(0.001, 1 - (p.GepresteerdeUren + p.GeplandeUren) / totaal).ToString(Globalization.CultureInfo.InvariantCulture)}*")
                ' Rest below zero turns the performed and planned segments and the summary text
                ' red; the summary then shows minus Rest as hours over budget.
                Dim teVeel = p.Rest < 0
                Dim gepresteerd As New Border() With {
                    .Background = Kleur(If(teVeel, "#C53030", "#0A72C2")), .CornerRadius = New CornerRadius(4, 0, 0, 4)
                }
                Dim gepland As New Border() With {.Background = Kleur(If(teVeel, "#F4A3A3", "#9CC7EA"))}
                Dim vrij As New Border() With {
                    .Background = Kleur("#E5E7EB"), .CornerRadius = New CornerRadius(0, 4, 4, 0)
                }
                balk.Children.Add(gepresteerd)
                Grid.SetColumn(gepland, 1)
                balk.Children.Add(gepland)
                Grid.SetColumn(vrij, 2)
                balk.Children.Add(vrij)
                inhoud.Children.Add(balk)
                ' The variable deze is reused here for the summary line under the bar.
                deze = New TextBlock() With {
                    .FontSize = 11.5, .Foreground = Kleur(If(teVeel, "#C53030", "#4B5563")), .TextWrapping = TextWrapping.Wrap,
                    .Text = VertaalFuncties.VtF(
                        $"budget {p.BudgetUren.ToString("0", Be)} u · gepresteerd {p.GepresteerdeUren.ToString("0", Be)} · gepland {p.GeplandeUren.ToString("0", Be)} · ") &
                        If(teVeel,
                            VertaalFuncties.VtF($"{(-p.Rest).ToString("0", Be)} u over budget"),
                            VertaalFuncties.VtF($"nog {p.Rest.ToString("0", Be)} u"))
                }
                inhoud.Children.Add(deze)
            Else
                inhoud.Children.Add(New TextBlock() With {
                    .FontSize = 11.5, .Foreground = Kleur("#6B7280"),
                    .Text = VertaalFuncties.VtF(
                        $"geen offertebudget · gepresteerd {p.GepresteerdeUren.ToString("0", Be)} u · gepland {p.GeplandeUren.ToString("0", Be)} u")
                })
            End If

            Dim kaartje As New Border() With {
                .Child = inhoud, .Padding = New Thickness(8, 6), .CornerRadius = New CornerRadius(6),
                .Background = Kleur("#FAFBFC"), .BorderBrush = Kleur(ProjectKleur(p.ProjectId)),
                .BorderThickness = New Thickness(3, 0, 0, 0),
                .Cursor = New Cursor(StandardCursorType.Hand)
            }
            ToolTip.SetTip(kaartje, p.Klant)
            ' A card click only puts the project number in the search box and a hint in _melding;
            ' cells still have to be chosen.
            AddHandler kaartje.PointerPressed,
                Sub(s, e)
                    _project.Text = p.ProjectId
                    _melding.Text = VertaalFuncties.VtF(
                        $"Project {p.ProjectId} gekozen: kies de cellen en klik 'Inplannen'.")
                End Sub
            _budgetLijst.Children.Add(kaartje)
        Next
    End Sub

    ''' <summary>Kiest de eerste dagen van de week voor één medewerker.</summary>
    Friend Sub KiesVoorProef(mw As Integer, dagen As Integer)
        ' Replaces the selection with the first dagen days of the week for employee mw; with 0 the
        ' selection is simply cleared.
        Kies(Enumerable.Range(0, dagen).Select(Function(i) (mw, _maandag.AddDays(i))), False)
    End Sub

    Private Async Function NaarAsync(dagen As Integer) As Task
        ' The selection is cleared because its keys hold dates of the week being left.
        _maandag = _maandag.AddDays(dagen)
        _gekozen.Clear()
        Await LaadAsync()
    End Function

    Private Async Function LaadAsync() As Task
        ' The header is set before the await, so it already shows the new week while loading.
        _weekTekst.Text = VertaalFuncties.VtF(
            $"Week {Globalization.ISOWeek.GetWeekOfYear(_maandag)} · {_maandag.ToString("dd/MM", Be)} – {_maandag.AddDays(6).ToString("dd/MM/yyyy", Be)}")
        _melding.Text = "Laden…"
        Try
            _week = Await _diensten.Planning.PlanWeekAsync(_maandag)
            ' The two fixed entries come first, matching the index mapping in Getoond.
            Dim ploegen = New List(Of String)() From {"Alle medewerkers", "Enkel ingepland"}
            ploegen.AddRange(_week.Ploegen.Select(Function(p) VertaalFuncties.Vt("Ploeg ") & p.Naam))
            ' The previous index is kept when it still exists in the new list, else it falls back
            ' to "Alle medewerkers".
            Dim keuze = _ploeg.SelectedIndex
            _ploeg.ItemsSource = ploegen
            _ploeg.SelectedIndex = If(keuze >= 0 AndAlso keuze < ploegen.Count, keuze, 0)
            ' Called explicitly because the selected index may be unchanged, in which case no
            ' SelectionChanged redraw happens.
            ToonRaster()
            _melding.Text = ""
            ' A failure in the week load or in the budget load ends in the catch, which shows the
            ' exception message in _melding.
            Await LaadBudgetAsync()
        Catch fout As Exception
            _melding.Text = VertaalFuncties.Vt("Laden lukte niet: ") & fout.Message
        End Try
    End Function

    ''' <summary>
    ''' Laadt de urenbudgetten rond deze week; een extra project komt er ook
    ''' bij te staan.
    ''' </summary>
    Private Async Function LaadBudgetAsync(Optional extra As String = Nothing) As Task
        ' The extra project goes to the service as a one-element array; without one, Nothing is
        ' passed.
        _budget = Await _diensten.Planning.UrenBudgetAsync(_maandag,
            If(extra Is Nothing, Nothing, {extra}))
        ToonBudget()
    End Function

    Private Async Function PlanAsync(vervang As Boolean) As Task
        ' The checks run in order: a loaded week, a project, then at least one chosen cell; each
        ' one stops with its own message.
        If _week Is Nothing Then Return
        Dim projectId = GekozenProject()
        If projectId = "" Then
            _melding.Text = "Kies een project."
            Return
        End If
        If _gekozen.Count = 0 Then
            _melding.Text = "Kies eerst de cellen (medewerkers en dagen)."
            Return
        End If
        ' Verlof, ziekte en feestdagen worden overgeslagen
        Dim afwezig = _gekozen.Where(Function(c) _week.Afwezig.ContainsKey(c) OrElse
            _week.Feestdagen.ContainsKey(c.Dat)).ToList()
        Dim werkdagen = _gekozen.Except(afwezig).ToList()
        If werkdagen.Count = 0 Then
            _melding.Text = "De gekozen cellen zijn allemaal afwezig of feestdag."
            Return
        End If
        ' The budget as it was before planning, so the dialog below only appears when this action
        ' is what takes the project over budget.
        Dim budget = _budget.FirstOrDefault(Function(b) String.Equals(b.ProjectId, projectId,
            StringComparison.OrdinalIgnoreCase))
        Dim hoeveel As Integer = 0
        Dim melding = ""
        ' One service call per date, with all chosen employees of that date. The first non-empty
        ' error text stops the loop and is shown, and the method returns before reloading; hoeveel
        ' sums the counts the service returns.
        For Each dag In werkdagen.GroupBy(Function(c) c.Dat)
            Dim resultaat = Await _diensten.Planning.PlanAsync(
                dag.Select(Function(c) c.Mw), {dag.Key}, projectId, If(_omschrijving.Text, ""), vervang)
            If resultaat.Item2 <> "" Then
                melding = resultaat.Item2
                Exit For
            End If
            hoeveel += resultaat.Item1
        Next
        If melding <> "" Then
            _melding.Text = melding
            Return
        End If
        ' Reloads the week and then the budget, passing the project so its card shows up even when
        ' it was not listed yet.
        _week = Await _diensten.Planning.PlanWeekAsync(_maandag)
        ToonRaster()
        Await LaadBudgetAsync(projectId)

        Dim bijBudget = _budget.FirstOrDefault(
            Function(b) String.Equals(b.ProjectId, projectId, StringComparison.OrdinalIgnoreCase))
        Dim meldtekst = If(hoeveel = 1,
            VertaalFuncties.VtF($"{hoeveel} dag ingepland op {projectId}"),
            VertaalFuncties.VtF($"{hoeveel} dagen ingepland op {projectId}"))
        Dim overgeslagen = If(afwezig.Count > 0,
            VertaalFuncties.VtF($" ({afwezig.Count} afwezig of feestdag overgeslagen)"), "")
        meldtekst &= overgeslagen & "."
        ' The warning text is added whenever the project is over budget after planning. If it was
        ' already over before (Rest -2), only the text appears; if it was at 5 and is now at -3,
        ' the dialog opens as well.
        If bijBudget IsNot Nothing AndAlso bijBudget.HeeftBudget AndAlso
           bijBudget.Rest < 0 Then
            meldtekst &= VertaalFuncties.VtF(
                $" Let op: {projectId} gaat {(-bijBudget.Rest).ToString("0.#", Be)} u over het budget van {bijBudget.BudgetUren.ToString("0.#", Be)} u.")
            ' Enkel een venster als het project nu pas over het budget gaat
            If budget Is Nothing OrElse budget.Rest >= 0 Then
                Await Dialoog.VraagAsync(Me, "Over budget",
                    VertaalFuncties.VtF(
                        $"{projectId} {bijBudget.Naam}{Environment.NewLine}Budget {bijBudget.BudgetUren.ToString("0.#", Be)} u, gepresteerd {bijBudget.GepresteerdeUren.ToString("0.#", Be)} u, gepland {bijBudget.GeplandeUren.ToString("0.#", Be)} u: {(-bijBudget.Rest).ToString("0.#", Be)} u te veel."),
                    {"OK"})
            End If
        End If
        _melding.Text = meldtekst
    End Function

    Private Async Function WisAsync() As Task
        ' Unlike PlanAsync, no loaded week is needed here and absent cells are not skipped.
        If _gekozen.Count = 0 Then
            _melding.Text = "Kies eerst de cellen."
            Return
        End If
        Dim projectId = ""
        ' Button 0 always cancels. With a project filled in, button 1 wipes everything in the
        ' cells and button 2 only that project; without one, button 1 is the only wipe option.
        Dim vraag = Await Dialoog.VraagAsync(Me, "Planning wissen",
            If(_gekozen.Count = 1,
                VertaalFuncties.VtF($"De planning van {_gekozen.Count} cel wissen?"),
                VertaalFuncties.VtF($"De planning van {_gekozen.Count} cellen wissen?")) &
            If(GekozenProject() <> "",
                VertaalFuncties.VtF($"{Environment.NewLine}Enkel {GekozenProject()}, of alles in die cellen?"), ""),
            If(GekozenProject() <> "",
                {"Annuleren", "Alles", VertaalFuncties.Vt("Enkel ") & GekozenProject()},
                {"Annuleren", "Wissen"}))
        If vraag = 0 Then Return
        ' projectId stays "" for the whole-cell choice; only button 2 passes the project.
        If vraag = 2 Then projectId = GekozenProject()

        Dim weg = 0
        ' One call per date, as in PlanAsync, adding up the counts the service returns.
        For Each dag In _gekozen.GroupBy(Function(c) c.Dat)
            weg += Await _diensten.Planning.WisPlanningAsync(
                dag.Select(Function(c) c.Mw), {dag.Key}, projectId)
        Next
        ' The selection is kept after wiping, so the same cells can be planned again at once.
        _melding.Text = VertaalFuncties.VtF($"{weg} gewist.")
        _week = Await _diensten.Planning.PlanWeekAsync(_maandag)
        ToonRaster()
        Await LaadBudgetAsync()
    End Function

    Private Async Function KopieerAsync() As Task
        Dim vraag = Await Dialoog.VraagAsync(Me, "Planning kopiëren",
            VertaalFuncties.VtF(
                $"De planning van week {Globalization.ISOWeek.GetWeekOfYear(_maandag)} ook in week {Globalization.ISOWeek.GetWeekOfYear(_maandag.AddDays(7))} zetten? Wat daar al staat blijft."),
            {"Annuleren", "Kopiëren"})
        ' Only the "Kopiëren" button, index 1, continues.
        If vraag <> 1 Then Return
        Dim aantal = Await _diensten.Planning.KopieerPlanWeekAsync(_maandag, _maandag.AddDays(7))
        ' After copying, the view moves to the target week and clears the selection, whose keys
        ' hold the old dates.
        _maandag = _maandag.AddDays(7)
        _gekozen.Clear()
        Await LaadAsync()
        ' Set after LaadAsync, which empties _melding when it succeeds, so the copy count stays
        ' visible.
        _melding.Text = VertaalFuncties.VtF($"{aantal} dagen gekopieerd naar deze week.")
    End Function
End Class
