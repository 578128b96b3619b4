' Builds the payment screen in code and drives it through the Betaalbestanden service. On load it
' fetches the paying accounts, the payable invoices and the earlier payment files in parallel. It
' wraps each invoice in a TeBetalenRij for the upper grid and shows the file summaries in the
' lower grid. Ticking rows or toggling netting runs TelGekozen, which rebuilds the summary line
' and decides whether the create button is enabled. Creating a file, marking one paid and
' withdrawing one each call the service, report in the shared message line and then reload
' everything through LaadAsync, so the grids show the service's state rather than local edits.
Imports System.Collections.ObjectModel
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Platform.Storage
Imports PrivoNix.Aankoop

''' <summary>Het scherm Betalen: uit de goedgekeurde, niet-betaalde facturen een betaalbestand
''' samenstellen, bewaren, op de bank laden, en daarna markeren wat betaald is. Alle beslissingen
''' en bedragen zitten in de dienst Betaalbestanden; dit scherm tekent en stuurt aan.</summary>
Public Class BetalenView
    Inherits UserControl

    Private ReadOnly _diensten As Diensten
    Private ReadOnly _rijen As New ObservableCollection(Of TeBetalenRij)
    Private ReadOnly _grid As DataGrid
    Private ReadOnly _bestanden As DataGrid
    Private ReadOnly _rekening As ComboBox
    Private ReadOnly _datum As CalendarDatePicker
    Private ReadOnly _versie As ComboBox
    Private ReadOnly _verrekenen As CheckBox
    Private ReadOnly _totaal As TextBlock
    Private ReadOnly _melding As TextBlock
    Private ReadOnly _maak As Button
    ''' <summary>
    ''' Computed once in the constructor; it hides the create, paid and withdraw buttons, but saving
    ''' a file again stays available to everyone.
    ''' </summary>
    Private ReadOnly _magBetalen As Boolean
    ''' <summary>
    ''' True only while MaakAsync runs, and read by TelGekozen, so a tick made during a build cannot
    ''' re-enable the create button.
    ''' </summary>
    Private _bezig As Boolean

    ''' <summary>
    ''' A fixed culture makes totals use Belgian separators whatever the machine's culture is; for
    ''' example 1234.5 shows as € 1.234,50.
    ''' </summary>
    Private Shared ReadOnly Nl As System.Globalization.CultureInfo =
        System.Globalization.CultureInfo.GetCultureInfo("nl-BE")

    Public Sub New(diensten As Diensten)
        _diensten = diensten
        ' The permission is read only at construction, so a change in rights takes effect only
        ' when the screen is built again.
        _magBetalen = diensten.Mag(79, Aanmelding.Toegang.Bewerken)

        _grid = New DataGrid With {
            .AutoGenerateColumns = False,
            .SelectionMode = DataGridSelectionMode.Single,
            .CanUserSortColumns = True}
        _bestanden = New DataGrid With {
            .AutoGenerateColumns = False,
            .SelectionMode = DataGridSelectionMode.Single,
            .IsReadOnly = True,
            .MaxHeight = 220}
        _rekening = New ComboBox With {.MinWidth = 320}
        _datum = New CalendarDatePicker With {.SelectedDate = Date.Today, .Width = 150}
        ' MaakAsync reads the index, not the text: index 1 selects the 03 schema and any other
        ' index the 09 schema, so reordering these entries changes which version is produced.
        _versie = New ComboBox With {.ItemsSource = {"pain.001.001.09 (standaard)", "pain.001.001.03 (ouder bankpakket)"}, .SelectedIndex = 0}
        _verrekenen = New CheckBox With {.Content = "Creditnota's verrekenen per leverancier", .IsChecked = True}
        _totaal = Kaart.CreateTextBlock("", "Muted")
        _melding = Kaart.CreateTextBlock("", "Muted")
        _melding.TextWrapping = TextWrapping.Wrap
        _maak = New Button With {.Content = "Betaalbestand maken…"}

        Dim terug As New Button With {.Content = "← Aankoopfacturen", .VerticalAlignment = VerticalAlignment.Top, .Margin = New Thickness(0, 0, 12, 0)}
        terug.Classes.Add("Terug")
        ' Navigating back builds a fresh invoice view with the same service container, so this
        ' screen's ticks are not kept.
        AddHandler terug.Click, Sub() _diensten.Ga(New AankoopfacturenView(_diensten))
        Dim kop As New StackPanel With {.Spacing = 4}
        kop.Children.Add(Kaart.CreateTextBlock("Betalen", "PageTitle"))
        Dim ondertitel = Kaart.CreateTextBlock("De aankoopfacturen die financieel goedgekeurd zijn en nog niet betaald. Kies ze, maak een betaalbestand en laad het op in je bankpakket. Zodra de bank betaald heeft, zet je het bestand onderaan op betaald.", "PageSubtitle")
        ondertitel.TextWrapping = TextWrapping.Wrap
        kop.Children.Add(ondertitel)
        Dim koprij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,*"), .Margin = New Thickness(0, 0, 0, 12)}
        koprij.Children.Add(terug)
        Grid.SetColumn(kop, 1)
        koprij.Children.Add(kop)

        Dim balk As New WrapPanel With {.Margin = New Thickness(0, 0, 0, 10)}
        For Each c As Control In {Veld("Betalen van", _rekening), Veld("Uitvoeren op", _datum), Veld("Formaat", _versie)}
            c.Margin = New Thickness(0, 0, 16, 6)
            balk.Children.Add(c)
        Next
        _verrekenen.VerticalAlignment = VerticalAlignment.Bottom
        _verrekenen.Margin = New Thickness(0, 0, 0, 10)
        ToolTip.SetTip(_verrekenen, "Aan: facturen en creditnota's van dezelfde leverancier worden samen één overschrijving voor het verschil. Uit: creditnota's blijven liggen.")
        balk.Children.Add(_verrekenen)
        ' Toggling netting does not change any row here; it only refreshes the summary and the
        ' button state, and the option takes effect in MaakAsync.
        AddHandler _verrekenen.IsCheckedChanged, Sub() TelGekozen()

        ' The tick column calls back after every change, so the total and the create button follow
        ' the selection.
        _grid.Columns.Add(Kolom.Vink("", "Kiezen", Sub() TelGekozen(), 44.0))
        _grid.Columns.Add(Kolom.Tekst("Journaal", "Journaal", 136.0, 0.0, Nothing))
        _grid.Columns.Add(Kolom.Lang("Leverancier", "Leverancier", 140.0, Nothing, 2.0, False))
        _grid.Columns.Add(Kolom.Tekst("Factuurnr.", "Factuurnummer", 150.0, 0.0, Nothing))
        _grid.Columns.Add(Kolom.Tekst("Vervalt", "Vervaldatum", 140.0, 0.0, "{0:dd/MM/yyyy}"))
        _grid.Columns.Add(Kolom.Tekst("IBAN", "Iban", 230.0, 0.0, Nothing))
        _grid.Columns.Add(Kolom.Rechts("Bedrag", "Bedrag", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 135.0, False))
        _grid.Columns.Add(Kolom.Badge(Of TeBetalenRij)("", Function(r) r.Toestand, 118.0))
        _grid.ItemsSource = _rijen
        _maak.Classes.Add("Primary")
        _maak.IsVisible = _magBetalen
        ' MaakAsync catches failures of the service call and of saving inside its own Try and
        ' shows them in the message line.
        AddHandler _maak.Click, Async Sub(s, e) Await MaakAsync()

        Dim acties As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8, .Margin = New Thickness(0, 10, 0, 0)}
        Dim alles As New Button With {.Content = "Alles aanvinken"}
        alles.Classes.Add("Secondary")
        AddHandler alles.Click, Sub() Vink(Function(r) True)
        Dim vervallen As New Button With {.Content = "Enkel vervallen"}
        vervallen.Classes.Add("Secondary")
        ToolTip.SetTip(vervallen, "Vink enkel aan wat vervalt op of voor de uitvoeringsdatum.")
        ' Rows without a due date are never ticked. The cut-off is the chosen execution date, or
        ' today when none is picked, and it is inclusive: with 15/03 chosen, a row due 15/03 is
        ' ticked and one due 16/03 is not.
        AddHandler vervallen.Click, Sub() Vink(Function(r) r.Post.Vervaldatum.HasValue AndAlso r.Post.Vervaldatum.Value <= If(_datum.SelectedDate, Date.Today))
        Dim niets As New Button With {.Content = "Niets aanvinken"}
        niets.Classes.Add("Secondary")
        AddHandler niets.Click, Sub() Vink(Function(r) False)
        For Each knop As Button In {alles, vervallen, niets, _maak}
            acties.Children.Add(knop)
        Next
        _totaal.VerticalAlignment = VerticalAlignment.Center
        acties.Children.Add(_totaal)

        _bestanden.Columns.Add(Kolom.Tekst("Nr.", "Id", 60.0, 0.0, Nothing))
        _bestanden.Columns.Add(Kolom.Tekst("Gemaakt", "Gemaakt", 140.0, 0.0, "{0:dd/MM/yyyy HH:mm}"))
        _bestanden.Columns.Add(Kolom.Tekst("Door", "Door", 100.0, 0.0, Nothing))
        _bestanden.Columns.Add(Kolom.Tekst("Rekening", "Rekening", 175.0, 0.0, Nothing))
        _bestanden.Columns.Add(Kolom.Tekst("Uitvoeren op", "Uitvoeringsdatum", 110.0, 0.0, "{0:dd/MM/yyyy}"))
        _bestanden.Columns.Add(Kolom.Rechts("Aantal", "Aantal", "{0:0}", 70.0, False))
        _bestanden.Columns.Add(Kolom.Rechts("Totaal", "Totaal", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 110.0, False))
        _bestanden.Columns.Add(Kolom.Badge(Of BetaalbestandKort)("", Function(b) b.Toestand, 100.0))
        Dim herbewaren As New Button With {.Content = "Opnieuw bewaren…"}
        herbewaren.Classes.Add("Secondary")
        AddHandler herbewaren.Click, Async Sub(s, e) Await BewaarOpnieuwAsync()
        Dim betaald As New Button With {.Content = "Betaald door de bank"}
        betaald.Classes.Add("Secondary")
        ToolTip.SetTip(betaald, "De facturen van dit bestand op betaald zetten (zoals het vinkje Betaald in TALTENIX).")
        AddHandler betaald.Click, Async Sub(s, e) Await BetaaldAsync()
        Dim intrekken As New Button With {.Content = "Intrekken"}
        intrekken.Classes.Add("Secondary")
        ToolTip.SetTip(intrekken, "Niet opgeladen of geweigerd door de bank: de facturen komen terug in de lijst hierboven.")
        AddHandler intrekken.Click, Async Sub(s, e) Await IntrekkenAsync()
        betaald.IsVisible = _magBetalen
        intrekken.IsVisible = _magBetalen
        Dim bestandactie As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8, .Margin = New Thickness(0, 6, 0, 0)}
        For Each knop As Button In {herbewaren, betaald, intrekken}
            bestandactie.Children.Add(knop)
        Next
        Dim onderin As New StackPanel With {.Spacing = 4, .Margin = New Thickness(0, 16, 0, 0)}
        onderin.Children.Add(Kaart.CreateTextBlock("Betaalbestanden", "SectionTitle"))
        onderin.Children.Add(_bestanden)
        onderin.Children.Add(bestandactie)
        onderin.Children.Add(_melding)

        ' Only row 2, the invoice grid, takes the remaining height; the header, toolbar, action
        ' row and file section size to their content.
        Dim boom As New Grid With {.RowDefinitions = New RowDefinitions("Auto,Auto,*,Auto,Auto")}
        boom.Children.Add(koprij)
        Grid.SetRow(balk, 1)
        boom.Children.Add(balk)
        Grid.SetRow(_grid, 2)
        boom.Children.Add(_grid)
        Grid.SetRow(acties, 3)
        boom.Children.Add(acties)
        Grid.SetRow(onderin, 4)
        boom.Children.Add(onderin)
        Content = boom
        ' A constructor cannot await, so loading is posted to the UI thread and runs after
        ' construction returns; any failure lands in LaadAsync's Catch.
        Avalonia.Threading.Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

    Private Shared Function Veld(label As String, c As Control) As Control
        Dim paneel As New StackPanel With {.Spacing = 4}
        paneel.Children.Add(Kaart.CreateTextBlock(label, "FieldLabel"))
        paneel.Children.Add(c)
        Return paneel
    End Function

    ''' <summary>
    ''' Applies the rule to every row, overwriting earlier ticks, and then recounts once instead of
    ''' once per row.
    ''' </summary>
    Private Sub Vink(regel As Func(Of TeBetalenRij, Boolean))
        For Each r As TeBetalenRij In _rijen
            r.Kiezen = regel(r)
        Next
        TelGekozen()
    End Sub

    ''' <summary>
    ''' The total is the sum of Post.Teken over the ticked rows, while the problem count covers all
    ''' rows, ticked or not. Example: ticked rows with Teken 100, 50 and -20 give "3 gekozen · €
    ''' 130,00".
    ''' </summary>
    Private Sub TelGekozen()
        Dim gekozen = _rijen.Where(Function(r) r.Kiezen).ToList()
        Dim som = gekozen.Sum(Function(r) r.Post.Teken)
        Dim problemen = _rijen.Where(Function(r) r.Post.Probleem <> "").Count()
        _totaal.Text = If(gekozen.Count = 0,
                       VtF($"{_rijen.Count} te betalen"),
                       VtF($"{gekozen.Count} gekozen · {som.ToString("€ #,##0.00", Nl)}")) &
                       If(problemen > 0, VtF($" · {problemen} met een probleem (bv. geen IBAN bij de leverancier)"), "")
        ' Enabled only when no build is running, at least one row is ticked and a paying account
        ' is selected.
        _maak.IsEnabled = Not _bezig AndAlso gekozen.Count > 0 AndAlso _rekening.SelectedItem IsNot Nothing
    End Sub

    Private Async Function LaadAsync() As Task
        Try
            ' All three requests start before any is awaited, so they run concurrently. WhenAll
            ' throws if any of them fails, and the Catch then leaves the grids as they were.
            Dim rekeningen = _diensten.Betaalbestanden.RekeningenAsync()
            Dim teBetalen = _diensten.Betaalbestanden.TeBetalenAsync(True)
            Dim bestanden = _diensten.Betaalbestanden.BestandenAsync()
            Await Task.WhenAll(rekeningen, teBetalen, bestanden)
            ' The selected IBAN is captured before ItemsSource is replaced. A reload keeps the
            ' same account selected while it still exists, falls back to the first account
            ' otherwise, and leaves Nothing selected when the list is empty.
            Dim gekozen = TryCast(_rekening.SelectedItem, Bankrekening)?.Iban
            _rekening.ItemsSource = rekeningen.Result
            _rekening.SelectedItem = If(rekeningen.Result.FirstOrDefault(Function(x) x.Iban = gekozen),
                rekeningen.Result.FirstOrDefault())
            ' With no accounts nothing can be selected, so TelGekozen keeps the create button
            ' disabled.
            If rekeningen.Result.Count = 0 Then _melding.Text = "Er staat geen geldige IBAN bij de facturatiebedrijven (Bedrijfsinstellingen, bankrekening). Die is nodig als betalende rekening."
            ' Rows are rebuilt from scratch, so every reload drops all ticks, including the reload
            ' after a file is created.
            _rijen.Clear()
            For Each r In teBetalen.Result
                _rijen.Add(New TeBetalenRij(r))
            Next
            _bestanden.ItemsSource = bestanden.Result
            TelGekozen()
        Catch ex As Exception
            _melding.Text = Vt("Ophalen lukte niet: ") & ex.Message
        End Try
    End Function

    Private Async Function MaakAsync() As Task
        ' Collects the ids of the ticked rows. The service decides what actually goes into the
        ' file and reports what it left out in Overgeslagen.
        Dim ids = _rijen.Where(Function(r) r.Kiezen).Select(Function(r) r.Post.Id).ToList()
        Dim rekening = TryCast(_rekening.SelectedItem, Bankrekening)
        If ids.Count = 0 OrElse rekening Is Nothing Then Return
        ' A missing date falls back to today, and the version string comes from the format combo's
        ' index.
        Dim opties As New BetaalbestandOpties With {
            .Rekening = rekening,
            .Uitvoeringsdatum = If(_datum.SelectedDate, Date.Today),
            .Versie = If(_versie.SelectedIndex = 1, "pain.001.001.03", "pain.001.001.09"),
            .Verrekenen = _verrekenen.IsChecked.GetValueOrDefault()}
        ' Set before the await so that any recount triggered during the call keeps the button
        ' disabled; the Finally clears it and recounts.
        _bezig = True
        _maak.IsEnabled = False
        Try
            Dim resultaat = Await _diensten.Betaalbestanden.MaakAsync(ids, opties)
            ' A non-empty Fout means no file was produced. The skipped items are appended to the
            ' message, and the grids are not reloaded.
            If resultaat.Fout <> "" Then
                _melding.Text = Vt(resultaat.Fout) & If(resultaat.Overgeslagen.Count > 0, " " & String.Join(" · ", resultaat.Overgeslagen), "")
                Return
            End If
            ' The file already has an id from the service at this point. Cancelling the dialog
            ' only leaves it unsaved, and the message then points to saving it again from the list
            ' below.
            Dim bewaard = Await BewaarAsync(resultaat.Bestandsnaam, resultaat.Inhoud)
            _melding.Text = VtF($"Betaalbestand nr. {resultaat.Id}: {resultaat.Overschrijvingen.Count} overschrijving(en), {resultaat.Totaal.ToString("€ #,##0.00", Nl)}") &
                If(bewaard <> "", VtF($", bewaard in {bewaard}. Laad het op in je bankpakket."), Vt(". Nog niet bewaard: kies het onderaan en klik op Opnieuw bewaren.")) &
                If(resultaat.Overgeslagen.Count > 0, VtF($" Niet mee: {String.Join(" · ", resultaat.Overgeslagen)}"), "")
            Await LaadAsync()
        Catch ex As Exception
            _melding.Text = Vt("Het betaalbestand maken lukte niet: ") & ex.Message
        Finally
            _bezig = False
            TelGekozen()
        End Try
    End Function

    ''' <summary>Vraagt een plaats om het betaalbestand (XML) te bewaren en schrijft het weg. Geeft het pad,
    ''' of een lege tekst als er niets bewaard werd.</summary>
    Private Async Function BewaarAsync(naam As String, inhoud As Byte()) As Task(Of String)
        ' Without a top-level window there is no storage provider, so nothing is written and the
        ' empty result tells the callers that nothing was saved.
        Dim top = TopLevel.GetTopLevel(Me)
        If top Is Nothing Then Return ""
        Dim bestand = Await top.StorageProvider.SaveFilePickerAsync(New FilePickerSaveOptions With {
            .Title = Vt("Betaalbestand bewaren"),
            .SuggestedFileName = naam,
            .DefaultExtension = "xml",
            .FileTypeChoices = {New FilePickerFileType(Vt("SEPA-betaalbestand")) With {.Patterns = {"*.xml"}}}})
        ' A cancelled dialog gives Nothing, and a storage item without a local path gives no path;
        ' both return the empty text that the callers read as not saved.
        Dim pad = bestand?.TryGetLocalPath()
        If String.IsNullOrEmpty(pad) Then Return ""
        ' Replaces any file at the chosen path; a write error propagates to the caller's Catch and
        ' its message.
        System.IO.File.WriteAllBytes(pad, inhoud)
        Return pad
    End Function

    ''' <summary>Nogmaals bewaren: kies een eerder gemaakt betaalbestand en toon waar het ligt.</summary>
    Private Async Function BewaarOpnieuwAsync() As Task
        Dim bestand = TryCast(_bestanden.SelectedItem, BetaalbestandKort)
        If bestand Is Nothing Then
            _melding.Text = "Kies eerst een betaalbestand."
            Return
        End If
        Try
            ' The content is fetched again from the service as a name and bytes pair, so a file
            ' can be saved any number of times.
            Dim inhoud = Await _diensten.Betaalbestanden.InhoudAsync(bestand.Id)
            Dim pad = Await BewaarAsync(inhoud.Item1, inhoud.Item2)
            ' A cancelled dialog leaves the previous message in place.
            If pad <> "" Then _melding.Text = Vt("Bewaard in ") & pad
        Catch ex As Exception
            _melding.Text = Vt("Bewaren lukte niet: ") & ex.Message
        End Try
    End Function

    Private Async Function BetaaldAsync() As Task
        Dim bestand = TryCast(_bestanden.SelectedItem, BetaalbestandKort)
        ' Files already marked paid are refused before the question is asked.
        If bestand Is Nothing OrElse bestand.Betaald Then
            _melding.Text = "Kies een betaalbestand dat nog bij de bank is."
            Return
        End If
        ' Only a result of 1 continues; any other value stops here without calling the service.
        If Await Dialoog.VraagAsync(Me, "Betaald",
                VtF($"Heeft de bank betaalbestand nr. {bestand.Id} ({bestand.Aantal} overschrijvingen, {bestand.Totaal.ToString("€ #,##0.00", Nl)}) uitgevoerd? Dan komen die facturen op betaald."),
                "Annuleren", "Op betaald zetten") <> 1 Then Return
        Try
            ' The service returns the number of invoices it changed, and that number chooses the
            ' singular or plural wording; the reload then refreshes both grids.
            Dim aantal = Await _diensten.Betaalbestanden.AlsBetaaldAsync(bestand.Id)
            _melding.Text = If(aantal = 1, VtF($"{aantal} factuur op betaald gezet."), VtF($"{aantal} facturen op betaald gezet."))
            Await LaadAsync()
        Catch ex As Exception
            _melding.Text = Vt("Lukte niet: ") & ex.Message
        End Try
    End Function

    Private Async Function IntrekkenAsync() As Task
        Dim bestand = TryCast(_bestanden.SelectedItem, BetaalbestandKort)
        ' The same guard as for marking paid: a file must be selected and not yet paid.
        If bestand Is Nothing OrElse bestand.Betaald Then
            _melding.Text = "Kies een betaalbestand dat nog niet betaald is."
            Return
        End If
        If Await Dialoog.VraagAsync(Me, "Intrekken",
                VtF($"Betaalbestand nr. {bestand.Id} intrekken? Doe dat enkel als je het niet in de bank opgeladen hebt (of de bank het weigerde). De facturen komen dan terug in de lijst."),
                "Annuleren", "Intrekken") <> 1 Then Return
        Try
            ' Nothing is reported on success; the reload is what brings the file's invoices back
            ' into the upper grid.
            Await _diensten.Betaalbestanden.IntrekkenAsync(bestand.Id)
            Await LaadAsync()
        Catch ex As Exception
            _melding.Text = Vt("Lukte niet: ") & ex.Message
        End Try
    End Function

End Class
