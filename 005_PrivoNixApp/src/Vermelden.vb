' Adds @-mention completion to a TextBox by placing the box and a popup list in one panel, exposed
' as Geheel. Each text change queues Bijwerken, which looks for an open @ before the caret,
' filters the sorted colleagues with Past and opens the list with the first match selected. It
' stores that @ position in _start. While the list is open, a key handler routes Tab, Enter, the
' arrow keys and Escape to the list. Kies then replaces the text from _start up to the caret with
' "@Name ", remembers the colleague and raises CollegaGekozen, while Sluit resets _start to -1 so
' Kies inserts nothing.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading

Public Class Vermelden

    Private ReadOnly _vak As TextBox
    Private ReadOnly _collegas As List(Of Collega)
    ''' <summary>
    ''' Colleagues picked through Kies, without duplicates; entries stay here even after their
    ''' mention is deleted from the text.
    ''' </summary>
    Private ReadOnly _gekozen As New List(Of Collega)
    Private ReadOnly _lijst As New ListBox With {.MaxHeight = 240, .MinWidth = 240}
    Private ReadOnly _popup As Popup
    ''' <summary>
    ''' Index of the @ being completed while the list is open, otherwise -1.
    ''' </summary>
    Private _start As Integer = -1

    Public ReadOnly Property Geheel As Panel

    Public ReadOnly Property Gekozen As List(Of Collega)
        Get
            Dim invoer As String = If(_vak.Text, "")
            ' A chosen colleague counts only while "@Name" still occurs anywhere in the text,
            ' compared case-insensitively.
            Return (From c In _gekozen Where invoer.Contains("@" & c.Naam, StringComparison.OrdinalIgnoreCase)).Distinct().ToList()
        End Get
    End Property

    Public Event CollegaGekozen As Action(Of Collega)

    Public Sub New(vak As TextBox, collegas As IEnumerable(Of Collega))
        _vak = vak
        ' Empty names are dropped, and the list is sorted so the popup shows matches
        ' alphabetically.
        _collegas = (From c In collegas Where c.Naam <> "" Order By c.Naam).ToList()

        Dim rand As New Border() With {
                .Child = _lijst,
                .CornerRadius = New CornerRadius(6),
                .BorderThickness = New Thickness(1),
                .Padding = New Thickness(2)
            }
        rand.Bind(Border.BackgroundProperty, rand.GetResourceObservable("AppWhite"))
        rand.Bind(Border.BorderBrushProperty, rand.GetResourceObservable("Line"))

        _popup = New Popup() With {
                .Child = rand,
                .PlacementTarget = vak,
                .Placement = PlacementMode.Bottom,
                .IsLightDismissEnabled = True
            }

        Geheel = New Panel()
        Geheel.Children.Add(vak)
        Geheel.Children.Add(_popup)

        ToolTip.SetTip(vak, "Typ @ om een collega te noemen (Tab of Enter kiest).")

        ' Bijwerken runs later on the UI thread, after the current change event has finished.
        AddHandler vak.TextChanged, Sub(s, e) Dispatcher.UIThread.Post(AddressOf Bijwerken)
        ' The tunnelling phase runs before the box's own key handling, so setting Handled keeps
        ' Tab and Enter out of the text.
        vak.AddHandler(InputElement.KeyDownEvent, New EventHandler(Of KeyEventArgs)(AddressOf Toets), RoutingStrategies.Tunnel)
        AddHandler _lijst.Tapped, Sub(s, e) Kies()
        ' Focus moving into the list, as when an item is clicked, must not close it, because Sluit
        ' resets _start and Kies would then insert nothing.
        AddHandler vak.LostFocus, Sub(s, e)
                                      If Not _lijst.IsKeyboardFocusWithin AndAlso Not _lijst.IsPointerOver Then
                                          Sluit()
                                      End If
                                  End Sub
    End Sub

    Private Sub Bijwerken()
        ' Zoek op de regel (vóór de caret) een openstaande @-vermelding.

        Dim tekst As String = If(_vak.Text, "")
        Dim caret = Math.Min(_vak.CaretIndex, tekst.Length)
        Dim onderzoekStart As Integer = Math.Max(0, caret - 1)
        ' The search runs backward from the caret. For example, "hoi @an" with the caret at 7
        ' finds @ at 4, giving the mention "an".
        Dim apenstaartje As Integer = tekst.LastIndexOf("@"c, onderzoekStart)

        ' The list closes if the @ is over 40 characters back, or if it follows anything but
        ' whitespace or "(", so "mail@x" opens nothing.
        If caret = 0 OrElse apenstaartje < 0 OrElse caret - apenstaartje > 40 _
        OrElse (apenstaartje > 0 AndAlso Not Char.IsWhiteSpace(tekst(apenstaartje - 1)) AndAlso tekst(apenstaartje - 1) <> "("c) Then
            Sluit()
            Exit Sub

        End If

        Dim vermelding = tekst.Substring(apenstaartje + 1, caret - apenstaartje - 1)
        ' A mention never spans a line break.
        If vermelding.Contains(vbLf) OrElse vermelding.Contains(vbCr) Then
            Sluit()
            Exit Sub

        End If

        Dim treffers = (From c In _collegas Where Past(c.Naam, vermelding)).ToList()
        ' An exact name already followed by a space is a finished mention and does not reopen the
        ' list; so is a chosen name that Kies left with the caret after its space.
        If treffers.Count = 0 OrElse treffers.Any(Function(c) c.Naam.Equals(vermelding, StringComparison.OrdinalIgnoreCase) AndAlso tekst.Length > caret AndAlso tekst(caret) = " "c) OrElse
           _gekozen.Any(Function(c) (c.Naam & " ").Equals(vermelding, StringComparison.OrdinalIgnoreCase)) Then
            Sluit()
            Exit Sub

        End If

        ' The @ position is kept for Kies, and the first match is preselected so Enter picks at
        ' once.
        _start = apenstaartje
        _lijst.ItemsSource = treffers
        _lijst.SelectedIndex = 0
        _popup.IsOpen = True
    End Sub

    ''' <summary>
    ''' An empty query (a bare @) matches everyone; otherwise the query must start the full name,
    ''' or, for a single word, start any word of it. For example, "jan" matches "Piet Jansen".
    ''' </summary>
    Private Shared Function Past(naam As String, zoek As String) As Boolean
        If zoek = "" Then
            Return True
        End If

        If naam.StartsWith(zoek, StringComparison.OrdinalIgnoreCase) Then
            Return True

        End If

        If zoek.Contains(" "c) Then
            Return False

        End If

        Return naam.Split(" "c, StringSplitOptions.RemoveEmptyEntries).Any(Function(w) w.StartsWith(zoek, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Sub Toets(sender As Object, e As KeyEventArgs)
        If Not _popup.IsOpen Then
            Exit Sub

        End If

        Select Case e.Key
            Case Key.Tab, Key.Enter
                e.Handled = True
                Kies()

            Case Key.Down
                e.Handled = True
                ' Down stops at the last item and Up stops at the first.
                _lijst.SelectedIndex = Math.Min(_lijst.ItemCount - 1, _lijst.SelectedIndex + 1)
                _lijst.ScrollIntoView(_lijst.SelectedIndex)

            Case Key.Up
                e.Handled = True
                _lijst.SelectedIndex = Math.Max(0, _lijst.SelectedIndex - 1)
                _lijst.ScrollIntoView(_lijst.SelectedIndex)

            Case Key.Escape
                e.Handled = True
                Sluit()

        End Select

    End Sub

    Private Sub Kies()
        Dim collega = TryCast(_lijst.SelectedItem, Collega)
        ' Nothing happens if no item is selected or the list was already closed.
        If collega Is Nothing OrElse _start < 0 Then
            Exit Sub

        End If

        Dim tekst As String = If(_vak.Text, "")
        Dim caret = Math.Min(_vak.CaretIndex, tekst.Length)
        Dim vermelding = "@" & collega.Naam & " "
        ' For example, "hoi @an" with _start 4 and caret 7 becomes "hoi @Anna ", and the caret
        ' moves to 10, after the trailing space.
        _vak.Text = tekst.Substring(0, _start) & vermelding & tekst.Substring(caret)
        _vak.CaretIndex = _start + vermelding.Length
        If Not _gekozen.Contains(collega) Then
            _gekozen.Add(collega)
        End If
        Sluit()
        ' Focus returns to the box, since clicking the list may have taken it.
        _vak.Focus()
        RaiseEvent CollegaGekozen(collega)
    End Sub

    Private Sub Sluit()
        _popup.IsOpen = False
        _start = -1
    End Sub


End Class
