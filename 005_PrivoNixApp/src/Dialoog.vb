Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports Avalonia.VisualTree

Public Module Dialoog

    Public Function VraagAsync(vanaf As Control, titel As String, tekst As String,
                                       ParamArray knoppen As String()) As Task(Of Integer)
        Return ToonAsync(vanaf, titel, If(String.IsNullOrEmpty(tekst), Nothing,
                                          New TextBlock With {.Text = tekst, .TextWrapping = TextWrapping.Wrap}),
                                 560, knoppen)
    End Function

    ''' <summary>
    ''' Simuleer een klik op een knop met tekst (Nederlands of Engels) in de actieve modale dialoog.
    ''' No-op als er geen dialoog open is of de knop niet gevonden wordt.
    ''' </summary>
    Public Sub KlikKnop(vanaf As Control, tekst As String)
        Dim laag = TryCast(TopLevel.GetTopLevel(vanaf), Window)?.FindControl(Of Grid)("DialoogLaag")
        ' The last child of the layer is the topmost, active dialog.
        Dim inhoud = laag?.Children.LastOrDefault()
        If inhoud Is Nothing Then Return

        Dim vertaald = VertaalFuncties.Vt(tekst)
        Dim knop = inhoud.GetVisualDescendants().OfType(Of Button)().
                         FirstOrDefault(Function(b) TypeOf b.Content Is String AndAlso (CStr(b.Content) = tekst OrElse CStr(b.Content) = vertaald))
        knop?.RaiseEvent(New RoutedEventArgs(Button.ClickEvent))
    End Sub

    ''' <summary>
    ''' Toon een modale dialoog als overlay in het hoofdvenster onder `vanaf` en geef terug
    ''' de index van de aangeklikte knop (-1 bij Esc). Als de laag ontbreekt, retourneert -1.
    ''' Als <paramref name="inhoudExtra"/> niet Nothing is, wordt die onder de tekst getoond (bijv. een lijst).
    ''' </summary>
    Public Function ToonAsync(vanaf As Control, titel As String, inhoudExtra As Control, breedte As Double,
                                      ParamArray knoppen As String()) As Task(Of Integer)
        Dim laag = TryCast(TopLevel.GetTopLevel(vanaf), Window)?.FindControl(Of Grid)("DialoogLaag")
        Dim tcs = New TaskCompletionSource(Of Integer)()
        ' Without a layer, an already completed task with -1 is returned.
        If laag Is Nothing Then
            tcs.SetResult(-1)
            Return tcs.Task
        End If

        ' Declared before the closure so it can refer to the card and the key handler, which are
        ' assigned later.
        Dim kaart As Border = Nothing
        Dim keyHandler As EventHandler(Of Avalonia.Input.KeyEventArgs) = Nothing
        Dim afsluit As Action(Of Integer) = Sub(keuze)
                                                ' Makes closing idempotent: once the card is
                                                ' removed, a later click or Esc does nothing, so the
                                                ' result is set only once.
                                                If kaart Is Nothing OrElse Not laag.Children.Contains(kaart) Then Return
                                                laag.Children.Remove(kaart)
                                                RemoveHandler laag.KeyDown, keyHandler
                                                ' Toon de (oude) inhoud weer
                                                Dim oud = laag.Children.LastOrDefault()
                                                If oud IsNot Nothing Then oud.IsVisible = True
                                                laag.IsVisible = laag.Children.Count > 0
                                                tcs.TrySetResult(keuze)
                                            End Sub

        Dim knoppenRij As New WrapPanel With {.Orientation = Orientation.Horizontal,
                .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 10, -8, 0)}
        ' With no buttons, only Esc can close the dialog.
        For i = 0 To knoppen.Length - 1
            ' Each handler keeps its own copy of the index, so it reports the button it belongs
            ' to.
            Dim knopIndex = i
            Dim knop As New Button With {.Content = knoppen(i), .Margin = New Thickness(0, 0, 8, 6)}
            ' Standaard: secundair; de laatste (= bevestigend) knop: primair
            knop.Classes.Add(If(i = knoppen.Length - 1, "Primary", "Secondary"))
            AddHandler knop.Click, Sub(s, e) afsluit(knopIndex)
            knoppenRij.Children.Add(knop)
        Next

        Dim inhoud As New StackPanel With {.Spacing = 10}
        inhoud.Children.Add(New TextBlock With {.Text = titel, .FontSize = 16, .FontWeight = FontWeight.SemiBold, .TextWrapping = TextWrapping.Wrap})
        If inhoudExtra IsNot Nothing Then
            ' A control can have only one parent, so passed-in content is detached from an earlier
            ' panel first.
            TryCast(inhoudExtra.Parent, Panel)?.Children.Remove(inhoudExtra)
            inhoud.Children.Add(inhoudExtra)
        End If
        inhoud.Children.Add(knoppenRij)

        kaart = New Border With {.Child = inhoud, .Background = Thema.Borstel("#FFFFFF"), .BorderBrush = Thema.Borstel("#C9820A"),
                                     .BorderThickness = New Thickness(2), .CornerRadius = New CornerRadius(10), .Padding = New Thickness(24),
                                     .MaxWidth = breedte,
                                     .HorizontalAlignment = HorizontalAlignment.Center, .VerticalAlignment = VerticalAlignment.Center}

        ' In-page overlay: verberg eerdere lagen. Esc sluit.
        For Each oud As Control In laag.Children
            oud.IsVisible = False
        Next
        laag.Children.Add(kaart)
        laag.IsVisible = True
        keyHandler = Sub(s, e)
                         ' Esc sluit de modale dialoog als de kaart bovenop staat
                         If e.Key = Avalonia.Input.Key.Escape AndAlso laag.Children.LastOrDefault() Is kaart Then
                             e.Handled = True
                             afsluit(-1)
                         End If
                     End Sub
        AddHandler laag.KeyDown, keyHandler
        ' Focus de primaire (laatste) knop
        If knoppenRij.Children.Count > 0 Then CType(knoppenRij.Children(knoppenRij.Children.Count - 1), Button).Focus()
        Return tcs.Task

    End Function
End Module
