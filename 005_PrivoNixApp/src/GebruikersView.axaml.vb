' Lists users and groups and edits one at a time; without management rights it shows and edits
' only the signed-in user's own record. The constructor builds the header, the optional create
' buttons and either a filtered list with a detail card or a single card, then posts LaadAsync to
' the UI thread. LaadAsync fills the list, VulLijst filters it and selects a row, and the
' selection runs ToonAsync, which builds the data tab with GegevensAsync and, for managers, a
' rights tab. Save handlers write through the user service and end in NaBewarenAsync, which
' reloads and waits for the redisplay before reporting. Shared state: _tab keeps the chosen tab
' across redisplays, _kiesNaFilter carries a pending selection through a filter change, and the
' single _melding line moves into each new detail card.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media

''' <summary>
''' Gebruikers en rechten van TALTENIX (Menubeheer), in de ERP: per gebruiker
''' zijn rechten per scherm (zoals in TALTENIX), lidmaatschap van groepen, en de
''' ERP-eigen standaardinstellingen (Gebruikers.Voorkeuren). Links de lijst,
''' rechts de fiche; wijzigen alleen wie Menubeheer/Rechten mag (scherm 23).
''' </summary>
Public Class GebruikersView
    Inherits UserControl

    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Set once in the constructor from the read check on 23; it fixes the layout for the whole
    ''' life of the view and is never re-evaluated.
    ''' </summary>
    Private ReadOnly _magBeheren As Boolean

    ''' <summary>
    ''' Read-only, single selection and no sorting, so rows keep the order returned by LijstAsync.
    ''' </summary>
    Private ReadOnly _lijst As New DataGrid With {
        .AutoGenerateColumns = False, .SelectionMode = DataGridSelectionMode.Single,
        .IsReadOnly = True, .CanUserSortColumns = False}
    ''' <summary>
    ''' The indices are matched in VulLijst: 0 shows users only, 1 groups only, 2 everything.
    ''' </summary>
    Private ReadOnly _filter As New ComboBox With {.ItemsSource = New String() {"Gebruikers", "Groepen", "Alles"}, .SelectedIndex = 0, .Width = 140}
    ''' <summary>
    ''' Its content is replaced as a whole on every display, by the tabs, the data panel or an error
    ''' text.
    ''' </summary>
    Private ReadOnly _fiche As New ContentControl
    ''' <summary>
    ''' One status line for the whole view; each new detail card takes it over through Kaart.Detach,
    ''' and GegevensAsync clears its text every time a card is built.
    ''' </summary>
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")

    ''' <summary>
    ''' Loaded lazily by the first LaadAsync and then reused; GegevensAsync adds its items to the
    ''' employee picker, so a record must not be shown before LaadAsync has filled it.
    ''' </summary>
    Private _werknemers As List(Of Relaties.Keuze)
    ''' <summary>
    ''' Starts empty, so filtering and group checkboxes work on an empty list until the first load;
    ''' non-managers never fill it.
    ''' </summary>
    Private _alle As List(Of Gebruikers.GebruikerKort) = New List(Of Gebruikers.GebruikerKort)
    ''' <summary>
    ''' Index of the last chosen tab, restored in ToonAsync so that moving to another user keeps you
    ''' on the same tab.
    ''' </summary>
    Private _tab As Integer
    ''' <summary>
    ''' The display task started by the latest list selection; NaBewarenAsync awaits it so its
    ''' message is written after the card is rebuilt.
    ''' </summary>
    Private _tonen As Task
    ''' <summary>
    ''' Id that VulLijst still has to select after it forced the filter to Alles; the filter handler
    ''' consumes and clears it.
    ''' </summary>
    Private _kiesNaFilter As Integer?

    Public Sub New(diensten As Diensten)
        _diensten = diensten
        ' Management layout needs only the read level on 23; creating, changing and deleting are
        ' checked separately with higher levels.
        _magBeheren = diensten.Mag(23, Aanmelding.Toegang.Lezen)

        Dim kopBlok As New StackPanel With {.Spacing = 4}
        kopBlok.Children.Add(Kaart.CreateTextBlock(If(_magBeheren, "Gebruikers en rechten", "Mijn instellingen"), "PageTitle"))
        Dim inleiding = Kaart.CreateTextBlock(If(_magBeheren,
            "De gebruikers en groepen van TALTENIX, wat ze mogen per scherm, en wat de ERP per gebruiker standaard invult. Wat je hier wijzigt, geldt ook in TALTENIX.",
            "Wat de ERP voor jou standaard invult."), "PageSubtitle")
        inleiding.TextWrapping = TextWrapping.Wrap
        kopBlok.Children.Add(inleiding)
        ' The signed-in user is reached null-safely here, so a missing session or licence just
        ' hides the licence line.
        Dim lic = diensten.Gebruiker?.Licentie
        If _magBeheren AndAlso lic IsNot Nothing AndAlso
           (lic.Modules.Count > 0 OrElse lic.Ontbrekend.Count > 0) Then
            ' Capitalises the first letter and lowercases the rest, e.g. "PROJECTEN" becomes
            ' "Projecten"; strings shorter than two characters are returned unchanged.
            Dim beginhoofd = Function(s As String) If(s.Length < 2, s, s.Substring(0, 1).ToUpperInvariant() & s.Substring(1).ToLowerInvariant())
            ' Builds one line: the licence name only when non-empty, the user count only when
            ' above zero, the modules sorted by key, and the missing modules only when there are
            ' any.
            Dim bev = Kaart.CreateTextBlock(VertaalFuncties.Vt("Licentie") & If(lic.Naam = "", "", " " & lic.Naam) _
                & If(lic.AantalGebruikers > 0, VertaalFuncties.VtF($" · {lic.AantalGebruikers} gebruikers"), "") _
                & VertaalFuncties.VtF($" · modules: {String.Join(", ", lic.Modules.OrderBy(Function(m) m.Key).Select(Function(m) beginhoofd(m.Value)))}") _
                & If(lic.Ontbrekend.Count > 0, VertaalFuncties.VtF($" · niet in de licentie, dus ook niet in de ERP: {String.Join(", ", lic.Ontbrekend.OrderBy(Function(m) m.Key).Select(Function(m) beginhoofd(m.Value)))}"), ""), "Muted")
            bev.TextWrapping = TextWrapping.Wrap
            kopBlok.Children.Add(bev)
        End If

        ' The buttons dock right and the header, added last, fills the remaining width as the
        ' DockPanel's last child.
        Dim werk As New DockPanel With {.Margin = New Thickness(0, 0, 0, 14)}
        If _magBeheren AndAlso diensten.Mag(23, Aanmelding.Toegang.Toevoegen) Then
            Dim knoppen As New StackPanel With {
                .Orientation = Orientation.Horizontal,
                .Spacing = 8,
                .VerticalAlignment = VerticalAlignment.Top}
            Dim groep As New Button With {.Content = "+ Nieuwe groep"}
            groep.Classes.Add("Secondary")
            ' A zero second argument tells NieuwAsync there is no record to copy from.
            AddHandler groep.Click, Async Sub(s, e) Await NieuwAsync(True, 0)
            Dim gebr As New Button With {.Content = "+ Nieuwe gebruiker"}
            gebr.Classes.Add("Primary")
            gebr.Classes.Add("Nieuw")
            AddHandler gebr.Click, Async Sub(s, e) Await NieuwAsync(False, 0)
            knoppen.Children.Add(groep)
            knoppen.Children.Add(gebr)
            DockPanel.SetDock(knoppen, Dock.Right)
            werk.Children.Add(knoppen)
        End If
        werk.Children.Add(kopBlok)

        ' Row 0 sizes to the header; row 1 takes all remaining height for the list or the card.
        Dim bodem As New Grid With {.RowDefinitions = New RowDefinitions("Auto,*")}
        bodem.Children.Add(werk)

        If _magBeheren Then
            _lijst.Columns.Add(Kolom.Lang("Naam", "Naam", 170, Nothing, 2, True))
            ' For groups this column shows the member count text that LaadAsync writes into Login.
            _lijst.Columns.Add(Kolom.Tekst("Login of leden", "Login", 110, 0, Nothing))
            ' The checks run in order, so a group always shows "Groep" and an inactive
            ' administrator shows "Niet actief" rather than "Administrator".
            _lijst.Columns.Add(Kolom.Badge(Of Gebruikers.GebruikerKort)("",
                Function(k) If(k.IsGroep, "Groep", If(Not k.Actief, "Niet actief", If(k.Administrator, "Administrator", ""))), 120))
            ' A null selection, as when the items source is replaced, is ignored; the task is
            ' stored before it is awaited so NaBewarenAsync can wait for the same display.
            AddHandler _lijst.SelectionChanged, Async Sub(s, e)
                                                    Dim r = TryCast(_lijst.SelectedItem, Gebruikers.GebruikerKort)
                                                    If r Is Nothing Then Exit Sub
                                                    _tonen = ToonVeiligAsync(r.Id)
                                                    Await _tonen
                                                End Sub
            AddHandler _filter.SelectionChanged, Sub(s, e)
                                                     ' A pending id from a forced filter change wins over
                                                     ' the current selection, and it is cleared before
                                                     ' VulLijst so it cannot be reused on a later manual
                                                     ' filter change.
                                                     Dim id = If(_kiesNaFilter, TryCast(_lijst.SelectedItem, Gebruikers.GebruikerKort)?.Id)
                                                     _kiesNaFilter = Nothing
                                                     VulLijst(id)
                                                 End Sub
            ' links: filter + lijst
            Dim links As New DockPanel
            Dim rij As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8, .Margin = New Thickness(0, 0, 0, 8)}
            rij.Children.Add(_filter)
            DockPanel.SetDock(rij, Dock.Top)
            links.Children.Add(rij)
            links.Children.Add(_lijst)
            ' rechts: fiche, met eigen (binnen)scroll
            Dim rand As New Border With {.Child = New ScrollViewer With {.Content = _fiche}, .Margin = New Thickness(14, 0, 0, 0)}
            rand.Classes.Add("Card")
            ' The list gets five parts of the width and the card seven.
            Dim raster As New Grid With {.ColumnDefinitions = New ColumnDefinitions("5*,7*")}
            raster.Children.Add(links)
            Grid.SetColumn(rand, 1)
            raster.Children.Add(rand)
            Grid.SetRow(raster, 1)
            bodem.Children.Add(raster)
        Else
            ' geen beheerrechten: enkel de eigen instellingen
            Dim rand As New Border With {.Child = New ScrollViewer With {.Content = _fiche}, .MaxWidth = 720, .HorizontalAlignment = HorizontalAlignment.Left}
            rand.Classes.Add("Card")
            Grid.SetRow(rand, 1)
            bodem.Children.Add(rand)
        End If

        Content = bodem

        ' Loading is posted to run after the constructor returns; LaadAsync catches its own
        ' exceptions, which matters because an Async Sub cannot pass them to a caller.
        Avalonia.Threading.Dispatcher.UIThread.Post(
            Async Sub() Await LaadAsync())
    End Sub

