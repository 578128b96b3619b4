' Builds an Avalonia editor for a project budget. It lays out five amount text boxes in a two-row
' grid, with a checkbox and an explanatory note below, all stacked in one panel. Maak returns that
' panel together with a Lees closure that captures the same controls. The caller shows Paneel and
' later calls Lees to read the edited values back into a new ProjectBudget. Display and parsing
' both use the current culture. When mag is False the boxes are read-only and the checkbox is
' disabled.
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Projecten

Public Module ProjectBudgetVelden

    Public Class Velden

        Public Property Paneel As Control

        Public Property Lees As Func(Of ProjectBudget)

    End Class

    Public Function Maak(b As ProjectBudget, mag As Boolean) As Velden

        Dim Cultuur = Globalization.CultureInfo.CurrentCulture

        ' A zero amount shows as an empty box so the "0" watermark appears instead. Other amounts
        ' keep at most two decimals with group separators, so 1234.5 shows as "1.234,5" under a
        ' Dutch culture.
        Dim MaakVak = Function(waarde As Double) New TextBox With {.Text = If(waarde = 0, "", waarde.ToString("#,##0.##", Cultuur)), .HorizontalContentAlignment = HorizontalAlignment.Right, .Watermark = "0", .IsReadOnly = Not mag}
        Dim Materiaal = MaakVak(b.Materiaal)
        Dim Materieel = MaakVak(b.Materieel)
        Dim Onderaanneming = MaakVak(b.Onderaanneming)
        Dim Diversen = MaakVak(b.Diversen)
        Dim Overschrijding = MaakVak(b.Overschrijding)
        Dim OpBestelbonnen = New CheckBox With {.Content = "Nakijken bij bestelbonnen (waarschuwen als het budget overschreden wordt)", .IsChecked = b.OpBestelbonnen, .IsEnabled = mag}

        ' Five star-width field columns sit between four 10-pixel spacer columns. Kolom * 2
        ' therefore places the fields in columns 0, 2, 4, 6 and 8, with each label in row 0 and
        ' its box in row 1.
        Dim Raster = New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,10,*,10,*,10,*,10,*"), .RowDefinitions = New RowDefinitions("Auto,Auto")}
        Dim Kolom As Integer = 0
        For Each Regel As (String, TextBox) In {
            ("Materiaal", Materiaal),
            ("Materieel", Materieel),
            ("Onderaanneming", Onderaanneming),
            ("Diversen", Diversen),
            ("Overschrijding (bedrag)", Overschrijding)
        }
            Dim Tekst = Kaart.CreateTextBlock(Regel.Item1, {"Muted"})
            Grid.SetColumn(Tekst, Kolom * 2)
            Raster.Children.Add(Tekst)
            Grid.SetColumn(Regel.Item2, Kolom * 2)
            Grid.SetRow(Regel.Item2, 1)
            Raster.Children.Add(Regel.Item2)
            Kolom += 1
        Next

        Dim Uitleg = Kaart.CreateTextBlock("Kostprijs per soort. Telt mee in de analyse als het project geen offerte heeft (anders komt het budget uit de offerte). De arbeid volgt uit de resterende uren van de projectleider.", {"Muted"})
        Uitleg.TextWrapping = TextWrapping.Wrap

        Dim Paneel = New StackPanel With {.Spacing = 6}
        Paneel.Children.Add(Raster)
        Paneel.Children.Add(OpBestelbonnen)
        Paneel.Children.Add(Uitleg)

        Dim Lees As Func(Of ProjectBudget) = Function()

                                                 Dim bedragen(4) As Double
                                                 For Each i In {0, 1, 2, 3, 4}
                                                     ' The index order here must match the array
                                                     ' positions used when the ProjectBudget is built at
                                                     ' the end.
                                                     Dim tekst = (If(i = 0, Materiaal, If(i = 1, Materieel, If(i = 2, Onderaanneming, If(i = 3, Diversen, Overschrijding))))).Text
                                                     ' Null text counts as empty, and spaces and the euro
                                                     ' sign are stripped, so "€ 1 250" parses as 1250.
                                                     tekst = If(tekst, "").Trim.Replace(" ", "").Replace("€", "")

                                                     ' An emptied box reads as zero rather than as an
                                                     ' error.
                                                     If tekst = "" Then
                                                         bedragen(i) = 0
                                                     Else

                                                         ' A single unparseable box makes Lees return Nothing
                                                         ' for the whole budget, so callers must check for
                                                         ' Nothing before using the result.
                                                         If Not Double.TryParse(tekst, Globalization.NumberStyles.Number, Cultuur, bedragen(i)) Then
                                                             Return Nothing
                                                         End If

                                                     End If
                                                 Next

                                                 ' An unchecked or indeterminate checkbox reads as
                                                 ' False.
                                                 Return New ProjectBudget With {.Materiaal = bedragen(0), .Materieel = bedragen(1), .Onderaanneming = bedragen(2), .Diversen = bedragen(3), .Overschrijding = bedragen(4), .OpBestelbonnen = OpBestelbonnen.IsChecked.GetValueOrDefault}

                                             End Function

        Return New Velden With {.Paneel = Paneel, .Lees = Lees}

    End Function

End Module
