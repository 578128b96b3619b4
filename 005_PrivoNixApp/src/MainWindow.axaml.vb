' Builds and drives the main window's side menu and its content area. BouwMenu fills the panel
' named Menu with one button per visible module: pinned module favourites first, in favourites
' order, then the remaining modules by group. The window-level list _knoppen holds the settings
' button plus every menu button, so ToonScherm and MenuNaFavorieten can move the Active class
' between them. A right-click on a menu button opens a menu to pin, unpin or reorder that module.
' Screens that identify themselves are recorded as recent after layout, and keyboard shortcuts
' reach search, save, new items, new windows and favourites.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Contract
Imports PrivoNix.Data
Imports PrivoNix.Favorieten

Partial Public Class MainWindow
    Inherits Window

    Private Sub NoteerRecentStraks(scherm As Control)
        Dim d = _diensten
        If d?.Gebruiker Is Nothing Then Exit Sub

        ' A screen knows its record only once it has loaded it, so the recording waits for the
        ' first layout pass in which the screen identifies itself. The captured d keeps the
        ' services that were current at this point.
        Dim noteer As EventHandler = Nothing
        ' Runs on every layout pass until VoorScherm finds a favourite for the screen. The handler
        ' removes itself before recording, so each screen is noted at most once. A screen that
        ' never identifies itself keeps the handler attached.
        noteer = Sub(s, e)
                     Dim f = Favorietenlijst.VoorScherm(d, scherm, "")
                     If f Is Nothing Then Exit Sub
                     RemoveHandler scherm.LayoutUpdated, noteer
                     Favorietenlijst.NoteerRecent(d, f)
                 End Sub
        AddHandler scherm.LayoutUpdated, noteer
    End Sub

    Private Sub MenuRechtsklik(knop As Button, m As IModule)
        ' Modules with an empty group get no context menu, matching BouwMenu, which never pins
        ' them.
        If m.Groep = "" Then Exit Sub
        Dim f = Favorietenlijst.VoorModule(_diensten, m.Sleutel)
        If f Is Nothing Then Exit Sub
        Dim isFav = Favorietenlijst.IsFavoriet(f.Sleutel)

        Dim mnuFavoriet As New MenuItem With {
            .Header = If(isFav, Vt("Losmaken (niet meer bij je favorieten)"), Vt("Vastzetten bovenaan (bij je favorieten)"))
        }
        AddHandler mnuFavoriet.Click, Sub() FavorietTogglen(f)

        Dim keuzeMenu As New ContextMenu

        If isFav Then
            Dim alleModules = ZichtbareModules.ToList
            ' Only module favourites whose key ("module:" plus the module key) matches a visible
            ' module count here, so the buttons follow what the menu actually shows.
            Dim moduleFavorieten As List(Of String) = (From x In Favorietenlijst.Favorieten(_diensten)
                                            Where x.Aard = "module"
                                            Where alleModules.Any(Function(am) "module:" & am.Sleutel = x.Sleutel)
                                            Select x.Sleutel).ToList
            Dim appIndex = moduleFavorieten.IndexOf(f.Sleutel)
            ' Up is enabled from the second position on. Down needs a found index that is not the
            ' last; for example with 3 entries only indexes 0 and 1 allow Down, and an index of -1
            ' disables both.
            Dim mnuOmhoog As New MenuItem() With {
                .Header = Vt("Omhoog"),
                .IsEnabled = appIndex > 0
            }
            AddHandler mnuOmhoog.Click, Sub()
                                            VerplaatsFavoriet(f, True)
                                        End Sub
            keuzeMenu.Items.Add(mnuOmhoog)

            Dim mnuOmlaag As New MenuItem() With {
                .Header = Vt("Omlaag"),
                .IsEnabled = appIndex >= 0 AndAlso appIndex < moduleFavorieten.Count - 1
            }
            AddHandler mnuOmlaag.Click, Sub()
                                            VerplaatsFavoriet(f, False)
                                        End Sub
            keuzeMenu.Items.Add(mnuOmlaag)

            keuzeMenu.Items.Add(New Separator())
        End If

        keuzeMenu.Items.Add(mnuFavoriet)

        keuzeMenu.Open(knop)
    End Sub

    ''' <summary>Ctrl+Shift+D: het scherm waar je staat (of zijn lijst of Mijn weergave) bij je favorieten.</summary>
    Private Async Function FavorietHierAsync() As Task
        ' Passes the current content of Inhoud and the active module key; when VoorScherm returns
        ' Nothing the shortcut does nothing.
        Dim f = Favorietenlijst.VoorScherm(_diensten, Me.FindControl(Of ContentControl)("Inhoud").Content, ActieveModule())
        If f IsNot Nothing Then Await Favorietenlijst.VoegToeAsync(_diensten, f)
    End Function

    ''' <summary>Zet een module vast bij de favorieten, of maakt ze weer los.</summary>
    Private Async Sub FavorietTogglen(f As Favoriet)
        ' The current pin state is read at click time, not when the menu was built.
        If Favorietenlijst.IsFavoriet(f.Sleutel) Then
            Await Favorietenlijst.VerwijderAsync(_diensten, f.Sleutel)
        Else
            Await Favorietenlijst.VoegToeAsync(_diensten, f)
        End If
    End Sub

    ''' <summary>
    ''' Verplaatst een vastgezette module een plaats omhoog of omlaag tussen de vastgezette modules
    ''' die in het menu staan.
    ''' </summary>
    Private Async Sub VerplaatsFavoriet(f As Favoriet, omhoog As Boolean)
        ' Example: with pinned menu keys [module:A, module:B, module:C] and f = module:B moving
        ' up, nu is 1 and doel is 0, so B is swapped with A. Moving A up gives doel -1, and moving
        ' C down gives doel 3; both return without a change.
        Dim inMenu = ZichtbareModules().Select(Function(m) "module:" & m.Sleutel).ToList()
        Dim vastgezet = Favorietenlijst.Favorieten(_diensten).Select(Function(x) x.Sleutel).Where(Function(s) inMenu.Contains(s)).ToList()
        Dim nu = vastgezet.IndexOf(f.Sleutel)
        Dim doel = nu + If(omhoog, -1, 1)
        If nu < 0 OrElse doel < 0 OrElse doel >= vastgezet.Count Then Return
        Await Favorietenlijst.WisselAsync(_diensten, f.Sleutel, vastgezet(doel))
    End Sub

    Private Sub MenuNaFavorieten()
        If _diensten?.Gebruiker Is Nothing Then Exit Sub

        ' The active key is read before rebuilding, because BouwMenu replaces every button and the
        ' new ones start without the Active class.
        Dim activeSleutel = ActieveModule()

        BouwMenu()

        For Each btn In _knoppen
            If CStr(btn.Tag) = activeSleutel AndAlso Not btn.Classes.Contains("Active") Then
                btn.Classes.Add("Active")
            End If
        Next
    End Sub

    Private Sub BouwMenu()
        Dim pnlMenu = Me.FindControl(Of StackPanel)("Menu")
        ' Clears both the panel and _knoppen so the rebuild never leaves duplicates.
        pnlMenu.Children.Clear()
        _knoppen.Clear()

        ' The settings button lives outside the Menu panel but is listed so the Active-class loops
        ' also cover it.
        _knoppen.Add(Me.FindControl(Of Button)("BtnInstellingen"))

        Dim alleZichtbare = ZichtbareModules.ToList()

        ' Eerst de favorieten verzamelen
        Dim favorietenMenus As New List(Of IModule)
        ' Without services no favourites are read, and every module appears only in its group.
        If _diensten IsNot Nothing Then
            For Each fav In (From f In Favorietenlijst.Favorieten(_diensten)
                             Where f.Aard = "module")
                Dim m = alleZichtbare.FirstOrDefault(Function(x) "module:" & x.Sleutel = fav.Sleutel)
                ' A favourite whose module is hidden, or has an empty group, is skipped and does
                ' not show as pinned.
                If m IsNot Nothing AndAlso m.Groep <> "" Then favorietenMenus.Add(m)
            Next
        End If
        Dim maakKnop As New Func(Of IModule, Button)(Function(m)
                                                        Dim knopInhoud As New StackPanel With {.Orientation = Layout.Orientation.Horizontal, .Spacing = 12}
                                                        knopInhoud.Children.Add(Iconen.Maak(m.Icoon, 18, ""))
                                                        knopInhoud.Children.Add(New TextBlock With {.Text = m.Titel, .VerticalAlignment = VerticalAlignment.Center})

                                                        Dim knop As New Button With {.Tag = m.Sleutel, .Content = knopInhoud}
                                                        knop.Classes.Add("MenuButton")
                                                        ' The key is read back from the sender's Tag, so the
                                                        ' click always shows the module the button was made
                                                        ' for.
                                                        AddHandler knop.Click, Sub(s, e) Toon(CStr(CType(s, Button).Tag))
                                                        AddHandler knop.PointerReleased, Sub(sender As Object, e As PointerReleasedEventArgs)
                                                                                             ' Only a right-button release that nothing else
                                                                                             ' handled opens the context menu, and marking it
                                                                                             ' handled stops further processing.
                                                                                             If e.InitialPressMouseButton = MouseButton.Right AndAlso Not e.Handled Then
                                                                                                 MenuRechtsklik(knop, m)
                                                                                                 e.Handled = True
                                                                                             End If
                                                                                         End Sub

                                                        Return knop
                                                    End Function)
        Dim alEenGroep = False

        ' The first call only sets the flag, so no separator appears before the first group
        ' header. Every later call adds a black Border, including the final one after the last
        ' group. With two named groups that gives one Border between them and one at the end.
        Dim voegScheidingToe As New Action(Sub()
                                      If Not alEenGroep Then alEenGroep = True : Exit Sub
                                      pnlMenu.Children.Add(New Border With {.Background = Brushes.Black})
                                  End Sub)
        ' Pinned modules come first, in the order of the favourites.
        For Each m In favorietenMenus
            Dim btn = maakKnop(m)
            pnlMenu.Children.Add(btn)
            _knoppen.Add(btn)
        Next
        ' Pinned modules are left out here so they appear only once. Groups keep the order of
        ' their first module, and the empty group gets buttons without a header or separator.
        Dim gegroepeerd = alleZichtbare.Where(Function(m) Not favorietenMenus.Contains(m)).GroupBy(Function(m) m.Groep)
        For Each g In gegroepeerd
            If g.Key <> "" Then
                voegScheidingToe()
                Dim groepKop As New TextBlock With {.Text = g.Key}
                groepKop.Classes.Add("MenuGroep")
                pnlMenu.Children.Add(groepKop)
            End If
            For Each m In g
                Dim btn = maakKnop(m)
                pnlMenu.Children.Add(btn)
                _knoppen.Add(btn)
            Next
        Next

        voegScheidingToe()
    End Sub

    Public Sub Toon(sleutel As String)
        ToonScherm(sleutel)
    End Sub

    Public Sub ToonHandleiding(Optional sleutel As String = "")
        Dim inhoud As ContentControl = Me.FindControl(Of ContentControl)("Inhoud")
        inhoud.Content = New HandleidingView(sleutel)
    End Sub

    Private Function ToonScherm(sleutel As String) As Control
        Dim inhoud As ContentControl = Me.FindControl(Of ContentControl)("Inhoud")

        ' Settings is not a module: it gets its own view and leaves _moduleScherm unchanged.
        If sleutel = "Instellingen" Then
            inhoud.Content = New InstellingenView(Me)
        Else
            Dim gekozenModule = ZichtbareModules().FirstOrDefault(Function(m) m.Sleutel = sleutel)
            ' An unknown key returns Nothing and leaves the content and the button states as they
            ' were.
            If gekozenModule Is Nothing Then Return Nothing
            inhoud.Content = gekozenModule.MaakScherm(_diensten)
            _moduleScherm = inhoud.Content
        End If

        For Each btn In _knoppen
            If CStr(btn.Tag) = sleutel Then
                ' The button whose Tag equals the key is marked Active and all others lose it;
                ' when no Tag matches, none stays Active.
                If Not btn.Classes.Contains("Active") Then btn.Classes.Add("Active")
            Else
                btn.Classes.Remove("Active")
            End If
        Next
        Return TryCast(inhoud.Content, Control)
    End Function

