Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.VisualTree

''' <summary>
''' Sneltoetsen van een scherm op het niveau van zijn venster: zolang het scherm in beeld hangt, ziet
''' de handler elke toets van het venster vóór het veld met de focus (ook in een tekstvak).
''' </summary>
Public NotInheritable Class VensterToetsen

    Private Sub New()
    End Sub

    ''' <summary>Koppelt de handler aan het venster van het scherm, telkens het scherm in beeld komt.</summary>
    Public Shared Sub Koppel(scherm As Control, handler As Action(Of KeyEventArgs))
        Dim venster As TopLevel = Nothing
        Dim toets As EventHandler(Of KeyEventArgs) = Sub(s, e)
                                                         If Not e.Handled AndAlso scherm.IsEffectivelyVisible Then handler(e)
                                                     End Sub
        AddHandler scherm.AttachedToVisualTree,
            Sub(s, e)
                venster = TopLevel.GetTopLevel(scherm)
                venster?.AddHandler(InputElement.KeyDownEvent, toets, RoutingStrategies.Tunnel)
            End Sub
        AddHandler scherm.DetachedFromVisualTree,
            Sub(s, e)
                venster?.RemoveHandler(InputElement.KeyDownEvent, toets)
                venster = Nothing
            End Sub
        ' A screen that already hangs in a window gets the keys at once.
        If scherm.IsAttachedToVisualTree() Then
            venster = TopLevel.GetTopLevel(scherm)
            venster?.AddHandler(InputElement.KeyDownEvent, toets, RoutingStrategies.Tunnel)
        End If
    End Sub

    ''' <summary>Precies deze toets met precies deze modifiers (bv. Ctrl zonder Shift).</summary>
    Public Shared Function IsKeyWithModifiers(e As KeyEventArgs, toets As Key, modifiers As KeyModifiers) As Boolean
        Return e.Key = toets AndAlso e.KeyModifiers = modifiers
    End Function

    ''' <summary>Of de toets in een tekstvak werd ingetikt.</summary>
    Public Shared Function InTekstvak(e As KeyEventArgs) As Boolean
        Dim bron = TryCast(e.Source, Visual)
        Return TypeOf bron Is TextBox OrElse bron?.FindAncestorOfType(Of TextBox)() IsNot Nothing
    End Function

End Class
