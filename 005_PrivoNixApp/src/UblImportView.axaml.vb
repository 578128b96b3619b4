' Lists the UBL invoice XML files found in a chosen folder, lets the user tick some, imports those
' as purchase invoices through the purchase-invoice service, and then moves each imported file
' into a "verwerkt" subfolder. The constructor builds the layout and, when the settings already
' hold a folder, queues a first read on the UI dispatcher. LeesAsync fills the shared row
' collection that the grid is bound to. The tick column, the select buttons and the import loop
' all end in TelGekozen, which sets the import button's caption and enabled state from those rows
' and the _bezig flag. The folder and the file-name options use the same settings file and screen
' key, so the folder box, the Opties flyout and every import read one stored state.
Imports System.Collections.ObjectModel
Imports System.IO
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Platform.Storage
Imports Avalonia.Threading
Imports PrivoNix.Aankoop
Imports PrivoNix.Aanmelding
''' <summary>Overzicht van de UBL-facturen die het boekhoudpakket via Peppol ontvangt en als
''' XML-bestand in een map zet. Je kiest er een paar en importeert die naar de aankoopfacturen;
''' daarbij gaat het bestand naar de submap "verwerkt". De map is dezelfde als in TALTENIX
''' (Aankopen, UBL's importeren).</summary>
Public Class UblImportView
    Inherits UserControl

    ' Instellingen: dezelfde map als voor "UBL's importeren" in TALTENIX.
    Private Const Bestand = "PurchaseSettings.xml"
    ''' <summary>
    ''' Screen key for every setting this view reads or writes; with Bestand it locates the stored
    ''' folder and the file-name options.
    ''' </summary>
    Private Const Scherm = "FPurchasesImportUBL"

    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Rows bound to the grid. They are cleared at the start of each read and refilled when that
    ''' read finishes, and both the tick count and the import list are taken from here.
    ''' </summary>
    Private ReadOnly _rijen As New ObservableCollection(Of UblRij)()
    ''' <summary>
    ''' Single selection gives ToonPdf exactly one row to work on. Sorting is off so the rows keep
    ''' the order LeesAsync gives them: new files first, then by supplier and invoice number.
    ''' </summary>
    Private ReadOnly _grid As New DataGrid With {.AutoGenerateColumns = False,
                                                 .SelectionMode = DataGridSelectionMode.Single,
                                                 .CanUserSortColumns = False}
    Private ReadOnly _map As New TextBox With {.Watermark = "Map met de UBL-bestanden (.xml), bv. \\server\boekhouding\aankoop"}
    Private ReadOnly _melding As TextBlock = CreateTextBlock("", "Muted")
    ''' <summary>
    ''' Stays disabled until at least one row is ticked and no import is running; TelGekozen keeps
    ''' the caption and state up to date.
    ''' </summary>
    Private ReadOnly _importeer As New Button With {.Content = "Gekozen facturen importeren"}
    ' Number of the latest read; an older read that finishes later adds no rows.
    Private _leesNr As Integer
    ' True while an import runs, so the import button stays disabled.
    Private _bezig As Boolean

    Public Sub New(diensten As Diensten)
        _diensten = diensten
        ' The stored folder fills the box before the layout is built; an empty value means no
        ' first read is queued at the end of the constructor.
        _map.Text = TaltenixGebruikersinstellingen.LeesTekst(Bestand, Scherm, "UBLDirectory", "UserSettings")
        _melding.TextWrapping = TextWrapping.Wrap

        ' Kop: terug + titel + korte uitleg.
        Dim terug = New Button With {.Content = "← Aankoopfacturen",
                                     .VerticalAlignment = VerticalAlignment.Top, .Margin = New Thickness(0, 0, 12, 0)}
        terug.Classes.Add("Terug")
        ' Replaces this view with a fresh purchase-invoice overview; ticks and results on this
        ' screen are not kept.
        AddHandler terug.Click, Sub(s, e) _diensten.Ga(New AankoopfacturenView(_diensten))
        Dim titel = New StackPanel With {.Spacing = 4}
        titel.Children.Add(CreateTextBlock("UBL-facturen importeren", "PageTitle"))
        Dim uitleg = CreateTextBlock("De aankoopfacturen die het boekhoudpakket via Peppol ontvangt en als UBL in een map " &
                       "zet. Na het importeren gaat het bestand naar de submap ""verwerkt"". Al geïmporteerde " &
                       "facturen worden herkend; de map is dezelfde als in TALTENIX (Aankopen, UBL's importeren).",
                       "PageSubtitle")
        uitleg.TextWrapping = TextWrapping.Wrap
        titel.Children.Add(uitleg)
        Dim kop As New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,*"), .Margin = New Thickness(0, 0, 0, 12)}
        kop.Children.Add(terug)
        Grid.SetColumn(titel, 1)
        kop.Children.Add(titel)

        ' De bijbehorende map (bovenaan, zoals in TALTENIX boven de lijn), met bladeren en inlezen.
        Dim bladeren As New Button With {.Content = "Bladeren…"}
        bladeren.Classes.Add("Secondary")
        AddHandler bladeren.Click, Async Sub(s, e) Await KiesMapAsync()
        Dim inlezen As New Button With {.Content = "Inlezen"}
        inlezen.Classes.Add("Secondary")
        AddHandler inlezen.Click, Async Sub(s, e) Await LeesAsync()
        ' Enter in the folder box starts the same read as the Inlezen button; other keys are left
        ' to the text box.
        AddHandler _map.KeyDown, Async Sub(s, e)
                                     If e.Key = Key.Enter Then Await LeesAsync()
                                 End Sub
        Dim mapRij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto,Auto,Auto"),
                                      .Margin = New Thickness(0, 0, 0, 10)}
        mapRij.Children.Add(_map)
        ' The three buttons go into columns 1 to 3 of the "*,Auto,Auto,Auto" grid, each with an
        ' 8-pixel left gap, so the folder box in column 0 takes the remaining width.
        For Each b In New (Button, Integer)() {(bladeren, 1), (inlezen, 2), (OptiesKnop(), 3)}
            b.Item1.Margin = New Thickness(8, 0, 0, 0)
            Grid.SetColumn(b.Item1, b.Item2)
            mapRij.Children.Add(b.Item1)
        Next

        ' De lijst met de gevonden bestanden.
        _grid.Columns.Add(Kolom.Vink("", "Kiezen", AddressOf TelGekozen, 44))
        _grid.Columns.Add(Kolom.Lang("Leverancier", "Leverancier", 180, Nothing, 2, True))
        _grid.Columns.Add(Kolom.Tekst("Factuurnr.", "Factuurnummer", 130, 0, Nothing))
        _grid.Columns.Add(Kolom.Tekst("Datum", "Datum", 100, 0, Nothing))
        _grid.Columns.Add(Kolom.Tekst("Excl. btw", "Excl", 95, 0, Nothing))
        _grid.Columns.Add(Kolom.Tekst("Btw", "Btw", 85, 0, Nothing))
        _grid.Columns.Add(Kolom.Tekst("Incl. btw", "Incl", 95, 0, Nothing))
        _grid.Columns.Add(Kolom.Tekst("Journaal", "Journaal", 95, 0, Nothing))
        ' The status badge is read from each row's Toestand; it is only redrawn when the grid is
        ' bound again (see the end of ImporteerAsync).
        _grid.Columns.Add(Kolom.Badge(Of UblRij)("", Function(r) r.Toestand, 100))
        _grid.Columns.Add(Kolom.Lang("Opmerking", "Melding", 160, Nothing, 2, True))
        _grid.ItemsSource = _rijen
        EnterOpent.Aan(_grid)
        ' Double-clicking a line opens the PDF embedded in that row's file, the same as the PDF
        ' button.
        AddHandler _grid.DoubleTapped, Sub(s, e) ToonPdf()

        _importeer.Classes.Add("Primary")
        _importeer.IsEnabled = False
        ' Without the change right the import button is hidden rather than only disabled; listing
        ' and viewing PDFs still work.
        _importeer.IsVisible = _diensten.Mag(79, Toegang.Wijzigen)
        AddHandler _importeer.Click, Async Sub(s, e) Await ImporteerAsync()

        ' De acties (vinken, PDF en importeren) op één rij, onderaan. Dezelfde knoppen als in TALTENIX.
        Dim alleVink = New Button With {.Content = "Alles aanvinken"}
        alleVink.Classes.Add("Secondary")
        AddHandler alleVink.Click, Sub(s, e) Vink(True)
        Dim nietsVink = New Button With {.Content = "Niets aanvinken"}
        nietsVink.Classes.Add("Secondary")
        AddHandler nietsVink.Click, Sub(s, e) Vink(False)
        Dim pdfKnop = New Button With {.Content = "PDF bekijken"}
        pdfKnop.Classes.Add("Secondary")
        ToolTip.SetTip(pdfKnop, "De PDF die in het gekozen UBL-bestand zit (of dubbelklik op de lijn).")
        AddHandler pdfKnop.Click, Sub(s, e) ToonPdf()
        Dim acties = New StackPanel With {.Orientation = Avalonia.Layout.Orientation.Horizontal, .Spacing = 8, .Margin = New Thickness(0, 10, 0, 0)}
        For Each b In New Button() {alleVink, nietsVink, pdfKnop, _importeer}
            acties.Children.Add(b)
        Next
        _melding.VerticalAlignment = VerticalAlignment.Center
        acties.Children.Add(_melding)

        ' Four rows: header and folder bar take their natural height, the grid takes the rest, and
        ' the action bar sits at the bottom.
        Dim g As New Grid With {.RowDefinitions = New RowDefinitions("Auto,Auto,*,Auto")}
        g.Children.Add(kop)
        Grid.SetRow(mapRij, 1)
        g.Children.Add(mapRij)
        Grid.SetRow(_grid, 2)
        g.Children.Add(_grid)
        Grid.SetRow(acties, 3)
        g.Children.Add(acties)
        Content = g

        ' Toon meteen de map uit de instellingen.
        If _map.Text <> "" Then Dispatcher.UIThread.Post(Async Sub() Await LeesAsync())
    End Sub

    ' De map zoals opgeslagen, met omgevingsvariabelen (bv. %USERPROFILE%) uitgewerkt, net als in TALTENIX.
    Private Function VolledigeMap() As String
        Return Environment.ExpandEnvironmentVariables(If(_map.Text, "").Trim())
    End Function

    ' Dialoog om de map met de UBL-bestanden te kiezen, net als "Bladeren…" in TALTENIX; daarna wordt de
    ' lijst meteen ingelezen.
    Private Async Function KiesMapAsync() As Task
        ' The folder picker needs the top-level window. Before the view is attached there is none,
        ' and the click does nothing.
        Dim top = TopLevel.GetTopLevel(Me)
        If top Is Nothing Then Exit Function
        Dim mappen = Await top.StorageProvider.OpenFolderPickerAsync(
                     New FolderPickerOpenOptions With {.Title = Vt("Map met UBL-bestanden"), .AllowMultiple = False})
        If mappen Is Nothing OrElse mappen.Count = 0 Then Exit Function
        ' A chosen folder without a local file-system path gives an empty path; it is ignored and
        ' the box stays unchanged.
        Dim pad = mappen(0).TryGetLocalPath()
        If String.IsNullOrEmpty(pad) Then Exit Function
        _map.Text = pad
        Await LeesAsync()
    End Function

    ''' <summary>
    ''' Sets the tick on every row, then recounts once so the button caption and state follow.
    ''' </summary>
    Private Sub Vink(aan As Boolean)
        For Each r In _rijen
            r.Kiezen = aan
        Next
        TelGekozen()
    End Sub

    Private Sub TelGekozen()
        ' Counts the ticked rows. With 3 ticked the caption becomes "3 facturen importeren" and
        ' the button is enabled unless an import is running; with 0 the default caption returns
        ' and the button is disabled.
        Dim n = _rijen.Where(Function(r) r.Kiezen).Count()
        _importeer.Content = If(n = 0, "Gekozen facturen importeren", VtF($"{n} facturen importeren"))
        _importeer.IsEnabled = n > 0 AndAlso Not _bezig
    End Sub

    ' Lees de map in: één rij per UBL-bestand, eerst de nieuwe, dan geordend op leverancier. Een
    ' bestand dat er al in zit is alvast gemarkeerd.
    Private Async Function LeesAsync() As Task
        ' Each read takes a new number. If another read starts while this one awaits the service,
        ' nr no longer equals _leesNr and this older result is dropped after the await.
        _leesNr += 1
        Dim nr = _leesNr
        Dim map = VolledigeMap()
        ' Rows are cleared and the button disabled before any check, so an empty or missing folder
        ' leaves an empty list and no rows from the previous folder can be imported.
        _rijen.Clear()
        _importeer.IsEnabled = False
        If map = "" Then
            _melding.Text = "Kies eerst de map met de UBL-bestanden."
            Exit Function
        End If
        If Not Directory.Exists(map) Then
            _melding.Text = VtF($"De map {map} bestaat niet of is niet bereikbaar.")
            Exit Function
        End If
        ' De (bijgewerkte) map onthouden.
        Try
            ' The setting stores the box text as typed (only trimmed), not the expanded path, so
            ' environment variables are kept. A failing write is swallowed so the read still goes
            ' ahead.
            TaltenixGebruikersinstellingen.ZetTekst(Bestand, Scherm, "UBLDirectory", (_map.Text).Trim(), "UserSettings")
        Catch
        End Try

        _melding.Text = "Inlezen…"
        Try
            Dim ubls = Await _diensten.Aankoopfacturen.UblLijstAsync(map, Nothing)
            If nr <> _leesNr Then Exit Function
            ' OrderBy on a Boolean puts False before True, so files not yet imported come first;
            ' within each group rows are ordered by supplier, then invoice number.
            For Each u In ubls.OrderBy(Function(x) x.IsGeimporteerd).ThenBy(Function(x) x.Leverancier).ThenBy(Function(x) x.Factuurnummer)
                _rijen.Add(New UblRij(u))
            Next
            TelGekozen()
            Dim al = ubls.Where(Function(x) x.IsGeimporteerd).Count()
            Dim fout = ubls.Where(Function(x) x.Fout <> "").Count()
            ' Example: 10 files, 3 already imported and 1 unreadable gives "10 bestanden: 6 nieuw,
            ' 3 al geïmporteerd, 1 niet leesbaar.". With no files only the short message is shown.
            _melding.Text = If(ubls.Count = 0, "Geen UBL-bestanden (.xml) in deze map.",
                VtF($"{ubls.Count} bestanden: {ubls.Count - al - fout} nieuw, {al} al geïmporteerd") &
                If(fout > 0, VtF($", {fout} niet leesbaar"), "") & ".")
        Catch ex As Exception
            ' Any failure of the listing shows the exception text; the list stays empty because it
            ' was cleared before the call.
            _melding.Text = Vt("Inlezen lukte niet: ") & ex.Message
        End Try
    End Function

    ' Importeer de aangevinkte facturen, net als de keuze-lijst van "UBL's importeren" in TALTENIX.
    Private Async Function ImporteerAsync() As Task
        ' The ticked rows are copied to a list first. Unticking successful rows inside the loop
        ' then changes neither the set being imported nor the "van N" total.
        Dim gekozen = (From r In _rijen Where r.Kiezen).ToList()
        If gekozen.Count = 0 Then Exit Function
        ' While _bezig is True, TelGekozen cannot re-enable the button during the awaits, so a
        ' second click cannot start a parallel import of the same files.
        _bezig = True
        _importeer.IsEnabled = False
        ' Options are read once and used for every file in this batch.
        Dim importOpties = Me.Opties()
        Dim ok = 0, fout = 0
        For Each r In gekozen
            ' ok + fout counts the finished rows, so the third of five files shows "Importeren 3
            ' van 5: …".
            _melding.Text = VtF($"Importeren {ok + fout + 1} van {gekozen.Count}: {r.Leverancier} {r.Factuurnummer}…")
            _grid.ScrollIntoView(r, Nothing)
            Try
                Dim res = Await _diensten.Aankoopfacturen.UblImporterenAsync(r.Ubl.Pad, importOpties)
                ' A non-empty Fout from the service marks the row as failed and leaves it ticked,
                ' so it is included again on the next import click.
                If res.Fout <> "" Then
                    r.Mislukt = True
                    r.Melding = res.Fout
                    fout += 1
                Else
                    r.Journaal = res.Journaal
                    Dim meldingen = New List(Of String)(res.Meldingen)
                    ' The file is moved only after a successful import. A failed move does not
                    ' undo the import; its reason is only added to the row's remark after the
                    ' service's own messages.
                    Dim verwerkt = NaarVerwerkt(r.Ubl.Pad, res.VerwerktPad)
                    If verwerkt <> "" Then meldingen.Add(verwerkt)
                    r.Melding = String.Join(" ", meldingen)
                    ' Unticking an imported row keeps it out of the next import click.
                    r.Kiezen = False
                    ok += 1
                End If
            Catch ex As Exception
                ' An exception from the service is counted and shown the same way as an error the
                ' service reports.
                r.Mislukt = True
                r.Melding = ex.Message
                fout += 1
            End Try
        Next
        _bezig = False
        ' The status badge is drawn once per cell, so the list is bound again to show each row's
        ' new status.
        _grid.ItemsSource = Nothing
        _grid.ItemsSource = _rijen
        ' Recounts now that _bezig is False, so the button is enabled again if failed rows are
        ' still ticked.
        TelGekozen()
        ' Example: 4 successes and 1 failure give "4 geïmporteerd, 1 niet (zie de opmerking op de
        ' lijn)."; with no failures the text ends after the count.
        _melding.Text = VtF($"{ok} geïmporteerd") & If(fout > 0, VtF($", {fout} niet (zie de opmerking op de lijn)."), ".")
    End Function

    ' Verplaats een geïmporteerd UBL-bestand naar de submap "verwerkt" van zijn map (of naar het
    ' verwerkte pad dat de import al teruggaf). Leeg = gelukt; anders de reden.
    Private Shared Function NaarVerwerkt(pad As String, doel As String) As String
        Try
            If String.IsNullOrEmpty(doel) Then
                doel = Path.Combine(Path.GetDirectoryName(pad), "verwerkt", Path.GetFileName(pad))
            End If
            ' CreateDirectory does nothing when the folder already exists. File.Move throws when
            ' the target file already exists, and that message is returned as the reason.
            Directory.CreateDirectory(Path.GetDirectoryName(doel))
            File.Move(pad, doel)
            Return ""
        Catch ex As Exception
            Return Vt("Het bestand kon niet naar ""verwerkt"" verplaatst worden: ") & ex.Message
        End Try
    End Function

    ' Toon de PDF die in het gekozen UBL-bestand zit (base64 in cac:Attachment), net als in TALTENIX.
    ' Eerst naar een eigen map in de Temp-map van het systeem uitpakken, daarna met het standaard
    ' PDF-programma openen. Zit er geen PDF in, dan een korte melding.
    Private Sub ToonPdf()
        ' Works on the selected row, not on the ticked ones; with no selection nothing happens.
        Dim r = TryCast(_grid.SelectedItem, UblRij)
        If r Is Nothing Then Exit Sub
        Try
            Dim doc = New Xml.XmlDocument()
            doc.Load(r.Ubl.Pad)
            Dim mgr = New Xml.XmlNamespaceManager(doc.NameTable)
            ' Only the cbc prefix is needed because the search finds the element anywhere in the
            ' document.
            mgr.AddNamespace("cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")
            ' Takes the first embedded binary object whose mimeCode is application/pdf, compared
            ' case-insensitively. GetAttribute returns "" for a missing attribute, so the
            ' comparison cannot fail on null.
            Dim pdf = doc.SelectNodes("//cbc:EmbeddedDocumentBinaryObject", mgr).Cast(Of Xml.XmlElement)().
                      FirstOrDefault(Function(x) x.GetAttribute("mimeCode").Equals("application/pdf", StringComparison.OrdinalIgnoreCase))
            If pdf Is Nothing Then
                _melding.Text = "Er zit geen PDF in dit UBL-bestand."
                Exit Sub
            End If
            Dim naam = pdf.GetAttribute("filename")
            ' A missing file name, or one without a .pdf extension, is replaced by the document id
            ' plus ".pdf".
            If naam = "" OrElse Not naam.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase) Then
                naam = r.Ubl.DocumentId & ".pdf"
            End If
            ' Vervang alle tekens die het besturingssysteem niet accepteert in de bestandsnaam
            ' door "_" voor je hem naar de Temp-map brengt.
            Dim verboden = Path.GetInvalidFileNameChars()
            naam = New String(naam.Select(Function(c) If(verboden.Contains(c), "_"c, c)).ToArray())
            ' Each view gets its own GUID-named folder, so two PDFs with the same name never
            ' overwrite each other or a copy still open in a viewer.
            Dim doel = Path.Combine(Path.GetTempPath(), "PrivoNix", "ubl-" & Guid.NewGuid().ToString("N"), naam)
            Directory.CreateDirectory(Path.GetDirectoryName(doel))
            ' The content is trimmed before decoding because the element text may include
            ' surrounding whitespace; invalid base64 throws, and the message is shown below the
            ' list.
            File.WriteAllBytes(doel, Convert.FromBase64String(pdf.InnerText.Trim()))
            ' UseShellExecute hands the file to whatever program the operating system opens .pdf
            ' files with.
            Process.Start(New ProcessStartInfo(doel) With {.UseShellExecute = True})
        Catch ex As Exception
            _melding.Text = Vt("De PDF tonen lukte niet: ") & ex.Message
        End Try
    End Sub

    ' De Opties van TALTENIX's "UBL's importeren": het dagboek of het journaalnummer dat sommige
    ' boekhoudpakketten in de bestandsnaam zetten, uit het gekozen stuk van de naam halen. Geldt voor
    ' deze pc.
    Private Function Opties() As UblImportOpties
        ' A missing or non-numeric setting yields 0, because TryParse leaves w at 0 when it fails.
        Dim leesGetal = Function(naam As String) As Integer
                    Dim w As Integer
                    Integer.TryParse(TaltenixGebruikersinstellingen.LeesTekst(Bestand, Scherm, naam, "UserSettings"), w)
                    Return w
                End Function
        ' The settings are read fresh on each call, so options saved through the flyout apply to
        ' the next import without reopening the view.
        Return New UblImportOpties With {.DagboekUitNaam = TaltenixGebruikersinstellingen.Lees(Bestand, Scherm, "AccLedger", False, "UserSettings"),
                                         .DagboekVan = leesGetal("AccLedgerFrom"), .DagboekTot = leesGetal("AccLedgerTo"),
                                         .JournaalUitNaam = TaltenixGebruikersinstellingen.Lees(Bestand, Scherm, "AccJournal", False, "UserSettings"),
                                         .JournaalVan = leesGetal("AccJournalFrom"), .JournaalTot = leesGetal("AccJournalTo")}
    End Function

    ' Maak de "Opties"-knop met zijn flyout. Openen leest de opties in, Bewaren schrijft ze terug.
    Private Function OptiesKnop() As Button
        Dim cbDagboek As New CheckBox With {.Content = "Dagboek uit de bestandsnaam halen"}
        ' Positions are limited to 0–200 and shown as whole numbers; all four fields use the same
        ' range.
        Dim vanDagboek As New NumericUpDown With {.Minimum = 0, .Maximum = 200, .Width = 110, .FormatString = "0"}
        Dim totDagboek As New NumericUpDown With {.Minimum = 0, .Maximum = 200, .Width = 110, .FormatString = "0"}
        Dim cbJournaal As New CheckBox With {.Content = "Journaalnummer uit de bestandsnaam halen"}
        Dim vanJournaal As New NumericUpDown With {.Minimum = 0, .Maximum = 200, .Width = 110, .FormatString = "0"}
        Dim totJournaal As New NumericUpDown With {.Minimum = 0, .Maximum = 200, .Width = 110, .FormatString = "0"}
        Dim melding = CreateTextBlock("Zoals in TALTENIX: sommige boekhoudpakketten zetten het dagboek of het " &
                        "journaalnummer in de bestandsnaam. Geef de posities (van – tot). Geldt voor jou op " &
                        "deze pc, ook in TALTENIX.", "Muted")
        melding.TextWrapping = TextWrapping.Wrap
        melding.MaxWidth = 420
        ' Eén rij: vinkje + van/tot, zoals in TALTENIX.
        Dim rij = Function(cb As CheckBox, v As NumericUpDown, t As NumericUpDown) As Control
                      Dim r As New StackPanel With {.Spacing = 4}
                      r.Children.Add(cb)
                      Dim p As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 6, .Margin = New Thickness(24, 0, 0, 0)}
                      With p.Children
                          .Add(New TextBlock With {.Text = "van positie", .VerticalAlignment = VerticalAlignment.Center}) : .Add(v)
                          .Add(New TextBlock With {.Text = "tot", .VerticalAlignment = VerticalAlignment.Center}) : .Add(t)
                      End With
                      r.Children.Add(p)
                      Return r
                  End Function
        Dim bewaren = New Button With {.Content = "Bewaren"}
        bewaren.Classes.Add("Primary")
        Dim stapel As New StackPanel With {.Spacing = 10, .Margin = New Thickness(6)}
        stapel.Children.Add(CreateTextBlock("Opties", "SectionTitle"))
        stapel.Children.Add(rij(cbDagboek, vanDagboek, totDagboek))
        stapel.Children.Add(rij(cbJournaal, vanJournaal, totJournaal))
        stapel.Children.Add(melding)
        stapel.Children.Add(bewaren)
        Dim optiesFlyout As New Flyout With {.Content = stapel, .Placement = PlacementMode.BottomEdgeAlignedRight}
        Dim knop As New Button With {.Content = "Opties ▾", .Flyout = optiesFlyout}
        knop.Classes.Add("Secondary")
        ' Each click on the button reloads the stored options into the controls, so edits that
        ' were not saved last time are discarded.
        AddHandler knop.Click, Sub()
                                   Dim op = Opties()
                                   cbDagboek.IsChecked = op.DagboekUitNaam
                                   vanDagboek.Value = op.DagboekVan : totDagboek.Value = op.DagboekTot
                                   cbJournaal.IsChecked = op.JournaalUitNaam
                                   vanJournaal.Value = op.JournaalVan : totJournaal.Value = op.JournaalTot
                               End Sub
        AddHandler bewaren.Click, Sub()
                                      Try
                                          ' Checkboxes are stored as "1" or "0", with an unset
                                          ' state counted as off. Positions are stored as whole
                                          ' numbers, with an empty field stored as 0.
                                          TaltenixGebruikersinstellingen.ZetTekst(Bestand, Scherm, "AccLedger", If(cbDagboek.IsChecked.GetValueOrDefault(), "1", "0"), "UserSettings")
                                          TaltenixGebruikersinstellingen.ZetTekst(Bestand, Scherm, "AccLedgerFrom", Convert.ToInt32(vanDagboek.Value.GetValueOrDefault()).ToString(), "UserSettings")
                                          TaltenixGebruikersinstellingen.ZetTekst(Bestand, Scherm, "AccLedgerTo", Convert.ToInt32(totDagboek.Value.GetValueOrDefault()).ToString(), "UserSettings")
                                          TaltenixGebruikersinstellingen.ZetTekst(Bestand, Scherm, "AccJournal", If(cbJournaal.IsChecked.GetValueOrDefault(), "1", "0"), "UserSettings")
                                          TaltenixGebruikersinstellingen.ZetTekst(Bestand, Scherm, "AccJournalFrom", Convert.ToInt32(vanJournaal.Value.GetValueOrDefault()).ToString(), "UserSettings")
                                          TaltenixGebruikersinstellingen.ZetTekst(Bestand, Scherm, "AccJournalTo", Convert.ToInt32(totJournaal.Value.GetValueOrDefault()).ToString(), "UserSettings")
                                          ' The flyout closes only after all six writes succeed;
                                          ' if one fails it stays open and shows the reason.
                                          optiesFlyout.Hide()
                                      Catch ex As Exception
                                          ' The error replaces the explanation text in the flyout,
                                          ' and that text does not come back while the view
                                          ' exists.
                                          melding.Text = Vt("Bewaren lukte niet: ") & ex.Message
                                      End Try
                                  End Sub
        Return knop
    End Function

End Class
