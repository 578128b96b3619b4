Imports Avalonia.Controls
Imports Avalonia.Input
Imports PrivoNix.Afdrukken

Partial Public Class OfferteView
    Inherits UserControl
    Implements IHerkenbaar, ILaadbaar


    Private Async Function PdfAsync() As Task
        ' Wachten tot alle wijzigingen bewaard zijn, zodat de PDF gemaakt
        ' wordt van de gegevens die de gebruiker te zien krijgt.
        If Await KlaarVoorAfdrukAsync() Then
            ' The button is disabled while busy so a second click cannot start another PDF. The
            ' Finally block restores the label and state even after an exception.
            _pdf.IsEnabled = False
            _pdf.Content = "PDF maken…"
            Try
                ' Offerte naar PDF
                Dim afdruk = Await _diensten.Afdrukken.PdfAsync(DocumentSoort.OFFERTE, _id, Afdrukopties())
                ' In VB a Nothing string equals "", so a missing error text also counts as
                ' success.
                If afdruk.Fout <> "" Then
                    _melding.Text = Vt("PDF maken lukte niet: ") & afdruk.Fout
                Else
                    _melding.Text = VtF($"PDF gemaakt ({afdruk.AantalPaginas} pagina's).")
                    ' PDF openen.
                    Process.Start(New ProcessStartInfo(afdruk.PdfPad) With {.UseShellExecute = True})
                End If
            Catch ex As Exception
                _melding.Text = Vt("PDF maken lukte niet: ") & ex.Message
            Finally
                _pdf.Content = "PDF"
                _pdf.IsEnabled = True
            End Try
        End If
    End Function


    Private Async Function VersturenAsync() As Task
        ' Wachten tot alle wijzigingen bewaard zijn, zodat de PDF en de mail
        ' gemaakt worden van de gegevens die de gebruiker te zien krijgt.
        If Await KlaarVoorAfdrukAsync() Then
            _versturen.IsEnabled = False
            Dim soort = DocumentSoort.OFFERTE
            Try
                ' Mail maken voor deze offerte.
                Dim bericht = Await _diensten.Versturen.VoorstelAsync(soort, _id)
                If bericht Is Nothing Then Return

                ' De gebruiker laat de mail nakijken en kiest hoe die verstuurd wordt.
                Dim keuze = Await MailDialoog.NakijkenAsync(Me, bericht)
                ' Cancelling returns before any PDF is made or the quote is marked. The Finally
                ' block still re-enables the button.
                If keuze = MailDialoog.MailKeuze.Annuleren Then Return


                ' PDF maken die als bijlage wordt meegestuurd met de mail.
                _melding.Text = "PDF maken…"
                Dim afdruk = Await _diensten.Afdrukken.PdfAsync(soort, _id, Afdrukopties())
                If afdruk.Fout <> "" Then
                    _melding.Text = Vt("PDF maken lukte niet: ") & afdruk.Fout
                    Return
                End If

                ' De pdf wordt als bijlage in een eigen map onder de temp-map gezet.
                Dim tempmap = IO.Path.Combine(IO.Path.GetTempPath(), "PrivoNix", "bijlage-" & Guid.NewGuid().ToString("N"))
                IO.Directory.CreateDirectory(tempmap)
                Dim bijlage = IO.Path.Combine(tempmap, bericht.Bestandsnaam & ".pdf")
                ' Overwriting is allowed, but the GUID gives each send its own folder, so the copy
                ' never meets an earlier attachment. The file takes the message's file name rather
                ' than the name of the generated PDF.
                IO.File.Copy(afdruk.PdfPad, bijlage, True)


                ' De bijlage is klaar, de mail kan nu op de juiste manier worden geopend.

                ' Het mailprogramma klaarzetten voor de gekozen manier van versturen.
                Await Mailprogramma.KlaarVoorAsync(keuze = MailDialoog.MailKeuze.Versturen)

                Dim resultaat As String
                ' Both choices go on to mark the quote as sent, even when the mail is only opened
                ' and not yet sent.
                If keuze = MailDialoog.MailKeuze.Versturen Then
                    ' Mail meteen verzenden
                    Mailprogramma.Verstuur(bericht, {bijlage}.Concat(bericht.ExtraBijlagen))
                    resultaat = VtF($"Verstuurd naar {bericht.Aan}, met de PDF als bijlage.")
                Else
                    ' Mail in mailprogramma openen
                    Dim map = Mailprogramma.Open(bericht, {bijlage}.Concat(bericht.ExtraBijlagen))
                    resultaat = VtF($"De mail staat klaar in {map}, met de PDF als bijlage.")
                End If


                ' Document markeren als verzonden
                Await _diensten.Versturen.AlsVerstuurdAsync(soort, _id)

                _melding.Text = resultaat & Vt(" De offerte is als verstuurd gemarkeerd.") &
                    Await AutomatischBewaren.NaVersturenAsync(_diensten, soort, _id, bijlage)

            Catch ex As Exception
                _melding.Text = Vt("Versturen lukte niet: ") & ex.Message

            Finally
                _versturen.IsEnabled = True
            End Try
        End If
    End Function


    Private Async Function LatenTekenenAsync() As Task
        If Await KlaarVoorAfdrukAsync() Then
            Dim offerte = _offerte
            Dim actie = Await Ondertekenen.LatenTekenenAsync(Me, _diensten, DocumentSoort.OFFERTE, _id, offerte.Klant, offerte.Omschrijving, AddressOf PdfAndErrorAsync)
            ' An empty result means nothing was started, so the signing bar is left as it is.
            If actie <> "" Then
                _melding.Text = actie
                _tekenbalk.Content = Ondertekenen.Balk(_diensten, DocumentSoort.OFFERTE, _id, Nothing)
            End If
        End If
    End Function


    Private Async Function GoedgekeurdAsync() As Task
        If _gewijzigd Then
            Dim keuze = Await Dialoog.VraagAsync(Vanaf, "Eerst bewaren", "De offerte heeft niet bewaarde wijzigingen. Eerst bewaren?", {"Annuleren", "Bewaren"})
            ' Index 1 is "Bewaren", and any other answer stops here.
            If keuze <> 1 Then Return
            Await BewaarAsync()
            ' If the quote is still marked as changed after saving, the save did not go through,
            ' so approval is not opened with unsaved data.
            If _gewijzigd Then Return
        End If
        Await OntgrendelAsync()
        _diensten.Ga(New OfferteGoedgekeurdView(_diensten, _id))
    End Function

End Class
