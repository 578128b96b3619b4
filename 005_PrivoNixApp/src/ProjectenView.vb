' Shows every project in a searchable, sortable grid, placed by Overzichtschermen next to a
' monthly overview and saved custom views. The project list comes from
' _diensten.Projecten.AllesAsync and is cached per IProjecten instance in a shared table, which
' VoorladenAsync can fill ahead of time. LaadAsync shows that cached list at once and lets
' Bijwerken swap in fresh data later. Filtering runs in two stages: Basislijst applies the fixed
' filter choice and the search words, then PasFilterToe applies the filter bar, sorts, binds the
' grid and writes the totals line. The overview reaches the list through ToonLijst and ToonFilter,
' which preset the filters before showing it.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Templates
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Aanmelding
Imports PrivoNix.Projecten

''' <summary>
''' Alle projecten ooit, in een grid: naam, leiding, waar het misloopt
''' (verwachte marge, verwachte eindkost, uren voor/achter op leiding)
''' en wat er nog gefactureerd moet worden. Zoekt op code, naam,
''' klant en dossier. Zelfde berekening als TALTENIX Inzicht.
''' </summary>
Public Class ProjectenView
    Inherits UserControl
    Implements ILijstScherm

    ''' <summary>Vaste filters in de keuzelijst.</summary>
    Public Const FilterLopend As Integer = 0
    ''' <summary>
    ''' These values are indexes into the _filter items set in the constructor, so their order must
    ''' match that array.
    ''' </summary>
    Public Const FilterActief As Integer = 1
    Public Const FilterAandacht As Integer = 2
    Public Const FilterFacturatie As Integer = 3
    Public Const FilterAlle As Integer = 4

    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' This timer debounces typing and filter choices: Herstart restarts it, and its Tick stops it
    ''' and filters once.
    ''' </summary>
    Private ReadOnly _pauze As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(150)}
    Private ReadOnly _zoek As New TextBox With {.Watermark = "Zoek op project, klant, projectleider, status, gezondheid of facturatie…", .MinHeight = 36, .FontSize = 14}
    Private ReadOnly _filter As New ComboBox With {.MinWidth = 230, .VerticalAlignment = VerticalAlignment.Stretch, .Margin = New Thickness(10, 0, 0, 0)}
    Private ReadOnly _aantal As New TextBlock With {.Margin = New Thickness(0, 0, 0, 6)}
    Private ReadOnly _grid As New DataGrid With {.AutoGenerateColumns = False, .SelectionMode = DataGridSelectionMode.Single, .IsReadOnly = True, .CanUserSortColumns = True}
    Private _tabs As TabControl
    Private ReadOnly _balk As Lijstfilterbalk
    ''' <summary>
    ''' Stays Nothing until the first load; Basislijst and PasFilterToe treat Nothing as nothing to
    ''' show.
    ''' </summary>
    Private _alle As List(Of ProjectKort)
    ''' <summary>
    ''' Holds the latest load task, so a refresh asked for while a load is still running awaits that
    ''' same task instead of starting another.
    ''' </summary>
    Private _laden As Task(Of List(Of ProjectKort))

    ''' <summary>
    ''' Keyed by the IProjecten instance, so the cached list lives only as long as that service
    ''' object; VoorladenAsync, LaadAsync and Bijwerken all write to it.
    ''' </summary>
    Private Shared ReadOnly _bewaard As New Runtime.CompilerServices.ConditionalWeakTable(Of IProjecten, List(Of ProjectKort))()

    ''' <summary>
    ''' Index 1 is the tab that ToonLijst and ToonFilter also select to show the list.
    ''' </summary>
    Private Sub ToonLijstTab() Implements ILijstScherm.ToonLijstTab
        _tabs.SelectedIndex = 1
    End Sub

    ''' <summary>Toont de lijst met een vaste filter en een zoektekst.</summary>
    Private Sub ToonLijst(filter As Integer, zoek As String) _
            Implements ILijstScherm.ToonLijst
        ' The bar is cleared first so only the fixed filter and the search text apply. Setting the
        ' index and the text also restarts the debounce timer, but the direct PasFilterToe call
        ' below updates the grid without waiting for it.
        _balk.Wis()
        _filter.SelectedIndex = filter
        _zoek.Text = zoek
        _tabs.SelectedIndex = 1
        PasFilterToe()
    End Sub

    ''' <summary>Toont de lijst met één waarde van een filterveld in de balk;
    ''' de vaste filter wordt <paramref name="keuze"/>.</summary>
    Private Sub ToonFilter(keuze As Integer, veld As String, waarde As String,
                           vanaf As Date?)
        ' Puts a single field value (with an optional start date) in the filter bar and clears the
        ' search text, so only that value and the fixed filter narrow the list.
        _balk.ToonEnkel(veld, waarde, vanaf)
        _filter.SelectedIndex = keuze
        _zoek.Text = ""
        _tabs.SelectedIndex = 1
        PasFilterToe()
    End Sub

    ''' <summary>
    ''' Each field gets a value function built by Waarde, which yields nothing for rows that are not
    ''' ProjectKort. Gezondheid shows in the panel only when cost prices are visible. The list is
    ''' built anew each time it is called, including from the bar's choices callback.
    ''' </summary>
    Private Function Filtervelden() As List(Of FilterVeld)
        Dim Waarde = Function(veld As String) As Func(Of Object, IEnumerable(Of String))
                         Return Function(r As Object) As IEnumerable(Of String)
                                    Dim p = TryCast(r, ProjectKort)
                                    Return If(p Is Nothing, Array.Empty(Of String)(), Waarden(p, veld))
                                End Function
                     End Function
        Return New List(Of FilterVeld) From {
            New FilterVeld With {.Naam = "Gezondheid", .Titel = "Gezondheid", .Kolom = "Gezondheid", .InPaneel = Not _diensten.KostprijzenVerborgen, .Waarden = Waarde("Gezondheid")},
            New FilterVeld With {.Naam = "Facturatie", .Titel = "Facturatie", .Kolom = "Facturatie", .InPaneel = True, .Waarden = Waarde("Facturatie")},
            New FilterVeld With {.Naam = "Status", .Titel = "Status", .InPaneel = True, .Waarden = Waarde("Status")},
            New FilterVeld With {.Naam = "Projectleider", .Titel = "Projectleider", .Kolom = "Projectleider", .InPaneel = True, .Waarden = Waarde("Projectleider")},
            New FilterVeld With {.Naam = "Klant", .Titel = "Klant", .Kolom = "Klant", .Waarden = Waarde("Klant")}}
    End Function

    ''' <summary>
    ''' The field name is matched case-insensitively; each known field returns exactly one value and
    ''' an unknown name returns an empty sequence. It is Shared so the list filter helpers can take
    ''' it by AddressOf.
    ''' </summary>
    Public Shared Function Waarden(p As ProjectKort, veld As String) As IEnumerable(Of String)
        Select Case veld.ToLowerInvariant()
            Case "gezondheid" : Return {p.Gezondheid}
            Case "facturatie" : Return {p.Facturatie}
            Case "status" : Return {p.Status}
            Case "projectleider" : Return {p.Projectleider}
            Case "klant" : Return {p.Klant}
            Case Else : Return Array.Empty(Of String)()
        End Select
    End Function

    ''' <summary>
    ''' Passed to LijstfilterGeheugen.Past and Keuzes as the date belonging to each project.
    ''' </summary>
    Public Shared Function Activiteit(p As ProjectKort) As Date?
        Return p.LaatsteActiviteit
    End Function

    ''' <summary>
    ''' Stop before Start resets the 150 ms interval, so filtering runs only after the user pauses.
    ''' </summary>
    Private Sub Herstart()
        _pauze.Stop()
        _pauze.Start()
    End Sub

    ''' <summary>De lijst na de vaste filter en de zoektekst, vóór de
    ''' filters van de balk.</summary>
    Private Function Basislijst() As List(Of ProjectKort)
        ' Before the first load there is nothing to filter.
        If _alle Is Nothing Then Return New List(Of ProjectKort)()
        ' A SelectedIndex of -1 (no choice) is treated as index 0, the ongoing filter.
        Dim filter = Math.Max(0, _filter.SelectedIndex)
        ' The search splits on spaces with empty parts removed, so "  jan   dak " gives the two
        ' words "jan" and "dak".
        Dim woorden = If(_zoek.Text, "").Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim verborgen = _diensten.KostprijzenVerborgen
        Dim voorsprong = _diensten.Projecten.Instellingen.UrenVoorsprong
        ' The null checks let this run even when _balk or its filter is not set; passive projects
        ' are then excluded.
        Dim passief As Boolean = If(_balk?.Filter?.OokPassief, False)
        Dim zoek = (If(_zoek.Text, "")).Trim()
        Return _alle.Where(Function(p)
                               ' Inactive projects are dropped unless the bar allows passive ones
                               ' or the whole search text equals the project code. For example,
                               ' searching "p123" still finds an inactive project with Id "P123 ".
                               If Not (p.Actief OrElse passief OrElse
                                   String.Equals((If(p.Id, "")).Trim(), zoek, StringComparison.OrdinalIgnoreCase)) Then Return False
                               Select Case filter
                                   Case FilterLopend
                                       If Not p.IsLopend Then Return False
                                   Case FilterActief
                                       If Not p.IsRecent Then Return False
                                   Case FilterAandacht
                                       If verborgen Then
                                           ' Zonder kostprijzen: marge en eindkost zijn niet beschikbaar;
                                           ' enkel projecten die de leiding overschrijden blijven over.
                                           Dim pct = If(p.PctLeider, 0R)
                                           ' Example with a margin of 10: PctLeider 60 and PctUren
                                           ' 75 is kept, since 75 > 70. PctUren 70 is dropped. A
                                           ' missing PctLeider counts as 0, so the project is
                                           ' dropped.
                                           If Not (p.IsRecent AndAlso pct > 0 AndAlso
                                               p.PctUren.HasValue AndAlso p.PctUren.Value > pct + voorsprong) Then Return False
                                       ElseIf Not p.IsRecent OrElse Not {"Verlieslatend", "Onder doel",
                                           "Uren lopen voor"}.Contains(p.Gezondheid) Then
                                           Return False
                                       End If
                                   Case FilterFacturatie
                                       ' Keeps recent projects whose invoicing status is neither
                                       ' empty nor "In orde".
                                       If Not p.IsRecent OrElse p.Facturatie = "" OrElse p.Facturatie = "In orde" Then Return False
                               End Select
                               ' With no search words, every project that passed the fixed filter
                               ' is kept.
                               If woorden.Length = 0 Then Return True
                               ' Health is left out of the search text when costs are hidden, so a
                               ' search cannot match on hidden data. Every word must occur
                               ' somewhere in the joined text, not necessarily in the same field.
                               Dim tekst = String.Join(" ", p.Id, p.Omschrijving, p.Klant, p.Projectleider, p.Werfleider,
                                   p.Status, p.Dossier, If(verborgen, "", p.Gezondheid), p.Facturatie)
                               Return woorden.All(Function(w) tekst.Contains(w, StringComparison.OrdinalIgnoreCase))
                           End Function).ToList()
    End Function

    ''' <summary>
    ''' Runs on every filter change. Without loaded data it leaves the grid and the count as they
    ''' are.
    ''' </summary>
    Private Sub PasFilterToe()
        If _alle Is Nothing Then Return
        Dim filter = Math.Max(0, _filter.SelectedIndex)
        ' On top of Basislijst, only projects that also pass the filter bar's current selection
        ' remain.
        Dim lijst = Basislijst().Where(Function(p) _
                                      PrivoNix.Lijsten.LijstfilterGeheugen.Past(p, _balk.Filter, AddressOf Waarden, AddressOf Activiteit, "")).ToList()
        ' Sorteert naar wat de gekozen filter vraagt.
        If filter = FilterAandacht AndAlso Not _diensten.KostprijzenVerborgen Then
            ' De verwachte marge stijgend: de grootste verliespost staat bovenaan.
            lijst = lijst.OrderBy(Function(p) p.VerwachteMarge).ToList()
        End If
        ' For the invoicing filter, the projects with the largest backlog come first.
        If filter = FilterFacturatie Then
            ' De grootste achterstand bovenaan.
            lijst = lijst.OrderByDescending(Function(p) p.Achterstand).ToList()
        End If
        ' A new list is bound each time, so the grid loses its selection; Bijwerken restores it by
        ' Id after a reload.
        _grid.ItemsSource = lijst
        ' Totals cover the rows shown. Negative amounts still to invoice count as zero, so -200
        ' and 500 add up to 500. The margin part is left out when costs are hidden.
        _aantal.Text = VertaalFuncties.VtF($"{lijst.Count} projecten · omzet {Fmt.Euro(lijst.Sum(Function(p) p.Verkoop))}") &
            If(_diensten.KostprijzenVerborgen, "",
               VertaalFuncties.VtF($" · verwachte marge {Fmt.Euro(lijst.Sum(Function(p) p.VerwachteMarge))}")) &
            VertaalFuncties.VtF($" · nog te factureren {Fmt.Euro(lijst.Sum(Function(p) Math.Max(0.0, p.NogTeFactureren)))}")
    End Sub

    ''' <summary>Kolom "Omzet · kost · gefactureerd": mini-balk met de omzet,
    ''' de kost tot nu, de verwachte eindkost en het gefactureerde bedrag
    ''' van het project.</summary>
    Private Function BalkKolom() As DataGridTemplateColumn
        ' The column has no binding path, so it cannot be sorted like the bound columns.
        Dim kolom As New DataGridTemplateColumn With {
            .Header = "Omzet · kost · gefactureerd", .Width = New DataGridLength(170)}
        kolom.CellTemplate = New FuncDataTemplate(Of ProjectKort) _
            (Function(p As ProjectKort, ns As INameScope) As Control
                 ' A null item gets an empty TextBlock so the cell still has a control.
                 If p Is Nothing Then Return New TextBlock()
                 ' One mini bar per row, drawn from four amounts of the project.
                 Dim balk As New Projectbalk With {
                     .Omzet = p.Verkoop, .Kost = p.Kost,
                     .Eindkost = p.VerwachteEindkost, .Gefactureerd = p.Gefactureerd,
                     .VerticalAlignment = VerticalAlignment.Center,
                     .Margin = New Thickness(6, 0)}
                 ' The tooltip explains each colour of the bar, followed by the reason text for
                 ' the project.
                 ToolTip.SetTip(balk,
                     VertaalFuncties.VtF($"Omzet {Fmt.Euro(p.Verkoop)} (grijs)") & Environment.NewLine &
                     VertaalFuncties.VtF($"Kost tot nu {Fmt.Euro(p.Kost)} (blauw, rood boven de omzet)") & Environment.NewLine &
                     VertaalFuncties.VtF($"Verwachte eindkost {Fmt.Euro(p.VerwachteEindkost)} (donker streepje)") & Environment.NewLine &
                     VertaalFuncties.VtF($"Gefactureerd {Fmt.Euro(p.Gefactureerd)} (groen streepje)") & Environment.NewLine &
                     ProjectTaal.RedenTekst(p.Reden))
                 Return balk
             End Function, False)
        Return kolom
    End Function

    ''' <summary>
    ''' Does nothing when no row is selected.
    ''' </summary>
    Private Sub Open()
        Dim p = TryCast(_grid.SelectedItem, ProjectKort)
        If p IsNot Nothing Then OpenProject(p.Id)
    End Sub

    ''' <summary>
    ''' Opens the project page. Its callback always returns to this same view instance and reloads
    ''' only when the page reports a change.
    ''' </summary>
    Private Sub OpenProject(id As String)
        _diensten.Ga(New ProjectFicheView(_diensten, id,
            Sub(gewijzigd)
                _diensten.Ga(Me)
                If gewijzigd Then Vernieuw()
            End Sub))
    End Sub

    ''' <summary>
    ''' Builds the header, search bar, filter bar, grid and tabs, then attaches the events. _balk
    ''' must exist before the grid is linked to it, and _tabs is only set once the overview is
    ''' created.
    ''' </summary>
    Public Sub New(diensten As Diensten)
        _diensten = diensten

        Dim pagekop As New StackPanel With {.Spacing = 4}
        pagekop.Children.Add(Kaart.CreateTextBlock("Projecten", "PageTitle"))
        Dim ondertitel = Kaart.CreateTextBlock("Hoe staan de projecten ervoor: verwachte marge, waar het misloopt, en " &
                    "wat er nog gefactureerd moet worden. Zelfde berekening als TALTENIX Inzicht. " &
                    "Dubbelklik of Enter opent het project.", "PageSubtitle")
        ondertitel.TextWrapping = TextWrapping.Wrap
        pagekop.Children.Add(ondertitel)
        Dim kop As New Grid With {.Margin = New Thickness(0, 0, 0, 14),
                                  .ColumnDefinitions = New ColumnDefinitions("*,Auto")}
        kop.Children.Add(pagekop)
        ' The "new project" button appears only when write access is granted. GaMetTerug returns
        ' to this view afterwards.
        If _diensten.Mag(38, Toegang.Schrijven) Then
            Dim nieuw As New Button With {.Content = "+  Nieuw project",
                .VerticalAlignment = VerticalAlignment.Top}
            nieuw.Classes.Add("Primary")
            AddHandler nieuw.Click, Sub() _diensten.GaMetTerug(
                Function() New NieuwProjectView(_diensten), Me)
            Grid.SetColumn(nieuw, 1)
            kop.Children.Add(nieuw)
        End If

        ' Vaste filters; standaard de lopende projecten (laatste 6 maanden).
        _filter.ItemsSource = {"Lopend (laatste 6 maanden)", "Actief (laatste 2 jaar)",
            If(_diensten.KostprijzenVerborgen, "Vraagt aandacht (uren)", "Vraagt aandacht (marge, uren)"),
            "Facturatie vraagt aandacht", "Alle projecten"}
        ' Set before the SelectionChanged handler is attached, so this default does not start the
        ' timer.
        _filter.SelectedIndex = 0

        Dim zoekbalk As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto,Auto"),
                                       .Margin = New Thickness(0, 0, 0, 10)}
        zoekbalk.Children.Add(_zoek)
        Grid.SetColumn(_filter, 1)
        zoekbalk.Children.Add(_filter)

        ' The choices callback computes the options from Basislijst with the bar's own filter, so
        ' they reflect the current fixed filter and search. It reads _balk only when called, after
        ' the assignment here.
        _balk = New Lijstfilterbalk("Projecten", Filtervelden(),
            Function() Task.FromResult(PrivoNix.Lijsten.LijstfilterGeheugen.Keuzes(Basislijst(),
                Filtervelden().Where(Function(v) v.InPaneel).Select(Function(v) v.Naam),
                _balk.Filter, AddressOf Waarden, AddressOf Activiteit)), True)
        Grid.SetColumn(_balk.Knoppen, 2)
        zoekbalk.Children.Add(_balk.Knoppen)
        ' Changes in the bar filter immediately, without the debounce.
        AddHandler _balk.Gewijzigd, Sub() PasFilterToe()
        _aantal.Classes.Add("Muted")

        _grid.Columns.Add(Kolom.Tekst("Project", "Id", 105, 0, Nothing))
        _grid.Columns.Add(Kolom.Lang("Omschrijving", "Omschrijving", 220, Nothing, 3, True))
        _grid.Columns.Add(Kolom.Lang("Klant", "Klant", 160, Nothing, 2, True))
        _grid.Columns.Add(Kolom.Tekst("Projectleider", "Projectleider", 120, 0, Nothing))
        ' Health, the mini bar and the cost, end-cost and margin columns are added only when cost
        ' prices are visible.
        Dim verborgen = _diensten.KostprijzenVerborgen
        If Not verborgen Then
            _grid.Columns.Add(Kolom.Badge(Of ProjectKort)("Gezondheid", Function(p) p.Gezondheid, 130))
            _grid.Columns.Add(BalkKolom())
        End If
        ' The format has three sections: positive amounts, negative amounts with a minus sign, and
        ' zero as "€ 0".
        _grid.Columns.Add(Kolom.Rechts("Omzet", "Verkoop", "{0:€ #,##0;−€ #,##0;€ 0}", 105, False))
        If Not verborgen Then
            _grid.Columns.Add(Kolom.Rechts("Kost tot nu", "Kost", "{0:€ #,##0;−€ #,##0;€ 0}", 105, False))
            _grid.Columns.Add(Kolom.Rechts("Eindkost", "VerwachteEindkost", "{0:€ #,##0;−€ #,##0;€ 0}", 105, False))
            _grid.Columns.Add(Kolom.Rechts("Marge", "MargePct", "{0:0.0} %", 80, False))
        End If
        _grid.Columns.Add(Kolom.Rechts("Te factureren", "NogTeFactureren", "{0:€ #,##0;−€ #,##0;€ 0}", 110, False))
        ' "In orde" shows as an empty badge, so only invoicing issues stand out.
        _grid.Columns.Add(Kolom.Badge(Of ProjectKort)("Facturatie", Function(p) If(p.Facturatie = "In orde", "", p.Facturatie), 170))
        _grid.Columns.Add(Kolom.Tekst("Laatste activiteit", "LaatsteActiviteit", 110, 0, "{0:dd/MM/yyyy}"))

        Dim kernBody As New Grid With {.RowDefinitions = New RowDefinitions("Auto,Auto,Auto,*")}
        kernBody.Children.Add(zoekbalk)
        kernBody.Children.Add(_balk.Labels)
        Grid.SetRow(_balk.Labels, 1)
        kernBody.Children.Add(_aantal)
        Grid.SetRow(_aantal, 2)
        kernBody.Children.Add(_grid)
        Grid.SetRow(_grid, 3)
        ' Links the bar to the grid after all columns exist.
        _balk.KoppelAan(_grid)

        ' Overzicht per maand naast de lijst en de eigen weergaven.
        Dim eigen As New EigenWeergave("Projecten", "projecten",
            DirectCast(_diensten.Projecten, PrivoNix.Lijsten.IWeergavebron), AddressOf OpenProject, "")
        ' MetOverzicht returns the page content and its TabControl. Its factory forces a reload
        ' before building the monthly overview, and passes ToonLijst, ToonFilter and OpenProject
        ' so the overview can steer this list.
        Dim overzicht = Overzichtschermen.MetOverzicht(kop, kernBody,
            Async Function() As Task(Of Control)
                ' De projecten ophalen (of hernieuwen) vóór het maandoverzicht.
                Dim alle =
                Await LaadAsync(True)
                Return Projectoverzicht.Maak(
                    alle,
                    Await _diensten.Projecten.MaandenAsync(), _diensten.Projecten.Instellingen,
                    AddressOf ToonLijst, AddressOf ToonFilter, AddressOf OpenProject,
                    _diensten.KostprijzenVerborgen)
            End Function, eigen)
        ' ToonLijstTab, ToonLijst and ToonFilter depend on _tabs being set here.
        _tabs = overzicht.Item2
        Content = overzicht.Item1

        ' The tick stops the timer so each pause filters exactly once.
        AddHandler _pauze.Tick, Sub(s, e)
                                    _pauze.Stop()
                                    PasFilterToe()
                                End Sub
        ' Typing and changing the fixed filter only restart the timer; filtering happens when it
        ' fires.
        AddHandler _zoek.TextChanged, Sub(s, e) Herstart()
        AddHandler _filter.SelectionChanged, Sub(s, e) Herstart()

        ' Enter op een rij opent het project.
        EnterOpent.Aan(_grid)
        ' Double-clicking a row opens the selected project.
        AddHandler _grid.DoubleTapped, Sub(s, e) Open()
        ' Lijstacties (rechtsklik) per project.
        Lijstacties.KoppelLijstacties(_grid, _diensten, "Projecten",
            Function(r) TryCast(r, ProjectKort)?.Id, AddressOf OpenProject,
            Function() As Task
                ' The refresh action starts a reload without waiting for it; Bijwerken ignores any
                ' failure.
                Bijwerken(LaadAsync(True))
                Return Task.CompletedTask
            End Function, Nothing)
        ' Enter op het zoekvak opent het gemarkeerde project; met pijltje omlaag
        ' spring je op het grid om door de lijst te bladeren.
        AddHandler _zoek.KeyDown,
            Sub(s, e)
                ' Enter or Down works only once a list is bound; without a selection the first row
                ' is selected first.
                If (e.Key = Key.Enter OrElse e.Key = Key.Down) AndAlso
                   _grid.ItemsSource IsNot Nothing Then
                    If _grid.SelectedItem Is Nothing Then _grid.SelectedIndex = 0
                    If e.Key = Key.Enter Then
                        Open()
                    Else
                        _grid.Focus()
                    End If
                End If
            End Sub
    End Sub

    ''' <summary>
    ''' Fills the shared cache ahead of time, but only with a signed-in user, read access and a
    ''' module with key "Projecten". Any failure is ignored, so preloading never raises.
    ''' </summary>
    Public Shared Async Function VoorladenAsync(d As Diensten) As Task
        Try
            If d IsNot Nothing AndAlso d.Gebruiker IsNot Nothing AndAlso d.Mag(38, Toegang.Lezen) AndAlso
               (If(d.Modules?.Invoke(), Enumerable.Empty(Of IModule)())).Any(Function(m) m.Sleutel = "Projecten") Then
                Dim bewaard As List(Of ProjectKort) = Nothing
                ' Loads only when nothing is cached yet for this service instance.
                If Not _bewaard.TryGetValue(d.Projecten, bewaard) Then
                    Dim alle = Await d.Projecten.AllesAsync(Nothing)
                    ' Checked again after the await, so a list stored meanwhile by the view is not
                    ' overwritten with this possibly older one.
                    If Not _bewaard.TryGetValue(d.Projecten, bewaard) Then _bewaard.AddOrUpdate(d.Projecten, alle)
                End If
            End If
        Catch
        End Try
    End Function

    ''' <summary>
    ''' With no load started yet and a cached list present, this shows the cache, starts a fresh
    ''' load handed to Bijwerken and returns the cached list, ignoring opnieuw. Otherwise it awaits
    ''' the current or a new load.
    ''' </summary>
    Private Async Function LaadAsync(opnieuw As Boolean) As Task(Of List(Of ProjectKort))
        If _laden Is Nothing Then
            Dim bewaard As List(Of ProjectKort) = Nothing
            If _bewaard.TryGetValue(_diensten.Projecten, bewaard) Then
                _alle = bewaard : PasFilterToe()
                _laden = _diensten.Projecten.AllesAsync(Nothing)
                Bijwerken(_laden) : Return _alle
            End If
        End If
        ' A new load starts when none exists, or when a reload is asked for and the previous load
        ' has finished. A load still running is reused.
        If _laden Is Nothing OrElse (opnieuw AndAlso _laden.IsCompleted) Then
            _aantal.Text = "Projecten laden…"
            _laden = _diensten.Projecten.AllesAsync(Nothing)
        End If
        Try
            _alle = Await _laden
            ' Updates the cache so other views and the next visit start from this list.
            _bewaard.AddOrUpdate(_diensten.Projecten, _alle)
            PasFilterToe()
        Catch ex As Exception
            _aantal.Text = VertaalFuncties.Vt("Laden mislukt: ") & ex.Message
            ' The error is shown in the count line and then rethrown, so the overview factory sees
            ' it; Vernieuw swallows it.
            Throw
        End Try
        Return _alle
    End Function

    ''' <summary>
    ''' Awaits a background load and applies it. The selected Id is taken before PasFilterToe
    ''' replaces ItemsSource, then matched to the new object. If that project is filtered out, the
    ''' selection becomes Nothing. Errors are ignored because this is an Async Sub.
    ''' </summary>
    Private Async Sub Bijwerken(laden As Task(Of List(Of ProjectKort)))
        Try
            Dim alle = Await laden
            _bewaard.AddOrUpdate(_diensten.Projecten, alle)
            Dim geselecteerd = TryCast(_grid.SelectedItem, ProjectKort)?.Id
            _alle = alle : PasFilterToe()
            If geselecteerd IsNot Nothing Then
                _grid.SelectedItem =
                TryCast(_grid.ItemsSource, List(Of ProjectKort)) _
                ?.FirstOrDefault(Function(p) p.Id = geselecteerd)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Reloads after a project page reports a change. Errors are ignored here because an Async Sub
    ''' would otherwise lose them; LaadAsync has already shown the message.
    ''' </summary>
    Private Async Sub Vernieuw()
        Try
            Await LaadAsync(True)
        Catch
        End Try
    End Sub

End Class
