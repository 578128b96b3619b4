' Walks the user through updating a supplier's article prices from one of its catalogs in three
' dialog steps: pick a supplier and catalog, review a preview, then apply. ToonAsync loads the
' catalogs and keeps the two combo boxes in step with each other. It calls PrijzenBijwerkenAsync
' twice with the same supplier, catalog and sale-price choice, first with False to only compute
' the changes and then with True to write them. Each of those calls runs behind a busy dialog that
' is not awaited, and SluitBezig takes it down afterwards. Load and save exceptions end the flow
' with a message instead of propagating.
Imports Avalonia
Imports Avalonia.Collections
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Beheer
Imports PrivoNix.Relaties

Public Module PrijzenBijwerken
    ''' <summary>
    ''' Closes the topmost entry of the window's DialoogLaag grid by removing its last child, shows
    ''' the child beneath it again, and hides the whole layer once it is empty. Does nothing when
    ''' the control has no Window, or the grid is missing or empty.
    ''' </summary>
    Private Sub SluitBezig(vanaf As Control)
        Dim laag = TryCast(TopLevel.GetTopLevel(vanaf), Window)?.FindControl(Of Grid)("DialoogLaag")
        ' Count is converted to Boolean here, so this is a non-empty check that keeps RemoveAt
        ' from being called with index -1.
        If laag IsNot Nothing AndAlso laag.Children.Count Then
            laag.Children.RemoveAt(laag.Children.Count - 1)
            Dim bovenste = laag.Children.LastOrDefault()
            If bovenste IsNot Nothing Then _
              bovenste.IsVisible = True
            laag.IsVisible = laag.Children.Count > 0
        End If
    End Sub

    ' In het artikel van een leverancier de prijzen bijwerken
    Public Async Function ToonAsync(vanaf As Control, diensten As Diensten,
                                    leveranciers As List(Of Relaties.Keuze)) As Task

        ' Welke leverancier?
        Dim catalogi As List(Of CatalogusKeuze) = Nothing
        Dim laadFout As String = ""
        Try
            ' A thrown exception leaves catalogi Nothing, which the next check turns into an error
            ' dialog and an early return.
            catalogi = Await diensten.ArtikelLeveranciers.CatalogiAsync()
        Catch ex As Exception
            laadFout = ex.Message
        End Try
        If catalogi Is Nothing Then
            Await Dialoog.VraagAsync(vanaf, "Prijzen bijwerken", Vt("Catalogi laden lukte niet: ") & laadFout, {"OK"})
            Return
        End If

        Dim keuzeLeverancier = New ComboBox With {
            .ItemsSource = leveranciers,
            .HorizontalAlignment = HorizontalAlignment.Stretch,
            .IsTextSearchEnabled = True,
            .PlaceholderText = "Kies de leverancier"}
        Dim keuzeCatalogus = New ComboBox With {
            .ItemsSource = catalogi,
            .HorizontalAlignment = HorizontalAlignment.Stretch,
            .PlaceholderText = "Zijn catalogus (met de nieuwe prijzen)"}
        ' Ook de verkoopprijzen: behouden we de marge.
        Dim bijVerkoop As New CheckBox With {
            .Content = "Verkoopprijzen mee aanpassen (marge t.o.v. de kostprijs behouden)",
            .IsChecked = True}
        ' Picking a supplier preselects the first catalog whose LeverancierId equals the
        ' supplier's Waarde. When no catalog matches, the current catalog choice stays.
        AddHandler keuzeLeverancier.SelectionChanged, Sub(s, e)
                                                          Dim gekozenLever = TryCast(keuzeLeverancier.SelectedItem, Relaties.Keuze)
                                                          Dim lever = If(gekozenLever Is Nothing, Nothing, catalogi.FirstOrDefault(Function(x) x.LeverancierId = gekozenLever.Waarde))
                                                          If lever IsNot Nothing Then _
                                                            keuzeCatalogus.SelectedItem = lever
                                                      End Sub
        AddHandler keuzeCatalogus.SelectionChanged, Sub(s, e)
                                                        Dim gekozenCat = TryCast(keuzeCatalogus.SelectedItem, CatalogusKeuze)
                                                        ' The reverse direction only fills in the supplier
                                                        ' when none is chosen yet and the catalog's
                                                        ' LeverancierId converts to True (non-zero), so it
                                                        ' never overrides a supplier the user already
                                                        ' picked.
                                                        If gekozenCat IsNot Nothing AndAlso gekozenCat.LeverancierId AndAlso
                                                           keuzeLeverancier.SelectedItem Is Nothing Then
                                                            keuzeLeverancier.SelectedItem = leveranciers.FirstOrDefault(Function(x) x.Waarde = gekozenCat.LeverancierId)
                                                        End If
                                                    End Sub
        Dim uitleg = Kaart.CreateTextBlock("Importeer eerst de nieuwe prijslijst van de leverancier in zijn catalogus (zoals in TALTENIX). Daarna neemt dit de prijzen over bij de artikels die aan die catalogus gekoppeld zijn, en volgen de artikels met 'de voorkeursleverancier volgen' of 'het gemiddelde'. Je ziet eerst wat er verandert.", "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        Dim fout = Kaart.CreateTextBlock("", "Muted")
        fout.Foreground = Brushes.IndianRed
        Dim inhoud = New StackPanel With {.Spacing = 10, .Width = 620}
        inhoud.Children.Add(uitleg)
        inhoud.Children.Add(Kaart.CreateTextBlock("Leverancier", "FieldLabel"))
        inhoud.Children.Add(keuzeLeverancier)
        inhoud.Children.Add(Kaart.CreateTextBlock("Catalogus", "FieldLabel"))
        inhoud.Children.Add(keuzeCatalogus)
        inhoud.Children.Add(bijVerkoop)
        inhoud.Children.Add(fout)
        Dim keuzeLever As Relaties.Keuze
        Dim keuzeCat As CatalogusKeuze
        ' The same content panel is shown again until both choices are made, and the error text
        ' set below is what the user sees on the next pass. Any button result other than 1 cancels
        ' the whole flow.
        Do
            If Await Dialoog.ToonAsync(vanaf, "Prijzen bijwerken", inhoud, 680, "Annuleren", "Bekijken wat er verandert") <> 1 Then _
              Return

            keuzeLever = TryCast(keuzeLeverancier.SelectedItem, Relaties.Keuze)
            keuzeCat = TryCast(keuzeCatalogus.SelectedItem, CatalogusKeuze)
            If keuzeLever Is Nothing OrElse keuzeCat Is Nothing Then
                fout.Text = "Kies de leverancier en zijn catalogus."
            Else
                Exit Do
            End If
        Loop
        ' An indeterminate checkbox counts as unchecked.
        Dim metVerkoop = bijVerkoop.IsChecked.GetValueOrDefault()

        ' Nakijken wat er verandert, zonder wijzigingen
        Dialoog.ToonAsync(vanaf, "Prijzen bijwerken",
                          Kaart.Laden("Nakijken wat er verandert… bij duizenden artikels kan dat een halve minuut duren."),
                          520)
        Dim uitkomst As Prijsupdate = Nothing
        Dim nakijkFout = ""
        Try
            ' The final False asks for a preview only. The same four arguments are sent again with
            ' True once the user confirms.
            uitkomst = Await diensten.ArtikelLeveranciers.PrijzenBijwerkenAsync(keuzeLever.Waarde, keuzeCat.Id, metVerkoop, False)
        Catch ex As Exception
            nakijkFout = ex.Message
        End Try
        SluitBezig(vanaf)
        If uitkomst Is Nothing Then
            Await Dialoog.VraagAsync(vanaf, "Prijzen bijwerken", Vt("Nakijken lukte niet: ") & nakijkFout, {"OK"})
            Return
        End If
        ' Nothing to do when no supplier price changes and no article changes. The message still
        ' mentions catalog codes that occur more than once, since those were left unlinked.
        If uitkomst.Leveranciersprijzen = 0 AndAlso uitkomst.Wijzigingen.Count = 0 Then
            Await Dialoog.VraagAsync(vanaf, "Prijzen bijwerken",
                       VtF($"Er verandert niets: de prijzen van {keuzeLever.Tekst} zijn al die uit de catalogus {keuzeCat.Naam}.") &
                       If(uitkomst.NietEenduidig.Count > 0, VtF($" ({uitkomst.NietEenduidig.Count} codes komen meer dan eens voor in de catalogus en zijn niet gekoppeld.)"), ""),
                  {"OK"})
            Return
        End If

        Dim samenvatting = Kaart.CreateTextBlock(
                VtF($"{uitkomst.Leveranciersprijzen} prijzen van {keuzeLever.Tekst} worden die uit de catalogus {keuzeCat.Naam}; daardoor veranderen {uitkomst.Wijzigingen.Count} artikels") &
                If(metVerkoop, Vt(" (verkoopprijzen mee, met dezelfde marge)."), Vt(" (verkoopprijzen blijven).")) &
                If(uitkomst.NietEenduidig.Count > 0, VtF($"{vbLf}{uitkomst.NietEenduidig.Count} codes komen meer dan eens voor in de catalogus: die worden niet gekoppeld (bv. {String.Join(", ", uitkomst.NietEenduidig.Take(5))})."), "") &
                If(uitkomst.NietGevonden > 0, VtF($"{vbLf}{uitkomst.NietGevonden} gekoppelde artikels staan niet meer in een catalogus."), ""),
                "")
        samenvatting.TextWrapping = TextWrapping.Wrap
        Dim rijen = New StackPanel With {.Spacing = 2}
        ' Rows are sorted by the absolute percentage change, so a -20 % drop ranks above a +15 %
        ' rise. At most 300 rows are built, and the heading below says so when there are more.
        For Each wz In uitkomst.Wijzigingen.OrderByDescending(Function(x) Math.Abs(x.Verschil)).Take(300)
            ' Columns: code, description, old → new cost, percentage change, new sale price.
            Dim rij = New Grid With {
                .ColumnDefinitions = New ColumnDefinitions("150,*,170,70,150")
            }
            ' Each call creates one ellipsis-trimmed cell, right- or left-aligned, in the current
            ' row's grid.
            Dim zetKolom = Sub(t As String, kol As Integer, rechts As Boolean)
                               Dim tb = New TextBlock With {.Text = t, .Margin = New Thickness(4, 1), .TextTrimming = TextTrimming.CharacterEllipsis, .HorizontalAlignment = If(rechts, HorizontalAlignment.Right, HorizontalAlignment.Left)}
                               Grid.SetColumn(tb, kol)
                               rij.Children.Add(tb)
                           End Sub
            zetKolom(wz.Code, 0, False)
            zetKolom(wz.Omschrijving, 1, False)
            zetKolom($"{Fmt.Prijs(wz.OudeKost)} → {Fmt.Prijs(wz.NieuweKost)}", 2, True)
            ' The percentage is only shown when OudeKost is non-zero. The two-section format
            ' always prints a sign and one decimal with a Belgian Dutch comma, e.g. 12.34 gives
            ' +12,3 % and -5 gives -5,0 %. Zero uses the first section and gives +0,0 %.
            zetKolom(If(wz.OudeKost, wz.Verschil.ToString("+0.0;-0.0", Globalization.CultureInfo.GetCultureInfo("nl-BE")) & " %", ""), 3, True)
            ' The sale price cell stays empty when sale prices are not being adjusted or did not
            ' change for this article.
            zetKolom(If(metVerkoop AndAlso wz.OudeVerkoop <> wz.NieuweVerkoop, VtF($"verkoop {Fmt.Prijs(wz.NieuweVerkoop)}"), ""), 4, True)
            rijen.Children.Add(rij)
        Next

        Dim bevestig = New StackPanel With {.Spacing = 10, .Width = 820}
        bevestig.Children.Add(samenvatting)
        If uitkomst.Wijzigingen.Count > 0 Then
            ' The heading switches when there are more than 300 changes, matching the Take(300)
            ' above.
            bevestig.Children.Add(Kaart.CreateTextBlock(If(uitkomst.Wijzigingen.Count > 300, "De 300 grootste wijzigingen (kostprijs):", "Wijzigingen (kostprijs):"), "FieldLabel"))
            bevestig.Children.Add(New ScrollViewer With {.Content = rijen, .MaxHeight = 380})
        End If
        ' Last point to cancel; the only price call made so far is the preview.
        If Await Dialoog.ToonAsync(vanaf, "Prijzen bijwerken: nakijken", bevestig, 880, "Annuleren", "Bijwerken") <> 1 Then _
          Return
        ' Same busy-card pattern as the preview, and SluitBezig below closes it.
        Dialoog.ToonAsync(vanaf, "Prijzen bijwerken", Kaart.Laden("Bijwerken…"), 520)
        Dim resultaat As Prijsupdate = Nothing
        Dim bijwerkFout = ""
        Try
            ' True applies the update. The final message reports the counts from this result
            ' rather than from the preview.
            resultaat = Await diensten.ArtikelLeveranciers.PrijzenBijwerkenAsync(keuzeLever.Waarde, keuzeCat.Id, metVerkoop, True)
        Catch ex As Exception
            bijwerkFout = ex.Message
        End Try
        SluitBezig(vanaf)
        If resultaat Is Nothing Then
            Await Dialoog.VraagAsync(vanaf, "Prijzen bijwerken", Vt("Bijwerken lukte niet (er is niets veranderd): ") & bijwerkFout, {"OK"})
            Return
        End If
        Await Dialoog.VraagAsync(vanaf, "Prijzen bijgewerkt",
                                 VtF($"{resultaat.Leveranciersprijzen} prijzen van {keuzeLever.Tekst} en {resultaat.Wijzigingen.Count} artikels bijgewerkt."),
                                 {"OK"})
    End Function
End Module
