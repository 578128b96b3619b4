' Builds two analysis cards for the project sheet from a ProjectKort: a per-cost-type table with
' amount columns, comparison bars and a totals row, and an hours card with a progress bar, key
' figures and a staff bar list. Both functions only read the project and return a finished
' Avalonia control. The hours card also reads _fiche, GeenKost and GeenPersoneelskost, so those
' must be set before it is called.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Projecten

Partial Public Class ProjectFicheView
    Inherits UserControl

    ' ------------------------------------------------------------------
    ' Hulpbouwers voor de pagina's
    ' ------------------------------------------------------------------

    Private Function Kostsoorttabel(p As ProjectKort) As Control

        ' Budget, geboekt, besteld, nog te maken, verwacht en verschil per kostsoort, als compact
        ' raster. Een balkje per kostsoort laat in een oogopslag zien waar het budget op gaat; een
        ' kostsoort zonder budget en zonder kosten blijft buiten beeld.
        Dim zichtbaar = p.Kostsoorten.Where(
            Function(k) Math.Abs(k.Budget) + Math.Abs(k.Werkelijk) + Math.Abs(k.Besteld) +
                        Math.Abs(k.NogTeMaken) > 0.5).ToList()
        ' Every cost type under the 0.5 threshold is filtered out, so an empty list means there is
        ' nothing to show; a muted note replaces an empty grid.
        If zichtbaar.Count = 0 Then Return Kaart.CreateTextBlock("Geen budget en nog geen kosten.", "Muted")

        Dim totaalAfwijking = zichtbaar.Sum(Function(k) k.Afwijking)
        ' Picks the first colour for a difference below -0.5, such as -120, and the second
        ' otherwise, so rounding noise like -0.3 still counts as non-negative.
        Dim verschilKleur As ValueReader(Of Double, String) =
            Function(v) If(v < -0.5, "#C53030", "#4E7A0F")
        ' Each column carries its header, a per-row value selector, the figure for the totals row,
        ' a bold flag and an optional colour function; Nothing means the default text colour.
        Dim kolommen As New List(Of (Titel As String, Waarde As Func(Of Kostsoortcijfers, Double),
                                     Totaal As Double, Vet As Boolean, Kleur As ValueReader(Of Double, String)))
        kolommen.Add(("Budget", Function(k) k.Budget, zichtbaar.Sum(Function(k) k.Budget), False, Nothing))
        kolommen.Add(("Geboekt", Function(k) k.Werkelijk, zichtbaar.Sum(Function(k) k.Werkelijk), False, Nothing))
        ' The ordered and to-make columns appear only when some visible row has more than 0.5 in
        ' them, so the table has four to six data columns.
        If zichtbaar.Any(Function(k) Math.Abs(k.Besteld) > 0.5) _
            Then kolommen.Add(("Besteld", Function(k) k.Besteld, zichtbaar.Sum(Function(k) k.Besteld), False, Nothing))
        If zichtbaar.Any(Function(k) Math.Abs(k.NogTeMaken) > 0.5) _
            Then kolommen.Add(("Te maken", Function(k) k.NogTeMaken, zichtbaar.Sum(Function(k) k.NogTeMaken), False, Nothing))
        ' The expected total is taken from p.VerwachteEindkost rather than summed over the visible
        ' rows, while the difference total is the sum computed above.
        kolommen.Add(("Verwacht", Function(k) k.Verwacht, p.VerwachteEindkost, True, Nothing))
        kolommen.Add(("Verschil", Function(k) k.Afwijking, totaalAfwijking, True, verschilKleur))

        Dim tabel As New Grid
        ' Column 0 holds the cost type name and stretches; one auto-sized column per entry in
        ' kolommen follows, so data column c sits at grid column c + 1.
        tabel.ColumnDefinitions.Add(New ColumnDefinition(1, GridUnitType.Star) With {.MinWidth = 96})
        For i = 1 To kolommen.Count
            tabel.ColumnDefinitions.Add(New ColumnDefinition(GridLength.Auto))
        Next
        ' Rows are one header, one per visible cost type, the divider and the totals row, so Count
        ' + 3 rows; with four cost types that is rows 0 to 6.
        For r = 0 To zichtbaar.Count + 2
            tabel.RowDefinitions.Add(New RowDefinition(GridLength.Auto))
        Next
        For c = 0 To kolommen.Count - 1
            tabel.Children.Add(Cel(kolommen(c).Titel, c + 1, 0, True, False, "#5F6773"))
        Next

        ' De eigen schaal van de tabel: elk balkje loopt van nul tot het grootste
        ' van budget en verwacht.
        Dim schaal = Math.Max(1.0, zichtbaar.Select(
            Function(k) Math.Max(k.Budget, k.Verwacht)).DefaultIfEmpty(1.0).Max())
        ' Starts at 1 because row 0 holds the headers; after the loop it points at the divider
        ' row.
        Dim rij = 1
        For Each k In zichtbaar
            Dim naam As New StackPanel With {.Margin = New Thickness(6, 4)}
            naam.Children.Add(New TextBlock With {.Text = k.Kostsoort, .FontSize = 13,
                                                  .TextTrimming = TextTrimming.CharacterEllipsis})
            ' Budget goes in as Omzet, booked plus ordered as Kost and expected as Eindkost, all
            ' against the shared scale so bars in different rows are comparable.
            naam.Children.Add(New Projectbalk With {.Omzet = k.Budget, .Kost = k.Werkelijk + k.Besteld,
                                                    .Eindkost = k.Verwacht, .Schaal = schaal, .Height = 10,
                                                    .Margin = New Thickness(0, 3, 12, 0)})
            ' Remaining hours are added to the tooltip only when the cost type has a value for
            ' them.
            ToolTip.SetTip(naam,
                Vt(k.Kostsoort) & Environment.NewLine &
                Vt("Grijs = budget, blauw = geboekt + besteld, streepje = verwacht") &
                If(k.ResterendeUren.HasValue,
                    Environment.NewLine & VtF($"Resterende uren: {k.ResterendeUren.Value:N1}"), ""))
            Grid.SetRow(naam, rij)
            tabel.Children.Add(naam)
            For c = 0 To kolommen.Count - 1
                Dim waarde = kolommen(c).Waarde(k)
                ' A value is coloured only when its column has a colour function, so only the
                ' difference column changes colour with its sign.
                tabel.Children.Add(Cel(Fmt.Euro(waarde), c + 1, rij, True, kolommen(c).Vet,
                                       If(kolommen(c).Kleur Is Nothing, "#1F2933", kolommen(c).Kleur(waarde))))
            Next
            rij += 1
        Next

        Dim lijn As New Border With {.Height = 1, .Background = Thema.Borstel("#E3E7EB"),
                                     .Margin = New Thickness(0, 2)}
        Grid.SetRow(lijn, rij)
        ' The divider spans the name column plus every data column.
        Grid.SetColumnSpan(lijn, kolommen.Count + 1)
        tabel.Children.Add(lijn)
        rij += 1

        tabel.Children.Add(Cel("Totaal", 0, rij, False, True, "#1F2933"))
        For c = 0 To kolommen.Count - 1
            tabel.Children.Add(Cel(Fmt.Euro(kolommen(c).Totaal), c + 1, rij, True, True,
                                   If(kolommen(c).Kleur Is Nothing, "#1F2933", kolommen(c).Kleur(kolommen(c).Totaal))))
        Next

        ' For an inactive project the table is wrapped in a panel with a note that the final cost
        ' is only what was booked and ordered.
        If Not p.Actief Then
            Dim inhoud As New StackPanel With {.Spacing = 6}
            inhoud.Children.Add(tabel)
            inhoud.Children.Add(Kaart.CreateTextBlock(
                "Het project is afgesloten: er wordt niets meer bijgerekend, de eindkost is wat geboekt en besteld is.", "Muted"))
            Return inhoud
        End If
        Return tabel
    End Function

    Private Function Urenkaart(p As ProjectKort) As Control
        Dim kaartPaneel As New StackPanel With {.Spacing = 10}
        ' Budgeted hours are summed over all cost types, not only those the cost table would show.
        Dim budgetUren = p.Kostsoorten.Sum(Function(k) k.BudgetUren)
        Dim gepresteerd = p.UrenGepresteerd
        Dim pct = p.PctUren

        ' Titel (uren van totaal) en voortgang-% links/rechts uitgelijnd.
        Dim titelRij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto")}
        titelRij.Children.Add(Kaart.CreateTextBlock(VtF($"{gepresteerd:N1} van {budgetUren:N1} begrote uren"), "SectionTitle"))
        ' A missing percentage shows a dash instead of a number.
        Dim pctTekst = Kaart.CreateTextBlock(If(pct.HasValue, Fmt.Pct(pct, 0), "—"), "SectionTitle")
        Grid.SetColumn(pctTekst, 1)
        titelRij.Children.Add(pctTekst)
        kaartPaneel.Children.Add(titelRij)

        ' De balk heeft voor de uren een eigen schaal (130 %, zodat een beetje overschrijding zichtbaar
        ' blijft); het streepje toont de % af volgens de projectleider op dezelfde balk.
        Dim balk = New Projectbalk With {.Omzet = 100, .Kost = Math.Min(130, pct.GetValueOrDefault()),
                                         .Eindkost = If(p.PctLeider > 0, p.PctLeider.Value, 0), .Schaal = 130}
        ' Kost is capped at 130 to match the scale and a missing percentage counts as 0; a leader
        ' percentage that is missing or not above zero puts the marker at 0.
        ToolTip.SetTip(balk,
            "Balk: % van de begrote uren gepresteerd (rood boven 100 %). Streepje: % af volgens de projectleider.")
        kaartPaneel.Children.Add(balk)

        ' Remaining hours come only from the cost type with id 2; if there is none, resterend
        ' stays Nothing and a dash is shown.
        Dim resterend = p.Kostsoorten.FirstOrDefault(Function(k) k.KostsoortId = 2)?.ResterendeUren
        kaartPaneel.Children.Add(Kaart.Regel("% af volgens de projectleider",
                                       If(p.PctLeider > 0, Fmt.Pct(p.PctLeider, 0), "niet ingevuld"), Nothing))
        ' The suffix reflects whether UrenLeider is non-zero, not whether resterend has a value.
        kaartPaneel.Children.Add(Kaart.Regel("Resterende uren",
            If(resterend.HasValue, resterend.Value.ToString("N1"), "—") & Vt(If(p.UrenLeider <> 0, " (projectleider)", " (berekend)")),
            "Inschatting van de projectleider als die ingevuld is, anders begroot min gepresteerd."))
        ' Hidden entirely when GeenKost is set; with zero recorded hours a dash is shown, so there
        ' is no division by zero.
        If Not GeenKost Then kaartPaneel.Children.Add(Kaart.Regel("Gemiddelde uurkost tot nu",
            If(gepresteerd > 0, Fmt.Prijs(p.KostArbeid / gepresteerd), "—"), Nothing))
        kaartPaneel.Children.Add(Kaart.Regel("Uren in regie e.a.", p.UrenRegie.ToString("N1"),
            "Uren buiten de offerte (regie, garantie, ...): TALTENIX telt ze bij de voorziene uren."))

        If _fiche.Medewerkers.Count > 0 Then
            kaartPaneel.Children.Add(Kaart.CreateTextBlock("Wie werkte eraan", "FieldLabel"))
            ' With staff cost hidden, each bar shows the hours without the cost.
            Dim persoonskost As New MedewerkerMapper With {.HideCost = GeenPersoneelskost}
            ' Only the first six staff entries are listed, each formatted by the mapper and shown
            ' with one decimal and an hours suffix.
            kaartPaneel.Children.Add(Balkenlijst.Maak(
                _fiche.Medewerkers.Take(6).
                    Select(Function(m) persoonskost.FormatRow(m)).ToList,
                "#0A72C2",
                Function(v) v.ToString("N1") & Vt(" u"),
                Nothing))
        End If
        Return kaartPaneel
    End Function

End Class
