Imports Avalonia.Input

Partial Public Class OfferteView
    Partial Private Class Werkblad

        ''' <summary>Het slepen van een blok lijnen binnen het werkblad.</summary>
        Friend NotInheritable Class DragDropState
            Public Sheet As Werkblad
            ''' <summary>
            ''' RowSelector gives the row under the pointer (Nothing when there is none) and whether
            ''' the block goes below it.
            ''' </summary>
            Public RowSelector As EventFunc(Of DragEventArgs, (OfferteRij, Boolean))

            Friend Sub OnDragOver(s As Object, e As DragEventArgs)
                ' Drags without the block format are left unhandled, so other handlers can take
                ' them.
                If Not e.Data.Contains(SleepFormaat) Then Return
                ' Move is offered only in edit mode with a block being dragged; otherwise None,
                ' still marked handled.
                e.DragEffects = If(Sheet._wijzigen AndAlso Sheet._sleepBlok IsNot Nothing, DragDropEffects.Move, DragDropEffects.None)
                e.Handled = True
            End Sub

            Friend Sub OnDrop(s As Object, e As DragEventArgs)
                If Not e.Data.Contains(SleepFormaat) Then Return
                e.Handled = True
                If Not Sheet._wijzigen OrElse Sheet._sleepBlok Is Nothing Then Return
                Dim doel = RowSelector.Invoke(e)
                ' Dropping the block on one of its own rows leaves it where it is.
                If doel.Item1 IsNot Nothing AndAlso Sheet._sleepBlok.Contains(doel.Item1) Then Return
                ' Item2 True places the block below the target row, for example when dropped on
                ' its lower half.
                Sheet.VerplaatsBlok(Sheet._sleepBlok, doel.Item1, doel.Item2)
            End Sub
        End Class

    End Class
End Class
