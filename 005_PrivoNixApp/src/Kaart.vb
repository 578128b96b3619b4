' Builds reusable Avalonia pieces for the app's pages: loading, empty and skeleton placeholders,
' Kpi tiles, status badges, sum rows and label/value rows. Each public function builds a new
' control tree and returns it, so callers own the result and can place it once. All colours pass
' through the private Brush helper into Thema, so the hex literals resolve through the current
' theme. Much of the look comes from style classes such as "Card", "Skelet", "Badge" and "Muted".
' SumRow assembles its row from the private Blok and Teken helpers. Detach lets an already placed
' control be moved into another panel.
Imports Avalonia
Imports Avalonia.Collections
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Controls.Shapes
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Media.Immutable

''' <summary>Helpers voor de kaart-lijsten, Kpi-tegels en som-rijen, de herkenbare schermdelen.</summary>
Public Module Kaart

    ''' <summary>Een tekstblok met de opgegeven stijlklassen (bv. "Muted").</summary>
    Public Function CreateTextBlock(tekst As String, ParamArray klassen As String()) As TextBlock
        Dim b As New TextBlock With {.Text = tekst}
        ' An empty ParamArray adds no classes, so calling with only text gives an unstyled block.
        b.Classes.AddRange(klassen)
        Return b
    End Function

    ''' <summary>Kort-pad naar een merkkleur van het huidige thema.</summary>
    Private Function Brush(hex As String) As IBrush
        Return Thema.Borstel(hex)
    End Function

    ''' <summary>Laad-staat: draaiend ringetje met toelichtende tekst.</summary>
    Public Function Laden(tekst As String) As Control
        Dim ring As New Arc
        ' The Arc gets no size, angles or stroke here, so all of that must come from a style
        ' matching the "Draaier" class.
        ring.Classes.Add("Draaier")
        Dim rij As New StackPanel With {
            .Orientation = Orientation.Horizontal, .Spacing = 10, .Margin = New Thickness(2, 6)
        }
        rij.Children.Add(ring)
        Dim tekstBlok = CreateTextBlock(tekst, "Muted")
        tekstBlok.VerticalAlignment = VerticalAlignment.Center
        rij.Children.Add(tekstBlok)
        rij.Classes.Add("Laden")
        Return rij
    End Function

    ''' <summary>Lege-staat: een ingetogen icoon met een korte tekst eronder.</summary>
    Public Function Leeg(tekst As String, Optional icoon As String = "zoeken") As Control
        Dim vak As New Border With {.Width = 40, .Height = 40, .CornerRadius = New CornerRadius(20),
                                    .Background = Brush("#EEF2F6"),
                                    .HorizontalAlignment = HorizontalAlignment.Center,
                                    .Child = Iconen.Maak(icoon, 18, "#9AA3AE")
        }
        ' This reads back the icon set as Child in the initializer and centres it inside the 40×40
        ' circle.
        vak.Child.HorizontalAlignment = HorizontalAlignment.Center
        vak.Child.VerticalAlignment = VerticalAlignment.Center
        ' With hit testing off, the whole empty-state block ignores the pointer, so clicks reach
        ' whatever lies behind it.
        Dim c As New StackPanel With {.Spacing = 8, .HorizontalAlignment = HorizontalAlignment.Center, .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(0, 16), .IsHitTestVisible = False}
        c.Children.Add(vak)
        Dim tekstBlok = CreateTextBlock(tekst, "Muted")
        tekstBlok.HorizontalAlignment = HorizontalAlignment.Center
        tekstBlok.TextAlignment = TextAlignment.Center
        tekstBlok.TextWrapping = TextWrapping.Wrap
        c.Children.Add(tekstBlok)
        Return c
    End Function

    ''' <summary>Skelet-tegels in plaats van leegte terwijl de eerste gegevens binnenkomen, voor de lijst-pagina's.</summary>
    Public Function Skelet(Optional kpis As Integer = 4) As Control
        Dim balk = Function(hoogte As Double, breedte As Double) As Border
                       ' A NaN width means no fixed width, so the bar stretches across the tile
                       ' instead of sitting left-aligned at a set width.
                       Dim b As New Border With {.Height = hoogte, .Width = breedte, .HorizontalAlignment = If(Double.IsNaN(breedte), HorizontalAlignment.Stretch, HorizontalAlignment.Left)}
                       b.Classes.Add("Skelet")
                       Return b
                   End Function
        Dim tegel = Function(hoogte As Double) As Border
                        Dim stapel As New StackPanel With {.Spacing = 10}
                        stapel.Children.Add(balk(12, 140))
                        stapel.Children.Add(balk(26, 190))
                        ' The third bar fills what the two top bars leave. A 108 tile gives 108 −
                        ' 90 = 18, and a 280 tile gives 190. Math.Max keeps it at least 10 high
                        ' for tiles under 100.
                        stapel.Children.Add(balk(Math.Max(10, hoogte - 90), Double.NaN))
                        Dim b As New Border With {.Child = stapel, .Height = hoogte, .Margin = New Thickness(0, 0, 12, 12)}
                        b.Classes.Add("Card")
                        Return b
                    End Function
        Dim rij As New StackPanel
        ' The −12 right margin cancels the 12 right margin each tile carries, so the last column
        ' lines up with the edge of the page.
        Dim k As New UniformGrid With {.Columns = kpis, .Margin = New Thickness(0, 0, -12, 4)}
        For i = 1 To kpis : k.Children.Add(tegel(108)) : Next
        rij.Children.Add(k)
        Dim kaarten As New UniformGrid With {.Columns = 2, .Margin = New Thickness(0, 0, -12, 0)}
        ' Two 280-high card placeholders sit side by side below the Kpi row.
        kaarten.Children.Add(tegel(280)) : kaarten.Children.Add(tegel(280))
        rij.Children.Add(kaarten)
        Return rij
    End Function

    ''' <summary>Een Kpi-tegel met accentstrip links: titel, waarde en onderregel.</summary>
    Public Function KpiCard(titel As String, waarde As String, onder As String, uitleg As String,
                        Optional subKleur As String = "#5F6773",
                        Optional accent As String = "#0A72C2") As Border
        ' De titel met een uitleg-icoon ernaast; de uitleg staat in de tooltip.
        Dim titelRij As New DockPanel
        Dim uitleggertje As New TextBlock With {.Text = "ⓘ", .FontSize = 13, .Foreground = Brush("#9AA3AE"), .VerticalAlignment = VerticalAlignment.Center, .Cursor = New Cursor(StandardCursorType.Help)}
        ToolTip.SetTip(uitleggertje, New TextBlock With {.Text = uitleg, .TextWrapping = TextWrapping.Wrap, .MaxWidth = 320})
        ' The icon is docked right and added first. A DockPanel fills its remaining space with its
        ' last child, so the title added next takes the rest of the row.
        DockPanel.SetDock(uitleggertje, Dock.Right)
        titelRij.Children.Add(uitleggertje)
        titelRij.Children.Add(New TextBlock With {.Text = titel, .FontSize = 12, .Foreground = Brush("#5F6773")})

        Dim tekst As New StackPanel With {.Spacing = 4}
        tekst.Children.Add(titelRij)
        tekst.Children.Add(New TextBlock With {.Text = waarde, .FontSize = 24, .FontWeight = FontWeight.SemiBold, .Foreground = Brush("#1F2933"), .FontFeatures = Kolom.Tabulair})
        ' Only this bottom line uses subKleur; the title and value keep fixed colours.
        tekst.Children.Add(New TextBlock With {.Text = onder, .FontSize = 12, .Foreground = Brush(subKleur), .TextWrapping = TextWrapping.Wrap})
        Dim strip As New Border With {.Width = 4, .CornerRadius = New CornerRadius(2), .Background = Brush(accent), .Margin = New Thickness(0, 2, 12, 2)}
        Dim inhoud As New DockPanel
        ' The strip is docked left at 4 wide, and tekst, added after it, fills the remaining
        ' width.
        DockPanel.SetDock(strip, Dock.Left)
        inhoud.Children.Add(strip) : inhoud.Children.Add(tekst)
        ' The 12 right and bottom margin matches the skeleton tiles, so a grid of Kpi tiles keeps
        ' the same spacing as the placeholder it replaces.
        Dim kpiTegel As New Border With {.Child = inhoud, .Margin = New Thickness(0, 0, 12, 12)}
        kpiTegel.Classes.Add("Card")
        Return kpiTegel
    End Function

    ''' <summary>Label als gekleurde badge volgens de stijl van de status.</summary>
    Public Function Badge(label As String) As Border
        ' The style is looked up by the untranslated label, while the shown text goes through Vt
        ' with context "badge". Zacht fills the background and Sterk colours the text.
        Dim stijl = Gezondheid.StijlVan(label)
        Dim b As New Border With {.Background = Brush(stijl.Zacht)}
        b.Child = New TextBlock With {.Text = VertaalFuncties.Vt(label, "badge"), .Foreground = Brush(stijl.Sterk)}
        b.Classes.Add("Badge")
        Return b
    End Function

    ''' <summary>Een som-rij: de delen met plustekens ertussen, dan een isteken en de uitkomst;
    ''' elk deel draagt onderaan een kleurstrip.</summary>
    Public Function SumRow(delen As IEnumerable(Of Tuple(Of String, Double, String)), uitkomstLabel As String, uitkomst As Double) As WrapPanel
        ' A WrapPanel lets the blocks and signs flow onto a new line when the width runs out.
        Dim inhoud As New WrapPanel With {.Orientation = Orientation.Horizontal}
        ' The flag puts a plus sign only between parts, so three parts give part + part + part =
        ' result. An empty delen yields just "= result".
        Dim eerste = True
        For Each deel In delen
            If Not eerste Then inhoud.Children.Add(Teken("+"))
            inhoud.Children.Add(Blok(deel.Item1, deel.Item2, deel.Item3, False))
            eerste = False
        Next
        inhoud.Children.Add(Teken("="))
        ' The result block is drawn with uitkomst True: white text on a dark fill and no bottom
        ' strip.
        inhoud.Children.Add(Blok(uitkomstLabel, uitkomst, "#1F2933", True))
        Return inhoud
    End Function

    ''' <summary>
    ''' Shows the amount through Fmt.EuroKort above the smaller label. The uitkomst flag switches
    ''' between the dark result look and the tinted part look.
    ''' </summary>
    Private Function Blok(label As String, waarde As Double, kleur As String, uitkomst As Boolean) As Border
        Dim tekst As New StackPanel With {.Spacing = 2}
        tekst.Children.Add(New TextBlock With {.Text = Fmt.EuroKort(waarde), .FontSize = 15, .FontWeight = FontWeight.SemiBold,
                                               .Foreground = If(uitkomst, Brush("#FFFFFF"), Brush("#1F2933"))})
        tekst.Children.Add(New TextBlock With {.Text = label, .FontSize = 11, .Foreground = If(uitkomst, Brush("#E5E7EB"), Brush("#4B5563"))})
        Return New Border With {.Child = tekst, .Padding = New Thickness(12, 8), .CornerRadius = New CornerRadius(8),
                                .Margin = New Thickness(0, 4, 0, 4),
                                .Background = If(uitkomst, Brush("#1F2933"), New SolidColorBrush(Thema.Kleur(kleur), 0.22)),
                                .BorderBrush = Brush(kleur), .BorderThickness = New Thickness(0, 0, 0, If(uitkomst, 0, 3))}
    End Function

    Private Function Teken(t As String) As TextBlock
        ' Operators are grey and vertically centred, with 10 on each side, so they line up with
        ' the middle of the blocks.
        Return New TextBlock With {.Text = t, .FontSize = 18, .FontWeight = FontWeight.SemiBold, .Foreground = Brush("#9AA3AE"),
                                   .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(10, 0)}
    End Function

    ''' <summary>Haalt een control los uit zijn huidige Panel-ouder, zodat het elders kan worden toegevoegd.</summary>
    Public Function Detach(Of TC As Control)(c As TC) As TC
        ' Only a Panel parent is handled. With no parent, or a parent that is not a Panel, nothing
        ' is removed and c comes back as it was. Avalonia will not add a control that still has a
        ' parent.
        TryCast(c.Parent, Panel)?.Children.Remove(c)
        Return c
    End Function

    ''' <summary>Een verklarende regel op de beheerpagina's: het begrip (met uitleg in de tooltip)
    ''' gevolgd door zijn waarde.</summary>
    Public Function Regel(label As String, waarde As String, Optional uitleg As String = Nothing) As Grid
        ' The label takes all remaining width, and the value sizes to its content at the right
        ' edge.
        Dim rij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto"), .Margin = New Thickness(0, 3)}
        Dim naam As New TextBlock With {.Text = label, .FontSize = 12.5, .Foreground = Brush("#555353")}
        ' A tooltip is set only when uitleg is given; an empty string still produces an empty
        ' tooltip.
        If uitleg IsNot Nothing Then ToolTip.SetTip(naam, New TextBlock With {.Text = uitleg, .TextWrapping = TextWrapping.Wrap, .MaxWidth = 320})
        Dim getal As New TextBlock With {.Text = waarde, .FontSize = 12.5, .FontWeight = FontWeight.SemiBold,
                                         .Foreground = Brush("#1F2933")}
        ' The value goes in column 1, and the label stays in the default column 0.
        Grid.SetColumn(getal, 1)
        rij.Children.Add(naam) : rij.Children.Add(getal)
        Return rij
    End Function
End Module
