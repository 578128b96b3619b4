' Shows every document of one relation: it loads the documents and a summary once, when the
' control is first attached to the visual tree, then swaps its loading placeholder for KPI cards,
' an optional 24-month chart and a searchable read-only grid. The search box, the kind list and
' the open-only box all rerun Filter, which rebuilds the grid items and the count line from the
' full list in _alle. Clickable cards call Toon, which sets the kind and open-only choices before
' filtering. A double-click opens the selected row through Maak, started from the enclosing
' RelatieFicheView. _alle stays Nothing until loading succeeds, and Filter does nothing before
' then.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.VisualTree
Imports PrivoNix.Documenten
Imports PrivoNix.Relaties

''' <summary>
'''   Het scherm met alle documenten rond EEN relatie: kaarten met de
'''   kerncijfers, een grafiek per maand en één doorzoekbare lijst met
'''   offertes, bestellingen, facturen, projecten en bonnen.
''' </summary>
Public Class RelatieDocumentenPaneel
    Inherits UserControl

    ''' <summary>
    ''' Used to load the data, to check add rights in NieuwKnop and to navigate to a document.
    ''' </summary>
    Private ReadOnly _diensten As Diensten
    Private ReadOnly _relatieId As Integer
    Private _alle As List(Of Relatiedocument)      ' alle documenten van deze relatie
    Private _laadt As Boolean                      ' True zolang een laadbeurt loopt
    ''' <summary>
    ''' Kind filter. Bouw fills it with only the groups that occur, and its labels are the keys that
    ''' HoortBij and Toon compare against, so a label must be spelled the same in all three places.
    ''' </summary>
    Private ReadOnly _soort As New ComboBox With {.MinWidth = 200, .Margin = New Thickness(10, 0, 0, 0),
                                    .VerticalAlignment = VerticalAlignment.Stretch}
    Private ReadOnly _open As New CheckBox With {.Content = "Enkel wat nog openstaat",
                                   .Margin = New Thickness(12, 0, 0, 0), .VerticalAlignment = VerticalAlignment.Center}
    ''' <summary>
    ''' The text is split on spaces, and every word must be found in a row for that row to stay
    ''' visible.
    ''' </summary>
    Private ReadOnly _zoek As New TextBox With {.Watermark = "Zoek op nummer, omschrijving, referentie, project of status…",
                                  .MinHeight = 34}
    ''' <summary>
    ''' Count and totals line under the search row. Open also uses it for a short message until the
    ''' next Filter call overwrites it.
    ''' </summary>
    Private ReadOnly _aantal As TextBlock = Kaart.CreateTextBlock("", "Muted")
    ''' <summary>
    ''' Single selection, because Open reads only SelectedItem.
    ''' </summary>
    Private ReadOnly _grid As New DataGrid With {
        .AutoGenerateColumns = False, .IsReadOnly = True,
        .SelectionMode = DataGridSelectionMode.Single, .CanUserSortColumns = True}

    ''' <summary>
    ''' The constructor only shows a placeholder; the data is loaded later, by the attach handler.
    ''' </summary>
    Public Sub New(diensten As Diensten, relatieId As Integer)
        MyBase.New()
        _diensten = diensten
        _relatieId = relatieId
        Content = Kaart.Laden("Documenten laden…")
        ' Runs on every attach, but loads only when there is no data yet and no load is running. A
        ' failed load leaves _alle Nothing, so a later re-attach tries again. Finally clears the
        ' flag even if the await throws.
        AddHandler AttachedToVisualTree, Async Sub(s, e)
                                             If _alle Is Nothing AndAlso Not _laadt Then
                                                 _laadt = True
                                                 Try
                                                     Await LaadAsync()
                                                 Finally
                                                     _laadt = False
                                                 End Try
                                             End If
                                         End Sub
    End Sub

    ''' <summary>
    ''' DocumentenAsync yields a pair: Item1 is the document list and Item2 is the summary that
    ''' drives the cards and the chart. Any exception replaces the whole content with an error text.
    ''' </summary>
    Private Async Function LaadAsync() As Task
        Try
            Dim data = Await _diensten.Relatiedocumenten.DocumentenAsync(_relatieId)
            ' Must be set before Bouw, because Bouw and Filter both read _alle.
            _alle = data.Item1
            Bouw(data.Item2)
        Catch ex As Exception
            Content = Kaart.CreateTextBlock(VertaalFuncties.Vt("Laden mislukt: ") & ex.Message, "Muted")
        End Try
    End Function

    ' De kaarten op basis van het overzicht; de lijst erna.
    Private Sub Bouw(o As Relatieoverzicht)
        Dim sp As New StackPanel()

        ' Kaarten enkel tonen wanneer deze relatie ook echt die rol heeft.
        Dim isKlant As Boolean = _alle.Any(Function(d) d.Rol = "Klant")
        ' A relation counts as a supplier if the summary shows purchases or pending deliveries, or
        ' if a supplier document is less than two years old. An undated document yields
        ' Date.MinValue, so it never counts.
        Dim isLeverancier = (o.AankoopJaar <> 0D OrElse o.NogTeOntvangen <> 0D) OrElse
                            _alle.Any(Function(d) d.Rol = "Leverancier" AndAlso Not d.Datum.GetValueOrDefault() < Date.Today.AddYears(-2))

        ' Starts at four columns; the Columns value is reduced further down once the number of
        ' cards is known.
        Dim kaartjes As New UniformGrid With {.Columns = 4, .Margin = New Thickness(0, 0, -12, 4)}
        If isKlant Then
            ' Omzet is wat aan deze klant gefactureerd werd (laatste 12 maanden,
            ' facturen min creditnota's, excl. btw) — uit het overzicht, niet
            ' opnieuw berekend in deze UI.
            Dim omzet As String = If(o.OmzetVorigJaar <> 0D, VertaalFuncties.VtF($"{If(o.OmzetJaar >= o.OmzetVorigJaar, "▲", "▼")} {Math.Abs(o.OmzetJaar - o.OmzetVorigJaar) / Math.Abs(o.OmzetVorigJaar):P0} t.o.v. het jaar ervoor"), "")
            ' The subtitle stays empty when last year's revenue is zero, which also avoids
            ' dividing by zero. With 120 now against 100, it reads ▲ 20%; with 80 against 100, ▼
            ' 20%. Dividing by the absolute previous value keeps the percentage non-negative.
            kaartjes.Children.Add(Kaart.KpiCard("Omzet laatste 12 maanden", Fmt.Euro(o.OmzetJaar), omzet, "Facturen min creditnota's, excl. btw.",
                                            "#5F6773", "#81C019"))
            ' The outstanding card appears only when customer payments are tracked. Its value
            ' turns red when something is overdue, and a click shows the invoices that still have
            ' an open balance.
            If o.BetalingKlantenBijgehouden Then
                kaartjes.Children.Add(Klik(Kaart.KpiCard("Openstaand", Fmt.Euro(o.Openstaand),
                                                     If(o.Vervallen <> 0D, VertaalFuncties.VtF($"waarvan {Fmt.Euro(o.Vervallen)} vervallen"), "niets vervallen"),
                                                     "Wat de klant nog moet betalen (incl. btw). Klik voor de facturen die nog openstaan.",
                                                     If(o.Vervallen > 0D, "#C53030", "#5F6773"), "#E3A21A"),
                                           Sub() Toon("Facturen", True), "Toon de openstaande facturen"))
            Else
                ' Worden de betalingen van deze klant niet in TALTENIX
                ' bijgehouden, dan zijn openstaand en vervallen niet te
                ' vertrouwen: enkel een verwijzing naar de boekhouding.
                kaartjes.Children.Add(Kaart.KpiCard("Betalingen", "Elders",
                    "opgevolgd in de boekhouding, niet in TALTENIX",
                    "Minder dan de helft van de facturen ouder dan 120 dagen staat in TALTENIX op betaald: openstaand en vervallen zouden niet kloppen (zelfde regel als TALTENIX Inzicht).",
                    "#5F6773", "#B8C0CA"))
            End If
            ' For this group, open-only means an open balance above half a cent, as IsOpen defines
            ' it.
            kaartjes.Children.Add(Klik(Kaart.KpiCard("Nog te factureren", Fmt.Euro(o.NogTeFactureren),
                                                 "leveringsbonnen en afgewerkte werkbonnen",
                                                 "Leveringsbonnen die nog niet gefactureerd zijn en afgewerkte werkbonnen die nog niet gefactureerd of doorgeboekt zijn (excl. btw). Klik voor de lijst.",
                                                 "#5F6773", "#0A72C2"),
                                       Sub() Toon("Leveringsbonnen en werkbonnen", True), "Toon wat nog gefactureerd moet worden"))
            ' With open-only checked, only offers whose state is "Lopend" remain.
            kaartjes.Children.Add(Klik(Kaart.KpiCard("Lopende offertes", Fmt.Euro(o.LopendeOffertes),
                                               VertaalFuncties.VtF($"{o.LopendeOffertesAantal} offertes van de laatste 6 maanden"),
                                               "Offertes en verkoopoffertes zonder uitkomst, van de laatste 6 maanden. Klik voor de lijst.",
                                               "#5F6773", "#B8C0CA"),
                                      Sub() Toon("Offertes", True), "Toon de lopende offertes"))
        End If
        ' A relation that is both customer and supplier gets both sets of cards.
        If isLeverancier Then
            kaartjes.Children.Add(Kaart.KpiCard("Aankopen laatste 12 maanden", Fmt.Euro(o.AankoopJaar),
                                            "aankoopfacturen min creditnota's", "Excl. btw.",
                                            "#5F6773", "#0A72C2"))
            kaartjes.Children.Add(Klik(Kaart.KpiCard("Nog te ontvangen", Fmt.Euro(o.NogTeOntvangen),
                                               "bestelbonnen bij deze leverancier",
                                               "Besteld en nog niet (volledig) binnen, aan aankoopprijs. Klik voor de bestelbonnen.",
                                               "#5F6773", "#E3A21A"),
                                      Sub() Toon("Bestelbonnen", True), "Toon de open bestelbonnen"))
            ' Te betalen: enkel wanneer de betalingen ook bijgehouden worden
            ' (geen 0-kaart voor wie geen aankoopfacturen op betaald zet).
            If o.BetalingLeveranciersBijgehouden Then
                ' The "Aankoopfacturen" group covers every kind starting with "Aankoop", so
                ' purchase credit notes show up too.
                kaartjes.Children.Add(Klik(Kaart.KpiCard("Te betalen", Fmt.Euro(o.TeBetalen),
                                                     "aankoopfacturen nog niet betaald",
                                                     "Incl. btw. Klik voor de lijst.",
                                                     "#5F6773", "#D64545"),
                                           Sub() Toon("Aankoopfacturen", True), "Toon wat nog betaald moet worden"))
            End If
        End If
        ' With two cards there are two columns instead of four half-empty cells. With no cards,
        ' the card row is left out entirely.
        If kaartjes.Children.Count > 0 Then
            kaartjes.Columns = Math.Min(4, kaartjes.Children.Count)
            sp.Children.Add(kaartjes)
        End If

        ' The loop below builds the window from the first day of the month 23 months back through
        ' the current month, which gives 24 points.
        If o.Maanden.Count > 0 Then
            ' Per maand: verkoop en aankoop naast elkaar, uit het overzicht
            ' geput. 24 maanden, excl. btw; een reeks zonder bedragen valt weg.
            Dim van = New Date(Date.Today.Year, Date.Today.Month, 1).AddMonths(-23)
            Dim labels As New List(Of String), verkoop As New List(Of Double), aankoop As New List(Of Double)
            ' Each month is looked up by equality with its first day, so summary entries keyed on
            ' any other date are not matched.
            For i = 0 To 23
                Dim maand = van.AddMonths(i)
                Dim perMaand = o.Maanden.FirstOrDefault(Function(x) x.Item1 = maand)
                labels.Add(Fmt.MaandKort(maand))
                verkoop.Add(perMaand.Item2)
                aankoop.Add(perMaand.Item3)
            Next
            ' A series with only zeros is dropped; if both are dropped, the chart and its spacer
            ' are skipped.
            Dim reeksen As New List(Of (String, String, IList(Of Double)))
            If verkoop.Any(Function(v) v <> 0) Then reeksen.Add(("Verkoop", "#81C019", verkoop))
            If aankoop.Any(Function(v) v <> 0) Then reeksen.Add(("Aankoop", "#E3A21A", aankoop))
            If reeksen.Count > 0 Then
                sp.Children.Add(Projectoverzicht.Kaartje(
                    "Per maand (24 maanden)",
                    "Gefactureerd excl. btw. Ga met de muis over de grafiek voor de bedragen.",
                    Lijngrafiek.Maak(labels, reeksen, Array.Empty(Of (String, String, Double))(), AddressOf Fmt.EuroKort, 170)))
                sp.Children.Add(New Border With {.Height = 14})
            End If
        End If

        ' De soortfilter: enkel de soorten tonen die bij deze relatie
        ' voorkomen.
        Dim soorten As New List(Of String) From {"Alle documenten"}
        ' The option appears when any kind contains "Offerte", while HoortBij matches only
        ' "Offerte" and "Verkoopofferte" exactly.
        If _alle.Any(Function(d) d.Soort.Contains("Offerte") OrElse d.Soort = "Verkoopofferte") Then soorten.Add("Offertes")
        If _alle.Any(Function(d) d.Soort = "Factuur" OrElse d.Soort = "Creditnota") Then soorten.Add("Facturen")
        If _alle.Any(Function(d) d.Soort = "Leveringsbon" OrElse d.Soort = "Werkbon") Then soorten.Add("Leveringsbonnen en werkbonnen")
        If _alle.Any(Function(d) d.Soort = "Project") Then soorten.Add("Projecten")
        If _alle.Any(Function(d) d.Soort = "Klantbestelling") Then soorten.Add("Klantbestellingen")
        If _alle.Any(Function(d) d.Soort = "Bestelbon") Then soorten.Add("Bestelbonnen")
        ' StartsWith covers both "Aankoopfactuur" and "Aankoop-creditnota", the same test HoortBij
        ' uses.
        If _alle.Any(Function(d) d.Soort.StartsWith("Aankoop")) Then soorten.Add("Aankoopfacturen")
        ' Set before any handler is attached, so this does not filter yet; the explicit Filter
        ' call below fills the grid.
        _soort.ItemsSource = soorten
        _soort.SelectedIndex = 0

        ' Zoekrij onder de kaarten, net boven de tabel.
        Dim zoekrij As New Grid With {
            .ColumnDefinitions = New ColumnDefinitions("*,Auto,Auto,Auto"),
            .Margin = New Thickness(0, 0, 0, 8)}
        zoekrij.Children.Add(Ouder.Los(_zoek))
        Grid.SetColumn(_soort, 1)
        zoekrij.Children.Add(Ouder.Los(_soort))
        Grid.SetColumn(_open, 2)
        zoekrij.Children.Add(Ouder.Los(_open))
        ' Nothing when the user may add no document kind; in that case column 3 stays empty.
        Dim knop = NieuwKnop(isKlant, isLeverancier)
        If knop IsNot Nothing Then
            Grid.SetColumn(knop, 3)
            zoekrij.Children.Add(knop)
        End If

        ' The columns are built here rather than in the constructor, because the role column
        ' depends on the loaded data.
        _grid.Columns.Clear()
        _grid.Columns.Add(Kolom.Tekst("Soort", "SoortTekst", 140, 0, Nothing))
        _grid.Columns.Add(Kolom.Tekst("Nummer", "Nummer", 110, 0, Nothing))
        _grid.Columns.Add(Kolom.Tekst("Datum", "Datum", 108, 0, "{0:dd/MM/yyyy}"))
        _grid.Columns.Add(Kolom.Lang("Omschrijving / referentie", "Omschrijving", 200, Nothing, 3, True))
        _grid.Columns.Add(Kolom.Tekst("Project", "ProjectId", 95, 0, Nothing))
        _grid.Columns.Add(Kolom.Tekst("Status", "Status", 130, 0, Nothing))
        _grid.Columns.Add(Kolom.Badge(Of Relatiedocument)(VertaalFuncties.Vt("Toestand", "relatiedocumenten"), Function(d) d.Toestand, 140))
        ' A three-part format for positive, negative and zero values: 1234.5 shows as € 1,235 with
        ' the current culture's separator, a negative value gets a leading minus sign, and zero
        ' shows € 0.
        _grid.Columns.Add(Kolom.Rechts("Excl. btw", "Bedrag", "{0:€ #,##0;−€ #,##0;€ 0}", 105, False))
        _grid.Columns.Add(Kolom.Rechts(VertaalFuncties.Vt("Open", "saldo"), "Open", "{0:€ #,##0;−€ #,##0;€ 0}", 95, False))
        ' De rolkolom enkel tonen wanneer er gemengde rollen in zitten; bij
        ' één enkele rol is de kolom alleen lawaai.
        If (isKlant AndAlso isLeverancier) OrElse _alle.Any(Function(d) d.Rol = "Voor klant") Then
            _grid.Columns.Add(Kolom.Tekst(VertaalFuncties.Vt("Als", "rol"), "RolTekst", 95, 0, Nothing))
        End If
        EnterOpent.Aan(_grid)
        ' A double-tap anywhere in the grid opens the selected row; Open does nothing when no row
        ' is selected.
        AddHandler _grid.DoubleTapped, Sub() Open()
        ' Each of these three changes reruns Filter over the full _alle list, never over the
        ' previous result.
        AddHandler _zoek.TextChanged, Sub() Filter()
        AddHandler _soort.SelectionChanged, Sub() Filter()
        AddHandler _open.IsCheckedChanged, Sub() Filter()
        ' A starting height only; the SizeChanged handler below replaces it once the scroller has
        ' been measured.
        _grid.Height = 540
        ' Zoekrij, teller en tabel onder elkaar.
        Dim lijst As New Grid With {.RowDefinitions = New RowDefinitions("Auto,Auto,Auto")}
        lijst.Children.Add(zoekrij)
        _aantal.Margin = New Thickness(0, 0, 0, 6)
        Grid.SetRow(_aantal, 1)
        lijst.Children.Add(Ouder.Los(_aantal))
        Grid.SetRow(_grid, 2)
        lijst.Children.Add(Ouder.Los(_grid))
        sp.Children.Add(lijst)
        ' Fills the grid and the count line before the user has touched any filter.
        Filter()

        Dim scroller As New ScrollViewer With {
            .Content = sp, .Padding = New Thickness(0, 10, 14, 4)}
        ' De tabel krijgt eerst een vaste hoogte (540); zodra de scroller
        ' zijn maat kent, krijgt ze de vrije hoogte, met een minimum van 240.
        AddHandler scroller.SizeChanged, Sub()
                                             ' The 40 covers padding and margins. A scroller of
                                             ' 800 with a 34 search row and a 20 count line gives
                                             ' 706. Any positive result below 240 is raised to
                                             ' 240, and a zero or negative result, before layout,
                                             ' leaves the height unchanged.
                                             Dim vrij = scroller.Bounds.Height - zoekrij.Bounds.Height -
                                                        _aantal.Bounds.Height - 40
                                             If vrij > 0 Then _grid.Height = Math.Max(240, vrij)
                                         End Sub
        ' Caught on the tunnelling route, before the grid handles the wheel itself: each wheel
        ' event asks the enclosing scroller to bring the grid into view, so the page scrolls
        ' toward the table first.
        _grid.AddHandler(Of PointerWheelEventArgs)(PointerWheelChangedEvent,
            Sub(s, e) _grid.BringIntoView(), RoutingStrategies.Tunnel, False)
        ' Replaces the loading placeholder.
        Content = scroller
    End Sub

    ' Maakt een kaartje klikbaar: hand bij de muis, de uitleg als tooltip
    ' en de actie bij een klik.
    Private Function Klik(c As Control, actie As Action, uitleg As String) As Control
        ' Returns the same control, so a card can be wrapped inline where it is added. Any pointer
        ' press runs the action.
        c.Cursor = New Cursor(StandardCursorType.Hand)
        ToolTip.SetTip(c, uitleg)
        AddHandler c.PointerPressed, Sub() actie()
        Return c
    End Function

    ' Het filter instellen van buitenaf, door het klikken op een kaartje.
    Private Sub Toon(soort As String, enkelOpen As Boolean)
        ' IndexOf returns -1 when the card's group has no option, and Math.Max then falls back to
        ' index 0, "Alle documenten". The explicit Filter call still refreshes when neither
        ' control's value actually changed.
        Dim lijst = TryCast(_soort.ItemsSource, List(Of String))
        If lijst IsNot Nothing Then _soort.SelectedIndex = Math.Max(0, lijst.IndexOf(soort))
        _open.IsChecked = enkelOpen
        Filter()
    End Sub

    ' Filtert op de soortgroep, de zoektekst en (indien aangevinkt) wat
    ' nog openstaat, en toont het aantal en de totalen.
    Private Sub Filter()
        ' Before loading finishes there is nothing to filter.
        If _alle Is Nothing Then Return
        Dim keuze = If(TryCast(_soort.SelectedItem, String), "Alle documenten")
        ' Empty or blank text gives no words, and All over an empty set is True, so every row
        ' passes.
        Dim zoek = (If(_zoek.Text, "")).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim passend = _alle.Where(Function(d)
                                      If Not HoortBij(d, keuze) Then Return False
                                      ' IsChecked is nullable; comparing with True treats an
                                      ' undetermined state as unchecked.
                                      If _open.IsChecked = True AndAlso Not IsOpen(d) Then Return False
                                      ' Each word must occur, case-insensitively, somewhere in the
                                      ' joined text of kind, number, description, project, status,
                                      ' raw and translated state, and role. "offerte lopend" keeps
                                      ' only rows that contain both words.
                                      Return zoek.All(Function(w) String.Join(" ", d.Soort, d.SoortTekst, d.Nummer, d.Omschrijving, d.ProjectId,
                                                     d.Status, d.Toestand, VertaalFuncties.Vt(d.Toestand, "badge"), d.Rol, d.RolTekst).Contains(w, StringComparison.OrdinalIgnoreCase))
                                  End Function).ToList()
        ' Projects are left out of the excl.-btw total but not out of the open sum. Rows of 100,
        ' 200 and a 500 project give "3 documenten · € 300". The open part appears only if some
        ' row has a nonzero balance.
        _grid.ItemsSource = passend
        ' Projecten tellen niet mee in het totaal excl. btw.
        _aantal.Text = VertaalFuncties.VtF($"{passend.Count} documenten · {Fmt.Euro(passend.Where(Function(d) d.Soort <> "Project").Sum(Function(d) d.Bedrag))} excl. btw") &
            If(passend.Any(Function(d) d.Open <> 0), VertaalFuncties.VtF($" · open {Fmt.Euro(passend.Sum(Function(d) d.Open))}"), "") &
            VertaalFuncties.Vt(" · dubbelklik opent het document")
    End Sub

    ' Een knop met menu voor een nieuw document voor deze relatie, met
    ' enkel de soorten waarvoor de gebruiker mag toevoegen.
    Private Function NieuwKnop(klant As Boolean, leverancier As Boolean) As Control
        Dim menu As New MenuFlyout()
        ' Adds a menu item only when the user holds add access for that right number. The view is
        ' built only on click, through maak, and is opened from the enclosing fiche.
        Dim item = Sub(tekst As String, recht As Integer, maak As Func(Of Control))
                       If _diensten.Mag(recht, Aanmelding.Toegang.Toevoegen) Then
                           Dim mi As New MenuItem With {.Header = tekst}
                           AddHandler mi.Click, Sub()
                                                    Dim fiche = Me.FindAncestorOfType(Of RelatieFicheView)(False)
                                                    _diensten.GaMetTerug(maak, fiche)
                                                End Sub
                           menu.Items.Add(mi)
                       End If
                   End Sub
        ' Verkoopdocumenten krijgen deze relatie alvast als klant.
        Dim alsVoorKlant = Function(v As VerkoopdocumentView) As Control
                      v.VoorKlant = _relatieId
                      Return v
                  End Function
        ' Sales kinds are offered to customers, and also to relations with neither role; only a
        ' pure supplier loses them.
        If klant OrElse Not leverancier Then
            item("Werkbon", 71, Function() alsVoorKlant(VerkoopdocumentView.Werkbon(_diensten, "")))
            item("Leveringsbon", 34, Function() alsVoorKlant(VerkoopdocumentView.Leveringsbon(_diensten, "")))
            item("Verkoopofferte", 51, Function() alsVoorKlant(VerkoopdocumentView.Offerte(_diensten, "")))
            item("Orderbevestiging", 36, Function() alsVoorKlant(VerkoopdocumentView.Orderbevestiging(_diensten, "")))
            item("Factuur", 14, Function() alsVoorKlant(VerkoopdocumentView.Factuur(_diensten, "", FactuurSoort.Verkoop)))
        End If
        If leverancier Then
            ' Unlike the Bestelbon branch in Maak, the relation id is passed here, so the new
            ' order already names this supplier.
            item("Bestelbon", 35, Function() New BestelbonView(_diensten, "", _relatieId, ""))
        End If
        ' Without any permitted item, no button is shown at all.
        If menu.Items.Count = 0 Then Return Nothing
        Dim knop As New Button With {.Content = "+  Nieuw  ▾", .Margin = New Thickness(12, 0, 0, 0),
                                     .VerticalAlignment = VerticalAlignment.Stretch}
        knop.Classes.Add("Primary")
        ToolTip.SetTip(knop, "Een nieuw document voor deze relatie: de klant staat er al in.")
        ' The flyout opens anchored to the button on each click.
        AddHandler knop.Click, Sub() menu.ShowAt(knop)
        Return knop
    End Function

    Private Sub Open()
        Dim d = TryCast(_grid.SelectedItem, Relatiedocument)
        If d Is Nothing Then Return
        ' Customer orders get a message in the count line instead; the next Filter call restores
        ' the count.
        If Not KanOpenen(d) Then
            _aantal.Text = VertaalFuncties.VtF($"{VertaalFuncties.Vt(d.Soort)} {d.Nummer} open je (nog) in TALTENIX.")
            Return
        End If
        ' Geopend vanuit de fiche, zodat men daar naar terugkeert.
        Dim fiche = Me.FindAncestorOfType(Of RelatieFicheView)(False)
        ' Maak is passed as a function, so the view is created only when GaMetTerug navigates,
        ' from the enclosing RelatieFicheView that is looked up here.
        _diensten.GaMetTerug(Function() Maak(_diensten, d), fiche)
    End Sub

    ''' <summary>
    ''' Shared and Friend, so other screens can apply the same rule as this list.
    ''' </summary>
    Friend Shared Function KanOpenen(d As Relatiedocument) As Boolean
        ' Klantbestellingen openen (nog) niet vanuit deze lijst.
        Return d.Soort <> "Klantbestelling"
    End Function

    ''' <summary>
    ''' Returns Nothing for any kind not listed, including Klantbestelling, and for a purchase
    ''' document whose Sleutel is not an integer. Purchase documents are opened by Sleutel; every
    ''' other kind is opened by Nummer.
    ''' </summary>
    Friend Shared Function Maak(_diensten As Diensten, d As Relatiedocument) As Control
        Dim doc As Control = Nothing
        Select Case d.Soort
            Case "Factuur" : doc = VerkoopdocumentView.Factuur(_diensten, d.Nummer, FactuurSoort.Verkoop)
            Case "Creditnota" : doc = VerkoopdocumentView.Factuur(_diensten, d.Nummer, FactuurSoort.Creditnota)
            Case "Leveringsbon" : doc = VerkoopdocumentView.Leveringsbon(_diensten, d.Nummer)
            Case "Werkbon" : doc = VerkoopdocumentView.Werkbon(_diensten, d.Nummer)
            Case "Verkoopofferte" : doc = VerkoopdocumentView.Offerte(_diensten, d.Nummer)
            ' Plain "Offerte" opens in its own view, while "Verkoopofferte" opens through
            ' VerkoopdocumentView.
            Case "Offerte" : doc = New OfferteView(_diensten, d.Nummer, False)
            Case "Project" : doc = New ProjectFicheView(_diensten, d.Nummer, Nothing)
            Case "Bestelbon" : doc = New BestelbonView(_diensten, d.Nummer, 0, "")
            Case "Aankoopfactuur", "Aankoop-creditnota"
                Dim id As Integer
                If Integer.TryParse(d.Sleutel, id) Then doc = New AankoopfactuurView(_diensten, id)
        End Select
        Return doc
    End Function

    ' Binnen welke soorten een document valt, volgens de groepssleutels
    ' van de filterkeuzelijst.
    Private Shared Function HoortBij(d As Relatiedocument, soort As String) As Boolean
        Select Case soort
            Case "Offertes" : Return d.Soort = "Offerte" OrElse d.Soort = "Verkoopofferte"
            Case "Facturen" : Return d.Soort = "Factuur" OrElse d.Soort = "Creditnota"
            Case "Leveringsbonnen en werkbonnen" : Return d.Soort = "Leveringsbon" OrElse d.Soort = "Werkbon"
            Case "Projecten" : Return d.Soort = "Project"
            Case "Klantbestellingen" : Return d.Soort = "Klantbestelling"
            Case "Bestelbonnen" : Return d.Soort = "Bestelbon"
            Case "Aankoopfacturen" : Return d.Soort.StartsWith("Aankoop")
            Case Else : Return True
        End Select
    End Function

    ' Wat nog openstaat: offertes en projecten zolang ze lopen,
    ' klantbestellingen zolang ze open zijn, de rest zolang er een saldo
    ' openstaat.
    Private Shared Function IsOpen(d As Relatiedocument) As Boolean
        ' Offers and projects count as open only while their state is "Lopend", and customer
        ' orders only while it is "Open". Every other kind uses the balance: 0.004 counts as
        ' settled, and -12.50, a credit, counts as open.
        If d.Soort = "Offerte" OrElse d.Soort = "Verkoopofferte" OrElse d.Soort = "Project" Then Return d.Toestand = "Lopend"
        If d.Soort = "Klantbestelling" Then Return d.Toestand = "Open"
        Return Math.Abs(d.Open) > 0.005
    End Function

End Class
