' Builds the purchase-invoice list screen: a header with navigation buttons, a search row, a
' read-only multi-select grid with an action bar, and an overview tab of key figures and charts.
' Changes to the search text, the two combo boxes or the filter bar all go through Herstart, which
' restarts a 250 ms timer whose tick runs ZoekAsync, so a burst of edits leads to one search.
' ZoekAsync reads the current text, filter index, approver and filter-bar state each time it runs.
' The action methods act on the grid selection, call the service, then rerun ZoekAsync to refresh.
' StartAsync runs once after construction to load approvers, apply a start filter and do the first
' search.
Imports System.Threading
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Aankoop
Imports PrivoNix.Aanmelding
Imports PrivoNix.Lijsten

''' <summary>Lijst van aankoopfacturen met zoeken, filters, goedkeuring en betaling, naast een overzicht.</summary>
Public Class AankoopfacturenView
    Inherits UserControl
    Implements ILijstScherm

    ''' <summary>
    ''' Row cap for the normal search. When a search returns this many rows, the count line asks the
    ''' user to refine instead of showing a total. The filter bar gets the same cap.
    ''' </summary>
    Private Const Maximum As Integer = 300

    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Debounce timer for searching. Each Herstart stops and restarts it, so keystrokes typed 100
    ''' ms apart give a single search 250 ms after the last one.
    ''' </summary>
    Private ReadOnly _pauze As New DispatcherTimer() With {.Interval = TimeSpan.FromMilliseconds(250)}
    ''' <summary>
    ''' Token source of the search that is running now. ZoekAsync replaces it on every call, and its
    ''' cancellation state decides whether results or errors of an older search are still shown.
    ''' </summary>
    Private _bezig As CancellationTokenSource
    Private ReadOnly _zoek As New TextBox With {.Watermark = "Zoek op journaal, factuurnummer, leverancier, project of status…", .MinHeight = 36, .FontSize = 14}
    Private ReadOnly _filter As New ComboBox With {.MinWidth = 220, .VerticalAlignment = VerticalAlignment.Stretch, .Margin = New Thickness(10, 0, 0, 0)}
    Private ReadOnly _wie As New ComboBox With {.MinWidth = 200, .VerticalAlignment = VerticalAlignment.Stretch, .Margin = New Thickness(10, 0, 0, 0)}
    Private ReadOnly _aantal As New TextBlock With {.Margin = New Thickness(0, 0, 0, 6)}
    Private ReadOnly _grid As New DataGrid With {.AutoGenerateColumns = False, .SelectionMode = DataGridSelectionMode.Extended, .IsReadOnly = True}
    ''' <summary>
    ''' Banner shown only when invoices wait for the signed-in user. Its Tag holds the inner text
    ''' block so StartAsync can fill in the text later.
    ''' </summary>
    Private ReadOnly _mijn As New Border With {.IsVisible = False, .Margin = New Thickness(0, 0, 0, 10), .Padding = New Thickness(12, 8),
        .CornerRadius = New CornerRadius(6), .Background = Thema.Borstel("#FBE9C8")}
    Private ReadOnly _actieMelding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    ''' <summary>
    ''' Names accepted when approvers are typed in the assign dialog. They feed the autocomplete
    ''' boxes and the check for unknown names, and StartAsync fills the list more widely than the
    ''' approver combo.
    ''' </summary>
    Private _goedkeurders As New List(Of String)
    Private _tabs As TabControl
    Private ReadOnly _balk As Lijstfilterbalk

    ''' <summary>Startfilter vanuit het startscherm (vóór het eerste laden). Zet een startscherm een filter
    ''' of goedkeurder, dan vertrekt de lijst daarop in plaats van de standaardselectie.</summary>
    Private _startFilter As AankoopfactuurFilter = AankoopfactuurFilter.AllesBehalveCreditnotas
    ''' <summary>
    ''' Empty means no approver was asked for. Together with the default filter value, this tells
    ''' StartAsync whether a start selection must be applied.
    ''' </summary>
    Private _startWie As String = ""

    ''' <summary>Startfilter vanuit het startscherm — vóór het eerste laden: een startscherm met een filter of
    ''' goedkeurder vertrekt de lijst hierop, in plaats van de standaardselectie.</summary>
    Public Sub New(diensten As Diensten, filter As AankoopfactuurFilter, goedkeurder As String)
        ' The chained constructor already posts StartAsync to the dispatcher. The two fields below
        ' are assigned before that posted call runs, so StartAsync still sees them.
        Me.New(diensten)
        _startFilter = filter
        _startWie = goedkeurder
    End Sub

    ''' <summary>Een startscherm vraagt dat het venster meteen het toewijzen-dialoog opent (menu Goedkeurders
    ''' toewijzen); vuurt na het eerste laden van de lijst.</summary>
    Friend Property ToewijzenOpenen As Boolean

    ''' <summary>De naam van de aangemelde gebruiker.</summary>
    Private ReadOnly Property Ik As String
        Get
            ' Falls back to an empty name when no user is signed in. An empty name matches no
            ' approval entry.
            Return If(_diensten.Gebruiker?.Naam, "")
        End Get
    End Property

    Public Sub New(diensten As Diensten)
        _diensten = diensten
        Dim kop As New StackPanel With {.Spacing = 4}
        kop.Children.Add(Kaart.CreateTextBlock("Aankoopfacturen", "PageTitle"))
        Dim uitleg = Kaart.CreateTextBlock("Facturen van leveranciers: betalen, opvolgen, en de kost naar het juiste project. Dubbelklik of Enter opent de factuur.", "PageSubtitle")
        uitleg.TextWrapping = TextWrapping.Wrap
        kop.Children.Add(uitleg)
        Dim hoofd As New Grid With {.Margin = New Thickness(0, 0, 0, 14), .ColumnDefinitions = New ColumnDefinitions("*,Auto")}
        hoofd.Children.Add(kop)
        Dim selectie As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8, .VerticalAlignment = VerticalAlignment.Top}
        Dim naarGoedkeuring As New Button With {.Content = "Goedkeuring…"}
        naarGoedkeuring.Classes.Add("Secondary")
        ToolTip.SetTip(naarGoedkeuring, "Wie keurt goed, e-mailadressen en de herinneringsmail.")
        AddHandler naarGoedkeuring.Click, Sub(s, e) _diensten.GaMetTerug(Function() New GoedkeuringView(_diensten), Me)
        selectie.Children.Add(naarGoedkeuring)
        Dim naarBetalen As New Button With {.Content = "Betalen…"}
        naarBetalen.Classes.Add("Secondary")
        ToolTip.SetTip(naarBetalen, "Een SEPA-betaalbestand voor de bank met de facturen die goedgekeurd zijn voor betaling.")
        AddHandler naarBetalen.Click, Sub(s, e) _diensten.GaMetTerug(Function() New BetalenView(_diensten), Me)
        selectie.Children.Add(naarBetalen)
        ' The import and new-invoice buttons are added only when this permission check with
        ' Toegang.Aanmaken passes. The approval and payment buttons are always shown.
        If _diensten.Mag(79, Toegang.Aanmaken) Then
            Dim naarUbl As New Button With {.Content = "UBL-facturen importeren…"}
            naarUbl.Classes.Add("Secondary")
            ToolTip.SetTip(naarUbl, "De aankoopfacturen die het boekhoudpakket via Peppol ontvangt en als UBL in een map zet.")
            AddHandler naarUbl.Click, Sub(s, e) _diensten.Ga(New UblImportView(_diensten))
            selectie.Children.Add(naarUbl)
            Dim nieuw As New Button With {.Content = "+ Nieuwe aankoopfactuur"}
            nieuw.Classes.Add("Primary")
            ToolTip.SetTip(nieuw, "Een factuur of creditnota intikken die niet via Peppol/UBL binnenkomt, zoals 'Verwerking aankoopfacturen' in TALTENIX.")
            AddHandler nieuw.Click, Sub(s, e) _diensten.GaMetTerug(Function() New AankoopfactuurIngaveView(_diensten, 0, 0, 1), Me)
            selectie.Children.Add(nieuw)
        End If
        Grid.SetColumn(selectie, 1)
        hoofd.Children.Add(selectie)

        ' The order of these items must match the values of AankoopfactuurFilter.
        ' SelectedIndex is cast to that enum when searching, and the start filter is cast back
        ' to an index in StartAsync. ToonVoor, ToonLijst and the overview cards also pick
        ' entries by these enum values.
        _filter.ItemsSource = {"Nog niet betaald", "Vervallen", "Nog naar een project", "Alle facturen", "Te goedkeuren", "Afgekeurd", "Zonder goedkeurder", "Goedgekeurd, nog niet voor betaling"}
        ' The enum value is used directly as an index into the item list above, so the list starts
        ' on the entry that matches AankoopfactuurFilter.Alle.
        _filter.SelectedIndex = AankoopfactuurFilter.Alle
        ' This starts as a plain array with only the "all" entry. StartAsync later replaces it
        ' with a List, and ZetWie needs that List before it can pick a name.
        _wie.ItemsSource = {"Alle goedkeurders"}
        _wie.SelectedIndex = 0
        ToolTip.SetTip(_wie, "Enkel facturen van deze goedkeurder (bij 'Te goedkeuren': waar hij nog moet goedkeuren).")

        ' Eén zoek- en filterrij: het tekstvak vult de breedte, dan de filterkiezers en de filterknoppen.
        Dim zoekBalk As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto,Auto,Auto"), .Margin = New Thickness(0, 0, 0, 10)}
        zoekBalk.Children.Add(_zoek)
        Grid.SetColumn(_filter, 1)
        zoekBalk.Children.Add(_filter)
        Grid.SetColumn(_wie, 2)
        zoekBalk.Children.Add(_wie)

        ' The lambda reads _balk only when the bar calls it, after the assignment has completed.
        ' Math.Max turns a SelectedIndex of -1 (no choice) into 0, the first filter entry.
        _balk = New Lijstfilterbalk("Aankoopfacturen", Filtervelden(),
            Function() _diensten.Aankoopfacturen.FilterKeuzesAsync(
                If(_zoek.Text, ""), CType(Math.Max(0, _filter.SelectedIndex), AankoopfactuurFilter), _balk.Filter, Goedkeurder, Nothing), True)
        Grid.SetColumn(_balk.Knoppen, 3)
        zoekBalk.Children.Add(_balk.Knoppen)
        ' Filter-bar changes are debounced like typing rather than searched at once.
        AddHandler _balk.Gewijzigd, Sub(s, e) Herstart()

        _aantal.Classes.Add("Muted")

        _grid.Columns.Add(Kolom.Tekst("Journaal", "Journaal", 92, 0, Nothing))
        _grid.Columns.Add(Kolom.Tekst("Datum", "Datum", 118, 0, "{0:dd/MM/yyyy}"))
        _grid.Columns.Add(Kolom.Lang("Leverancier", "Leverancier", 160, Nothing, 2, False))
        _grid.Columns.Add(Kolom.Tekst("Factuurnr.", "Factuurnummer", 110, 0, Nothing))
        _grid.Columns.Add(Kolom.Tekst("Project", "ProjectId", 85, 0, Nothing))
        _grid.Columns.Add(Kolom.Badge(Of AankoopfactuurKort)("Goedkeuring", Function(f) f.Goedkeuring, 108))
        _grid.Columns.Add(Kolom.Lang("Goedkeurders", "Goedkeurders", 160, Nothing, 2, False))
        _grid.Columns.Add(Kolom.Badge(Of AankoopfactuurKort)("Betaling", Function(f) f.Toestand, 100))
        ' The format has three sections for positive, negative and zero amounts, so a negative
        ' total shows with a minus sign before the euro sign and zero shows as a bare "€ 0".
        _grid.Columns.Add(Kolom.Rechts("Incl. btw", "Incl", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 122, False))

        ' Melding bovenaan wanneer er facturen op de aangemelde gebruiker wachten.
        Dim mijn = Kaart.CreateTextBlock("")
        Dim toon As New Button With {.Content = "Toon", .Margin = New Thickness(12, 0, 0, 0)}
        toon.Classes.Add("Secondary")
        AddHandler toon.Click, Sub(s, e) ToonVoor(Ik)
        Dim rood As New StackPanel With {.Orientation = Orientation.Horizontal}
        mijn.VerticalAlignment = VerticalAlignment.Center
        rood.Children.Add(mijn)
        rood.Children.Add(toon)
        _mijn.Child = rood
        ' Keeps a reference to the banner text block because the Border only exposes the
        ' StackPanel as its child.
        _mijn.Tag = mijn

        Dim kern As New Grid With {.RowDefinitions = New RowDefinitions("Auto,Auto,Auto,Auto,*,Auto")}
        kern.Children.Add(_mijn)
        Grid.SetRow(zoekBalk, 1)
        kern.Children.Add(zoekBalk)
        Grid.SetRow(_balk.Labels, 2)
        kern.Children.Add(_balk.Labels)
        Grid.SetRow(_aantal, 3)
        kern.Children.Add(_aantal)
        Grid.SetRow(_grid, 4)
        kern.Children.Add(_grid)
        ' Ties the bar to the grid and gives it the same row cap. AllesOphalen below instead runs
        ' an uncancellable search with a 100000-row limit and the current search inputs.
        _balk.KoppelAan(_grid)
        _balk.Maximum = Maximum
        _balk.AllesOphalen = Async Function() As Task(Of IEnumerable)
                                 Return Await _diensten.Aankoopfacturen.ZoekAsync(If(_zoek.Text, ""), CType(Math.Max(0, _filter.SelectedIndex), AankoopfactuurFilter),
                                                                                  100000, CancellationToken.None, Goedkeurder, _balk.Filter)
                             End Function
        ' The action bar is built after the permission check inside Actiebalk. Users without write
        ' access get only the approve button and the message text.
        Dim knoppen = Actiebalk()
        Grid.SetRow(knoppen, 5)
        kern.Children.Add(knoppen)

        ' The id arrives as a string and is converted with CInt before the detail view opens.
        Dim wisselvenster = New EigenWeergave("Aankoopfacturen", "aankoopfacturen", CType(_diensten.Aankoopfacturen, IWeergavebron),
            Sub(id As String) _diensten.GaMetTerug(Function() New AankoopfactuurView(_diensten, CInt(id)), Me),
            "12m")
        Dim shell = Overzichtschermen.MetOverzicht(hoofd, kern, Async Function() As Task(Of Control)
                                                                      Return Overzicht(Await _diensten.Aankoopfacturen.OverzichtAsync())
                                                                  End Function, wisselvenster)
        ' The shell returns the content and the tab control as a pair. The list is on tab index 1,
        ' so every method that jumps to the list selects that index.
        _tabs = shell.Item2
        Content = shell.Item1

        ' Stopping the timer first makes each restart fire exactly once. The handler is async, so
        ' a search still running does not block the UI thread.
        AddHandler _pauze.Tick, Async Sub(s, e)
                                    _pauze.Stop()
                                    Await ZoekAsync()
                                End Sub
        AddHandler _zoek.TextChanged, Sub(s, e) Herstart()
        AddHandler _filter.SelectionChanged, Sub(s, e) Herstart()
        AddHandler _wie.SelectionChanged, Sub(s, e) Herstart()
        EnterOpent.Aan(_grid)
        AddHandler _grid.DoubleTapped, Sub(s, e) Open()
        ' The row selector gives each AankoopfactuurKort's Id as text and Nothing for other rows.
        ' Herstart is passed as the refresh action.
        Lijstschermen.VernieuwBijTerugkeer(Me, _grid, Function(r) If(TypeOf r Is AankoopfactuurKort, CStr(DirectCast(r, AankoopfactuurKort).Id), Nothing), AddressOf Herstart)
        ' Gives the shared list actions the same id selector and open action as the grid, plus
        ' ZoekAsync for refreshing.
        Lijstacties.KoppelLijstacties(_grid, _diensten, "Aankoopfacturen",
            Function(r) TryCast(r, AankoopfactuurKort)?.Id.ToString(),
            Sub(id As String) _diensten.GaMetTerug(Function() New AankoopfactuurView(_diensten, CInt(id)), Me),
            AddressOf ZoekAsync, Nothing)

        ' Enter opent de (eerste) rij, pijl omlaag springt naar de lijst.
        AddHandler _zoek.KeyDown, Sub(s, e)
                                      ' Does nothing until a first search has set ItemsSource.
                                      ' With no row selected, the first row is taken, so Enter
                                      ' right after typing opens the top hit.
                                      If (e.Key = Key.Enter OrElse e.Key = Key.Down) AndAlso
                                         _grid.ItemsSource IsNot Nothing Then
                                          If _grid.SelectedItem Is Nothing Then _grid.SelectedIndex = 0
                                          If e.Key = Key.Enter Then Open() Else _grid.Focus()
                                      End If
                                  End Sub
        ' Goedkeurders en de eerste lijst laden zodra het scherm klaarstaat.
        Dispatcher.UIThread.Post(Async Sub()
                                     Await StartAsync()
                                 End Sub)
    End Sub

    ''' <summary>De goedkeurder op de zoekbalk, zonder de toevoeging; "Alle goedkeurders" → leeg (alle).</summary>
    Private ReadOnly Property Goedkeurder As String
        Get
            ' Index 0 is "Alle goedkeurders" and -1 is no choice. Both give an empty string, which
            ' the search treats as every approver.
            If _wie.SelectedIndex <= 0 Then Return ""
            Dim s = CStr(_wie.SelectedItem)
            Dim i = s.LastIndexOf(" (", StringComparison.Ordinal)
            ' Strips the waiting-count suffix StartAsync appends: "Jan Peeters (3)" gives "Jan
            ' Peeters". A name without a trailing ")" or with " (" at position 0 is returned
            ' unchanged.
            Return If(i > 0 AndAlso s.EndsWith(")"), s.Substring(0, i), s)
        End Get
    End Property

    ''' <summary>Kiest een naam in de goedkeurder-keuze; een onbekende naam wordt toegevoegd, een lege naam
    ''' kiest "Alle goedkeurders".</summary>
    Private Sub ZetWie(naam As String)
        ' Before StartAsync has loaded approvers, ItemsSource is still an array. The cast then
        ' fails and the combo falls back to all approvers.
        Dim lijst = TryCast(_wie.ItemsSource, List(Of String))
        If lijst Is Nothing OrElse naam = "" Then
            _wie.SelectedIndex = 0
            Return
        End If
        ' Matches the bare name or the name with a count suffix, ignoring case. So "jan peeters"
        ' finds "Jan Peeters (3)".
        Dim i = lijst.FindIndex(Function(t) String.Equals(t, naam, StringComparison.OrdinalIgnoreCase) OrElse
                                    t.StartsWith(naam & " (", StringComparison.OrdinalIgnoreCase))
        If i < 0 Then
            lijst.Add(naam) ' onbekende naam: toch tonen
            ' A plain List raises no change notifications. Clearing and reassigning the source
            ' makes the combo box show the appended name before it is selected.
            _wie.ItemsSource = Nothing
            _wie.ItemsSource = lijst
            i = lijst.Count - 1
        End If
        _wie.SelectedIndex = i
    End Sub

    ''' <summary>Toont wat nog op de goedkeuring van een goedkeurder wacht.</summary>
    Private Sub ToonVoor(naam As String)
        ' Clears the filter bar so leftover column filters cannot hide invoices that wait for this
        ' approver.
        _balk.Wis()
        _filter.SelectedIndex = AankoopfactuurFilter.TeGoedkeuren
        ZetWie(naam)
        _zoek.Text = ""
        _tabs.SelectedIndex = 1
        ' Setting the combo boxes and text already triggered Herstart through their handlers. The
        ' extra call only restarts the same timer, so one search still runs.
        Herstart()
    End Sub

    Private Function Gekozen() As List(Of AankoopfactuurKort)
        ' Keeps only selected rows of type AankoopfactuurKort, in selection order. An empty
        ' selection gives an empty list, which each action checks first.
        Return _grid.SelectedItems.OfType(Of AankoopfactuurKort).ToList()
    End Function

    ''' <summary>Knoppen onder de lijst: goedkeuren voor iedereen; voor wie mag wijzigen ook goedkeurders
    ''' toewijzen, de vlaggen voor betaling en boekhouding, en factuur betaald.</summary>
    Private Function Actiebalk() As Control
        Dim balk As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8, .Margin = New Thickness(0, 10, 0, 0)}
        ' Write permission on the same permission number used for the header buttons. It decides
        ' whether the assign, flag and paid buttons exist.
        Dim schrijft = _diensten.Mag(79, Toegang.Schrijven)
        Dim goedkeuren As New Button With {.Content = "Goedkeuren"}
        goedkeuren.Classes.Add("Primary")
        ToolTip.SetTip(goedkeuren, "Keurt de aangeduide facturen goed op jouw plaats (waar jij goedkeurder bent).")
        AddHandler goedkeuren.Click, Async Sub(s, e) Await KeurMijnAsync()
        balk.Children.Add(goedkeuren)
        If schrijft Then
            Dim toewijzen As New Button With {.Content = "Goedkeurders toewijzen…"}
            toewijzen.Classes.Add("Secondary")
            ToolTip.SetTip(toewijzen, "Projectleider en vaste goedkeurder (zie Goedkeuring…), of zelf gekozen personen, bij de aangeduide facturen.")
            AddHandler toewijzen.Click, Async Sub(s, e) Await ToewijzenAsync()
            Dim vlagB As New Button With {.Content = "Goedgekeurd voor betaling"}
            vlagB.Classes.Add("Secondary")
            ' Nothing for the second argument means this button passes no boekhouding value.
            ' VlagAsync picks its wording from which argument has a value.
            AddHandler vlagB.Click, Async Sub(s, e) Await VlagAsync(True, Nothing)
            Dim vlagK As New Button With {.Content = "Goedgekeurd voor boekhouding"}
            vlagK.Classes.Add("Secondary")
            AddHandler vlagK.Click, Async Sub(s, e) Await VlagAsync(Nothing, True)
            Dim betaald As New Button With {.Content = "Factuur betaald…"}
            betaald.Classes.Add("Secondary")
            ToolTip.SetTip(betaald, "Zoals 'Factuur betaald' in TALTENIX: het hele saldo van de aangeduide facturen als betaald op een datum.")
            AddHandler betaald.Click, Async Sub(s, e) Await BetaaldAsync()
            For Each knop In {toewijzen, vlagB, vlagK, betaald}
                balk.Children.Add(knop)
            Next
        End If
        _actieMelding.VerticalAlignment = VerticalAlignment.Center
        _actieMelding.TextWrapping = TextWrapping.Wrap
        ' The message block is created once as a field, and Ouder.Los is applied before it is
        ' added to this bar.
        balk.Children.Add(Ouder.Los(_actieMelding))
        Return balk
    End Function

    Private Shared Function Filtervelden() As List(Of FilterVeld)
        Dim rij As RowFunc(Of Object, AankoopfactuurKort) = Function(r) TryCast(r, AankoopfactuurKort)
        ' Splits the joined approver text on " · " and trims each part. A part whose second
        ' character is a space loses its first two characters, so "x Jan" becomes "Jan" and
        ' filters by the bare name.
        Dim namen As RowFunc(Of Object, String()) = Function(r) If(rij(r)?.Goedkeurders, "").Split(" · ", StringSplitOptions.RemoveEmptyEntries Or StringSplitOptions.TrimEntries).Select(Function(n) If(n.Length > 2 AndAlso n(1) = " "c, n.Substring(2), n)).ToArray()
        Return New List(Of FilterVeld) From {
            New FilterVeld With {.Naam = "Goedkeuring", .Titel = "Goedkeuring", .Kolom = "Goedkeuring", .InPaneel = True,
                .Waarden = Function(r) {rij(r)?.Goedkeuring}},
            New FilterVeld With {.Naam = "Betaling", .Titel = "Betaling", .Kolom = "Betaling", .InPaneel = True,
                .Waarden = Function(r) {rij(r)?.Toestand}},
            New FilterVeld With {.Naam = "Goedkeurder", .Titel = "Goedkeurder", .Kolom = "Goedkeurders", .InPaneel = True,
                .Waarden = Function(r) namen(r)},
            New FilterVeld With {.Naam = "Status", .Titel = "Status", .InPaneel = True,
                .Waarden = Function(r) {rij(r)?.Status}},
            New FilterVeld With {.Naam = "Soort", .Titel = "Soort", .InPaneel = True,
                .Waarden = Function(r) {If(rij(r)?.IsCreditnota, "Creditnota", "Factuur")}},
            New FilterVeld With {.Naam = "Leverancier", .Titel = "Leverancier", .Kolom = "Leverancier",
                .Waarden = Function(r) {rij(r)?.Leverancier}},
            New FilterVeld With {.Naam = "Project", .Titel = "Project", .Kolom = "Project",
                .Waarden = Function(r) {rij(r)?.ProjectId}}}
    End Function

    Private Sub ToonLijstTab() Implements ILijstScherm.ToonLijstTab
        _tabs.SelectedIndex = 1
    End Sub

    Private Sub ToonLijst(filter As Integer, zoek As String) Implements ILijstScherm.ToonLijst
        _balk.Wis()
        ' The caller passes an index that must follow the same order as the filter item list.
        _filter.SelectedIndex = filter
        _zoek.Text = zoek
        _tabs.SelectedIndex = 1
        Herstart()
    End Sub

    ''' <summary>Toont de lijst met één filterveld op één waarde, vanaf een datum, en de gegeven filterkeuze.</summary>
    Private Sub ToonFilter(keuze As Integer, veld As String, waarde As String, vanaf As Date?)
        ' The filter bar is narrowed to one field value from the given date. Unlike ToonLijst, the
        ' bar is not cleared first.
        _balk.ToonEnkel(veld, waarde, vanaf)
        _filter.SelectedIndex = keuze
        _zoek.Text = ""
        _tabs.SelectedIndex = 1
        Herstart()
    End Sub

    Private Sub Herstart()
        ' Stopping before starting resets the 250 ms interval, so only the last change in a burst
        ' leads to a search.
        _pauze.Stop()
        _pauze.Start()
    End Sub

    Private Sub Open()
        Dim r = TryCast(_grid.SelectedItem, AankoopfactuurKort)
        ' Does nothing when no row is selected. The detail view is opened so it can return to this
        ' screen.
        If r IsNot Nothing Then _diensten.GaMetTerug(Function() New AankoopfactuurView(_diensten, r.Id), Me)
    End Sub

    ''' <summary>Maakt een element klikbaar (handcursor en uitleg) dat een actie uitvoert.</summary>
    Private Function Klik(c As Control, actie As Action, uitleg As String) As Control
        c.Cursor = New Cursor(StandardCursorType.Hand)
        ToolTip.SetTip(c, uitleg)
        ' The handler ignores the pointer arguments, so any press on the card, not only a left
        ' click, runs the action.
        AddHandler c.PointerPressed, Sub() actie()
        Return c
    End Function

    ''' <summary>Het overzicht: kerncijfers die naar de lijst klikken, aankopen per maand, de grootste
    ''' leveranciers en de prijsverschillen tegenover de bestelbon.</summary>
    Private Function Overzicht(o As AankoopOverzicht) As Control
        Dim paneel As New StackPanel
        Dim vrijheid As New UniformGrid With {.Columns = 3, .Margin = New Thickness(0, 0, -12, 4)}
        ' When payments are tracked, two clickable cards are shown (to pay and overdue). Otherwise
        ' one plain information card takes their place. With the project and month cards this
        ' gives four or three cards on the 3-column grid.
        If o.BetalingBijgehouden Then
            vrijheid.Children.Add(Klik(Kaart.KpiCard("Te betalen", Fmt.Euro(o.TeBetalen),
                VertaalFuncties.VtF($"{o.TeBetalenAantal} facturen (laatste 3 jaar), incl. btw"),
                "Facturen die in TALTENIX nog niet als betaald staan, min open creditnota's. Klik voor de lijst.", "#5F6773", "#E3A21A"),
                Sub() ToonLijst(AankoopfactuurFilter.TeBetalen, ""), "Toon wat nog betaald moet worden")) ' Nog niet betaald
            vrijheid.Children.Add(Klik(Kaart.KpiCard("Vervallen", Fmt.Euro(o.Vervallen),
                VertaalFuncties.VtF($"{o.VervallenAantal} facturen voorbij de vervaldag"),
                "Nog niet betaald en de vervaldag is voorbij. Klik voor de lijst, de oudste eerst.",
                If(o.VervallenAantal > 0, "#C53030", "#5F6773"), "#D64545"),
                Sub() ToonLijst(AankoopfactuurFilter.Vervallen, ""), "Toon de vervallen facturen")) ' Vervallen
        Else
            vrijheid.Children.Add(Kaart.KpiCard("Betalingen", "Elders", "opgevolgd in de boekhouding, niet in TALTENIX",
                "Minder dan de helft van de facturen ouder dan 120 dagen staat in TALTENIX op betaald: de betalingen worden dus elders bijgehouden. Daarom tonen we geen 'te betalen' of 'vervallen' (zelfde regel als TALTENIX Inzicht).",
                "#5F6773", "#B8C0CA"))
        End If
        vrijheid.Children.Add(Klik(Kaart.KpiCard("Nog naar een project", Fmt.Euro(o.NogNaarProjectBedrag),
            VertaalFuncties.VtF($"{o.NogNaarProjectAantal} facturen met boekingslijnen op een project die nog niet doorgeboekt zijn"),
            "Boekingslijnen met een project die nog niet in de nacalculatie staan: zolang ze niet doorgeboekt zijn, ontbreekt die kost op het project. Klik voor de lijst.",
            If(o.NogNaarProjectAantal > 0, "#C9820A", "#5F6773"), "#0A72C2"),
            Sub() ToonLijst(AankoopfactuurFilter.NogNaarProject, ""), "Toon wat nog naar een project moet")) ' Nog naar een project
        If o.BetalingBijgehouden Then
            ' Change versus last month as a share of last month's absolute value. For example,
            ' 1200 against 1000 gives "▲ 20%" and 800 against 1000 gives "▼ 20%". A zero previous
            ' month leaves the text empty, which avoids dividing by zero.
            Dim vanVorige = If(o.VorigeMaand <> 0, VertaalFuncties.VtF($"{If(o.DezeMaand >= o.VorigeMaand, "▲", "▼")} {Math.Abs(o.DezeMaand - o.VorigeMaand) / Math.Abs(o.VorigeMaand):P0} t.o.v. vorige maand"), "")
            vrijheid.Children.Add(Kaart.KpiCard("Deze maand", Fmt.Euro(o.DezeMaand), vanVorige,
                "Aankoopfacturen van deze maand, excl. btw, min creditnota's.",
                "#5F6773", "#81C019"))
        Else
            vrijheid.Children.Add(Kaart.KpiCard("Deze maand", Fmt.Euro(o.DezeMaand), "excl. btw", "Aankoopfacturen van deze maand, excl. btw, min creditnota's.",
                "#5F6773", "#81C019"))
        End If
        paneel.Children.Add(vrijheid)

        ' First day of the month eleven months back, so the chart covers twelve months ending with
        ' the current one. For example, on 15 March it runs from April of the previous year
        ' through March.
        Dim vanAf = New Date(Date.Today.Year, Date.Today.Month, 1).AddMonths(-11)
        Dim maanden As New List(Of String)
        Dim bedragen As New List(Of Double)
        For i = 0 To 11
            Dim m = vanAf.AddMonths(i)
            maanden.Add(Fmt.MaandKort(m))
            ' Looks up each month by exact date equality, so the service must return
            ' first-of-month dates. A missing month yields the default tuple and plots as 0.
            bedragen.Add(o.Maanden.FirstOrDefault(Function(x) x.Item1 = m).Item2)
        Next
        paneel.Children.Add(Projectoverzicht.Naast(
            Projectoverzicht.Kaartje("Aankopen per maand", "Excl. btw, facturen min creditnota's.",
                Staafgrafiek.Maak(maanden, {("Aankopen", "#0A72C2", CType(bedragen, IList(Of Double)))},
                    AddressOf Fmt.EuroKort, 170, Nothing, False, Nothing)),
            Projectoverzicht.Kaartje("Grootste leveranciers (12 maanden)", "Klik voor hun facturen.",
                Balkenlijst.Maak(o.PerLeverancier.Select(Function(x) (x.Item1, x.Item3, VertaalFuncties.VtF($"{x.Item2} facturen"))).ToList(),
                    "#0A72C2", AddressOf Fmt.EuroKort, Sub(i) ToonFilter(AankoopfactuurFilter.Alle, "Leverancier", o.PerLeverancier(i).Item1, Date.Today.AddMonths(-12))))))
        ' Factuurcontrole: de prijs op de factuur tegenover de bestelbon, per leverancier.
        If o.Prijsverschillen.Count > 0 Then
            paneel.Children.Add(Projectoverzicht.Kaartje("Factuurcontrole: prijs op de factuur tegenover de bestelbon (12 maanden)",
                "Per leverancier: hoeveel de gefactureerde prijzen afwijken van de bestelde prijzen (positief = duurder gefactureerd). Klik voor zijn facturen.",
                Balkenlijst.Maak(o.Prijsverschillen.Select(Function(x) (x.Item1, x.Item3, VertaalFuncties.VtF($"{x.Item2} lijnen met een ander bedrag"))).ToList(),
                    "#E3A21A", AddressOf Fmt.EuroKort, Sub(i) ToonFilter(AankoopfactuurFilter.Alle, "Leverancier", o.Prijsverschillen(i).Item1, Date.Today.AddMonths(-12)))))
        End If
        Return paneel
    End Function

    ''' <summary>Laadt de goedkeurders, zet het startfilter en zoekt de eerste keer; opent daarna zo gevraagd
    ''' het toewijzen-dialoog.</summary>
    Private Async Function StartAsync() As Task
        Try
            ' Loads the approvers once. The result drives both the combo box and the typed-name
            ' check in the assign dialog.
            Dim lijst = Await CType(_diensten.Aankoopfacturen, IGoedkeuring).GoedkeurdersAsync()
            ' The typed-name list takes anyone with assignments or a linked user or employee id.
            ' The combo below takes only people with assignments, so a linked person without
            ' invoices can be typed but not filtered on.
            _goedkeurders = lijst.Where(Function(p) p.Toegewezen > 0 OrElse p.GebruikerId <> 0 OrElse p.MedewerkerId <> 0).Select(Function(p) p.Naam).ToList()
            Dim namen As New List(Of String) From {"Alle goedkeurders"}
            ' Appends the waiting count only when it is positive. Goedkeurder strips this suffix
            ' again when searching.
            namen.AddRange(lijst.Where(Function(p) p.Toegewezen > 0).Select(Function(p) If(p.Wachtend > 0, String.Format("{0} ({1})", p.Naam, p.Wachtend), p.Naam)))
            _wie.ItemsSource = namen
            If _wie.SelectedIndex < 0 Then _wie.SelectedIndex = 0
            ' Case-insensitive match on the signed-in name. The banner appears only when invoices
            ' actually wait for that person.
            Dim mij = lijst.FirstOrDefault(Function(p) String.Equals(p.Naam, Ik, StringComparison.OrdinalIgnoreCase))
            If mij IsNot Nothing AndAlso mij.Wachtend > 0 Then
                DirectCast(_mijn.Tag, TextBlock).Text = VertaalFuncties.VtF($"Er wachten {mij.Wachtend} aankoopfacturen op jouw goedkeuring.")
                _mijn.IsVisible = True
            End If
            ' The start selection is applied only when a caller asked for an approver or for a
            ' filter other than the default field value. Otherwise the constructor's initial
            ' choice stays.
            If _startWie <> "" OrElse _startFilter <> AankoopfactuurFilter.AllesBehalveCreditnotas Then
                _balk.Wis()
                ' The enum is converted back to an index, relying on the item order that matches
                ' AankoopfactuurFilter.
                _filter.SelectedIndex = CInt(_startFilter)
                ZetWie(_startWie)
                _tabs.SelectedIndex = 1
            End If
        Catch ex As Exception
            ' A failed approver load is reported but does not stop the first search below.
            _actieMelding.Text = VertaalFuncties.Vt("Goedkeurders laden lukte niet: ") & ex.Message
        End Try
        ' Changing the combo boxes above triggered Herstart. Stopping the timer here prevents a
        ' second, identical search 250 ms after this one.
        _pauze.Stop()
        Await ZoekAsync()
        ' Skipped when the search failed and left ItemsSource empty. Otherwise the first row is
        ' selected, so the assign dialog has one invoice to work on.
        If ToewijzenOpenen AndAlso _grid.ItemsSource IsNot Nothing Then
            _grid.SelectedIndex = 0
            Await ToewijzenAsync()
        End If
    End Function

    ''' <summary>Keurt de aangeduide facturen goed waar de aangemelde gebruiker nog moet goedkeuren.</summary>
    Private Async Function KeurMijnAsync() As Task
        Dim aangeduid = Gekozen()
        If aangeduid.Count = 0 Then
            _actieMelding.Text = "Duid eerst facturen aan (Ctrl- of Shift-klik voor meerdere)."
            Return
        End If
        ' Wachtend holds the names still to approve, separated by "; ". Only selected invoices
        ' listing the signed-in name, ignoring case, are kept.
        Dim voor = aangeduid.Where(Function(f) f.Wachtend.Split({"; "}, StringSplitOptions.RemoveEmptyEntries).Contains(Ik, StringComparer.OrdinalIgnoreCase)).ToList()
        If voor.Count = 0 Then
            _actieMelding.Text = VertaalFuncties.VtF($"Bij de aangeduide facturen wacht er niets op jou ({Ik}). Iemand anders goedkeuren kan op de factuur zelf.")
            Return
        End If
        If Await Dialoog.VraagAsync(Me, "Goedkeuren",
            If(voor.Count = 1,
               VertaalFuncties.VtF($"{voor.Count} factuur goedkeuren, samen {Fmt.Euro(voor.Sum(Function(f) If(f.IsCreditnota, -f.Incl, f.Incl)))} incl. btw?"),
               VertaalFuncties.VtF($"{voor.Count} facturen goedkeuren, samen {Fmt.Euro(voor.Sum(Function(f) If(f.IsCreditnota, -f.Incl, f.Incl)))} incl. btw?")),
            "Annuleren", "Goedkeuren") <> 1 Then Return
        Dim mis As New List(Of String)
        For Each r In voor
            ' Reloads each invoice to find the user's own open approval slot. If that slot is
            ' already approved or gone, the invoice is skipped rather than reported.
            Dim f = Await _diensten.Aankoopfacturen.HaalAsync(r.Id)
            Dim g = f?.Goedkeuringen.FirstOrDefault(Function(x) Not x.Goed AndAlso String.Equals(x.Naam, Ik, StringComparison.OrdinalIgnoreCase))
            If g Is Nothing Then Continue For
            ' Approves in the user's own slot and keeps that slot's existing remark. A non-empty
            ' return value is an error text, collected per journal.
            Dim fout = Await CType(_diensten.Aankoopfacturen, IGoedkeuring).KeurAsync(r.Id, g.Plaats, True, g.Opmerking)
            If fout <> "" Then mis.Add(VertaalFuncties.VtF($"{r.Journaal}: {fout}"))
        Next
        Await ZoekAsync()
        ' The success text counts every invoice that was to be approved, including any skipped
        ' above. On errors, only the error texts are shown.
        _actieMelding.Text = If(mis.Count = 0, VertaalFuncties.VtF($"{voor.Count} goedgekeurd."), String.Join(" ", mis))
    End Function

    ''' <summary>Wijst goedkeurders toe aan de aangeduide facturen: volgens het voorstel (projectleider van het
    ''' project en de vaste goedkeurder) of zelf gekozen namen. Wie er al op staat, blijft staan.</summary>
    Private Async Function ToewijzenAsync() As Task
        Dim aangeduid = Gekozen()
        If aangeduid.Count = 0 Then
            _actieMelding.Text = "Duid eerst facturen aan (Ctrl- of Shift-klik voor meerdere)."
            Return
        End If
        Dim voorstelBeschrijving = VertaalFuncties.Vt("de projectleider van het project en de vaste goedkeurder")
        ' A proposal preview is fetched only for a single invoice. For several invoices the
        ' generic description stays.
        If aangeduid.Count = 1 Then
            Try
                Dim voorstel As List(Of String) = Await CType(_diensten.Aankoopfacturen, IGoedkeuring).VoorstelAsync(aangeduid(0).Id)
                voorstelBeschrijving = If(voorstel.Count = 0, VertaalFuncties.Vt("niemand gevonden (geen projectleider, geen vaste goedkeurder)"), String.Join(", ", voorstel))
            Catch
                ' het voorstel is alleen ter informatie; de namen kunnen nog altijd zelf ingevuld worden
            End Try
        End If
        ' De twee keuzes zijn één vraag: een eigen dialoog met radioknoppen.
        Dim voorstelTeksten As TextFunc(Of String, TextBlock) = Function(t) New TextBlock() With {.Text = t, .TextWrapping = TextWrapping.Wrap}
        Dim kiesVoorstel = New RadioButton() With {.Content = voorstelTeksten(VertaalFuncties.Vt("Volgens het voorstel: ") & voorstelBeschrijving), .IsChecked = True, .GroupName = "wijs"}
        Dim kiesEigen As New RadioButton() With {.Content = voorstelTeksten("Deze personen:"), .GroupName = "wijs"}
        ' Three autocomplete boxes over the accepted approver names, with no minimum prefix, so
        ' suggestions appear as soon as a box has focus.
        Dim vakken = Enumerable.Range(0, 3).Select(Function(i) New AutoCompleteBox With {
            .ItemsSource = _goedkeurders, .FilterMode = AutoCompleteFilterMode.ContainsOrdinal, .MinimumPrefixLength = 0,
            .Watermark = VertaalFuncties.VtF($"goedkeurder {i + 1} (typ een naam)"), .HorizontalAlignment = HorizontalAlignment.Stretch}).ToList()
        Dim inhoud As New StackPanel() With {.Spacing = 10}
        Dim uitleg = Kaart.CreateTextBlock(If(aangeduid.Count = 1,
            VertaalFuncties.VtF($"Bij {aangeduid.Count} factuur. Wie er al op staat, blijft staan; nieuwe namen komen in de vrije plaatsen."),
            VertaalFuncties.VtF($"Bij {aangeduid.Count} facturen. Wie er al op staat, blijft staan; nieuwe namen komen in de vrije plaatsen.")), "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        inhoud.Children.Add(uitleg)
        inhoud.Children.Add(kiesVoorstel)
        inhoud.Children.Add(kiesEigen)
        Dim naamVakken As New StackPanel() With {.Spacing = 6, .Margin = New Thickness(28, 0, 0, 0)}
        For Each vak In vakken
            ' Focusing a name box switches the choice to own names, so typing a name cannot leave
            ' the proposal option selected.
            AddHandler vak.GotFocus, Sub(s, e) kiesEigen.IsChecked = True
            naamVakken.Children.Add(vak)
        Next
        inhoud.Children.Add(naamVakken)
        If Await Dialoog.ToonAsync(Me, "Goedkeurders toewijzen", inhoud, 600, "Annuleren", "Toewijzen") <> 1 Then Return
        ' Nothing here tells the service to use the proposal. A list means the named people.
        Dim gekozenNamen As IList(Of String) = Nothing
        If kiesEigen.IsChecked = True Then
            gekozenNamen = vakken.Select(Function(v) If(v.Text, "").Trim()).Where(Function(n) n <> "").ToList()
            ' Compared case-insensitively against the approver names loaded in StartAsync. Any
            ' unknown name aborts the whole assignment.
            Dim nietGevonden = gekozenNamen.Where(Function(n) Not _goedkeurders.Contains(n, StringComparer.OrdinalIgnoreCase)).ToList()
            If gekozenNamen.Count = 0 Then
                _actieMelding.Text = "Geen namen ingevuld."
                Return
            End If
            If nietGevonden.Count > 0 Then
                _actieMelding.Text = VertaalFuncties.VtF($"Geen gebruiker of medewerker: {String.Join(", ", nietGevonden)}.")
                Return
            End If
        End If
        ' Item1 is the number of changed invoices and Item2 an extra message from the service.
        Dim resultaat = Await CType(_diensten.Aankoopfacturen, IGoedkeuring).ToewijzenAsync(aangeduid.Select(Function(f) f.Id), gekozenNamen)
        Await ZoekAsync()
        _actieMelding.Text = If(resultaat.Item1 = 1, VertaalFuncties.VtF($"{resultaat.Item1} factuur gewijzigd."), VertaalFuncties.VtF($"{resultaat.Item1} facturen gewijzigd.")) &
            If(resultaat.Item2 <> "", " " & resultaat.Item2, "") &
            If(resultaat.Item1 = 0 AndAlso gekozenNamen Is Nothing, VertaalFuncties.Vt(" Geen voorstel gevonden (geen projectleider en geen vaste goedkeurder?)."), "")
    End Function

    ''' <summary>Zet op de aangeduide facturen de vlag goedgekeurd voor betaling of voor de boekhouding.</summary>
    Private Async Function VlagAsync(betaling As Boolean?, boekhouding As Boolean?) As Task
        Dim aangeduid = Gekozen()
        If aangeduid.Count = 0 Then
            _actieMelding.Text = "Duid eerst facturen aan (Ctrl- of Shift-klik voor meerdere)."
            Return
        End If
        ' Which flag is meant is read from which argument has a value, not from its value.
        Dim wat = If(betaling.HasValue, VertaalFuncties.Vt("voor betaling"), VertaalFuncties.Vt("voor de boekhouding"))
        ' Only for the payment flag, counts selected invoices where someone still has to approve
        ' or that were rejected. The confirm text then warns about them, but they are still
        ' flagged.
        Dim nietAkkoord = If(betaling.HasValue, aangeduid.Where(Function(f) f.Wachtend <> "" OrElse f.Afgekeurd).Count(), 0)
        If Await Dialoog.VraagAsync(Me, VertaalFuncties.VtF($"Goedgekeurd {wat}"),
            If(aangeduid.Count = 1, VertaalFuncties.VtF($"{aangeduid.Count} factuur goedkeuren {wat}?"), VertaalFuncties.VtF($"{aangeduid.Count} facturen goedkeuren {wat}?")) &
            If(nietAkkoord > 0, VertaalFuncties.VtF($" Let op: bij {nietAkkoord} ervan is nog niet iedereen akkoord."), ""),
            "Annuleren", "Goedkeuren") <> 1 Then Return
        Dim resultaat = Await CType(_diensten.Aankoopfacturen, IGoedkeuring).VlaggenAsync(aangeduid.Select(Function(f) f.Id), betaling, boekhouding)
        Await ZoekAsync()
        ' A service error replaces the success count entirely.
        _actieMelding.Text = If(resultaat.Item2 <> "", VertaalFuncties.Vt("Niet gelukt: ") & resultaat.Item2,
            If(resultaat.Item1 = 1, VertaalFuncties.VtF($"{resultaat.Item1} factuur goedgekeurd {wat}."), VertaalFuncties.VtF($"{resultaat.Item1} facturen goedgekeurd {wat}.")))
    End Function

    ''' <summary>Zet de aangeduide, nog niet betaalde facturen op betaald op een gekozen datum: het hele
    ''' openstaande saldo wordt betaald.</summary>
    Private Async Function BetaaldAsync() As Task
        ' Already paid invoices are dropped from the selection. The message below tells apart an
        ' empty selection and a selection where every invoice is already paid.
        Dim aangeduid = Gekozen().Where(Function(f) Not f.Betaald).ToList()
        If aangeduid.Count = 0 Then
            _actieMelding.Text = If(Gekozen().Count = 0, "Duid eerst facturen aan (Ctrl- of Shift-klik voor meerdere).", "De aangeduide facturen staan al op betaald.")
            Return
        End If
        Dim datum As New CalendarDatePicker() With {.SelectedDate = Date.Today, .Width = 160}
        Dim inhoud As New StackPanel() With {.Spacing = 8}
        ' Credit notes are subtracted, as in the approve dialog.
        Dim som = Fmt.Euro(aangeduid.Sum(Function(f) If(f.IsCreditnota, -f.Incl, f.Incl)))
        Dim uitleg = Kaart.CreateTextBlock(If(aangeduid.Count = 1,
            VertaalFuncties.VtF($"{aangeduid.Count} factuur, samen {som} incl. btw, op betaald zetten: het openstaande saldo wordt betaald op deze datum (ook in het memo)."),
            VertaalFuncties.VtF($"{aangeduid.Count} facturen, samen {som} incl. btw, op betaald zetten: het openstaande saldo wordt betaald op deze datum (ook in het memo).")), "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        inhoud.Children.Add(uitleg)
        inhoud.Children.Add(Kaart.CreateTextBlock("Betalingsdatum", "FieldLabel"))
        inhoud.Children.Add(datum)
        If Await Dialoog.ToonAsync(Me, "Factuur betaald", inhoud, 480, "Annuleren", "Op betaald") <> 1 Then Return
        ' A cleared date picker falls back to today, and .Date drops any time of day.
        Dim resultaat = Await CType(_diensten.Aankoopfacturen, IAankoopIngave).FactuurBetaaldAsync(aangeduid.Select(Function(f) f.Id), (datum.SelectedDate.GetValueOrDefault(Date.Today)).Date)
        Await ZoekAsync()
        _actieMelding.Text = If(resultaat.Item2 <> "", VertaalFuncties.Vt("Niet gelukt: ") & resultaat.Item2,
            If(resultaat.Item1 = 1, VertaalFuncties.VtF($"{resultaat.Item1} factuur op betaald."), VertaalFuncties.VtF($"{resultaat.Item1} facturen op betaald.")))
    End Function

    ''' <summary>Zoekt de facturen volgens het zoekvak, de filterkeuze, de goedkeurder en de filterbalk; een
    ''' nieuwe zoekopdracht stopt de vorige.</summary>
    Private Async Function ZoekAsync() As Task
        ' Hands the previous source to ZoekVak.StopVorige before replacing it. The new source
        ' belongs only to this call, so later checks refer to this search.
        ZoekVak.StopVorige(_bezig)
        Dim bron As New CancellationTokenSource()
        _bezig = bron
        Try
            Dim klok = Stopwatch.StartNew()
            Dim lijst = Await _diensten.Aankoopfacturen.ZoekAsync(If(_zoek.Text, ""), CType(Math.Max(0, _filter.SelectedIndex), AankoopfactuurFilter),
                                                                  Maximum, bron.Token, Goedkeurder, _balk.Filter)
            ' If this search's source was cancelled while the results were on their way, the grid
            ' and count keep what a newer search shows.
            If bron.IsCancellationRequested Then Return
            _grid.ItemsSource = lijst
            ' At Maximum rows the count is replaced by a refine hint. The excl. total subtracts
            ' credit notes, so 1000 in invoices and 250 in credit notes show as 750.
            _aantal.Text = If(lijst.Count >= Maximum, VertaalFuncties.VtF($"De eerste {Maximum} — verfijn de zoekopdracht"), VertaalFuncties.VtF($"{lijst.Count} facturen")) &
                VertaalFuncties.VtF($" · {Fmt.Euro(lijst.Sum(Function(f) If(f.IsCreditnota, -f.Excl, f.Excl)))} excl. btw · {klok.ElapsedMilliseconds} ms")
        Catch ex As OperationCanceledException
        Catch ex As Exception
            ' Errors from a search that was already cancelled are not shown, so they cannot
            ' overwrite the result of a newer one.
            If Not bron.IsCancellationRequested Then _aantal.Text = VertaalFuncties.Vt("Zoeken mislukt: ") & ex.Message
        End Try
    End Function
End Class
