Imports System.ComponentModel
Imports System.Threading
Imports Avalonia
Imports Avalonia.Collections
Imports Avalonia.Controls
Imports Avalonia.Data
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Afdrukken
Imports PrivoNix.Aanmelding
Imports PrivoNix.Beheer
Imports PrivoNix.Data
Imports PrivoNix.Contract

Partial Public Class OfferteView
    Inherits UserControl

    ''' <summary>Opties: zoals het menu Opties van een offerte in TALTENIX: persoonlijke
    ''' instellingen, plus de statuswijziging-memo.</summary>
    Private Function OptiesKnop() As Button
        Dim opties As New StackPanel With {.Spacing = 4, .Margin = New Thickness(6), .MaxWidth = 560}
        opties.Children.Add(Kaart.CreateTextBlock("Opties", "SectionTitle"))
        Dim uitleg = Kaart.CreateTextBlock(
            "Zoals het menu Opties van een offerte in TALTENIX: geldt voor jou op deze pc, ook in TALTENIX.", "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        opties.Children.Add(uitleg)
        Dim bijschrift = Kaart.CreateTextBlock("", "Muted")
        Dim bewaar As New NameValueAction(Of String, Boolean)(
            Sub(sleutelMee, aan)
                ' Writes to the same file and group that the "what to adjust" checkboxes read
                ' from, so each saved choice shows again next time.
                TaltenixGebruikersinstellingen.Zet(AfdrukBestand, "FEstimate", sleutelMee, aan)
            End Sub)
        Dim lijstOpties As New StackPanel With {.Spacing = 2, .Margin = New Thickness(28, 0, 0, 4)}
        For Each optie In OfferteOpties.Alle
            ' An option with an empty name stands for the divider line of the Options menu, so it
            ' gets no checkbox and is skipped.
            If optie.Item1 = "" Then
                ' “optie” met lege naam: het verdeelstreepje van het menu Opties
                opties.Children.Add(New Border With {.Height = 1,
                    .Background = Thema.Borstel("#E3E7EB"), .Margin = New Thickness(0, 4)})
                Continue For
            End If
            ' Each checkbox handler captures the key of its own iteration, so every box writes
            ' only its own option.
            Dim sleutel As String = optie.Item1
            Dim vakje As New CheckBox With {.Content = optie.Item2, .IsChecked = OfferteOpties.Lees(sleutel)}
            ToolTip.SetTip(vakje, optie.Item4)
            If sleutel = "SelectPost" Then
                vakje.Foreground = Thema.Borstel("#5F6773")
            End If
            AddHandler vakje.Click, Sub(sender, e)
                                        OfferteOpties.Zet(sleutel, vakje.IsChecked.GetValueOrDefault())
                                        If sleutel = "ChangeSameArticles" Then lijstOpties.IsEnabled = vakje.IsChecked.GetValueOrDefault()
                                    End Sub
            opties.Children.Add(vakje)

            If sleutel = "ChangeSameArticles" Then
                ' “aanpassingen”: de lijst met wat je mee aanpassen wil. Onder de schakelaar
                ' telkens de naam plus een vinkvakje. Zoals in Opties: ook dit geldt voor jou op deze pc.
                lijstOpties.IsEnabled = vakje.IsChecked.GetValueOrDefault()
                lijstOpties.Children.Add(Kaart.CreateTextBlock("Wat mee aanpassen:", "Muted"))
                For Each mee In OfferteOpties.ZelfdeWat
                    Dim wat As String = mee.Item1
                    Dim vakjeMee As New CheckBox With {.Content = mee.Item2,
                        .IsChecked = TaltenixGebruikersinstellingen.Lees(AfdrukBestand, "FEstimate", wat, False, "UserSettings")}
                    AddHandler vakjeMee.Click, Sub(sender, e)
                                                    bewaar.Invoke(wat, vakjeMee.IsChecked.GetValueOrDefault())
                                                End Sub
                    lijstOpties.Children.Add(vakjeMee)
                Next
                opties.Children.Add(lijstOpties)
            End If
        Next

        opties.Children.Add(New Border With {.Height = 1,
            .Background = Thema.Borstel("#E3E7EB"), .Margin = New Thickness(0, 4)})

        ' Statuswijziging in memo: geldt voor het hele bedrijf; alleen wie mag, kan het vakje wijzigen.
        Dim vakjeMemo As New CheckBox With {.Content = "Statuswijziging bijhouden in memo (voor iedereen)",
                                            .IsChecked = _statusNaarMemo, .IsEnabled = _mag}
        ToolTip.SetTip(vakjeMemo, "Bij bewaren met een andere status komt er een regel onderaan het memo: datum ; gebruiker ; oude status -> nieuwe status. Geldt voor het hele bedrijf, zoals in TALTENIX.")
        AddHandler vakjeMemo.Click, Async Sub(sender, e)
                                        ' The field is set before writing, so the rest of this
                                        ' view uses the new value even if the write fails.
                                        _statusNaarMemo = vakjeMemo.IsChecked.GetValueOrDefault()
                                        ' As the company setting fl_estimate_statetomemo (which
                                        ' loading reads) this applies to the whole company, not
                                        ' just this user on this pc. That is why the checkbox is
                                        ' disabled unless _mag is set.
                                        Await _diensten.Bedrijfsinstellingen.BewaarAsync(New Dictionary(Of String, String) From {
                                            {"Bedrijf:fl_estimate_statetomemo", If(_statusNaarMemo, "1", "0")}})
                                    End Sub
        opties.Children.Add(vakjeMemo)

        ' De bedrijfsopties voor offertes: alleen voor wie het beheer mag.
        If _diensten.Mag(19, Toegang.Beheren) Then
            Dim bedrijf As New Button With {.Content = "Bedrijfsopties voor offertes…",
                                            .Margin = New Thickness(0, 6, 0, 0)}
            bedrijf.Classes.Add("Secondary")
            ToolTip.SetTip(bedrijf, "Beheer › Bedrijfsinstellingen › Offertes en projecten: wat voor iedereen geldt.")
            AddHandler bedrijf.Click, Async Sub(s, e)
                                          ' The answer is the button index: 1 is "Verlaten". Any
                                          ' other result, including closing the dialog, keeps the
                                          ' user on the quotation. The question is only asked when
                                          ' there are unsaved changes.
                                          If _gewijzigd AndAlso (Await Dialoog.VraagAsync(Vanaf, "Niet bewaarde wijzigingen",
                                                  "Wil je de offerte verlaten zonder te bewaren?", {"Blijven", "Verlaten"})) <> 1 Then
                                              Return
                                          End If
                                          ' Awaited before navigating, so it has finished before
                                          ' the settings view opens.
                                          Await OntgrendelAsync()
                                          _diensten.GaMetTerug(AddressOf CreateSettingsView, Me)
                                      End Sub
            opties.Children.Add(bedrijf)
        End If

        bijschrift.TextWrapping = TextWrapping.Wrap
        opties.Children.Add(bijschrift)

        Dim knop As New Button With {.Content = Iconen.Maak("instellingen", 16, ""), .MinWidth = 36}
        ' The pop-up content is built once per button, so every checkbox shows the state it had
        ' when OptiesKnop ran.
        knop.Flyout = New Flyout With {.Content = opties, .Placement = PlacementMode.BottomEdgeAlignedLeft}
        knop.Classes.Add("Secondary")
        ToolTip.SetTip(knop, "Opties: zoals het menu Opties van een offerte in TALTENIX (per gebruiker op deze pc).")
        Return knop
    End Function

    ''' <summary>De bedrijfsinstellingen op het tabblad Verkoop (met de opties voor offertes).</summary>
    Private Function CreateSettingsView() As Control
        Return New BedrijfsinstellingenView(_diensten, "Verkoop")
    End Function

    ''' <summary>De acties in het uitklapmenu: prijzen bijwerken, artikelnummers vergelijken,
    ''' afronden, doorboeken, doorboeking verwijderen. Het menu Opties (met het bijhouden van
    ''' de statuswijziging in memo) staat als een lokale knop ernaast.</summary>
    Private Function ActiesKnop(
            magWijzigen As Boolean) As Button
        Dim acties As New MenuFlyout
        ' Each item is enabled only when the lines may be changed.
        Dim scope As New ActionsScope(Nothing) With {.Enabled = magWijzigen, .Menu = acties, .View = Me}
        Dim items As New TextTipAction(Of String, String, Func(Of Task))(AddressOf scope.AddMenuItem)
        items.Invoke("Offerte aanpassen aan nieuwe prijzen en normen…", "De kostprijzen (en eventueel normen) van de gekozen posten opnieuw uit de bibliotheek, zoals TALTENIX. Je ziet eerst wat er verandert.", AddressOf NieuwePrijzenAsync)
        items.Invoke("Artikelnummers vergelijken met de bibliotheek…", "Posten met een artikelnummer koppelen aan het artikel uit de bibliotheek, met zijn prijzen. Je ziet eerst wat er gevonden wordt.", AddressOf CodesVergelijkenAsync)
        items.Invoke("Eenheidsprijzen afronden…", "De eenheidsprijs van de gekozen posten afronden; het verschil komt in de extra kost, zoals TALTENIX.", AddressOf AfrondenAsync)

        ' De lijnacties van de offerte, onder ditzelfde Acties-menu.
        VoegLijnactiesToe(acties, magWijzigen)

        ' Doorboeking en geschiedenis zoals Doorboeken en Geschiedenis in het menu van TALTENIX zelf.
        acties.Items.Add(New Separator)
        ' The forward targets appear in this fixed order. Each one is added only when DoelMagMaken
        ' allows that document type.
        For Each doel In {OfferteNaarDocument.Doel.Werkbon, OfferteNaarDocument.Doel.Leveringsbon, OfferteNaarDocument.Doel.Factuur, OfferteNaarDocument.Doel.Verkoopofferte}
            If OfferteNaarDocument.DoelMagMaken(_diensten, doel) Then
                ' The document name is translated first and then placed into the translated
                ' sentence.
                items.Invoke(VertaalFuncties.VtF($"Doorboeken naar {VertaalFuncties.Vt(OfferteNaarDocument.DoelNaam(doel), "aantal")}…"),
                    VertaalFuncties.VtF($"De goedgekeurde posten die nog nergens naartoe gingen, naar een nieuwe {VertaalFuncties.Vt(OfferteNaarDocument.DoelNaam(doel), "aantal")} (zoals Doorboeken in TALTENIX)."),
                    Function() NaarDocumentAsync(doel))
            End If
        Next
        ' Shown only to users who may manage contracts.
        If NaarOnderhoudscontract.CanManageContracts(_diensten) Then
            items.Invoke("Naar een onderhoudscontract…",
                "Het materiaal van de goedgekeurde posten als componenten op een (nieuw) onderhoudscontract van de klant (Doorboeken › Onderhoudscontract in TALTENIX).",
                AddressOf NaarOnderhoudAsync)
        End If

        ' Geschiedenis: alle versies van deze offerte, ook wijzigingen in TALTENIX.
        Dim geschiedenis As New MenuItem With {.Header = "Geschiedenis (wie wijzigde wat)…"}
        ToolTip.SetTip(geschiedenis, "Alle versies van deze offerte, ook wijzigingen in TALTENIX: wie, wanneer, wat er veranderde, en terugzetten naar een vorige versie.")
        ' This item is built directly instead of through items, so it stays enabled when the
        ' lines may not be changed.
        AddHandler geschiedenis.Click, Async Sub(s, e)
                                           Await GeschiedenisAsync()
                                       End Sub
        acties.Items.Add(geschiedenis)

        ' Doorboeking verwijderen apart onderaan.
        acties.Items.Add(New Separator)
        ' Kept last, below its own separator, apart from the actions that forward lines.
        items.Invoke("Doorboeking verwijderen…",
            "De doorboeking van de gekozen lijnen verwijderen, zodat je ze opnieuw kan doorboeken (zoals in TALTENIX).", AddressOf DoorboekingVerwijderenAsync)

        ' The tooltip text lists the menu's contents, so keep it in step when actions are added or
        ' removed.
        Dim knop As New Button With {.Content = "Acties ▾", .Flyout = acties}
        knop.Classes.Add("Secondary")
        ToolTip.SetTip(knop, "Prijzen bijwerken, artikelnummers vergelijken, afronden, hoeveelheid doorvoeren, pagina-einde, samenvoegen als middelen, posten met 0 verwijderen, zoeken en vervangen, formules, taal van de omschrijvingen, doorboeken naar werkbon, leveringsbon of factuur, doorboeking verwijderen.")
        Return knop
    End Function

    ''' <summary>
    ''' Passes the cancellation token through, so a search that is superseded can be cancelled at
    ''' the data layer.
    ''' </summary>
    Private Async Function FetchCandidatesAsync(t As String, annuleer As CancellationToken) As Task(Of IList)
        Return Await _diensten.Beheer.ElementKandidatenAsync(t, annuleer)
    End Function

End Class
