' Shows, for one week starting on a Monday, each employee's hours per weekday, week total and
' state, and lets the user move between weeks and open one person's week. The constructor builds
' the header, the action buttons (only with change rights), the week navigation and a read-only
' grid, then posts the first load to the UI dispatcher. Every way of changing week first updates
' the shared _maandag field and then calls LaadAsync. LaadAsync fetches the overview for that
' Monday and drops any result that arrives after _maandag has moved on. Coming back from a child
' screen reloads the list.
Imports System.Globalization
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Uren
''' <summary>
''' Per-week view per employee: who has hours, who is still missing days, and which weeks are
''' closed. The detail of one person's week is UrenWeekView, opened by double-clicking a row.
''' </summary>
Public Class UrenView : Inherits UserControl

    ''' <summary>
    ''' Supplies the permission check, navigation with a way back, and the hours data used by
    ''' LaadAsync.
    ''' </summary>
    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' The week being shown, and the value passed to child screens. It is only normalised through
    ''' UrenRegels.Maandag, and otherwise moved in steps of exactly seven days, so it stays on the
    ''' same weekday.
    ''' </summary>
    Private _maandag As Date

    Private ReadOnly _weekTekst As TextBlock = Kaart.CreateTextBlock("", "SectionTitle")
    Private ReadOnly _grid As New DataGrid() With {.AutoGenerateColumns = False, .SelectionMode = DataGridSelectionMode.Single, .IsReadOnly = True}
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")

    ''' <summary>
    ''' Replaced as a whole on each successful load and handed to the grid as its ItemsSource.
    ''' </summary>
    Private _rijen As New List(Of WeekRij)

    ''' <summary>
    ''' De week met instapdatum <paramref name="maandag"/>; leeg = de week van vandaag.
    ''' </summary>
    Public Sub New(diensten As Diensten, Optional maandag As Date? = Nothing)
        _diensten = diensten
        ' A missing argument falls back to today. The date goes through the same
        ' UrenRegels.Maandag call that the "Deze week" button uses.
        _maandag = UrenRegels.Maandag(If(maandag, Date.Today))

        Dim koptekst As New StackPanel() With {.Spacing = 4}
        koptekst.Children.Add(Kaart.CreateTextBlock("Uren", "PageTitle"))
        Dim ondertitel As TextBlock = Kaart.CreateTextBlock("Per week: wie heeft uren, wie mist er dagen, welke weken zijn afgesloten. Dubbelklik op een medewerker om zijn week te bekijken, aan te vullen en af te sluiten.", "PageSubtitle")
        ondertitel.TextWrapping = TextWrapping.Wrap
        koptekst.Children.Add(ondertitel)
        ' De koptekst naast de acties, niet er boven.
        Dim kop As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("*,Auto"), .Margin = New Thickness(0, 0, 0, 12)}
        kop.Children.Add(koptekst)
        Dim acties As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 8, .VerticalAlignment = VerticalAlignment.Top}
        ' Alleen wie urenbeheer mag wijzigen mag uren boeken.
        If _diensten.Mag(Aanmelding.TaltenixMenu.Prestaties, Aanmelding.Toegang.Wijzigen) Then
            Dim ploeg As New Button() With {.Content = "Ploeg-ingave…"}
            ploeg.Classes.Add("Secondary")
            ToolTip.SetTip(ploeg, "Dezelfde uren op één project voor meerdere medewerkers en dagen.")
            AddHandler ploeg.Click, Async Sub(s, e)
                                        If Await UrenDialogen.PloegAsync(Me, _diensten, _maandag, "") Then Await LaadAsync()
                                    End Sub
            Dim importeren As New Button() With {.Content = "Tikkingen importeren…"}
            importeren.Classes.Add("Secondary")
            ToolTip.SetTip(importeren, "Een export van TaltenixTrack of de tijdsregistratie inlezen, nakijken en als uren boeken.")
            AddHandler importeren.Click, Sub(s, e) _diensten.GaMetTerug(Function() New TikkingImportView(_diensten), Me)
            Dim fromMobile As New Button() With {.Content = "Uit TaltenixMobile…"}
            fromMobile.Classes.Add("Secondary")
            ToolTip.SetTip(fromMobile, "Tijds- en jobregistraties uit TaltenixMobile ophalen (zoals de synctool), nakijken en boeken.")
            AddHandler fromMobile.Click, Sub(s, e) _diensten.GaMetTerug(Function() New TaltenixMobileUrenView(_diensten), Me)
            Dim verwerken As New Button() With {.Content = "Uren verwerken…"}
            verwerken.Classes.Add("Primary")
            ToolTip.SetTip(verwerken, "Per week alle medewerkers: voorstellen uit de tikkingen nakijken en boeken.")
            AddHandler verwerken.Click, Sub(s, e) _diensten.GaMetTerug(Function() New UrenVerwerkenView(_diensten, _maandag), Me)
            ' The final bar order is verwerken, overzicht, verlof, loonexport, meer. The ploeg,
            ' importeren and fromMobile buttons are never placed in the bar and are reached only
            ' through the "Meer" flyout.
            acties.Children.Insert(0, verwerken)
            Dim overzicht As New Button() With {.Content = "Maandoverzicht…"}
            overzicht.Classes.Add("Secondary")
            ToolTip.SetTip(overzicht, "Per maand alle medewerkers, per medewerker en per project; Excel en maandkaarten.")
            AddHandler overzicht.Click, Sub(s, e) _diensten.GaMetTerug(Function() New UrenOverzichtView(_diensten, _maandag.Year, _maandag.Month), Me)
            acties.Children.Insert(1, overzicht)
            Dim verlof As New Button() With {.Content = "Verlof…"}
            verlof.Classes.Add("Secondary")
            ToolTip.SetTip(verlof, "Verlofsaldi, en verlof, ziekte of collectieve sluiting over een periode invoeren.")
            AddHandler verlof.Click, Sub(s, e) _diensten.GaMetTerug(Function() New VerlofView(_diensten), Me)
            acties.Children.Add(verlof)
            Dim loonexport As New Button() With {.Content = "Loonexport…"}
            loonexport.Classes.Add("Secondary")
            ToolTip.SetTip(loonexport, "De uren van een maand naar het sociaal secretariaat, en de maand vergrendelen.")
            AddHandler loonexport.Click, Sub(s, e) _diensten.GaMetTerug(Function() New LoonexportView(_diensten), Me)
            acties.Children.Add(loonexport)
            Dim meer As New Button() With {.Content = "Meer ▾"}
            meer.Classes.Add("Secondary")
            Dim menu As New MenuFlyout()
            ' Each menu item copies the button's caption and tooltip, then raises the button's
            ' Click event, so the handler attached above runs unchanged.
            For Each knop In {fromMobile, ploeg, importeren}
                Dim mi As New MenuItem() With {.Header = knop.Content}
                ToolTip.SetTip(mi, ToolTip.GetTip(knop))
                AddHandler mi.Click, Sub(s, e) knop.RaiseEvent(New RoutedEventArgs(Button.ClickEvent))
                menu.Items.Add(mi)
            Next
            Dim planning As New MenuItem() With {.Header = "Planning"}
            AddHandler planning.Click, Sub(s, e) _diensten.GaMetTerug(Function() New PlanningView(_diensten, _maandag), Me)
            menu.Items.Add(planning)
            meer.Flyout = menu
            acties.Children.Add(meer)
        End If
        ' The panel goes into the right column even when it stays empty without change rights, so
        ' the header grid keeps the same shape.
        Grid.SetColumn(acties, 1)
        kop.Children.Add(acties)

        Dim vorige As New Button() With {.Content = "◀"}
        vorige.Classes.Add("Secondary")
        ' Minus or plus seven days moves exactly one week, keeping _maandag on a Monday.
        AddHandler vorige.Click, Async Sub(s, e) Await NaarAsync(-7)
        Dim volgende As New Button() With {.Content = "▶"}
        volgende.Classes.Add("Secondary")
        AddHandler volgende.Click, Async Sub(s, e) Await NaarAsync(7)
        Dim nu As New Button() With {.Content = "Deze week"}
        nu.Classes.Add("Secondary")
        AddHandler nu.Click, Async Sub(s, e)
                                 ' Sets the week directly instead of through NaarAsync, because
                                 ' the jump back to today can span any number of weeks.
                                 _maandag = UrenRegels.Maandag(Date.Today)
                                 Await LaadAsync()
                             End Sub
        Dim navigatie As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 8, .Margin = New Thickness(0, 0, 0, 10)}
        _weekTekst.VerticalAlignment = VerticalAlignment.Center
        _weekTekst.MinWidth = 260
        ' The cast gives the array literal the element type Control, so the buttons and the text
        ' block can sit in one array.
        For Each cc In {CType(vorige, Control), _weekTekst, volgende, nu}
            navigatie.Children.Add(cc)
        Next
        _melding.VerticalAlignment = VerticalAlignment.Center
        navigatie.Children.Add(_melding)

        _grid.Columns.Add(Kolom.Lang("Medewerker", "Naam", 180, Nothing, 2, False))
        Dim kolomdagen = {"Ma", "Di", "Wo", "Do", "Vr", "Za", "Zo"}
        For i = 0 To 6
            Dim d = i
            ' Column i binds to PerDag index i, so index 0 sits under "Ma". In the format, the
            ' empty second section makes negatives use the first one, and the third section blanks
            ' zeros: 7.5 shows "7.5", 8 shows "8", 0 shows nothing.
            _grid.Columns.Add(New DataGridTextColumn() With {
                .Header = Vt(kolomdagen(i), "weekdag"), .Width = New DataGridLength(62),
                .Binding = New Avalonia.Data.Binding($"Stand.PerDag[{d}]") With {.StringFormat = "{0:0.##;;''}"}})
        Next
        _grid.Columns.Add(Kolom.Rechts("Totaal", "Totaal", "{0:0.##}", 80, False))
        _grid.Columns.Add(Kolom.Badge(Of WeekRij)("", Function(r) r.Toestand, 175))
        EnterOpent.Aan(_grid)
        ' Open ignores the tap when no row is selected.
        AddHandler _grid.DoubleTapped, Sub(s, e) Open()

        Dim v As New Grid() With {.RowDefinitions = New RowDefinitions("Auto,Auto,*")}
        v.Children.Add(kop)
        Grid.SetRow(navigatie, 1)
        v.Children.Add(navigatie)
        Grid.SetRow(_grid, 2)
        v.Children.Add(_grid)
        Content = v

        ' Posting defers the first fetch until construction has finished, rather than awaiting
        ' inside the constructor.
        Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
        ' Back from a week, leave or the overview ("← Terug"), the week is loaded again.
        Lijstschermen.VernieuwBijTerugkeer(Me, _grid, Function(r) TryCast(r, WeekRij)?.Stand.MedewerkerId.ToString(), Async Sub() Await LaadAsync())
    End Sub

    Private Sub Open()
        Dim w = TryCast(_grid.SelectedItem, WeekRij)
        If w Is Nothing Then Return
        ' The detail screen receives the Monday currently shown, so it opens on the same week as
        ' this list.
        _diensten.GaMetTerug(Function() New UrenWeekView(_diensten, w.Stand.MedewerkerId, _maandag), Me)
    End Sub

    ''' <summary>
    ''' Een medewerkerweek: de Stand van de Uren-laag met de weergave-eigenschappen erbij.
    ''' </summary>
    Public Class WeekRij
        ''' <summary>
        ''' Set once per row in LaadAsync; the other properties only read from it.
        ''' </summary>
        Public Property Stand As WeekStand
        Public ReadOnly Property Naam As String
            Get
                Return Stand.Naam
            End Get
        End Property
        Public ReadOnly Property Totaal As Double
            Get
                Return Stand.Totaal
            End Get
        End Property
        ''' <summary>
        ''' A closed week wins over missing days. For example, 1 missing gives "1 dag leeg", 3
        ''' missing gives "3 dagen leeg", and 0 missing on an open week gives "Volledig".
        ''' </summary>
        Public ReadOnly Property Toestand As String
            Get
                If Stand.Afgesloten Then Return "Afgesloten"
                If Stand.Ontbrekend > 0 Then Return If(Stand.Ontbrekend = 1,
                    VtF($"{Stand.Ontbrekend} dag leeg"), VtF($"{Stand.Ontbrekend} dagen leeg"))
                Return "Volledig"
            End Get
        End Property
        ''' <summary>
        ''' Same rule as the grid's day columns: a zero becomes an empty string, and other values
        ''' keep at most two decimals, so 7.25 stays "7.25".
        ''' </summary>
        Public Function Dag(i As Integer) As String
            Return If(Stand.PerDag(i) <> 0, Stand.PerDag(i).ToString("0.##"), "")
        End Function
    End Class

    Private Async Function NaarAsync(dagen As Integer) As Task
        _maandag = _maandag.AddDays(dagen)
        Await LaadAsync()
    End Function

    Private Async Function LaadAsync() As Task
        ' The header is updated before the fetch starts, so it already shows the new week while
        ' "Laden…" is displayed.
        _weekTekst.Text = VtF($"Week {ISOWeek.GetWeekOfYear(_maandag)} · {_maandag:dd/MM} – {_maandag.AddDays(6):dd/MM/yyyy}")
        _melding.Text = "Laden…"
        ' Captures the requested week before the await, so that after it the code can tell whether
        ' the user navigated away in the meantime.
        Dim maandag = _maandag
        Try
            Dim stand = Await _diensten.Uren.WeekoverzichtAsync(maandag)
            ' A newer load for another week has started meanwhile; its result takes precedence.
            If maandag <> _maandag Then Return
            _rijen = stand.Select(Function(s) New WeekRij() With {.Stand = s}).ToList()
            _grid.ItemsSource = _rijen
            ' Counts employees with at least one missing day. This is a count of people, not of
            ' days.
            Dim ontbrekend = stand.Where(Function(s) s.Ontbrekend > 0).Count()
            ' Builds a summary such as "12 medewerkers · 310.5 u · 2 afgesloten". The total is
            ' grouped with at most one decimal, and the missing-days part appears only when that
            ' count is above zero.
            _melding.Text = VtF($"{stand.Count} medewerkers · {stand.Sum(Function(s) s.Totaal):#,##0.#} u") &
                If(ontbrekend > 0, VtF($" · {ontbrekend} met ontbrekende dagen"), "") &
                VtF($" · {stand.Where(Function(s) s.Afgesloten).Count()} afgesloten")
        Catch ex As Exception
            ' A failure for a week the user has already left is ignored too, so it cannot
            ' overwrite the message of the newer load.
            If maandag <> _maandag Then Return
            ' On failure the grid keeps its previous rows, because ItemsSource is not touched
            ' here.
            _melding.Text = Vt("Laden lukte niet: ") & ex.Message
        End Try
    End Function

End Class
