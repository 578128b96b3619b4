' Draws a planning board of technicians against days, with a toolbar for switching between a week
' grid and an hourly day grid, moving the date, filtering technicians and optionally choosing a
' TaltenixMobile board. It also has a side list of items without a technician, showing work
' orders, projects or maintenance. The constructor builds the whole layout and wires every
' handler, then posts LaadAsync to the UI thread, so the grid shows a loading placeholder first.
' Teken is the common redraw path: it does nothing while _bord is Nothing, then builds either
' TekenDag or TekenWeek depending on _dagModus. TekenWeek clears and refills _weekCellen so cells
' can be found again by (employee id, date).
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Aanmelding
Imports PrivoNix.Uren

''' <summary>Het planbord: één rij per technieker, kolom per dag.
''' Een kaartje versleep je naar een andere dag of een andere rij; "te
''' plannen" rechts zijn de werkbonnen en projectdagen die nog blanco
''' staan.</summary>
Partial Public Class PlanbordView
    Inherits UserControl

    Private Const Formaat = "taltenix-planbord-item"
    Private UurBreedte As Double = 84
    ''' <summary>
    ''' Used both as the fixed width of the grid's first column and as the width of each NaamCel, so
    ''' the two stay aligned only while they share this value.
    ''' </summary>
    Private Const NaamBreedte = 170.0
    Private Const HeleDagBreedte = 170.0
    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' False shows the week grid and True the hourly day grid; it decides what Van returns, which
    ''' builder Teken calls and whether a resize triggers a redraw.
    ''' </summary>
    Private _dagModus As Boolean
    Private _dag As Date = Date.Today         ' ankerdag van de week, of gekozen dag
    ''' <summary>
    ''' Nothing until the first load completes; Teken and Medewerkers must not draw from it before
    ''' then.
    ''' </summary>
    Private _bord As Planbord
    Private _inTePlannen As New List(Of PlanbordItem)
    ''' <summary>
    ''' Evaluated once in the constructor, so a change in rights only takes effect in a new view.
    ''' </summary>
    Private ReadOnly _magWerkbon, _magProject As Boolean
    Private ReadOnly _titel As TextBlock = Kaart.CreateTextBlock("", "SectionTitle")
    Private ReadOnly _raster As New ContentControl
    Private ReadOnly _zijlijst As New StackPanel With {.Spacing = 6}
    Private ReadOnly _zoek As New TextBox With {.Watermark = "technieker zoeken…", .Width = 180}
    Private ReadOnly _zoekZij As New TextBox With {.Watermark = "klant, gemeente, nummer…"}
    Private ReadOnly _melding As New TextBlock With {.FontSize = 12.5, .FontWeight = FontWeight.SemiBold, .TextWrapping = TextWrapping.Wrap}
    Private ReadOnly _knopWeek As New Button With {.Content = "Week"}
    Private ReadOnly _knopDag As New Button With {.Content = "Dag (per uur)"}
    Private _druk As Point?
    Private _drukItem As PlanbordItem
    Private _grijpX As Double
    Private _gesleept As PlanbordItem
    ''' <summary>
    ''' In project mode the side search asks the service for matches after a typing pause; otherwise
    ''' the list is refiltered locally on every keystroke.
    ''' </summary>
    Private _zijProjecten As Boolean
    Private _projecten As New List(Of PlanbordItem)
    Private ReadOnly _knopZijWerkbon As New Button With {.Content = "Werkbonnen"}
    Private ReadOnly _knopZijProject As New Button With {.Content = "Projecten"}
    Private _zijOnderhoud As Boolean
    Private _beurten As New List(Of PlanbordItem)
    Private ReadOnly _knopZijOnderhoud As New Button With {.Content = "Onderhoud"}
    Private ReadOnly _zijUitleg As TextBlock = Kaart.CreateTextBlock("", "Muted")
    ''' <summary>
    ''' Debounce for the project search: each keystroke restarts the 250 ms interval, so only the
    ''' last pause in typing sends a query.
    ''' </summary>
    Private ReadOnly _zoekPauze As New Avalonia.Threading.DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(250)}
    Private _wachtPlek As (MW As Integer, Doel As Date, Uur As TimeSpan?)?
    ''' <summary>
    ''' Filled only by WeekCel and emptied at the start of each TekenWeek, so it holds just the
    ''' cells of the week grid most recently drawn.
    ''' </summary>
    Private ReadOnly _weekCellen As New Dictionary(Of (Integer, Date), Border)
    ' Zit er een koppeling met een TaltenixMobile-bord in de programma-
    ' instellingen? Dan schuift er een keuzebox mee in de werkbalk: het
    ' raster toont dat bord, met zijn eigen volgorde.
    Private ReadOnly _metTaltenixMobile As Boolean =
        Instellingen.Huidig.PlanbordTaltenixMobile OrElse
        Environment.GetEnvironmentVariable("TALTENIX_CMDEMO") = "1"
    ''' <summary>
    ''' Hidden by default; any change of selection redraws the grid through Teken.
    ''' </summary>
    Private ReadOnly _bordKeuze As New ComboBox With {.MinWidth = 200, .Margin = New Thickness(10, 0, 0, 0), .IsVisible = False}
    Private _cmBorden As New List(Of PlanbordBord)
    Private _cmKeuzes As TaltenixMobileKeuzes
    Private _alGetoond As Boolean

    ''' <summary>
    ''' Builds the page top to bottom: title row, toolbar, message line, then the grid card with the
    ''' side list next to it.
    ''' </summary>
    Public Sub New(diensten As Diensten)
        _diensten = diensten
        _magWerkbon = diensten.Mag(71, Toegang.Schrijf)
        _magProject = diensten.Mag(46, Toegang.Beheer)
        Dim kop As New StackPanel With {.Spacing = 4}
        kop.Children.Add(Kaart.CreateTextBlock("Planning", "PageTitle"))
        Dim uitleg = Kaart.CreateTextBlock("Wie doet wat en wanneer: werkbonnen en projectdagen " &
            "per technieker. Klik op een kaartje om het te openen, sleep het naar " &
            "een andere dag, een ander uur of iemand anders. Rechts wat nog geen " &
            "technieker heeft.", "PageSubtitle")
        uitleg.TextWrapping = TextWrapping.Wrap
        kop.Children.Add(uitleg)
        Dim knopProjectplanning As New Button With {.Content = "Projectplanning per week…",
                                       .VerticalAlignment = VerticalAlignment.Top}
        knopProjectplanning.Classes.Add("Secondary")
        ToolTip.SetTip(knopProjectplanning, "Meerdere mensen tegelijk op een project zetten, met per project het urenbudget.")
        ' The project planning view opens on the current _dag, and Me is passed along as the view
        ' to return to.
        AddHandler knopProjectplanning.Click, Sub() _diensten.GaMetTerug(
            Function() New PlanningView(_diensten, _dag), Me)
        Dim koprij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto"), .Margin = New Thickness(0, 0, 0, 12)}
        koprij.Children.Add(kop)
        Grid.SetColumn(knopProjectplanning, 1)
        koprij.Children.Add(knopProjectplanning)
        For Each knop In {_knopWeek, _knopDag}
            knop.Classes.Add("Secondary")
        Next
        ' Both mode buttons set _dagModus before reloading, because Van, and so the range shown,
        ' depends on the mode.
        AddHandler _knopWeek.Click, Async Sub(s, e) Await ToonWeek()
        AddHandler _knopDag.Click, Async Sub(s, e) Await ToonDag()
        Dim knopVoor As New Button With {.Content = "◀"}
        Dim knopNa As New Button With {.Content = "▶"}
        Dim knopNu As New Button With {.Content = "Vandaag"}
        For Each knop In {knopVoor, knopNa, knopNu}
            knop.Classes.Add("Secondary")
        Next
        AddHandler knopVoor.Click, Async Sub(s, e) Await StapAsync(-1)
        AddHandler knopNa.Click, Async Sub(s, e) Await StapAsync(1)
        ' Jumping to today replaces the anchor day and reloads, which keeps the current week or
        ' day mode.
        AddHandler knopNu.Click, Async Sub(s, e) Await ZetDatum(Date.Today)
        ' The technician filter only redraws from the loaded board; Medewerkers applies the search
        ' text, so no reload is needed.
        AddHandler _zoek.TextChanged, Sub() Teken()
        Dim werkbalk As New WrapPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 0, 0, 10)}
        Dim zoomWeek As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 0, .Margin = New Thickness(0, 0, 16, 0)}
        zoomWeek.Children.Add(_knopWeek)
        zoomWeek.Children.Add(_knopDag)
        werkbalk.Children.Add(zoomWeek)
        Dim navigatie As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 6, .Margin = New Thickness(0, 0, 16, 0)}
        navigatie.Children.Add(knopVoor) : navigatie.Children.Add(knopNa) : navigatie.Children.Add(knopNu)
        werkbalk.Children.Add(navigatie)
        _titel.VerticalAlignment = VerticalAlignment.Center : _titel.Margin = New Thickness(0, 0, 16, 0)
        werkbalk.Children.Add(_titel)
        werkbalk.Children.Add(_zoek)
        ToolTip.SetTip(_bordKeuze, "Een bord uit TaltenixMobile: enkel die medewerkers, in de volgorde van het bord.")
        AddHandler _bordKeuze.SelectionChanged, Sub() Teken()
        werkbalk.Children.Add(_bordKeuze)

        AddHandler _zoekZij.TextChanged, Sub()
                                             If _zijProjecten Then
                                                 ' Stopping before starting resets the interval, so a
                                                 ' new keystroke postpones the pending query instead
                                                 ' of adding a second one.
                                                 _zoekPauze.Stop() : _zoekPauze.Start()
                                             Else
                                                 ' Outside project mode the side list is filtered
                                                 ' without a call to the service.
                                                 TekenZijlijst()
                                             End If
                                         End Sub
        AddHandler _zoekPauze.Tick, Async Sub(s, e)
                                        ' Stopped first so the timer fires once per pause instead
                                        ' of repeating every 250 ms.
                                        _zoekPauze.Stop()
                                        ' A null box is sent as an empty, trimmed term.
                                        _projecten = Await _diensten.Planbord.PlanbareProjectenAsync(If(_zoekZij.Text, "").Trim, 60)
                                        TekenZijlijst()
                                    End Sub

        For Each knop In {_knopZijWerkbon, _knopZijProject}
            knop.Classes.Add("Secondary")
        Next
        AddHandler _knopZijWerkbon.Click, Sub() ZijModus(False)
        AddHandler _knopZijProject.Click, Sub() ZijModus(True)
        _knopZijOnderhoud.Classes.Add("Secondary")
        ' The maintenance tab appears only when both rights checks pass; otherwise the user stays
        ' on work orders or projects.
        _knopZijOnderhoud.IsVisible = _diensten.Mag(74, Toegang.Lezen) AndAlso _diensten.Mag(71, Toegang.Beheer)
        AddHandler _knopZijOnderhoud.Click, Async Sub(s, e) Await ZijOnderhoudAsync()

        Dim wisseling As New StackPanel With {.Orientation = Orientation.Horizontal}
        wisseling.Children.Add(_knopZijWerkbon)
        wisseling.Children.Add(_knopZijProject)
        wisseling.Children.Add(_knopZijOnderhoud)

        For Each zijKnop In {_knopZijWerkbon, _knopZijProject, _knopZijOnderhoud}
            zijKnop.Padding = New Thickness(7, 6)
            zijKnop.FontSize = 13
        Next
        Dim zijstapel As New StackPanel With {.Spacing = 8}
        zijstapel.Children.Add(Kaart.CreateTextBlock("In te plannen", "SectionTitle"))
        zijstapel.Children.Add(wisseling)
        _zijUitleg.TextWrapping = TextWrapping.Wrap
        zijstapel.Children.Add(_zijUitleg)
        zijstapel.Children.Add(_zoekZij)
        zijstapel.Children.Add(New ScrollViewer With {.Content = _zijlijst, .MaxHeight = 2000})
        Dim zijlijst As New Border With {.Child = zijstapel, .Width = 290, .Margin = New Thickness(14, 0, 0, 0)}
        zijlijst.Classes.Add("Card")
        Dim midden As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto")}
        ' Clipping keeps the grid's cards and drag visuals inside the rounded card.
        Dim rasterKaart As New Border With {.Child = _raster, .Padding = New Thickness(0), .ClipToBounds = True}
        rasterKaart.Classes.Add("Card")
        midden.Children.Add(rasterKaart)
        Grid.SetColumn(zijlijst, 1)
        midden.Children.Add(zijlijst)
        ' Four rows: header, toolbar, message line, and the remaining height for the grid with the
        ' side list.
        Dim raster As New Grid With {.RowDefinitions = New RowDefinitions("Auto,Auto,Auto,*")}
        raster.Children.Add(koprij)
        Grid.SetRow(werkbalk, 1) : raster.Children.Add(werkbalk)
        _melding.Margin = New Thickness(0, 0, 0, 8) : _melding.IsVisible = False
        Grid.SetRow(_melding, 2) : raster.Children.Add(_melding)
        Grid.SetRow(midden, 3) : raster.Children.Add(midden)
        Content = raster
        ' The placeholder stays until the first Teken after loading replaces it.
        _raster.Content = Kaart.Laden("Planning laden…")
        ' Breder of smaller → het raster past zich aan de schermbreedte aan
        AddHandler _raster.SizeChanged, Sub(sender, e)
                                            If Not _dagModus Then Exit Sub
                                            ' The 30-pixel threshold ignores small size jitters: a
                                            ' width going from 800 to 820 keeps the grid, while
                                            ' 800 to 840 redraws it.
                                            If Math.Abs(e.NewSize.Width - e.PreviousSize.Width) > 30 Then Teken()
                                        End Sub
        ' Starts the side list in work order mode.
        ZijModus(False)
        ' Posting defers loading until the constructor has returned and the layout exists, so
        ' LaadAsync never runs on a half-built view.
        Avalonia.Threading.Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

    ''' <summary>De maandag van de getoonde week, of de gekozen dag.</summary>
    Private ReadOnly Property Van As Date
        Get
            ' In day mode .Date drops any time part, so _dag always yields a midnight value.
            Return If(_dagModus, _dag.Date, UrenRegels.Maandag(_dag))
        End Get
    End Property

    ''' <summary>
    ''' An empty text hides the line; fout switches the colour from green to red.
    ''' </summary>
    Private Sub Melding(tekst As String, Optional fout As Boolean = False)
        _melding.Text = tekst
        _melding.Foreground = Thema.Borstel(If(fout, "#C53030", "#4E7A0F"))
        _melding.IsVisible = tekst <> ""
    End Sub

    ''' <summary>Welke rijen er nu op het raster staan. Is er via TaltenixMobile
    ''' een bord gekozen, dan enkel die medewerkers — in de volgorde van het
    ''' bord.</summary>
    Private Function Medewerkers() As List(Of (Id As Integer, Naam As String))
        ' A null search box counts as an empty term, which keeps every technician.
        Dim zoekterm = If(_zoek.Text, "").Trim
        ' A case-insensitive substring match, so "jan" also matches "Jansen".
        Dim lijst = _bord.Medewerkers.Where(Function(m) zoekterm = "" OrElse
            m.Naam.Contains(zoekterm, StringComparison.OrdinalIgnoreCase)).ToList
        Dim keuze = TryCast(_bordKeuze.SelectedItem, PlanbordBord)
        If keuze IsNot Nothing Then
            ' The board choice only narrows the result of the name filter, so both filters apply
            ' together.
            lijst = lijst.Where(Function(m) keuze.Toont(m.Id)).ToList
            If Not keuze.AllesBehalve Then
                ' The board's list decides the row order only when AllesBehalve is False.
                ' Otherwise the order of _bord.Medewerkers is kept.
                lijst = lijst.OrderBy(Function(m) keuze.Medewerkers.IndexOf(m.Id)).ToList
            End If
        End If
        Return lijst
    End Function

    Private Sub Teken()
        ' Before the board is loaded, redraw requests are ignored and the loading placeholder
        ' stays.
        If _bord IsNot Nothing Then
            _raster.Content = If(_dagModus, TekenDag(), TekenWeek())
        End If
    End Sub

    Private Function TekenWeek() As Control
        ' Seven consecutive days starting at Van; in week mode that is the week of _dag.
        Dim dagen = Enumerable.Range(0, 7).Select(Function(i) Van.AddDays(i)).ToList
        ' Cleared here so cells from a previous drawing do not linger under their old keys.
        _weekCellen.Clear()
        Dim rooster As New Grid
        rooster.ColumnDefinitions.Add(New ColumnDefinition(NaamBreedte, GridUnitType.Pixel))
        Dim rij As Integer
        For Each dag In dagen
            ' Weekend columns get 0.45 star against 1 for weekdays: with five weekdays and two
            ' weekend days the total is 5.9 star, so a weekday takes about 17% of the width after
            ' the name column, limited by the 90-pixel minimum.
            rooster.ColumnDefinitions.Add(New ColumnDefinition(If(dag.DayOfWeek = DayOfWeek.Saturday OrElse dag.DayOfWeek = DayOfWeek.Sunday, 0.45, 1), GridUnitType.Star) With {.MinWidth = 90})
        Next
        ' Row 0 holds the day headers in columns 1 to 7; column 0 of that row stays empty above
        ' the names.
        rooster.RowDefinitions.Add(New RowDefinition(GridLength.Auto))
        For k = 0 To dagen.Count - 1
            Dim dag = dagen(k)
            Dim kop = DagKop(dag)
            Grid.SetColumn(kop, k + 1)
            rooster.Children.Add(kop)
        Next
        ' Technician rows start at 1, under the header row.
        rij = 1
        For Each mw In Medewerkers()
            rooster.RowDefinitions.Add(New RowDefinition(GridLength.Auto))
            Dim naam = NaamCel(mw.Naam)
            Grid.SetRow(naam, rij)
            rooster.Children.Add(naam)
            For k = 0 To dagen.Count - 1
                Dim cel = WeekCel(mw.Id, dagen(k))
                Grid.SetRow(cel, rij)
                Grid.SetColumn(cel, k + 1)
                rooster.Children.Add(cel)
            Next
            rij += 1
        Next
        ' The counter is still 1 when no technician passed the filters, so a placeholder replaces
        ' an empty grid.
        If rij = 1 Then
            Return Kaart.Leeg("Geen techniekers gevonden.", "werknemer")
        Else
            ' With horizontal scrolling off, the star columns shrink to the visible width instead
            ' of growing past it.
            Return New ScrollViewer With {.Content = rooster, .HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled}
        End If
    End Function

    Private Async Function ToonWeek() As Task
        _dagModus = False
        Await LaadAsync()
    End Function

    Private Async Function ToonDag() As Task
        _dagModus = True
        Await LaadAsync()
    End Function

    Private Async Function ZetDatum(d As Date) As Task
        _dag = d
        Await LaadAsync()
    End Function

    ''' <summary>De naam van de technieker vooraan zijn rij.</summary>
    Private Shared Function NaamCel(naam As String) As Control
        ' Long names are cut off with an ellipsis, so a name never widens the fixed name column.
        Return New Border With {.Padding = New Thickness(10, 8), .Width = NaamBreedte,
            .BorderBrush = Thema.Borstel("#E3E7EC"), .BorderThickness = New Thickness(0, 0, 1, 1),
            .Child = New TextBlock With {.Text = naam, .FontWeight = FontWeight.SemiBold, .TextTrimming = TextTrimming.CharacterEllipsis}}
    End Function

    ''' <summary>De kop van een dagkolom in de week: dag, datum en een feestdag.</summary>
    Private Function DagKop(d As Date) As Control
        Dim tekst As New StackPanel
        ' Today's header is drawn in blue and every other day in grey.
        tekst.Children.Add(New TextBlock With {.Text = UrenTaal.DagTitel(d.ToString("ddd d/MM", UrenTaal.Datumcultuur())), .FontSize = 11.5,
            .FontWeight = FontWeight.SemiBold, .Foreground = Thema.Borstel(If(d = Date.Today, "#0A72C2", "#5B6570"))})
        Dim feest As String = Nothing
        ' A holiday name is added under the date only when the board has an entry for that exact
        ' date.
        If _bord.Feestdagen.TryGetValue(d, feest) Then tekst.Children.Add(New TextBlock With {.Text = feest, .FontSize = 11, .Foreground = Thema.Borstel("#5B6570"), .TextTrimming = TextTrimming.CharacterEllipsis})
        Return New Border With {.Child = tekst, .Padding = New Thickness(10, 8), .Background = Thema.Borstel("#F7F8FA"),
            .BorderBrush = Thema.Borstel("#E3E7EC"), .BorderThickness = New Thickness(0, 0, 1, 1)}
    End Function

    ''' <summary>Eén cel van de week: de kaartjes van de technieker op die dag, en een doel om naar te slepen.</summary>
    Private Function WeekCel(mw As Integer, d As Date) As Border
        Dim inhoud As New StackPanel With {.Spacing = 4}
        Dim afwezig As String = Nothing
        ' The absence badge is added before the cards, so it always sits at the top of the cell.
        If _bord.Afwezig.TryGetValue((mw, d), afwezig) Then inhoud.Children.Add(Kaart.Badge(AfwezigTekst(afwezig)))
        ' Cards appear in the order that _bord.Op returns them for this technician and day.
        For Each i As PlanbordItem In _bord.Op(mw, d)
            inhoud.Children.Add(Kaartje(i, False))
        Next
        ' A day without a day task (the weekend) is grey, an absence light orange. The tuple Tag
        ' lets CelOnder find the cell.
        Dim cel As New Border With {.Child = inhoud, .Padding = New Thickness(4), .MinHeight = 56,
            .BorderBrush = Thema.Borstel("#E3E7EC"), .BorderThickness = New Thickness(0, 0, 1, 1),
            .Background = Thema.Borstel(If(afwezig IsNot Nothing, "#FFFBF2", If(_bord.DagtaakVan(mw, d) = 0, "#F7F8FA", "#FFFFFF"))),
            .Tag = (mw, d)}
        ' A context object per cell carries the employee id, the cell and the date with this view,
        ' so the drag-enter and tap handlers know which employee and day they serve.
        Dim rij As New EmployeeRowContext(Nothing) With {.MedewerkerId = mw, .Vak = cel, .Dag = New DayContext(Nothing) With {.Datum = d, .View = Me}}
        MaakDoel(cel, AddressOf rij.ComputeDragEnter)
        AddHandler cel.Tapped, AddressOf rij.OnBorderTapped
        ' The key is assigned instead of added, so a repeated (employee, date) pair replaces the
        ' earlier cell instead of throwing.
        _weekCellen((mw, d)) = cel
        Return cel
    End Function
End Class
