' Turns the still-open approved items of a quote into a new invoice, delivery note, sales quote or
' work order. MaakAsync first checks the user's right, loads the quote lines to count the items,
' and asks in a dialog whether lines go over in detail or as one line per title. It then reloads
' the lines in the chosen form, creates and fills an empty document of the chosen kind, and saves
' it. Only after a successful save are the items marked as posted, and a view of the new document
' is returned.
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Aanmelding
Imports PrivoNix.Contract
Imports PrivoNix.Documenten
Imports PrivoNix.Utility

''' <summary>Offerte omzetten in een verkoopdocument (factuur, leveringsbon, verkoopofferte of werkbon).</summary>
Public Module OfferteNaarDocument
    ''' <summary>
    ''' The numeric values matter: MaakAsync passes CInt of the chosen member when marking the quote
    ''' items as posted.
    ''' </summary>
    Public Enum Doel
        Leveringsbon = 2
        Factuur = 3
        Verkoopofferte = 8
        Werkbon = 9
    End Enum

    ''' <summary>Naam van een doel.</summary>
    Public Function DoelNaam(d As Doel) As String
        ' Case Else covers Werkbon and also any undefined numeric value of the enum.
        Select Case d
            Case Doel.Factuur : Return "factuur"
            Case Doel.Leveringsbon : Return "leveringsbon"
            Case Doel.Verkoopofferte : Return "verkoopofferte"
            Case Else : Return "werkbon"
        End Select
    End Function

    ''' <summary>Mag de gebruiker een document van dat soort maken?</summary>
    Public Function DoelMagMaken(diensten As Diensten, d As Doel) As Boolean
        ' Each kind needs add rights on its own code in Diensten.Mag; an undefined value falls
        ' through to the work-order code.
        Select Case d
            Case Doel.Factuur : Return diensten.Mag(14, Toegang.Toevoegen)
            Case Doel.Leveringsbon : Return diensten.Mag(34, Toegang.Toevoegen)
            Case Doel.Verkoopofferte : Return diensten.Mag(51, Toegang.Toevoegen)
            Case Else : Return diensten.Mag(71, Toegang.Toevoegen)
        End Select
    End Function

    ''' <summary>
    ''' Maak van een offerte een document van het gekozen soort.
    ''' </summary>
    ''' <returns>Gebruikersboodschap en het gemaakte document (verkoopdocument)</returns>
    Public Async Function MaakAsync(vanaf As Control, diensten As Diensten, offerteId As String, d As Doel) As Task(Of (String, Control))
        ' Each early return pairs a user message with Nothing for the view. An empty message with
        ' Nothing means the user cancelled.
        Dim DoelTekst = Vt(DoelNaam(d), "aantal")
        If Not DoelMagMaken(diensten, d) Then Return (VtF($"Je hebt in TALTENIX geen recht om een {DoelTekst} te maken."), Nothing)
        ' This first load is only used to count items and show the project in the dialog text; the
        ' False requests the detailed form.
        Dim lijnen = Await diensten.Orderbevestigingen.OfferteLijnenAsync(offerteId, False, OfferteOpties.Lees("TransferCallId"))
        If lijnen.Fout <> "" Then Return (lijnen.Fout, Nothing)

        ' Welke posten verlaten de offerte? De nog openstaande (die nog nergens naartoe gaan).
        Dim vorm = New RadioButton() With {.Content = "Alle posten met titels (in detail)", .GroupName = "vorm", .IsChecked = True}
        Dim EenLijnKeuze = New RadioButton() With {.Content = "Eén lijn per titel", .GroupName = "vorm"}
        Dim keuze = New StackPanel() With {.Spacing = 8}
        Dim uitleg = Kaart.CreateTextBlock(VtF($"{lijnen.Posten.Count} goedgekeurde post{PluralSuffix(lijnen.Posten.Count, "en")} die nog nergens naartoe {If(lijnen.Posten.Count = 1, Vt("ging, gaat", "doorboeken"), Vt("gingen, gaan", "doorboeken"))} naar een nieuwe {DoelTekst}") & If(lijnen.ProjectId <> "", VtF($" (project {lijnen.ProjectId})"), "") & VtF($". Daarna staan ze op doorgeboekt en gaat de {DoelTekst} open."), "Muted") : uitleg.TextWrapping = TextWrapping.Wrap
        keuze.Children.Add(uitleg) : keuze.Children.Add(vorm) : keuze.Children.Add(EenLijnKeuze)
        ' Only button index 1, the create button, continues; closing or "Annuleren" returns
        ' without any change.
        Dim keus = Await Dialoog.ToonAsync(vanaf, VtF($"Offerte {offerteId} → {DoelTekst}"), keuze, 560, "Annuleren", VtF($"{Char.ToUpper(DoelTekst(0))}{DoelTekst.Substring(1)} maken"))
        If keus <> 1 Then Return ("", Nothing) ' nog niets doorgeboekt

        ' The lines are fetched again, now in the chosen form: True when "one line per title" is
        ' checked. A null IsChecked counts as False.
        Dim geselecteerd = Await diensten.Orderbevestigingen.OfferteLijnenAsync(offerteId, EenLijnKeuze.IsChecked.GetValueOrDefault(), OfferteOpties.Lees("TransferCallId"))
        If geselecteerd.Fout <> "" Then Return (geselecteerd.Fout, Nothing)

        Dim doc As Verkoopdocument
        Select Case d
            Case Doel.Factuur
                Dim Bedrijf = Await Facturatie.KiesBedrijfAsync(vanaf, diensten)
                ' A negative company choice is treated as a cancel. Zero keeps the new invoice's
                ' own invoicing company, because only values above zero are assigned.
                If Bedrijf < 0 Then Return ("", Nothing)
                Dim factuur = Await diensten.Facturen.NieuwAsync(geselecteerd.RelatieId, FactuurSoort.Factuur)
                If Not factuur Is Nothing AndAlso Bedrijf > 0 Then factuur.Facturatiebedrijf = Bedrijf
                doc = factuur
            Case Doel.Leveringsbon : doc = Await diensten.Leveringsbonnen.NieuwAsync(geselecteerd.RelatieId)
            Case Doel.Verkoopofferte : doc = Await diensten.Verkoopoffertes.NieuwAsync(geselecteerd.RelatieId)
            Case Else
                Dim werkbon = Await diensten.Werkbonnen.NieuwAsync(geselecteerd.RelatieId)
                If Not werkbon Is Nothing Then
                    ' One stored option sets both standard invoicing and kilometre invoicing, so
                    ' the two always start equal.
                    Dim factureren = Documentopties.Lees(WerkbonBron.WerkbonOpties, "StandardInvoice")
                    werkbon.StandaardFactureren = factureren : werkbon.KmFactureren = factureren
                    werkbon.NaarCloud = Documentopties.Lees(WerkbonBron.WerkbonOpties, "StandardFlSent")
                    werkbon.Opmerking1 = $"Offerte {offerteId} - {geselecteerd.Omschrijving}"
                End If
                doc = werkbon
        End Select
        ' Each NieuwAsync result can be Nothing; the message treats that as the quote's customer
        ' no longer existing.
        If doc Is Nothing Then Return ("De klant van de offerte bestaat niet meer.", Nothing)

        ' The site address number is always copied. Contact, email and reference replace the new
        ' document's values only when the quote has them, so empty fields keep the defaults.
        doc.LeveringsadresVolgnr = geselecteerd.WerfadresVolgnr
        If geselecteerd.Contact <> "" Then doc.Contactpersoon = geselecteerd.Contact
        If geselecteerd.ContactEmail <> "" Then doc.Email = geselecteerd.ContactEmail
        If geselecteerd.ReferentieKlant <> "" Then doc.ReferentieKlant = geselecteerd.ReferentieKlant
        doc.Lijnen = geselecteerd.Lijnen

        Dim Resultaat As DocumentResultaat
        ' Each DirectCast matches because doc was created by the same Doel in the earlier Select.
        Select Case d
            Case Doel.Factuur : Resultaat = Await diensten.Facturen.BewaarAsync(DirectCast(doc, Factuur))
            Case Doel.Leveringsbon : Resultaat = Await diensten.Leveringsbonnen.BewaarAsync(DirectCast(doc, Leveringsbon))
            Case Doel.Verkoopofferte : Resultaat = Await diensten.Verkoopoffertes.BewaarAsync(DirectCast(doc, Verkoopofferte))
            Case Else : Resultaat = Await diensten.Werkbonnen.BewaarAsync(DirectCast(doc, Werkbon))
        End Select
        ' If the save fails, the quote items stay unposted and can be converted again.
        If Resultaat.Fout <> "" Then Return (VtF($"Geen {DoelTekst} gemaakt: {Resultaat.Fout}"), Nothing)

        ' The items are marked with the numeric Doel and the new document number; the result of
        ' this call is not checked.
        Await diensten.Orderbevestigingen.OfferteDoorgeboektAsync(offerteId, geselecteerd.Posten, CInt(d), Resultaat.Nummer)
        Dim uitkomst = VtF($"Doorgeboekt naar {DoelTekst} {Resultaat.Nummer} ({geselecteerd.Posten.Count} post{PluralSuffix(geselecteerd.Posten.Count, "en")}).")
        ' The returned view opens the saved document by its new number, with invoices opened as
        ' FactuurSoort.Factuur.
        Select Case d
            Case Doel.Factuur : Return (uitkomst, VerkoopdocumentView.Factuur(diensten, Resultaat.Nummer, FactuurSoort.Factuur))
            Case Doel.Leveringsbon : Return (uitkomst, VerkoopdocumentView.Leveringsbon(diensten, Resultaat.Nummer))
            Case Doel.Verkoopofferte : Return (uitkomst, VerkoopdocumentView.Offerte(diensten, Resultaat.Nummer))
            Case Else : Return (uitkomst, VerkoopdocumentView.Werkbon(diensten, Resultaat.Nummer))
        End Select
    End Function
End Module
