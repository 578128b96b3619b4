Imports Avalonia.Controls

Partial Public Class OfferteView

    ''' <summary>Of een offerterij in het gekozen raster geselecteerd is.</summary>
    Friend NotInheritable Class SelectedRowPredicate
        Public Grid As DataGrid

        ''' <summary>
        ''' Copies the grid from another predicate; with Nothing, Grid stays Nothing until it is
        ''' set.
        ''' </summary>
        Public Sub New(other As SelectedRowPredicate)
            If other IsNot Nothing Then
                Grid = other.Grid
            End If
        End Sub

        ''' <summary>
        ''' Grid must be set first, because the row is looked up in that grid's current selection.
        ''' </summary>
        Friend Function IsRowSelected(r As OfferteRij) As Boolean
            Return Grid.SelectedItems.Contains(r)
        End Function
    End Class

End Class
