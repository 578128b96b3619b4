' Draws the values as a line stretched across the control's width, over a translucent filled area
' in the same colour.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Media
Public Class Verlooplijn : Inherits Control
    Public Property Waarden As IList(Of Double) = New List(Of Double)
    Public Property Kleur As String = "#0A72C2"

    Public Overrides Sub Render(ctx As DrawingContext)
        Dim n = Waarden.Count
        Dim blok = Bounds
        ' Two points are needed for the x step (n - 1), and very small bounds are skipped.
        If n < 2 OrElse blok.Width < 10 OrElse blok.Height < 6 Then Return
        Dim hoog = Waarden.Max()
        ' The lower bound never exceeds zero, so an all-positive series is measured from zero.
        Dim laag = Math.Min(0, Waarden.Min())
        ' A flat series such as all zeros would divide by zero, so the range becomes 1 and the
        ' line sits near the bottom.
        If hoog - laag < 0.000001 Then hoog = laag + 1
        ' There is a 2-pixel margin at top and bottom; with Height 40, laag 0, hoog 10 and value
        ' 5, y = 2 + 36 × 0.5 = 20.
        Dim pt = Function(i As Integer) New Point(blok.Width * i / (n - 1), 2 + (blok.Height - 4) * (1 - (Waarden(i) - laag) / (hoog - laag)))
        Dim lijn As New StreamGeometry
        Using g = lijn.Open()
            g.BeginFigure(pt(0), False)
            For i = 1 To n - 1
                g.LineTo(pt(i))
            Next
            g.EndFigure(False)
        End Using
        Dim vlak As New StreamGeometry
        Using g = vlak.Open()
            ' The area starts and ends on the bottom corners, so closing it fills the space below
            ' the line.
            g.BeginFigure(New Point(0, blok.Height), True)
            For i = 0 To n - 1
                g.LineTo(pt(i))
            Next
            g.LineTo(New Point(blok.Width, blok.Height))
            g.EndFigure(True)
        End Using
        ' The area is drawn first at 0.14 opacity, so the line stays on top.
        ctx.DrawGeometry(New SolidColorBrush(Thema.Kleur(Kleur), 0.14), Nothing, vlak)
        ctx.DrawGeometry(Nothing, New Pen(Thema.Borstel(Kleur), 1.8), lijn)
    End Sub
End Class
