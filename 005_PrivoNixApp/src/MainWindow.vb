' Main window of the application: the constructor wires the toolbar buttons, keyboard shortcuts
' and the "Inhoud" content host, then calls Herstart. Herstart builds a Diensten from the current
' settings, hands it delegates back into this window, and ends in Afmelden, which shows setup,
' settings or the sign-in screen. A sign-in runs through Aangemeld into AangemeldAsync, which
' loads extensions and favourites, reveals the signed-in controls, starts chat, calls and
' automations, and opens what the start parameters ask for only once. Every screen change goes
' through the Content of "Inhoud", so the handlers on its PropertyChanged see each navigation.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Controls.Shapes
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports Avalonia.VisualTree
Imports PrivoNix.Aanmelding
Imports PrivoNix.Data.Beheer

''' <summary>
''' Het werkblad: een venster met aan de linkerrand de modules en rechts het scherm
''' van de gekozen module.
''' </summary>
Partial Public Class MainWindow
    Inherits Window

    ' De knoppen waarin het menu bestaat; voor het markeren van de gekozen module.
    Private ReadOnly _knoppen As New List(Of Button)

    ''' <summary>
    ''' Nothing while no database is configured; Herstart replaces it, and the null-conditional
    ''' calls throughout the window depend on that.
    ''' </summary>
    Private _diensten As Diensten

    ''' <summary>
    ''' Set once the navigation history's Gewijzigd event has a handler, so repeated Herstart calls
    ''' subscribe only the first time.
    ''' </summary>
    Private _navKnoppen As Boolean

    ''' <summary>
    ''' Modules built from the own tables by VernieuwEigenModulesAsync; ZichtbareModules appends
    ''' them to the built-in modules.
    ''' </summary>
    Private _eigenModules As New List(Of IModule)

    ' Het module-scherm dat nu op deze plaats staat.
    Private _moduleScherm As Object

    ''' <summary>
    ''' Current services, or Nothing before a database is configured.
    ''' </summary>
    Public ReadOnly Property Diensten As Diensten
        Get
            Return _diensten
        End Get
    End Property

    Public Sub New()
        ' The link handler is shared: it gets the help button and content host below, and its
        ' handlers listen to content changes, help clicks and key presses.
        Dim link As New ContentLinkHandler(Nothing)
        link.Owner = Me

        InitializeXaml(Me)

        ' Posted at Background priority, so HoudInBeeld runs after the screen change and pending
        ' higher-priority work are handled, not inside the Changed event itself.
        AddHandler Screens.Changed, Sub(s, e) Dispatcher.UIThread.Post(AddressOf HoudInBeeld, DispatcherPriority.Background)

        Me.FindControl(Of ContentControl)("IcoonInstellingen").Content = Iconen.Maak("instellingen", 18, "")
        AddHandler Me.FindControl(Of Button)("BtnInstellingen").Click, Sub(s, e) Toon("Instellingen")
        AddHandler Me.FindControl(Of Button)("BtnAfmelden").Click, Sub(s, e) Afmelden()

        Dim taalKnop As LanguageButtonHandler = Nothing
        ' Each LanguageButtonHandler receives the previous one in its constructor, so the second
        ' instance is built with the first; index 1 pairs with BtnTaalNl and 2 with BtnTaalFr, the
        ' same pairs ToonTaalKeuze uses.
        For Each keuze In {(1, "BtnTaalNl"), (2, "BtnTaalFr")}
            taalKnop = New LanguageButtonHandler(taalKnop)
            taalKnop.Host = link
            taalKnop.LanguageIndex = keuze.Item1
            AddHandler Me.FindControl(Of Button)(keuze.Item2).Click, AddressOf taalKnop.OnClick
        Next
        ToolTip.SetTip(Me.FindControl(Of Button)("BtnTaalNl"), "Nederlands")
        ToolTip.SetTip(Me.FindControl(Of Button)("BtnTaalFr"), "Français")

        Me.FindControl(Of ContentControl)("IcoonChat").Content = Iconen.Maak("chat", 19, "#0A72C2")
        Me.FindControl(Of Button)("BtnVenster").Content = Iconen.Maak("venster", 17, "")
        ' Does nothing while no database is configured, because _diensten is Nothing then.
        AddHandler Me.FindControl(Of Button)("BtnVenster").Click, Sub(s, e) _diensten?.NieuwVenster(Nothing)

        Dim favKnop = Me.FindControl(Of Button)("BtnFavorieten")
        With favKnop
            .Content = New TextBlock With {
                .Text = "★",
                .Foreground = Thema.Borstel("#0A72C2"),
                .FontSize = 18,
                .VerticalAlignment = VerticalAlignment.Center}
        End With
        ToolTip.SetTip(favKnop, "Je favorieten en wat je recent opende (ook Ctrl+K met een leeg zoekvak). Ctrl+Shift+D: het scherm waar je staat bij je favorieten, ook een lijst met filter of je Mijn weergave. Ctrl+1 … Ctrl+9: je eerste negen favorieten.")
        AddHandler favKnop.Click, Sub(s, e) ToonFavorieten()

        ' Van returns Nothing until Herstart has called Navigatiegeschiedenis.Koppel, and the ?.
        ' makes the click a no-op in that case.
        AddHandler Me.FindControl(Of Button)("BtnNavTerug").Click, Sub(s, e) Navigatiegeschiedenis.Van(Me)?.Terug()
        AddHandler Me.FindControl(Of Button)("BtnNavVooruit").Click, Sub(s, e) Navigatiegeschiedenis.Van(Me)?.Vooruit()
        AddHandler Me.FindControl(Of Button)("BtnChat").Click, Sub(s, e) Toon("Chat")

        link.LinkButton = Me.FindControl(Of Button)("BtnHulp")
        Dim paneel As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 6}
        paneel.Children.Add(Iconen.Maak("boek", 15, "#0A72C2"))
        paneel.Children.Add(New TextBlock With {
            .Text = "Handleiding",
            .Foreground = Thema.Borstel("#0A72C2"),
            .FontWeight = FontWeight.SemiBold,
            .VerticalAlignment = VerticalAlignment.Center})
        link.LinkButton.Content = paneel
        ToolTip.SetTip(link.LinkButton, "De handleiding bij dit scherm, op de juiste plaats (F1)")

        link.ContentHost = Me.FindControl(Of ContentControl)("Inhoud")
        ' Two handlers listen to the same event: the link handler first, then the one below.
        AddHandler link.ContentHost.PropertyChanged, AddressOf link.OnPropertyChanged
        AddHandler link.ContentHost.PropertyChanged,
            Sub(s, e)
                ' Only content that implements IHerkenbaar reaches NoteerRecentStraks; setup,
                ' settings and sign-in screens that do not implement it are left out.
                If e.Property Is ContentControl.ContentProperty AndAlso TypeOf e.NewValue Is IHerkenbaar Then
                    NoteerRecentStraks(DirectCast(e.NewValue, Control))
                End If
            End Sub
        AddHandler link.LinkButton.Click, AddressOf link.OnLinkClick
        ' Registered before the shortcut handler below, so it sees each key press first.
        AddHandler KeyDown, AddressOf link.OnKeyDown

        AddHandler KeyDown,
            Sub(s, e)
                ' HasFlag also matches Ctrl+Shift+K; the key is left unhandled when the search box
                ' is hidden, which is the case while signed out.
                If e.Key = Key.K AndAlso e.KeyModifiers.HasFlag(KeyModifiers.Control) Then
                    Dim zoeker = Me.FindControl(Of ZoekVak)("AppZoeker")
                    If zoeker.IsVisible Then
                        e.Handled = True
                        zoeker.Focus2()
                    End If
                ElseIf e.Key = Key.S AndAlso e.KeyModifiers.HasFlag(KeyModifiers.Control) Then
                    ' Handled only when a Save button was found and clicked, so Ctrl+S otherwise
                    ' continues to other handlers.
                    e.Handled = BewaarKnopKlikken()
                ElseIf e.Key = Key.D AndAlso e.KeyModifiers = (KeyModifiers.Control Or KeyModifiers.Shift) Then
                    If _diensten?.Gebruiker IsNot Nothing Then
                        e.Handled = True
                        FavorietHierAsync()
                    End If
                ElseIf e.KeyModifiers = KeyModifiers.Control AndAlso
                       ((e.Key >= Key.D1 AndAlso e.Key <= Key.D9) OrElse (e.Key >= Key.NumPad1 AndAlso e.Key <= Key.NumPad9)) Then
                    ' Without a user or while the dialog layer is shown the key stays unhandled
                    ' and no favourite opens.
                    If _diensten?.Gebruiker Is Nothing OrElse Me.FindControl(Of Grid)("DialoogLaag").IsVisible Then Return
                    Dim favorieten = Favorietenlijst.Favorieten(_diensten)
                    ' Relies on the top-row digit keys sorting below NumPad1 in the Key enum; for
                    ' example Ctrl+3 gives D3 − D1 = 2, the third favourite, and NumPad3 gives the
                    ' same.
                    Dim nr As Integer = If(e.Key >= Key.NumPad1, CInt(e.Key) - CInt(Key.NumPad1), CInt(e.Key) - CInt(Key.D1))
                    ' With fewer favourites than the digit the key is ignored, e.g. Ctrl+5 with
                    ' three favourites.
                    If nr >= favorieten.Count Then Return
                    e.Handled = True
                    Favorietenlijst.Openen(_diensten, favorieten(nr))
                ElseIf e.Key = Key.N AndAlso e.KeyModifiers.HasFlag(KeyModifiers.Control) AndAlso e.KeyModifiers.HasFlag(KeyModifiers.Shift) Then
                    If _diensten?.Gebruiker IsNot Nothing Then
                        e.Handled = True
                        _diensten.NieuwVenster(Nothing)
                    End If
                ElseIf e.Key = Key.N AndAlso e.KeyModifiers.HasFlag(KeyModifiers.Control) Then
                    e.Handled = NieuwKnopKlikken()
                End If
            End Sub

        ' A change of the favourites (pin, unpin, move) rebuilds the menu.
        Favorietenlijst.Gewijzigd.Add(AddressOf MenuNaFavorieten)
        ' Called last, after every control and handler above exists, because Herstart and Afmelden
        ' look up and change those controls.
        Herstart()
        ' Closing the main window closes the other windows of the current Diensten.
        AddHandler Closed, Sub(s, e) _diensten?.SluitVensters()
    End Sub

    ''' <summary>
    ''' Clicks the Save button nearest to the keyboard focus, so the Save of the panel being edited
    ''' wins over another Save on the same screen. Returns False while a dialog is shown, so the
    ''' dialog keeps the shortcut.
    ''' </summary>
    Private Function BewaarKnopKlikken() As Boolean
        If Me.FindControl(Of Grid)("DialoogLaag").IsVisible Then Return False

        Dim inhoud = Me.FindControl(Of ContentControl)("Inhoud")
        Dim isBewaar = Function(b As Button) b.Classes.Contains("Bewaar") AndAlso b.IsEffectivelyVisible AndAlso b.IsEffectivelyEnabled
        Dim knop As Button = Nothing
        ' FocusManager may be Nothing, and a focused element that is not a Visual ends the walk
        ' immediately.
        Dim v As Visual = TryCast(FocusManager?.GetFocusedElement(), Visual)
        ' Walks from the focused element up through its ancestors, searching each one's
        ' descendants for a visible, enabled button with class "Bewaar"; the walk stops at
        ' "Inhoud", or climbs to the window root if the focus lies outside it.
        Do While v IsNot Nothing AndAlso knop Is Nothing
            knop = v.GetVisualDescendants().OfType(Of Button)().FirstOrDefault(isBewaar)
            If v Is inhoud Then Exit Do
            v = v.GetVisualParent()
        Loop
        If knop Is Nothing Then
            ' Fallback when nothing was focused or no Save was found near the focus: the first
            ' matching button anywhere in the screen, in visual tree order.
            knop = inhoud.GetVisualDescendants().OfType(Of Button)().FirstOrDefault(isBewaar)
        End If
        If knop Is Nothing Then Return False
        ' Raises the routed Click event on the button, so the same Click handlers run as for a
        ' mouse click.
        knop.RaiseEvent(New RoutedEventArgs(Button.ClickEvent))
        Return True
    End Function

    Private Sub NieuwVensterKlik(sender As Object, e As RoutedEventArgs)
        _diensten?.NieuwVenster(Nothing)
    End Sub

    ''' <summary>
    ''' Clicks the first visible, enabled button with class "Nieuw" in the current screen; used by
    ''' Ctrl+N and handed to Diensten as KlikNieuw. False when none exists or a dialog is shown.
    ''' </summary>
    Private Function NieuwKnopKlikken() As Boolean
        If Me.FindControl(Of Grid)("DialoogLaag").IsVisible Then Return False

        Dim knop = Me.FindControl(Of ContentControl)("Inhoud").GetVisualDescendants().OfType(Of Button)().
            FirstOrDefault(Function(b) b.Classes.Contains("Nieuw") AndAlso b.IsEffectivelyVisible AndAlso b.IsEffectivelyEnabled)
        If knop Is Nothing Then Return False
        knop.RaiseEvent(New RoutedEventArgs(Button.ClickEvent))
        Return True
    End Function

    ''' <summary>
    ''' Rebuilds everything from the current settings: the database label, a new Diensten with its
    ''' delegates, and finally the signed-out state through Afmelden.
    ''' </summary>
    Public Sub Herstart()
        Dim inst = Instellingen.Huidig
        Me.FindControl(Of TextBlock)("TxtBron").Text = If(inst.IsIngesteld, inst.Database, "nog niet ingesteld")
        ' A non-empty result from Testomgeving.EchteNaam marks the database as a test environment;
        ' the label then gets fixed orange brushes and a translated TESTOMGEVING suffix.
        Dim isTest As Boolean = inst.IsIngesteld AndAlso Testomgeving.EchteNaam(inst.Database) <> ""
        Dim label = Me.FindControl(Of Border)("BronLabel")
        If isTest Then
            label.Background = Thema.Borstel("#FDF1E3")
            label.BorderBrush = Thema.Borstel("#E0A33A")
            Me.FindControl(Of Ellipse)("BronStip").Fill = Thema.Borstel("#C9820A")
            Me.FindControl(Of TextBlock)("TxtBron").Text = inst.Database & "  ·  " & VertaalFuncties.Vt("TESTOMGEVING")
        Else
            ' The normal look binds to theme resources rather than fixed colours, so the label
            ' follows theme changes.
            label.Bind(Border.BackgroundProperty, label.GetResourceObservable("SurfaceSoft"))
            label.Bind(Border.BorderBrushProperty, label.GetResourceObservable("Line"))
            Dim stip = Me.FindControl(Of Ellipse)("BronStip")
            stip.Bind(Shape.FillProperty, stip.GetResourceObservable("AppGreen"))
        End If
        ToolTip.SetTip(Me.FindControl(Of Border)("BronLabel"),
            If(inst.IsIngesteld, VertaalFuncties.VtF($"Database {inst.Database} op {inst.Server}"), "Kies de database in Instellingen."))

        ' Windows of the previous Diensten are closed before it is replaced, because later
        ' SluitVensters calls reach only the new one.
        _diensten?.SluitVensters()
        _diensten = If(inst.IsIngesteld, New Diensten(inst), Nothing)
        EigenWeergave.Diensten = _diensten
        If _diensten IsNot Nothing Then
            Dim warmup As New DatabaseWarmup()
            warmup.Owner = Me
            warmup.Database = _diensten.Database
            ' The warm-up runs on a thread-pool thread so the window does not wait for the
            ' database.
            Task.Run(New Func(Of Task)(AddressOf warmup.WarmUpDatabaseAsync))
            ' Navigation only sets the content of "Inhoud"; the PropertyChanged handlers from the
            ' constructor then react to the new screen.
            _diensten.Navigeer = Sub(c) Me.FindControl(Of ContentControl)("Inhoud").Content = c
            Navigatiegeschiedenis.Koppel(Me, Me.FindControl(Of ContentControl)("Inhoud"))
            warmup.History = Navigatiegeschiedenis.Van(Me)
            ' The Gewijzigd handler is added only on the first Herstart with a history, so it
            ' comes from the first warmup object; later warmups get History but no new
            ' subscription.
            If warmup.History IsNot Nothing AndAlso Not _navKnoppen Then
                _navKnoppen = True
                AddHandler warmup.History.Gewijzigd, AddressOf warmup.OnNavigationChanged
                Me.FindControl(Of Button)("BtnNavVooruit").IsEnabled = warmup.History.KanVooruit
            End If
            _diensten.Hoofdvenster = Me
            _diensten.ToonModule = AddressOf ToonScherm
            _diensten.Modules = AddressOf ZichtbareModules
            _diensten.KlikNieuw = AddressOf NieuwKnopKlikken
            _diensten.MenuVernieuwen = AddressOf BouwMenu
        End If
        ' Each restart ends signed out, so a changed database always asks for a new sign-in.
        Afmelden()
    End Sub

    Private Sub HoudInBeeld()
        Vensterplaats.HoudInBeeld(Me)
    End Sub

    ''' <summary>
    ''' Returns the window to its signed-out state: closes other windows, stops chat, calls and
    ''' automations, clears the user, hides the signed-in controls and rebuilds the menu, which
    ''' ZichtbareModules leaves empty without a user.
    ''' </summary>
    Private Sub Afmelden()
        _diensten?.SluitVensters()
        Me.FindControl(Of Button)("BtnFavorieten").IsVisible = False
        Me.FindControl(Of Button)("BtnVenster").IsVisible = False
        Automatisaties.Stopzetten()
        Oproepen.Stoppen()
        ChatMelder.Stoppen()
        Me.FindControl(Of Button)("BtnChat").IsVisible = False
        If _diensten IsNot Nothing Then
            _diensten.Gebruiker = Nothing
        End If
        BouwMenu()
        Me.FindControl(Of TextBlock)("TxtGebruiker").Text = ""
        Me.FindControl(Of Button)("BtnAfmelden").IsVisible = False
        Me.FindControl(Of Border)("TaalKeuze").IsVisible = False
        Me.FindControl(Of Button)("BtnNavTerug").IsVisible = False
        Me.FindControl(Of Button)("BtnNavVooruit").IsVisible = False
        Me.FindControl(Of ZoekVak)("AppZoeker").IsVisible = False
        ' Without a database the setup screen is shown when Program.Schermafdruk is empty and
        ' TaltenixZoeker.LocBestanden finds at least one entry; otherwise the settings screen.
        If _diensten Is Nothing Then
            If Program.Schermafdruk = "" AndAlso TaltenixZoeker.LocBestanden().Count > 0 Then
                Me.FindControl(Of ContentControl)("Inhoud").Content = New OpzetView(Me)
                Return
            End If
            Toon("Instellingen")
            Return
        End If
        ' The sign-in screen calls Aangemeld with the signed-in user.
        Me.FindControl(Of ContentControl)("Inhoud").Content = New AanmeldView(_diensten, AddressOf Aangemeld)
    End Sub

    Private Sub Aangemeld(g As Gebruiker)
        ' Aanmelden again (Enter, a click) while the first sign-in still loads signs in only once: a second
        ' AangemeldAsync would show Mijn werk over what the start parameters opened.
        If _diensten.Gebruiker IsNot Nothing Then Return
        AangemeldAsync(g)
    End Sub

    ' Of de schermen die de startparameters vragen al geopend zijn (enkel bij de eerste aanmelding).
    Private _startGeopend As Boolean

    ''' <summary>
    ''' Na het aanmelden: de gebruiker zetten, de extensies en favorieten laden, het menu bouwen,
    ''' chat, oproepen en automatisaties starten, het onderhoudscontract laten nakijken en openen wat
    ''' de startparameters vragen (anders Mijn werk).
    ''' </summary>
    Private Async Function AangemeldAsync(g As Gebruiker) As Task
        ' Local copy of _diensten, so the whole sign-in keeps using the same Diensten.
        Dim d = _diensten
        ' Set before the first Await, which is what lets the guard in Aangemeld reject a second
        ' sign-in while this one is still loading.
        d.Gebruiker = g
        Try
            Await d.LaadExtensiesAsync()
        Catch ex As Exception
            ' Like the extension key, the extensions never block the start: without them the base
            ' version is shown.
            Foutvanger.Schrijf(ex, "Extensies laden")
        End Try
        ' Favourites are loaded before BouwMenu and the Ctrl+1…9 shortcuts can use them.
        Await Favorietenlijst.LaadAsync(d)

        Me.FindControl(Of TextBlock)("TxtGebruiker").Text = g.Naam
        For Each naam In {"BtnAfmelden", "BtnFavorieten", "BtnVenster", "BtnNavTerug", "BtnNavVooruit"}
            Me.FindControl(Of Button)(naam).IsVisible = True
        Next
        Me.FindControl(Of Border)("TaalKeuze").IsVisible = True
        Dim zoeker = Me.FindControl(Of ZoekVak)("AppZoeker")
        AppZoeken.Koppel(zoeker, d, True)
        zoeker.IsVisible = True
        ' Applied before BouwMenu, so the menu is built in the signed-in user's language.
        PasTaalToe()
        BouwMenu()

        StartChat()
        Oproepen.Start(d, Me.FindControl(Of StackPanel)("ChatPopups"))
        Automatisaties.Start(d)
        Licentiecontrole.StartOpAchtergrond(d)

        ' OrElse skips OpenGevraagd once _startGeopend is True, so later sign-ins always open the
        ' start screen and ignore the start parameters.
        If _startGeopend OrElse Not OpenGevraagd(d) Then Toon("Start")
        _startGeopend = True
        ' The own tables come into the menu last, so the first screen does not wait for them.
        Await VernieuwEigenModulesAsync()
    End Function

    ''' <summary>
    ''' Opent wat de startparameters vragen (--relatie, --factuur, --bon, --werkbon, --offerte,
    ''' --project, --onderhoud, --vordering met --id, --grote-offerte, --bestelbon, --aankoopfactuur,
    ''' --beheer met --id). False als er niets gevraagd is.
    ''' </summary>
    Private Function OpenGevraagd(d As Diensten) As Boolean
        ' The parameters are checked in this order and only the first one set is opened; a new
        ' relation by VAT number comes before an existing one.
        If Program.NieuweRelatieBtw <> "" Then
            d.Ga(New RelatieFicheView(d, 0, Program.NieuweRelatieBtw))
        ElseIf Program.OpenRelatie <> 0 Then
            ' --tab counts the fiche's tabs from 0 (Overzicht); the fiche takes the tab's name.
            d.Ga(New RelatieFicheView(d, Program.OpenRelatie, "", {"TabOverzicht", "TabAlgemeen", "TabContacten", "TabAdressen", "TabDocumenten",
                 "TabBestanden", "TabOnderhoud", "TabPrijsafspraak", "TabTickets", "TabDeals"}.ElementAtOrDefault(Program.OpenTab)))
        ElseIf Program.OpenFactuur <> "" Then
            d.Ga(VerkoopdocumentView.Factuur(d, Program.OpenFactuur))
        ElseIf Program.OpenBon <> "" Then
            d.Ga(VerkoopdocumentView.Leveringsbon(d, Program.OpenBon))
        ElseIf Program.OpenWerkbon <> "" Then
            d.Ga(VerkoopdocumentView.Werkbon(d, Program.OpenWerkbon))
        ElseIf Program.OpenOfferte <> "" Then
            d.Ga(VerkoopdocumentView.Offerte(d, Program.OpenOfferte))
        ElseIf Program.OpenProject <> "" Then
            d.Ga(New ProjectFicheView(d, Program.OpenProject))
        ElseIf Program.OpenOnderhoud = "lijst" Then
            ' The overview itself reads OpenOnderhoud and OpenTab for its tab.
            Toon("Onderhoud")
        ElseIf Program.OpenOnderhoud <> "" Then
            d.Ga(New OnderhoudFicheView(d, Program.OpenOnderhoud))
        ElseIf Program.OpenVordering <> "" Then
            d.Ga(New VorderingView(d, Program.OpenVordering, Program.OpenId))
        ElseIf Program.OpenGroteOfferte <> "" Then
            d.Ga(New OfferteView(d, Program.OpenGroteOfferte))
        ElseIf Program.OpenBestelbon <> "" Then
            d.Ga(New BestelbonView(d, Program.OpenBestelbon))
        ElseIf Program.OpenAankoopfactuur <> "" Then
            ' Val reads the leading number, so "12abc" opens invoice 12 and text without digits
            ' gives 0.
            d.Ga(New AankoopfactuurView(d, CInt(Val(Program.OpenAankoopfactuur))))
        ElseIf Program.OpenBeheer <> "" Then
            ' Artikels en elementen, on the tab with this title (Materiaal, Arbeid, Elementen, ..., Boekhoudkoppeling).
            d.Ga(New BeheerView(d, Program.OpenBeheer, Program.OpenId))
        Else
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Shows the chat button and starts ChatMelder; the badge is subscribed to Bijgewerkt only when
    ''' ChatMelder.Huidig exists after Start.
    ''' </summary>
    Private Sub StartChat()
        Dim badge As New ChatBadgeHandler()
        badge.Window = Me
        badge.ChatButton = Me.FindControl(Of Button)("BtnChat")
        badge.ChatButton.IsVisible = True
        ChatMelder.Start(_diensten, Me, Me.FindControl(Of StackPanel)("ChatPopups"))
        If ChatMelder.Huidig IsNot Nothing Then
            AddHandler ChatMelder.Huidig.Bijgewerkt, AddressOf badge.OnUnreadChanged
        End If
    End Sub

    ''' <summary>
    ''' Empty without a signed-in user. Otherwise the built-in modules followed by the own-table
    ''' modules, keeping those that are visible for this Diensten; the stable OrderBy keeps built-in
    ''' modules before own ones when Volgorde ties.
    ''' </summary>
    Private Function ZichtbareModules() As IEnumerable(Of IModule)
        If _diensten?.Gebruiker Is Nothing Then
            Return Enumerable.Empty(Of IModule)()
        End If
        Return Modules.Alle.Concat(_eigenModules).
            Where(Function(m) m.Zichtbaar(_diensten)).
            OrderBy(Function(m) m.Volgorde)
    End Function

    ''' <summary>
    ''' Reads the own tables again and rebuilds the menu, so a new or changed table shows as a
    ''' module (EigenTabelModule.Maak).
    ''' </summary>
    Public Async Function VernieuwEigenModulesAsync() As Task
        ' Signed out there is nothing to read; the list is replaced as a whole, then
        ' MenuNaFavorieten rebuilds the menu.
        If _diensten?.Gebruiker Is Nothing Then Return
        _eigenModules = EigenTabelModule.Maak(Await _diensten.EigenTabellen.TabellenAsync(), Modules.Alle)
        MenuNaFavorieten()
    End Function

    ''' <summary>
    ''' Only a real change saves the language and reapplies it; the module screen is rebuilt only if
    ''' "Inhoud" still shows it and a menu button is active, so an opened fiche is not replaced.
    ''' </summary>
    Private Sub KiesTaal(taal As Integer)
        If taal <> Vertaling.Taal Then
            Instellingen.BewaarTaal(taal, taal)
            PasTaalToe()

            Dim inhoud = Me.FindControl(Of ContentControl)("Inhoud")
            Dim moduleTag As String = ActieveModule()
            If _moduleScherm IsNot Nothing AndAlso
               inhoud.Content Is _moduleScherm AndAlso
               Not String.IsNullOrEmpty(moduleTag) Then

                ToonScherm(moduleTag)
            End If
        End If
    End Sub

    Private Sub ToonTaalKeuze()
        For Each keuze In {(1, "BtnTaalNl"), (2, "BtnTaalFr")}
            Dim knop = Me.FindControl(Of Button)(keuze.Item2)
            If knop IsNot Nothing Then
                Dim actief As Boolean = Vertaling.Taal = keuze.Item1
                knop.FontWeight = If(actief, FontWeight.Bold, FontWeight.Normal)
                If actief Then
                    knop.Foreground = Thema.Borstel("#0A72C2")
                Else
                    ' ClearValue, rather than setting another brush, lets the inactive button fall
                    ' back to its style's foreground.
                    knop.ClearValue(TemplatedControl.ForegroundProperty)
                End If
            End If
        Next
    End Sub

    Public Sub PasTaalToe()
        Dim ingelogd As Gebruiker = _diensten?.Gebruiker
        Dim inst = Instellingen.Huidig
        ' Precedence: the signed-in user's language through TaalVoor; otherwise ErpTaal when it is
        ' not 0; otherwise LaatsteTaal.
        Vertaling.ZetTaal(If(ingelogd IsNot Nothing, Instellingen.TaalVoor(ingelogd.Taal), If(inst.ErpTaal <> 0, inst.ErpTaal, inst.LaatsteTaal)))
        Vertaalhaak.Herbouw(Me)
        ToonTaalKeuze()
        If ingelogd IsNot Nothing Then
            ToolTip.SetTip(Me.FindControl(Of TextBlock)("TxtGebruiker"),
                If(ingelogd.IsAdministrator,
                   VertaalFuncties.VtF($"Aangemeld als {ingelogd.Login} (administrator)"),
                   VertaalFuncties.VtF($"Aangemeld als {ingelogd.Login}")))
        End If
        ToolTip.SetTip(Me.FindControl(Of Border)("BronLabel"),
            If(inst.IsIngesteld, VertaalFuncties.VtF($"Database {inst.Database} op {inst.Server}"), "Kies de database in Instellingen."))
        Dim inhoud = Me.FindControl(Of ContentControl)("Inhoud")
        ' The settings screen is recreated so its texts appear in the new language; other screens
        ' are left as they are.
        If TypeOf inhoud.Content Is InstellingenView Then
            inhoud.Content = New InstellingenView(Me)
        End If
    End Sub

    Private Sub ToonFavorieten()
        ' A new state object for each click; HideFlyout is passed to the panel so it can close its
        ' own flyout.
        Dim favorietenPaneel As New FavoritesFlyoutState()
        If _diensten?.Gebruiker IsNot Nothing Then
            Dim knop = Me.FindControl(Of Button)("BtnFavorieten")
            favorietenPaneel.Flyout = New Flyout With {.Placement = PlacementMode.BottomEdgeAlignedRight}
            favorietenPaneel.Flyout.Content = Favorietenlijst.MaakPaneel(_diensten, AddressOf favorietenPaneel.HideFlyout)
            favorietenPaneel.Flyout.ShowAt(knop)
        End If
    End Sub

    Private Function ActieveModule() As String
        ' The Tag of the menu button marked "Active", or Nothing when no button is marked, which
        ' KiesTaal treats as no module.
        Return CStr(_knoppen.FirstOrDefault(Function(k) k.Classes.Contains("Active"))?.Tag)
    End Function

End Class
