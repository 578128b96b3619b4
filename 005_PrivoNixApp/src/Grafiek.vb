' Builds two Avalonia chart controls entirely in code: a ring chart with a clickable legend, and a
' list of horizontal bars scaled to the largest value. Both take tuples plus a caller-supplied
' value formatter and an optional callback that receives the index of the clicked item.
' Ringgrafiek.Maak lays out one arc per positive value through Boog, then stacks the total and the
' legend beside it. Balkenlijst.Maak sizes each bar through proportional star columns in a Grid.
Imports Avalonia.Controls
Imports Avalonia
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Input
Imports Avalonia.Controls.Shapes

''' <summary>Ringgrafiek, opgebouwd in code met Canvas + Ellipse/Path.</summary>
Public Module Ringgrafiek

    Public Function Maak(delen As IList(Of (Label As String, Kleur As String, Waarde As Double)),
                         formaat As Func(Of Double, String),
                         Optional midden As String = "",
                         Optional gekozen As Action(Of Integer) = Nothing,
                         Optional grootte As Double = 150) As Control
        ' Negative values are clamped to zero, so they neither shrink the total nor get an arc.
        ' For example, 30, 10 and -5 give a total of 40.
        Dim totaal = delen.Sum(Function(d) Math.Max(0, d.Waarde))
        Dim c = New Canvas() With {.Width = grootte, .Height = grootte}
        ' The radius passed to Boog is middelpunt minus half the stroke, so the stroke's outer
        ' edge stays inside the canvas. At size 150 the stroke is 27 wide, the radius is 61.5 and
        ' the outer edge lands at 75.
        Dim middelpunt = grootte / 2, dikte = grootte * 0.18
        If totaal <= 0 Then
            c.Children.Add(New Ellipse() With {.Width = grootte, .Height = grootte, .Stroke = Thema.Borstel("#E3E7EB"), .StrokeThickness = dikte})
        Else
            ' An angle of -90 degrees points straight up in screen coordinates, so the first slice
            ' starts at the top and the slices follow clockwise.
            Dim start = -90.0
            For i = 0 To delen.Count - 1
                Dim w = Math.Max(0, delen(i).Waarde)
                If w <= 0 Then Continue For
                ' A lone slice with the full total would be 360 degrees, making its start and end
                ' points equal and the arc empty. The cap of 359.99 keeps a visible ring. With 30
                ' of 40 the sweep is 270 degrees.
                Dim zw = Math.Min(359.99, 360 * w / totaal)
                Dim b = Boog(middelpunt, middelpunt, middelpunt - dikte / 2, start, zw)
                b.Stroke = Thema.Borstel(delen(i).Kleur) : b.StrokeThickness = dikte
                ToolTip.SetTip(b, VertaalFuncties.VtF($"{VertaalFuncties.Vt(delen(i).Label)}: {formaat(w)} ({(w / totaal):P0})"))
                If gekozen IsNot Nothing Then
                    ' The copy gives each handler its own index. The shared For variable would
                    ' otherwise end at delen.Count for every handler.
                    Dim i0 = i
                    b.Cursor = New Cursor(StandardCursorType.Hand)
                    AddHandler b.PointerPressed, Sub(s, e) gekozen(i0)
                End If
                c.Children.Add(b) : start += zw
            Next
        End If
        ' totaal in het midden van de grafiek
        Dim middenPaneel = New StackPanel() With {.Width = grootte, .VerticalAlignment = VerticalAlignment.Center}
        ' The total and the optional caption sit in the same Grid cell as the canvas, so they are
        ' drawn centred over the ring's hole.
        middenPaneel.Children.Add(New TextBlock() With {.Text = formaat(totaal), .FontSize = 16, .FontWeight = FontWeight.SemiBold, .HorizontalAlignment = HorizontalAlignment.Center})
        If midden <> "" Then middenPaneel.Children.Add(New TextBlock() With {.Text = midden, .FontSize = 11, .HorizontalAlignment = HorizontalAlignment.Center, .Foreground = Thema.Borstel("#5F6773")})
        Dim grafiek = New Grid() With {.Width = grootte, .Height = grootte}
        grafiek.Children.Add(c) : grafiek.Children.Add(middenPaneel)
        ' legenda (elke rij klikbaar als er een keuze-actie is)
        Dim legende = New StackPanel() With {.Spacing = 6, .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(18, 0, 0, 0)}
        For i = 0 To delen.Count - 1
            Dim d = delen(i)
            Dim r = New Grid() With {.ColumnDefinitions = New ColumnDefinitions("Auto,*,Auto"), .MinWidth = 220}
            r.Children.Add(New Border() With {.Width = 10, .Height = 10, .CornerRadius = New CornerRadius(2), .Margin = New Thickness(0, 0, 8, 0), .Background = Thema.Borstel(d.Kleur), .VerticalAlignment = VerticalAlignment.Center})
            Dim labelTekst = New TextBlock() With {.Text = d.Label, .FontSize = 12}
            Grid.SetColumn(labelTekst, 1) : r.Children.Add(labelTekst)
            Dim waardeTekst = New TextBlock() With {.Text = formaat(d.Waarde), .FontSize = 12, .FontWeight = FontWeight.SemiBold}
            waardeTekst.Margin = New Thickness(12, 0, 0, 0)
            Grid.SetColumn(waardeTekst, 2) : r.Children.Add(waardeTekst)
            If gekozen IsNot Nothing Then
                Dim i0 = i
                ' A transparent background makes the whole row respond to pointer presses, not
                ' only the text and the swatch.
                r.Background = Brushes.Transparent
                r.Cursor = New Cursor(StandardCursorType.Hand)
                AddHandler r.PointerPressed, Sub(s, e) gekozen(i0)
            End If
            legende.Children.Add(r)
        Next
        Dim uiteindelijk = New StackPanel() With {.Orientation = Orientation.Horizontal}
        uiteindelijk.Children.Add(grafiek) : uiteindelijk.Children.Add(legende)
        Return uiteindelijk
    End Function

    ''' <summary>
    ''' Angles are in degrees, with 0 pointing right and y growing downward. IsLargeArc is set when
    ''' the sweep exceeds 180, so a 270 degree slice takes the long way round.
    ''' </summary>
    Private Function Boog(cx As Double, cy As Double, straal As Double, begin As Double, zwaai As Double) As Path
        Dim graden As Func(Of Double, Double) = Function(g) g * Math.PI / 180
        Dim b = New Point(cx + straal * Math.Cos(graden(begin)), cy + straal * Math.Sin(graden(begin)))
        Dim e = New Point(cx + straal * Math.Cos(graden(begin + zwaai)), cy + straal * Math.Sin(graden(begin + zwaai)))
        Dim f = New PathFigure() With {.StartPoint = b, .IsClosed = False, .IsFilled = False}
        f.Segments.Add(New ArcSegment() With {.Point = e, .Size = New Size(straal, straal), .IsLargeArc = zwaai > 180, .SweepDirection = SweepDirection.Clockwise})
        Dim geo = New PathGeometry() : geo.Figures.Add(f)
        Return New Path() With {.Data = geo}
    End Function
End Module

''' <summary>Eenvoudige balkenlijst, balken geschaald naar de grootste waarde.</summary>
Public Module Balkenlijst
    Public Function Maak(regels As IList(Of (Label As String, Waarde As Double, Subtitel As String)),
                         kleur As String, formaat As Func(Of Double, String),
                         Optional gekozen As Action(Of Integer) = Nothing) As Control
        ' This floor keeps the divisor positive when every value is zero or negative.
        Const KleinsteMaximum As Double = 0.0001
        Dim maximumwaarde As Double
        ' Enumerable.Max throws on an empty sequence, so an empty list falls back to 1 and shows
        ' the empty-state card instead.
        If regels.Count <> 0 Then
            maximumwaarde = regels.Max(Function(r) r.Waarde)
        Else
            maximumwaarde = 1
        End If
        Dim maximum As Double = Math.Max(KleinsteMaximum, maximumwaarde)
        Dim lijst As New StackPanel() With {.Spacing = 8}
        If regels.Count = 0 Then lijst.Children.Add(Kaart.Leeg("Niets om te tonen.", "zoeken"))
        For i = 0 To regels.Count - 1
            Dim r = regels(i)
            Dim rij = New Grid() With {.RowDefinitions = New RowDefinitions("Auto,Auto"), .ColumnDefinitions = New ColumnDefinitions("*,Auto"), .Background = Brushes.Transparent}
            rij.Children.Add(New TextBlock() With {.Text = VertaalFuncties.Vt(r.Label) & If(r.Subtitel <> "", "  ·  " & VertaalFuncties.Vt(r.Subtitel), ""), .FontSize = 12, .TextTrimming = TextTrimming.CharacterEllipsis})
            Dim waardeTekst = New TextBlock() With {.Text = formaat(r.Waarde), .FontSize = 12, .FontWeight = FontWeight.SemiBold, .Margin = New Thickness(12, 0, 0, 0)}
            Grid.SetColumn(waardeTekst, 1) : rij.Children.Add(waardeTekst)
            Dim spoor = New Grid() With {.Height = 8, .Margin = New Thickness(0, 4, 0, 0)}
            ' The bar is a two-column star grid that splits the width by ratio. With a maximum of
            ' 200 and a value of 50 the columns become "0.25*,0.75*". Both shares are at least
            ' 0.001, so zero or negative values still give valid definitions. InvariantCulture
            ' forces a decimal point even when the current culture writes a comma.
            spoor.ColumnDefinitions = New ColumnDefinitions($"{Math.Max(0.001, r.Waarde / maximum).ToString(System.Globalization.CultureInfo.InvariantCulture)}*,{Math.Max(0.001, 1 - r.Waarde / maximum).ToString(System.Globalization.CultureInfo.InvariantCulture)}*")
            ' Without a column set, the coloured border sits in column 0 and therefore fills
            ' exactly the value's share.
            spoor.Children.Add(New Border() With {.CornerRadius = New CornerRadius(4), .Background = Thema.Borstel(kleur)})
            ' The track spans both columns of the second row, so it runs under both the label and
            ' the value.
            Grid.SetRow(spoor, 1) : Grid.SetColumnSpan(spoor, 2) : rij.Children.Add(spoor)
            If gekozen IsNot Nothing Then
                Dim i0 = i
                rij.Cursor = New Cursor(StandardCursorType.Hand)
                ToolTip.SetTip(rij, "Klik om te tonen")
                AddHandler rij.PointerPressed, Sub(s, e) gekozen(i0)
            End If
            lijst.Children.Add(rij)
        Next
        Return lijst
    End Function
End Module