#Region "Event handlers"

    Private Sub DeferHoudInBeeld(sender As Object, e As EventArgs)
        ' Queued at Background priority, so HoudInBeeld runs after dispatcher work of higher
        ' priority that is already pending.
        Dispatcher.UIThread.Post(AddressOf HoudInBeeld, DispatcherPriority.Background)
    End Sub

    Private Sub OpenSettings(sender As Object, e As RoutedEventArgs)
        Toon("Instellingen")
    End Sub

    Private Sub OnLogoutClicked(sender As Object, e As RoutedEventArgs)
        Afmelden()
    End Sub

    Private Sub OnFavoritesClicked(sender As Object, e As RoutedEventArgs)
        ToonFavorieten()
    End Sub

    Private Sub OnBackClicked(sender As Object, e As RoutedEventArgs)
        Navigatiegeschiedenis.Van(Me)?.Terug()
    End Sub

    Private Sub OnForwardClicked(sender As Object, e As RoutedEventArgs)
        Navigatiegeschiedenis.Van(Me)?.Vooruit()
    End Sub

    Private Sub OpenChat(sender As Object, e As RoutedEventArgs)
        Toon("Chat")
    End Sub

    Private Sub OnContentPropertyChanged(sender As Object, e As AvaloniaPropertyChangedEventArgs)
        ' Only content implementing IHerkenbaar is recorded as recent.
        If e.Property Is ContentControl.ContentProperty AndAlso TypeOf e.NewValue Is IHerkenbaar Then
            NoteerRecentStraks(CType(e.NewValue, Control))
        End If
    End Sub

    Private Overloads Sub OnKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.K AndAlso e.KeyModifiers.HasFlag(KeyModifiers.Control) Then
            Dim zoeker = Me.FindControl(Of ZoekVak)("AppZoeker")
            ' While the search box is hidden the key stays unhandled.
            If Not zoeker.IsVisible Then Exit Sub
            e.Handled = True
            zoeker.Focus2()

        ElseIf e.Key = Key.S AndAlso e.KeyModifiers.HasFlag(KeyModifiers.Control) Then
            ' The key counts as handled only when BewaarKnopKlikken reports that it acted.
            e.Handled = BewaarKnopKlikken()

        ElseIf e.Key = Key.D AndAlso e.KeyModifiers = (KeyModifiers.Control Or KeyModifiers.Shift) Then
            If _diensten?.Gebruiker Is Nothing Then Exit Sub
            e.Handled = True
            FavorietHierAsync()

        ElseIf e.KeyModifiers = KeyModifiers.Control AndAlso
               (e.Key >= Key.D1 AndAlso e.Key <= Key.D9 OrElse
                e.Key >= Key.NumPad1 AndAlso e.Key <= Key.NumPad9) Then

            If _diensten?.Gebruiker Is Nothing Then Exit Sub
            ' Favourite shortcuts are ignored while the DialoogLaag grid is visible.
            If Me.FindControl(Of Grid)("DialoogLaag").IsVisible Then Exit Sub

            Dim lijst = Favorietenlijst.Favorieten(_diensten)
            ' Ctrl+1 maps to index 0 and Ctrl+9 to index 8; for example Ctrl+3 gives D3 minus D1 =
            ' 2, the third favourite. Keys past the end of the list are left unhandled.
            Dim index = If(e.Key >= Key.NumPad1, e.Key - Key.NumPad1, e.Key - Key.D1)
            If index >= lijst.Count Then Exit Sub

            e.Handled = True
            Favorietenlijst.Openen(_diensten, lijst(index))
            Exit Sub
        ElseIf e.Key = Key.N AndAlso e.KeyModifiers.HasFlag(KeyModifiers.Control) AndAlso e.KeyModifiers.HasFlag(KeyModifiers.Shift) Then
            If _diensten?.Gebruiker Is Nothing Then Exit Sub
            e.Handled = True
            _diensten.NieuwVenster(Nothing)
        ElseIf e.Key = Key.N AndAlso e.KeyModifiers.HasFlag(KeyModifiers.Control) Then

            e.Handled = NieuwKnopKlikken()
        End If
    End Sub

    Private Overloads Sub OnClosed(sender As Object, e As EventArgs)
        ' Nothing happens when no services are set.
        _diensten?.SluitVensters()
    End Sub

    Private Function IsOtherVisibleWindow(x As Window) As Boolean
        ' True for any window other than this one that is currently visible.
        Return x IsNot Me AndAlso x.IsVisible
    End Function

    Private Sub RaiseOpenedEvent(e As EventArgs)
        MyBase.OnOpened(e)
    End Sub

#End Region

End Class
