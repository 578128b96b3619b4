' Builds an editable rights table for one user or group, with one row per screen and a level for
' the screen itself and for its lines. The constructor shows a loading card and posts LaadAsync,
' which fetches the screen menus and the rights, then replaces the content with the table and
' fills _rijen. The Rol, Kopiëren and Alles uit buttons all go through ZetRechten, which only sets
' the combo boxes. Nothing is stored until BewaarAsync reads every row from _rijen and sends the
' whole set at once. _melding is the one status line shared by all these actions.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix
Imports PrivoNix.Aanmelding
Imports PrivoNix.Gebruikers

''' <summary>
''' Een gebruiker, of een groep, zijn rechten, scherm voor scherm:
''' het scherm zelf en zijn lijnen. Rechts wat hij al via een groep krijgt.
''' Bovenaan een vertrekpunt: een rol, een andere gebruiker of groep, of alles uit.
''' </summary>
Public Class RechtenPaneel
    Inherits UserControl

    Private ReadOnly _diensten As Diensten
    Private ReadOnly _id As Integer
    Private ReadOnly _isGroep As Boolean
    Private ReadOnly _isAdmin As Boolean
    ''' <summary>
    ''' Never Nothing after the constructor, so the save check and the group loop can use it without
    ''' a null test.
    ''' </summary>
    Private ReadOnly _groepIds As List(Of Integer)
    Private ReadOnly _alle As List(Of GebruikerKort)
    ''' <summary>
    ''' Computed once when the panel is built; it enables or disables every editing control and the
    ''' save button.
    ''' </summary>
    Private ReadOnly _magWijzigen As Boolean

    ''' <summary>
    ''' Empty until LaadAsync has finished. ZetRechten, the search filter and BewaarAsync each walk
    ''' this list, so before loading they do nothing or would save an empty set.
    ''' </summary>
    Private ReadOnly _rijen As New List(Of Rij)
    ''' <summary>
    ''' Shared status text, written by role, copy, clear and save actions; it is placed in the
    ''' layout once, at the end of LaadAsync.
    ''' </summary>
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")

    ''' <summary>
    ''' Een scherm-rij: het menu, de keuzes voor het scherm en de lijnen, de rij zelf en het kopje erboven.
    ''' </summary>
    Private Class Rij
        Public Menu As Schermmenu
        Public Scherm As ComboBox
        Public Detail As ComboBox
        Public Lijn As Control
        ''' <summary>
        ''' The same header control is shared by every row of one Hoofd group; the search filter
        ''' groups rows on this reference to hide empty headers.
        ''' </summary>
        Public Kop As Control
    End Class

    Public Sub New(diensten As Diensten, id As Integer, isGroep As Boolean, isAdmin As Boolean,
                   groepIds As List(Of Integer), alle As List(Of GebruikerKort))
        _diensten = diensten
        _id = id : _isGroep = isGroep : _isAdmin = isAdmin
        _groepIds = If(groepIds, New List(Of Integer)) : _alle = alle
        ' Checked only here, so a change in the signed-in user's rights takes effect in a newly
        ' opened panel.
        _magWijzigen = diensten.Mag(23, Toegang.Wijzigen)
        Content = Kaart.Laden("Rechten ophalen…")
        ' Posting lets the constructor return with the loading card visible; LaadAsync later swaps
        ' Content for the table or an error text.
        Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

    Private Async Function LaadAsync() As Task
        Dim schermen As List(Of Schermmenu)
        Dim rechten As List(Of Recht)
        ' Toegang via een groep, per scherm het hoogste van de groepen: voor in het laatste veld.
        Dim via As New Dictionary(Of Integer, (Niveau As Integer, Groep As String))
        Try
            schermen = Await _diensten.Gebruikers.SchermmenusAsync()
            rechten = Await _diensten.Gebruikers.RechtenAsync(_id)
            ' For a group there is no "via" column, so only a user's groups are read.
            If Not _isGroep Then
                For Each groepId In _groepIds
                    Dim naam = _alle.FirstOrDefault(Function(x) x.Id = groepId)?.Naam
                    ' A group id missing from _alle still gets a readable label instead of an
                    ' empty one.
                    If naam Is Nothing Then naam = VertaalFuncties.VtF($"groep {groepId}")
                    For Each r In Await _diensten.Gebruikers.RechtenAsync(groepId)
                        Dim huidig As (Niveau As Integer, Groep As String) = Nothing
                        ' Keeps the highest screen level per menu. For example, if group A gives
                        ' menu 5 level 1 and group B gives level 3, via(5) becomes (3, "B"). On a
                        ' tie the first group stays, because the test is strictly greater.
                        If Not via.TryGetValue(r.MenuId, huidig) OrElse r.Scherm > huidig.Niveau Then
                            via(r.MenuId) = (r.Scherm, naam)
                        End If
                    Next
                Next
            End If
        Catch ex As Exception
            ' Any failing fetch, including one group's rights, drops the whole table and shows
            ' only this message.
            Content = Kaart.CreateTextBlock(VertaalFuncties.Vt("Rechten lezen lukte niet: ") & ex.Message, "Muted")
            Return
        End Try

        Dim wortel As New StackPanel With {.Spacing = 10}
        If _isAdmin Then
            Dim adminUitleg = Kaart.CreateTextBlock("Deze gebruiker is administrator: hij mag alles, wat hieronder ook staat. De rechten gelden pas als je het vinkje Administrator uitzet.", "Muted")
            adminUitleg.TextWrapping = TextWrapping.Wrap
            Dim kader As New Border With {.Child = adminUitleg}
            kader.Classes.Add("Uitleg")
            wortel.Children.Add(kader)
        End If
        Dim uitleg = Kaart.CreateTextBlock(If(_isGroep,
            "Wat de leden van deze groep mogen. Een lid krijgt per scherm het hoogste van zijn eigen rechten en die van zijn groepen.",
            "Per scherm: wat hij mag op het scherm zelf, en op de lijnen (bv. de lijnen van een factuur). Rechts zie je wat hij al via een groep krijgt."), "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        wortel.Children.Add(uitleg)

        Dim zoek As New TextBox With {.Watermark = "Zoek een scherm…", .Width = 220}
        Dim vertrekken As New Button With {.Content = "Vertrekken van rol ▾", .IsEnabled = _magWijzigen}
        vertrekken.Classes.Add("Secondary")
        Dim rollen As New MenuFlyout()
        For Each r In Rol.Alle
            Dim gekozen = r
            Dim item As New MenuItem With {.Header = $"{VertaalFuncties.Vt(gekozen.Naam)} — {VertaalFuncties.Vt(gekozen.Uitleg)}"}
            ' A screen that the role does not list is set to (0, 0), so no earlier choice survives
            ' on it.
            AddHandler item.Click, Sub(o, e) ZetRechten(Function(id) If(gekozen.Rechten.ContainsKey(id), gekozen.Rechten(id), (0, 0)),
                                                        VertaalFuncties.VtF($"De rechten van de rol {gekozen.Naam} staan klaar. Pas aan wat nodig is en klik op Bewaren."))
            rollen.Items.Add(item)
        Next
        vertrekken.Flyout = rollen
        Dim vanaf As New Button With {.Content = "Kopiëren van ▾", .IsEnabled = _magWijzigen}
        vanaf.Classes.Add("Secondary")
        Dim anderen As New MenuFlyout()
        ' Skips the panel's own user or group, then lists groups first and each part by name.
        For Each a In _alle.Where(Function(x) x.Id <> _id).OrderBy(Function(x) If(x.IsGroep, 0, 1)).ThenBy(Function(x) x.Naam)
            Dim ander = a
            Dim item As New MenuItem With {.Header = If(ander.IsGroep, VertaalFuncties.Vt("Groep "), "") & ander.Naam & If(ander.Administrator AndAlso Not ander.IsGroep, VertaalFuncties.Vt(" (administrator)"), "")}
            AddHandler item.Click, Async Sub(o, e)
                                       Try
                                       Dim bron = Await _diensten.Gebruikers.RechtenAsync(ander.Id)
                                       ' ToDictionary throws on a repeated MenuId; that error is
                                       ' caught below and shown in _melding without touching the
                                       ' rows.
                                       Dim perMenu = bron.ToDictionary(Function(x) x.MenuId)
                                       ' Menus the source has no right for are reset to 0 rather
                                       ' than left as they were.
                                       ZetRechten(Function(id) If(perMenu.ContainsKey(id), (perMenu(id).Scherm, perMenu(id).Detail), (0, 0)),
                                                  VertaalFuncties.VtF($"De rechten van {ander.Naam} staan klaar. Klik op Bewaren om ze over te nemen."))
                                       Catch ex As Exception
                                           _melding.Text = VertaalFuncties.Vt("Rechten lezen lukte niet: ") & ex.Message
                                       End Try
                                   End Sub
            anderen.Items.Add(item)
        Next
        vanaf.Flyout = anderen
        Dim leegmaken As New Button With {.Content = "Alles uit", .IsEnabled = _magWijzigen}
        leegmaken.Classes.Add("Secondary")
        ' Only resets the combo boxes; the stored rights change when Bewaren is clicked.
        AddHandler leegmaken.Click, Sub(o, e) ZetRechten(Function(id) (0, 0), "Alle rechten staan op geen toegang. Klik op Bewaren om dat te bewaren.")
        Dim balk As New WrapPanel With {.Orientation = Orientation.Horizontal}
        For Each ding In New Control() {zoek, vertrekken, vanaf, leegmaken}
            ding.Margin = New Thickness(0, 0, 8, 6)
            balk.Children.Add(ding)
        Next
        wortel.Children.Add(balk)

        Dim vorige = rechten.ToDictionary(Function(x) x.MenuId)
        Dim lijst As New StackPanel With {.Spacing = 0}
        ' Groups get three columns and users get four; the header and every row use this same
        ' string, so they line up.
        Dim kolommen = "*,170,170" & If(_isGroep, "", ",150")
        Dim kop As New Grid With {.ColumnDefinitions = New ColumnDefinitions(kolommen), .Margin = New Thickness(0, 4, 0, 4)}
        Dim titels = {"Scherm", "Scherm zelf", "Lijnen / details", "Via groep"}
        ' Loops to index 2 for a group and to index 3 for a user, matching the column count above.
        For i = 0 To If(_isGroep, 2, 3)
            Dim titel = Kaart.CreateTextBlock(titels(i), "FieldLabel")
            titel.Margin = New Thickness(If(i = 0, 4, 6), 0, 0, 0)
            Grid.SetColumn(titel, i)
            kop.Children.Add(titel)
        Next
        lijst.Children.Add(kop)
        ' GroupBy keeps the order in which each Hoofd first appears in the menu list.
        For Each groep In schermen.GroupBy(Function(s) s.Hoofd)
            Dim groepKop = Kaart.CreateTextBlock(groep.Key.ToUpperInvariant(), "Muted")
            groepKop.FontSize = 11 : groepKop.FontWeight = FontWeight.SemiBold : groepKop.Margin = New Thickness(4, 12, 0, 4)
            lijst.Children.Add(groepKop)
            For Each m In groep
                Dim oud As Recht = Nothing
                vorige.TryGetValue(m.Id, oud)
                ' The list holds only the levels this screen allows. With MaxNiveau 2 it has three
                ' names, at indices 0 to 2, so the index is the level.
                Dim niveaus = Toegangsniveau.Namen.Take(m.MaxNiveau + 1).ToList()
                ' A stored level above the screen's maximum is clamped, so 4 on a screen with
                ' maximum 2 shows as 2. A screen with no stored right starts at 0.
                Dim schermKeuze As New ComboBox With {.ItemsSource = niveaus, .SelectedIndex = Math.Min(If(oud?.Scherm, 0), m.MaxNiveau),
                                                  .HorizontalAlignment = HorizontalAlignment.Left, .IsEnabled = _magWijzigen,
                                                  .Margin = New Thickness(6, 2, 0, 2)}
                Dim lijnKeuze As New ComboBox With {.ItemsSource = niveaus, .SelectedIndex = Math.Min(If(oud?.Detail, 0), m.MaxNiveau),
                                                .HorizontalAlignment = HorizontalAlignment.Left, .IsEnabled = _magWijzigen,
                                                .Margin = New Thickness(6, 2, 0, 2)}
                ' Staan de lijnen gelijk met het scherm, dan volgen ze het scherm mee.
                Dim vorigScherm = schermKeuze.SelectedIndex
                AddHandler schermKeuze.SelectionChanged, Sub(s, e)
                                                         If lijnKeuze.SelectedIndex = vorigScherm Then lijnKeuze.SelectedIndex = schermKeuze.SelectedIndex
                                                         vorigScherm = schermKeuze.SelectedIndex
                                                     End Sub

                Dim naam As New StackPanel With {.Spacing = 0, .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(4, 0, 0, 0)}
                naam.Children.Add(New TextBlock With {.Text = m.Naam, .TextWrapping = TextWrapping.Wrap})
                ' The note is only informative; the row stays editable and is saved like any
                ' other.
                Dim uit2 = If(Not m.InLicentie, "niet in de licentie", "")
                If uit2 <> "" Then
                    Dim licentie = Kaart.CreateTextBlock(uit2, "Muted")
                    licentie.FontSize = 11
                    naam.Children.Add(licentie)
                End If

                Dim rijRaster As New Grid With {.ColumnDefinitions = New ColumnDefinitions(kolommen), .MinHeight = 34}
                rijRaster.Children.Add(naam)
                Grid.SetColumn(schermKeuze, 1) : rijRaster.Children.Add(schermKeuze)
                Grid.SetColumn(lijnKeuze, 2) : rijRaster.Children.Add(lijnKeuze)
                If Not _isGroep Then
                    Dim viaGroep As (Niveau As Integer, Groep As String) = Nothing
                    ' Level 0 from a group shows nothing, so only real group access appears in
                    ' this column.
                    Dim viaTekst = Kaart.CreateTextBlock(If(via.TryGetValue(m.Id, viaGroep) AndAlso viaGroep.Niveau > 0, $"{VertaalFuncties.Vt(Toegangsniveau.Naam(viaGroep.Niveau))} ({viaGroep.Groep})", ""), "Muted")
                    viaTekst.VerticalAlignment = VerticalAlignment.Center : viaTekst.Margin = New Thickness(8, 0, 0, 0) : viaTekst.TextWrapping = TextWrapping.Wrap : viaTekst.FontSize = 12
                    Grid.SetColumn(viaTekst, 3) : rijRaster.Children.Add(viaTekst)
                End If

                Dim lijn As New Border With {.Child = rijRaster, .BorderBrush = Thema.Borstel("#EDF0F3"), .BorderThickness = New Thickness(0, 0, 0, 1)}
                lijst.Children.Add(lijn)
                ' Stores the controls so the later actions can read and set the row without
                ' searching the visual tree.
                _rijen.Add(New Rij() With {.Menu = m, .Scherm = schermKeuze, .Detail = lijnKeuze, .Lijn = lijn, .Kop = groepKop})
            Next
        Next
        wortel.Children.Add(lijst)

        ' Empty or blank input shows every row. Otherwise a row stays if its name or its Hoofd
        ' contains the text, ignoring case. A group header is hidden when none of its rows remain
        ' visible.
        AddHandler zoek.TextChanged, Sub(o, e)
                                         Dim v = If(zoek.Text, "").Trim()
                                         For Each r In _rijen
                                             r.Lijn.IsVisible = v = "" OrElse r.Menu.Naam.Contains(v, StringComparison.OrdinalIgnoreCase) OrElse r.Menu.Hoofd.Contains(v, StringComparison.OrdinalIgnoreCase)
                                         Next
                                         For Each lijnen In _rijen.GroupBy(Function(r) r.Kop)
                                             lijnen.Key.IsVisible = lijnen.Any(Function(r) r.Lijn.IsVisible)
                                         Next
                                     End Sub

        Dim bewaar As New Button With {.Content = "Rechten bewaren", .IsEnabled = _magWijzigen}
        bewaar.Classes.Add("Primary")
        bewaar.Classes.Add("Bewaar")
        AddHandler bewaar.Click, Async Sub(o, e) Await BewaarAsync()
        Dim melding As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 12, .Margin = New Thickness(0, 10, 0, 0)}
        melding.Children.Add(bewaar)
        _melding.VerticalAlignment = VerticalAlignment.Center : _melding.TextWrapping = TextWrapping.Wrap
        melding.Children.Add(Kaart.Detach(_melding))
        wortel.Children.Add(melding)
        ' Read-only users still see the whole table, but with every control disabled.
        If Not _magWijzigen Then wortel.Children.Add(Kaart.CreateTextBlock("Je mag de rechten bekijken, niet wijzigen.", "Muted"))
        Content = wortel
    End Function

    ''' <summary>
    ''' Setting Scherm first fires its SelectionChanged handler, which may move Detail along. Detail
    ''' is then set explicitly, so the value from bron always wins. Both values are clamped to the
    ''' row's MaxNiveau.
    ''' </summary>
    Private Sub ZetRechten(bron As Func(Of Integer, (Scherm As Integer, Detail As Integer)), melding As String)
        For Each r In _rijen
            Dim d = bron(r.Menu.Id)
            r.Scherm.SelectedIndex = Math.Min(d.Scherm, r.Menu.MaxNiveau)
            r.Detail.SelectedIndex = Math.Min(d.Detail, r.Menu.MaxNiveau)
        Next
        _melding.Text = melding
    End Sub

    Private Async Function BewaarAsync() As Task
        ' SelectedIndex is -1 when nothing is selected, and Math.Max turns that into 0. Every row
        ' is sent, including rows at 0.
        Dim alle = _rijen.Select(Function(r) New Recht() With {.MenuId = r.Menu.Id, .Scherm = Math.Max(0, r.Scherm.SelectedIndex), .Detail = Math.Max(0, r.Detail.SelectedIndex)}).ToList()
        ' Wie zichzelf het recht op gebruikers afneemt, kan het hier niet meer terugzetten.
        If _id = _diensten.Gebruiker.Id AndAlso Not _isAdmin AndAlso Not alle.Any(Function(r) r.MenuId = 23 AndAlso r.Scherm >= 2) AndAlso Not _groepIds.Any() Then
            Dim waarschuwing = Await Dialoog.VraagAsync(Me, "Eigen rechten", "Je neemt jezelf het recht af om gebruikers te wijzigen. Daarna kan je je rechten hier niet meer terugzetten. Toch bewaren?", "Annuleren", "Toch bewaren")
            ' Only a result of 1 from the dialog continues; any other answer leaves the rows
            ' unsaved and unchanged.
            If waarschuwing <> 1 Then Exit Function
        End If
        Try
            ' An empty reply counts as success; any other text from the service is shown as is.
            Dim boodschap = Await _diensten.Gebruikers.BewaarRechtenAsync(_id, alle)
            ' The count includes only rows whose screen level is above 0; lines-only rights are
            ' not counted.
            _melding.Text = If(boodschap = "",
                VertaalFuncties.VtF($"Bewaard: {Enumerable.Count(alle, Function(r) r.Scherm > 0)} schermen met toegang. Geldt ook in TALTENIX") & If(_isGroep, VertaalFuncties.Vt(", voor alle leden"), "") & VertaalFuncties.Vt(", vanaf de volgende keer aanmelden."),
                boodschap)
        Catch ex As Exception
            ' On failure the combo boxes keep the user's choices, so Bewaren can simply be tried
            ' again.
            _melding.Text = VertaalFuncties.Vt("Bewaren lukte niet: ") & ex.Message
        End Try
    End Function
End Class
