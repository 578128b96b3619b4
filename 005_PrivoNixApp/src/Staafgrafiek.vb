' Builds a bar chart control with one column per label, drawn either as stacked series or as
' series side by side. Maak first computes per-column sums of the clamped values and a scale
' maximum, then fills two grids with matching star columns: one for the bars and one for the axis
' labels. Each column panel gets its bars, a value text on top, a tooltip and, when gekozen is
' given, a click handler. A legend is added at the end, and a placeholder is added when every
' column sums to zero or less. The result stacks the bars, a baseline, the labels and the legend.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media

''' <summary>Staafgrafiek met één kolom per label. Standaard worden de reeksen per kolom gestapeld;
''' met naastElkaar krijgt elke reeks een eigen staaf. Bij veel labels wordt maar één op de zoveel
''' label getoond. <paramref name="gekozen"/> maakt de kolommen klikbaar; de tip per kolom toont de
''' waarde van elke reeks.</summary>
Public Module Staafgrafiek

    Public Function Maak(labels As IList(Of String),
                         reeksen As IList(Of (Naam As String, Kleur As String, Waarden As IList(Of Double))),
                         formaat As Func(Of Double, String), Optional hoogte As Double = 170,
                         Optional gekozen As Action(Of Integer) = Nothing,
                         Optional naastElkaar As Boolean = False,
                         Optional tips As IList(Of String) = Nothing) As Control
        Dim n = labels.Count
        ' Negative values are clamped to 0 before summing, and every reeks must have at least n
        ' values because index i is read from each one.
        Dim sommen = Enumerable.Range(0, n).Select(Function(i) reeksen.Sum(Function(r) Math.Max(0, r.Waarden(i)))).ToList()
        ' The floor of 1 prevents division by zero in the height formula. With no labels, sommen
        ' is empty and the maximum falls back to 1.
        Dim maxVal = Math.Max(1.0, If(sommen.Count = 0, 1.0, sommen.Max()))
        ' Naast elkaar: top = hoogste REEKSWAARDE (niet de som).
        If naastElkaar Then maxVal = Math.Max(1.0, reeksen.SelectMany(Function(r) r.Waarden).DefaultIfEmpty(1.0).Max())
        ' Thins the labels when there are more than 14. For example, n=30 gives Ceiling(2.5)=3, so
        ' labels 0, 3, 6 and so on are shown, while n=14 shows every label.
        Dim [step] = If(n > 14, CInt(Math.Ceiling(n / 12.0)), 1)
        Dim g = New Grid With {.Height = hoogte}
        ' Uses the same equal star columns as g, so each label lines up under its bar column.
        Dim etiketten = New Grid()
        For i = 0 To n - 1
            Dim kolomIndex = i
            g.ColumnDefinitions.Add(New ColumnDefinition(1, GridUnitType.Star))
            etiketten.ColumnDefinitions.Add(New ColumnDefinition(1, GridUnitType.Star))
            Dim kolomPaneel = New StackPanel With {.VerticalAlignment = VerticalAlignment.Bottom, .Margin = New Thickness(2, 0)}
            If naastElkaar Then
                ' Open staven naast elkaar: elke reeks in eigen kolom, groeiend vanaf de basis.
                Dim staven = New Grid With {.VerticalAlignment = VerticalAlignment.Bottom}
                ' Zero values still get an empty column, so a given series keeps the same
                ' horizontal slot in every group.
                For ri = 0 To reeksen.Count - 1
                    Dim reeksIndex = ri
                    staven.ColumnDefinitions.Add(New ColumnDefinition(1, GridUnitType.Star))
                    Dim v = Math.Max(0, reeksen(ri).Waarden(kolomIndex))
                    ' 22 units of hoogte stay outside the bar scale, and positive values get at
                    ' least 2 units. With hoogte 170, v=50 and maxVal=200, the height is
                    ' 148*50/200=37.
                    Dim vorm = New Border With {
                        .Height = If(v <= 0, 0, Math.Max(2, (hoogte - 22) * v / maxVal)),
                        .Background = Thema.Borstel(reeksen(ri).Kleur),
                        .CornerRadius = New CornerRadius(3, 3, 0, 0),
                        .VerticalAlignment = VerticalAlignment.Bottom, .Margin = New Thickness(1, 0)}
                    Grid.SetColumn(vorm, reeksIndex)
                    staven.Children.Add(vorm)
                Next
                kolomPaneel.Children.Add(staven)
            Else
                For ri = reeksen.Count - 1 To 0 Step -1   ' eerste reeks onderaan
                    Dim reeksIndex = ri
                    Dim v = Math.Max(0, reeksen(reeksIndex).Waarden(kolomIndex))
                    If v <= 0 Then Continue For
                    ' The segment added first is the top of the stack, so only that one gets
                    ' rounded top corners. Zero segments are skipped, so the rounding lands on the
                    ' highest visible segment.
                    kolomPaneel.Children.Add(New Border With {.Height = Math.Max(2, (hoogte - 22) * v / maxVal), .Background = Thema.Borstel(reeksen(reeksIndex).Kleur),
                                                        .CornerRadius = If(kolomPaneel.Children.Count = 0, New CornerRadius(4, 4, 0, 0), New CornerRadius(0))})
                Next
            End If
            ' Shown only in stacked mode with a positive sum and at most 16 columns. The Replace
            ' calls compact the text, turning "€ 1 k" into "€1k".
            Dim waarde = New TextBlock With {.Text = If(sommen(i) > 0 AndAlso Not naastElkaar AndAlso n <= 16, formaat(sommen(i)).Replace("€ ", "€").Replace(" k", "k").Replace(" mln", "m").Replace(" M", "M"), ""), .FontSize = 11, .HorizontalAlignment = HorizontalAlignment.Center, .TextAlignment = TextAlignment.Center,
                                             .Margin = New Thickness(0, 0, 0, 2), .Foreground = Thema.Borstel("#5F6773"), .FontFeatures = Kolom.Tabulair}
            ' The value text is inserted at index 0, after the bars are counted for the corner
            ' check, so it sits above them.
            kolomPaneel.Children.Insert(0, waarde)
            If gekozen IsNot Nothing Then
                ' Without a background, only the bars would react to the pointer; the transparent
                ' background makes empty space in the column clickable too.
                kolomPaneel.Background = Brushes.Transparent   ' hele kolom klikbaar
                kolomPaneel.Cursor = New Cursor(StandardCursorType.Hand)
                ' kolomIndex is a per-iteration copy, so each handler gets its own column index.
                AddHandler kolomPaneel.PointerPressed, Sub(s, e) gekozen(kolomIndex)
            End If
            ' The tooltip title is tips(i) when tips covers this index, otherwise the label. The
            ' per-series lines format the raw, unclamped values.
            Dim groepTip = VertaalFuncties.Vt(If(tips IsNot Nothing AndAlso i < tips.Count, tips(i), labels(i))) & System.Environment.NewLine &
                String.Join(System.Environment.NewLine, reeksen.Select(Function(r) VertaalFuncties.VtF($"{VertaalFuncties.Vt(r.Naam)}: {formaat(r.Waarden(kolomIndex))}")))
            ToolTip.SetTip(kolomPaneel, groepTip)
            Grid.SetColumn(kolomPaneel, i)
            g.Children.Add(kolomPaneel)
            Dim label = New TextBlock With {.Text = If(i Mod [step] = 0, labels(i), ""), .FontSize = 11, .HorizontalAlignment = HorizontalAlignment.Center,
                                            .TextAlignment = TextAlignment.Center, .Foreground = Thema.Borstel("#5F6773"), .Margin = New Thickness(0, 4, 0, 0)}
            Grid.SetColumn(label, i)
            etiketten.Children.Add(label)
        Next
        ' Legenda.
        Dim legenda = New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 16, .Margin = New Thickness(0, 8, 0, 0)}
        For Each r In reeksen
            Dim rij = New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 6}
            rij.Children.Add(New Border With {.Width = 10, .Height = 10, .CornerRadius = New CornerRadius(2), .Background = Thema.Borstel(r.Kleur), .VerticalAlignment = VerticalAlignment.Center})
            rij.Children.Add(New TextBlock With {.Text = r.Naam, .FontSize = 11})
            legenda.Children.Add(rij)
        Next
        ' All sums are zero or less, which includes the case n=0. Math.Max(1, n) keeps the span
        ' valid when there are no columns.
        If sommen.All(Function(x) x <= 0) Then
            Dim leeg = Kaart.Leeg("Nog niets in deze periode.", "kalender")
            Grid.SetColumnSpan(leeg, Math.Max(1, n))
            g.Children.Add(leeg)
        End If
        Dim bundel = New StackPanel()
        bundel.Children.Add(g)
        bundel.Children.Add(New Border With {.Height = 1, .Background = Thema.Borstel("#E3E7EB")})
        bundel.Children.Add(etiketten)
        bundel.Children.Add(legenda)
        Return bundel
    End Function

End Module
