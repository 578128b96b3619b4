' Maak builds a line chart as a plot control stacked above a legend, and both share the same
' series, target and formatter lists. LijnVlak draws everything in Render, from a value range
' recomputed on every pass out of all series values and target values together. Its pointer
' handlers keep the hovered label index in _muis, refresh the tooltip and request a redraw, and
' Render then highlights that index. Each series is read by label position, so its value list must
' hold at least as many entries as there are labels.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Shapes
Imports Avalonia.Layout
Imports Avalonia.Media

Public Module Lijngrafiek
    ' Een eenvoudige, selfcontained lijngrafiek met een linker
    ' Y-as (formatter bepaalt de labels) en onderaan een X-as met labels.
    Public Function Maak(labels As IList(Of String),
                          reeksen As IList(Of (naam As String, kleur As String, waarden As IList(Of Double))),
                          doelen As IList(Of (naam As String, kleur As String, waarde As Double)),
                          formaat As Func(Of Double, String),
                          Optional hoogte As Double = 200) As Control
        ' Only the plot area gets the requested height; the legend below sizes itself, so the
        ' whole control is taller than hoogte.
        Dim vlak As New LijnVlak(labels, reeksen, doelen, formaat) With {.Height = hoogte}

        Dim legenda As New WrapPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 8, 0, 0)}
        For Each r In reeksen
            legenda.Children.Add(Sleutel(r.naam, r.kleur, stippel:=False))
        Next
        ' Target keys carry their formatted value in the label, because the dashed line on the
        ' plot has no text of its own.
        For Each r In doelen
            legenda.Children.Add(Sleutel($"{r.naam} ({formaat(r.waarde)})", r.kleur, stippel:=True))
        Next

        Dim sp As New StackPanel()
        sp.Children.Add(vlak)
        sp.Children.Add(legenda)
        Return sp
    End Function

    Private Function Sleutel(naam As String, kleur As String, stippel As Boolean) As Control
        Dim sp As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 6, .Margin = New Thickness(0, 0, 16, 0)}
        ' A dashed key is drawn as a thinner, 70% opaque swatch to match the semi-transparent
        ' target lines on the plot.
        sp.Children.Add(New Border With {.Width = 14,
                                         .Height = If(stippel, 2, 3),
                                         .VerticalAlignment = VerticalAlignment.Center,
                                         .Background = New SolidColorBrush(Thema.Kleur(kleur), If(stippel, 0.7, 1.0))})
        sp.Children.Add(New TextBlock With {.Text = naam, .FontSize = 11})
        Return sp
    End Function

    Private Class LijnVlak
        Inherits Control
        Private ReadOnly _labels As IList(Of String)
        Private ReadOnly _reeksen As IList(Of (naam As String, kleur As String, waarden As IList(Of Double)))
        Private ReadOnly _doelen As IList(Of (naam As String, kleur As String, waarde As Double))
        Private ReadOnly _formaat As Func(Of Double, String)
        ''' <summary>
        ''' Index of the label under the pointer, or -1 while the pointer is outside; Render uses it
        ''' for the cursor line and the enlarged markers.
        ''' </summary>
        Private _muis As Integer = -1

        ''' <summary>
        ''' Margins in pixels: Links reserves room for the Y-axis labels, Onder for the X-axis
        ''' labels, Boven keeps the top grid line off the edge.
        ''' </summary>
        Private Const Links As Double = 56
        Private Const Onder As Double = 20
        Private Const Boven As Double = 8

        Public Sub New(labels As IList(Of String),
                       reeksen As IList(Of (naam As String, kleur As String, waarden As IList(Of Double))),
                       doelen As IList(Of (naam As String, kleur As String, waarde As Double)),
                       formaat As Func(Of Double, String))
            _labels = labels
            _reeksen = reeksen
            _doelen = doelen
            _formaat = formaat
            ClipToBounds = False
            AddHandler PointerMoved, Sub(s, e)
                                         Dim x = e.GetPosition(Me).X
                                         Dim n = _labels.Count
                                         ' Maps the pointer to the nearest label by rounding its
                                         ' fraction of the plot width; e.g. width 456, 5 labels, x
                                         ' 176 gives 120/400*4 = 1.2, so index 1.
                                         Dim i = If(n <= 1, 0, CInt((x - Links) / Math.Max(1, Bounds.Width - Links) * (n - 1)))
                                         ' Clamping keeps a pointer in the left margin on index 0
                                         ' and one past the right edge on the last label.
                                         i = Math.Max(0, Math.Min(n - 1, i))
                                         ' The tooltip is rebuilt and a redraw requested only when
                                         ' the hovered index changes, not on every pointer
                                         ' movement.
                                         If i <> _muis Then
                                             _muis = i
                                             ToolTip.SetTip(Me, Vt(_labels(i)) & Environment.NewLine &
                                                 String.Join(Environment.NewLine, _reeksen.Select(Function(r) VtF($"{Vt(r.naam)}: {_formaat(r.waarden(i))}"))))
                                             InvalidateVisual()
                                         End If
                                     End Sub
            AddHandler PointerExited, Sub(s, e)
                                          _muis = -1
                                          InvalidateVisual()
                                      End Sub
        End Sub

        Public Overrides Sub Render(ctx As DrawingContext)
            Dim b = Bounds
            Dim aantal = _labels.Count
            ' 76 is the left margin plus 20 pixels, the minimum width at which a plot is still
            ' drawn.
            If aantal = 0 OrElse b.Width < 76 Then Exit Sub

            Dim alleWaarden = _reeksen.SelectMany(Function(r) r.waarden).Concat(_doelen.Select(Function(d) d.waarde)).ToList()
            ' The range always contains zero and spans at least 1, so max - min is never zero;
            ' values 3..40 give 0..40, values -5..0.5 give -5..1.
            Dim max = Math.Max(1, If(alleWaarden.Count = 0, 1, alleWaarden.Max()))
            Dim min = Math.Min(0, If(alleWaarden.Count = 0, 0, alleWaarden.Min()))

            Dim plotBreed = b.Width - Links
            Dim plotHoog = b.Height - Onder - Boven
            Dim xVan = Function(i As Integer) As Double
                           ' A single label is centred; otherwise the first label sits on the Y
                           ' axis and the last on the right edge.
                           Return Links + If(aantal = 1, plotBreed / 2, plotBreed * i / (aantal - 1))
                       End Function
            Dim yVan = Function(waarde As Double) As Double
                           Return Boven + plotHoog * (1 - (waarde - min) / (max - min))
                       End Function

            Dim assen = Thema.Borstel("#5F6773")
            Dim raster = New Pen(Thema.Borstel("#E3E7EB"), 1)
            ' Five grid lines at 0%, 25%, 50%, 75% and 100% of the range; for 0..40 they fall on
            ' 0, 10, 20, 30 and 40.
            For i As Integer = 0 To 4
                Dim waarde As Double = min + (max - min) * i / 4
                Dim y = yVan(waarde)
                ctx.DrawLine(raster, New Point(Links, y), New Point(b.Width, y))
                Dim ft As New FormattedText(_formaat(waarde), System.Globalization.CultureInfo.CurrentCulture,
                                            FlowDirection.LeftToRight, Typeface.Default, 10, assen)
                ' Labels are right-aligned 6 pixels left of the plot and vertically centred on
                ' their grid line.
                ctx.DrawText(ft, New Point(Links - ft.Width - 6, y - ft.Height / 2))
            Next

            ' Allows about one X label per 60 pixels; a 300-pixel plot gives 5 slots, so 12 labels
            ' get step ceil(12/5) = 3 and show labels 0, 3, 6 and 9.
            Dim etiketStap = Math.Max(1, CInt(Math.Ceiling(aantal / Math.Max(1, plotBreed / 60))))
            For i As Integer = 0 To aantal - 1 Step etiketStap
                Dim ft As New FormattedText(_labels(i), System.Globalization.CultureInfo.CurrentCulture,
                                            FlowDirection.LeftToRight, Typeface.Default, 10, assen)
                ' Each label is centred under its point but shifted so it never extends past the
                ' left or right edge of the control.
                ctx.DrawText(ft, New Point(Math.Min(b.Width - ft.Width, Math.Max(0, xVan(i) - ft.Width / 2)), b.Height - Onder + 4))
            Next

            For Each d In _doelen
                Dim y = yVan(d.waarde)
                ctx.DrawLine(New Pen(New SolidColorBrush(Thema.Kleur(d.kleur), 0.7), 1.5,
                                     New DashStyle(New Double() {4, 3}, 0)),
                             New Point(Links, y), New Point(b.Width, y))
            Next

            For Each r In _reeksen
                Dim lijn = New Pen(Thema.Borstel(r.kleur), 2.2)
                Dim geom As New StreamGeometry()
                Using gg = geom.Open()
                    ' The figure is left open and unfilled, so the series is drawn as a polyline
                    ' only.
                    gg.BeginFigure(New Point(xVan(0), yVan(r.waarden(0))), False)
                    For i As Integer = 1 To aantal - 1
                        gg.LineTo(New Point(xVan(i), yVan(r.waarden(i))))
                    Next
                    gg.EndFigure(False)
                End Using
                ctx.DrawGeometry(Nothing, lijn, geom)
                ' Up to 24 labels every point gets a marker; beyond that only the hovered point
                ' does, and it is drawn larger.
                If aantal <= 24 OrElse _muis >= 0 Then
                    For i As Integer = 0 To aantal - 1
                        If aantal <= 24 OrElse i = _muis Then
                            ctx.DrawEllipse(Thema.Borstel("#FFFFFF"), lijn, New Point(xVan(i), yVan(r.waarden(i))),
                                            If(i = _muis, 4.5, 2.5), If(i = _muis, 4.5, 2.5))
                        End If
                    Next
                End If
            Next

            If _muis >= 0 Then
                ctx.DrawLine(New Pen(assen, 1, New DashStyle(New Double() {2, 2}, 0)),
                             New Point(xVan(_muis), Boven), New Point(xVan(_muis), Boven + plotHoog))
            End If
            ' Raak-vlak zodat de muis-positie op de hele breedte wordt gevoeld.
            ctx.DrawRectangle(Brushes.Transparent, Nothing, New Rect(0, 0, b.Width, b.Height))
        End Sub
    End Class
End Module
