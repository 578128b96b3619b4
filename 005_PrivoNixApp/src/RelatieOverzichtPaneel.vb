' Builds the overview tab of a relation fiche. The UserControl shows a placeholder until LaadAsync
' fetches the relation's documents, summary figures and contact persons in parallel and passes
' them to Bouw. Bouw stacks quick-action buttons, attention points, key-figure cards, running
' documents, a contact card, a twelve-month bar chart and recent activity inside a scroll viewer.
' Three ContentControl fields are created up front and placed into that stack, so the projects,
' HubSpot tasks and KBO prospection cards can be filled in later by their own loaders without
' rebuilding the rest. Whether the relation counts as customer, supplier or both decides which
' buttons, cards and chart appear, and navigation always goes through _diensten.GaMetTerug with
' the enclosing RelatieFicheView.
Imports System.Globalization
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.VisualTree
Imports PrivoNix.Aanmelding
Imports PrivoNix.Documenten
Imports PrivoNix.Kbo
Imports PrivoNix.Relaties

''' De inhoud van het 360° overzicht van een relatie: aandachtspunten, kerncijfers en snelknoppen.
Public Class RelatieOverzichtPaneel
    Inherits UserControl

    Private ReadOnly _diensten As Diensten
    Private ReadOnly _fiche As RelatieFiche
    ''' <summary>
    ''' Payment term as free text. It is shown as entered, and TermijnDagen reads the first number
    ''' in it.
    ''' </summary>
    Private ReadOnly _termijn As String
    ''' <summary>
    ''' Callback that switches to the documents view. It may be Nothing, in which case the attention
    ''' points and "more" buttons still appear but do nothing when clicked.
    ''' </summary>
    Private ReadOnly _toonDocumenten As Action

    ''' <summary>
    ''' These placeholders are created once and reused across rebuilds. _projecten shows loading
    ''' text until LaadProjectenAsync replaces it. _taken and _prospectie stay hidden until their
    ''' loaders have something to show, so a skipped or failed load leaves no empty card.
    ''' </summary>
    Private ReadOnly _projecten As New ContentControl With {.Content = Kaart.Laden("Projecten laden…")}
    Private ReadOnly _taken As New ContentControl With {.IsVisible = False}
    Private ReadOnly _prospectie As New ContentControl With {.IsVisible = False}
    ''' <summary>
    ''' Set at the start of LaadAsync and left set even when loading fails, so only a call with
    ''' opnieuw = True loads again.
    ''' </summary>
    Private _geladen As Boolean

    Public Sub New(diensten As Diensten, fiche As RelatieFiche, termijn As String, toonDocumenten As Action)
        _diensten = diensten
        _fiche = fiche
        ' Nothing becomes an empty string, so the digit scan in TermijnDagen always has a string
        ' to enumerate.
        _termijn = If(termijn, "")
        _toonDocumenten = toonDocumenten
        ' Placeholder content until LaadAsync replaces it with the built overview or with an error
        ' text.
        Content = Kaart.Skelet(4)
    End Sub

    ''' De inhoud zelf, op basis van de documenten en het overzicht uit de database.
    Private Function Bouw(docs As List(Of Relatiedocument), o As Relatieoverzicht, contacten As List(Of Contactpersoon)) As Control
        ' The fiche flags are widened by the figures. A relation not marked as customer but with,
        ' say, 1 200 in yearly turnover or any outstanding amount is still treated as a customer,
        ' and any purchases make it a supplier.
        Dim klant = _fiche.IsKlant OrElse o.OmzetJaar <> 0 OrElse o.Openstaand <> 0
        Dim leverancier = _fiche.IsLeverancier OrElse o.AankoopJaar <> 0

        Dim stapel = New StackPanel With {.Spacing = 0}
        stapel.Children.Add(Snelknoppen(klant, leverancier))
        ' Aandachtspunten always returns at least one entry, so this block is never empty.
        stapel.Children.Add(New Border With {.Margin = New Thickness(0, 0, 0, 10), .Child = Lijstregel.Aandacht(Aandachtspunten(docs, o))})
        stapel.Children.Add(Kerncijfers(docs, o, klant, leverancier))

        ' An Avalonia control can have only one parent. On a reload with opnieuw, the two reused
        ' placeholders still sit in the previous stack, so they are detached first; otherwise
        ' adding them here would throw.
        TryCast(_taken.Parent, Panel)?.Children.Remove(_taken)
        stapel.Children.Add(_taken)
        TryCast(_prospectie.Parent, Panel)?.Children.Remove(_prospectie)
        stapel.Children.Add(_prospectie)

        stapel.Children.Add(Projectoverzicht.Naast(
            Projectoverzicht.Kaartje("Wat loopt er", "Open offertes, orders, werkbonnen, nog te factureren en openstaande facturen. Klik om te openen.", Lopend(docs)),
            Projectoverzicht.Kaartje("Contact", "Bellen of mailen met één klik.", Contactkaart(contacten))))
        ' Keeps only month entries from the first day of the month eleven months back onward. For
        ' example, in March the window starts on the first of April of the year before, which
        ' gives twelve calendar months including the current one.
        Dim maanden = o.Maanden.Where(Function(m) m.Item1 >= New Date(Date.Today.Year, Date.Today.Month, 1).AddMonths(-11)).ToList()
        Dim omzetKaartje As Control
        If klant Then
            ' Builds the twelve month starts, oldest first, and sums every entry for each month.
            ' Months without data give 0, and several entries for the same month are added
            ' together. Item2 holds turnover.
            Dim reeks = Enumerable.Range(0, 12).Select(Function(i) New Date(Date.Today.Year, Date.Today.Month, 1).AddMonths(i - 11)).ToList()
            Dim omzet As IList(Of Double) = reeks.Select(Function(m) maanden.Where(Function(x) x.Item1 = m).Sum(Function(x) x.Item2)).ToList()
            omzetKaartje = Projectoverzicht.Kaartje("Omzet per maand", "Facturen min creditnota's, excl. btw, de laatste 12 maanden.",
                Staafgrafiek.Maak(reeks.Select(Function(m) Fmt.MaandKort(m)).ToList(),
                    New (String, String, IList(Of Double))() {("Omzet", "#81C019", omzet)}, AddressOf Fmt.EuroKort, 150, Nothing, False, Nothing))
        Else
            ' The same month series for a non-customer, but summing Item3, the purchase amounts,
            ' drawn with a different bar colour.
            Dim reeks = Enumerable.Range(0, 12).Select(Function(i) New Date(Date.Today.Year, Date.Today.Month, 1).AddMonths(i - 11)).ToList()
            Dim aankopen As IList(Of Double) = reeks.Select(Function(m) maanden.Where(Function(x) x.Item1 = m).Sum(Function(x) x.Item3)).ToList()
            omzetKaartje = Projectoverzicht.Kaartje("Aankopen per maand", "Aankoopfacturen min creditnota's, excl. btw, de laatste 12 maanden.",
                Staafgrafiek.Maak(reeks.Select(Function(m) Fmt.MaandKort(m)).ToList(),
                    New (String, String, IList(Of Double))() {("Aankopen", "#0A72C2", aankopen)}, AddressOf Fmt.EuroKort, 150, Nothing, False, Nothing))
        End If
        ' _projecten is placed here while still holding its loading text; LaadProjectenAsync fills
        ' it in later.
        stapel.Children.Add(Projectoverzicht.Naast(omzetKaartje, Projectoverzicht.Kaartje("Projecten", "Lopende en recente projecten van deze klant, met hun gezondheid. Klik om te openen.", _projecten)))
        stapel.Children.Add(Projectoverzicht.Kaartje("Laatste activiteit", "De meest recente documenten. Alles staat onder Documenten.", Laatste(docs)))

        Return New ScrollViewer With {.Content = stapel, .Padding = New Thickness(0, 0, 14, 0)}
    End Function

    ''' Snelknoppen: werk dat direct voor deze relatie vertrekt in een nieuw document.
    Private Function Snelknoppen(klant As Boolean, leverancier As Boolean) As Control
        Dim panel As New WrapPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 0, 0, 12)}
        ' Captured for the purchase-order button, which receives the relation id as a constructor
        ' argument.
        Dim vak As Integer = _fiche.Id
        ' Adds a button only when the user may modify under the given menu number; otherwise it
        ' adds nothing. The view is passed as a factory, so it is built only on click, and is
        ' handed to GaMetTerug together with the enclosing fiche view.
        Dim knop As Action(Of String, Integer, Func(Of Control), Boolean) =
            Sub(tekst, menu, maak, primair)
                If Not _diensten.Mag(menu, Toegang.Aanpassen) Then Return
                Dim b As New Button With {.Content = tekst, .Margin = New Thickness(0, 0, 8, 8)}
                b.Classes.Add(If(primair, "Primary", "Secondary"))
                AddHandler b.Click, Sub()
                                        _diensten.GaMetTerug(maak, FicheVan())
                                    End Sub
                panel.Children.Add(b)
            End Sub
        If klant Then
            ' Customer buttons, with the offer as the primary action. Each sales document is
            ' created empty and tied to this relation through Nieuw.
            knop("+  Offerte", 51, Function() Nieuw(VerkoopdocumentView.Offerte(_diensten, "")), True)
            knop("+  Leveringsbon", 34, Function() Nieuw(VerkoopdocumentView.Leveringsbon(_diensten, "")), False)
            knop("+  Werkbon", 71, Function() Nieuw(VerkoopdocumentView.Werkbon(_diensten, "")), False)
            knop("+  Factuur", 14, Function() Nieuw(VerkoopdocumentView.Factuur(_diensten, "", FactuurSoort.Factuur)), False)
        End If
        If leverancier Then
            ' The purchase order is the primary button only when the relation is not also a
            ' customer, so a relation that is both keeps the offer as its single primary action.
            knop("+  Bestelbon", 35, Function() New BestelbonView(_diensten, "", vak, ""), Not klant)
        End If
        Return panel
    End Function

    ''' <summary>
    ''' Sets the customer on a newly created sales-document view before it is shown, so the document
    ''' opens for this relation.
    ''' </summary>
    Private Function Nieuw(v As VerkoopdocumentView) As Control
        v.VoorKlant = _fiche.Id
        Return v
    End Function

    Private Function FicheVan() As Control
        ' Looks up the RelatieFicheView that hosts this panel, excluding the panel itself. The
        ' result is Nothing when the panel is not inside one.
        Return Me.FindAncestorOfType(Of RelatieFicheView)(False)
    End Function

    Private Sub Open(d As Relatiedocument)
        ' Documents that RelatieDocumentenPaneel cannot open are ignored, so clicking them does
        ' nothing.
        If RelatieDocumentenPaneel.KanOpenen(d) Then _diensten.GaMetTerug(Function() RelatieDocumentenPaneel.Maak(_diensten, d), FicheVan())
    End Sub

    Private Function TermijnDagen() As Integer
        Dim dagen As Integer
        ' Skips to the first digit and reads the run of digits after it: "30 dagen einde maand"
        ' gives 30 and "binnen 14 dagen" gives 14. A term without digits, or a number too large
        ' for Integer, gives 0, which callers treat as unknown.
        If Not Integer.TryParse(New String(_termijn.SkipWhile(Function(c) Not Char.IsDigit(c)).TakeWhile(AddressOf Char.IsDigit).ToArray()), dagen) Then Return 0
        Return dagen
    End Function

    ''' De punten die aandacht vragen, als korte, klikbare lijnen. Lege lijst als alles in orde is.
    Private Function Aandachtspunten(docs As List(Of Relatiedocument), o As Relatieoverzicht) As List(Of (String, String, Action))
        Dim punten As New List(Of (String, String, Action))
        ' Points that carry this action open the documents view; points with Nothing as action are
        ' shown without a click target.
        Dim naarDocumenten = _toonDocumenten

        If _fiche.Geblokkeerd Then
            ' Each point is a tuple of text, colour name and action, and the whole list is passed
            ' to Lijstregel.Aandacht.
            punten.Add(("Geblokkeerd in TALTENIX", "rood", Nothing))
        End If

        Dim vervallen = docs.Where(Function(d) d.Soort = "Factuur" AndAlso d.Toestand = "Vervallen").ToList()
        If vervallen.Count > 0 Then
            ' Undated overdue invoices count as dated today, so an undated invoice only decides
            ' the oldest date when no dated invoice is older.
            Dim oudste = vervallen.Min(Function(d) d.Datum.GetValueOrDefault(Date.Today))
            Dim bedrag = Fmt.Euro(vervallen.Sum(Function(d) d.Open))
            punten.Add((If(vervallen.Count = 1, VertaalFuncties.VtF($"{bedrag} vervallen ({vervallen.Count} factuur, oudste van {Fmt.Datum(oudste)})"), VertaalFuncties.VtF($"{bedrag} vervallen ({vervallen.Count} facturen, oudste van {Fmt.Datum(oudste)})")), "rood", naarDocumenten))
        End If

        Dim teFactureren = docs.Where(Function(d) d.Toestand = "Nog te factureren").ToList()
        If teFactureren.Count > 0 Then
            ' Counts bons dated more than 30 days back; undated bons never count as old. Any old
            ' bon turns the point from green to orange. For example, 3 bons of which one is 40
            ' days old adds ", 1 ouder dan 30 dagen" and shows orange.
            Dim oud = teFactureren.Where(Function(d) d.Datum.HasValue AndAlso d.Datum.Value < Date.Today.AddDays(-30)).Count()
            Dim bedrag = Fmt.Euro(teFactureren.Sum(Function(d) d.Open))
            punten.Add((If(teFactureren.Count = 1, VertaalFuncties.VtF($"{bedrag} nog te factureren ({teFactureren.Count} bon"), VertaalFuncties.VtF($"{bedrag} nog te factureren ({teFactureren.Count} bonnen")) &
                        If(oud > 0, VertaalFuncties.VtF($", {oud} ouder dan 30 dagen"), "") & ")", If(oud > 0, "oranje", "groen"), naarDocumenten))
        End If

        ' Selects offers still running that are between 30 days and 6 months old. Younger ones are
        ' not yet a concern, older ones are left out as stale, and undated ones are skipped.
        Dim wachtend = docs.Where(Function(d)
                                      If d.Soort <> "Offerte" AndAlso d.Soort <> "Verkoopofferte" Then Return False
                                      If d.Toestand <> "Lopend" Then Return False
                                      If d.Datum Is Nothing Then Return False
                                      Return d.Datum.Value < Date.Today.AddDays(-30) AndAlso d.Datum.Value >= Date.Today.AddMonths(-6)
                                  End Function).ToList()
        If wachtend.Count > 0 Then
            punten.Add((If(wachtend.Count = 1, VertaalFuncties.VtF($"{wachtend.Count} offerte wacht al meer dan 30 dagen op antwoord"), VertaalFuncties.VtF($"{wachtend.Count} offertes wachten al meer dan 30 dagen op antwoord")), "oranje", naarDocumenten))
        End If

        Dim dagen = TermijnDagen()
        ' Warns only when there is a known average, at least 3 paid invoices and a term that
        ' yields days, and only when the average exceeds the term by more than 15 days. With a
        ' term of 30, an average of 46 days warns while 45 does not.
        If o.DagenTotBetaling IsNot Nothing AndAlso o.BetaaldeFacturen >= 3 AndAlso dagen > 0 AndAlso o.DagenTotBetaling.Value > dagen + 15 Then
            punten.Add((VertaalFuncties.VtF($"Betaalt gemiddeld na {o.DagenTotBetaling.Value:0} dagen (termijn {dagen})"), "oranje", Nothing))
        End If

        ' Guarantees a non-empty list by adding one green all-clear line when no other point
        ' applied.
        If punten.Count = 0 Then punten.Add(("Niets dat aandacht vraagt", "groen", Nothing))
        Return punten
    End Function

    ''' De kerncijfers: omzet, bedrag openstaand en het betaalgedrag bij een klant, de te ontvangen aankopen bij een leverancier, en de nog in werking zijnde werken
    Private Function Kerncijfers(docs As List(Of Relatiedocument), o As Relatieoverzicht, klant As Boolean, leverancier As Boolean) As Control
        ' Cards are added in order into a four-column grid. A customer gets four cards when
        ' payments are tracked and three when they are not.
        Dim kpis As New UniformGrid With {.Columns = 4, .Margin = New Thickness(0, 0, -12, 4)}
        If klant Then
            ' The change against the year before is a share of last year's figure: 110 000 against
            ' 100 000 gives "▲ 10 %" with P0 formatting. When last year's turnover is zero or
            ' negative, no ratio is computed, which also avoids dividing by zero.
            Dim vergelijk = If(o.OmzetVorigJaar > 0,
                VertaalFuncties.VtF($"{If(o.OmzetJaar >= o.OmzetVorigJaar, "▲", "▼")} {Math.Abs(o.OmzetJaar - o.OmzetVorigJaar) / o.OmzetVorigJaar:P0} t.o.v. het jaar ervoor"),
                "geen omzet het jaar ervoor")
            kpis.Children.Add(Kaart.KpiCard("Omzet laatste 12 maanden", Fmt.Euro(o.OmzetJaar), vergelijk, "Facturen min creditnota's, excl. btw.", "#5F6773", "#81C019"))
            ' When customer payments are not tracked here, the outstanding and payment-behaviour
            ' cards are replaced by one card saying so, because those figures cannot be computed.
            If o.BetalingKlantenBijgehouden Then
                ' The outstanding card switches to its alarm colours only when something is
                ' overdue (Vervallen > 0).
                kpis.Children.Add(Kaart.KpiCard("Openstaand", Fmt.Euro(o.Openstaand), If(o.Vervallen <> 0, VertaalFuncties.VtF($"waarvan {Fmt.Euro(o.Vervallen)} vervallen"), "niets vervallen"),
                                            "Wat de klant nog moet betalen (incl. btw).", If(o.Vervallen > 0, "#C53030", "#5F6773"), If(o.Vervallen > 0, "#D64545", "#E3A21A")))
                Dim dagen = TermijnDagen()
                kpis.Children.Add(Kaart.KpiCard("Betaalt na", If(o.DagenTotBetaling Is Nothing, "—", VertaalFuncties.VtF($"{o.DagenTotBetaling.Value:0} dagen")),
                                            If(o.BetaaldeFacturen <= 0, "nog geen betalingen het voorbije jaar",
                                               If(o.BetaaldeFacturen = 1, VertaalFuncties.VtF($"gemiddeld over {o.BetaaldeFacturen} factuur"), VertaalFuncties.VtF($"gemiddeld over {o.BetaaldeFacturen} facturen")) &
                                               If(_termijn <> "", VertaalFuncties.VtF($" · termijn {_termijn}"), "")),
                                            "Van factuurdatum tot laatste betaling, voor facturen die het voorbije jaar betaald werden.",
                                            "#5F6773", If(o.DagenTotBetaling Is Nothing OrElse dagen <= 0, "#81C019",
                                                          If(o.DagenTotBetaling.Value > dagen + 15, "#E3A21A", "#81C019"))))
            Else
                kpis.Children.Add(Kaart.KpiCard("Betalingen", "Elders",
                                            "opgevolgd in de boekhouding, niet in TALTENIX",
                                             "In TALTENIX staan de meeste oude facturen niet op betaald: openstaand en betaalgedrag zijn dan niet te berekenen.", "#5F6773", "#B8C0CA"))
            End If
            ' Running work counts open work orders and customer orders from the documents, plus
            ' the number of running offers from the overview. For example, 2 open bons and 3
            ' offers show 5.
            Dim lopend = docs.Where(Function(d) d.Toestand = "Open" AndAlso (d.Soort = "Werkbon" OrElse d.Soort = "Klantbestelling")).ToList()
            kpis.Children.Add(Kaart.KpiCard("Lopend werk", $"{lopend.Count + o.LopendeOffertesAantal}",
                                        VertaalFuncties.VtF($"{lopend.Count} open orders en werkbonnen · {o.LopendeOffertesAantal} offertes ({Fmt.EuroKort(o.LopendeOffertes)})"),
                                        "Open werkbonnen en klantbestellingen, en offertes van de laatste 6 maanden waarop nog geen antwoord is.", "#5F6773", "#0A72C2"))
        End If
        ' Supplier cards appear for a pure supplier, or for a customer that also had purchases in
        ' the last 12 months; a customer only flagged as supplier, with no purchases, gets none.
        ' For a relation that is both, the supplier cards go into a separate grid under the
        ' customer grid, so the two rows stay apart.
        If leverancier AndAlso (Not klant OrElse o.AankoopJaar <> 0) Then
            If klant Then
                Dim aankopen As New UniformGrid With {.Columns = 4, .Margin = New Thickness(0, 0, -12, 4)}
                VulLeverancier(aankopen, o)
                Dim stapel As New StackPanel
                stapel.Children.Add(kpis)
                stapel.Children.Add(aankopen)
                Return stapel
            End If
            ' For a pure supplier, the supplier cards fill the otherwise empty customer grid.
            VulLeverancier(kpis, o)
        End If
        Return kpis
    End Function

    ''' <summary>
    ''' Adds the purchases and to-receive cards, and adds the to-pay card only when supplier
    ''' payments are tracked.
    ''' </summary>
    Private Shared Sub VulLeverancier(kpis As UniformGrid, o As Relatieoverzicht)
        kpis.Children.Add(Kaart.KpiCard("Aankopen laatste 12 maanden", Fmt.Euro(o.AankoopJaar), "aankoopfacturen min creditnota's", "Excl. btw.", "#5F6773", "#0A72C2"))
        kpis.Children.Add(Kaart.KpiCard("Nog te ontvangen", Fmt.Euro(o.NogTeOntvangen), "open bestelbonnen bij deze leverancier", "Excl. btw.", "#5F6773", "#E3A21A"))
        If o.BetalingLeveranciersBijgehouden Then
            kpis.Children.Add(Kaart.KpiCard("Te betalen", Fmt.Euro(o.TeBetalen), "aankoopfacturen nog niet betaald", "Incl. btw.", "#5F6773", "#D64545"))
        End If
    End Sub

    ''' <summary>
    ''' Sort key for the running-documents list. Overdue comes first, then to invoice, then open
    ''' invoices and credit notes before other open documents, then running and to-receive items.
    ''' The value 9 marks states that are not shown at all.
    ''' </summary>
    Private Shared Function Rang(d As Relatiedocument) As Integer
        Select Case d.Toestand
            Case "Vervallen" : Return 0
            Case "Nog te factureren" : Return 1
            Case "Open" : Return If(d.Soort = "Factuur" OrElse d.Soort = "Creditnota", 2, 3)
            Case "Lopend" : Return 4
            Case "Nog te ontvangen" : Return 5
            Case Else : Return 9
        End Select
    End Function

    Private Function Lopend(docs As List(Of Relatiedocument)) As Control
        Dim teTonen = docs.Where(Function(d)
                                 If d.Soort = "Project" OrElse Rang(d) >= 9 Then Return False
                                 ' Offers older than 6 months are dropped as stale; an offer
                                 ' without a date is kept.
                                 If (d.Soort = "Offerte" OrElse d.Soort = "Verkoopofferte") AndAlso d.Datum.HasValue Then Return d.Datum.Value >= Date.Today.AddMonths(-6)
                                 Return True
                             End Function).OrderBy(AddressOf Rang).ThenByDescending(Function(d) d.Datum).ToList()
        Dim stapel = New StackPanel With {.Spacing = 0}
        If teTonen.Count = 0 Then
            stapel.Children.Add(Kaart.Leeg("Niets open: geen lopende offertes, orders, werkbonnen of openstaande facturen.", "dossier"))
            Return stapel
        End If
        ' Shows at most 10 rows. With more, for example 14, a button reads "Nog 4 — alles onder
        ' Documenten" and opens the documents view.
        For Each d In teTonen.Take(10)
            stapel.Children.Add(Regel(d))
        Next
        If teTonen.Count > 10 Then stapel.Children.Add(MeerKnop(VertaalFuncties.VtF($"Nog {teTonen.Count - 10} — alles onder Documenten")))
        Return stapel
    End Function

    Private Function Laatste(docs As List(Of Relatiedocument)) As Control
        Dim stapel = New StackPanel With {.Spacing = 0}
        ' Takes the first 8 non-project documents in the order DocumentenAsync returned them. No
        ' sorting happens here, so what counts as most recent depends on that order.
        Dim teTonen = docs.Where(Function(d) d.Soort <> "Project").Take(8).ToList()
        If teTonen.Count = 0 Then
            stapel.Children.Add(Kaart.Leeg("Nog geen documenten.", "dossier"))
        Else
            For Each d In teTonen
                stapel.Children.Add(Regel(d))
            Next
            stapel.Children.Add(MeerKnop("Alle documenten"))
        End If
        Return stapel
    End Function

    ''' Het document zelf als één klikbare lijn
    Private Function Regel(d As Relatiedocument) As Control
        ' Joins date, description and project id with dots, leaving out blank parts and any part
        ' that is just "—".
        Dim subtitel = String.Join("  ·  ", {Fmt.Datum(d.Datum), d.Omschrijving, d.ProjectId}.Where(Function(x) Not String.IsNullOrWhiteSpace(x) AndAlso x <> "—"))
        ' Shows the open amount only for a partly open document: an amount of 1 000 with 400 open
        ' gives "400 open". A document with nothing open, or fully open, shows its full amount.
        Dim tweede = If(d.Open <> 0 AndAlso d.Open <> d.Bedrag, VertaalFuncties.VtF($"{Fmt.Euro(d.Open)} open"), Fmt.Euro(d.Bedrag))
        ' Documents that cannot be opened get no click action.
        Return Lijstregel.Maak(Lijstregel.IcoonVan(d.Soort), $"{VertaalFuncties.Vt(d.Soort)} {d.Nummer}", subtitel, d.Toestand, tweede, If(RelatieDocumentenPaneel.KanOpenen(d), Sub() Open(d), Nothing))
    End Function

    Private Function MeerKnop(tekst As String) As Control
        ' Translates the text and appends an arrow. Clicking switches to the documents view only
        ' if a callback was given.
        Dim knop As New Button With {.Content = VertaalFuncties.Vt(tekst) & "  →", .HorizontalAlignment = HorizontalAlignment.Left, .Margin = New Thickness(0, 6, 0, 0)}
        knop.Classes.Add("Ghost")
        AddHandler knop.Click, Sub(s, e) _toonDocumenten?.Invoke()
        Return knop
    End Function

    ''' De contactgegevens van de relatie zelf, mét de contactpersonen
    Private Function Contactkaart(contacten As List(Of Contactpersoon)) As Control
        Dim stapel As New StackPanel With {.Spacing = 6}
        ' Joins the street and "postcode city" with a comma and drops blank parts. With no street,
        ' the result is just postcode and city; with nothing at all, no address, distance or map
        ' buttons appear.
        Dim adres = String.Join(", ", {_fiche.Straat, $"{_fiche.Postcode} {_fiche.Gemeente}".Trim()}.Where(Function(x) x <> ""))
        If adres <> "" Then
            stapel.Children.Add(Kaart.Regel("Adres", adres, Nothing))
            ' Distance is shown only when known and above 0, with at most one decimal.
            If _fiche.Afstand.GetValueOrDefault() > 0 Then stapel.Children.Add(Kaart.Regel("Afstand", VertaalFuncties.VtF($"{_fiche.Afstand.Value:0.#} km vanaf je bedrijf"), Nothing))
            If _diensten IsNot Nothing Then
                Dim knoppen = Kaartlinks.Knoppen(_diensten, Function() Kaartlinks.Adresregel(_fiche.Straat, _fiche.Postcode, _fiche.Gemeente, ""))
                knoppen.HorizontalAlignment = HorizontalAlignment.Right
                stapel.Children.Add(knoppen)
            End If
        End If
        ' Adds a label-and-link row only when the value is not blank, so a missing phone number or
        ' e-mail leaves no row.
        Dim contact = Sub(label As String, icoon As String, tekst As String, uri As String)
                          If Not String.IsNullOrWhiteSpace(tekst) Then
                              Dim rij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,*")}
                              rij.Children.Add(New TextBlock With {.Text = label, .FontSize = 12.5, .Foreground = Thema.Borstel("#5F6773"), .VerticalAlignment = VerticalAlignment.Center})
                              Dim knop = ContactLinks.Knop(icoon, tekst, uri)
                              knop.HorizontalAlignment = HorizontalAlignment.Right
                              Grid.SetColumn(knop, 1)
                              rij.Children.Add(knop)
                              stapel.Children.Add(rij)
                          End If
                      End Sub
        ' Phone numbers go through ContactLinks.Telnr before becoming tel: links, while the
        ' visible text stays as entered.
        contact("Telefoon", "telefoon", _fiche.Telefoon1, "tel:" & ContactLinks.Telnr(_fiche.Telefoon1))
        contact("Tweede telefoon", "telefoon", _fiche.Telefoon2, "tel:" & ContactLinks.Telnr(_fiche.Telefoon2))
        contact("Gsm", "gsm", _fiche.Gsm, "tel:" & ContactLinks.Telnr(_fiche.Gsm))
        contact("E-mail", "mail", _fiche.Email, "mailto:" & _fiche.Email)
        If _fiche.Website <> "" Then contact("Website", "web", _fiche.Website, If(_fiche.Website.StartsWith("http"), _fiche.Website, "https://" & _fiche.Website))
        If _fiche.Btw <> "" Then stapel.Children.Add(Kaart.Regel("Btw-nummer", _fiche.Btw, Nothing))
        If _termijn <> "" Then stapel.Children.Add(Kaart.Regel("Betalingstermijn", _termijn, Nothing))

        ' Lists at most 4 contact persons, each with a button per non-blank channel. For example,
        ' 6 contacts add the note "en nog 2 onder Contactpersonen".
        If contacten.Count > 0 Then
            Dim kop = Kaart.CreateTextBlock("Contactpersonen", "FieldLabel")
            kop.Margin = New Thickness(0, 10, 0, 0)
            stapel.Children.Add(kop)
            For Each c In contacten.Take(4)
                Dim blok As New StackPanel With {.Spacing = 0}
                blok.Children.Add(New TextBlock With {.Text = c.Naam & If(c.Functie <> "", "  ·  " & c.Functie, ""), .FontWeight = FontWeight.SemiBold, .FontSize = 12.5})
                Dim kanalen As New WrapPanel With {.Margin = New Thickness(0, 4, 0, 0)}
                For Each kanaal In New (String, String, String)() {("gsm", c.Gsm, "tel:" & ContactLinks.Telnr(c.Gsm)),
                                                                   ("telefoon", c.TelefoonWerk, "tel:" & ContactLinks.Telnr(c.TelefoonWerk)),
                                                                   ("mail", c.Email, "mailto:" & c.Email)}
                    If Not String.IsNullOrWhiteSpace(kanaal.Item2) Then
                        Dim knop = ContactLinks.Knop(kanaal.Item1, kanaal.Item2, kanaal.Item3)
                        knop.Margin = New Thickness(0, 0, 6, 6)
                        kanalen.Children.Add(knop)
                    End If
                Next
                blok.Children.Add(kanalen)
                stapel.Children.Add(blok)
            Next
            If contacten.Count > 4 Then stapel.Children.Add(Kaart.CreateTextBlock(VertaalFuncties.VtF($"en nog {contacten.Count - 4} onder Contactpersonen"), "Muted"))
        End If
        Return stapel
    End Function

    ''' De — eventuele — kaart van de lopende en recente projecten
    Private Async Function LaadProjectenAsync() As Task
        ' Without view rights under this menu number, the card shows a notice instead of loading.
        If Not _diensten.Mag(38, Toegang.Bekijken) Then
            _projecten.Content = Kaart.CreateTextBlock("Je hebt geen toegang tot de projecten.", "Muted")
            Return
        End If
        Try
            ' RecentAsync gives all projects (a list loaded at most 10 minutes ago is reused);
            ' this customer's are picked from it.
            Dim projecten = Await _diensten.Projecten.RecentAsync(10)
            Dim lijst As New StackPanel
            ' Keeps only this relation's projects that are running or recent. Running ones come
            ' first, because True sorts after False and the sort is descending; within each group,
            ' the lowest expected margin comes first.
            Dim lopend = projecten.Where(Function(p) p.KlantId = _fiche.Id AndAlso (p.IsLopend OrElse p.IsRecent)).OrderByDescending(Function(p) p.IsLopend).ThenBy(Function(p) p.VerwachteMarge).ToList()
            If lopend.Count = 0 Then
                lijst.Children.Add(Kaart.Leeg("Geen lopende of recente projecten.", "project"))
            Else
                For Each p In lopend.Take(8)
                    ' Copied on each iteration, so each click handler opens its own project.
                    Dim projectId = p.Id
                    ' A remainder of 0.5 or less is treated as nothing to invoice and is not
                    ' mentioned.
                    Dim tekst = String.Join("  ·  ", {p.Status, If(p.Projectleider <> "", p.Projectleider, ""), If(p.NogTeFactureren > 0.5, VertaalFuncties.VtF($"nog te factureren {Fmt.EuroKort(p.NogTeFactureren)}"), "")}.Where(Function(x) x <> ""))
                    ' When cost prices are hidden, the health label is left empty and the sale
                    ' amount replaces the margin percentage.
                    Dim verborgen = _diensten.KostprijzenVerborgen
                    lijst.Children.Add(Lijstregel.Maak("project", $"{p.Id}  ·  {p.Omschrijving}", tekst, If(verborgen, "", p.Gezondheid),
                        If(p.MargePct IsNot Nothing AndAlso Not verborgen, VertaalFuncties.VtF($"{Fmt.Pct(p.MargePct, 0)} marge"), Fmt.EuroKort(p.Verkoop)),
                        Sub() _diensten.GaMetTerug(Function() New ProjectFicheView(_diensten, projectId, Nothing), FicheVan())))
                Next
            End If
            _projecten.Content = lijst
        Catch ex As Exception
            ' A failure here affects only this card; the rest of the overview stays as built.
            _projecten.Content = Kaart.CreateTextBlock(VertaalFuncties.Vt("Projecten laden lukte niet: ") & ex.Message, "Muted")
        End Try
    End Function

    ''' De prospectienota's uit de KBO-module, als een kaartje bij het overzicht
    Private Async Function LaadProspectieAsync() As Task
        ' Loads nothing for a relation without an id, or when the KBO module is inactive; the card
        ' then stays hidden.
        If Not _diensten.KboActief OrElse (_fiche.Id = 0) Then Return
        Dim onderneming As KboOnderneming
        Dim contacten As List(Of KboContact)
        Try
            ' Any exception, or no matching company, ends quietly with the card still hidden.
            onderneming = Await _diensten.Kbo.ProspectVanRelatieAsync(_fiche.Id, _fiche.Btw)
            If onderneming Is Nothing Then Return
            contacten = Await _diensten.Kbo.ContactenAsync(onderneming.Id)
        Catch
            Return
        End Try
        Dim lijst As New StackPanel
        ' The header combines status, follow-up date and the person following up; each optional
        ' part is added only when present.
        Dim kop = Kaart.CreateTextBlock(VertaalFuncties.VtF($"Status: {VertaalFuncties.Vt(onderneming.Status)}") &
                          If(onderneming.OpvolgenOp.HasValue, VertaalFuncties.VtF($" · opvolgen op {onderneming.OpvolgenOp.Value:dd/MM/yyyy}"), "") &
                          If(onderneming.Wie <> "", VertaalFuncties.VtF($" · opgevolgd door {onderneming.Wie}"), ""), "Muted")
        kop.Margin = New Thickness(0, 0, 0, 6)
        lijst.Children.Add(kop)
        If contacten.Count = 0 Then
            lijst.Children.Add(Kaart.Leeg("Nog geen gesprekken genoteerd.", "telefoon"))
        Else
            For Each c In contacten.Take(10)
                ' Chooses the icon by channel: mail for e-mail, calendar for a visit, and
                ' telephone for everything else.
                Dim soortIcoon = If(c.Kanaal = "E-mail", "mail", If(c.Kanaal = "Bezoek", "kalender", "telefoon"))
                Dim details = String.Join("  ·  ", {c.Wie, VertaalFuncties.Vt(c.Kanaal), If(c.TerugbellenOp.HasValue, VertaalFuncties.VtF($"terugbellen {c.TerugbellenOp.Value:dd/MM}"), "")}.Where(Function(x) x <> ""))
                ' The title is the translated outcome, followed by the note after a colon when
                ' there is one. The timestamp uses the current culture.
                lijst.Children.Add(Lijstregel.Maak(soortIcoon, VertaalFuncties.Vt(c.Uitkomst) & If(c.Notitie <> "", ": " & c.Notitie, ""), details, "", c.Datum.ToString("dd/MM/yyyy HH:mm", CultureInfo.CurrentCulture), Nothing))
            Next
            ' Shows at most 10 contacts and counts the rest underneath.
            If contacten.Count > 10 Then lijst.Children.Add(Kaart.CreateTextBlock(VertaalFuncties.VtF($"En nog {contacten.Count - 10} oudere contacten."), "Muted"))
        End If
        Dim kaartje = Projectoverzicht.Kaartje("Prospectie (KBO)", "De gesprekken uit Relaties › Prospectie (KBO): wie, wanneer, de uitkomst en wanneer opvolgen.", lijst)
        kaartje.Margin = New Thickness(0, 0, 0, 12)
        _prospectie.Content = kaartje
        _prospectie.IsVisible = True
    End Function

    ''' De lopende HubSpot-taken voor deze klant, als een kaartje bij het overzicht
    Private Async Function LaadTakenAsync() As Task
        ' Skipped when there is no HubSpot service or relation id. Errors and a Nothing result
        ' likewise leave the card hidden.
        If _diensten.Hubspot Is Nothing OrElse _fiche.Id = 0 Then Return
        Dim overzicht As HubspotTaken
        Try
            overzicht = Await _diensten.Hubspot.TakenAsync(_fiche.Id, _fiche.Btw)
        Catch
            Return
        End Try
        If overzicht Is Nothing Then Return
        Dim lijst As New StackPanel
        ' A message from the service takes precedence over the task list, so the card shows only
        ' that message even when tasks were returned.
        If overzicht.Melding <> "" Then
            lijst.Children.Add(Kaart.CreateTextBlock(overzicht.Melding, "Muted"))
        ElseIf overzicht.Taken.Count = 0 Then
            lijst.Children.Add(Kaart.Leeg("Geen open taken voor deze klant in HubSpot.", "kalender"))
        Else
            For Each t In overzicht.Taken.Take(10)
                Dim soortIcoon = If(t.Soort = "Bellen", "telefoon", If(t.Soort = "Mailen", "mail", "kalender"))
                Dim details = String.Join("  ·  ", {VertaalFuncties.Vt(t.Soort), t.Eigenaar, If(t.Prioriteit <> "", VertaalFuncties.Vt("prioriteit ") & t.Prioriteit.ToLowerInvariant(), ""), t.Inhoud}.Where(Function(x) x <> ""))
                ' The due date is shown as a short weekday plus day/month, in the culture from
                ' UrenTaal.Datumcultuur; tasks without a due date read "geen datum".
                Dim wanneer = If(t.Vervaldag Is Nothing, VertaalFuncties.Vt("geen datum"), t.Vervaldag.Value.ToString("ddd dd/MM", UrenTaal.Datumcultuur()))
                Dim url = overzicht.BedrijfUrl
                ' Every task links to the same company page, and an empty URL gives the line no
                ' action. The typed Nothing gives the If operator a delegate type, so the lambda
                ' can be its other branch.
                lijst.Children.Add(Lijstregel.Maak(soortIcoon, If(t.Onderwerp <> "", t.Onderwerp, VertaalFuncties.Vt("(zonder onderwerp)")), details, If(t.IsTeLaat, "Te laat", ""), wanneer, If(url = "", CType(Nothing, Action), Sub() ContactLinks.Open(url))))
            Next
            If overzicht.Taken.Count > 10 Then lijst.Children.Add(Kaart.CreateTextBlock(VertaalFuncties.VtF($"En nog {overzicht.Taken.Count - 10} open taken in HubSpot."), "Muted"))
        End If
        ' Counts late tasks over the whole list, not only the 10 shown, so the header reflects
        ' every returned task.
        Dim teLaat = overzicht.Taken.Where(Function(x) x.IsTeLaat).Count()
        Dim kaartje = Projectoverzicht.Kaartje(VertaalFuncties.Vt("Open taken (HubSpot)") & If(overzicht.Taken.Count > 0, $" · {overzicht.Taken.Count}" & If(teLaat > 0, VertaalFuncties.VtF($", {teLaat} te laat"), ""), ""),
                                               "Wat er nog moet gebeuren voor deze klant (bellen, mailen, to-do's), oudste vervaldag eerst. Klik opent het bedrijf in HubSpot.",
                                               lijst)
        kaartje.Margin = New Thickness(0, 0, 0, 12)
        _taken.Content = kaartje
        _taken.IsVisible = True
    End Function

    ''' Het hele overzicht opnieuw laden; meteen na aanmaken zonder opnieuw openen te verversen
    Public Async Function LaadAsync(Optional opnieuw As Boolean = False) As Task
        ' Loads once. Later calls return at once unless opnieuw asks for a refresh, for example
        ' right after something was created.
        If _geladen AndAlso Not opnieuw Then Return
        _geladen = True
        Try
            ' Both requests start before either is awaited, so they run concurrently, and Bouw
            ' waits for both results.
            Dim docsTaak = _diensten.Relatiedocumenten.DocumentenAsync(_fiche.Id)
            Dim contactenTaak = _diensten.RelatieDetails.ContactpersonenAsync(_fiche.Id)
            Await Task.WhenAll(docsTaak, contactenTaak)
            ' Item1 is the document list and Item2 the summary figures, which drive the
            ' customer/supplier choice and the cards.
            Content = Bouw(docsTaak.Result.Item1, docsTaak.Result.Item2, contactenTaak.Result)
            ' The three extra cards load concurrently after the main layout is in place. Each one
            ' catches errors from its own service calls, so a single failing card does not replace
            ' the overview.
            Await Task.WhenAll(LaadProjectenAsync(), LaadTakenAsync(), LaadProspectieAsync())
        Catch ex As Exception
            ' Any failure while fetching or building the main content replaces the whole panel
            ' with the error message.
            Content = Kaart.CreateTextBlock(VertaalFuncties.Vt("Overzicht laden lukte niet: ") & ex.Message, "Muted")
        End Try
    End Function

End Class
