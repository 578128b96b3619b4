' A screen that books stock items from a storage location onto a project, or back from the project
' into stock as a return. The constructor builds the layout and wires the events, then posts
' LaadAsync, which fills the technician list, locations and projects. Choosing a project sets
' _projectId and refreshes the grid of what is already on it. Items reach _items through search
' results (VoegToe) or, for returns, through the project grid (RetourKlaarzetten). BoekAsync
' confirms with the user, sends the lines with a positive quantity to the outgoing or return
' service call, then clears the lines and reloads the project grid.
Imports System.Threading
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Controls.Templates
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Aanmelding
Imports PrivoNix.Personeel
Imports PrivoNix.Voorraad

''' <summary>Materiaal naar een project: van de voorraad (magazijn of bestelwagen)
''' naar een projectcode. De voorraad gaat omlaag en de kost komt op het project,
''' met de verkoopprijs volgens het project.
''' Retour boekt het terug naar de voorraad, tegen dezelfde prijs.</summary>
Public Class ProjectMateriaalView
    Inherits UserControl

    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' FilterMode None with prefix length 0: the list is not filtered locally, because
    ''' ProjectGetypt replaces the items with server results on every change, and the dropdown can
    ''' open on empty text.
    ''' </summary>
    Private ReadOnly _project As New AutoCompleteBox With {.Watermark = Vt("Zoek een project (nummer, omschrijving of klant)…"),
        .MinimumPrefixLength = 0, .FilterMode = AutoCompleteFilterMode.None, .MinWidth = 420}
    ''' <summary>
    ''' Shows names only; the matching WerknemerKort list is kept in Tag, with the "(geen)"
    ''' placeholder at index 0, so SelectedIndex indexes both.
    ''' </summary>
    Private ReadOnly _medewerker As New ComboBox With {.MinWidth = 220}
    Private ReadOnly _retour As New CheckBox With {.Content = "Retour: van het project terug naar de voorraad", .VerticalAlignment = VerticalAlignment.Center}
    Private ReadOnly _zoek As New TextBox With {.Watermark = "Artikel zoeken in de voorraad (code, EAN of omschrijving)… Enter of dubbelklik voegt toe."}
    Private ReadOnly _gevonden As New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True, .SelectionMode = DataGridSelectionMode.Single, .MaxHeight = 220}
    ''' <summary>
    ''' The grid as a whole is editable, but the constructor makes every column except Aantal
    ''' read-only.
    ''' </summary>
    Private ReadOnly _lijnen As New DataGrid With {.AutoGenerateColumns = False, .SelectionMode = DataGridSelectionMode.Single, .IsReadOnly = False}
    Private ReadOnly _opProject As New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True, .SelectionMode = DataGridSelectionMode.Single}
    Private ReadOnly _opProjectTitel As TextBlock = Kaart.CreateTextBlock("Al op dit project", "SectionTitle")
    Private ReadOnly _voortgang As New Voortgangsbalk
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _boek As New Button With {.Content = "Boeken"}

    ''' <summary>
    ''' The single list behind the lines grid; the grid is bound to a copy, so ToonLijnen must run
    ''' after every change here.
    ''' </summary>
    Private ReadOnly _items As New List(Of Lijn)
    ''' <summary>
    ''' Empty means no project chosen; ToonOpProjectAsync and BoekAsync both stop on it.
    ''' </summary>
    Private _projectId As String = ""
    ''' <summary>
    ''' The last fetched projects; lookups match on Omschrijving, so with two equal descriptions the
    ''' first one wins.
    ''' </summary>
    Private _projecten As New List(Of (Nummer As String, Omschrijving As String))
    ''' <summary>
    ''' Loaded once in LaadAsync and only used to pick the target location of a staged return.
    ''' </summary>
    Private _locaties As New List(Of Voorraad.Locatie)
    ''' <summary>
    ''' Debounce for the stock search: each keystroke restarts it, so ZoekAsync runs 250 ms after
    ''' the last one.
    ''' </summary>
    Private ReadOnly _pauze As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(250)}

    Public Sub New(diensten As Diensten, Optional projectId As String = "")
        _diensten = diensten
        ' Nothing is turned into an empty string so later comparisons with "" work.
        _projectId = If(projectId, "")

        Dim hoofd As New StackPanel With {.Spacing = 4}
        hoofd.Children.Add(Kaart.CreateTextBlock("Materiaal naar project", "PageTitle"))
        Dim subtitel = Kaart.CreateTextBlock("Van de voorraad (magazijn of bestelwagen) naar een project: de voorraad gaat omlaag en de kost komt op het project, met de verkoopprijs volgens het project. Retour boekt het terug, tegen dezelfde prijs.", "PageSubtitle")
        subtitel.TextWrapping = TextWrapping.Wrap
        hoofd.Children.Add(subtitel)
        Dim terug As New Button With {.Content = "← Terug", .VerticalAlignment = VerticalAlignment.Top}
        terug.Classes.Add("Terug")
        ' The previous screen is taken once here; Back returns to it, or to the Voorraad module
        ' when there is none.
        Dim vorige = _diensten.NeemTerug()
        AddHandler terug.Click, Sub() If vorige IsNot Nothing Then _diensten.Ga(vorige) Else _diensten.ToonModule?.Invoke("Voorraad")
        Dim kop As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto"), .Margin = New Thickness(0, 0, 0, 12)}
        kop.Children.Add(hoofd)
        Grid.SetColumn(terug, 1) : kop.Children.Add(terug)

        Dim regel As New WrapPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 0, 0, 10)}
        For Each c In {Veld("Project", _project), Veld("Technieker (wie haalt het)", _medewerker), Veld(" ", _retour)}
            c.Margin = New Thickness(0, 0, 16, 0) : regel.Children.Add(c)
        Next

        ' Search results are VoorraadRij rows, so these bindings name VoorraadRij properties.
        _gevonden.Columns.Add(Kolom.Tekst("Artikel", "Code", 130, 0, Nothing)) : _gevonden.Columns.Add(Kolom.Lang("Omschrijving", "Omschrijving", 220, Nothing, 3, True)) : _gevonden.Columns.Add(Kolom.Tekst(Vt("Locatie", "voorraad"), "Locatie", 150, 0, Nothing)) : _gevonden.Columns.Add(Kolom.Tekst(Vt("Plaats", "voorraad"), "Plaats", 80, 0, Nothing)) : _gevonden.Columns.Add(Kolom.Rechts("Ligt er", "Aantal", "{0:#,##0.##}", 90, False)) : _gevonden.Columns.Add(Kolom.Tekst("Eenheid", "Eenheid", 80, 0, Nothing))
        ' Bound to Lijn properties: Waar and Beschikbaar are computed from the wrapped
        ' ProjectMateriaalLijn.
        _lijnen.Columns.Add(Kolom.Tekst("Artikel", "Code", 130, 0, Nothing)) : _lijnen.Columns.Add(Kolom.Lang("Omschrijving", "Omschrijving", 220, Nothing, 3, True)) : _lijnen.Columns.Add(Kolom.Tekst("Van / naar", "Waar", 180, 0, Nothing)) : _lijnen.Columns.Add(Kolom.Rechts("Ligt er", "Beschikbaar", "{0:#,##0.##}", 90, False))
        Dim aantal = Kolom.Bewerkbaar("Aantal", "Aantal", 100, True, 0)
        _lijnen.Columns.Add(aantal)
        ' Each button's handler captures the Lijn of its own row and removes that object from
        ' _items by reference.
        _lijnen.Columns.Add(New DataGridTemplateColumn With {.Header = "", .Width = New DataGridLength(46), .IsReadOnly = True,
            .CellTemplate = New FuncDataTemplate(Of Lijn)(Function(l, ns)
                                                              Dim knop As New Button With {.Content = Iconen.Maak("verwijder", 14, ""), .Padding = New Thickness(6, 4)}
                                                              knop.Classes.Add("Secondary")
                                                              ToolTip.SetTip(knop, "Lijn weghalen")
                                                              AddHandler knop.Click, Sub()
                                                                                      _items.Remove(l)
                                                                                      ToonLijnen()
                                                                                  End Sub
                                                              Return knop
                                                          End Function, False)})
        For Each c In _lijnen.Columns
            If c IsNot aantal Then c.IsReadOnly = True
        Next

        _opProject.Columns.Add(Kolom.Tekst("Artikel", "Code", 130, 0, Nothing)) : _opProject.Columns.Add(Kolom.Lang("Omschrijving", "Omschrijving", 220, Nothing, 3, True)) : _opProject.Columns.Add(Kolom.Rechts("Geleverd", "Geleverd", "{0:#,##0.##}", 90, False)) : _opProject.Columns.Add(Kolom.Rechts("Retour", "Retour", "{0:#,##0.##}", 80, False)) : _opProject.Columns.Add(Kolom.Rechts("Netto", "Netto", "{0:#,##0.##}", 80, False))
        ' The cost column only exists when cost prices are not hidden; ToonOpProjectAsync applies
        ' the same check to the cost total in the title.
        If Not _diensten.KostprijzenVerborgen Then _opProject.Columns.Add(Kolom.Rechts("Kost", "Kost", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 100, False))
        _opProject.Columns.Add(Kolom.Tekst("Laatst", "LaatsteDatum", 100, 0, "{0:dd/MM/yyyy}"))
        ToolTip.SetTip(_opProject, "Dubbelklik: dit artikel klaarzetten als retour.")

        ' Booking is allowed with write access to either of two permissions.
        _boek.Classes.Add("Primary") : _boek.IsEnabled = _diensten.Mag(55, Toegang.Schrijven) OrElse _diensten.Mag(54, Toegang.Schrijven)
        AddHandler _boek.Click, Async Sub(s, e) Await BoekAsync()
        Dim knoppen As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 8, 0, 0)}
        knoppen.Children.Add(_boek)
        Dim teBoekenTitel = Kaart.CreateTextBlock("Te boeken", "SectionTitle") : teBoekenTitel.Margin = New Thickness(0, 12, 0, 6)
        _opProjectTitel.Margin = New Thickness(0, 16, 0, 6)
        Dim inhoud As New StackPanel
        ' The order of this array is the top-to-bottom order on screen.
        For Each c In New Control() {kop, regel, _zoek, _gevonden, teBoekenTitel, _lijnen, knoppen, _voortgang, _melding, _opProjectTitel, _opProject}
            inhoud.Children.Add(c)
        Next
        _gevonden.Margin = New Thickness(0, 6, 0, 0) : _gevonden.IsVisible = False
        _lijnen.MinHeight = 120
        _opProject.MaxHeight = 260
        Content = New ScrollViewer With {.Content = inhoud, .Padding = New Thickness(0, 0, 14, 0)}

        AddHandler _project.TextChanged, Sub(s, e) ProjectGetypt()
        AddHandler _project.SelectionChanged, Async Sub(s, e) Await ProjectGekozenAsync()
        ' The timer is stopped first so each pause gives exactly one search.
        AddHandler _pauze.Tick, Async Sub(s, e)
                                    _pauze.Stop()
                                    Await ZoekAsync()
                                End Sub
        AddHandler _zoek.TextChanged, Sub(s, e)
                                          _pauze.Stop()
                                          _pauze.Start()
                                      End Sub
        AddHandler _zoek.KeyDown, Sub(s, e)
                                      ' Enter adds the highlighted result (VoegToe ignores
                                      ' Nothing); Down moves selection and focus into the results
                                      ' once there are any.
                                      If e.Key = Key.Enter Then e.Handled = True : VoegToe(TryCast(_gevonden.SelectedItem, VoorraadRij))
                                      If e.Key = Key.Down AndAlso _gevonden.ItemsSource IsNot Nothing Then _gevonden.SelectedIndex = 0 : _gevonden.Focus()
                                  End Sub
        EnterOpent.Aan(_gevonden)
        AddHandler _gevonden.DoubleTapped, Sub(s, e) VoegToe(TryCast(_gevonden.SelectedItem, VoorraadRij))
        AddHandler _gevonden.KeyDown, Sub(s, e)
                                          If e.Key = Key.Enter Then e.Handled = True : VoegToe(TryCast(_gevonden.SelectedItem, VoorraadRij))
                                      End Sub
        AddHandler _opProject.DoubleTapped, Sub(s, e) RetourKlaarzetten(TryCast(_opProject.SelectedItem, ProjectVoorraadRij))
        ' Changing direction clears the staged lines, since the same list means stock going out or
        ' coming back depending on the box.
        AddHandler _retour.IsCheckedChanged, Sub(s, e)
                                                 _items.Clear() : ToonLijnen()
                                                 _boek.Content = If(_retour.IsChecked.GetValueOrDefault(), "Retour boeken", "Boeken")
                                                 _melding.Text = If(_retour.IsChecked.GetValueOrDefault(), "Retour: dubbelklik onderaan een artikel van het project, of zoek het; het gaat naar de gekozen locatie.", "")
                                             End Sub

        ' Posting defers the async loading until after construction, on the UI thread.
        Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

#Region "Kopvelden"

    ''' <summary>
    ''' Places a label above the control in a small stack, used for the header fields.
    ''' </summary>
    Private Shared Function Veld(label As String, c As Control) As Control
        Dim s As New StackPanel With {.Spacing = 5}
        s.Children.Add(Kaart.CreateTextBlock(label, "FieldLabel")) : s.Children.Add(c)
        Return s
    End Function

