' Builds the panel in the analysis window that compares the open quote with one saved earlier
' version of it. The panel is built in stages. While the version list is missing it shows only a
' loading text and calls LaadVersies. While the chosen version's lines are missing it shows the
' picker and a second loading text. Once both are present it compares the totals, then each title,
' then each post. The saved version's lines come from _versieLijnen and the current ones from the
' rows of the open screen. Clicking a post row hands that row to the screen's GaNaarLijn.
Imports System.Globalization
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Afdrukken
Imports PrivoNix.Berekeningen
Imports PrivoNix.Contract
Imports PrivoNix.Data
Imports PrivoNix.Domein
Imports PrivoNix.Documenten
Imports PrivoNix.Offertes
Imports PrivoNix.Settings

Partial Public Class OfferteView
    Inherits UserControl

#Region "Analyse per offerteversie"

    Partial Private Class Analyse
        Inherits Window

        ''' <summary>
        ''' Rebuilds the whole panel from the current state on every call, so it can be called again
        ''' after versions or version lines arrive. It returns early at each stage whose data is
        ''' still missing.
        ''' </summary>
        Private Function VersieVak() As Control
            Dim vak = New StackPanel With {.Spacing = 8}
            If _versies Is Nothing Then
                vak.Children.Add(Kaart.CreateTextBlock("Versies laden…", "Muted"))
                ' Returning here leaves only the loading text in the panel; the comparison appears
                ' on a later call, once _versies is set.
                LaadVersies()
                Return vak
            End If

            ' A load error is shown above the rest but does not stop the method, so any versions
            ' already in the list stay usable.
            If _versieFout <> VertaalFuncties.Vt("") Then
                vak.Children.Add(Kaart.CreateTextBlock("Laden lukte niet: " & _versieFout, "Muted"))
            End If
            ' Without versions there is nothing to pick, so the method returns before the combo
            ' box is created.
            If _versies.Count = 0 Then
                vak.Children.Add(Kaart.CreateTextBlock("Nog geen vorige versies: er komt er een bij elke keer dat de offerte bewaard wordt (in de ERP of in TALTENIX).", "Muted"))
                Return vak
            End If

            Dim keuze = New ComboBox With {.MinWidth = 520}
            ' Each entry shows time, author and euro total; " · " and the summary are appended
            ' only when the summary is not empty. Entries keep the order of _versies, so an
            ' entry's index is also the version's index.
            keuze.ItemsSource = _versies.
                    Select(Function(v) $"{v.Tijd:dd/MM/yyyy HH:mm} · {v.Wie} · {Fmt.Euro(v.Totaal)}{If(v.Samenvatting <> "", " · " & v.Samenvatting, "")}").
                    ToList()
            ' FindIndex gives -1 when no version has _versieId; Math.Max turns that into 0, so the
            ' first version is then selected.
            keuze.SelectedIndex = Math.Max(0, _versies.FindIndex(Function(v) v.Id = _versieId))
            ' The handler is attached after SelectedIndex is set, so the initial selection does
            ' not raise VersieAangepast.
            AddHandler keuze.SelectionChanged, AddressOf VersieAangepast

            Dim kiezer = New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 10}
            kiezer.Children.Add(New TextBlock With {.Text = "Vergelijken met", .VerticalAlignment = VerticalAlignment.Center})
            kiezer.Children.Add(keuze)
            vak.Children.Add(kiezer)

            ' The picker stays visible while the chosen version's lines are still loading, so the
            ' user can choose another version.
            If (_versieLijnen Is Nothing) Then
                vak.Children.Add(Kaart.CreateTextBlock("Versie laden…", "Muted"))
                Return vak
            End If

            ' The current lines keep the row order; later lookups use IndexOf on this list to find
            ' each line's title factor.
            Dim nieuw = _scherm._rijen.Select(Function(x) x.Lijn).ToList()
            Dim tToen = Offerteberekening.Totalen(_versieLijnen)
            Dim tNieuw = Offerteberekening.Totalen(nieuw)
            Dim margeToen, margeNieuw As Double?
            ' tToen holds the totals of the saved version and tNieuw those of the open quote.
            ' The margin stays empty at zero sales to avoid dividing by zero. For example,
            ' sales 1000 and cost 750 give 25.
            margeToen = If(tToen.Verkoop = 0, New Double?, (tToen.Verkoop - tToen.Kost) / tToen.Verkoop * 100)
            margeNieuw = If(tNieuw.Verkoop = 0, New Double?, (tNieuw.Verkoop - tNieuw.Kost) / tNieuw.Verkoop * 100)

            Dim cijfers = New WrapPanel With {
                .Orientation = Orientation.Horizontal,
                .ItemSpacing = 28
            }
            ' A difference smaller than half a cent shows no delta. Otherwise the sign is written
            ' separately from the absolute amount: sales of 1000 then and 1200 now give "+" and
            ' 200.
            Dim verkoopVerschil As Double = tNieuw.Verkoop - tToen.Verkoop
            cijfers.Children.Add(Vergelijking("Verkoop", Fmt.Euro(tToen.Verkoop), Fmt.Euro(tNieuw.Verkoop),
                If(Math.Abs(verkoopVerschil) < 0.005, "",
                   $"{If(verkoopVerschil >= 0, "+", "−")}{Fmt.Euro(Math.Abs(verkoopVerschil))}"), True))
            cijfers.Children.Add(Vergelijking("Kost", Fmt.Euro(tToen.Kost), Fmt.Euro(tNieuw.Kost), "", True))
            ' The last argument is True when the new profit is at least the old profit.
            cijfers.Children.Add(Vergelijking("Winst", Fmt.Euro(tToen.Verkoop - tToen.Kost),
                Fmt.Euro(tNieuw.Verkoop - tNieuw.Kost), "", tNieuw.Verkoop - tNieuw.Kost >= tToen.Verkoop - tToen.Kost))
            ' An empty margin (zero sales) shows a dash, and the last argument depends only on
            ' IsLaag for the new margin and profit.
            cijfers.Children.Add(Vergelijking("Marge", If(margeToen IsNot Nothing, Fmt.Pct(margeToen, 1), "—"),
                If(margeNieuw IsNot Nothing, Fmt.Pct(margeNieuw, 1), "—"), "",
                Not IsLaag(margeNieuw, tNieuw.Verkoop - tNieuw.Kost)))
            cijfers.Children.Add(Vergelijking("Uren", tToen.Uren.ToString("#,##0.#", CultureInfo.CurrentCulture),
                tNieuw.Uren.ToString("#,##0.#", CultureInfo.CurrentCulture), "", True))
            vak.Children.Add(cijfers)

            ' Each tuple from PerTitel holds a key, the title text and its Cijfers, and the saved
            ' version is indexed by the key. Keys must be unique within a version, or ToDictionary
            ' throws.
            Dim perTitelVorige = PerTitel(_versieLijnen).
                ToDictionary(Function(t) t.Item1,
                             Function(t) t)
            Dim perTitelNu = PerTitel(nieuw)
            Dim perTitelLijst As New List(Of (Titel As String, CijfersToen As Cijfers, CijfersNu As Cijfers))
            ' Titles follow their current order; a title whose key has no match in the saved
            ' version gets Nothing as its old figures.
            For Each titel In perTitelNu
                Dim oud As (String, String, Cijfers) = Nothing
                perTitelLijst.Add((titel.Item2,
                              If(perTitelVorige.TryGetValue(titel.Item1, oud), oud.Item3, Nothing),
                              titel.Item3))
            Next
            ' Titles that exist only in the saved version are added after the current ones, with
            ' Nothing as their new figures.
            Dim bestaand = perTitelNu.Select(Function(x) x.Item1).ToHashSet()
            For Each titel In perTitelVorige.Values.Where(Function(x) Not bestaand.Contains(x.Item1))
                perTitelLijst.Add((titel.Item2, titel.Item3, Nothing))
            Next
            ' Kept are titles that are new or removed, or whose sales or cost moved by at least
            ' one cent. Sales of 500.00 against 500.004 count as unchanged.
            Dim perTitelMetWijziging = New List(Of (Titel As String, CijfersToen As Cijfers, CijfersNu As Cijfers))(
                    perTitelLijst.Where(Function(t) t.CijfersToen Is Nothing OrElse
                                                       t.CijfersNu Is Nothing OrElse
                                                       Math.Abs(t.CijfersToen.Verkoop - t.CijfersNu.Verkoop) >= 0.01 OrElse
                                                       Math.Abs(t.CijfersToen.Kost - t.CijfersNu.Kost) >= 0.01))

            Dim perTitelKop = Kaart.CreateTextBlock(VertaalFuncties.VtF($"Per titel ({perTitelMetWijziging.Count} van {perTitelLijst.Count} gewijzigd)"), "FieldLabel")
            perTitelKop.Margin = New Thickness(0, 6, 0, 0)
            vak.Children.Add(perTitelKop)
            If perTitelMetWijziging.Count > 0 Then
                ' Header and rows use the same column widths, so the cells line up.
                Dim koppen = New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,120,120,120,150")}
                For Each k In {("Titel", 0, False),
                               ("Verkoop toen", 1, True),
                               ("Verkoop nu", 2, True),
                               ("Verschil", 3, True),
                               ("Marge toen → nu", 4, True)}
                    koppen.Children.Add(Cel(k.Item1, k.Item2, k.Item3, False, True))
                Next
                vak.Children.Add(koppen)
                For Each titel In perTitelMetWijziging
                    Dim rij = New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,120,120,120,150"), .MinHeight = 26}
                    rij.Children.Add(Cel($"{titel.Titel}{If(titel.CijfersToen Is Nothing, "  (nieuw)", If(titel.CijfersNu Is Nothing, "  (weg)", ""))}", 0, False, False, False))
                    rij.Children.Add(Cel(If(titel.CijfersToen Is Nothing, "—", Fmt.Euro(titel.CijfersToen.Verkoop)), 1, True, False, True))
                    rij.Children.Add(Cel(If(titel.CijfersNu Is Nothing, "—", Fmt.Euro(titel.CijfersNu.Verkoop)), 2, True, True, False))
                    ' A missing side counts as 0, so a removed title with sales of 300 shows "−"
                    ' and 300 in red, and a new title shows its full sales in green.
                    Dim delta = (If(titel.CijfersNu?.Verkoop, 0.0) - If(titel.CijfersToen?.Verkoop, 0.0))
                    Dim verschilCel = Cel($"{If(delta >= 0, "+", "−")}{Fmt.Euro(Math.Abs(delta))}", 3, True, False, False)
                    verschilCel.Foreground = Thema.Borstel(If(delta >= 0, "#2F7D32", "#C53030"))
                    rij.Children.Add(verschilCel)
                    rij.Children.Add(Cel($"{If(titel.CijfersToen?.Marge IsNot Nothing, Fmt.Pct(titel.CijfersToen?.Marge, 1), "—")} → {If(titel.CijfersNu?.Marge IsNot Nothing, Fmt.Pct(titel.CijfersNu?.Marge, 1), "—")}", 4, True, False, False))
                    vak.Children.Add(rij)
                Next
            End If

            'Vergelijkingsmateriaal: post per post
            Dim perPostsleutelToen = PostSleutels(_versieLijnen)
            ' PostSleutels maps a key to a line and its title; posts of the two versions are
            ' matched only by that key.
            Dim perPostsleutelNu = PostSleutels(nieuw)
            'De titelfactoren van deze en vorige versie
            Dim factorenNieuw = Offerteberekening.Titelfactoren(nieuw),
                factorenVorige = Offerteberekening.Titelfactoren(_versieLijnen)
            Dim wijziging As New List(Of (Tekst As String, Soort As String, Bedrag As Double, Rij As OfferteRij))
            For Each item As KeyValuePair(Of String, (Lijn As OfferteLijn, Titel As String)) In perPostsleutelNu
                Dim nu = item.Value.Item1
                ' The clickable row is found by position and unit price. When no row matches, post
                ' stays Nothing and the result row gets no click handler.
                Dim post = _scherm._rijen.FirstOrDefault(Function(x) x.Lijn.Positie = nu.Positie And x.Lijn.Eenheidsprijs = nu.Eenheidsprijs)
                ' Sales are weighted by the line's title factor. A total of 200 with factor 1.5
                ' gives 300.
                Dim verkoopNu As Double = nu.Totaal * factorenNieuw(nieuw.IndexOf(nu))
                Dim vorige As (OfferteLijn, String) = Nothing
                ' A key missing from the saved version marks the post as new, with its whole
                ' weighted sales as the amount.
                If Not perPostsleutelToen.TryGetValue(item.Key, vorige) Then
                    wijziging.Add(($"{nu.Positie}  {nu.Omschrijving}", "nieuw", verkoopNu, post))
                Else
                    Dim toen = vorige.Item1
                    Dim verkoopToen = toen.Totaal * factorenVorige(_versieLijnen.IndexOf(toen))
                    Dim verschillen = New List(Of String)
                    ' Tolerances: quantity changes must exceed 0.0001 and unit price changes half
                    ' a cent before they are listed.
                    If Math.Abs(toen.Aantal - nu.Aantal) > 0.0001 Then
                        verschillen.Add(VertaalFuncties.VtF($"aantal {toen.Aantal.ToString("#,##0.###", CultureInfo.CurrentCulture)} → {nu.Aantal.ToString("#,##0.###", CultureInfo.CurrentCulture)}"))
                    End If
                    If Math.Abs(toen.Eenheidsprijs - nu.Eenheidsprijs) > 0.005 Then
                        verschillen.Add(VertaalFuncties.VtF($"eenheidsprijs {Fmt.Prijs(toen.Eenheidsprijs)} → {Fmt.Prijs(nu.Eenheidsprijs)}"))
                    End If
                    If toen.TeltMee <> nu.TeltMee Then
                        verschillen.Add(If(nu.TeltMee,
                                           VertaalFuncties.Vt("telt weer mee"),
                                           VertaalFuncties.Vt("telt niet meer mee")))
                    End If
                    ' When no listed field changed but weighted sales moved by at least a cent,
                    ' the cause is labelled "titelhoeveelheid". A total of 200 whose factor went
                    ' from 1 to 2 gives 200 then and 400 now, so +200.
                    If verschillen.Count > 0 OrElse Math.Abs(verkoopNu - verkoopToen) >= 0.01 Then
                        wijziging.Add(($"{nu.Positie}  {nu.Omschrijving}",
                                       If(verschillen.Count = 0, "titelhoeveelheid", String.Join(", ", verschillen)),
                                       verkoopNu - verkoopToen, post))
                    End If
                End If
            Next
            ' Posts that exist only in the saved version get a negative amount equal to their old
            ' weighted sales. They have no row, so they cannot be clicked.
            For Each item As KeyValuePair(Of String, (Lijn As OfferteLijn, Titel As String)) In perPostsleutelToen.Where(Function(x) Not perPostsleutelNu.ContainsKey(x.Key))
                Dim vervallenLijn As OfferteLijn = item.Value.Item1
                wijziging.Add(($"{vervallenLijn.Positie}  {vervallenLijn.Omschrijving}",
                               "weg",
                               -vervallenLijn.Totaal * factorenVorige(_versieLijnen.IndexOf(vervallenLijn)), Nothing))
            Next

            ' The header counts every changed post, not only the 20 shown below.
            Dim perPostKop = Kaart.CreateTextBlock(VertaalFuncties.VtF($"Per post ({wijziging.Count} gewijzigd: {wijziging.Where(Function(v) v.Soort = "nieuw").Count} nieuw, {wijziging.Where(Function(v) v.Soort = "weg").Count} weg)"), "FieldLabel")
            perPostKop.Margin = New Thickness(0, 6, 0, 0)
            vak.Children.Add(perPostKop)
            ' The largest absolute amounts come first, whatever their sign, and at most 20 rows
            ' are shown.
            For Each verschil In wijziging.OrderByDescending(Function(x) Math.Abs(x.Bedrag)).Take(20)
                Dim rij = New Grid With {
                        .ColumnDefinitions = New ColumnDefinitions("*,260,120"),
                        .MinHeight = 26
                    }
                ' A transparent background makes the whole row hit-testable in Avalonia, not just
                ' its text, so a click anywhere on the row registers.
                rij.Background = Brushes.Transparent
                ' Line breaks in the description are replaced by spaces so the row stays on one
                ' line.
                rij.Children.Add(Cel(verschil.Tekst.Replace(vbCr, " ").Replace(vbLf, " "), 0, False, False, False))
                rij.Children.Add(Cel(verschil.Soort, 1, False, False, True))
                Dim verschilCel = Cel($"{If(verschil.Bedrag >= 0, "+", "−")}{Fmt.Euro(Math.Abs(verschil.Bedrag))}", 2, True, False, False)
                verschilCel.Foreground = Thema.Borstel(If(verschil.Bedrag >= 0, "#2F7D32", "#C53030"))
                rij.Children.Add(verschilCel)
                If verschil.Rij IsNot Nothing Then
                    rij.Cursor = New Cursor(StandardCursorType.Hand)
                    ToolTip.SetTip(rij, "Klik: deze post kiezen in de offerte en het werkblad.")
                    AddHandler rij.PointerPressed, Sub() _scherm.GaNaarLijn(verschil.Rij)
                End If
                vak.Children.Add(rij)
            Next
            ' Reports how many changed posts fall beyond the first 20.
            If wijziging.Count > 20 Then
                vak.Children.Add(Kaart.CreateTextBlock(VertaalFuncties.VtF($"… en nog {wijziging.Count - 20}"), "Muted"))
            End If
            ' The message appears only when neither the titles nor the posts show any change.
            If wijziging.Count = 0 AndAlso perTitelMetWijziging.Count = 0 Then
                vak.Children.Add(Kaart.CreateTextBlock("Geen verschil in de lijnen met die versie.", "Muted"))
            End If

            Return vak
        End Function

    End Class
#End Region

End Class
