' Builds the cost-type and tree sections of the analysis window over a quote: a table with a
' stacked sales bar per cost type, profit bars with low-margin rows in red, and an expandable tree
' of rows with summed figures. The tree header and tree rows share one column layout so their
' cells line up. Clicking a title row toggles its key in _open and rebuilds the whole view through
' Bouw, so arrows and visible children follow that set. Clicking a post row passes it to the
' screen's GaNaarLijn. Group names are fetched once in the background, and the view is rebuilt
' when they arrive if the window is still visible.
Imports System.Globalization
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Shapes
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Platform
Imports Avalonia.Threading
Imports PrivoNix.Contract.Model

Partial Public Class OfferteView
    Inherits UserControl
    Implements IHerkenbaar, ILaadbaar

    Partial Private Class Analyse
        Inherits Window

        ''' <summary>
        ''' Nine column widths shared by BoomKop and every row from VoegBoomToe; adding a column
        ''' means changing this string, the header list and the column indexes of the row cells
        ''' together.
        ''' </summary>
        Private Const BoomKolommen As String = "90,*,110,110,110,70,70,90,150"
        ''' <summary>
        ''' Set when a group-name load starts and not reset anywhere here, so LaadGroepNamen fetches
        ''' at most once for this window.
        ''' </summary>
        Private _groepenLaden As Boolean

        ''' <summary>Per kostensoort de verkoop, kost, winst, marge en het aandeel in
        ''' de verkoop, met daaronder een balk met de verdeling van de verkoop.</summary>
        Private Function SoortTabel(soorten As List(Of (String, Double, Double)),
                                    verkoop As Double) As Control
            ' In each tuple, Item1 is the type name, Item2 its sales and Item3 its cost; verkoop
            ' is the total sales that every share is measured against.
            Dim vak As New StackPanel With {.Spacing = 6}
            ' kop
            Dim kop As New Grid With {.ColumnDefinitions = New ColumnDefinitions("150,110,110,110,70,*")}
            ' Each tuple holds the header text, its column index and a flag that is True for the
            ' numeric columns.
            For Each h In {("Soort", 0, False), ("Verkoop", 1, True), ("Kost", 2, True), ("Winst", 3, True),
                           ("Marge", 4, True), ("Aandeel in de verkoop", 5, False)}
                kop.Children.Add(Cel(h.Item1, h.Item2, h.Item3, False, True))
            Next
            vak.Children.Add(kop)
            ' per soort de verkoop, kost, winst, marge en het aandeel in de verkoop
            For Each s In soorten
                Dim winst = s.Item2 - s.Item3
                ' The margin is Nothing when sales are zero, which avoids a division by zero; for
                ' example, sales 1000 and cost 800 give profit 200 and margin 20.
                Dim marge = If(s.Item2 = 0, CType(Nothing, Double?), winst / s.Item2 * 100)
                Dim rij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("150,110,110,110,70,*"),
                                         .MinHeight = 28}
                Dim soortLabel As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8,
                                                    .Margin = New Thickness(6, 0)}
                soortLabel.Children.Add(New Border With {.Width = 10, .Height = 10, .CornerRadius = New CornerRadius(5),
                                                       .Background = Thema.Borstel(_soortKleuren(s.Item1)),
                                                       .VerticalAlignment = VerticalAlignment.Center})
                soortLabel.Children.Add(New TextBlock With {.Text = s.Item1, .VerticalAlignment = VerticalAlignment.Center})
                rij.Children.Add(soortLabel)
                rij.Children.Add(Cel(Fmt.Euro(s.Item2), 1, True, False, False))
                rij.Children.Add(Cel(Fmt.Euro(s.Item3), 2, True, False, False))
                rij.Children.Add(Cel(Fmt.Euro(winst), 3, True, False, False))
                Dim margeVak = MargeTekst(marge, winst)
                margeVak.Margin = New Thickness(6, 0)
                Grid.SetColumn(margeVak, 4)
                rij.Children.Add(margeVak)
                ' The share is a fraction of total sales and falls back to 0 when the total is
                ' zero; for example, 250 of 1000 gives 0.25, passed to Fmt.Pct as 25.
                Dim aandeel = If(verkoop <> 0, s.Item2 / verkoop, CType(0, Double))
                Dim balkPaneel As New DockPanel With {.Margin = New Thickness(10, 0, 6, 0)}
                Dim pct As New TextBlock With {.Text = Fmt.Pct(aandeel * 100, 1),
                                               .Width = 52, .TextAlignment = TextAlignment.Right,
                                               .VerticalAlignment = VerticalAlignment.Center,
                                               .Foreground = Thema.Borstel("#5F6773")}
                ' The percentage is docked right and added before the bar, so the bar, as the last
                ' DockPanel child, fills the remaining width.
                DockPanel.SetDock(pct, Dock.Right)
                balkPaneel.Children.Add(pct)
                balkPaneel.Children.Add(Balk(aandeel, _soortKleuren(s.Item1), 10))
                Grid.SetColumn(balkPaneel, 5)
                rij.Children.Add(balkPaneel)
                vak.Children.Add(rij)
            Next
            ' aandeel in de verkoop per soort, als één balk
            If verkoop > 0 AndAlso soorten.Count > 0 Then
                ' Only types with positive sales get a segment. Each segment is a star column
                ' weighted by its share: sales of 600 and 400 out of 1000 give "0.6*,0.4*".
                ' InvariantCulture keeps the decimal separator a dot whatever the user's locale
                ' is.
                Dim metVerkoop = soorten.Where(Function(s) s.Item2 > 0).ToList()
                Dim kosten As New Grid With {.Height = 16, .Margin = New Thickness(6, 8, 6, 0),
                                           .ColumnDefinitions = New ColumnDefinitions(
                                               String.Join(",", metVerkoop.Select(Function(s) $"{(s.Item2 / verkoop).ToString(CultureInfo.InvariantCulture)}*")))}
                ' Column i matches metVerkoop(i) because the column definitions were built from
                ' the same list in the same order.
                For i = 0 To metVerkoop.Count - 1
                    Dim deel As New Border With {.Background = Thema.Borstel(_soortKleuren(metVerkoop(i).Item1))}
                    ToolTip.SetTip(deel, VtF($"{Vt(metVerkoop(i).Item1)}: {Fmt.Euro(metVerkoop(i).Item2)} ({Fmt.Pct(metVerkoop(i).Item2 / verkoop * 100, 1)})"))
                    Grid.SetColumn(deel, i)
                    kosten.Children.Add(deel)
                Next
                vak.Children.Add(kosten)
            End If
            Return vak
        End Function

        ''' <summary>De winst van elke soort als balk: hoe langer de balk, hoe groter
        ''' de winst; in het <b>rood</b> waar de marge te laag is of er verlies is.</summary>
        Private Function WinstBalken(soorten As List(Of (String, Double, Double))) As Control
            Dim vak As New StackPanel With {.Spacing = 10}
            ' The largest absolute profit scales all bars. DefaultIfEmpty(0) keeps Max from
            ' throwing on an empty list. Because losses use their absolute value, profits of 500
            ' and -250 give bar lengths 1 and 0.5, and the loss is marked by its red colour.
            Dim maximum = soorten.Select(Function(s) Math.Abs(s.Item2 - s.Item3)).DefaultIfEmpty(0).Max()
            For Each s In soorten
                Dim winst = s.Item2 - s.Item3
                Dim marge = If(s.Item2 = 0, CType(Nothing, Double?), winst / s.Item2 * 100)
                Dim rij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("120,*,170")}
                rij.Children.Add(Cel(s.Item1, 0, False, False, False))
                ' When maximum is 0 (empty list or all profits zero), every bar gets zero length
                ' instead of a division by zero.
                Dim balkVak = Balk(If(maximum > 0, Math.Abs(winst) / maximum, 0),
                                   If(IsLaag(marge, winst), "#C53030", _soortKleuren(s.Item1)), 14)
                Grid.SetColumn(balkVak, 1)
                rij.Children.Add(balkVak)
                Dim info = Cel($"{Fmt.Euro(winst)} · {If(marge Is Nothing, "—", Fmt.Pct(marge, 1))}",
                               2, True, False, False)
                ' This uses the same IsLaag test as the bar colour, so the text and the bar turn
                ' red together.
                If IsLaag(marge, winst) Then info.Foreground = Thema.Borstel("#C53030")
                rij.Children.Add(info)
                vak.Children.Add(rij)
            Next
            If soorten.Count = 0 Then vak.Children.Add(Kaart.CreateTextBlock("Nog geen posten.", New String() {"Muted"}))
            ' The footnote shows the current margin threshold _drempel with at most one decimal.
            Dim voetnoot = Kaart.CreateTextBlock(VtF($"Rood: marge onder {_drempel:0.#} % (in te stellen bij Kolommen en kleuren in het werkblad) of verlies. Extra (diversen) heeft geen opslag."),
                                                 New String() {"Muted"})
            voetnoot.FontSize = 11 : voetnoot.TextWrapping = TextWrapping.Wrap
            vak.Children.Add(voetnoot)
            Return vak
        End Function

        ''' <summary>
        ''' Nine labels for columns 0 to 8, matching the cell columns that VoegBoomToe fills in each
        ''' row.
        ''' </summary>
        Private Function BoomKop() As Control
            Dim kop As New Grid With {.ColumnDefinitions = New ColumnDefinitions(BoomKolommen),
                                     .Margin = New Thickness(0, 0, 0, 4)}
            For Each h In {("Pos.", 0, False), ("Omschrijving", 1, False), ("Verkoop", 2, True),
                           ("Kost", 3, True), ("Winst", 4, True), ("Marge", 5, True), ("Uren", 6, True),
                           ("Winst/uur", 7, True), ("Aandeel", 8, False)}
                kop.Children.Add(Cel(h.Item1, h.Item2, h.Item3, False, True))
            Next
            Return kop
        End Function

        ''' <summary>Een rij van de boom met de som van de cijfers eronder. Een titel
        ''' klapt open of dicht bij een klik; een post-rij is een <b>knop</b> die de
        ''' post in de offerte en het werkblad kiest.</summary>
        Private Sub VoegBoomToe(vak As StackPanel, k As Knoop, totaalVerkoop As Double)
            ' A row is skipped unless it is a post, covers posts, or has children, so empty titles
            ' never appear.
            Dim ispost = k.Rij IsNot Nothing AndAlso k.Rij.Lijn.IsPost
            If Not (ispost OrElse k.Cijfers.Posten <> 0 OrElse k.Kinderen.Count <> 0) Then Return
            ' The expanded state is keyed by Sleutel; the node without a row shares one fixed key.
            Dim sleutelRij = If(k.Rij Is Nothing, "|zonder titel|", Sleutel(k.Rij))
            Dim open = _open.Contains(sleutelRij)
            ' The transparent background on post rows makes the whole row, not only its text,
            ' receive pointer presses.
            Dim rijVak As New Grid With {.ColumnDefinitions = New ColumnDefinitions(BoomKolommen),
                                        .MinHeight = If(ispost, 26, 32), .Background = Brushes.Transparent,
                                        .Cursor = New Cursor(StandardCursorType.Hand)}
            ' Title rows are shaded, darker at the top level (Niveau 0).
            If Not ispost Then rijVak.Background = Thema.Borstel(If(k.Niveau = 0, "#EEF3F8", "#F6F8FA"))
            Dim totalen = k.Cijfers ' som van alles onder deze rij
            rijVak.Children.Add(Cel(If(k.Rij?.Positie, ""), 0, False, False, ispost))
            Dim tekstvak As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 6,
                                             .Margin = New Thickness(6 + k.Niveau * 18, 0, 6, 0)}
            If Not ispost Then
                tekstvak.Children.Add(New TextBlock With {.Text = If(open, "▾", "▸"), .Width = 12,
                                                        .VerticalAlignment = VerticalAlignment.Center,
                                                        .Foreground = Thema.Borstel("#5F6773")})
            End If
            tekstvak.Children.Add(New TextBlock With {.Text = If(k.Rij?.Omschrijving, "(zonder titel)").Replace(vbCr, " ").Replace(vbLf, " "),
                                                   .VerticalAlignment = VerticalAlignment.Center, .TextTrimming = TextTrimming.CharacterEllipsis,
                                                   .FontWeight = If(ispost, FontWeight.Normal, FontWeight.SemiBold)})
            Grid.SetColumn(tekstvak, 1)
            rijVak.Children.Add(tekstvak)
            rijVak.Children.Add(Cel(Fmt.Euro(totalen.Verkoop), 2, True, Not ispost, False))
            rijVak.Children.Add(Cel(Fmt.Euro(totalen.Kost), 3, True, False, False))
            rijVak.Children.Add(Cel(Fmt.Euro(totalen.Winst), 4, True, False, False))
            Dim margeVak = MargeTekst(totalen.Marge, totalen.Winst)
            margeVak.Margin = New Thickness(6, 0)
            Grid.SetColumn(margeVak, 5)
            rijVak.Children.Add(margeVak)
            ' de uren en de winst per uur
            rijVak.Children.Add(Cel(If(totalen.Uren <> 0, totalen.Uren.ToString("#,##0.#", CultureInfo.CurrentCulture), ""), 6, True, False, False))
            rijVak.Children.Add(Cel(If(totalen.Uren > 0, Fmt.Prijs(totalen.Winst / totalen.Uren), ""), 7, True, False, False))
            ' The share of the grand total sales uses the same zero fallback as the type table.
            Dim aandeel = If(totaalVerkoop <> 0, totalen.Verkoop / totaalVerkoop, CType(0, Double))
            Dim aandeelPaneel As New DockPanel With {.Margin = New Thickness(10, 0, 6, 0)}
            Dim aandeelTekst As New TextBlock With {.Text = Fmt.Pct(aandeel * 100, 1), .Width = 46,
                                                     .TextAlignment = TextAlignment.Right,
                                                     .VerticalAlignment = VerticalAlignment.Center,
                                                    .FontSize = 11, .Foreground = Thema.Borstel("#5F6773")}
            DockPanel.SetDock(aandeelTekst, Dock.Right)
            aandeelPaneel.Children.Add(aandeelTekst)
            aandeelPaneel.Children.Add(Balk(aandeel, "#0A72C2", 8))
            Grid.SetColumn(aandeelPaneel, 8)
            rijVak.Children.Add(aandeelPaneel)
            If ispost Then
                ToolTip.SetTip(rijVak, "Klik: deze post kiezen in de offerte en het werkblad.")
                ' The lambda captures k, so each post row selects its own line.
                AddHandler rijVak.PointerPressed, Sub() _scherm.GaNaarLijn(k.Rij)
            Else
                ToolTip.SetTip(rijVak, If(open, "Klik om dicht te klappen.", "Klik om open te klappen: subtitels en posten."))
                AddHandler rijVak.PointerPressed, Sub()
                                                      ' Remove returns False when the key is absent, and
                                                      ' the key is then added, so one click opens a closed
                                                      ' title and closes an open one. Bouw then rebuilds
                                                      ' everything with the updated set.
                                                      If Not _open.Remove(sleutelRij) Then _open.Add(sleutelRij)
                                                      Bouw()
                                                  End Sub
            End If
            vak.Children.Add(rijVak)
            vak.Children.Add(New Border With {.Height = 1, .Background = Thema.Borstel("#EEF1F4")})
            ' Post rows have no subtree. Closed titles stop the recursion, so hidden children are
            ' never built.
            If ispost Then Return
            If open Then
                For Each kind In k.Kinderen
                    Me.VoegBoomToe(vak, kind, totaalVerkoop)
                Next
            End If
        End Sub

        ''' <summary>De groepsnamen voor de gegeven ids eenmaal laden, via de
        ''' UI-thread.</summary>
        Private Sub LaadGroepNamen(ids As List(Of Integer))
            ' Nothing happens when there are no ids or a load has already started. The flag is set
            ' before posting, so calls made during the fetch do not start a second one.
            If ids.Count = 0 OrElse _groepenLaden Then Return
            _groepenLaden = True
            ' The work is posted to the UI thread, and the await resumes there, so writes to
            ' _groepNamen and the call to Bouw stay on the UI thread.
            Dispatcher.UIThread.Post(Async Sub()
                                         Try
                                             For Each groep As KeyValuePair(Of Integer, String) In Await _scherm._diensten.Beheer.GroepNamenAsync(ids)
                                                 _groepNamen(groep.Key) = groep.Value
                                             Next
                                         Catch
                                             ' Without names the groups keep showing "…".
                                         End Try
                                         ' The rebuild runs after both success and failure, but
                                         ' only while the window is still visible.
                                         If IsVisible Then Bouw()
                                     End Sub)
        End Sub
    End Class
End Class
