Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.VisualTree

'''<summary>
''' Een <see cref="DataGrid"/> die <see cref="DataGrid.IsReadOnly"/> staat, kan op
''' ENTER geklapt worden: ENTER werkt dan als dubbeltikken op het geselecteerde item.
''' Gebruik <see cref="Aan"/> om weer te geven dat de grid enter klapt.
''' </summary>
Public Module EnterOpent

    Private Const Klasse = NameOf(EnterOpent)

    Public Sub Koppel()
        ' The tunnel phase runs before bubbling handlers, so Enter is caught before it is handled
        ' on its way back up.
        DataGrid.KeyDownEvent.AddClassHandler(Of DataGrid)(AddressOf Toets, RoutingStrategies.Tunnel, handledEventsToo:=False)
    End Sub

    Public Sub Aan(ByVal g As DataGrid)
        ' Marking opts the grid in. The check keeps the class from being added twice.
        If Not g.Classes.Contains(Klasse) Then g.Classes.Add(Klasse)
    End Sub

    Private Sub Toets(ByVal g As DataGrid, ByVal e As KeyEventArgs)
        If e.Handled = False AndAlso
                e.Key = Key.Enter AndAlso
                e.KeyModifiers = KeyModifiers.None AndAlso
                g.Classes.Contains(Klasse) AndAlso
                g.IsReadOnly AndAlso
                g.SelectedItem IsNot Nothing AndAlso
                TypeOf e.Source IsNot Button AndAlso
                TypeOf e.Source IsNot TextBox AndAlso
                TypeOf e.Source IsNot ComboBox AndAlso
                TypeOf e.Source IsNot AutoCompleteBox Then
            '' Enter is alleen in de grid.
            Dim v = TryCast(e.Source, Visual)
            ' FindAncestorOfType returns the nearest grid, so Enter inside a nested grid does not
            ' trigger the outer one.
            If v Is Nothing OrElse
                ReferenceEquals(v, g) OrElse
                ReferenceEquals(v.FindAncestorOfType(Of DataGrid), g) Then
                '' Ongecompliceerd ENTER
                '' De datagrid is readonly
                e.Handled = True
                ' Handled is set first so the grid does not also act on Enter. The double tap
                ' carries no pointer data.
                g.RaiseEvent(New Avalonia.Input.TappedEventArgs(InputElement.DoubleTappedEvent, Nothing))
            End If
        End If
    End Sub

End Module
