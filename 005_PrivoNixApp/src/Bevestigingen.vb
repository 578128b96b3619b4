Imports System.IO
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Platform.Storage
Imports Avalonia.Threading
Imports PrivoNix.Aankoop

''' <summary>
''' Orderbevestigingen van leveranciers inlezen, met de bestelbon vergelijken en verwerken. Een
''' bevestiging komt binnen via de bestandskiezer (<see cref="KiesAsync"/>) of door een bestand op
''' een vak te slepen (<see cref="MaakDoel"/>). Alles loopt via <see cref="VerwerkAsync"/>: lezen,
''' de bestelbon bepalen, het overzicht in een dialoog, en pas bij "Verwerken" iets schrijven.
''' </summary>
Public Module Bevestigingen

    ''' <summary>
    ''' Maakt van een vak een plaats waarop een bestand gesleept kan worden. Het eerste gesleepte
    ''' bestand wordt ingelezen en met zijn naam aan <paramref name="verwerk"/> doorgegeven.
    ''' </summary>
    ''' <param name="vak">Het besturingselement dat bestanden aanvaardt.</param>
    ''' <param name="verwerk">Wat er met de inhoud en de bestandsnaam gebeurt.</param>
    Public Sub MaakDoel(vak As Control, verwerk As Func(Of Byte(), String, Task))

        DragDrop.SetAllowDrop(vak, True)
        ' Files are only accepted when the dragged data carries files; anything else gets the
        ' None effect, so the drop is refused.
        vak.AddHandler(DragDrop.DragOverEvent, New EventHandler(Of DragEventArgs)(
            Sub(s As Object, e As DragEventArgs) e.DragEffects = If(e.Data.Contains(DataFormats.Files), DragDropEffects.Copy, DragDropEffects.None)))
        vak.AddHandler(DragDrop.DropEvent, New EventHandler(Of DragEventArgs)(
            Async Sub(s As Object, e As DragEventArgs)
                ' GetFiles can return Nothing, and OfType drops folders. Only the first file
                ' is used when several are dropped.
                Dim bestand = e.Data.GetFiles()?.OfType(Of IStorageFile)().FirstOrDefault()
                If bestand Is Nothing Then Return

                Dim inhoud As Byte()
                ' The whole file is read into memory and the stream closed before verwerk
                ' runs, so the file is not held open during the dialogs that follow.
                Using stroom = Await bestand.OpenReadAsync()
                    Using geheugen As New MemoryStream
                        Await stroom.CopyToAsync(geheugen)
                        inhoud = geheugen.ToArray
                    End Using
                End Using

                Await verwerk(inhoud, bestand.Name)
            End Sub))

    End Sub

    ''' <summary>
    ''' Laat de gebruiker een orderbevestiging kiezen (PDF of UBL/XML) en verwerkt ze.
    ''' </summary>
    ''' <param name="vanaf">Een besturingselement in het bedrijfsvenster.</param>
    ''' <param name="diensten">Het openstaande dienstencentrum.</param>
    ''' <param name="nummer">De bestelbon, of Nothing om het nummer uit de bevestiging te nemen.</param>
    ''' <returns>Het resultaat van de verwerking, of "" als niets verwerkt werd.</returns>
    Public Async Function KiesAsync(vanaf As Control, diensten As Diensten, nummer As String) As Task(Of String)

        ' A control that is not attached to a window has no TopLevel, and then nothing is
        ' shown or processed.
        Dim venster = TopLevel.GetTopLevel(vanaf)
        If venster Is Nothing Then Return ""

        Dim bestanden = Await venster.StorageProvider.OpenFilePickerAsync(New FilePickerOpenOptions With {
            .Title = Vt("Orderbevestiging van de leverancier (PDF of UBL/XML)"),
            .AllowMultiple = False,
            .FileTypeFilter = New FilePickerFileType() {
                New FilePickerFileType(Vt("Orderbevestiging")) With {.Patterns = {"*.pdf", "*.xml"}},
                FilePickerFileTypes.All}})
        ' Cancelling the picker gives Nothing or an empty list, and both end without
        ' processing.
        If bestanden Is Nothing OrElse bestanden.Count = 0 Then Return ""

        Dim inhoud As Byte()
        Using stroom = Await bestanden(0).OpenReadAsync()
            Using geheugen As New MemoryStream
                Await stroom.CopyToAsync(geheugen)
                inhoud = geheugen.ToArray
            End Using
        End Using

        Return Await VerwerkAsync(vanaf, diensten, inhoud, bestanden(0).Name, nummer)

    End Function

    ''' <summary>
    ''' Leest, vraagt bij twijfel, en verwerkt. Alle openingen komen hier terecht.
    ''' </summary>
    ''' <param name="vanaf">Een besturingselement van waaruit een dialoog zichtbaar wordt.</param>
    ''' <param name="diensten">Het openstaande dienstencentrum.</param>
    ''' <param name="inhoud">De inhoud van het bestand van de bevestiging.</param>
    ''' <param name="naam">De bestandsnaam van de bevestiging.</param>
    ''' <param name="nummer">De bestelbon, of Nothing om het nummer uit de bevestiging te nemen.</param>
    ''' <returns>Het resultaat van de verwerking, of "" als niets verwerkt werd.</returns>
    Public Async Function VerwerkAsync(vanaf As Control, diensten As Diensten,
                                       inhoud As Byte(), naam As String,
                                       nummer As String) As Task(Of String)

        ' This one message variable is reused by every try block below and holds the message
        ' of the last exception caught.
        Dim meldingVoor As String = ""
        Dim bevestiging As Leveranciersbevestiging
        Try
            bevestiging = Await diensten.Orderkoppeling.LeesAsync(inhoud, naam)
        Catch fout As Exception
            bevestiging = Nothing
            meldingVoor = fout.Message
        End Try
        ' A thrown exception and a Nothing result both end here. For a Nothing result the
        ' dialog shows an empty message.
        If bevestiging Is Nothing Then
            Await Dialoog.VraagAsync(vanaf, "Orderbevestiging lezen lukte niet", meldingVoor, {"Sluiten"})
            Return ""
        End If

        ' Nothing and "" are treated the same from here on: no purchase order chosen yet.
        Dim bestelbon As String = If(nummer, "")

        ' Een bevestiging voor een andere bestelbon dan verwacht: de gebruiker kiest welke geldt.

        If bestelbon <> "" AndAlso bevestiging.Bestelbonnen.Count > 0 AndAlso
           Not bevestiging.Bestelbonnen.Contains(bestelbon, StringComparer.OrdinalIgnoreCase) Then
            ' Only the first number on the confirmation is offered, even when it lists
            ' several.
            Dim deKeuze = Await Dialoog.VraagAsync(vanaf, "Andere bestelbon?",
                    VtF($"Deze bevestiging vermeldt bestelbon {bevestiging.Bestelbonnen(0)}, niet {bestelbon}."),
                    {"Annuleren", VtF($"Toch bij {bestelbon}"), VtF($"Naar {bevestiging.Bestelbonnen(0)}")})
            ' Index 0 is "Annuleren". Any lower value is also treated as a cancel and nothing
            ' is written.
            If deKeuze <= 0 Then Return ""
            ' Choice 1 keeps the expected purchase order and choice 2 switches to the one on
            ' the confirmation.
            If deKeuze = 2 Then bestelbon = bevestiging.Bestelbonnen(0)
        End If

        ' Geen bestelbon gekend en geen gevonden op de bevestiging: de gebruiker geeft het nummer op.

        If bestelbon = "" Then bestelbon = bevestiging.Bestelbonnen.FirstOrDefault
        ' FirstOrDefault gives Nothing when the confirmation lists no purchase order, so both
        ' Nothing and "" must be checked.
        If bestelbon Is Nothing OrElse bestelbon = "" Then
            Dim invoer As New TextBox With {.Watermark = "Nummer van de bestelbon"}
            Dim vraag As New StackPanel With {.Spacing = 8}
            vraag.Children.Add(New TextBlock With {.Text = String.Join(" ",
                From m In bevestiging.Meldingen Select Vt(m)), .TextWrapping = TextWrapping.Wrap})
            vraag.Children.Add(invoer)
            ' Focus is posted at Background priority so it runs after the dialog has put the
            ' TextBox on screen.
            Dispatcher.UIThread.Post(Sub() invoer.Focus(), DispatcherPriority.Background)
            If Await Dialoog.ToonAsync(vanaf, "Welke bestelbon?", vraag, 480,
                    {"Annuleren", "Verder"}) <> 1 Then Return ""
            ' Text can be Nothing. Input that is blank after trimming cancels the whole
            ' intake.
            bestelbon = If(invoer.Text, "").Trim
            If bestelbon = "" Then Return ""
        End If

        Dim rijen As List(Of BevestigingRij)
        Try
            rijen = Await diensten.Orderkoppeling.VergelijkAsync(bestelbon, bevestiging)
        Catch fout As Exception
            rijen = Nothing
            meldingVoor = fout.Message
        End Try
        If rijen Is Nothing Then
            Await Dialoog.VraagAsync(vanaf, "Vergelijken lukte niet", meldingVoor, {"Sluiten"})
            Return ""
        End If

        ' PDF confirmations get an extra 200-wide "Gevonden in de PDF" column, hence the wider
        ' dialog (1720 against 1480).
        If Await Dialoog.ToonAsync(vanaf, VtF($"Orderbevestiging voor bestelbon {bestelbon}"),
                Overzicht(bevestiging, rijen), If(bevestiging.Soort = "PDF", 1720, 1480),
                {"Annuleren", "Verwerken"}) <> 1 Then Return ""

        ' Archiving happens only after the processing call has returned. An exception from
        ' either step ends in the same "Verwerken lukte niet" dialog.
        Try
            Dim resultaat As String = Await diensten.Orderkoppeling.VerwerkAsync(
                    bestelbon, bevestiging, rijen, inhoud)

            ' Without a file name, one is built from the purchase order and the format, e.g.
            ' bestelbon "B123" with UBL gives "Orderbevestiging B123.xml". Any other format gets
            ' ".pdf".
            Dim bewaard = Await AutomatischBewaren.BewaarAsync(diensten, "Orderbevestigingen",
                    Documenten.Bewaarbron.Inkooporder, bestelbon,
                    If(naam <> "", naam, $"Orderbevestiging {bestelbon}{If(bevestiging.Soort = "UBL", ".xml", ".pdf")}"), Nothing, inhoud)

            ' The caller receives both messages joined without a separator.
            Return resultaat + bewaard
        Catch fout As Exception
            meldingVoor = fout.Message
        End Try
        Await Dialoog.VraagAsync(vanaf, "Verwerken lukte niet", meldingVoor, {"Sluiten"})
        Return ""

    End Function

    ''' <summary>
    ''' Opent het bewaarde bestand van een eerder verwerkte bevestiging in het standaardprogramma.
    ''' </summary>
    ''' <param name="vanaf">Een besturingselement van waaruit een dialoog zichtbaar wordt.</param>
    ''' <param name="diensten">Het openstaande dienstencentrum.</param>
    ''' <param name="h">De bevestiging uit de historiek.</param>
    Public Async Function OpenAsync(vanaf As Control, diensten As Diensten, h As BevestigingHistoriek) As Task

        Dim bestand = Await diensten.Orderkoppeling.BestandAsync(h.Id)
        ' Item2 holds the stored bytes. Nothing means no file was archived for this
        ' confirmation.
        If bestand.Item2 Is Nothing Then
            Await Dialoog.VraagAsync(vanaf, "Geen bestand", "Van deze bevestiging werd geen bestand bewaard.", {"Sluiten"})
            Return
        End If

        ' Each confirmation id gets its own temp folder, so equally named files of different
        ' confirmations do not overwrite each other. Opening the same id again overwrites its
        ' earlier copy.
        Dim map = Path.Combine(Path.GetTempPath(), "PrivoNix", "bevestiging-" & CStr(h.Id))
        Directory.CreateDirectory(map)
        ' Characters that are invalid in file names are removed. A missing name falls back to
        ' "bevestiging".
        Dim bestandsnaam = New String(If(bestand.Item1, "bevestiging").Where(
            Function(c) Not Path.GetInvalidFileNameChars().Contains(c)).ToArray())
        ' The name can end up empty when every character was invalid.
        If bestandsnaam = "" Then bestandsnaam = "bevestiging"
        Dim pad = Path.Combine(map, bestandsnaam)
        Await File.WriteAllBytesAsync(pad, bestand.Item2)
        ' UseShellExecute must be True to open a data file in its associated program. With
        ' False the path would be started as an executable.
        Process.Start(New ProcessStartInfo(pad) With {.UseShellExecute = True})

    End Function

    ''' <summary>
    ''' Het overzicht van een bevestiging voor de dialoog: de koptekst, de meldingen, en de regels
    ''' met de gevonden lijnen eerst.
    ''' </summary>
    Private Function Overzicht(b As Leveranciersbevestiging,
                               rijen As List(Of BevestigingRij)) As Control

        Dim meerZicht As New StackPanel With {.Spacing = 10}

        Dim antwoord = AntwoordTekst(b.Antwoord)
        Dim kop As New WrapPanel With {.Orientation = Orientation.Horizontal}
        Dim badge = Kaart.Badge(antwoord)
        badge.Margin = New Thickness(0, 0, 10, 0)
        kop.Children.Add(badge)
        Dim delen As String() = {If(b.Soort = "UBL", Vt("UBL-bestand (Peppol)"), "PDF"),
                                 If(b.NummerLeverancier <> "", VtF($"order {b.NummerLeverancier}"), ""),
                                 If(b.Datum Is Nothing, "", VtF($"van {b.Datum.Value:dd/MM/yyyy}")),
                                 If(b.Leverdatum Is Nothing, "", VtF($"levering {b.Leverdatum.Value:dd/MM/yyyy}"))}
        kop.Children.Add(New TextBlock With {
                .Text = String.Join("  ·  ", delen.Where(Function(x) x <> "")),
                .VerticalAlignment = VerticalAlignment.Center})
        meerZicht.Children.Add(kop)

        ' This counts the rows found in the confirmation. rijen.Count also includes purchase
        ' order lines the confirmation does not mention.
        Dim aantalGevonden = rijen.Where(Function(r) r.Gevonden).Count
        Dim infoTekst As String = VtF(
            $"{aantalGevonden} van {rijen.Count} lijnen staan in de bevestiging. Vink aan wat je overneemt: de leverdatum, en waar de leverancier iets anders bevestigt het aantal of de prijs (enkel op lijnen waarvan nog niets ontvangen is).")
        ' The extra note is added only for PDF, matching the "Bron" column added at the end of
        ' the grid.
        If b.Soort = "PDF" Then infoTekst += Vt(" Uit een PDF neemt het ERP aantal en prijs nooit vanzelf over: kijk ze na in de kolom ""Gevonden in de PDF"".")
        Dim info = Kaart.CreateTextBlock(infoTekst, "Muted")
        info.TextWrapping = TextWrapping.Wrap
        meerZicht.Children.Add(info)

        For Each melding In b.Meldingen
            Dim waarschuwing = Kaart.CreateTextBlock(melding, "Muted")
            waarschuwing.Foreground = Thema.Borstel("#C05621")
            waarschuwing.TextWrapping = TextWrapping.Wrap
            meerZicht.Children.Add(waarschuwing)
        Next
        If b.Opmerking <> "" Then
            meerZicht.Children.Add(New TextBlock With {
                    .Text = Vt("Opmerking van de leverancier: ") + b.Opmerking,
                    .TextWrapping = TextWrapping.Wrap})
        End If

        Dim raster As New DataGrid With {.AutoGenerateColumns = False, .Height = 420, .SelectionMode = DataGridSelectionMode.Single}
        ' Rows found in the confirmation come first, each group in SeqNr order.
        raster.ItemsSource = rijen _
               .OrderBy(Function(r) If(r.Gevonden, 0, 1)) _
               .ThenBy(Function(r) r.SeqNr) _
               .ToList
        With raster
            .Columns.Add(Kolom.Badge(Of BevestigingRij)("Toestand", Function(r) r.Toestand, 165))
            .Columns.Add(Kolom.Tekst("Code", "CodeLeverancier", 105, 0, Nothing))
            .Columns.Add(Kolom.Lang("Omschrijving", "Omschrijving", 170, Nothing, 2, True))
            .Columns.Add(Kolom.Rechts(Vt("Besteld", "kort"), "Besteld", "{0:#,##0.##}", 72, False))
            .Columns.Add(Kolom.Rechts("Bevestigd", "Bevestigd", "{0:#,##0.##}", 80, False))
            .Columns.Add(Kolom.Vink("✓ aantal", "NeemAantal", Nothing, 70))
            .Columns.Add(Kolom.Rechts("Prijs", "Prijs", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 110, False))
            .Columns.Add(Kolom.Rechts("Bevestigd", "BevestigdePrijs", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 110, False))
            .Columns.Add(Kolom.Vink("✓ prijs", "NeemPrijs", Nothing, 66))
            .Columns.Add(Kolom.Tekst("Levering", "Leverdatum", 92, 0, "{0:dd/MM/yyyy}"))
            .Columns.Add(Kolom.Tekst("Nieuw", "NieuweLeverdatum", 92, 0, "{0:dd/MM/yyyy}"))
            .Columns.Add(Kolom.Vink("✓ datum", "NeemDatum", Nothing, 70))
            If b.Soort = "PDF" Then .Columns.Add(Kolom.Lang("Gevonden in de PDF", "Bron", 200, Nothing, 2, True))
        End With
        meerZicht.Children.Add(raster)

        Return meerZicht
    End Function

    ''' <summary>
    ''' Any answer value not listed, including new enum members, is shown as "Ontvangen".
    ''' </summary>
    Private Function AntwoordTekst(a As Bevestigingsantwoord) As String
        Select Case a
            Case Bevestigingsantwoord.Aanvaard : Return "Aanvaard"
            Case Bevestigingsantwoord.Wijziging : Return "Met wijzigingen"
            Case Bevestigingsantwoord.Geweigerd : Return "Geweigerd"
            Case Else : Return "Ontvangen"
        End Select
    End Function

End Module
