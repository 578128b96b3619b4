Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.VisualTree

Partial Public Class OfferteView
    Partial Private Class Werkblad

        ''' <summary>Vaste hulpfuncties van het werkblad.</summary>
        Friend NotInheritable Class ColumnLambdaCache
            Public Shared ReadOnly Instance As New ColumnLambdaCache

            ''' <summary>
            ''' De rij onder de muis bij het slepen, en of het sleepblok eronder (onderste helft)
            ''' of erboven komt. Zonder rij: Nothing, het blok gaat dan achteraan.
            ''' </summary>
            Friend Function ResolveDropTarget(e As DragEventArgs) As (OfferteRij, Boolean)
                Dim rij = TryCast(e.Source, Avalonia.Visual)?.FindAncestorOfType(Of DataGridRow)(True)
                If rij Is Nothing Then Return (Nothing, True)
                Return (TryCast(rij.DataContext, OfferteRij), e.GetPosition(rij).Y > rij.Bounds.Height / 2)
            End Function
        End Class

    End Class
End Class
