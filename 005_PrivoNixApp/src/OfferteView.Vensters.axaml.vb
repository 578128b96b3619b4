' Applies margin surcharges to the offer and runs the offer view's side windows and keyboard
' shortcuts. A tunnel key handler on the enclosing top level catches F11, F9, Ctrl+B and the line
' shortcuts even when no tab has focus. The worksheet, analysis and library windows are each
' opened at most once; each field is cleared in that window's Closed handler and reused while it
' is set. The nested Analyse window turns the view's rows into a tree of titles, subtitles and
' posts. It rebuilds on open and after a debounce timer, and stores its position and size through
' Werkbladkolommen when closing.
Imports System.Collections.ObjectModel
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Threading
Imports PrivoNix.Documenten
Imports PrivoNix.Offertes

Partial Public Class OfferteView
    Inherits UserControl
    Implements IHerkenbaar, ILaadbaar

    ' De rijen van de offerte.

    ' De meldingsregel.

    ' De lopende analyse, als het boomvenster openstaat.

    ' Mogen er lijnen toegevoegd worden?

    ' Het lopende werkblad, als het venster geopend is.

    ' Het omhullende venster waar de toetsen afgevangen worden.

    ' Het bibliotheekvenster.

    ' Past een opslag toe op de marges van de offerte. Geeft het aantal aangepaste
    ' posten.
    Private Function PasOpslagToeOpOfferte(d As Double()) As Integer
        ' Nothing changes when stepping is not allowed or all deltas are zero, so no undo state is
        ' stored and no message is shown. The message below reads d(0) to d(3), so d needs at
        ' least four entries.
        If Not KanStappen OrElse d.All(Function(x) x = 0) Then Return 0
        Dim gewijzigdeElementen As New HashSet(Of Integer)
        Dim aantal = PasOpslagToe(d, _rijen.Select(Function(x) x.Lijn).ToList,
                                  _offerte.Middelen, gewijzigdeElementen)
        ' The ids collected in the set passed to PasOpslagToe are merged into the offer's own set
        ' of changed elements.
        For Each elementId In gewijzigdeElementen
            _offerte.GewijzigdeElementen.Add(elementId)
        Next
        ' ToLookup makes a snapshot, so it is rebuilt here after the surcharge has touched the
        ' offer's resources; otherwise later lookups would use the old figures.
        _middelen = _offerte.Middelen.ToLookup(Function(m) m.CompositionId)
        ' Stores the state so that the Ctrl+Z mentioned in the message has something to return to.
        OnthoudStand()
        _gewijzigd = True
        Herteken()
        ToonDetail()
        ' Only non-zero deltas are listed. For example, d = {2, 0, -1.5, 0} gives two parts: kind
        ' 0 with "+2.0" and kind 2 with "−1.5", each followed by the suffix from Punten.
        Dim delen = String.Join(", ", Enumerable.Range(0, 4).Where(Function(i) d(i) <> 0).
            Select(Function(i) $"{Vt(OpslagSoorten(i)).ToLowerInvariant()} {Punten(d(i))}"))
        _melding.Text = VtF($"Opslag aangepast ({delen}) op {aantal} posten. Ctrl+Z maakt het ongedaan. Niet bewaard.")
        Return aantal
    End Function

    Private Shared Function Punten(x As Double) As String
        ' The sign is chosen by hand, so zero shows as "+0.0" and negatives get a real minus sign.
        ' The absolute value is formatted to one decimal in the current culture; -1.5 gives
        ' "−1.5", or "−1,5" where the comma is the decimal separator.
        Return If(x >= 0, "+", "−") & Math.Abs(x).ToString("0.0", Globalization.CultureInfo.CurrentCulture) & Vt(" %-punt")
    End Function

    ' Binnen een omhullend venster worden de toetsen van de tabs en het blad daar
    ' afgevangen, zodat ze ook te gebruiken zijn als een tab niet het actieve
    ' onderdeel is.
    Private Sub KoppelVensterToetsen()
        ' GetTopLevel gives Nothing while the control is not attached, and then nothing is hooked.
        Dim venster = TopLevel.GetTopLevel(Me)
        If venster Is Nothing OrElse venster Is _toetsVenster Then Return
        ' Unhooks from an earlier window first, so a view moved to another top level no longer
        ' reacts to keys there.
        OntkoppelVensterToetsen()
        _toetsVenster = venster
        ' The delegate is kept in a field because RemoveHandler needs the same instance that was
        ' added.
        _vensterToets = Sub(s, e) VensterToets(e)
        ' With Tunnel routing the window sees the key before the focused child does, so these
        ' shortcuts take precedence over the tabs' own handling.
        venster.AddHandler(InputElement.KeyDownEvent, _vensterToets, RoutingStrategies.Tunnel, False)
    End Sub

    Private Sub OntkoppelVensterToetsen()
        If _toetsVenster IsNot Nothing AndAlso _vensterToets IsNot Nothing Then
            _toetsVenster.RemoveHandler(InputElement.KeyDownEvent, _vensterToets)
        End If
        _toetsVenster = Nothing
        _vensterToets = Nothing
    End Sub

    Private Sub VensterToets(e As KeyEventArgs)
        ' Skips keys already handled, a view not yet built, and a view that is not effectively
        ' visible, for example on an inactive tab.
        If e.Handled OrElse Not _gebouwd OrElse Not IsEffectivelyVisible Then Return
        ' Niet als er een dialoog (laag) openstaat.
        Dim venster = TryCast(_toetsVenster, Window)
        ' While the panel named DialoogLaag is visible, every shortcut is off. If the top level is
        ' not a Window, laag stays Nothing and the shortcuts stay active.
        Dim laag = venster?.FindControl(Of Panel)("DialoogLaag")
        If laag Is Nothing OrElse Not laag.IsVisible Then
            ' F11 and F9 require no modifiers at all, so Shift+F11 and similar combinations pass
            ' through.
            If e.Key = Key.F11 AndAlso e.KeyModifiers = KeyModifiers.None Then
                e.Handled = True
                OpenWerkblad()
            ElseIf e.Key = Key.F9 AndAlso e.KeyModifiers = KeyModifiers.None Then
                e.Handled = True
                OpenAnalyse()
            ElseIf VensterToetsen.IsKeyWithModifiers(e, Key.B, KeyModifiers.Control) AndAlso _magToevoegen Then
                ' Het bibliotheekvenster openen.
                e.Handled = True
                OpenBibliotheekVenster()
            ElseIf LijnSneltoets(e) Then
                e.Handled = True
            ElseIf StapToets(e) Then
                e.Handled = True
            End If
        End If
    End Sub

    ' Sneltoetsen die een lijn toevoegen: Ctrl+T, Ctrl+Shift+T, Ctrl+Shift+S en
    ' Ctrl+Shift+P. (Ctrl+B is het bibliotheekvenster.)
    Private Function LijnSneltoets(e As KeyEventArgs) As Boolean
        ' When adding lines is not allowed, this returns False so VensterToets can still offer the
        ' key to StapToets.
        If Not _magToevoegen Then Return False
        ' Maps Ctrl+T to "X", Ctrl+Shift+T to "T", Ctrl+Shift+S to "S" and Ctrl+Shift+P to "P";
        ' any other key gives an empty code.
        Dim code = If(VensterToetsen.IsKeyWithModifiers(e, Key.T, KeyModifiers.Control), "X",
            If(VensterToetsen.IsKeyWithModifiers(e, Key.T, KeyModifiers.Control Or KeyModifiers.Shift), "T",
            If(VensterToetsen.IsKeyWithModifiers(e, Key.S, KeyModifiers.Control Or KeyModifiers.Shift), "S",
            If(VensterToetsen.IsKeyWithModifiers(e, Key.P, KeyModifiers.Control Or KeyModifiers.Shift), "P", ""))))
        If code = "" Then Return False
        VoegToe(code)
        Return True
    End Function

    Private Sub OpenBibliotheekVenster()
        ' A library window that is already open is brought forward instead of being opened a
        ' second time.
        If _bibliotheek IsNot Nothing Then
            _bibliotheek.Activate()
            Return
        End If
        Dim v = NieuweBibliotheek()
        ' Clearing the field on close lets the next Ctrl+B create a fresh window.
        AddHandler v.Closed, Sub(o, a) _bibliotheek = Nothing
        _bibliotheek = v
        Dim hoofd = TryCast(TopLevel.GetTopLevel(Me), Window)
        ' When shown with the main window as owner, it stays above that window; without a Window
        ' it opens on its own.
        If hoofd IsNot Nothing Then v.Show(hoofd) Else v.Show()
    End Sub

    ' Met een geopend calculatiewerkblad gaan de acties daar naartoe, niet naar de
    ' tabs: daar is men aan het rekenen.
    Private ReadOnly Property Vanaf As Control
        Get
            ' The worksheet receives actions only while it is visible and active; if it is open
            ' but in the background, actions go to this view.
            If _werkblad IsNot Nothing AndAlso _werkblad.IsVisible AndAlso _werkblad.IsActive Then Return _werkblad.Inhoud
            Return Me
        End Get
    End Property

    Private Function WerkbladKnop() As Button
        Dim knop = New Button With {.Content = "Calculatiewerkblad ⤢"}
        knop.Classes.Add("Secondary")
        ToolTip.SetTip(knop, "Gefocust rekenen (F11): de offerte in een eigen venster over het hele scherm, met je eigen kolommen en kleuren, alle acties in een menu, lijnen slepen en de bibliotheek ernaast (ook op een tweede scherm).")
        AddHandler knop.Click, Sub(s, e) OpenWerkblad()
        Return knop
    End Function

    Private Sub OpenWerkblad()
        ' Without a loaded offer there is nothing to show, so F11 and the button do nothing.
        If _offerte Is Nothing Then Return
        If _werkblad IsNot Nothing Then
            _werkblad.Activate()
            Return
        End If
        ' The worksheet gets this view, so it works on the same rows and state.
        _werkblad = New Werkblad(Me)
        AddHandler _werkblad.Closed, Sub(s, e) _werkblad = Nothing
        Dim hoofd = TryCast(TopLevel.GetTopLevel(Me), Window)
        If hoofd IsNot Nothing Then _werkblad.Show(hoofd) Else _werkblad.Show()
    End Sub

    ' Bij het sluiten van de offerte: het werkblad, de analyse en de bibliotheek mee
    ' sluiten.
    Private Sub SluitWerkblad()
        ' Each window is closed only if its field is set; their Closed handlers then clear the
        ' fields.
        _werkblad?.Close()
        _analyse?.Close()
        _bibliotheek?.Close()
    End Sub

    Private Function NieuweBibliotheek() As Bibliotheek
        ' The choice is posted to the UI thread, so the insert runs there after the callback has
        ' returned.
        Return New Bibliotheek(_diensten, _offerte.KlantId, {1, 5, 2, 3, 4},
            Sub(k, n) Avalonia.Threading.Dispatcher.UIThread.Post(Async Sub() Await VoegUitBibliotheekToeAsync(k, n))) _
                With {.Taal = _offerte.Taal}
    End Function

    ' Maakt van een tabel een doel om uit de bibliotheek naartoe te slepen.
    Private Sub MaakBibliotheekDoel(doel As DataGrid)
        DragDrop.SetAllowDrop(doel, True)
        ' DragOver runs the check for feedback; Drop checks again before inserting, under or above
        ' the row below the pointer.
        Dim sleep As New DoelSleepState With {.Resolver = AddressOf Werkblad.ColumnLambdaCache.Instance.ResolveDropTarget, .Datagrid = doel, .Owner = Me}
        doel.AddHandler(DragDrop.DragOverEvent, New EventHandler(Of DragEventArgs)(AddressOf sleep.HandleDragOver))
        doel.AddHandler(DragDrop.DropEvent, New EventHandler(Of DragEventArgs)(AddressOf sleep.HandleDropAsync))
    End Sub

    Private Function BibliotheekKnop() As Button
        ' IsEnabled is read once when the button is built, from _magToevoegen at that moment.
        Dim knop = New Button With {.Content = "Bibliotheek…", .IsEnabled = _magToevoegen}
        knop.Classes.Add("Secondary")
        ToolTip.SetTip(knop, "De bibliotheek in een eigen venster (Ctrl+B): materiaal uit de catalogi, elementen, arbeid, materieel en onderaanneming. Wat je toevoegt of sleept, komt onder de gekozen lijn.")
        AddHandler knop.Click, Sub(s, e) OpenBibliotheekVenster()
        Return knop
    End Function

    ' Een analyse van de offerte in een boom, in een eigen venster.
    Partial Private Class Analyse
        Inherits Window

        Private ReadOnly _inhoud As New StackPanel With {.Spacing = 14, .Margin = New Thickness(20, 16, 20, 20)}
        ''' <summary>
        ''' Debounce timer: VernieuwLater restarts it and the Tick handler stops it before building,
        ''' so several changes within 350 ms lead to one rebuild.
        ''' </summary>
        Private ReadOnly _later As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(350)}
        Private ReadOnly _open As New HashSet(Of String)
        Private _drempel As Double = 15

        ' De kleur per soort kost.
        Private ReadOnly _soortKleuren As New Dictionary(Of String, String) From {
            {"Materiaal", "#0A72C2"}, {"Arbeid", "#E3A21A"}, {"Materieel", "#7C5CC4"},
            {"Onderaanneming", "#2BA3A3"}, {"Extra (diversen)", "#9AA3AE"}}

        ' De kolombreedtes van de boom.

        ' De namen van de groepen, per id.
        Private ReadOnly _groepNamen As New Dictionary(Of Integer, String)
        Private _alleGroepen As Boolean
        ''' <summary>
        ''' The first column takes the remaining width; the other eight have fixed pixel widths.
        ''' </summary>
        Private Const GroepKolommen As String = "*,110,60,110,110,110,70,70,150"

        ' De lopende prijsvergelijking.
        Private _prijsplan As List(Of (Rij As OfferteRij, Lijn As OfferteLijn, Middelen As List(Of ElementMiddel)))
        Private _prijsNietGevonden As New List(Of String)
        Private _prijsTijd As Date
        Private _prijsBezig As Boolean
        Private _prijsFout As String = ""
        Private _prijsVoortgang As TextBlock
        Private _prijsMelding As String = ""

        ' De documentversies van de offerte, voor de vergelijking.
        Private _versies As List(Of DocumentVersie)
        Private _versiesBezig As Boolean
        Private _versieId As Long
        Private _versieLijnen As List(Of OfferteLijn)
        Private _versieFout As String = ""

        ' De wat-als-marge.
        Private ReadOnly _delta(3) As Double
        Private ReadOnly _doelMee() As Boolean = {True, True, True, True}
        Private _doelmarge As String = ""

        Public Sub New(o As OfferteView)
            _scherm = o
            Title = VtF($"Analyse · offerte {o._offerte.Id} · {o._offerte.Klant} · PRIVONIX")
            Width = 1320
            Height = 900
            MinWidth = 900
            MinHeight = 500
            ' Bound to the resource observable, so the background follows later changes to the
            ' PageBg resource.
            Me.Bind(BackgroundProperty, Me.GetResourceObservable("PageBg"))
            Dim hoofd = TryCast(TopLevel.GetTopLevel(o), Window)
            If hoofd IsNot Nothing Then Icon = hoofd.Icon
            Dim blad As New ScrollViewer With {.Content = _inhoud}
            Content = blad
            ' Stops first so that one Tick gives exactly one build.
            AddHandler _later.Tick, Sub(s, e)
                                        _later.Stop()
                                        Bouw()
                                    End Sub
            ' F9 also closes, so the key that opens the analysis from the view closes it again
            ' here.
            AddHandler KeyDown, Sub(s, e)
                                    If e.Key = Key.Escape OrElse e.Key = Key.F9 Then
                                        e.Handled = True
                                        Close()
                                    End If
                                End Sub
            ' The position is set before the window opens; Closing, not Closed, saves it while
            ' Position and Bounds still hold the window's last values.
            ZetPositie(hoofd)
            AddHandler Closing, Sub(s, e) OnthoudPositie()
            AddHandler Closed, Sub(s, e)
                                   ' Een lopende prijsvergelijking afbreken.
                                   _prijsStop?.Cancel()
                               End Sub
            ' De analyse wordt opgebouwd als het venster opent.
            AddHandler Opened, Sub(s, e) Bouw()
        End Sub

        ' Bouwt de analyse kort na de laatste wijziging opnieuw op.
        Public Sub VernieuwLater()
            ' Stop then Start restarts the full interval, which pushes the rebuild back on every
            ' call.
            _later.Stop()
            _later.Start()
        End Sub

        Private Sub ZetPositie(hoofd As Window)
            ' When Program.Schermafdruk is non-empty, the stored position is neither applied here
            ' nor saved in OnthoudPositie.
            If Program.Schermafdruk <> "" Then Return
            Dim w = Werkbladkolommen.Lees()
            If Not w.AnalyseX.HasValue Then
                WindowStartupLocation = WindowStartupLocation.CenterOwner
                Return
            End If
            ' The saved point must lie in the working area of some current screen; otherwise the
            ' window is centred on its owner. The saved size is applied only when the point is
            ' accepted.
            If w.AnalyseY.HasValue AndAlso Screens.All.Any(
                Function(scherm) scherm.WorkingArea.Contains(New PixelPoint(w.AnalyseX.Value, w.AnalyseY.Value))) Then
                WindowStartupLocation = WindowStartupLocation.Manual
                Position = New PixelPoint(w.AnalyseX.Value, w.AnalyseY.Value)
                If w.AnalyseBreedte.HasValue Then Width = w.AnalyseBreedte.Value
                If w.AnalyseHoogte.HasValue Then Height = w.AnalyseHoogte.Value
            Else
                WindowStartupLocation = WindowStartupLocation.CenterOwner
            End If
        End Sub

        Private Sub OnthoudPositie()
            ' Only the Normal state is stored, so a maximized or minimized size does not become
            ' the next startup size.
            If Program.Schermafdruk <> "" OrElse WindowState <> WindowState.Normal Then Return
            Dim w = Werkbladkolommen.Lees()
            w.AnalyseX = Position.X
            w.AnalyseY = Position.Y
            w.AnalyseBreedte = Bounds.Width
            w.AnalyseHoogte = Bounds.Height
            Werkbladkolommen.Bewaar(w)
        End Sub

        Private Shared Function Sleutel(x As OfferteRij) As String
            ' Rows with the same title, position and description give the same key.
            Return x.Lijn.Titel & "|" & x.Lijn.Positie & "|" & x.Lijn.Omschrijving
        End Function

        ' De cijfers van een post, vermenigvuldigd met de factor van zijn titel.
        Private Shared Function VanPost(l As OfferteLijn, titelfactor As Double) As Cijfers
            ' Totals for one post are computed by putting it behind a synthetic approved title
            ' line with amount 1, then scaling every figure by the post's title factor. With
            ' factor 1.1 and a post cost of 200, Kost becomes 220. Posten is 1 only when the post
            ' counts.
            Dim t = Offerteberekening.Totalen(New List(Of OfferteLijn) From {
                New OfferteLijn With {.Titel = "T", .Aantal = 1, .Goedgekeurd = True}, l})
            Return New Cijfers With {
                .Verkoop = t.Verkoop * titelfactor,
                .Kost = t.Kost * titelfactor,
                .Uren = t.Uren * titelfactor,
                .VerkoopMat = t.VerkoopMateriaal * titelfactor,
                .KostMat = t.KostMateriaal * titelfactor,
                .VerkoopArb = t.VerkoopArbeid * titelfactor,
                .KostArb = t.KostArbeid * titelfactor,
                .VerkoopMatl = t.VerkoopMaterieel * titelfactor,
                .KostMatl = t.KostMaterieel * titelfactor,
                .VerkoopOa = t.VerkoopOnderaanneming * titelfactor,
                .KostOa = t.KostOnderaanneming * titelfactor,
                .Extra = t.ExtraKost * titelfactor,
                .Posten = If(l.TeltMee, 1, 0)}
        End Function

        ' De boom van titels, subtitels en posten, met het totaal en de lijst van
        ' meetellende posten.
        Private Function Boom(ByRef totaal As Cijfers, posten As List(Of (OfferteRij, Cijfers))) As List(Of Knoop)
            ' The factors are indexed like _scherm._rijen, so factoren(i) belongs to row i.
            Dim factoren = Offerteberekening.Titelfactoren(_scherm._rijen.Select(Function(x) x.Lijn).ToList)
            Dim knopen As New List(Of Knoop)
            Dim titel As Knoop = Nothing
            Dim subtitel As Knoop = Nothing
            totaal = New Cijfers
            For i = 0 To _scherm._rijen.Count - 1
                Dim rij = _scherm._rijen(i)
                Dim lijn = rij.Lijn
                ' A new title also ends the current subtitle, so later posts attach directly under
                ' this title.
                If lijn.IsTitel Then
                    titel = New Knoop With {.Rij = rij, .Niveau = 0}
                    subtitel = Nothing
                    knopen.Add(titel)
                ElseIf lijn.Titel = "S" Then
                    subtitel = New Knoop With {.Rij = rij, .Niveau = 1}
                    ' A subtitle or post before any title gets an anonymous level-0 node without a
                    ' row as its parent.
                    If titel Is Nothing Then
                        titel = New Knoop With {.Niveau = 0}
                        knopen.Add(titel)
                    End If
                    titel.Kinderen.Add(subtitel)
                ElseIf lijn.IsPost AndAlso lijn.TeltMee Then
                    Dim cijfers = VanPost(lijn, factoren(i))
                    posten.Add((rij, cijfers))
                    totaal.Tel(cijfers)
                    If titel Is Nothing Then
                        titel = New Knoop With {.Niveau = 0}
                        knopen.Add(titel)
                    End If
                    ' A post sits at level 1 directly under a title and at level 2 under a
                    ' subtitle.
                    Dim post As New Knoop With {.Rij = rij, .Niveau = If(subtitel Is Nothing, 1, 2)}
                    post.Cijfers.Tel(cijfers)
                    If subtitel IsNot Nothing Then
                        subtitel.Kinderen.Add(post)
                        subtitel.Cijfers.Tel(cijfers)
                    Else
                        titel.Kinderen.Add(post)
                    End If
                    ' Each post's figures go to the post, its subtitle if any, its title and the
                    ' total. A post with cost 100 under title A and subtitle S adds 100 to each of
                    ' these.
                    titel.Cijfers.Tel(cijfers)
                End If
            Next
            Return knopen
        End Function

    End Class

End Class