#End Region

#Region "Lijnen"

    ''' <summary>
    ''' One staged line: the ProjectMateriaalLijn sent to the service plus the editable Aantal,
    ''' which is copied into Item.Aantal only at booking.
    ''' </summary>
    Public Class Lijn
        Public Property Item As ProjectMateriaalLijn
        Public Property Aantal As Double

        Public ReadOnly Property Code As String
            Get
                Return Item.Code
            End Get
        End Property

        Public ReadOnly Property Omschrijving As String
            Get
                Return Item.Omschrijving
            End Get
        End Property

        Public ReadOnly Property Waar As String
            Get
                ' Location plus place when a place exists, e.g. Locatie "A" and Plaats "3" give "A
                ' / 3"; an empty Plaats gives just "A".
                Return Item.Locatie & If(Item.Plaats <> "", " / " & Item.Plaats, "")
            End Get
        End Property

        Public ReadOnly Property Beschikbaar As Double
            Get
                Return Item.Beschikbaar
            End Get
        End Property
    End Class

    ''' <summary>Haal een VoorraadRij naar de lijnen, onder dezelfde plaats in dezelfde locatie</summary>
    Private Sub VoegToe(r As VoorraadRij)
        If r Is Nothing Then Exit Sub
        ' A line is identified by article, location and place together, so the same article from
        ' two places gives two lines.
        Dim bestaande = _items.FirstOrDefault(Function(l) l.Item.ArtId = r.ArtId AndAlso l.Item.LocatieId = r.LocatieId AndAlso l.Item.Plaats = r.Plaats)
        If bestaande IsNot Nothing Then
            ' Adding the same row again, e.g. scanning a code twice, gives one line with Aantal 2
            ' instead of a duplicate.
            bestaande.Aantal += 1
        Else
            ' ArtType 1 matches the only type ZoekAsync lets through; Beschikbaar is a snapshot of
            ' the stock quantity at the moment of adding.
            _items.Add(New Lijn With {.Aantal = 1, .Item = New ProjectMateriaalLijn With {.ArtId = r.ArtId, .ArtType = 1,
                .Code = r.Code, .Omschrijving = r.Omschrijving, .Eenheid = r.Eenheid,
                .LocatieId = r.LocatieId, .Locatie = r.Locatie, .Plaats = r.Plaats, .Beschikbaar = r.Aantal}})
        End If
        ' Emptying the search text restarts the debounce, and the next ZoekAsync with under two
        ' characters hides the results; focus returns for the next scan.
        ToonLijnen() : _zoek.Text = "" : _zoek.Focus()
    End Sub

    ''' <summary>Zet een artikel al op het project klaar als retour: alles, in de standaard locatie</summary>
    Private Sub RetourKlaarzetten(o As ProjectVoorraadRij)
        ' Only articles with a positive net quantity on the project can be returned.
        If o Is Nothing OrElse o.Netto <= 0 Then Exit Sub
        ' The change handler only runs when the value actually changes: if return mode was already
        ' on, the other staged return lines stay.
        _retour.IsChecked = True ' de regels worden gewist, dus eerst de richting
        ' Prefers the location marked as standard, else the first one; without any location
        ' nothing is staged.
        Dim loc = If(_locaties.FirstOrDefault(Function(l) l.IsStandaard), _locaties.FirstOrDefault)
        If loc Is Nothing Then Exit Sub
        ' Existing lines of this article are replaced, so double-clicking twice does not stage the
        ' return twice.
        _items.RemoveAll(Function(l) l.Item.ArtId = o.ArtId)
        ' The whole net quantity is staged, with no place and Beschikbaar left at its default;
        ' BoekAsync does not check stock for returns.
        _items.Add(New Lijn With {.Aantal = o.Netto, .Item = New ProjectMateriaalLijn With {
            .ArtId = o.ArtId, .ArtType = 1, .Code = o.Code, .Omschrijving = o.Omschrijving,
            .Eenheid = o.Eenheid, .LocatieId = loc.Id, .Locatie = loc.Naam}})
        ToonLijnen()
    End Sub

    Private Sub ToonLijnen()
        ' Clearing ItemsSource before assigning a fresh copy makes the grid show the current
        ' contents of _items.
        _lijnen.ItemsSource = Nothing : _lijnen.ItemsSource = _items.ToList()
    End Sub

