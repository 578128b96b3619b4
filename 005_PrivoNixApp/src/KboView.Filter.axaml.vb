' Filters and drives a view of registered companies: a tree of activity codes built from codes of
' up to five characters, a set of filter controls, and a result grid with actions per row.
' Checking nodes fires the shared KboKnoop.Gewijzigd event, which updates the chosen-codes text
' and restarts the list timer. Typing in the activity search restarts a separate timer whose tick
' refilters the tree. Filter changes restart both the counts and list timers, so reloading waits
' for a pause in input. _bezigMetLaden suppresses these reactions while controls are set from
' code, and Filter collects the current control state into one KboFilter.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Templates
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Threading
Imports PrivoNix.Kbo

Partial Public Class KboView
    Inherits UserControl

    'Maximaal aantal rijen in de lijst: voorkom dat een lijst met enkel een
    'gekozen hoofdgroep en geen zoekterm zo gek groot en vastgevroren is.

    'Volledige naamgeving per code, eenmalig geladen

    Private Sub BouwBoom(codes As List(Of KboNace))
        _knopen.Clear()
        _wortels.Clear()
        ' Only codes of at most five characters become nodes; a later duplicate code overwrites
        ' the earlier node.
        For Each n In codes.Where(Function(x) x.Code.Length <= 5)
            _knopen(n.Code) = New KboKnoop() With {.Code = n.Code, .Omschrijving = n.Omschrijving}
        Next
        ' Each node's parent is its code with trailing characters dropped until a known code of at
        ' least two characters remains. For 01110 the search tries 0111, then 011, then 01. A
        ' two-character code like 01 gets a one-character candidate, skips the loop and stays a
        ' root. Sorting by code fixes the order of Kinderen.
        For Each k In _knopen.Values.OrderBy(Function(x) x.Code)
            Dim ouder As String = k.Code.Substring(0, k.Code.Length - 1)
            While ouder.Length >= 2 AndAlso Not _knopen.ContainsKey(ouder)
                ouder = ouder.Substring(0, ouder.Length - 1)
            End While
            If ouder.Length >= 2 Then
                k.Ouder = _knopen(ouder)
                k.Ouder.Kinderen.Add(k)
            End If
        Next
        ' The roots list is filled by FilterBoom, not here.
        FilterBoom()
    End Sub

    Private Sub FilterBoom()
        'Filterwoorden op activiteit: een knoop of een kind past wanneer al zijn
        'woorden voorkomen, een boom toont automatisch enkel wat eronder past
        Dim woorden = (If(_zoekActiviteit.Text, "")).Trim().ToLowerInvariant().Split(" "c, StringSplitOptions.RemoveEmptyEntries)
        Dim filtert As Boolean = woorden.Length > 0
        ' Every word must occur somewhere in the label, in any order and regardless of case; an
        ' empty search matches every node.
        Dim pastWoorden = Function(k As KboKnoop) woorden.All(Function(woord) k.Label.ToLowerInvariant().Contains(woord))
        Dim past As Func(Of KboKnoop, Boolean, Boolean) = Nothing
        ' Returns whether a node stays visible. A node passes when its parent passed, so the whole
        ' subtree under a match is shown. It also stays visible when any descendant passes.
        past = Function(k As KboKnoop, ouderVoldoet As Boolean) As Boolean
                   Dim zelf As Boolean = ouderVoldoet OrElse Not filtert OrElse pastWoorden(k)
                   Dim heeftKind As Boolean = False
                   For Each kind In k.Kinderen
                       ' Or rather than OrElse makes every child be visited, so each descendant's
                       ' IsOpen is set even after a match is found.
                       heeftKind = heeftKind Or past(kind, zelf)
                   Next
                   Dim zichtbaar As Boolean = If(filtert, zelf OrElse heeftKind, True)
                   ' While filtering, only branches with a visible descendant are expanded.
                   k.IsOpen = filtert AndAlso heeftKind

                   Return zichtbaar
               End Function
        ' Only roots that stay visible are listed.
        _wortels.Clear()
        For Each w In _knopen.Values.Where(Function(k) k.Ouder Is Nothing).OrderBy(Function(k) k.Code)
            If past(w, False) Then _wortels.Add(w)
        Next
        ' Without a search, expansion follows the check state: only nodes whose IsChecked is
        ' Nothing are opened.
        If Not filtert Then
            For Each k In _knopen.Values
                k.IsOpen = Not k.IsChecked.HasValue
            Next
        End If
    End Sub

    'De gekozen takken, de bovenliggende codes is een takje heel, de onderliggende
    'codes apart te kiezen
    Private Function GekozenCodes() As List(Of String)
        Dim gekozen As New List(Of String)()
        Dim doorlopen As Action(Of KboKnoop) = Nothing
        ' A checked node is reported as a whole and its children are not visited, so a fully
        ' checked branch yields one code. Unchecked or partly checked nodes pass the walk down to
        ' their children.
        doorlopen = Sub(k As KboKnoop)
                        If k.IsChecked = True Then
                            gekozen.Add(k.Code)
                            Return
                        End If
                        For Each kind In k.Kinderen
                            doorlopen(kind)
                        Next
                    End Sub
        ' Roots are walked in code order, so the result order is stable and can be compared with
        ' SequenceEqual in Gekozen.
        For Each w In _knopen.Values.Where(Function(k) k.Ouder Is Nothing).OrderBy(Function(k) k.Code)
            doorlopen(w)
        Next
        Return gekozen
    End Function

    Private Sub ZetKeuze(codes As IEnumerable(Of String))
        ' All roots are first given ZetOmlaag(False), including those hidden by the current
        ' search, so no earlier choice remains.
        For Each w In _knopen.Values.Where(Function(k) k.Ouder Is Nothing)
            w.ZetOmlaag(False)
        Next
        For Each c In codes
            Dim knoop As KboKnoop = Nothing
            ' Codes not in the tree are skipped. For known codes, the parent is recalculated after
            ' the node changes.
            If _knopen.TryGetValue(c, knoop) Then
                knoop.ZetOmlaag(True)
                If knoop.Ouder IsNot Nothing Then knoop.Ouder.Herbereken()
            End If
        Next
        ' Refiltering after the change keeps IsOpen in line with the new check states.
        FilterBoom()
        ToonGekozen()
    End Sub

    Private Sub ToonGekozen()
        Dim gekozen As List(Of String) = GekozenCodes()
        ' At most twelve codes are listed; with 15 chosen, the text shows the first twelve
        ' followed by en 3 meer.
        _gekozenTekst.Text = If(gekozen.Count = 0,
            VertaalFuncties.Vt("Nog niets gekozen: vink hierboven een of meer activiteiten aan."),
            VertaalFuncties.VtF($"Gekozen: {String.Join(", ", gekozen.Take(12))}") &
            If(gekozen.Count > 12, VertaalFuncties.VtF($" en {gekozen.Count - 12} meer"), ""))
    End Sub

    Private Sub KnoopGewijzigd(sender As Object, e As EventArgs)
        ' Every node change reaches this shared handler; while loading, nothing is recalculated.
        If Not _bezigMetLaden Then Gekozen()
    End Sub

    Private Sub Gekozen()
        ToonGekozen()
        LijstOpnieuw()
        Dim keuze As List(Of String) = GekozenCodes()
        ' The same selection is applied again through ZetKeuze after the current event has
        ' finished on the UI thread. This recalculates parents and refilters the tree once the
        ' check changes have settled.
        Dispatcher.UIThread.Post(Sub()
                                     'De keuze kan in de tussentijd veranderd zijn: enkel de actuele nazien
                                     If keuze.SequenceEqual(GekozenCodes()) Then ZetKeuze(keuze)
                                 End Sub)
    End Sub

    Private Sub FilterGewijzigd()
        If Not _bezigMetLaden AndAlso _nace.Count <> 0 Then
            ' Stopping before starting restarts the interval, so rapid changes lead to one recount
            ' after the last one. LijstOpnieuw restarts the list timer the same way.
            _tellingenKlok.Stop() : _tellingenKlok.Start()
            LijstOpnieuw()
        End If
    End Sub

    Private Sub LijstOpnieuw()
        If Not _bezigMetLaden AndAlso _nace.Count <> 0 Then
            _lijstKlok.Stop() : _lijstKlok.Start()
        End If
    End Sub

    Private Sub ZetPeriode(soort As String, Optional herlaad As Boolean = True)
        Dim vandaag As Date = Date.Today
        Dim van As Date? = Nothing
        Select Case soort
            Case "week"
                ' DayOfWeek numbers Sunday as 0, so the offset gives the days since Monday:
                ' Wednesday (3) gives (3+6) Mod 7 = 2, and Sunday gives 6.
                van = vandaag.AddDays(-((CInt(vandaag.DayOfWeek) + 6) Mod 7))
            Case "maand"
                van = New Date(vandaag.Year, vandaag.Month, 1)
            Case "3m"
                ' AddMonths clamps to the month's last day, so 31 May gives the end of February.
                van = vandaag.AddMonths(-3)
            Case "jaar"
                van = New Date(vandaag.Year, 1, 1)
            Case "12m"
                van = vandaag.AddMonths(-12)
        End Select
        ' Any other key leaves van as Nothing, which clears both dates. The flag is set while the
        ' pickers change so their change events do not reload. Its previous value is restored
        ' rather than reset to False, so an outer load stays marked.
        Dim wasBezig As Boolean = _bezigMetLaden
        _bezigMetLaden = True
        _van.SelectedDate = van
        _tot.SelectedDate = If(van.HasValue, vandaag, CType(Nothing, Date?))
        _bezigMetLaden = wasBezig
        If herlaad Then FilterGewijzigd()
    End Sub

    Private Function Filter() As KboFilter
        ' Province index 0 means no province; higher indexes map one lower into
        ' KboProvincies.Namen. A follow-up SelectedIndex of -1 is treated as the first key.
        Return New KboFilter() With {
            .Codes = GekozenCodes(),
            .EnkelHoofd = _enkelHoofd.IsChecked.GetValueOrDefault(),
            .Van = _van.SelectedDate,
            .Tot = _tot.SelectedDate,
            .Regio = If(_regio.Text, ""),
            .Provincie = If(_provincie.SelectedIndex > 0, KboProvincies.Namen(_provincie.SelectedIndex - 1), ""),
            .Zoek = If(_zoek.Text, ""),
            .EnkelRechtspersonen = _rechtspersonen.IsChecked.GetValueOrDefault(),
            .EnkelNieuw = _nieuw.IsChecked.GetValueOrDefault(),
            .Taal = _taal,
            .Maximum = Maximum,
            .Opvolging = OpvolgingSleutels(Math.Max(0, _opvolging.SelectedIndex))}
    End Function

    Private Function Omschrijving(code As String) As String
        Dim tekst As String = Nothing
        ' Unknown codes give an empty description instead of Nothing.
        Return If(_nace.TryGetValue(code, tekst), tekst, "")
    End Function

    Private Shared Function KboAdres(r As KboOnderneming) As String
        ' The id is padded to ten digits, so 123456789 becomes 0123456789.
        Return "https://kbopub.economie.fgov.be/kbopub/toonondernemingps.html?ondernemingsnummer=" & r.Id.ToString("0000000000", Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Sub ZoekOpInternet()
        Dim rij As KboOnderneming = TryCast(_grid.SelectedItem, KboOnderneming)
        If rij IsNot Nothing Then
            ' Name and municipality are joined and escaped as one search query; a missing
            ' municipality leaves no trailing space.
            Dim zoek = (rij.Naam & " " & rij.Gemeente).Trim()
            ContactLinks.Open("https://www.google.com/search?q=" & Uri.EscapeDataString(zoek))
        End If
    End Sub

    Private Sub OpenCompanyweb()
        Dim rij As KboOnderneming = TryCast(_grid.SelectedItem, KboOnderneming)
        If rij IsNot Nothing Then
            ' Language 1 chooses the French path and any other value the Dutch one; the id uses
            ' the same ten-digit padding as KboAdres.
            ContactLinks.Open("https://www.companyweb.be/" & If(_taal = 1, "fr", "nl") & "/" & rij.Id.ToString("0000000000", Globalization.CultureInfo.InvariantCulture))
        End If
    End Sub

    Private Sub Open()
        Dim rij As KboOnderneming = TryCast(_grid.SelectedItem, KboOnderneming)
        If rij IsNot Nothing Then
            ' A row already linked to a relation opens that relation's fiche with a way back to
            ' this view. Other rows open the public register page.
            If rij.RelatieId > 0 Then
                _services.GaMetTerug(Function() New RelatieFicheView(_services, rij.RelatieId), Me)
            Else
                ContactLinks.Open(KboAdres(rij))
            End If
        End If
    End Sub

    Private Function NieuweGekozen() As List(Of KboOnderneming)
        ' Only selected rows without a relation (RelatieId 0) count as new.
        Return _grid.SelectedItems.OfType(Of KboOnderneming)().Where(Function(o) o.RelatieId = 0).ToList()
    End Function

    Public Sub ToonOpvolging(soort As String)
        ' An unknown key leaves the current selection unchanged.
        Dim i As Integer = OpvolgingSleutels.IndexOf(soort)
        If i >= 0 Then _opvolging.SelectedIndex = i
    End Sub

    Private Function TelefoonKolom() As DataGridTemplateColumn
        Dim kol As New DataGridTemplateColumn() With {
            .Header = "Telefoon",
            .Width = New DataGridLength(140),
            .IsReadOnly = True}
        ' The Meting tag gives the raw phone text of a row, or Nothing for other objects.
        kol.Tag = New Kolom.Meting() With {
            .Tekst = Function(x As Object) If(TypeOf x Is KboOnderneming, DirectCast(x, KboOnderneming).Telefoon, Nothing)}
        kol.CellTemplate = New FuncDataTemplate(Of KboOnderneming)(
            Function(r As KboOnderneming, ns As INameScope) As Control
                Dim inhoud As Control
                ' Rows whose number ContactLinks.Telnr reduces to empty get an empty text block
                ' instead of a call button.
                If r Is Nothing OrElse ContactLinks.Telnr(r.Telefoon) = "" Then
                    inhoud = New TextBlock()
                Else
                    Dim knop As New Button() With {
                        .Content = r.Telefoon,
                        .Padding = New Thickness(6, 2),
                        .Margin = New Thickness(4, 2),
                        .HorizontalAlignment = HorizontalAlignment.Left,
                        .VerticalAlignment = VerticalAlignment.Center}
                    knop.Classes.Add("Ghost")
                    ToolTip.SetTip(knop, VertaalFuncties.Vt("Bellen (Teams) en meteen het gesprek noteren"))
                    ' Each button captures its own row r, so a click calls BelAsync for that
                    ' company.
                    AddHandler knop.Click, Async Sub(s, e) Await BelAsync(r)
                    inhoud = knop
                End If
                Return inhoud
            End Function, False)
        Return kol
    End Function

    Private Shared Function VolgendeWerkdag(d As Date) As Date
        ' Starts from the next day and skips weekends: a Friday or Saturday gives the following
        ' Monday.
        Dim dag As Date = d.AddDays(1)
        While dag.DayOfWeek = DayOfWeek.Saturday OrElse dag.DayOfWeek = DayOfWeek.Sunday
            dag = dag.AddDays(1)
        End While
        Return dag
    End Function

    Private Sub ClearRootChecks(s As Object, e As RoutedEventArgs)
        ' The visible roots are combined with all roots, so roots hidden by the current search are
        ' cleared too; a root in both lists is cleared twice.
        For Each w In _wortels.ToList().Concat(_knopen.Values.Where(Function(k) k.Ouder Is Nothing))
            w.ZetOmlaag(False)
        Next
        Gekozen()
    End Sub

    Private Sub OnPeriodButtonClick(s As Object, e As RoutedEventArgs)
        ' The button's Tag holds the period key handled by ZetPeriode.
        ZetPeriode(CStr(DirectCast(s, Button).Tag))
    End Sub

    Private Sub SetRowActivityTip(o As Object, e As DataGridRowEventArgs)
        Dim rij As KboOnderneming = TryCast(e.Row.DataContext, KboOnderneming)
        If rij IsNot Nothing Then
            ' Activity codes are split on comma plus space. Each line pairs a code with its
            ' description, which is empty for unknown codes.
            Dim regels = rij.Activiteiten.Split(", ", StringSplitOptions.RemoveEmptyEntries).Select(Function(c) c & "  " & Omschrijving(c))
            ToolTip.SetTip(e.Row, String.Join(vbLf, New String() {rij.Naam & " (" & rij.Nummer & ")", VertaalFuncties.Vt("Activiteiten:")}.Concat(regels)))
        End If
    End Sub

    Private Sub OnRowTapped(s As Object, e As TappedEventArgs)
        Open()
    End Sub

    Private Sub OnOpenClicked(s As Object, e As RoutedEventArgs)
        Open()
    End Sub

    Private Sub OnKboAddressClick(s As Object, e As RoutedEventArgs)
        Dim rij As KboOnderneming = TryCast(_grid.SelectedItem, KboOnderneming)
        If rij IsNot Nothing Then
            ContactLinks.Open(KboAdres(rij))
        End If
    End Sub

    Private Sub OnWebsiteClick(s As Object, e As RoutedEventArgs)
        Dim rij As KboOnderneming = TryCast(_grid.SelectedItem, KboOnderneming)
        If rij IsNot Nothing AndAlso rij.Website <> "" Then
            ContactLinks.Open(If(rij.Website.StartsWith("http", StringComparison.OrdinalIgnoreCase), rij.Website, "https://" & rij.Website))
        End If
    End Sub

    Private Sub OnSearchWebClick(s As Object, e As RoutedEventArgs)
        ZoekOpInternet()
    End Sub

    Private Sub OnCompanywebClick(s As Object, e As RoutedEventArgs)
        OpenCompanyweb()
    End Sub

    Private Sub OnGridSelectionChanged(s As Object, e As SelectionChangedEventArgs)
        ' Adding prospects needs the relations permission and at least one selected row without a
        ' relation.
        _prospect.IsEnabled = _magRelaties AndAlso NieuweGekozen().Count > 0
        _zoekWeb.IsEnabled = _grid.SelectedItem IsNot Nothing
        _companyweb.IsEnabled = _grid.SelectedItem IsNot Nothing
    End Sub

    Private Sub OnSearchWebToolClick(s As Object, e As RoutedEventArgs)
        ZoekOpInternet()
    End Sub

    Private Sub OnCompanywebToolClick(s As Object, e As RoutedEventArgs)
        OpenCompanyweb()
    End Sub

    Private Sub OnDetachedFromVisualTree(s As Object, e As VisualTreeAttachmentEventArgs)
        ' Gewijzigd is a Shared event, so without this removal a detached view would keep
        ' receiving node changes and stay referenced.
        RemoveHandler KboKnoop.Gewijzigd, AddressOf KnoopGewijzigd
    End Sub

    Private Sub OnFilterButtonClick(s As Object, e As RoutedEventArgs)
        FilterGewijzigd()
    End Sub

    Private Sub OnFilterToggleChanged(s As Object, e As RoutedEventArgs)
        FilterGewijzigd()
    End Sub

    Private Sub OnFilterCheckChanged(s As Object, e As RoutedEventArgs)
        FilterGewijzigd()
    End Sub

    Private Sub OnListRefreshRequested(s As Object, e As SelectionChangedEventArgs)
        LijstOpnieuw()
    End Sub

    Private Sub OnComboFilterChanged(s As Object, e As SelectionChangedEventArgs)
        FilterGewijzigd()
    End Sub

    Private Sub OnComboSortChanged(s As Object, e As SelectionChangedEventArgs)
        FilterGewijzigd()
    End Sub

    Private Sub OnTextFilterChanged(s As Object, e As TextChangedEventArgs)
        FilterGewijzigd()
    End Sub

    Private Sub OnDropdownFilterChanged(s As Object, e As SelectionChangedEventArgs)
        FilterGewijzigd()
    End Sub

    Private Sub OnTextListRefresh(s As Object, e As TextChangedEventArgs)
        LijstOpnieuw()
    End Sub

    Private Sub OnSearchTextChanged(s As Object, e As TextChangedEventArgs)
        ' Restarting the timer on each keystroke delays the tree filter until typing pauses.
        _zoekKlok.Stop()
        _zoekKlok.Start()
    End Sub

    Private Sub OnSearchTimerTick(s As Object, e As EventArgs)
        ' Stopping the timer makes the tick fire once per pause.
        _zoekKlok.Stop()
        FilterBoom()
    End Sub

End Class
