Imports Avalonia.Controls
Imports PrivoNix.Aankoop
Imports PrivoNix.Afdrukken

Public Module Bestelbonverzending
    ' Verstuurt een reeks bestelbonnen in één klap PER MAIL naar de gekoppelde
    ' leveranciers: de pdf per bestelbon, en bij een UBL- of CSV-koppeling ook
    ' de bestelling als bestand. De mail per leverancier wordt eerst getoond op
    ' het scherm en pas na een uitdrukkelijke bevestiging verstuurd (via
    ' Outlook); daarna wordt de bestelbon als verstuurd gemarkeerd. Wie de
    ' afdrukcontrole niet doorstaat, wordt overgeslagen en in het bericht vermeld.
    Private Const Instellingen = "OrderSettings.xml"
    Private Const Scherm = "FOrder"

    Public Async Function VerstuurGekoppeldAsync(ByVal vanaf As Avalonia.Controls.Control, ByVal diensten As Diensten, ByVal nummers As IEnumerable(Of String)) As Task(Of String)
        Dim klaar As New List(Of String)
        Dim overgeslagen As New List(Of String)
        Dim klaarHerkomst As New List(Of (Nummer As String, Leverancier As String, Leverancierskoppeling As Leverancierskoppeling))
        ' Blank and repeated numbers are dropped, so each order is handled once. Orders that can't
        ' be loaded or have no supplier link are left out silently, not reported.
        For Each nummer In nummers.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Distinct
            Dim bon = Await diensten.Bestelbonnen.HaalAsync(nummer)
            If bon Is Nothing Then Continue For
            Dim koppeling = Await diensten.Orderkoppeling.KoppelingAsync(bon.LeverancierId)
            If koppeling Is Nothing Then Continue For
            Dim fout = Await diensten.Bestelbonnen.AfdrukControleAsync(nummer)
            If fout <> "" Then
                overgeslagen.Add(VertaalFuncties.VtF($"{nummer}: {Vt(fout)}"))
            Else
                klaarHerkomst.Add((nummer, bon.Leverancier, koppeling))
            End If
        Next
        If klaarHerkomst.Count = 0 Then
            ' With nothing ready, no overview is shown: only the skipped list comes back, or an
            ' empty string if there is none.
            Return If(overgeslagen.Count > 0, Vt("Niet automatisch verstuurd: ") & String.Join("; ", overgeslagen), "")
        End If

        ' Automatisch versturen werkt enkel met Outlook op deze pc.
        If Not Mailprogramma.KanDirectVersturen() Then
            Return Vt("Automatisch versturen kan enkel met Outlook op deze pc. Open de bestelbonnen en klik op Versturen.")
        End If

        ' Per leverancier: eerst het voorstel per mail tonen, pas na
        ' bevestiging versturen via Outlook.
        Dim pane As New StackPanel With {.Spacing = 4}
        Dim toelichting = Kaart.CreateTextBlock("Deze bestelbonnen gaan meteen per mail naar de gekoppelde leverancier, met de PDF en de bestelling als bestand (zoals bij Versturen op de bestelbon). De mailtekst is die van de bestelbonnen in TALTENIX.", "Muted")
        toelichting.TextWrapping = Avalonia.Media.TextWrapping.Wrap
        pane.Children.Add(toelichting)
        ' Keeps the address shown in the overview, so the mail goes to exactly the address the
        ' user confirmed.
        Dim naBevestiging As New Dictionary(Of String, String) ' nummer -> mailadres waarnaar het bericht ging

        For Each rij In klaarHerkomst
            Dim bericht = Await diensten.Versturen.VoorstelAsync(DocumentSoort.Bestelbon, rij.Nummer)
            ' The link's own address wins; the proposal's recipient is only the fallback.
            Dim aan = If(rij.Leverancierskoppeling.Email = "", If(bericht?.Aan, ""), rij.Leverancierskoppeling.Email)
            naBevestiging(rij.Nummer) = aan
            pane.Children.Add(Kaart.CreateTextBlock($"{rij.Nummer}  ·  {rij.Leverancier}  →  {If(aan = "", Vt("(geen e-mailadres!)"), aan)}  ·  {Vt(rij.Leverancierskoppeling.KanaalTekst)}", ""))
        Next
        For Each fout In overgeslagen
            pane.Children.Add(Kaart.CreateTextBlock(Vt("Niet: ") & fout, "Muted"))
        Next

        ' Only the second button (index 1) sends; any other choice, including closing, returns an
        ' empty string.
        If Await Dialoog.ToonAsync(vanaf, "Meteen naar de leveranciers?", pane, 760, {"Niet versturen", "Versturen"}) <> 1 Then Return ""
        Await Mailprogramma.KlaarAsync()
        ' Eénmaal de instellingen voor de afdrukken zoals op de bestelbon zelf.
        Dim rechten = Await diensten.Bestelbonnen.RechtenAsync
        ' Prices are hidden if the user's rights hide them or the screen setting asks for it. The
        ' supplier code defaults to on.
        Dim afdrukOpties As New AfdrukOpties With {.PrijzenVerbergen = rechten.PrijzenVerborgen OrElse TaltenixGebruikersinstellingen.Lees(Instellingen, Scherm, "HidePriceOnPrintOut", False, "UserSettings"), .CodeLeverancier = TaltenixGebruikersinstellingen.Lees(Instellingen, Scherm, "UseSupplierRef", True, "UserSettings")}

        Dim verstuurd As New List(Of String)
        Dim mislukteVersturen As New List(Of String)
        For Each rij In klaarHerkomst
            Try
                ' A missing address fails just this order; the others still go.
                If naBevestiging(rij.Nummer) = "" Then Throw New InvalidOperationException(Vt("geen e-mailadres"))

                ' E-mail met pdf plus de digitale bestelling in het kanaal van
                ' de koppeling — zoals bij versturen op de bestelbon.
                Dim soort = DocumentSoort.Bestelbon
                Dim bericht = Await diensten.Versturen.VoorstelAsync(soort, rij.Nummer)
                ' The proposal is fetched again, so the confirmed address is set over its
                ' recipient.
                bericht.Aan = naBevestiging(rij.Nummer)
                Dim pdf = Await diensten.Afdrukken.PdfAsync(soort, rij.Nummer, afdrukOpties)
                If pdf.Fout <> "" Then Throw New InvalidOperationException($"PDF: {pdf.Fout}")
                ' A new folder per order keeps attachments with the same file name apart.
                Dim tijdelijk = IO.Path.Combine(IO.Path.GetTempPath(), "PrivoNix", "bijlage-" & Guid.NewGuid.ToString("N"))
                IO.Directory.CreateDirectory(tijdelijk)
                Dim bijlagen As New List(Of String) From {IO.Path.Combine(tijdelijk, bericht.Bestandsnaam & ".pdf")}
                ' The PDF is always the first attachment; saving after sending relies on that.
                IO.File.Copy(pdf.PdfPad, bijlagen.First, True)
                If rij.Leverancierskoppeling.Kanaal = Koppelkanaal.Ubl Then
                    bijlagen.Add(IO.Path.Combine(tijdelijk, $"{bericht.Bestandsnaam}.xml"))
                    Dim xmlPad As String = bijlagen(1)
                    ' The XML is written without a byte order mark; the CSV below gets one.
                    Await IO.File.WriteAllTextAsync(xmlPad, Await diensten.Orderkoppeling.UblOrderAsync(rij.Nummer), New Text.UTF8Encoding(False))
                ElseIf rij.Leverancierskoppeling.Kanaal = Koppelkanaal.Csv Then
                    bijlagen.Add(IO.Path.Combine(tijdelijk, $"{bericht.Bestandsnaam}.csv"))
                    Dim csvPad As String = bijlagen(1)
                    Await IO.File.WriteAllTextAsync(csvPad, Await diensten.Orderkoppeling.CsvAsync(rij.Nummer), New Text.UTF8Encoding(True))
                End If
                Mailprogramma.Verstuur(bericht, bijlagen.Concat(bericht.ExtraBijlagen))
                ' Marking and saving come after the mail has gone. If either throws, the order is
                ' still reported as not sent.
                Await diensten.Versturen.AlsVerstuurdAsync(soort, rij.Nummer)
                Await AutomatischBewaren.NaVersturenAsync(diensten, soort, rij.Nummer, bijlagen.First)
                verstuurd.Add(rij.Nummer)
            Catch ex As Exception
                mislukteVersturen.Add(VertaalFuncties.VtF($"{rij.Nummer}: {ex.Message}"))
            End Try
        Next

        ' Each part is empty when its list is empty. The later parts bring their own leading
        ' space.
        Return $"{If(verstuurd.Count > 0, VertaalFuncties.VtF($"Verstuurd naar de leveranciers: {String.Join(", ", verstuurd)}."), "")}{If(mislukteVersturen.Count > 0, VertaalFuncties.VtF($" Niet verstuurd: {String.Join("; ", mislukteVersturen)}."), "")}{If(overgeslagen.Count > 0, VertaalFuncties.VtF($" Eerst goedkeuren of nakijken: {String.Join("; ", overgeslagen)}."), "")}"
    End Function

End Module