#Region "Lijst"
    Private Sub VulLijst(kies As Integer?)
        Dim soort = _filter.SelectedIndex
        ' VB evaluates the comparisons left to right as (soort = 1) = x.IsGroep: index 0 gives
        ' False = IsGroep and keeps users, index 1 gives True = IsGroep and keeps groups, index 2
        ' short-circuits to all rows.
        Dim lijst = _alle.Where(Function(x) soort = 2 OrElse soort = 1 = x.IsGroep).ToList()
        ' staat de te kiezen gebruiker niet in dit filter, dan naar Alles (dat vult de lijst opnieuw)
        If kies.HasValue AndAlso Not lijst.Any(Function(x) x.Id = kies.Value) AndAlso _alle.Any(Function(x) x.Id = kies.Value) Then
            _kiesNaFilter = kies
            _filter.SelectedIndex = 2
            Exit Sub
        End If
        _lijst.ItemsSource = lijst
        ' Selects the wanted row, otherwise the first row, or nothing for an empty list; setting
        ' it raises SelectionChanged, which shows the record.
        _lijst.SelectedItem = If(lijst.FirstOrDefault(Function(x) kies.HasValue AndAlso x.Id = kies.Value), lijst.FirstOrDefault())
    End Sub
#End Region

#Region "Laden en tonen"
    ''' <summary>
    ''' Without an id the signed-in user is selected afterwards.
    ''' </summary>
    Private Async Function LaadAsync(Optional kies As Integer? = Nothing) As Task
        Try
            If _werknemers Is Nothing Then _werknemers = Await _diensten.Gebruikers.WerknemersAsync()
            ' Reads the signed-in user directly, so a session is required here.
            Dim ik = _diensten.Gebruiker.Id
            If _magBeheren Then
                _alle = Await _diensten.Gebruikers.LijstAsync(True)
                ' Group rows reuse Login as display text for the member count: 1 gives "1 lid", 3
                ' gives "3 leden", 0 gives "0 leden".
                For Each g In _alle.Where(Function(x) x.IsGroep)
                    g.Login = If(g.Leden = 1, "1 lid", VertaalFuncties.VtF($"{g.Leden} leden"))
                Next
                VulLijst(If(kies, ik))
            Else
                ' Non-managers have no list, so their own record is shown directly.
                Await ToonAsync(ik)
            End If
        Catch ex As Exception
            _fiche.Content = Kaart.CreateTextBlock(VertaalFuncties.Vt("Laden lukte niet: ") & ex.Message, "Muted")
        End Try
    End Function

    ''' <summary>
    ''' Wraps ToonAsync for the selection handler, so display errors are shown in the card and never
    ''' escape the Async Sub.
    ''' </summary>
    Private Async Function ToonVeiligAsync(id As Integer) As Task
        Try
            Await ToonAsync(id)
        Catch ex As Exception
            _fiche.Content = Kaart.CreateTextBlock(VertaalFuncties.Vt("Laden lukte niet: ") & ex.Message, "Muted")
        End Try
    End Function

    Private Async Function ToonAsync(id As Integer) As Task
        Dim f = Await _diensten.Gebruikers.HaalAsync(id)
        ' A record that no longer exists gives a message instead of an empty card.
        If f Is Nothing Then
            _fiche.Content = Kaart.CreateTextBlock("Deze gebruiker bestaat niet (meer).", "Muted")
            Exit Function
        End If
        Dim gegevens = Await GegevensAsync(f)
        If Not _magBeheren Then
            _fiche.Content = gegevens
            Exit Function
        End If
        ' standaardinstellingen (het saaie, altijd zichtbaar) op Gegevens,
        ' de rest per tabblad, zoals in TALTENIX
        Dim tabs As New TabControl
        tabs.Items.Add(New TabItem With {.Header = "Gegevens", .FontSize = 14, .Content = gegevens})
        ' The administrator flag is passed only for users; the rights panel also receives the
        ' group ids and the full list.
        tabs.Items.Add(New TabItem With {.Header = "Rechten", .FontSize = 14, .Content = New RechtenPaneel(_diensten, f.Id, f.IsGroep, f.Administrator AndAlso Not f.IsGroep, f.GroepIds, _alle)})
        ' The saved tab is restored before the handler is attached, so restoring it does not
        ' overwrite _tab; Math.Max turns a -1 (no tab) into 0.
        tabs.SelectedIndex = _tab
        AddHandler tabs.SelectionChanged, Sub(s, e) _tab = Math.Max(0, tabs.SelectedIndex)
        _fiche.Content = tabs
    End Function

    ''' <summary>Na het bewaren: de fout tonen, of opnieuw laden en melden dat het bewaard is.</summary>
    Private Async Function NaBewarenAsync(id As Integer, fout As String) As Task
        ' On a failed save only the error is shown and the edited card stays as it is, so the
        ' input is kept.
        If fout <> "" Then
            _melding.Text = fout
            Exit Function
        End If
        If _magBeheren Then
            ' Reloads the list and selects the saved id, which rebuilds the card.
            Await LaadAsync(id)
            ' The grid reports the new selection after a layout pass, so the fiche starts only then.
            Await Avalonia.Threading.Dispatcher.UIThread.InvokeAsync(Function() True, Avalonia.Threading.DispatcherPriority.Background)
            ' _tonen is Nothing only when no row has ever been selected.
            If _tonen IsNot Nothing Then Await _tonen
        Else
            Await ToonAsync(id)
        End If
        _melding.Text = "Bewaard."
    End Function
