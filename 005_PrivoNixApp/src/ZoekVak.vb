' A search box with a suggestion popup beneath it. Typing restarts a debounce timer, and when that
' timer fires the quick search `Snel` runs; for three or more characters the slow search `Traag`
' runs after it and its results are appended. Each new search cancels the previous one through the
' shared `_bezig` token, so a stale result never replaces a newer one. The chosen item leaves
' through `Gekozen`, and Enter without a choice leaves through `EnterZonderKeuze`. Right-click
' menus list example queries grouped by `Groep` and are rebuilt each time they close.
Imports System.ComponentModel
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Controls.Templates
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading

Public Class ZoekVak
    Inherits UserControl

    ''' <summary>
    ''' Shared across all instances; when set, `Toon` opens the popup even while the text box lacks
    ''' focus.
    ''' </summary>
    Public Shared Property ToonAltijd As Boolean

    ''' <summary>
    ''' Quick search: receives the trimmed text and the cancellation token, and its results are
    ''' shown first; without it no search runs at all.
    ''' </summary>
    Public Property Snel As Func(Of String, System.Threading.CancellationToken, Task(Of IList))

    ''' <summary>
    ''' Debounce delay between the last keystroke and the search, stored directly on the timer
    ''' (default 200 ms).
    ''' </summary>
    Public Property Wachttijd As TimeSpan
        Get
            Return _pauze.Interval
        End Get
        Set(v As TimeSpan)
            _pauze.Interval = v
        End Set
    End Property

    ''' <summary>
    ''' Status shown under the quick results while the slow search is still running.
    ''' </summary>
    Public Property TraagStatus As String = "Ook zoeken in de omschrijving…"
    Public Property NietsGevonden As String = "Niets gevonden. Enter maakt er een vrije tekstlijn van."

#Region "Xaml"
    Private ReadOnly _tekst As New TextBox
    Private ReadOnly _lijst As New ListBox
    Private ReadOnly _popup As New Popup
    Private ReadOnly _status As New TextBlock
    ''' <summary>
    ''' One-shot debounce timer: every text change stops and restarts it, so only a pause in typing
    ''' reaches `ZoekAsync`.
    ''' </summary>
    Private ReadOnly _pauze As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(200)}

    Public Sub New()
        ' Zoekvak
        _tekst.MinHeight = 36
        _tekst.FontSize = 14
        ' Lijst met keus, droppend omlaag
        _lijst.MaxHeight = 380
        _lijst.Background = Brushes.Transparent
        ' Each list item is drawn by `Weergave` when it is set, otherwise as its
        ' `Convert.ToString` text; a null item gets an empty `TextBlock`.
        _lijst.ItemTemplate = New FuncDataTemplate(Of Object)(Function(x, y)
                                                                  Return If(x Is Nothing, New TextBlock, If(Weergave Is Nothing, New TextBlock With {.Text = Convert.ToString(x)}, Weergave.Invoke(x)))
                                                              End Function, False)
        _status.Margin = New Thickness(10, 6)
        _status.Foreground = Thema.Borstel("#5F6773")
        _status.FontSize = 12

        Dim inhoud As New StackPanel
        inhoud.Children.Add(_lijst)
        inhoud.Children.Add(_status)
        _popup.Child = New Border With {.Child = inhoud, .Background = Thema.Borstel("#FFFFFF"), .BorderBrush = Thema.Borstel("#D5DBE1"), .BorderThickness = New Thickness(1), .CornerRadius = New CornerRadius(8), .Padding = New Thickness(4), .BoxShadow = BoxShadows.Parse("0 6 18 0 #33000000")}
        _popup.PlacementTarget = _tekst
        _popup.Placement = PlacementMode.Bottom
        ' Light dismiss closes the popup on a click outside it, without choosing anything.
        _popup.IsLightDismissEnabled = True

        Dim naast As New Panel
        naast.Children.Add(_tekst)
        naast.Children.Add(_popup)

        Content = naast

        ' The timer is stopped before searching, so each restart produces exactly one search.
        AddHandler _pauze.Tick, Async Sub(s As Object, e As EventArgs)
                                    _pauze.Stop()
                                    Await ZoekAsync()
                                End Sub
        ' Both `Stop` and `Start` belong to the single-line If, so text set through the `Tekst`
        ' property (`_stil` True) does not trigger a search.
        AddHandler _tekst.TextChanged, Sub() If Not _stil Then _pauze.Stop() : _pauze.Start()
        ' Focusing an empty, closed box still starts a search, so the quick results or the tip
        ' appear without typing.
        AddHandler _tekst.GotFocus, Sub()
                                        If Not _popup.IsOpen AndAlso _lijst.ItemCount = 0 Then
                                            _pauze.Stop()
                                            _pauze.Start()
                                        End If
                                    End Sub
        AddHandler _tekst.KeyDown, AddressOf Toets
        ' Modifiers are recorded before `Neem` so `Gekozen` handlers can read them from
        ' `LaatsteToetsen`.
        AddHandler _lijst.Tapped, Sub(s, e)
                                      LaatsteToetsen = e.KeyModifiers
                                      Neem()
                                  End Sub

        ' Zodat de keuzelijst niet smaller wordt dan een bruikbare breedte.
        _popup.MinWidth = 420
    End Sub
#End Region
#Region "Publiek"

    ''' <summary>
    ''' Returns the most recently created example-menu presenter, but only while it is actually
    ''' visible; otherwise it returns Nothing.
    ''' </summary>
    Public Shared ReadOnly Property OpenMenu As Control
        Get
            Dim m = Voorbeeldmenu.Laatste
            If m Is Nothing OrElse Not m.IsEffectivelyVisible Then Return Nothing
            Return m
        End Get
    End Property

    ''' <summary>
    ''' Opens the text box's example menu and reports whether it actually opened; this is False when
    ''' no `Voorbeelden` were ever set.
    ''' </summary>
    Public Function OpenVoorbeelden() As Boolean
        Dim m = TryCast(_tekst.ContextFlyout, MenuFlyout)
        If m Is Nothing Then Return False
        m.ShowAt(_tekst)
        Return m.IsOpen
    End Function

    Private Function MaakVoorbeeldmenu(metKnippen As Boolean) As MenuFlyout
        Dim m As New Voorbeeldmenu
        VulVoorbeeldmenu(m, metKnippen)
        ' Refilling on close means the next opening shows the current example list without
        ' rebuilding while the menu is open.
        AddHandler m.Closed, Sub(s, e) VulVoorbeeldmenu(m, metKnippen)
        Return m
    End Function

    Private _menuVak, _menuLijst As MenuFlyout
    Private _voorbeelden As Func(Of List(Of (Groep As String, Naam As String)))

    ''' <summary>
    ''' Setting a non-null value builds two menus: the text-box menu with cut/copy/paste and the
    ''' list menu without. Setting Nothing leaves the existing menus in place.
    ''' </summary>
    Public Property Voorbeelden As Func(Of List(Of (Groep As String, Naam As String)))
        Get
            Return _voorbeelden
        End Get
        Set(value As Func(Of List(Of (Groep As String, Naam As String))))
            _voorbeelden = value
            If value IsNot Nothing Then
                _menuVak = MaakVoorbeeldmenu(True)
                _menuLijst = MaakVoorbeeldmenu(False)
                _tekst.ContextFlyout = _menuVak
                _lijst.ContextFlyout = _menuLijst
            End If
        End Set
    End Property

    ''' <summary>
    ''' Open menus are skipped so their items are not swapped while in use; they refill anyway when
    ''' they close.
    ''' </summary>
    Public Sub VernieuwVoorbeelden()
        If _menuVak IsNot Nothing AndAlso Not _menuVak.IsOpen Then VulVoorbeeldmenu(_menuVak, True)
        If _menuLijst IsNot Nothing AndAlso Not _menuLijst.IsOpen Then VulVoorbeeldmenu(_menuLijst, False)
    End Sub

    Private Sub VulVoorbeeldmenu(m As MenuFlyout, metKnippen As Boolean)
        m.Items.Clear()
        m.Items.Add(New MenuItem With {.Header = "Voorbeelden: klik om te proberen", .IsEnabled = False})

        Dim vertalingsgroep As String = ""
        ' A null provider or null delegate yields an empty list, leaving only the disabled heading
        ' and, optionally, the clipboard items.
        For Each i In If(_voorbeelden?.Invoke(), New List(Of (Groep As String, Naam As String)))
            ' A group heading is added whenever `Groep` differs from the previous item's, so
            ' groups must be consecutive. For the sequence A, B, A, A is headed twice. Items with
            ' an empty `Groep` before any other group get no heading.
            If i.Groep <> vertalingsgroep Then
                vertalingsgroep = i.Groep
                m.Items.Add(New Separator)
                m.Items.Add(New MenuItem With {.Header = New TextBlock() With {.Text = vertalingsgroep, .FontWeight = FontWeight.SemiBold}, .IsEnabled = False})
            End If

            ' Copied to a local per iteration so each Click handler types its own example.
            Dim voorbeeld = i.Naam
            Dim voorbeeldItem = New MenuItem With {.Header = voorbeeld}
            AddHandler voorbeeldItem.Click, Sub()
                                          _tekst.Focus()
                                          Typ(voorbeeld)
                                      End Sub
            m.Items.Add(voorbeeldItem)
        Next

        If metKnippen Then
            m.Items.Add(New Separator)
            Dim knippen = New MenuItem With {.Header = "Knippen", .InputGesture = New KeyGesture(Avalonia.Input.Key.X, KeyModifiers.Control)}
            AddHandler knippen.Click, Sub(x, y) _tekst.Cut()
            Dim kopiëren = New MenuItem With {.Header = "Kopiëren", .InputGesture = New KeyGesture(Avalonia.Input.Key.C, KeyModifiers.Control)}
            AddHandler kopiëren.Click, Sub(x, y) _tekst.Copy()
            Dim plakken = New MenuItem With {.Header = "Plakken", .InputGesture = New KeyGesture(Avalonia.Input.Key.V, KeyModifiers.Control)}
            AddHandler plakken.Click, Sub(x, y) _tekst.Paste()
            m.Items.Add(knippen)
            m.Items.Add(kopiëren)
            m.Items.Add(plakken)
        End If
    End Sub

    ''' <summary>
    ''' Records each presenter it creates in the shared `Laatste`, which `OpenMenu` reads.
    ''' </summary>
    Private Class Voorbeeldmenu
        Inherits MenuFlyout
        Public Shared Property Laatste As Control
        Protected Overrides Function CreatePresenter() As Control
            Dim x = MyBase.CreatePresenter()
            Laatste = x
            Return x
        End Function
    End Class

    ''' <summary>
    ''' Token source of the latest search; `StopVorige` cancels it when a newer search starts.
    ''' </summary>
    Private _bezig As System.Threading.CancellationTokenSource
    ''' <summary>
    ''' True only while the `Tekst` setter writes the text, to suppress the debounce.
    ''' </summary>
    Private _stil As Boolean

    ''' <summary>
    ''' Optional slow search, run only for trimmed text of at least three characters after the quick
    ''' results are shown.
    ''' </summary>
    Public Property Traag As Func(Of String, System.Threading.CancellationToken, Task(Of IList))

    Public Event Gekozen(item As Object)

    ''' <summary>
    ''' Hou een vorig zoeken stil.
    ''' </summary>
    Public Shared Sub StopVorige(bron As System.Threading.CancellationTokenSource)
        If bron IsNot Nothing Then
            ' Cancel runs at once, so the earlier search sees it at its next check.
            ' Any exception from Cancel is swallowed.
            Try
                bron.Cancel()
            Catch
            End Try
        End If
    End Sub

    Private Sub Toon(resultaat As List(Of Object), status As String)
        ' `ToList` hands the `ListBox` a fresh list, so later `AddRange` calls on `totaal` do not
        ' change what is displayed.
        _lijst.ItemsSource = resultaat.ToList
        _status.Text = status
        _status.IsVisible = status <> ""

        ' An existing selection is kept; otherwise the first item is preselected so Enter can take
        ' it.
        If resultaat.Count > 0 AndAlso _lijst.SelectedIndex < 0 Then
            _lijst.SelectedIndex = 0
        End If
        ' Open only when there is something to show and the box is focused or `ToonAltijd` is set;
        ' for example, zero results with an empty status closes it.
        _popup.IsOpen = (resultaat.Count > 0 OrElse status <> "") AndAlso (_tekst.IsFocused OrElse ToonAltijd)
    End Sub

    Private Sub Toets(sender As Object, e As KeyEventArgs)
        Select Case e.Key
            Case Key.Enter
                LaatsteToetsen = e.KeyModifiers
                ' Enter takes the highlighted item only when the popup is visible; otherwise the
                ' trimmed text is raised as a free entry.
                If _popup.IsOpen AndAlso _lijst.SelectedItem IsNot Nothing Then Neem() Else RaiseEvent EnterZonderKeuze(Tekst.Trim)
                e.Handled = True
            Case Key.Escape
                _popup.IsOpen = False
                e.Handled = True

            Case Key.Up
                ' Clamped at the top: from index -1 or 0 the selection becomes 0.
                If _lijst.ItemCount > 0 Then _lijst.SelectedIndex = Math.Max(0, _lijst.SelectedIndex - 1)
                e.Handled = True
            Case Key.Down
                ' Down first reopens a closed popup with items, then moves down, clamped at the
                ' last item (with 5 items, index 4 stays 4).
                If Not _popup.IsOpen AndAlso _lijst.ItemCount > 0 Then _popup.IsOpen = True
                If _lijst.ItemCount > 0 Then _lijst.SelectedIndex = Math.Min(_lijst.ItemCount - 1, _lijst.SelectedIndex + 1)
                e.Handled = True
        End Select
    End Sub

    Public Property Weergave As Func(Of Object, Control)

    ''' <summary>
    ''' Modifiers of the key or tap that led to the last choice; `KiesEerste` resets them to None.
    ''' </summary>
    Public Property LaatsteToetsen As KeyModifiers

    Public Event EnterZonderKeuze(tekst As String)

    Public Property RechtsInVak As Object
        Get
            Return _tekst.InnerRightContent
        End Get
        Set(value As Object)
            _tekst.InnerRightContent = value
        End Set
    End Property

    Public Property Watermark As String
        Get
            Return _tekst.Watermark
        End Get
        Set(v As String)
            _tekst.Watermark = v
        End Set
    End Property

    Public Property Tekst As String
        Get
            Return If(_tekst.Text, "")
        End Get
        Set(v As String)
            ' `_stil` is raised around the write so setting the text from code does not start a
            ' search.
            _stil = True
            _tekst.Text = v
            _stil = False
        End Set
    End Property

    ''' <summary>
    ''' Maak hetzelfde alsof je hier nooit iets heb gezocht... Sluit ook nog dat vak.
    ''' </summary>
    Public Sub Leeg()
        Tekst = ""
        _lijst.ItemsSource = Nothing
        _popup.IsOpen = False
    End Sub

    ''' <summary>
    ''' Geef de focus.
    ''' </summary>
    Public Sub Focus2()
        _tekst.Focus()
    End Sub

    ''' <summary>
    ''' Unlike the `Tekst` setter, this goes through the normal change path, so it triggers a
    ''' search, and it places the caret at the end.
    ''' </summary>
    Public Sub Typ(tekst As String)
        _tekst.Text = tekst
        _tekst.CaretIndex = If(tekst, "").Length
    End Sub

    ''' <summary>
    ''' False while the status still shows "Zoeken…", either the literal text or the text `Vt`
    ''' returns for it, so results from a finished search are not confused with stale ones.
    ''' </summary>
    Public ReadOnly Property HeeftResultaten As Boolean
        Get
            Return _lijst.ItemCount > 0 AndAlso Not (_status.Text = "Zoeken…" OrElse _status.Text = VertaalFuncties.Vt("Zoeken…"))
        End Get
    End Property

    ''' <summary>
    ''' Selects and takes the first item with no modifiers; nothing happens when the list is empty.
    ''' </summary>
    Public Sub KiesEerste()
        If _lijst.ItemCount <> 0 Then
            _lijst.SelectedIndex = 0
            LaatsteToetsen = KeyModifiers.None
            Neem()
        End If
    End Sub

    ''' <summary>
    ''' Closes the popup before raising `Gekozen`, and does nothing when no item is selected.
    ''' </summary>
    Private Sub Neem()
        Dim item = _lijst.SelectedItem
        If item IsNot Nothing Then
            _popup.IsOpen = False
            RaiseEvent Gekozen(item)
        End If
    End Sub

    Private Async Function ZoekAsync() As Task
        If Snel IsNot Nothing Then
            StopVorige(_bezig)
            ' The local token source is kept, so even after `_bezig` is replaced by a newer
            ' search, this run can still see its own cancellation.
            Dim bezig As New System.Threading.CancellationTokenSource
            _bezig = bezig
            Dim zoektekst = Tekst.Trim

            Try
                _status.Text = "Zoeken…"
                Dim totaal As New List(Of Object)
                Dim resultaat As IList = Await Snel.Invoke(zoektekst, bezig.Token)
                totaal.AddRange(resultaat.Cast(Of Object))

                If bezig.IsCancellationRequested Then Return
                ' Status after quick results: `TraagStatus` if the slow search follows (for
                ' example "abc"), the right-click tip for empty text when examples exist,
                ' otherwise empty ("ab" gets no slow search).
                Toon(totaal, If((Traag IsNot Nothing AndAlso zoektekst.Length >= 3), TraagStatus, If(zoektekst = "" AndAlso _voorbeelden IsNot Nothing, "Tip: rechtsklik voor voorbeelden van vragen en opdrachten.", "")))

                ' After the slow results are merged, `NietsGevonden` shows only when both searches
                ' found nothing.
                If Traag IsNot Nothing AndAlso zoektekst.Length >= 3 Then
                    Dim lang As IList = Await Traag.Invoke(zoektekst, bezig.Token)
                    Dim overig = lang.Cast(Of Object).ToList
                    If bezig.IsCancellationRequested Then Return
                    ' Toon replaces ItemsSource, so the index is saved first and restored
                    ' afterwards. The slow results are appended after the quick ones, so the saved
                    ' index still points at the same item. An article the quick search already
                    ' shows (same kind and Id) is not listed again.
                    Dim keuze = _lijst.SelectedIndex
                    totaal.AddRange(overig.Where(Function(o) Not totaal.Any(Function(t) t.GetType() Is o.GetType() AndAlso t.Id = o.Id)).ToList())
                    Toon(totaal, If(totaal.Count = 0, NietsGevonden, ""))
                    If keuze >= 0 Then _lijst.SelectedIndex = keuze
                ElseIf totaal.Count = 0 AndAlso zoektekst <> "" Then
                    ' Reached only without a slow search; empty text with no results keeps the
                    ' earlier status instead.
                    Toon(totaal, "Niets gevonden.")
                End If

            Catch ex As OperationCanceledException
            Catch ex As Exception
                ' Cancellation ends silently. Other errors overwrite the status only when this
                ' search is still the current one.
                If Not bezig.IsCancellationRequested Then _status.Text = VertaalFuncties.Vt("Zoeken lukte niet: ") & ex.Message
            End Try

        End If
    End Function

#End Region
End Class
