' Builds two panels of an analysis window over an offer's lines, each paired with its computed
' figures. Both builders take the same list of line-and-figures pairs and return a StackPanel of
' grid rows made with shared helpers such as KopRij, Cel and MargeTekst. AandachtLijst groups
' lines into three warning categories and shows a muted message when none apply. GrootstePosten
' ranks lines by sales, draws bars relative to the largest, and navigates the screen to a line
' when its row is clicked.
Option Strict On

Imports PrivoNix.Offertes
Imports PrivoNix.Shared

Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media

Partial Public Class OfferteView
    Inherits UserControl

    Partial Private Class Analyse
        Inherits Window

        Private Function AandachtLijst(posten As List(Of (Lijn As OfferteRij, Details As Cijfers))) As Control
            Dim stapel As New StackPanel With {.Spacing = 2}
            ' Only lines with a nonzero quantity count, so empty lines without a price are not
            ' flagged.
            Dim geenPrijs = posten.Where(Function(p) p.Lijn.Lijn.Aantal <> 0 AndAlso p.Lijn.Lijn.Eenheidsprijs = 0).ToList
            ' The line has a price, but its computed cost is exactly zero.
            Dim gratis = posten.Where(Function(p) p.Lijn.Lijn.Aantal <> 0 AndAlso p.Lijn.Lijn.Eenheidsprijs <> 0 AndAlso p.Details.Kost = 0).ToList
            ' Ordered from lowest margin upward; a missing margin sorts as 0.
            Dim laag = posten.Where(Function(p) p.Details.Verkoop <> 0 AndAlso IsLaag(p.Details.Marge, p.Details.Winst)).OrderBy(Function(p) p.Details.Marge.GetValueOrDefault()).ToList
            ' Adds a header with the count, one row per line and an empty KopRij as spacing. An
            ' empty list adds nothing and returns False.
            Dim voegLijstToe = Function(kop As String, lijst As List(Of (Lijn As OfferteRij, Details As Cijfers)), wat As Func(Of (Lijn As OfferteRij, Details As Cijfers), String), inRood As Boolean) As Boolean
                                If lijst.Count = 0 Then Return False
                                stapel.Children.Add(KopRij(kop, lijst.Count.ToString))
                                For Each p In lijst
                                    stapel.Children.Add(PostRegel(p.Lijn, wat(p), inRood))
                                Next
                                stapel.Children.Add(KopRij(""))
                                Return True
                            End Function
            ' The call order sets the display order; only the first two groups are drawn in red.
            voegLijstToe(VertaalFuncties.VtF($"Marge onder {_drempel:0.#} % of verlies"), laag, Function(p) $"{Fmt.Pct(p.Details.Marge, 1)} · {Fmt.Euro(p.Details.Winst)}", True)
            voegLijstToe("Zonder verkoopprijs", geenPrijs, Function(p) "€ 0", True)
            voegLijstToe("Zonder kost (alles winst?)", gratis, Function(p) Fmt.Euro(p.Details.Verkoop), False)
            ' The panel is still empty only when all three lists were empty.
            If stapel.Children.Count = 0 Then stapel.Children.Add(Kaart.CreateTextBlock(VertaalFuncties.VtF($"Niets: elke post heeft een prijs, een kost en een marge van minstens {_drempel:0.#} %."), "Muted"))
            Return stapel
        End Function

        ''' <summary>Een kopregel met rechts het aantal; een lege kop is een tussenruimte.</summary>
        Private Shared Function KopRij(tekst As String, Optional aantal As String = "") As Control
            ' The star column takes the text and the Auto column holds the count at the right.
            Dim rij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto"), .MinHeight = 26}
            rij.Children.Add(Cel(tekst, 0, False, True))
            rij.Children.Add(Cel(aantal, 1, True, False, True))
            Return rij
        End Function

        Private Function GrootstePosten(posten As List(Of (Lijn As OfferteRij, Details As Cijfers)), totaal As Double) As Control
            Dim stapel As New StackPanel With {.Spacing = 2}
            Dim cumulatie As Double = 0
            ' At most ten lines, highest sales first; fewer when the offer has fewer lines.
            Dim top = posten.OrderByDescending(Function(p) p.Details.Verkoop).Take(10).ToList
            For Each p In top
                ' This sum covers only the lines shown, for the share in the summary below.
                cumulatie += p.Details.Verkoop
                ' The transparent background lets the whole row, including its blank areas,
                ' receive clicks.
                Dim rij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,120,110,60"), .MinHeight = 26, .Background = Brushes.Transparent, .Cursor = New Cursor(StandardCursorType.Hand)}
                rij.Children.Add(Cel($"{p.Lijn.Positie}  {p.Lijn.Omschrijving}", 0, False, False, False))
                ' The bar length is relative to the top line: sales of 5000 against 20000 give
                ' 0.25. A zero top value gives empty bars instead of a division by zero.
                Dim balkje = Balk(If(top(0).Details.Verkoop <> 0, p.Details.Verkoop / top(0).Details.Verkoop, 0), "#0A72C2", 8)
                Grid.SetColumn(balkje, 1)
                rij.Children.Add(balkje)
                rij.Children.Add(Cel(Fmt.Euro(p.Details.Verkoop), 2, True, False, False))
                Dim marge = MargeTekst(p.Details.Marge, p.Details.Winst)
                marge.Margin = New Thickness(6, 0)
                Grid.SetColumn(marge, 3)
                rij.Children.Add(marge)
                ' The handler captures this row's own line.
                Dim lijn = p.Lijn
                ToolTip.SetTip(rij, "Klik: deze post kiezen in de offerte en het werkblad.")
                AddHandler rij.PointerPressed, Sub(s, e)
                                                   _scherm.GaNaarLijn(lijn)
                                                   ' Marks the press as handled so it does not travel
                                                   ' further up the visual tree.
                                                   e.Handled = True
                                               End Sub
                stapel.Children.Add(rij)
            Next
            If top.Count = 0 Then
                stapel.Children.Add(Kaart.CreateTextBlock("Nog geen posten.", "Muted"))
            Else
                ' Skipped for a zero total to avoid dividing by it; 30000 of 120000 shows as 25 %.
                If totaal <> 0 Then
                    Dim samenvatting As TextBlock = Kaart.CreateTextBlock(VertaalFuncties.VtF($"Deze {top.Count} posten zijn samen {Fmt.Pct(cumulatie / totaal * 100, 1)} van de verkoop."), "Muted")
                    samenvatting.Margin = New Thickness(0, 6, 0, 0)
                    stapel.Children.Add(samenvatting)
                End If
            End If
            Return stapel
        End Function

        ''' <summary>De eenheidskost: som van de vier kostcomponenten.</summary>
        Private Shared Function KostEenheid(l As OfferteLijn) As Double
            ' The four parts are added as they are, with no weighting.
            Return l.KostMateriaal + l.KostArbeid + l.KostMaterieel + l.KostOnderaanneming
        End Function

    End Class

End Class
