' Builds three tabs of the accounting view: purchases fetched from the package, the package's
' relations, and a read-only comparison of invoices and credit notes with the package. Each tab
' method clears and refills the columns of a grid held in a field, wires its buttons and returns a
' panel of toolbar, grid and a bottom panel with a message text. Handlers on controls kept in
' fields are removed before being added, so a tab can be built again without firing twice; buttons
' made inside a method are new each time. The actual loading, fetching and flag changes run in
' awaited async methods, while this code keeps the counts, button states and summary texts in step
' with the rows.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Aanmelding
Imports PrivoNix.Afdrukken
Imports PrivoNix.Aankoop
Imports PrivoNix.Boekhouding
Imports System.Collections.ObjectModel
Imports System.IO

Partial Public Class BoekhoudingView
    Inherits UserControl

#Region "Aankopen"

    ''' <summary>
    ''' The import button shows only when editing is allowed, the passed capabilities contain the
    ''' package-purchase flag and the service grants Toegang.Zetten for 79; all three must hold.
    ''' </summary>
    Private Function AankopenTab(kan As Mogelijkheden) As Control
        Dim ophalen = Knop("Ophalen uit het pakket", False)
        AddHandler ophalen.Click,
            Async Sub(s, e)
                Await LaadAankopenAsync()
            End Sub
        Dim werkbalk = Rij(Kaart.CreateTextBlock("Vanaf"), _purchaseFrom, ophalen)

        ' Het overzicht.
        _aGrid.Columns.Clear()
        ' Ticking a row recounts at once, so the import button's label, enabled state and the
        ' message follow every tick.
        _aGrid.Columns.Add(Kolom.Vink("", "Kiezen", Sub() TelAankopen(), 44))
        ' Bindings go through "Item." because the rows are KiesRij wrappers around PakketAankoop,
        ' while "Melding" is read from the wrapper itself.
        _aGrid.Columns.Add(Kolom.Lang("Leverancier", "Item.Leverancier", 160, Nothing, 2, False))
        _aGrid.Columns.Add(Kolom.Tekst("Factuurnr.", "Item.Factuurnummer", 150, 0, Nothing))
        _aGrid.Columns.Add(Kolom.Tekst("Datum", "Item.Datum", 130, 0, "{0:dd/MM/yyyy}"))
        _aGrid.Columns.Add(Kolom.Rechts("Incl. btw", "Item.Incl", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 130, False))
        _aGrid.Columns.Add(Kolom.Badge(Of KiesRij(Of PakketAankoop))("", Function(r) r.Item.Toestand, 100))
        _aGrid.Columns.Add(Kolom.Tekst("Journaal", "Item.Journaal", 120, 0, Nothing))
        _aGrid.Columns.Add(Kolom.Lang("Opmerking", "Melding", 150, Nothing, 2, False))
        _aGrid.ItemsSource = _aankopen
        EnterOpent.Aan(_aGrid)

        ' RemoveHandler on a handler that is not attached does nothing, so this pair leaves
        ' exactly one double-tap handler however often the tab is built.
        RemoveHandler _aGrid.DoubleTapped, AddressOf AankoopDubbelgetikt
        AddHandler _aGrid.DoubleTapped, AddressOf AankoopDubbelgetikt

        ' Clearing first leaves "Primary" as the button's only class, even when the tab is built a
        ' second time.
        _purchaseImportButton.Classes.Clear()
        _purchaseImportButton.Classes.Add("Primary")
        _purchaseImportButton.IsVisible = _magDoen AndAlso kan.HasFlag(Mogelijkheden.AankoopVaPakket) AndAlso _diensten.Mag(79, Toegang.Zetten)
        RemoveHandler _purchaseImportButton.Click, AddressOf OnBinnenhalenClick
        AddHandler _purchaseImportButton.Click, AddressOf OnBinnenhalenClick

        Dim vink = Knop("Alle nieuwe aanvinken", False)
        ' Only purchases with an empty journal are ticked: these are the ones counted as not yet
        ' in TALTENIX.
        AddHandler vink.Click, Sub(s, e) VinkAankopen(Function(r) r.Item.Journaal = "")
        Dim ontvink = Knop("Niets aanvinken", False)
        ' A rule that answers False for every row unticks them all.
        AddHandler ontvink.Click, Sub(s, e) VinkAankopen(Function(r) False)

        Dim pdf = Knop("PDF bekijken", False)
        ' The selected purchase's PDF from the package, as a double tap shows it.
        AddHandler pdf.Click, Async Sub(s, e) Await ToonAankoopPdfAsync()

        Dim onderPaneel As New StackPanel With {.Spacing = 6, .Margin = New Thickness(0, 10, 0, 0)}
        _aVerder.Classes.Add("Secondary")
        ToolTip.SetTip(_aVerder, "Naar de aankoopfacturen zonder goedkeurder: daar wijs je de goedkeurders toe (de projectleider wordt voorgesteld).")
        RemoveHandler _aVerder.Click, AddressOf OnVerderClick
        AddHandler _aVerder.Click, AddressOf OnVerderClick
        onderPaneel.Children.Add(Rij(vink, ontvink, pdf, _purchaseImportButton, _aVerder))
        onderPaneel.Children.Add(Ouder.Los(_aMelding))
        ' Starting text only; the first recount replaces it with the counts.
        _aMelding.Text = "Klik op 'Ophalen uit het pakket'. Daarna staan ze in de aankoopfacturen, klaar voor de goedkeuring."

        Return Paneel(werkbalk, _aGrid, onderPaneel)
    End Function

    Private Async Sub AankoopDubbelgetikt(s As Object, e As Avalonia.Input.TappedEventArgs)
        ' A double tap with no selected row, for example on an empty grid, opens nothing.
        If _aGrid.SelectedItem Is Nothing Then
            Exit Sub
        End If

        Await ToonAankoopPdfAsync()
    End Sub

    Private Sub OnVerderClick(s As Object, e As Avalonia.Interactivity.RoutedEventArgs)
        ' The module hook is optional and skipped when unset; the navigation to purchase invoices
        ' without an approver happens either way.
        _diensten.ToonModule?.Invoke("Aankoopfacturen")
        _diensten.Ga(New AankoopfacturenView(_diensten, AankoopfactuurFilter.ZonderGoedkeurder, ""))
    End Sub

    Private Async Sub OnBinnenhalenClick(s As Object, e As Avalonia.Interactivity.RoutedEventArgs)
        Await BinnenhalenAsync()
    End Sub

    ''' <summary>Opent de gekozen PDF met het standaardprogramma van het systeem en roept daarna <paramref name="na"/> op.</summary>
    Private Function ToonPdfVenster(titel As String, pad As String, na As Action) As Task
        ' UseShellExecute lets the operating system pick the program tied to the file type. Start
        ' returns once the program is launched, so the callback runs right after a successful
        ' start, not when the viewer closes; on any error it is skipped and the reason lands in
        ' the purchases message.
        Try
            Process.Start(New ProcessStartInfo(pad) With {.UseShellExecute = True})
            na?.Invoke()
        Catch ex As Exception
            _aMelding.Text = Vt("De PDF tonen lukte niet: ") & ex.Message
        End Try
        ' The work is synchronous, so an already completed task is returned to keep the awaitable
        ' signature.
        Return Task.CompletedTask
    End Function

    ''' <summary>
    ''' Every row's tick is overwritten, earlier manual ticks included. With the "all new" rule a
    ''' row whose journal is "AK" ends unticked and a row with an empty journal ends ticked; the
    ''' recount then runs once, not per row.
    ''' </summary>
    Private Sub VinkAankopen(regel As Func(Of KiesRij(Of PakketAankoop), Boolean))
        For Each r In _aankopen
            r.Kiezen = regel(r)
        Next

        TelAankopen()
    End Sub

    ''' <summary>
    ''' Example: 12 rows, 5 with an empty journal, 3 ticked give the label "Binnenhalen in TALTENIX
    ''' (3)", an enabled button and "12 aankopen in het pakket, 5 nog niet in TALTENIX." With
    ''' nothing ticked the count suffix is left off and the button is disabled.
    ''' </summary>
    Private Sub TelAankopen()
        Dim gekozen As Integer = _aankopen.Where(Function(r) r.Kiezen).Count
        Dim nieuw As Integer = _aankopen.Where(Function(r) r.Item.Journaal = "").Count

        _purchaseImportButton.Content = Vt("Binnenhalen in TALTENIX") & If(gekozen > 0, $" ({gekozen})", "")
        _purchaseImportButton.IsEnabled = gekozen > 0
        _aMelding.Text = VtF($"{_aankopen.Count} aankopen in het pakket, {nieuw} nog niet in TALTENIX.")
    End Sub

#End Region
#Region "Relaties"

    ''' <summary>
    ''' Unlike the purchases grid, these columns bind straight to the relation's properties, and the
    ''' grid's items are not set here.
    ''' </summary>
    Private Function RelatiesTab() As Control
        Dim ophalen = Knop("Ophalen uit het pakket", False)
        AddHandler ophalen.Click,
            Async Sub(s, e)
                Await LaadRelatiesAsync()
            End Sub

        ' Het overzicht.
        _rGrid.Columns.Clear()
        _rGrid.Columns.Add(Kolom.Tekst("Code", "Code", 120, 0, Nothing))
        _rGrid.Columns.Add(Kolom.Lang("Naam in het pakket", "Naam", 160, Nothing, 2, False))
        _rGrid.Columns.Add(Kolom.Tekst("Btw", "Btw", 150, 0, Nothing))
        _rGrid.Columns.Add(Kolom.Tekst("Gemeente", "Gemeente", 130, 0, Nothing))
        _rGrid.Columns.Add(Kolom.Lang("In TALTENIX", "RelatieNaam", 160, Nothing, 2, False))
        _rGrid.Columns.Add(Kolom.Tekst("Gevonden op", "GevondenOp", 120, 0, Nothing))

        ' Dan pas de knoppen.
        Dim vervlecht = Knop("Code als klantnummer overnemen", False)
        ToolTip.SetTip(vervlecht, "De code uit het pakket wordt het klantnummer van de TALTENIX-relatie (zoals de oude tool het deed). Zo vinden factuur en pakket elkaar.")
        ' The button shows only with editing allowed and Toegang.Veranderen granted for 11.
        vervlecht.IsVisible = _magDoen AndAlso _diensten.Mag(11, Toegang.Veranderen)
        AddHandler vervlecht.Click,
            Async Sub(s, e)
                ' The pairs come from the grid's selected rows, each wrapped in a new KiesRij.
                Dim keuzes = KeuzesUit(Of PakketRelatie)(_rGrid)
                ' The confirmation and the updates are reached only with at least one chosen pair.
                If keuzes.Count = 0 Then
                    Await Dialoog.VraagAsync(Me, "Niets gekozen",
                        "Vink eerst ten minste één paar (pakketcode – TALTENIX-relatie) aan.", "OK")
                    Exit Sub
                End If
                ' Only an explicit Doorgaan goes on. Any other answer, including closing the box,
                ' stops before anything is written.
                If Await Dialoog.VraagAsync(Me, "Code als klantnummer overnemen",
                        $"De pakketcode wordt het klantnummer van de gekozen TALTENIX-relaties ({keuzes.Count}). Doorgaan?",
                        "Annuleren", "Doorgaan") <> 1 Then
                    Exit Sub
                End If

                ' Counts only pairs the service accepted, that is, answered with an empty string.
                Dim gedaan = 0
                For Each keuze In keuzes
                    Dim r = keuze.Item
                    ' Each pair is handled on its own. A call that throws drops only that pair,
                    ' and the loop goes on with the next.
                    Try
                        ' The service skips a code that already hangs at another relation (never
                        ' twice) and a relation that no longer exists; only the customer number
                        ' takes the package code. Such pairs answer with a message and are not
                        ' counted, so the reported number can be lower than the number chosen.
                        If Await _diensten.Boekhouding.KoppelRelatieAsync(Koppeling.Bedrijf, r.RelatieId, r.Code) <> "" Then
                            Continue For
                        End If
                        gedaan += 1
                    Catch
                        ' weg met deze rij
                    End Try
                Next
                ' The relations are reloaded after the updates, so the new customer numbers
                ' show up without restarting.
                Await LaadRelatiesAsync()
                ' The count is reported even when it is zero, and the same text is shown in a
                ' dialog.
                _rMelding.Text = $"{gedaan} relaties vervlochten: de pakketcode staat nu als klantnummer in TALTENIX."
                Await Dialoog.VraagAsync(Me, "Vervlochten", _rMelding.Text, "OK")
            End Sub

        Dim onderPaneel As New StackPanel With {.Spacing = 6, .Margin = New Thickness(0, 10, 0, 0)}
        onderPaneel.Children.Add(Rij(vervlecht))
        onderPaneel.Children.Add(Ouder.Los(_rMelding))

        Return Paneel(Rij(ophalen), _rGrid, onderPaneel)
    End Function

#End Region
    ''' <summary>
    ''' Without chosen dates the comparison runs from 1 January to 31 December of the current year,
    ''' and those dates are written into the date fields.
    ''' </summary>
    Private Function VergelijkTab() As Control
        ' The package name is fixed when the tab is built and reused in the button, tooltips, a
        ' column header and the export title; without a package it reads "het pakket".
        Dim pakketNaam As String = If(Me.Pakket?.Naam, "het pakket")
        Dim vergelijken = Knop($"Vergelijken met {pakketNaam}", True)
        AddHandler vergelijken.Click,
            Async Sub(s, e)
                Await Vergelijk(If(_compareFrom.SelectedDate, New Date(Date.Today.Year, 1, 1)), If(_compareTo.SelectedDate, New Date(Date.Today.Year, 12, 31)), pakketNaam)
            End Sub
        ' Toggling the checkbox only refilters the rows already compared; nothing is read again.
        RemoveHandler _cEnkel.IsCheckedChanged, AddressOf EnkelGewijzigd
        AddHandler _cEnkel.IsCheckedChanged, AddressOf EnkelGewijzigd
        Dim uitleg = Kaart.CreateTextBlock(VtF($"Zet de facturen en creditnota's van de periode in TALTENIX naast die in {pakketNaam}: staat elke factuur erin, met hetzelfde bedrag, ") &
                    VtF($"dezelfde btw en klant, en klopt het vinkje 'doorgeboekt'? Er wordt enkel gelezen, in TALTENIX en in {pakketNaam}."), "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        uitleg.Margin = New Thickness(0, 0, 0, 8)
        Dim werkbalk As New StackPanel()
        werkbalk.Children.Add(uitleg)
        werkbalk.Children.Add(Rij(Kaart.CreateTextBlock("Van"), _compareFrom, Kaart.CreateTextBlock("tot"), _compareTo, _cEnkel, vergelijken))

        _cGrid.Columns.Clear()
        ' The first column shows each row's outcome as a badge; the outcome also drives the
        ' grouping in the summary.
        _cGrid.Columns.Add(Kolom.Badge(Of VergelijkRij)("", Function(r) r.Uitkomst, 150))
        _cGrid.Columns.Add(Kolom.Tekst("Nummer", "Nummer", 110))
        _cGrid.Columns.Add(Kolom.Tekst("Soort", "SoortTekst", 95))
        _cGrid.Columns.Add(Kolom.Tekst("Datum", "Datum", 100, , "{0:dd/MM/yyyy}"))
        _cGrid.Columns.Add(Kolom.Lang("Klant", "Klant", 140))
        _cGrid.Columns.Add(Kolom.Rechts("TALTENIX", "TaltenixIncl", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 120))
        _cGrid.Columns.Add(Kolom.Rechts(pakketNaam, "PakketIncl", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 120))
        _cGrid.Columns.Add(Kolom.Rechts("Verschil", "Verschil", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 100))
        _cGrid.Columns.Add(Kolom.Lang("Uitleg", "Uitleg", 220, Nothing, 3, True))
        ' The grid starts on the full row collection; the filter can swap it for a filtered list.
        _cGrid.ItemsSource = _cRijen

        ' Dan pas de knoppen.
        Dim doorgeboekt = Knop("Vinkje doorgeboekt zetten")
        ' Both flag buttons only show when editing is allowed; the export button always shows.
        ToolTip.SetTip(doorgeboekt, $"Voor de gekozen rijen die al in {pakketNaam} staan maar in TALTENIX niet aangevinkt zijn: aanvinken, zodat ze niet nog eens vertrekken.")
        doorgeboekt.IsVisible = _magDoen
        AddHandler doorgeboekt.Click,
            Async Sub(s, e)
                Await VinkjeZettenAsync()
            End Sub
        Dim terugdraaien = Knop("Vinkje doorgeboekt weg")
        ToolTip.SetTip(terugdraaien, $"Voor de gekozen rijen die in TALTENIX aangevinkt zijn maar niet in {pakketNaam} staan: weer op 'nog niet doorgeboekt', zodat je ze opnieuw kan doorboeken.")
        terugdraaien.IsVisible = _magDoen
        AddHandler terugdraaien.Click,
            Async Sub(s, e)
                Await VinkjeWegAsync()
            End Sub
        Dim excel = Knop("Excel")
        ' The export is titled with the package name captured when the tab was built.
        AddHandler excel.Click, Async Sub(s, e) Await VergelijkingNaarExcel(pakketNaam)

        Dim onderPaneel As New StackPanel With {.Spacing = 6, .Margin = New Thickness(0, 10, 0, 0)}
        onderPaneel.Children.Add(Rij(doorgeboekt, terugdraaien, excel))
        onderPaneel.Children.Add(Ouder.Los(_cMelding))

        Return Paneel(werkbalk, _cGrid, onderPaneel)
    End Function

    ''' <summary>Zet de gegeven periode in de datumvakken en vergelijkt; zonder datums geldt de periode die er al staat.</summary>
    Private Async Function Vergelijk(Optional van As Date? = Nothing, Optional tot As Date? = Nothing, Optional pakketNaam As String = Nothing) As Task
        ' Only given dates overwrite the fields; a missing one keeps what the user already chose.
        If van.HasValue Then _compareFrom.SelectedDate = van
        If tot.HasValue Then _compareTo.SelectedDate = tot
        Await VergelijkAsync()
    End Function

    Private Function VergelijkingNaarExcel(pakketNaam As String) As Task
        Return TabelExport.ExporteerAsync(_cGrid, Nothing, "Vergelijking met " & pakketNaam)
    End Function

    ''' <summary>De gekozen rijen van het overzicht die van soort <typeparamref name="T"/> zijn.</summary>
    Private Shared Function KeuzesUit(Of T)(grid As DataGrid) As List(Of KiesRij(Of T))
        ' OfType drops any selected item not of type T, so a mixed or empty selection yields only
        ' the matching rows or an empty list.
        Return grid.SelectedItems.OfType(Of T).Select(Function(x) New KiesRij(Of T)(x)).ToList
    End Function

    Private Sub EnkelGewijzigd(s As Object, e As Avalonia.Interactivity.RoutedEventArgs)
        ToonVergelijking()
    End Sub

    Private Sub ToonVergelijking()
        ' An undetermined checkbox counts as unchecked, so all rows show.
        Dim enkelOnderzoeken As Boolean = _cEnkel.IsChecked.GetValueOrDefault
        ' The filtered view is a snapshot list: it does not follow later changes to the rows until
        ' this runs again.
        _cGrid.ItemsSource = If(enkelOnderzoeken, _cRijen.Where(Function(rij) Not rij.IsInOrde).ToList, _cRijen)
        ' The empty check looks at all rows, not the filtered view, so a filter with nothing left
        ' still gives the counts below.
        If _cRijen.Count = 0 Then
            _cMelding.Text = "Geen facturen of creditnota's in deze periode, in TALTENIX noch in het pakket."
            Exit Sub
        End If
        Dim onderzochte As Integer = _cRijen.Where(Function(r) Not r.IsInOrde).Count
        ' Groups not in order sort first (key 0 before 1), then larger groups first. Example: 10
        ' rows not in order split 6 and 4 over outcomes X and Y, plus 30 in order, give "6 x · 4 y
        ' · 30 …", each outcome name in lower case.
        Dim tekst As String = String.Join(" · ",
                                          _cRijen.GroupBy(Function(r) r.Uitkomst).OrderBy(Function(g) If(Vergelijking.IsInOrde(g.Key), 1, 0)).
                                              ThenByDescending(Function(g) g.Count).
                                              Select(Function(g) $"{g.Count} {Vt(g.Key).ToLowerInvariant}"))
        ' The ending depends on the count not in order: zero adds "Alles klopt.", otherwise only
        ' the filtered view adds how many are shown above.
        _cMelding.Text = VtF($"{_cRijen.Count} vergeleken: {tekst}.") &
                         If(onderzochte = 0, Vt(" Alles klopt."),
                         If(enkelOnderzoeken, VtF($" Hierboven de {onderzochte} die niet kloppen."), ""))
    End Sub
End Class
