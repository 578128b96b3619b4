' Builds the project fiche's cockpit: Cockpit collects attention signals from the project summary
' (_fiche.Kort) and the document list, then stacks that signal list above two side-by-side cards,
' the open documents and the next steps. Stappen turns the same document states, summary figures
' and permission checks into clickable rows, added through a NextStepsContext onto its own panel.
' Bestellen and Nieuw serve as targets for those rows, and every part reads _fiche.Kort, so that
' summary has to be filled before Cockpit runs.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Contract
Imports PrivoNix.Documenten
Imports PrivoNix.Projecten

Partial Public Class ProjectFicheView
    Inherits UserControl

#Region "Het cockpit"

    ''' <summary>De planning-strook: wat doen en wat klopt niet.</summary>
    Private Function Cockpit(docs As List(Of ProjectDocument)) As Control
        Dim c = _fiche.Kort
        ' Each signal is a tuple of text, colour role ("rood", "oranje" or "groen") and an
        ' optional click action; Nothing is passed where a signal has no target.
        Dim aandacht As New List(Of (tekst As String, rol As String, actie As Action))
        ' One shared action for every signal that points at the Documents tab.
        Dim toonDocs As Action = Sub() ToonTab("Documenten")

        ' de gezondheid van dit project en de stand van de facturatie
        If Not GeenKost Then
            If c.Gezondheid = "Verlieslatend" Then
                aandacht.Add((VtF($"Verlieslatend: verwachte marge {Fmt.Euro(c.VerwachteMarge)}"), "rood", Nothing))
            ElseIf c.Gezondheid = "Onder doel" OrElse c.Gezondheid = "Uren lopen voor" Then
                ' The margin percentage is appended only when known, with 0 decimals.
                aandacht.Add((Vt(c.Gezondheid) & If(c.MargePct IsNot Nothing, VtF($": marge {Fmt.Pct(c.MargePct, 0)}"), ""), "oranje", Nothing))
            End If
        End If
        ' Any billing state other than empty or "In orde" is shown as its raw text, in orange.
        If c.Facturatie <> "" AndAlso c.Facturatie <> "In orde" Then
            aandacht.Add((c.Facturatie, "oranje", Nothing))
        End If

        ' wat vervallen is bij de klant: eerst geld te innen
        Dim vervallen = docs.Where(Function(d) d.Toestand = "Vervallen").ToList()
        ' Overdue customer invoices are summed by their open amount, e.g. two invoices with 1000
        ' and 500 open give 1500 with the plural "facturen".
        If vervallen.Count > 0 Then
            aandacht.Add(
                (If(vervallen.Count = 1,
                    VtF($"{Fmt.Euro(vervallen.Sum(Function(d) d.Open))} vervallen bij de klant ({vervallen.Count} factuur)"),
                    VtF($"{Fmt.Euro(vervallen.Sum(Function(d) d.Open))} vervallen bij de klant ({vervallen.Count} facturen)")),
                 "rood", toonDocs))
        End If

        ' wat bij de leverancier te laat is
        Dim teLaat = docs.Where(Function(d) d.Toestand = "Te laat").ToList()
        ' The count picks the plural suffix; the amount part is left out entirely when purchase
        ' prices are hidden for this user.
        If teLaat.Count > 0 Then
            ' het openstaande bedrag is een aankoopprijs: niet tonen als die verborgen zijn
            aandacht.Add(
                (VtF($"{teLaat.Count} bestelbon{VerkoopTaal.PluralSuffix(teLaat.Count, "nen")} te laat") &
                 If(_diensten.AankoopprijzenVerborgen, "", VtF($" ({Fmt.Euro(teLaat.Sum(Function(d) d.Open))} nog te ontvangen)")), "oranje", toonDocs))
        End If

        ' wat verkocht en uitgevoerd is: nog te factureren
        Dim teFactureren = docs.Where(Function(d) d.Toestand = "Nog te factureren" AndAlso d.Soort <> "Vorderingsstaat").ToList()
        ' Progress statements are excluded here, and Stappen uses the same filter, so both cards
        ' agree on the count.
        If teFactureren.Count > 0 Then
            aandacht.Add(
                (VtF($"{Fmt.Euro(teFactureren.Sum(Function(d) d.Open))} nog te factureren ({teFactureren.Count} bon{VerkoopTaal.PluralSuffix(teFactureren.Count, "nen")})"),
                 "oranje", toonDocs))
        End If

        ' een vorderingsstaat die nog op goedkeuring wacht
        If c.StatenNietGoedgekeurd > 0 Then
            aandacht.Add((VtF($"{c.StatenNietGoedgekeurd} vorderingsstaat{VerkoopTaal.PluralSuffix(c.StatenNietGoedgekeurd, "en")} niet goedgekeurd"), "oranje", toonDocs))
        End If

        ' wel gemeten, niet verplicht: één keer vragen hoever het werk staat. Dan klopt
        ' de verwachte eindkost en kunnen we zien hoe de marge ervoor staat.
        If c.Actief AndAlso c.IsLopend AndAlso Not c.PctLeider.HasValue AndAlso c.Kost > 0 AndAlso c.HeeftOfferte Then
            ' Needs an active, running project with cost booked, a quote and no percentage from
            ' the leader yet; Stappen asks the same question without the quote condition.
            aandacht.Add(("De projectleider heeft nog geen voortgang ingevuld (prognose hieronder)", "oranje", Nothing))
        End If

        ' niets meer gebeurd en alles is gefactureerd: voorstellen om af te sluiten
        If c.Actief AndAlso c.LaatsteActiviteit IsNot Nothing AndAlso
           c.LaatsteActiviteit.Value < Date.Today.AddDays(-90) AndAlso c.NogTeFactureren <= 0.5 Then
            ' Fires when the last activity is more than 90 days old and at most 0.5 remains to
            ' invoice; the day count has no decimals, e.g. 120 days gives "Al 120 dagen".
            aandacht.Add((VtF($"Al {(Date.Today - c.LaatsteActiviteit.Value).TotalDays:0} dagen geen uren of kosten en alles is gefactureerd: afsluiten?"), "oranje", Nothing))
        End If

        If aandacht.Count = 0 Then
            ' The green line only appears when no other signal was added, so the attention list is
            ' never empty.
            aandacht.Add(("Niets dat aandacht vraagt", "groen", Nothing))
        End If

        ' Twee kaartjes naast elkaar: wat loopt er (de documenten die open staan)
        ' en wat moet er nu gebeuren. De signalen van hierboven staan er bovenaan.
        Dim rang = Function(d As ProjectDocument)
                       ' Ranks documents by urgency, overdue first and running last; any other
                       ' state gets 9 and is filtered out as not open.
                       Select Case d.Toestand
                           Case "Vervallen"
                               Return 0
                           Case "Te laat"
                               Return 1
                           Case "Nog te factureren"
                               Return 2
                           Case "Niet goedgekeurd"
                               Return 3
                           Case "Open"
                               Return 4
                           Case "Nog te ontvangen"
                               Return 5
                           Case "Lopend"
                               Return 6
                           Case Else
                               Return 9
                       End Select
                   End Function
        ' Within one rank the newest document comes first.
        Dim openDocs = docs.Where(Function(d) rang(d) < 9).OrderBy(rang).ThenByDescending(Function(d) d.Datum).ToList()
        Dim linkerKant As StackPanel = New StackPanel
        If openDocs.Count = 0 Then
            linkerKant.Children.Add(Kaart.Leeg("Niets open: alles is geleverd, ontvangen en gefactureerd.", "project"))
        Else
            ' At most eight rows are shown; the rest are reached through the button below.
            For Each d In openDocs.Take(8)
                ' Date and description are joined with a dot, skipping blank parts and the dash
                ' placeholder.
                Dim lijn = String.Join("  ·  ", {Fmt.Datum(d.Datum), d.Omschrijving}.Where(Function(x) Not String.IsNullOrWhiteSpace(x) AndAlso x <> "—"))
                linkerKant.Children.Add(Lijstregel.Maak(Lijstregel.IcoonVan(d.Soort),
                    $"{Vt(d.Soort, "soort")} {d.Nummer}",
                    lijn,
                    d.Toestand,
                    If(d.Open <> 0, Fmt.Euro(d.Open), Fmt.Euro(d.Bedrag)),
                    If(d.Soort = "Vorderingsstaat", Nothing, Sub() OpenDocument(d))))
            Next
            ' E.g. 11 open documents show 8 rows and a button reading "Nog 3".
            If openDocs.Count > 8 Then
                Dim meer As New Button With {
                    .Content = VtF($"Nog {openDocs.Count - 8} — alles onder Documenten  →"),
                    .HorizontalAlignment = HorizontalAlignment.Left,
                    .Margin = New Thickness(0, 6, 0, 0)
                }
                meer.Classes.Add("Ghost")
                AddHandler meer.Click, Sub(s, e) ToonTab("Documenten")
                linkerKant.Children.Add(meer)
            End If
        End If

        Dim onder As New StackPanel
        ' The attention list sits above the two cards with an 8-pixel gap.
        onder.Children.Add(New Border With {.Margin = New Thickness(0, 0, 0, 8), .Child = Lijstregel.Aandacht(aandacht)})

        onder.Children.Add(Projectoverzicht.Naast(
            Projectoverzicht.Kaartje("Wat loopt er", "Openstaande facturen, bestellingen, bonnen en staten van dit project. Klik om te openen.", linkerKant),
            Projectoverzicht.Kaartje("Volgende stappen", "Wat er nu te doen is, met een knop om het meteen te doen.", Stappen(docs))))

        Return onder
    End Function

    ''' <summary>Wat er te doen is, gezien de toestand van de documenten: elke stap meteen te
    ''' klikken.</summary>
    Private Function Stappen(docs As List(Of ProjectDocument)) As Control
        Dim c = _fiche.Kort
        Dim panel As New StackPanel With {.Spacing = 10}
        ' The context appends each step to panel; stap is only a shorthand for AddNoticeRow.
        Dim volgende As New NextStepsContext With {.Container = panel, .Card = c, .Owner = Me}
        Dim stap As Action(Of String, String, Action) = AddressOf volgende.AddNoticeRow

        ' 1. verkocht en al uitgevoerd: wat nog niet gefactureerd is
        Dim teFactureren = (From d In docs
                            Where d.Toestand = "Nog te factureren" AndAlso d.Soort <> "Vorderingsstaat").ToList()
        ' Needs write access to right 14; the ElseIf also runs when notes are waiting but that
        ' access is missing, and its own check then keeps it silent.
        If teFactureren.Count > 0 AndAlso _diensten.Mag(14, Aanmelding.Toegang.Schrijf) Then
            stap(If(teFactureren.Count = 1,
                    VtF($"{teFactureren.Count} leverings- of werkbon ({Fmt.Euro(teFactureren.Sum(Function(d) d.Open))}) wacht op een factuur."),
                    VtF($"{teFactureren.Count} leverings- of werkbonnen ({Fmt.Euro(teFactureren.Sum(Function(d) d.Open))}) wachten op een factuur.")),
                 "Factuur maken",
                 Sub() _diensten.GaMetTerug(Function() Nieuw(VerkoopdocumentView.Factuur(_diensten, "", FactuurSoort.Factuur)), Me))
        ElseIf c.Facturatie = "Eindfactuur ontbreekt" OrElse c.Facturatie = "Facturatie loopt achter" Then
            If _diensten.Mag(14, Aanmelding.Toegang.Schrijf) Then
                stap(VtF($"{Vt(c.Facturatie)}: nog {Fmt.Euro(c.NogTeFactureren)} te factureren."), "Factuur maken",
                     Sub() _diensten.GaMetTerug(Function() Nieuw(VerkoopdocumentView.Factuur(_diensten, "", FactuurSoort.Factuur)), Me))
            End If
        End If

        ' 2. te laat: bij de leverancier opvolgen
        Dim teLaat = (From d In docs Where d.Toestand = "Te laat" Order By d.Datum).FirstOrDefault()
        If teLaat IsNot Nothing Then
            stap(VtF($"Bestelbon {teLaat.Nummer} is te laat: de leverancier opvolgen."), "Openen", Sub() OpenDocument(teLaat))
        End If

        ' 3. budget nog te besteden en niets besteld: een bestelling plaatsen
        If c.OpenBestellingen <= 0.5 AndAlso c.IsLopend AndAlso c.Budget > c.Kost AndAlso
           _diensten.Mag(35, Aanmelding.Toegang.Wijzig) Then
            stap(VtF($"Nog {Fmt.Euro(c.Budget - c.Kost)} budget te besteden en niets besteld."), "Bestelbon maken", Sub() Bestellen())
        End If

        ' 4. wat nog te gebeuren staat: niet verplicht geregeld, wel te vragen
        If c.Actief AndAlso c.IsLopend AndAlso Not c.PctLeider.HasValue AndAlso c.Kost > 0 Then
            ' Empty button text and no action make this an information row only.
            stap("Vraag de projectleider hoe ver het werk staat: dan klopt de verwachte eindkost.", "", Nothing)
        End If

        ' 5. de klantfiche
        If c.KlantId > 0 Then
            stap(VtF($"Alles over {c.Klant}: openstaand, betaalgedrag, andere projecten."), "Klantfiche",
                 Sub() ToonTab("Klant"))
        End If

        ' The placeholder appears only when no step qualified.
        If panel.Children.Count = 0 Then panel.Children.Add(Kaart.Leeg("Geen openstaande stappen.", "project"))
        Return panel
    End Function

#End Region

#Region "Hulpmiddelen voor vervolgacties uit dit scherm"

    Private Sub Bestellen()
        ' The context gets no container here because it is only used to open the order form.
        Dim volgende As New NextStepsContext With {.Card = _fiche.Kort, .Owner = Me}
        volgende.ShowBestelbon()
    End Sub

    Private Function Nieuw(v As VerkoopdocumentView) As Control
        ' Presets the customer to the project's client and returns the same view, so it can sit
        ' inline in the GaMetTerug lambda.
        v.VoorKlant = _fiche.Kort.KlantId
        Return v
    End Function

#End Region

End Class
