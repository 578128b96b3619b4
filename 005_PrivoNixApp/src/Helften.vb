' Lays out its children side by side in equal-width columns separated by Tussenruimte. Measure
' offers each child the column width and reports the tallest child. Arrange places child i at x =
' i × (column + gap).
Imports Avalonia
Imports Avalonia.Controls

''' <summary>Verdeelt de beschikbare breedte in gelijke kolommen, met Tussenruimte ertussen.
''' Bij twee kinderen: precies 50/50. Geen schuiven, geen elastiekjes.</summary>
Public Class Helften
    Inherits Panel

    Public Property Tussenruimte As Double = 16

    Private Function Kolombreedte(totaal As Double) As Double
        Dim aantal = Math.Max(1, Children.Count)
        ' For example, a width of 400 with 2 children and a gap of 16 gives (400 − 16) / 2 = 192
        ' per column. The result never goes below zero.
        Return Math.Max(0.0, (totaal - Tussenruimte * (aantal - 1)) / aantal)
    End Function

    Protected Overrides Function MeasureOverride(beschikbaar As Size) As Size
        Dim oneindig = Double.IsInfinity(beschikbaar.Width)
        Dim kolom = If(oneindig, Double.PositiveInfinity, Kolombreedte(beschikbaar.Width))
        Dim hoogte As Double = 0
        Dim breed As Double = 0
        For Each kind In Children
            kind.Measure(New Size(kolom, beschikbaar.Height))
            hoogte = Math.Max(hoogte, kind.DesiredSize.Height)
            breed += kind.DesiredSize.Width
        Next
        ' With a finite width the panel asks for zero width and fills whatever it receives. Only
        ' under an unbounded width does it sum the children's widths plus the gaps.
        Return New Size(If(oneindig, breed + Tussenruimte * Math.Max(0, Children.Count - 1), 0), hoogte)
    End Function

    Protected Overrides Function ArrangeOverride(eind As Size) As Size
        Dim kolom = Kolombreedte(eind.Width)
        For i = 0 To Children.Count - 1
            Children(i).Arrange(New Rect(i * (kolom + Tussenruimte), 0, kolom, eind.Height))
        Next
        Return eind
    End Function
End Class