#End Region

#Region "Laden, project kiezen, boeken"

    Private Async Function LaadAsync() As Task
        Try
            Dim werknemers = Await _diensten.Personeel.ZoekAsync("", WerknemerFilter.Actief)
            ' The placeholder is created with only a name, so choosing it books with that entry's
            ' default Id.
            Dim keuzes As New List(Of WerknemerKort) From {New WerknemerKort With {.Naam = "(geen)"}}
            keuzes.AddRange(werknemers)
            _medewerker.ItemsSource = keuzes.Select(Function(x) x.Naam).ToList()
            _medewerker.Tag = keuzes
            _medewerker.SelectedIndex = 0
            ' Locations are loaded before the project list so a return can be staged as soon as
            ' projects show.
            _locaties = Await _diensten.Voorraadbeheer.LocatiesAsync()
            _projecten = Await _diensten.VoorraadProject.ProjectenAsync("")
            _project.ItemsSource = _projecten.Select(Function(x) x.Omschrijving).ToList()
            If _projectId <> "" Then
                ' FirstOrDefault on a tuple list yields an empty tuple when not found, so
                ' Omschrijving is Nothing and the text falls back to the raw id.
                Dim p = (Await _diensten.VoorraadProject.ProjectenAsync(_projectId)).FirstOrDefault(Function(x) x.Nummer = _projectId)
                _project.Text = If(p.Omschrijving, _projectId)
                Await ToonOpProjectAsync()
            Else
                ' Without a preselected project the "already on project" section stays hidden
                ' until one is chosen.
                _opProjectTitel.IsVisible = False : _opProject.IsVisible = False
            End If
        Catch ex As Exception
            _melding.Text = Vt("Laden lukte niet: ") & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Errors are swallowed so a failing lookup while typing leaves the previous list in place.
    ''' </summary>
    Private Async Sub ProjectGetypt()
        Dim t = If(_project.Text, "")
        ' Text equal to a known description, as after a selection, is not searched again, so the
        ' list the user picked from stays.
        If _projecten.Any(Function(x) x.Omschrijving = t) Then Exit Sub
        Try
            _projecten = Await _diensten.VoorraadProject.ProjectenAsync(t)
            _project.ItemsSource = _projecten.Select(Function(x) x.Omschrijving).ToList()
        Catch
        End Try
    End Sub

    Private Async Function ProjectGekozenAsync() As Task
        Dim naam = TryCast(_project.SelectedItem, String)
        If naam Is Nothing Then Exit Function
        ' The description is mapped back to the project number; with no match Nummer is Nothing,
        ' which VB's = treats as equal to "".
        _projectId = _projecten.FirstOrDefault(Function(x) x.Omschrijving = naam).Nummer
        Try
            Await ToonOpProjectAsync()
        Catch ex As Exception
            _melding.Text = Vt("Laden lukte niet: ") & ex.Message
        End Try
    End Function

    ''' <summary>Wat er al op dit project ligt</summary>
    Private Async Function ToonOpProjectAsync() As Task
        If _projectId = "" Then Exit Function
        Dim r = Await _diensten.VoorraadProject.OpProjectAsync(_projectId)
        _opProject.ItemsSource = r
        ' Costs are summed over all rows and left out when cost prices are hidden.
        Dim kost As String = If(_diensten.KostprijzenVerborgen, "", ", " & Fmt.Euro(r.Sum(Function(o) o.Kost)))
        _opProjectTitel.Text = VtF($"Al van de voorraad naar project {_projectId} ({r.Count} artikels{kost}) — dubbelklik voor een retour")
        ' The title shows even for a project with nothing on it; the grid only when there are
        ' rows.
        _opProjectTitel.IsVisible = True : _opProject.IsVisible = r.Count > 0
    End Function

    ''' <summary>Zoeken in de voorraad</summary>
    Private Async Function ZoekAsync() As Task
        Dim t = If(_zoek.Text, "").Trim()
        ' Fewer than two characters after trimming clears and hides the results without calling
        ' the service.
        If t.Length < 2 Then _gevonden.ItemsSource = Nothing : _gevonden.IsVisible = False : Exit Function
        Try
            Dim r = Await _diensten.Voorraadbeheer.ZoekAsync(t, VoorraadFilter.Alle, 0, 40, CancellationToken.None)
            ' Only rows of ArtType 1 are offered, matching the type that VoegToe and
            ' RetourKlaarzetten set on new lines.
            _gevonden.ItemsSource = r.Where(Function(x) x.ArtType = 1).ToList()
            _gevonden.IsVisible = True
        Catch ex As Exception
            _melding.Text = Vt("Zoeken lukte niet: ") & ex.Message
        End Try
    End Function

    Private Async Function BoekAsync() As Task
        ' Commits a cell still being edited so the typed Aantal is included.
        _lijnen.CommitEdit()
        Dim retour = _retour.IsChecked.GetValueOrDefault()
        If _projectId = "" Then _melding.Text = "Kies eerst het project." : Exit Function
        ' Lines with zero or negative quantity are skipped, not removed, and stay on screen
        ' afterwards.
        Dim teBoeken = _items.Where(Function(l) l.Aantal > 0).ToList()
        If teBoeken.Count = 0 Then _melding.Text = "Voeg eerst artikels toe met een aantal." : Exit Function
        ' Shortage is only checked for outgoing bookings; the 0.0001 margin absorbs floating-point
        ' noise, e.g. booking 5 against 4.99995 is not flagged, against 4.9 it is.
        Dim tekort = teBoeken.Where(Function(l) Not retour AndAlso l.Aantal > l.Beschikbaar + 0.0001).ToList()
        Dim uitleg = String.Concat(If(retour, VtF($"{teBoeken.Count} artikel(s) van project {_projectId} terug naar de voorraad."), VtF($"{teBoeken.Count} artikel(s) van de voorraad naar project {_projectId}.")),
                             If(tekort.Count > 0, VtF($" Let op: bij {tekort.Count} artikel(s) ligt er minder dan je boekt (de voorraad wordt negatief, zoals TALTENIX toelaat)."), ""))
        Dim keuze = Await Dialoog.VraagAsync(Me, If(retour, "Retour boeken?", "Naar het project boeken?"), uitleg, {"Annuleren", If(retour, "Retour boeken", "Boeken")})
        ' Index 1 is the confirm button; cancelling or closing the dialog books nothing.
        If keuze <> 1 Then Exit Function
        Dim medewerkers = TryCast(_medewerker.Tag, List(Of WerknemerKort))
        ' Maps the combo index back to the employee list in Tag; no list or no selection gives 0.
        Dim werknemerId As Integer = If(medewerkers Is Nothing OrElse _medewerker.SelectedIndex < 0, 0, medewerkers(_medewerker.SelectedIndex).Id)
        ' Edited quantities are written into the items only now, right before they are sent.
        For Each l In teBoeken
            l.Item.Aantal = l.Aantal
        Next
        ' Disabled during the call against a second click; the Finally block enables it again on
        ' every path.
        _boek.IsEnabled = False
        Try
            Dim fout As String
            If retour Then
                fout = Await _diensten.VoorraadProject.RetourAsync(_projectId, werknemerId, teBoeken.Select(Function(l) l.Item))
            Else
                fout = Await _diensten.VoorraadProject.NaarProjectAsync(_projectId, werknemerId, teBoeken.Select(Function(l) l.Item))
            End If
            ' A non-empty string is the service's refusal; the lines are kept so the user can
            ' adjust and retry.
            If fout <> "" Then _voortgang.Fout("Niet geboekt.", fout) : Exit Function
            _voortgang.Klaar(If(retour, VtF($"{teBoeken.Count} artikel(s) terug in de voorraad geboekt."), VtF($"{teBoeken.Count} artikel(s) op project {_projectId} geboekt.")), If(retour, "De kost op het project is met dezelfde prijs verminderd.", "De kost staat op het project (projectanalyse, Kosten)."))
            ' After success the lines are cleared and the project grid reloaded so the new totals
            ' show.
            _items.Clear() : ToonLijnen()
            Await ToonOpProjectAsync()
        Catch ex As Exception
            _voortgang.Fout("Boeken lukte niet.", ex.Message)
        Finally
            _boek.IsEnabled = True
        End Try
    End Function

#End Region

End Class
