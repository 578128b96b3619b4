' Builds the group table of the quote analysis window. Posts paired with their figures are grouped
' by article type and group, the figures are summed per group, the groups are sorted by sales, and
' each group is drawn as a clickable row in a stack panel. Which groups are expanded is kept in
' the shared _open set, and whether all groups are shown is kept in _alleGroepen; each click flips
' that state and then calls Bouw. Group names come from the _groepNamen cache, which
' LaadGroepNamen tops up before any row is drawn. PostRegel draws a simpler three-column row for
' one post that, like the expanded post rows, calls _scherm.GaNaarLijn when clicked.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Beheer

Partial Public Class OfferteView
    Inherits UserControl
    Implements IHerkenbaar, ILaadbaar


    Partial Private Class Analyse
        Inherits Window

        ' ── Groepen-tabel: één blok per groep (cijfers altijd zichtbaar, posten uitklapbaar)

        Private Function GroepTabel(posten As List(Of (r As OfferteRij, c As Cijfers)), totaalVerkoop As Double) As Control
            Dim sp As New StackPanel With {.Spacing = 0}
            ' With no posts, only a muted note is returned, without the header row or the show-all
            ' button.
            If posten.Count = 0 Then
                sp.Children.Add(Kaart.CreateTextBlock("Nog geen posten.", "Muted"))
                Return sp
            End If

            ' groepnamen (ophalen wat nog niet in de cache zit)
            LaadGroepNamen(posten.Select(Function(p) p.r.Lijn.GroepId).
                               Where(Function(id) id <> 0 AndAlso Not _groepNamen.ContainsKey(id)).Distinct().ToList())

            ' indeling per groep, zelfde indeling (soort, groep) samennemen
            Dim groepen = posten.GroupBy(Function(p) (If(p.r.Lijn.ArtId = 0, 0, p.r.Lijn.ArtType), If(p.r.Lijn.ArtId = 0, 0, p.r.Lijn.GroepId))).
                Select(Function(g)
                           ' In the grouping key, posts with ArtId 0 get (0, 0) whatever their
                           ' type and group, so all free-entered posts land in one block. som adds
                           ' up each post's figures through Tel.
                           Dim som As New Cijfers()
                           For Each q In g
                               som.Tel(q.c)
                           Next
                           ' Item1 is the article type and Item2 the group id; the group also
                           ' keeps its OfferteRij list so it can be expanded later.
                           Return (g.Key.Item1, g.Key.Item2, Cijfers:=som, Posten:=g.Select(Function(q) q.r).ToList())
                       End Function).
                OrderByDescending(Function(g) g.Cijfers.Verkoop).ToList()

            ' The header uses the same GroepKolommen as the group and post rows, so all nine
            ' columns line up.
            Dim hoofd As New Grid With {.ColumnDefinitions = New ColumnDefinitions(GroepKolommen), .Margin = New Thickness(0, 0, 0, 4)}
            ' Each tuple gives the header text, its column index from 0 to 8, and the third Cel
            ' argument, which is True for the numeric columns.
            For Each k In {("Groep", 0, False), ("Soort", 1, False), ("Posten", 2, True), ("Verkoop", 3, True), ("Kost", 4, True), ("Winst", 5, True), ("Marge", 6, True), ("Uren", 7, True), ("Aandeel", 8, False)}
                hoofd.Children.Add(Cel(k.Item1, k.Item2, k.Item3, False, True))
            Next
            sp.Children.Add(hoofd)

            ' Because the list is already sorted by sales, Take(12) keeps the twelve largest
            ' groups. With 15 groups, 12 are drawn until _alleGroepen is set.
            Dim tonen = If(_alleGroepen, groepen, groepen.Take(12).ToList())

            For Each g In tonen
                ' The key is built only from type and group id, for example "groep|3|42", so an
                ' expanded group stays open across rebuilds.
                Dim sleutel = $"groep|{g.Item1}|{g.Item2}"
                Dim open = _open.Contains(sleutel)
                ' Type 0 marks the free-entered block, and group 0 marks posts without a group. A
                ' group id that is not yet in the cache shows an ellipsis.
                Dim groepNaam = If(g.Item1 = 0, "(zelf ingegeven posten, zonder artikel)",
                               If(g.Item2 = 0, "(geen groep)", If(_groepNamen.ContainsKey(g.Item2), _groepNamen(g.Item2), "…")))
                Dim c = g.Cijfers

                ' --- de groepsrij (klikbaar om te spreiden) ---
                Dim r As New Grid With {.ColumnDefinitions = New ColumnDefinitions(GroepKolommen), .MinHeight = 30, .Background = Brushes.Transparent, .Cursor = New Cursor(StandardCursorType.Hand)}
                Dim links As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 6, .Margin = New Thickness(6, 0)}
                links.Children.Add(New TextBlock With {.Text = If(open, "▾", "▸"), .Width = 12, .VerticalAlignment = VerticalAlignment.Center, .Foreground = Thema.Borstel("#5F6773")})
                links.Children.Add(New TextBlock With {.Text = groepNaam, .VerticalAlignment = VerticalAlignment.Center, .TextTrimming = TextTrimming.CharacterEllipsis, .FontWeight = FontWeight.SemiBold})
                r.Children.Add(links)
                ' The free-entered block shows a dash instead of a type name.
                r.Children.Add(Cel(If(g.Item1 = 0, "—", BeheerDefinities.TypeNaam(g.Item1)), 1, False, False, True))
                r.Children.Add(Cel(c.Posten.ToString(Globalization.CultureInfo.CurrentCulture), 2, True, False, False))
                r.Children.Add(Cel(Fmt.Euro(c.Verkoop), 3, True, True, False))
                r.Children.Add(Cel(Fmt.Euro(c.Kost), 4, True, False, False))
                r.Children.Add(Cel(Fmt.Euro(c.Winst), 5, True, False, False))
                ' MargeTekst is not built by Cel, so its margin and column are set here by hand.
                Dim margeVak = MargeTekst(c.Marge, c.Winst) : margeVak.Margin = New Thickness(6, 0) : Grid.SetColumn(margeVak, 6) : r.Children.Add(margeVak)
                r.Children.Add(Cel(If(c.Uren <> 0, c.Uren.ToString("#,##0.#", Globalization.CultureInfo.CurrentCulture), ""), 7, True, False, False))
                ' aandeel in de totale verkoop als balk
                Dim aandeel = If(totaalVerkoop <> 0, c.Verkoop / totaalVerkoop, 0)
                ' aandeel is a fraction of the total sales, and a zero total gives 0 instead of a
                ' division by zero. For example, 2,500 of 10,000 gives 0.25, which shows as
                ' Fmt.Pct(25, 1) next to a bar filled to 0.25.
                Dim aandeelPanel As New DockPanel With {.Margin = New Thickness(10, 0, 6, 0)}
                Dim pct As New TextBlock With {.Text = Fmt.Pct(aandeel * 100, 1), .Width = 46, .TextAlignment = TextAlignment.Right, .VerticalAlignment = VerticalAlignment.Center, .FontSize = 11, .Foreground = Thema.Borstel("#5F6773")}
                DockPanel.SetDock(pct, Dock.Right) : aandeelPanel.Children.Add(pct)
                ' The bar colour is looked up by type name in _soortKleuren, with #0A72C2 as the
                ' fallback.
                aandeelPanel.Children.Add(Balk(aandeel, If(_soortKleuren.ContainsKey(BeheerDefinities.TypeNaam(g.Item1)), _soortKleuren(BeheerDefinities.TypeNaam(g.Item1)), "#0A72C2"), 8))
                Grid.SetColumn(aandeelPanel, 8) : r.Children.Add(aandeelPanel)
                ToolTip.SetTip(r, If(open, "Klik om dicht te klappen.", "Klik om de posten van deze groep te zien."))
                ' A click toggles this group's key in _open and calls Bouw. Handled stops the
                ' press from reaching parent controls.
                AddHandler r.PointerPressed, Sub(ss, e)
                                                 If _open.Contains(sleutel) Then _open.Remove(sleutel) Else _open.Add(sleutel)
                                                 Bouw()
                                                 e.Handled = True
                                             End Sub
                sp.Children.Add(r)
                ' A one-pixel line separates each group row from what follows.
                sp.Children.Add(New Border With {.Height = 1, .Background = Thema.Borstel("#EEF1F4")})

                ' --- de posten van de groep (enkel als uitgeklapt) ---
                If open Then
                    For Each p In g.Posten
                        ' The post's figures are found by reference identity in the original list,
                        ' scanning it once for each post. If the same OfferteRij instance occurred
                        ' twice, First would return the first pair.
                        Dim postCijfers = posten.First(Function(q) q.r Is p).c
                        Dim postRij As New Grid With {.ColumnDefinitions = New ColumnDefinitions(GroepKolommen), .MinHeight = 26, .Background = Brushes.Transparent, .Cursor = New Cursor(StandardCursorType.Hand)}
                        ' Carriage returns and line feeds are replaced so that multi-line
                        ' descriptions stay on one trimmed line.
                        postRij.Children.Add(New TextBlock With {.Margin = New Thickness(30, 0, 6, 0), .Text = $"{p.Positie}  {p.Omschrijving.Replace(vbCr, " ").Replace(vbLf, " ")}", .VerticalAlignment = VerticalAlignment.Center, .TextTrimming = TextTrimming.CharacterEllipsis})
                        postRij.Children.Add(Cel(p.Code, 1, False, False, True))
                        postRij.Children.Add(Cel(p.Aantal, 2, True, False, False))
                        postRij.Children.Add(Cel(Fmt.Euro(postCijfers.Verkoop), 3, True, False, False))
                        postRij.Children.Add(Cel(Fmt.Euro(postCijfers.Kost), 4, True, False, False))
                        postRij.Children.Add(Cel(Fmt.Euro(postCijfers.Winst), 5, True, False, False))
                        Dim postMarge = MargeTekst(postCijfers.Marge, postCijfers.Winst) : postMarge.Margin = New Thickness(6, 0) : Grid.SetColumn(postMarge, 6) : postRij.Children.Add(postMarge)
                        postRij.Children.Add(Cel(If(postCijfers.Uren <> 0, postCijfers.Uren.ToString("#,##0.#", Globalization.CultureInfo.CurrentCulture), ""), 7, True, False, False))
                        ToolTip.SetTip(postRij, "Klik: deze post kiezen in de offerte en het werkblad.")
                        Dim post = p ' lus-variabele apart vastleggen voor de lambda
                        ' A click on a post row selects that post through _scherm instead of
                        ' toggling the group.
                        AddHandler postRij.PointerPressed, Sub(ss, e)
                                                          _scherm.GaNaarLijn(post)
                                                          e.Handled = True
                                                      End Sub
                        sp.Children.Add(postRij)
                    Next
                End If
            Next

            ' (de verborgen kleine groepen bereikbaar houden)
            If groepen.Count > 12 Then
                ' The button appears only when there are more than 12 groups, and its text
                ' reflects the current toggle state.
                Dim meerKnop As New Button With {.Content = If(_alleGroepen, "Enkel de 12 grootste groepen", VtF($"Alle {groepen.Count} groepen tonen")), .Margin = New Thickness(0, 8, 0, 0)}
                meerKnop.Classes.Add("Secondary")
                AddHandler meerKnop.Click, Sub(s, e)
                                         ' The flag is flipped and Bouw is called, which makes the
                                         ' next GroepTabel call take either all groups or the top
                                         ' 12.
                                         _alleGroepen = Not _alleGroepen
                                         Bouw()
                                     End Sub
                sp.Children.Add(meerKnop)
            End If
            Return sp
        End Function

        ''' <summary>
        ''' Builds a fixed three-column row (80 wide, star, Auto) with the position, the description
        ''' and a right-aligned text. When rood is set, that text is drawn red and semibold; a click
        ''' selects post x.
        ''' </summary>
        Private Function PostRegel(x As OfferteRij, rechtsTekst As String, Optional rood As Boolean = False) As Control
            Dim r As New Grid With {.ColumnDefinitions = New ColumnDefinitions("80,*,Auto"), .MinHeight = 26, .Background = Brushes.Transparent, .Cursor = New Cursor(StandardCursorType.Hand)}
            r.Children.Add(Cel(x.Positie, 0, False, False, True))
            r.Children.Add(Cel(x.Omschrijving, 1, False, False, False))
            Dim t = Cel(rechtsTekst, 2, True, False, False)
            If rood Then
                t.Foreground = Thema.Borstel("#C53030") : t.FontWeight = FontWeight.SemiBold
            End If
            r.Children.Add(t)
            ToolTip.SetTip(r, "Klik: deze post kiezen in de offerte en het werkblad.")
            AddHandler r.PointerPressed, Sub(s, e)
                                             _scherm.GaNaarLijn(x)
                                             e.Handled = True
                                         End Sub
            Return r
        End Function

    End Class

End Class
