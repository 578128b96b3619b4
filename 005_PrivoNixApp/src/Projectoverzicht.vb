' Builds the projects dashboard page as an Avalonia control tree from precomputed project
' summaries and monthly totals. Maak splits the summaries into a recently active set and a running
' set, derives KPI totals and per-status counts, and stacks these into one StackPanel: KPI cards,
' two ring charts, two ranked lists, a twelve-month line chart and a per-leader bar list. When
' cost must stay hidden, it hands off to ZonderKost, which builds a reduced page without margins,
' cost or trend. No click navigates here itself: each calls the caller's toon, toonFilter or open
' delegate with a filter constant or a project id. Kort, Projectlijst, Klik, Kaartje and Naast are
' the building blocks the pages are assembled from.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Media
Imports PrivoNix.Projecten

Public Module Projectoverzicht

    ''' <summary>
    ''' De projectenpagina: kpi's, de projecten met de laagste marge, twee
    ''' kaartjes met verdeling, een lijngrafiek voor de trend, en een
    ''' vergelijking per projectleider.
    ''' </summary>
    Public Function Maak(alle As List(Of ProjectKort), maanden As List(Of ProjectMaand),
                         inst As ProjectInstellingen,
                         toon As Overzichtschermen.ToonLijst, toonFilter As Overzichtschermen.ToonFilter,
                         open As Action(Of String),
                         Optional geenKost As Boolean = False) As Control

        ' ── een gebruiker zonder kostprijzen: alleen omzet, geen marges, geen
        '    kost en geen trend. Aparte weergave, hieronder: ───────────────────
        If geenKost Then Return ZonderKost(alle, toon, toonFilter, open)

        ' ── de lopende projecten: recent actief op een buitenproject ───────
        Dim recent As List(Of ProjectKort) =
            alle.Where(Function(x) x.IsRecent).ToList()
        ' There are two different sets. recent (IsRecent) feeds every sum, ring and ranking below,
        ' while lopend only drives the first card's count and omzet. The first card can therefore
        ' cover other projects than the rest of the page.
        Dim lopend As List(Of ProjectKort) =
            alle.Where(Function(p) p.IsLopend).ToList()

        ' De pagina: de kpi's, de gezondheid en facturatie, de projectlijsten,
        ' de trend en de projectleiders.
        Dim pagina As New StackPanel()

        ' De kpi's: de lopende projecten, verwachte marge (hoever komt de
        ' verwachte omzet boven de verwachte eindkost uit, over de actieve
        ' projecten), het nog te factureren deel en het onderhanden werk (de
        ' geboekte kost die nog niet gefactureerd is).
        Dim omzet As Double = recent.Sum(Function(x) x.Verkoop)
        Dim marge As Double = recent.Sum(Function(x) x.VerwachteMarge)
        ' The margin percent is taken over the recent set as a whole, not averaged per project:
        ' with omzet 200,000 and marge 30,000 it is 15. Zero omzet yields 0 instead of a division
        ' by zero.
        Dim margePct As Double = If(omzet <> 0, marge / omzet * 100, 0.0)
        ' Each project is clamped at zero before summing. A project billed beyond its expected
        ' revenue (say −5,000) therefore adds nothing, rather than cancelling out another
        ' project's 5,000 still to bill.
        Dim nogTeFact As Double = recent.Sum(Function(x) Math.Max(0.0, x.NogTeFactureren))
        ' These are projects with a non-empty billing status other than "In orde". Only the count
        ' is used, for the third card's subtitle and its title color.
        Dim onderhanden As List(Of ProjectKort) =
            recent.Where(Function(x) x.Facturatie <> "" AndAlso x.Facturatie <> "In orde").ToList()
        ' The same per-project clamp at zero as nogTeFact, so over-billed projects do not lower
        ' the total.
        Dim onderhandenBedrag As Double = recent.Sum(Function(x) Math.Max(0.0, x.OnderhandenWerk))
        ' Four columns put the four cards in one row of equal-width cells.
        Dim kpis As New UniformGrid With {.Columns = 4, .Margin = New Thickness(0, 0, -12, 4)}
        kpis.Children.Add(Klik(Kaart.KpiCard("Lopende projecten", lopend.Count.ToString,
                                   VtF($"{Fmt.Euro(lopend.Sum(Function(x) x.Verkoop))} verwachte omzet"),
                                   "Actieve externe projecten waarop de laatste 6 maanden nog uren of kosten geboekt werden. " &
                       "Klik voor de lijst.",
                                   "#5F6773", "#0A72C2"),
                               Sub() toon.Invoke(ProjectenView.FilterLopend, ""),
                               "Toon de lopende projecten"))
        ' There are three bands: below zero, from zero up to inst.MargeDoel, and at or above the
        ' target. With a target of 20, a 15 % margin lands in the middle band and 25 % in the top
        ' one.
        Dim margeKleur As String = If(margePct < 0, "#D64545",
                                 If(margePct < inst.MargeDoel, "#E3A21A", "#81C019"))
        ' The title color only tests the target, not the sign, so a negative margin gets the same
        ' title color as one merely under target.
        kpis.Children.Add(Klik(Kaart.KpiCard("Verwachte marge", Fmt.Pct(margePct, 1),
                                   VtF($"{Fmt.Euro(marge)} op {Fmt.Euro(omzet)} omzet (actieve projecten, 2 jaar)"),
                                   VtF($"Verwachte omzet min verwachte eindkost, over de actieve projecten met activiteit in de laatste 2 jaar. De eindkost = geboekt + besteld + wat er volgens het budget nog te maken is. Doel: {inst.MargeDoel:0} %. Klik voor de projecten die aandacht vragen."),
                                   If(margePct < inst.MargeDoel, "#C53030", "#5F6773"), margeKleur),
                               Sub() toon.Invoke(ProjectenView.FilterAandacht, ""),
                               "Toon de projecten die aandacht vragen"))
        kpis.Children.Add(Klik(Kaart.KpiCard("Nog te factureren", Fmt.Euro(nogTeFact),
                                   VtF($"{onderhanden.Count} projecten waar de facturatie aandacht vraagt"),
                                   "Verwachte omzet min wat gefactureerd is, over de actieve projecten. " &
                       "Klik voor de projecten waar de facturatie achterloopt " &
                       "of een staat of eindfactuur ontbreekt.",
                                   If(onderhanden.Count > 0, "#C53030", "#5F6773"), "#E3A21A"),
                               Sub() toon.Invoke(ProjectenView.FilterFacturatie, ""),
                               "Toon de facturatie die aandacht vraagt"))
        ' This card is not wrapped in Klik, so it gets no hand cursor, no click tooltip and no
        ' press handler.
        kpis.Children.Add(Kaart.KpiCard("Onderhanden werk", Fmt.Euro(onderhandenBedrag),
                               "geboekte kost die nog niet gefactureerd is",
                               "Werk in uitvoering: per project de werkelijke kost min wat gefactureerd is, " &
                               "zolang het project niet volledig gefactureerd is.",
                               "#5F6773", "#B8C0CA"))
        pagina.Children.Add(kpis)

        ' De verdeling: de actieve projecten naar gezondheid en naar
        ' facturatie. Een klik toont de projecten van dat deel.
        Dim gezondheid = {("Gezond", "#81C019"), ("Uren lopen voor", "#B7791F"),
                      ("Onder doel", "#E3A21A"), ("Verlieslatend", "#D64545")}
        ' There is one count per label, kept in the array's order. A project whose Gezondheid
        ' matches none of the four labels is not counted in the ring. The click handler looks up
        ' gezondheid by segment index, so the array order and the segment order must stay aligned.
        Dim gezondData = gezondheid _
            .Select(Function(g) (g.Item1, g.Item2, CDbl(recent.Where(
                        Function(p) p.Gezondheid = g.Item1).Count))).ToList()
        Dim gezondRing As Control = Ringgrafiek.Maak(gezondData, Function(v) v.ToString("0"),
                  "projecten", Sub(i) toonFilter.Invoke(ProjectenView.FilterActief,
                     "Gezondheid", gezondheid(i).Item1, Nothing), 150)
        Dim facturatie = {("In orde", "#81C019"), ("Geen recente factuur", "#E3A21A"),
                     ("Facturatie loopt achter", "#C05621"),
                     ("Eindfactuur ontbreekt", "#9B2C2C"), ("Staat niet gefactureerd", "#D64545")}
        Dim facData = facturatie _
            .Select(Function(g) (g.Item1, g.Item2, CDbl(recent.Where(
                        Function(p) p.Facturatie = g.Item1).Count))).ToList()
        ' Index 0 is "In orde", which opens the plain active filter; every other segment opens the
        ' billing filter. Both pass the segment label as the value for the Facturatie field.
        ' Projects with an empty billing status fall in no segment.
        Dim facRing As Control = Ringgrafiek.Maak(facData, Function(v) v.ToString("0"),
                  "projecten", Sub(i) toonFilter.Invoke(If(i = 0, ProjectenView.FilterActief, ProjectenView.FilterFacturatie),
                     "Facturatie", facturatie(i).Item1, Nothing), 150)
        pagina.Children.Add(Naast(
                        Kaartje("Gezondheid",
                                VtF($"Verlieslatend: eindkost boven de omzet. Onder doel: marge onder {inst.MargeDoel:0} %. Uren lopen voor: meer uren op dan het werk af is. Klik voor de projecten."),
                                gezondRing),
                        Kaartje("Facturatie",
                                "Volgt de facturatie het werk? Een staat die niet gefactureerd werd, " &
                                "een ontbrekende eindfactuur, of meer werk gedaan dan gefactureerd. " &
                                "Klik voor de projecten.",
                                facRing)))

        ' De projecten die aandacht vragen: de laagste verwachte marge (onder
        ' doel of verlieslatend) en de grootste facturatieachterstand.
        Dim zwak As List(Of ProjectKort) = recent _
            .Where(Function(x) x.Gezondheid = "Verlieslatend" OrElse x.Gezondheid = "Onder doel") _
            .OrderBy(Function(x) x.VerwachteMarge).Take(8).ToList()
        ' Sorting is descending on Achterstand, so the biggest arrears come first. Projects
        ' without arrears, or whose billing is "In orde", are dropped, and at most eight are kept.
        Dim achterstand As List(Of ProjectKort) = recent _
            .Where(Function(x) x.Achterstand > 0 AndAlso x.Facturatie <> "In orde") _
            .OrderByDescending(Function(x) x.Achterstand).Take(8).ToList()
        ' The low-margin list is sorted ascending on VerwachteMarge, so the most negative expected
        ' margin heads it. The arrears click finds its project by the bar's index in achterstand,
        ' which relies on the bars keeping the list's order.
        pagina.Children.Add(Naast(
            Kaartje("Laagste verwachte marge",
                    "Omzet (grijs), kost tot nu (blauw of rood), verwachte eindkost (donker) en gefactureerd (groen). Klik om het project te openen.",
                    Projectlijst(zwak, Function(x) $"{Fmt.Euro(x.VerwachteMarge)} · {Fmt.Pct(x.MargePct, 1)}", open)),
            Kaartje("Grootste facturatieachterstand",
                    "Werk dat volgens de voortgang al gedaan is maar nog niet gefactureerd. Klik om het project te openen.",
                    Balkenlijst.Maak(achterstand.Select(Function(x) (Kort(x), x.Achterstand, x.Facturatie)).ToList(),
                                     "#E3A21A", AddressOf Fmt.EuroKort,
                                     Sub(i) open.Invoke(achterstand(i).Id)))))

        ' De trend: geboekte kost tegen facturatie, de laatste 12 maanden.
        Dim eersteMaand As Date = New Date(Date.Today.Year, Date.Today.Month, 1).AddMonths(-11)
        ' eersteMaand is the first day of the month eleven months back. The offsets 0 to 11 in the
        ' loop therefore cover the twelve months ending with the current one.
        Dim labels As New List(Of String)
        Dim kost As New List(Of Double)
        Dim gefactureerd As New List(Of Double)
        For maandNr As Integer = 0 To 11
            Dim maand As Date = eersteMaand.AddMonths(maandNr)
            ' The lookup compares whole Date values, so a row only matches when its Maand is
            ' exactly the first of the month at midnight. Months without a match plot as zero
            ' through the null-conditional default.
            Dim gegevens As ProjectMaand = maanden.FirstOrDefault(Function(x) x.Maand = maand)
            labels.Add(Fmt.MaandKort(maand))
            kost.Add(If(gegevens?.Kost, 0.0))
            gefactureerd.Add(If(gegevens?.Gefactureerd, 0.0))
        Next
        ' Both series are indexed in step with labels, twelve values each. The third argument
        ' passes an empty array of tuples.
        Dim trend As Control = Lijngrafiek.Maak(labels,
                    {("Kost geboekt", "#E3A21A", CType(kost, IList(Of Double))),
                     ("Gefactureerd", "#81C019", CType(gefactureerd, IList(Of Double)))},
                    Array.Empty(Of (String, String, Double))(), AddressOf Fmt.EuroKort, 200)

        ' De projectleiders: verwachte omzet en marge, de grootste bovenaan.
        Dim leiders As List(Of (String, Double, Double, Integer)) = recent _
            .GroupBy(Function(x) If(x.Projectleider = "", "(geen projectleider)", x.Projectleider)) _
            .Select(Function(g) (g.Key, g.Sum(Function(x) x.Verkoop), g.Sum(Function(x) x.VerwachteMarge), g.Count())) _
            .OrderByDescending(Function(x) x.Item2).Take(10).ToList()
        ' leiders groups the recent projects by leader, with an empty name gathered under "(geen
        ' projectleider)". Per group it sums omzet and expected margin, counts the projects, and
        ' keeps the ten groups with the largest omzet. One group or none means leaders are barely
        ' filled in, so a note replaces the chart.
        Dim leiderPaneel As Control
        If leiders.Count <= 1 Then
            leiderPaneel = Kaart.CreateTextBlock("Projectleiders worden in deze database (bijna) niet ingevuld op de projecten.", "Muted")
        Else
            ' A leader's margin percent is marge over omzet; zero omzet passes a null to Fmt.Pct
            ' instead of dividing. For example, 400,000 omzet and 60,000 marge reads 15.0 %. The
            ' click turns the parenthesized placeholder back into an empty string, so the filter
            ' matches projects with no leader.
            leiderPaneel = Balkenlijst.Maak(leiders.Select(Function(l) (l.Item1, l.Item2,
                               VtF($"{l.Item4} proj. · marge {Fmt.Pct(If(l.Item2 = 0, CType(Nothing, Double?), l.Item3 / l.Item2 * 100), 1)}"))).ToList(),
                           "#0A72C2", AddressOf Fmt.EuroKort,
                           Sub(i) toonFilter.Invoke(ProjectenView.FilterActief, "Projectleider",
                               If(leiders(i).Item1.StartsWith("("), "", leiders(i).Item1), Nothing))
        End If

        pagina.Children.Add(Naast(
            Kaartje("Kost en facturatie per maand",
                    "Alle projecten samen, laatste 12 maanden (excl. btw). Ga met de muis over de grafiek voor de bedragen.",
                    trend),
            Kaartje("Per projectleider",
                    "Verwachte omzet van de actieve projecten en de marge. Klik voor zijn projecten.",
                    leiderPaneel)))

        Return pagina

    End Function

    ' ── de projectenpagina voor wie de kostprijzen niet mag zien ─────────────

    ''' <summary>
    ''' De projectenpagina zonder kost en marges: alleen de omzet. Geen
    ''' kostprijs, marge, gezondheid of trend.
    ''' </summary>
    Private Function ZonderKost(alle As List(Of ProjectKort), toon As Overzichtschermen.ToonLijst,
                                toonFilter As Overzichtschermen.ToonFilter,
                                open As Action(Of String)) As Control

        ' ── de lopende projecten: recent actief op een buitenproject ───────
        Dim recent As List(Of ProjectKort) =
            alle.Where(Function(x) x.IsRecent).ToList()
        ' This is the same recent/lopend split as in Maak: the count card uses lopend, while the
        ' billing figures use recent.
        Dim lopend As List(Of ProjectKort) =
            alle.Where(Function(p) p.IsLopend).ToList()
        Dim onderhanden As List(Of ProjectKort) =
            recent.Where(Function(x) x.Facturatie <> "" AndAlso x.Facturatie <> "In orde").ToList()

        Dim pagina As New StackPanel()

        ' De kpi's: de lopende projecten en het nog te factureren deel. Geen marges.
        Dim kpis As New UniformGrid With {.Columns = 2, .Margin = New Thickness(0, 0, -12, 4)}
        ' Two columns, one per remaining card, since the margin and work-in-progress cards rest on
        ' cost.
        kpis.Children.Add(Klik(Kaart.KpiCard("Lopende projecten", lopend.Count.ToString,
                                         VtF($"{Fmt.Euro(lopend.Sum(Function(x) x.Verkoop))} verwachte omzet"),
                                         "Actieve externe projecten waarop de laatste 6 maanden nog uren " &
                                         "of kosten geboekt werden. Klik voor de lijst.",
                                         "#5F6773", "#0A72C2"),
                               Sub() toon.Invoke(ProjectenView.FilterLopend, ""),
                               "Toon de lopende projecten"))
        ' The sum is computed inline, with the same per-project clamp at zero as in Maak.
        kpis.Children.Add(Klik(Kaart.KpiCard("Nog te factureren", Fmt.Euro(
                               recent.Sum(Function(x) Math.Max(0.0, x.NogTeFactureren))),
                                   VtF($"{onderhanden.Count} projecten waar de facturatie aandacht vraagt"),
                                   "Verwachte omzet min wat gefactureerd is, over de actieve projecten. " &
                                   "Klik voor de projecten waar de facturatie achterloopt.",
                                   If(onderhanden.Count > 0, "#C53030", "#5F6773"), "#E3A21A"),
                               Sub() toon.Invoke(ProjectenView.FilterFacturatie, ""),
                               "Toon de facturatie die aandacht vraagt"))
        pagina.Children.Add(kpis)

        ' De facturatie: volgt de facturatie het werk? De meest achterlopende
        ' projecten, zonder marge en zonder kost.
        Dim facturatie = {("In orde", "#81C019"), ("Geen recente factuur", "#E3A21A"),
                        ("Facturatie loopt achter", "#C05621"),
                        ("Eindfactuur ontbreekt", "#9B2C2C"), ("Staat niet gefactureerd", "#D64545")}
        ' The ring and its click mapping are the same as Maak's billing ring. The health ring,
        ' low-margin list, trend and leader comparison are left out here.
        Dim facData = facturatie _
            .Select(Function(g) (g.Item1, g.Item2, CDbl(recent.Where(
                        Function(p) p.Facturatie = g.Item1).Count))).ToList()
        Dim ringen As Control = Ringgrafiek.Maak(facData, Function(v) v.ToString("0"),
                  "projecten", Sub(i) toonFilter.Invoke(If(i = 0, ProjectenView.FilterActief, ProjectenView.FilterFacturatie),
                     "Facturatie", facturatie(i).Item1, Nothing), 150)
        Dim achterstand As List(Of ProjectKort) = recent _
            .Where(Function(x) x.Achterstand > 0 AndAlso x.Facturatie <> "In orde") _
            .OrderByDescending(Function(x) x.Achterstand).Take(8).ToList()
        pagina.Children.Add(Naast(
            Kaartje("Facturatie", "Volgt de facturatie het werk? Klik voor de projecten.", ringen),
            Kaartje("Grootste facturatieachterstand",
                    "Werk dat volgens de voortgang al gedaan is maar nog niet gefactureerd. Klik om het project te openen.",
                    Balkenlijst.Maak(achterstand.Select(Function(x) (Kort(x), x.Achterstand, x.Facturatie)).ToList(),
                                     "#E3A21A", AddressOf Fmt.EuroKort,
                                     Sub(i) open.Invoke(achterstand(i).Id)))))

        ' This muted note closes the page and tells the user why margins, cost and health are
        ' absent.
        pagina.Children.Add(Kaart.CreateTextBlock(
                   Vt("Kostprijzen en marges zijn voor jou verborgen (instelling van je gebruiker in TALTENIX).") &
                   Vt(" Marge, kost en gezondheid van de projecten zie je daarom niet."),
                   "Muted"))

        Return pagina

    End Function

    ' ── Hulpmiddelen ────────────────────────────────────────────────────────

    ''' <summary>
    ''' De kortste schrijfwijze van een project: Id en omschrijving, of de
    ''' klant als er geen omschrijving is.
    ''' </summary>
    Private Function Kort(x As ProjectKort) As String
        ' Omschrijving wins when it is non-empty. Otherwise the customer name stands in, so a
        ' project without a description still gets a readable label.
        Return $"{x.Id} · {If(x.Omschrijving <> "", x.Omschrijving, x.Klant)}"
    End Function

    ''' <summary>
    ''' De lijst van projecten als horizontale verdeling van de omzet: grijs
    ''' de omzet, blauw of rood de kost tot nu, donker de verwachte eindkost
    ''' en groen het gefactureerde. Een klik opent het project, de tooltip
    ''' licht de verdeling toe.
    ''' </summary>
    Public Function Projectlijst(lijst As List(Of ProjectKort), rechts As Func(Of ProjectKort, String),
                                 open As Action(Of String)) As Control
        Dim paneel As New StackPanel With {.Spacing = 10}
        ' An empty list still returns the panel, holding only the placeholder text.
        If lijst.Count = 0 Then
            paneel.Children.Add(Kaart.CreateTextBlock("Niets om te tonen.", "Muted"))
        End If
        ' All bars share one scale: the largest of omzet, cost, expected end cost and billed
        ' amount across every listed project. With maxima of 120,000 and 80,000 for two projects,
        ' both bars use 120,000, so lengths compare across rows. The empty case uses 1.0 and the
        ' loop below does not run.
        Dim schaal As Double = If(lijst.Count = 0, 1.0,
            lijst.Max(Function(x) {x.Verkoop, x.Kost, x.VerwachteEindkost, x.Gefactureerd}.Max()))
        For Each p As ProjectKort In lijst
            ' A transparent background makes the whole grid hit-testable in Avalonia, empty space
            ' included. A press anywhere in the row then reaches PointerPressed.
            Dim rij As New Grid With {
                .RowDefinitions = New RowDefinitions("Auto,Auto"),
                .ColumnDefinitions = New ColumnDefinitions("*,Auto"),
                .Background = Brushes.Transparent,
                .Cursor = New Cursor(StandardCursorType.Hand)}
            ' The label sits in the star column and trims with an ellipsis, so the figure in the
            ' Auto column keeps its room.
            rij.Children.Add(New TextBlock With {.Text = Kort(p), .FontSize = 12,
                                                 .TextTrimming = TextTrimming.CharacterEllipsis})
            ' The text comes from the caller's rechts delegate. Its color depends only on whether
            ' the expected margin is negative.
            Dim rechtsTekst As New TextBlock With {.Text = rechts.Invoke(p), .FontSize = 12,
                                                   .FontWeight = FontWeight.SemiBold,
                                                   .Margin = New Thickness(12, 0, 0, 0),
                                                   .Foreground = Thema.Borstel(If(p.VerwachteMarge < 0, "#C53030", "#1F2933"))}
            Grid.SetColumn(rechtsTekst, 1)
            rij.Children.Add(rechtsTekst)
            ' The bar gets the raw amounts plus the shared schaal. It spans both columns on the
            ' second row.
            Dim balk As New Projectbalk With {.Omzet = p.Verkoop, .Kost = p.Kost,
                                              .Eindkost = p.VerwachteEindkost,
                                              .Gefactureerd = p.Gefactureerd, .Schaal = schaal,
                                              .Margin = New Thickness(0, 4, 0, 0)}
            Grid.SetRow(balk, 1)
            Grid.SetColumnSpan(balk, 2)
            rij.Children.Add(balk)
            ' The first tooltip line is the reason text for p.Reden. The second lists the four
            ' amounts the bar draws.
            ToolTip.SetTip(rij, ProjectTaal.RedenTekst(p.Reden) & Environment.NewLine &
                           VtF($"Omzet {Fmt.Euro(p.Verkoop)} · kost {Fmt.Euro(p.Kost)} · eindkost {Fmt.Euro(p.VerwachteEindkost)} · gefactureerd {Fmt.Euro(p.Gefactureerd)}"))
            ' Copying the id into a local gives each row's handler its own value to pass to open.
            Dim id As String = p.Id
            AddHandler rij.PointerPressed, Sub(o, e) open.Invoke(id)
            paneel.Children.Add(rij)
        Next
        Return paneel
    End Function

    ''' <summary>
    ''' Maakt een control klikbaar: de muis wordt een handje, de tooltip
    ''' geeft de uitleg en een klik voert de actie uit.
    ''' </summary>
    Private Function Klik(c As Control, actie As Action, uitleg As String) As Control
        ' This changes and returns the same control, so calls can wrap KpiCard inline. Any press
        ' on the control runs actie.
        c.Cursor = New Cursor(StandardCursorType.Hand)
        ToolTip.SetTip(c, uitleg)
        AddHandler c.PointerPressed, Sub(s, e) actie.Invoke()
        Return c
    End Function

    ''' <summary>
    ''' Kaartje met titel en uitleg boven de inhoud.
    ''' </summary>
    Public Function Kaartje(titel As String, uitleg As String, inhoud As Control) As Border
        ' The Card, SectionTitle and Muted classes select styles defined elsewhere. The
        ' explanation wraps, so long texts do not widen the card.
        Dim rand As New Border()
        rand.Classes.Add("Card")
        Dim inhoudPaneel As New StackPanel With {.Spacing = 12}
        Dim kop As New StackPanel With {.Spacing = 2}
        kop.Children.Add(Kaart.CreateTextBlock(titel, "SectionTitle"))
        Dim uitlegTekst As TextBlock = Kaart.CreateTextBlock(uitleg, "Muted")
        uitlegTekst.TextWrapping = TextWrapping.Wrap
        kop.Children.Add(uitlegTekst)
        inhoudPaneel.Children.Add(kop)
        inhoudPaneel.Children.Add(inhoud)
        rand.Child = inhoudPaneel
        Return rand
    End Function

    ''' <summary>
    ''' Twee controls naast elkaar, elk de helft van de breedte.
    ''' </summary>
    Public Function Naast(links As Control, rechts As Control) As Control
        ' The bottom margin of 16 is what separates each pair of sections from the next on the
        ' page's stack.
        Dim paar As New Helften With {.Margin = New Thickness(0, 0, 0, 16)}
        paar.Children.Add(links)
        paar.Children.Add(rechts)
        Return paar
    End Function

End Module
