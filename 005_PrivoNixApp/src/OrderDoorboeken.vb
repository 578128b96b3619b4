' Builds the Avalonia dialogs that turn a quotation into an order confirmation or a work
' preparation, and returns a tuple of a status message and, on success, a view of the new
' document. The first two functions check a permission, ask the service for a DoorboekVoorbeeld
' preview, stop on missing or empty quotations, show an options panel, and call the service only
' when button index 1 is chosen. The third works from an already loaded Verkoopofferte without a
' permission check or preview. ("", Nothing) means cancelled, and a non-empty message with Nothing
' means refused or failed.
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Documenten

''' <summary>
''' Keeps no fields. Every function gets its owner control and the Diensten object as arguments, so
''' nothing carries over between calls.
''' </summary>
Public Module OrderDoorboeken

    Public Async Function UitOfferteAsync(vanaf As Control, diensten As Diensten,
                                          offerteId As String) As Task(Of (String, Control))
        ' The permission check comes before any service call, so a user without the right never
        ' triggers the preview query.
        If Not diensten.Mag(36, Aanmelding.Toegang.Uitvoeren) Then _
            Return ("Je hebt in TALTENIX geen recht om orderbevestigingen te maken.", Nothing)
        ' The preview returns counts and totals for the dialog text; Nothing means the quotation
        ' no longer exists.
        Dim v As DoorboekVoorbeeld = Await diensten.Orderbevestigingen.VoorbeeldUitOfferteAsync(offerteId)
        If v Is Nothing Then Return ("De offerte bestaat niet meer.", Nothing)
        ' With Posten 0, the message depends on the reason. If AlDoorgeboekt is 5, it names the
        ' earlier order confirmation in AlNaar; if it is 0, it says there are no approved items.
        If v.Posten = 0 Then _
            Return (If(v.AlDoorgeboekt > 0,
                       VertaalFuncties.VtF($"Deze offerte is al doorgeboekt naar orderbevestiging {v.AlNaar}."),
                       VertaalFuncties.Vt("Er zijn geen goedgekeurde posten om door te boeken.")), Nothing)

        ' The amounts are formatted in the nl-BE culture, so N2 turns 1234.5 into "1.234,50".
        Dim nlBe As Globalization.CultureInfo = Globalization.CultureInfo.GetCultureInfo("nl-BE")
        Dim inhoud As New StackPanel With {.Spacing = 10}
        ' Titels is clamped to at least 1, so a quotation without titles reads "1 titel", and the
        ' same clamped count drives the plural suffix. The extra lines are appended only when
        ' NietMee or AlDoorgeboekt is above 0.
        Dim tekst As TextBlock = Kaart.CreateTextBlock(VertaalFuncties.VtF($"{v.Klant} · {v.Omschrijving}{Environment.NewLine}{v.Posten} posten in {Math.Max(1, v.Titels)} titel{VerkoopTaal.PluralSuffix(Math.Max(1, v.Titels), "s")}, {v.Totaal.ToString("N2", nlBe)} € excl. btw") &
            If(v.NietMee > 0, VertaalFuncties.VtF($"{Environment.NewLine}{v.NietMee} posten gaan niet mee (niet goedgekeurd of variant)."), "") &
            If(v.AlDoorgeboekt > 0, VertaalFuncties.VtF($"{Environment.NewLine}{v.AlDoorgeboekt} posten zijn al doorgeboekt naar {v.AlNaar}: die gaan niet nog eens mee."), ""), "FieldLabel")
        tekst.TextWrapping = TextWrapping.Wrap
        inhoud.Children.Add(tekst)
        ' Both buttons share GroupName "vorm", so they exclude each other. Only perTitel is read
        ' later, so "alles" is the default just by being checked.
        Dim alles As New RadioButton With {.Content = "Alle posten, met de titels en teksten (zoals de offerte)", .IsChecked = True, .GroupName = "vorm"}
        Dim perTitel As New RadioButton With {.Content = VertaalFuncties.VtF($"Eén lijn per titel met het titeltotaal ({Math.Max(1, v.Titels)} lijnen)"), .GroupName = "vorm"}
        inhoud.Children.Add(alles)
        inhoud.Children.Add(perTitel)

        ' When the quotation already has a dossier, the box stays checked but disabled, so
        ' DossierMaken is still passed as True in that case.
        Dim dossier As New CheckBox With {.Content = If(v.DossierId <> "", VertaalFuncties.VtF($"Dossier {v.DossierId} (van de offerte)"),
                                                        VertaalFuncties.VtF($"Een dossier maken met {v.Klant} als aanvrager")),
                                          .IsChecked = True, .IsEnabled = (v.DossierId = "")}
        ' If no project exists but the user lacks right 38, the box is checked and disabled. The
        ' IsEnabled test in the options then keeps ProjectMaken False.
        Dim project As New CheckBox With {.Content = If(v.ProjectId <> "", VertaalFuncties.VtF($"Project {v.ProjectId} (van de offerte)"),
                                                         "Ook een project maken (met de offerte als basisofferte)"),
                                          .IsChecked = (v.ProjectId = ""), .IsEnabled = (v.ProjectId = "" AndAlso diensten.Mag(38, Aanmelding.Toegang.Uitvoeren))}
        Dim goedkeuren As New CheckBox With {.Content = "De offerte als goedgekeurd zetten", .IsChecked = True}
        inhoud.Children.Add(dossier)
        inhoud.Children.Add(project)
        inhoud.Children.Add(goedkeuren)

        ' SelectedDate is nullable, so an empty picker sends Nothing as the delivery date.
        Dim leverdatum As New CalendarDatePicker With {.SelectedDateFormat = CalendarDatePickerFormat.Short,
                                                       .Watermark = "nog niet gekend", .HorizontalAlignment = HorizontalAlignment.Left}
        Dim referentie As New TextBox With {.Watermark = "bv. bestelbonnummer van de klant"}
        ' The layout is two equal columns with a 12-pixel gap. "links" stays in the default column
        ' 0 and "rechts" is placed in column 2.
        Dim rij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,12,*")}
        Dim links As New StackPanel With {.Spacing = 3}
        links.Children.Add(Kaart.CreateTextBlock("Leverdatum", "FieldLabel")) : links.Children.Add(leverdatum)
        Dim rechts As New StackPanel With {.Spacing = 3}
        rechts.Children.Add(Kaart.CreateTextBlock("Referentie van de klant", "FieldLabel")) : rechts.Children.Add(referentie)
        rij.Children.Add(links) : Grid.SetColumn(rechts, 2) : rij.Children.Add(rechts)
        inhoud.Children.Add(rij)

        ' ToonAsync returns the chosen button index, where 0 is Annuleren and 1 is Doorboeken. Any
        ' result other than 1 returns an empty message and no view.
        If Await Dialoog.ToonAsync(vanaf, VertaalFuncties.VtF($"Offerte {offerteId} → orderbevestiging"), inhoud, 620,
                                   {"Annuleren", "Doorboeken"}) <> 1 Then Return ("", Nothing)

        ' The options are read from the controls after the dialog closes. ArtikelnrDoorboeken
        ' comes from the stored quotation option "TransferCallId", not from the dialog. A Nothing
        ' Text is coalesced to "" before Trim.
        Dim r As OrderResultaat = Await diensten.Orderbevestigingen.UitOfferteAsync(
            offerteId, New DoorboekOpties With {
                .ArtikelnrDoorboeken = OfferteOpties.Lees("TransferCallId"),
                .PerTitel = perTitel.IsChecked.GetValueOrDefault(),
                .DossierMaken = dossier.IsChecked.GetValueOrDefault(),
                .ProjectMaken = project.IsEnabled AndAlso project.IsChecked.GetValueOrDefault(),
                .Goedkeuren = goedkeuren.IsChecked.GetValueOrDefault(),
                .Leverdatum = leverdatum.SelectedDate,
                .ReferentieKlant = If(referentie.Text, "").Trim()
            })
        ' A non-empty Fout marks a failure, and the service's reason is passed on after a prefix.
        If r.Fout <> "" Then Return (VertaalFuncties.Vt("Niet doorgeboekt: ") & r.Fout, Nothing)
        ' On success the message reads "Orderbevestiging N gemaakt (12 lijnen)", followed by any
        ' Meldingen joined with "; " and a closing period. The second element is a view of the new
        ' document.
        Return (VertaalFuncties.VtF($"Orderbevestiging {r.Nummer} gemaakt ({r.Lijnen} lijnen)") & If(r.Meldingen.Count > 0, "; " & String.Join("; ", r.Meldingen), "") & ".",
                VerkoopdocumentView.Orderbevestiging(diensten, r.Nummer))
    End Function

    ' uit een OFFERTE → werkvoorbereiding
    Public Async Function WerkvoorbereidingUitOfferteAsync(vanaf As Control, diensten As Diensten,
                                                           offerteId As String) As Task(Of (String, Control))
        ' This uses the same flow as UitOfferteAsync, but with right 89 and the
        ' Werkvoorbereidingen service.
        If Not diensten.Mag(89, Aanmelding.Toegang.Uitvoeren) Then _
            Return ("Je hebt in TALTENIX geen recht om werkvoorbereidingen te maken.", Nothing)
        Dim v As DoorboekVoorbeeld = Await diensten.Werkvoorbereidingen.VoorbeeldUitOfferteAsync(offerteId)
        If v Is Nothing Then Return ("De offerte bestaat niet meer.", Nothing)
        ' A quotation that already has a work preparation is refused before the item count is
        ' checked.
        If v.Werkvoorbereiding <> "" Then Return (VertaalFuncties.VtF($"Uit deze offerte is al werkvoorbereiding {v.Werkvoorbereiding} gemaakt."), Nothing)
        If v.Posten = 0 Then Return ("Er zijn geen goedgekeurde posten.", Nothing)

        Dim nlBe As Globalization.CultureInfo = Globalization.CultureInfo.GetCultureInfo("nl-BE")
        Dim inhoud As New StackPanel With {.Spacing = 10}
        ' The text shows the material count and material total from the preview, not the quotation
        ' total.
        Dim tekst As TextBlock = Kaart.CreateTextBlock(VertaalFuncties.VtF($"{v.Klant} · {v.Omschrijving}{Environment.NewLine}{v.Posten} goedgekeurde posten → materiaallijst met {v.Materialen} artikels ({v.MateriaalTotaal.ToString("N2", nlBe)} € excl. btw)."),
                                                       "FieldLabel")
        tekst.TextWrapping = TextWrapping.Wrap
        inhoud.Children.Add(tekst)
        ' de voorgestelde hoofdoptie: op elementniveau maar in materialen opgesplitst
        ' (een geprijsde materiaallijst, zonder arbeid)
        Dim materiaallijst As New RadioButton With {
            .Content = "Materiaallijst: de elementen opgesplitst in hun materialen, per artikel samengeteld, zonder arbeid",
            .IsChecked = True, .GroupName = "wv"}
        ' Both buttons share group "wv". Only materiaallijst is read, so choosing this one sends
        ' Materiaallijst False.
        Dim allePosten As New RadioButton With {.Content = "Alle posten zoals in de offerte (met titels)", .GroupName = "wv"}
        inhoud.Children.Add(materiaallijst)
        inhoud.Children.Add(allePosten)

        Dim dossier As New CheckBox With {.Content = If(v.DossierId <> "", VertaalFuncties.VtF($"Dossier {v.DossierId} (van de offerte)"),
                                                        VertaalFuncties.VtF($"Een dossier maken met {v.Klant} als aanvrager")),
                                          .IsChecked = True, .IsEnabled = (v.DossierId = "")}
        ' This follows the same enable rules as the order dialog, so a project is requested only
        ' when none exists and right 38 is granted.
        Dim project As New CheckBox With {.Content = If(v.ProjectId <> "", VertaalFuncties.VtF($"Project {v.ProjectId} (van de offerte)"), "Ook een project maken"),
                                          .IsChecked = (v.ProjectId = ""), .IsEnabled = (v.ProjectId = "" AndAlso diensten.Mag(38, Aanmelding.Toegang.Uitvoeren))}
        inhoud.Children.Add(dossier)
        inhoud.Children.Add(project)

        ' The picker has no separate label, so its watermark names the field.
        Dim leverdatum As New CalendarDatePicker With {.SelectedDateFormat = CalendarDatePickerFormat.Short,
                                                       .Watermark = "leverdatum (nog niet gekend)", .HorizontalAlignment = HorizontalAlignment.Left}
        inhoud.Children.Add(leverdatum)

        If Await Dialoog.ToonAsync(vanaf, VertaalFuncties.VtF($"Offerte {offerteId} → werkvoorbereiding"), inhoud, 620,
                                   {"Annuleren", "Maken"}) <> 1 Then Return ("", Nothing)

        ' Goedkeuren is fixed to False, so this path never asks to approve the quotation. PerTitel
        ' and the customer reference are left at their defaults.
        Dim r As OrderResultaat = Await diensten.Werkvoorbereidingen.UitOfferteAsync(
            offerteId, New DoorboekOpties With {
                .ArtikelnrDoorboeken = OfferteOpties.Lees("TransferCallId"),
                .Materiaallijst = materiaallijst.IsChecked.GetValueOrDefault(),
                .DossierMaken = dossier.IsChecked.GetValueOrDefault(),
                .ProjectMaken = project.IsEnabled AndAlso project.IsChecked.GetValueOrDefault(),
                .Goedkeuren = False,
                .Leverdatum = leverdatum.SelectedDate
            })
        ' This reports the service's failure reason with its own prefix, the same way the order
        ' path does.
        If r.Fout <> "" Then Return (VertaalFuncties.Vt("Niet gemaakt: ") & r.Fout, Nothing)
        Return (VertaalFuncties.VtF($"Werkvoorbereiding {r.Nummer} gemaakt ({r.Lijnen} lijnen)") & If(r.Meldingen.Count > 0, "; " & String.Join("; ", r.Meldingen), "") & ".",
                VerkoopdocumentView.Werkvoorbereiding(diensten, r.Nummer))
    End Function

    ' een verkoopofferte omzetten in een orderbevestiging (alle resterende lijnen)
    Public Async Function UitVerkoopofferteAsync(vanaf As Control, diensten As Diensten,
                                                 o As Verkoopofferte) As Task(Of (String, Control))
        ' There is no preview or permission check here; the count comes from the loaded lines.
        ' With 8 lines of which 3 are IsDoorgeboekt, the text reads "De 5 lijnen".
        Dim inhoud As New StackPanel With {.Spacing = 10}
        Dim tekst As TextBlock = Kaart.CreateTextBlock(VertaalFuncties.VtF($"De {o.Lijnen.Where(Function(l) Not l.IsDoorgeboekt).Count()} lijnen die nog niet omgezet zijn, gaan naar een nieuwe orderbevestiging voor {o.Naam}."), "FieldLabel")
        tekst.TextWrapping = TextWrapping.Wrap
        inhoud.Children.Add(tekst)
        ' The checkbox is always enabled and checked. Whether an existing dossier is reused is
        ' left to the service.
        Dim dossier As New CheckBox With {.Content = VertaalFuncties.VtF($"Een dossier maken met {o.Naam} als aanvrager (als de offerte er nog geen heeft)"), .IsChecked = True}
        inhoud.Children.Add(dossier)
        Dim leverdatum As New CalendarDatePicker With {.SelectedDateFormat = CalendarDatePickerFormat.Short,
                                                       .Watermark = "leverdatum (nog niet gekend)", .HorizontalAlignment = HorizontalAlignment.Left}
        inhoud.Children.Add(leverdatum)
        ' This dialog is 560 wide instead of 620, and button index 1 again means go ahead.
        If Await Dialoog.ToonAsync(vanaf, VertaalFuncties.VtF($"Offerte {o.Nummer} → orderbevestiging"), inhoud, 560,
                                   {"Annuleren", "Doorboeken"}) <> 1 Then Return ("", Nothing)
        ' Only DossierMaken and Leverdatum are set, so every other DoorboekOpties member keeps its
        ' default value.
        Dim r As OrderResultaat = Await diensten.Orderbevestigingen.UitVerkoopofferteAsync(o.Nummer,
                                      New DoorboekOpties With {.DossierMaken = dossier.IsChecked.GetValueOrDefault(),
                                                                .Leverdatum = leverdatum.SelectedDate})
        ' A non-empty Fout ends the call with the reason and no view.
        If r.Fout <> "" Then Return (VertaalFuncties.Vt("Niet omgezet: ") & r.Fout, Nothing)
        ' The success message ends with a period, after any Meldingen joined with "; ".
        Return (VertaalFuncties.VtF($"Omgezet naar orderbevestiging {r.Nummer}") & If(r.Meldingen.Count > 0, "; " & String.Join("; ", r.Meldingen), "") & ".",
                VerkoopdocumentView.Orderbevestiging(diensten, r.Nummer))
    End Function

End Module
