' Detaches a control from the element that holds it so it can be placed elsewhere, by removing it
' from a panel's children or clearing the child or content slot of a decorator, content control or
' content presenter.
Imports Controls = Avalonia.Controls
Public Module Ouder

    ''' <summary>
    ''' Haalt c uit zijn bovenliggende element, zodat hij elders ingevoegd
    ''' kan worden.
    ''' </summary>
    Public Function Los(Of T As Controls.Control)(c As T) As T
        If c Is Nothing Then Return c
        Dim p = c.Parent
        If TypeOf p Is Controls.Panel Then
            CType(p, Controls.Panel).Children.Remove(c)
        ElseIf TypeOf p Is Controls.Decorator Then
            With CType(p, Controls.Decorator)
                ' The slot is cleared only when it still holds c itself.
                If .Child Is c Then .Child = Nothing
            End With
        ElseIf TypeOf p Is Controls.ContentControl Then
            With CType(p, Controls.ContentControl)
                If .Content Is c Then .Content = Nothing
            End With
        ElseIf TypeOf p Is Controls.Presenters.ContentPresenter Then
            With CType(p, Controls.Presenters.ContentPresenter)
                If .Content Is c Then .Content = Nothing
            End With
        End If
        ' With any other kind of parent, c comes back still attached. It is returned so the call
        ' can be nested inside an insertion.
        Return c
    End Function

End Module
