Imports Avalonia.Controls
Imports Avalonia.Data
Imports Avalonia.Data.Converters
Imports Avalonia.Layout
Imports Avalonia.Media

Partial Public Class OfferteView
    Partial Private Class Werkblad

        ''' <summary>De margecel van het werkblad: rood onder de drempel (RedThreshold, in %).</summary>
        Friend NotInheritable Class MargeCellFactory
            ''' <summary>
            ''' PickBrush turns the cell red only when the margin is strictly below this value. With
            ''' 10, a margin of 9.9 gets #D64545 and exactly 10 keeps #1F2933.
            ''' </summary>
            Public RedThreshold As Double
            Public BrushConverter As IValueConverter

            Friend Function PickBrush(marge As Double?) As IBrush
                ' A margin without a value never counts as under the threshold, so it keeps the
                ' dark text colour.
                Return Thema.Borstel(If(marge.HasValue AndAlso marge.Value < RedThreshold, "#D64545", "#1F2933"))
            End Function

            Friend Function CreateMargeCell(r As OfferteRij, ns As INameScope) As Control
                Dim cel As New TextBlock With {.HorizontalAlignment = HorizontalAlignment.Right, .VerticalAlignment = VerticalAlignment.Center, .Margin = New Avalonia.Thickness(6, 0)}
                cel.Bind(TextBlock.TextProperty, New Binding("Marge"))
                ' The text shows Marge, but the colour follows MargePct through BrushConverter.
                ' Both paths resolve from the cell's DataContext.
                cel.Bind(TextBlock.ForegroundProperty, New Binding("MargePct") With {.Converter = BrushConverter})
                Return cel
            End Function
        End Class

    End Class
End Class