#End Region

#Region "Fiche"
    ''' <summary>De fiche van een gebruiker of groep: de gegevens, de standaardinstellingen
    ''' (Gebruikers.Voorkeuren) in de ERP, de groepen en de knoppen om te bewaren, te kopiëren
    ''' en te verwijderen. Komt op het tabblad Gegevens.</summary>
    Private Async Function GegevensAsync(f As Gebruikers.GebruikerFiche) As Task(Of Control)
        ' The change level on 23 gives full editing of any user; without it a user can edit only
        ' their own record.
        Dim magVolwaardig = _diensten.Mag(23, Aanmelding.Toegang.Wijzigen)
        Dim alleenIk = f.Id = _diensten.Gebruiker.Id
        ' True for one's own record or with the change level; it gates the ERP defaults (employee
        ' and technician).
        Dim magEigenGegevens As Boolean = alleenIk OrElse magVolwaardig
        ' Same condition, used for the name, e-mail, phone and language fields of a user.
        Dim magAlles = magVolwaardig OrElse alleenIk

        Dim paneel As New StackPanel With {.Spacing = 8, .Margin = New Thickness(0, 10, 0, 0)}
        Dim kop As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        kop.Children.Add(Kaart.CreateTextBlock(f.Naam, "SectionTitle"))
        If f.IsGroep Then kop.Children.Add(Kaart.Badge("Groep"))
        If f.Administrator AndAlso Not f.IsGroep Then kop.Children.Add(Kaart.Badge("Administrator"))
        If Not f.Actief AndAlso Not f.IsGroep Then kop.Children.Add(Kaart.Badge("Niet actief"))
        paneel.Children.Add(kop)
        ' Groups show "Groep" and users their login, plus the last change date as dd/MM/yyyy and
        ' who made it when known.
        paneel.Children.Add(Kaart.CreateTextBlock(If(f.IsGroep, VertaalFuncties.Vt("Groep"), VertaalFuncties.VtF($"Login {f.Login}")) &
            If(f.GewijzigdOp.HasValue, VertaalFuncties.VtF($" · gewijzigd {f.GewijzigdOp:dd/MM/yyyy} door {f.GewijzigdDoor}"), ""), "Muted"))

        ' A group's name needs the change level; a user's name may also be edited by that user.
        Dim naam As New TextBox With {.Text = f.Naam, .IsEnabled = If(f.IsGroep, magVolwaardig, magAlles)}
        Dim bewaar As New Button With {.Content = "Bewaren", .IsEnabled = magEigenGegevens OrElse magVolwaardig, .HorizontalAlignment = HorizontalAlignment.Left}
        bewaar.Classes.Add("Primary")
        bewaar.Classes.Add("Bewaar")
        ' Cleared on every build; whatever reports a result must write after the card exists.
        _melding.Text = ""

        If f.IsGroep Then
            ' een groep: naam + leden, geen standaardinstellingen, geen aanmeldingsgegevens
            paneel.Children.Add(Veld("Naam van de groep", naam))
            paneel.Children.Add(Kaart.CreateTextBlock("Leden", "SectionTitle"))
            Dim uitleg = Kaart.CreateTextBlock("Wie lid is, krijgt de rechten van de groep bij zijn eigen rechten (per scherm het hoogste).", "Muted")
            uitleg.TextWrapping = TextWrapping.Wrap
            paneel.Children.Add(uitleg)
            ' Returns the ids of the group's members, used to pre-check the boxes.
            Dim leden = Await _diensten.Gebruikers.LedenAsync(f.Id)
            ' Pairs each user id with its checkbox so the save handler can collect the checked
            ' ids.
            Dim vinks = New List(Of (Id As Integer, Box As CheckBox))
            Dim wp As New WrapPanel With {.Orientation = Orientation.Horizontal}
            ' Only users are offered as members, sorted by name, with inactive ones marked but
            ' still selectable.
            For Each g In _alle.Where(Function(x) Not x.IsGroep).OrderBy(Function(x) x.Naam)
                Dim v As New CheckBox With {
                    .Content = g.Naam & If(g.Actief, "", " (niet actief)"),
                    .IsChecked = leden.Contains(g.Id),
                    .IsEnabled = magVolwaardig,
                    .Margin = New Thickness(0, 0, 16, 4),
                    .MinWidth = 200}
                vinks.Add((g.Id, v)) : wp.Children.Add(v)
            Next
            paneel.Children.Add(wp)
            AddHandler bewaar.Click, Async Sub(s, e)
                                        ' Groups carry no group memberships of their own, so
                                        ' GroepIds is cleared before saving.
                                        f.Naam = If(naam.Text, "") : f.GroepIds = Nothing 'een groep zit niet in groepen
                                        Dim fout = Await _diensten.Gebruikers.BewaarAsync(f, True)
                                        ' The members are written only when the group itself saved
                                        ' without error; either error text goes on to
                                        ' NaBewarenAsync.
                                        If fout = "" Then fout = Await _diensten.Gebruikers.BewaarLedenAsync(f.Id, vinks.Where(Function(v) v.Box.IsChecked.GetValueOrDefault()).Select(Function(v) v.Id))
                                        Await NaBewarenAsync(f.Id, fout)
                                    End Sub
        Else
            ' een gebruiker
            ' EERST het saaie: de standaardwaarden van de ERP zelf.
            paneel.Children.Add(Kaart.CreateTextBlock("Standaarden in de ERP", "SectionTitle"))
            ' lijstje met werknemers in de ERP, inclusief degene die daar nu voor staat
            ' (ook als die niet actief is)
            Dim werknemers As New List(Of Relaties.Keuze) From {New Relaties.Keuze() With {.Waarde = 0, .Tekst = "(geen)"}}
            werknemers.AddRange(_werknemers)
            ' A linked employee missing from the loaded list gets its own entry so the link stays
            ' visible and is not lost on save.
            If f.Voorkeuren.WerknemerId <> 0 AndAlso Not werknemers.Any(Function(k) k.Waarde = f.Voorkeuren.WerknemerId) Then
                werknemers.Add(New Relaties.Keuze() With {.Waarde = f.Voorkeuren.WerknemerId, .Tekst = VertaalFuncties.VtF($"werknemer {f.Voorkeuren.WerknemerId} (niet actief)")})
            End If
            ' First always finds a match: id 0 matches "(geen)" and any other id is in the list
            ' because of the step above.
            Dim werknemer As New ComboBox With {
                .ItemsSource = werknemers,
                .HorizontalAlignment = HorizontalAlignment.Stretch,
                .IsEnabled = magEigenGegevens,
                .SelectedItem = werknemers.First(Function(k) k.Waarde = f.Voorkeuren.WerknemerId OrElse
                    k.Waarde = 0 AndAlso Not werknemers.Any(Function(x) x.Waarde = f.Voorkeuren.WerknemerId))}
            ' Looks for an employee whose name equals the user name, ignoring case and surrounding
            ' spaces.
            Dim werknemerMogelijk = _werknemers.FirstOrDefault(Function(w) String.Equals(w.Tekst.Trim(), f.Naam.Trim(), StringComparison.OrdinalIgnoreCase))
            paneel.Children.Add(Veld("Is werknemer", werknemer,
                VertaalFuncties.Vt("Nieuwe uren op een werkbon staan meteen op deze werknemer.") &
                If(f.Voorkeuren.WerknemerId = 0 AndAlso werknemerMogelijk IsNot Nothing, VertaalFuncties.VtF($" (Er is een werknemer met dezelfde naam: {werknemerMogelijk.Tekst}.)"), "")))
            ' The name match is only pre-selected when nothing is linked; it is stored only if
            ' Bewaren is clicked.
            If f.Voorkeuren.WerknemerId = 0 AndAlso werknemerMogelijk IsNot Nothing Then
                werknemer.SelectedItem = werknemers.First(Function(k) k.Waarde = werknemerMogelijk.Waarde)
            End If
            Dim techniker As New CheckBox With {
                .Content = "Bij een nieuwe werkbon deze werknemer meteen als technieker",
                .IsChecked = f.Voorkeuren.TechniekerBijNieuweWerkbon,
                .IsEnabled = magEigenGegevens}
            paneel.Children.Add(techniker)
            Dim email As New TextBox With {.Text = f.Email, .IsEnabled = magAlles}
            Dim telefoon As New TextBox With {.Text = f.Telefoon, .IsEnabled = magAlles}
            Dim talen = New String() {"Nederlands", "Frans", "Engels", "Duits"}
            Dim taal As New ComboBox With {
                .ItemsSource = talen,
                .SelectedIndex = Math.Max(0, Math.Min(3, f.Taal - 1)),
                .HorizontalAlignment = HorizontalAlignment.Stretch, .IsEnabled = magAlles}
            ToolTip.SetTip(taal, "De taal van de gebruiker in TALTENIX, en ook die van de ERP (tenzij op een pc anders gekozen in Instellingen).")
            Dim actief As New CheckBox With {.Content = "Actief (kan aanmelden)", .IsChecked = f.Actief,
                .IsEnabled = magVolwaardig AndAlso Not alleenIk}
            Dim beheerder As New CheckBox With {.Content = "Administrator: mag alles, ook gebruikers en rechten beheren",
                .IsChecked = f.Administrator, .IsEnabled = magVolwaardig AndAlso Not alleenIk}
            If alleenIk Then ToolTip.SetTip(beheerder, "Je eigen administrator- en actief-vinkje wijzig je niet zelf: zo sluit je jezelf niet buiten.")
            Dim kostprijzen As New CheckBox With {.Content = "Ziet geen kostprijzen", .IsChecked = f.KostprijzenVerbergen,
                .IsEnabled = magVolwaardig AndAlso Not f.Administrator}
            ToolTip.SetTip(kostprijzen, "TALTENIX: 'Verbergen kostprijs in bibliotheek'. De ERP verbergt dan alle kostprijzen: kost, marge, winst, opslag en uurkost (offertes, documenten, artikels, projecten, voorraadwaarde, dashboards, etiketten, lijsten). De bestelbon toont de prijzen nog.")
            Dim bonkostprijzen As New CheckBox With {.Content = "Geen aankoopprijzen op documenten (afdrukken verbergen ze altijd)", .IsChecked = f.KostprijzenOpDocumentenVerbergen,
                .IsEnabled = magVolwaardig AndAlso Not f.Administrator}
            ToolTip.SetTip(bonkostprijzen, "TALTENIX: 'Aankoopprijzen verbergen in commerciële doc's'. Zoals 'Ziet geen kostprijzen', en ook geen prijzen en totalen op bestelbonnen (scherm, lijst en afdruk), zoals TALTENIX.")
            ' Ticking administrator locks and clears both price boxes; unticking unlocks them
            ' again for someone with the change level.
            AddHandler beheerder.IsCheckedChanged, Sub(s, e)
                                                       Dim isAdmin = beheerder.IsChecked.GetValueOrDefault()
                                                       kostprijzen.IsEnabled = magVolwaardig AndAlso Not isAdmin
                                                       bonkostprijzen.IsEnabled = magVolwaardig AndAlso Not isAdmin
                                                       If isAdmin Then kostprijzen.IsChecked = False : bonkostprijzen.IsChecked = False
                                                   End Sub
            ' Numbers are shown through Getal, so they follow the current culture's decimal
            ' separator.
            Dim budget As New TextBox With {.Text = Getal(f.Bestelbudget), .Width = 110, .HorizontalContentAlignment = HorizontalAlignment.Right, .IsEnabled = magVolwaardig}
            Dim goedkeuring As New CheckBox With {.Content = "Bestelbon goedkeuren voor afdrukken vanaf", .IsChecked = f.GoedkeuringNodig,
                .IsEnabled = magVolwaardig, .VerticalAlignment = VerticalAlignment.Center}
            Dim goedkeuringVanaf As New TextBox With {.Text = Getal(f.GoedkeuringVanaf), .Width = 110, .HorizontalContentAlignment = HorizontalAlignment.Right, .IsEnabled = magVolwaardig}
            Dim magGoedkeuren As New CheckBox With {.Content = "Mag bestelbonnen goedkeuren", .IsChecked = f.MagBestellingenGoedkeuren,
                .IsEnabled = magVolwaardig}
            ' An empty password field leaves the password unchanged; the second field must match
            ' the first.
            Dim ww1 As New TextBox With {.PasswordChar = "•"c, .IsEnabled = magVolwaardig OrElse alleenIk, .Watermark = "leeg = ongewijzigd"}
            Dim ww2 As New TextBox With {.PasswordChar = "•"c, .IsEnabled = magVolwaardig OrElse alleenIk, .Watermark = "nog eens"}

            paneel.Children.Add(Kaart.CreateTextBlock("Gebruiker (zoals in TALTENIX)", "SectionTitle"))
            ' A wide name column, a 12-pixel gap and a narrower language column; the contact row
            ' uses the same layout.
            Dim rgn As New Grid With {.ColumnDefinitions = New ColumnDefinitions("2*,12,*")}
            rgn.Children.Add(Veld("Naam", naam))
            Dim rtaal = Veld("Taal", taal) : Grid.SetColumn(rtaal, 2) : rgn.Children.Add(rtaal)
            paneel.Children.Add(rgn)
            Dim rcontact As New Grid With {.ColumnDefinitions = New ColumnDefinitions("2*,12,*")}
            rcontact.Children.Add(Veld("E-mail", email))
            Dim rtel = Veld("Telefoon", telefoon) : Grid.SetColumn(rtel, 2) : rcontact.Children.Add(rtel)
            paneel.Children.Add(rcontact)
            ' The hint appears only on one's own record without the change level, where most boxes
            ' are disabled.
            If alleenIk AndAlso Not magVolwaardig Then
                Dim uitleg = Kaart.CreateTextBlock("Je naam, taal, e-mail, telefoon en wachtwoord wijzig je zelf. De rest wijzigt een beheerder.", "Muted")
                uitleg.TextWrapping = TextWrapping.Wrap
                paneel.Children.Add(uitleg)
            End If
            paneel.Children.Add(actief)
            paneel.Children.Add(beheerder)
            ' groepen: alle gebruikersgroepen, en van welke hij lid is
            Dim groepvinks = New List(Of (Id As Integer, Box As CheckBox))
            Dim groepen = _alle.Where(Function(x) x.IsGroep).OrderBy(Function(x) x.Naam).ToList()
            ' Without management the group section is left out and groepvinks stays empty.
            If _magBeheren Then
                paneel.Children.Add(Kaart.CreateTextBlock("Groepen", "FieldLabel"))
                If groepen.Count = 0 Then
                    paneel.Children.Add(Kaart.CreateTextBlock("Er zijn nog geen groepen. Maak er een met '+ Nieuwe groep', bv. vanuit een rol.", "Muted"))
                Else
                    Dim rgp As New WrapPanel With {.Orientation = Orientation.Horizontal}
                    For Each g In groepen
                        ' Relies on GroepIds being filled for users.
                        Dim gv As New CheckBox With {
                            .Content = g.Naam,
                            .IsChecked = f.GroepIds.Contains(g.Id),
                            .IsEnabled = magVolwaardig,
                            .Margin = New Thickness(0, 0, 16, 4)}
                        groepvinks.Add((g.Id, gv))
                        rgp.Children.Add(gv)
                    Next
                    paneel.Children.Add(rgp)
                End If
            End If
            paneel.Children.Add(Kaart.CreateTextBlock("Prijzen en bestellingen", "FieldLabel"))
            paneel.Children.Add(kostprijzen)
            paneel.Children.Add(bonkostprijzen)
            Dim rbudget As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
            rbudget.Children.Add(New TextBlock With {.Text = "Bestelbudget per bestelbon (0 = geen)", .VerticalAlignment = VerticalAlignment.Center})
            rbudget.Children.Add(budget)
            paneel.Children.Add(rbudget)
            Dim rgoed As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
            rgoed.Children.Add(goedkeuring)
            rgoed.Children.Add(goedkeuringVanaf)
            paneel.Children.Add(rgoed)
            paneel.Children.Add(magGoedkeuren)
            Dim rww As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,12,*")}
            rww.Children.Add(Veld("Nieuw wachtwoord", ww1))
            Dim leeg = Veld(" ", ww2) : Grid.SetColumn(leeg, 2) : rww.Children.Add(leeg)
            paneel.Children.Add(rww)

            AddHandler bewaar.Click, Async Sub(s, e)
                                        ' The check runs before any field is copied, so a mismatch
                                        ' changes nothing; Nothing counts as empty.
                                        If If(ww1.Text, "") <> If(ww2.Text, "") Then _melding.Text = "De twee wachtwoorden zijn niet gelijk." : Exit Sub
                                        'eerst de standaardinstellingen (elke gebruiker kan wel zelf)
                                        f.Voorkeuren = New Gebruikers.GebruikerVoorkeuren() With {
                                            .WerknemerId = If(TryCast(werknemer.SelectedItem, Relaties.Keuze)?.Waarde, 0),
                                            .TechniekerBijNieuweWerkbon = techniker.IsChecked.GetValueOrDefault()}
                                        ' With the change level every field is copied; one's own
                                        ' record without it copies only name, contact and
                                        ' language.
                                        If magVolwaardig Then
                                            f.Naam = If(naam.Text, "") : f.Email = If(email.Text, "") : f.Telefoon = If(telefoon.Text, "")
                                            f.Taal = taal.SelectedIndex + 1
                                            f.Actief = actief.IsChecked.GetValueOrDefault() : f.Administrator = beheerder.IsChecked.GetValueOrDefault()
                                            f.KostprijzenVerbergen = kostprijzen.IsChecked.GetValueOrDefault() : f.KostprijzenOpDocumentenVerbergen = bonkostprijzen.IsChecked.GetValueOrDefault()
                                            Dim bedrag As Double
                                            ' A number that cannot be read leaves the previous
                                            ' value; bedrag is overwritten by the second read
                                            ' whenever that read succeeds.
                                            f.Bestelbudget = If(LijnRij.LeesGetal(budget.Text, bedrag), bedrag, f.Bestelbudget)
                                            f.GoedkeuringNodig = goedkeuring.IsChecked.GetValueOrDefault()
                                            f.GoedkeuringVanaf = If(LijnRij.LeesGetal(goedkeuringVanaf.Text, bedrag), bedrag, f.GoedkeuringVanaf)
                                            f.MagBestellingenGoedkeuren = magGoedkeuren.IsChecked.GetValueOrDefault()
                                            'groepen: enkel een beheerder stelt ze in; iemand die enkel zijn naam/taal aanpast,
                                            'laat GroepIds op nothing zodat de server de huidige groepen behoudt
                                            If _magBeheren Then f.GroepIds = groepvinks.Where(Function(v) v.Box.IsChecked.GetValueOrDefault()).Select(Function(v) v.Id).ToList()
                                        ElseIf alleenIk Then
                                            ' GroepIds set to Nothing below keeps the current
                                            ' memberships on the server.
                                            f.Naam = If(naam.Text, "") : f.Email = If(email.Text, "") : f.Telefoon = If(telefoon.Text, "") : f.Taal = taal.SelectedIndex + 1
                                            f.GroepIds = Nothing
                                        End If
                                        ' Empty means unchanged.
                                        f.NieuwWachtwoord = If(ww1.Text, "")
                                        Dim fout = Await _diensten.Gebruikers.BewaarAsync(f, magAlles)
                                        ' After a successful save of one's own record, the session
                                        ' takes the new defaults, name and language at once.
                                        If fout = "" AndAlso alleenIk Then
                                            _diensten.Voorkeuren = f.Voorkeuren
                                            'ook de naam en de taal van de aangemelde gebruiker
                                            Dim aanm = _diensten.Gebruiker
                                            If aanm IsNot Nothing Then
                                                Dim vroegerTaal = aanm.Taal
                                                aanm.Naam = f.Naam.Trim() : aanm.Taal = f.Taal
                                                ' The language is applied again only when it changed
                                                ' and the window hosting this view is the main
                                                ' window.
                                                If vroegerTaal <> f.Taal Then TryCast(TopLevel.GetTopLevel(Me), MainWindow)?.PasTaalToe()
                                            End If
                                        End If
                                        ' Called on success and on error alike; it either shows
                                        ' the error or reloads and reports.
                                        Await NaBewarenAsync(f.Id, fout)
                                    End Sub
        End If
        Dim rij As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8, .Margin = New Thickness(0, 8, 0, 0)}
        rij.Children.Add(bewaar)
        ' Copying, like creating, needs the add level on 23.
        If _magBeheren AndAlso _diensten.Mag(23, Aanmelding.Toegang.Toevoegen) Then
            Dim kopieer As New Button With {.Content = "Kopiëren…"}
            kopieer.Classes.Add("Secondary")
            ToolTip.SetTip(kopieer, If(f.IsGroep, "Een nieuwe groep met dezelfde rechten, zoals Kopiëren in TALTENIX.", "Een nieuwe gebruiker met dezelfde rechten en groepen, zoals Kopiëren in TALTENIX."))
            AddHandler kopieer.Click, Async Sub(s, e) Await NieuwAsync(f.IsGroep, f.Id)
            rij.Children.Add(kopieer)
        End If
        ' One's own record cannot be deleted here.
        If _magBeheren AndAlso _diensten.Mag(23, Aanmelding.Toegang.Verwijderen) AndAlso Not alleenIk Then
            Dim weg As New Button With {.Content = "Verwijderen"}
            weg.Classes.Add("Secondary")
            AddHandler weg.Click, Async Sub(s, e)
                                      Dim b = If(f.IsGroep,
                                          VertaalFuncties.VtF($"De groep {f.Naam} verwijderen? De leden verliezen de rechten van de groep (hun eigen rechten blijven)."),
                                          VertaalFuncties.VtF($"De gebruiker {f.Naam} ({f.Login}) verwijderen, met zijn rechten? Hij kan dan niet meer aanmelden, ook niet in TALTENIX. Wil je dat hij later terug kan: zet hem liever op niet actief."))
                                      ' Only a result of 1 from the dialog proceeds; anything else
                                      ' cancels.
                                      If Await Dialoog.VraagAsync(Me, "Verwijderen", b, "Annuleren", "Verwijderen") <> 1 Then Exit Sub
                                      Dim fout = Await _diensten.Gebruikers.VerwijderAsync(f.Id)
                                      ' An error keeps the card and shows the text; success
                                      ' reloads and selects the signed-in user.
                                      If fout <> "" Then _melding.Text = fout : Exit Sub
                                      Await LaadAsync()
                                  End Sub
            rij.Children.Add(weg)
        End If
        _melding.VerticalAlignment = VerticalAlignment.Center : _melding.TextWrapping = TextWrapping.Wrap
        ' The shared status line is placed next to the buttons of this card.
        rij.Children.Add(Kaart.Detach(_melding))
        paneel.Children.Add(rij)

        Return paneel
    End Function

    ''' <summary>
    ''' Up to two decimals without trailing zeros in the current culture, e.g. 100 gives "100" and
    ''' 2.5 gives "2,5" in a Dutch culture.
    ''' </summary>
    Private Shared Function Getal(d As Double) As String
        Return d.ToString("0.##", Globalization.CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' Stacks a label, the control and an optional wrapped hint; the result is a single control
    ''' that can be placed in a grid column.
    ''' </summary>
    Private Shared Function Veld(label As String, c As Control, Optional uitleg As String = Nothing) As Control
        Dim stapel As New StackPanel With {.Spacing = 4}
        stapel.Children.Add(Kaart.CreateTextBlock(label, "FieldLabel"))
        stapel.Children.Add(c)
        If uitleg IsNot Nothing Then
            Dim u = Kaart.CreateTextBlock(uitleg, "Muted")
            u.TextWrapping = TextWrapping.Wrap
            stapel.Children.Add(u)
        End If
        Return stapel
    End Function

    ''' <summary>Maakt een nieuwe gebruiker of groep en opent hem (of een kopie van bestaand).</summary>
    Private Async Function NieuwAsync(isGroep As Boolean, kopieVan As Integer) As Task
        ' Login and password fields are limited to 15 characters.
        Dim login As New TextBox With {.Watermark = "zoals hij aanmeldt, max. 15 tekens", .MaxLength = 15}
        Dim naam As New TextBox With {.Watermark = If(isGroep, "bv. Projectleiders", "voornaam en naam")}
        Dim ww As New TextBox With {.PasswordChar = "•"c, .Watermark = "max. 15 tekens", .MaxLength = 15}
        'rol: de standaardrechten van de rol overnemen bij het aanmaken
        Dim rollen = New List(Of (Naam As String, Rol As Gebruikers.Rol, InclAdmin As Boolean)) From {(Naam:="(geen: zelf instellen)", Rol:=Nothing, InclAdmin:=False)}
        If Not isGroep Then rollen.Add((Naam:="Administrator: mag alles, ook gebruikers en rechten beheren", Rol:=Nothing, InclAdmin:=True))
        ' The role named "Administratie" gets a suffix so it is not confused with the
        ' administrator entry.
        rollen.AddRange(Gebruikers.Rol.Alle.Select(Function(x) (Naam:=If(x.Naam = "Administratie", "Administratie (bureau)", x.Naam), Rol:=x, InclAdmin:=False)))
        Dim rolKeuze As New ComboBox With {.ItemsSource = rollen.Select(Function(o) o.Naam).ToList(), .SelectedIndex = 0, .HorizontalAlignment = HorizontalAlignment.Stretch}

        Dim paneel As New StackPanel With {.Spacing = 8}
        paneel.Children.Add(Veld(If(isGroep, "Naam van de groep", "Naam"), naam))
        If Not isGroep Then
            paneel.Children.Add(Veld("Login", login))
            paneel.Children.Add(Veld("Wachtwoord", ww, "Hij kan het daarna zelf wijzigen bij Mijn instellingen."))
        End If
        ' The role picker is offered only for new records; a copy takes its rights from the
        ' source.
        If kopieVan = 0 Then
            paneel.Children.Add(Veld("Vertrekken van de rol", rolKeuze, "Zet meteen de rechten van die rol. Pas ze daarna aan op het tabblad Rechten."))
            If isGroep Then
                'bij een groep: de naam van de gekozen rol voorstellen zolang er nog geen naam is
                AddHandler rolKeuze.SelectionChanged, Sub(s, e)
                                                          ' Math.Max turns a -1 selection into entry 0, which
                                                          ' has no role and so changes nothing.
                                                          Dim r = rollen(Math.Max(0, rolKeuze.SelectedIndex)).Rol
                                                          ' The role name is filled in only while the name
                                                          ' field is empty, so a typed name is kept.
                                                          If r IsNot Nothing AndAlso If(naam.Text, "").Trim() = "" Then naam.Text = r.Naam
                                                      End Sub
            End If
        Else
            ' If the source is not in the list, its name is empty in the text.
            Dim bron = _alle.FirstOrDefault(Function(x) x.Id = kopieVan)
            paneel.Children.Add(Kaart.CreateTextBlock(VertaalFuncties.VtF($"Kopie van {bron?.Naam}: dezelfde rechten") & If(isGroep, "", VertaalFuncties.Vt(" en groepen")) & ".", "Muted"))
        End If

        Dim titel = If(kopieVan <> 0, "Kopiëren", If(isGroep, "Nieuwe groep", "Nieuwe gebruiker"))
        If Await Dialoog.ToonAsync(Me, titel, paneel, 460, "Annuleren", "Maken") <> 1 Then Exit Function
        Try
            ' The result pairs the new id with an error text; for groups the login and password
            ' are sent empty because their fields are not shown.
            Dim res = Await _diensten.Gebruikers.NieuwAsync(If(login.Text, ""), If(naam.Text, ""), If(ww.Text, ""), isGroep, kopieVan)
            If res.Item2 <> "" Then
                _melding.Text = res.Item2
                Await Dialoog.VraagAsync(Me, titel, res.Item2, "OK")
            Else
                ' Copies always use entry 0, so no role rights or administrator flag are applied
                ' on top of the copied rights.
                Dim gekozen = If(kopieVan = 0, rollen(Math.Max(0, rolKeuze.SelectedIndex)), rollen(0))
                If gekozen.Rol IsNot Nothing Then
                    ' Each role right maps its key to MenuId and its value pair to Scherm and
                    ' Detail.
                    Await _diensten.Gebruikers.BewaarRechtenAsync(res.Item1, gekozen.Rol.Rechten.Select(
                        Function(x) New Gebruikers.Recht() With {.MenuId = x.Key, .Scherm = x.Value.Item1, .Detail = x.Value.Item2}))
                End If
                'een administrator maken zet alles aan, ook wat een rol niet had
                Dim adminFout = ""
                ' The administrator flag is set by fetching the new record and saving it again;
                ' its error is reported in the message below.
                If gekozen.InclAdmin Then
                    Dim f = Await _diensten.Gebruikers.HaalAsync(res.Item1)
                    If f IsNot Nothing Then
                        f.Administrator = True
                        adminFout = Await _diensten.Gebruikers.BewaarAsync(f, True)
                    End If
                End If
                ' The new record opens on the data tab.
                _tab = 0
                Await LaadAsync(res.Item1)
                ' An administrator failure takes precedence; otherwise the text depends on group,
                ' administrator or plain user, with a hint to set rights when a new record got
                ' neither a role nor administrator.
                _melding.Text = If(adminFout <> "",
                    VertaalFuncties.Vt("Gebruiker gemaakt, maar administrator zetten lukte niet: ") & adminFout,
                    If(isGroep,
                        VertaalFuncties.Vt("Groep gemaakt. Vink de leden aan en klik op Bewaren."),
                        If(gekozen.InclAdmin, VertaalFuncties.Vt("Gebruiker gemaakt, als administrator: hij mag alles."), VertaalFuncties.Vt("Gebruiker gemaakt."))) &
                    If(kopieVan = 0 AndAlso gekozen.Rol Is Nothing AndAlso Not gekozen.InclAdmin, VertaalFuncties.Vt(" Stel de rechten in op het tabblad Rechten."), ""))
            End If
        Catch ex As Exception
            ' Creation failures are shown on the status line instead of escaping the button's
            ' Async Sub.
            _melding.Text = VertaalFuncties.Vt("Maken lukte niet: ") & ex.Message
        End Try
    End Function
#End Region

End Class
