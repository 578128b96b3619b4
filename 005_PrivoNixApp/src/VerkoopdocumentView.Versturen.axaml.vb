Imports System.IO
Imports Avalonia.Controls
Imports Avalonia.Markup.Xaml
Imports PrivoNix.Afdrukken
Imports PrivoNix.Documenten

''' <summary>
''' De gedeelde weergave van een verkoopdocument.
''' </summary>
Partial Public Class VerkoopdocumentView
    Inherits UserControl
    Implements IHerkenbaar

    ''' <summary>
    ''' De gegevens waarmee een document als kopie wordt geopend.
    ''' </summary>
    Public NotInheritable Class Kopie
        ''' <summary>
        ''' Het nummer van het bronobject waarvan de lijnen en velden
        ''' worden overgenomen.
        ''' </summary>
        Public Property Van As String = ""
        ''' <summary>
        ''' De lijnen van het doel.
        ''' </summary>
        Public Property Lijnen As New List(Of DocumentLijn)
        ''' <summary>
        ''' Van het bronnummer overgenomen referentieveld.
        ''' </summary>
        Public Property Referentie As String = ""
        ''' <summary>
        ''' Eerste opmerkingenveld, van het bronnummer overgenomen.
        ''' </summary>
        Public Property Opmerking1 As String = ""
        ''' <summary>
        ''' Tweede opmerkingenveld, van het bronnummer overgenomen.
        ''' </summary>
        Public Property Opmerking2 As String = ""
    End Class

    Private NotInheritable Class Lijnweergave
        Public AltijdMijn As Boolean
        ''' <summary>
        ''' De kolommen van de lijnen, in volgorde, elk met een
        ''' sleutel en breedte.
        ''' </summary>
        Public ReadOnly Kolommen As New List(Of (Sleutel As String, Breedte As Integer))
    End Class

    Private Async Function LatenTekenenAsync() As Task
        ' Een stuk dat nog niet bewaard is, wordt eerst bewaard.
        If _bon IsNot Nothing AndAlso _bron.PdfSoort IsNot Nothing Then
            ' Saves only when there are changes or no number yet, and only if saving is allowed. A
            ' failed save stops the whole action.
            If (_gewijzigd OrElse _bon.Nummer = "") AndAlso _magBewaren Then
                If Not Await BewaarAsync() Then Return
            End If
            ' Without a number, for example when saving is not allowed, there is nothing to sign.
            If _bon.Nummer <> "" Then
                Dim soort = _bron.PdfSoort.Value, nummer = _bon.Nummer
                Dim foutmelding = Await Ondertekenen.LatenTekenenAsync(Me, _diensten, soort, nummer,
                    _bon.Naam, _bon.ReferentieKlant,
                    Async Function()
                        Dim afdruk = Await _diensten.Afdrukken.PdfAsync(soort, nummer, Documentopties.Afdrukopties(soort))
                        Return (afdruk.PdfPad, afdruk.Fout)
                    End Function)
                If foutmelding <> "" Then
                    FindControl(Of TextBlock)("TxtMelding").Text = foutmelding
                    FindControl(Of Border)("KaartMelding").IsVisible = True
                    ' After a failure the sign bar is rebuilt, so it matches the current state.
                    FindControl(Of ContentControl)("Tekenbalk").Content =
                        Ondertekenen.Balk(_diensten, soort, nummer,
                                          Nothing)
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Versturen: een mail met de PDF als bijlage. Daarna wordt het
    ''' document als verstuurd gemarkeerd.
    ''' </summary>
    Private Async Function VersturenAsync() As Task
        If _bon IsNot Nothing AndAlso _bron.PdfSoort IsNot Nothing Then
            If (_gewijzigd OrElse _bon.Nummer = "") AndAlso _magBewaren Then
                If Not Await BewaarAsync() Then Return
            End If
            If _bon.Nummer <> "" Then
                Dim knop = FindControl(Of Button)("BtnVersturen")
                ' Disabled so a second click cannot send the same document twice while this one is
                ' busy. The Finally block turns it back on, even after the early Return.
                knop.IsEnabled = False
                Dim fout = ""
                Try
                    Dim soort = _bron.PdfSoort.Value,
                        bericht = Await _diensten.Versturen.VoorstelAsync(soort, _bon.Nummer)
                    If bericht IsNot Nothing Then
                        Dim keuze = Await MailDialoog.NakijkenAsync(Me, bericht)
                        If keuze <> MailDialoog.MailKeuze.Annuleren Then
                            Melding("PDF maken…")
                            Dim afdruk = Await _diensten.Afdrukken.PdfAsync(soort, _bon.Nummer, Documentopties.Afdrukopties(soort))
                            If afdruk.Fout <> "" Then
                                Melding(Vt("PDF maken lukte niet: ") & afdruk.Fout)
                                Return
                            End If
                            ' De bijlage krijgt de bestandsnaam van
                            ' de mail. Een eigen werkmap, om de naam
                            ' zonder botsing te kunnen kiezen.
                            Dim werkmap = Path.Combine(Path.GetTempPath(), "PrivoNix", "bijlage-" & Guid.NewGuid().ToString("N"))
                            Directory.CreateDirectory(werkmap)
                            Dim bijlage = Path.Combine(werkmap, bericht.Bestandsnaam & ".pdf")
                            ' Overwrite only touches this send's own folder.
                            File.Copy(afdruk.PdfPad, bijlage, True)
                            Await Mailprogramma.KlaarVoorAsync(keuze = MailDialoog.MailKeuze.Versturen)
                            If keuze = MailDialoog.MailKeuze.Versturen Then
                                Melding("Versturen…")
                                Mailprogramma.Verstuur(bericht, {bijlage}.Concat(bericht.ExtraBijlagen))
                                ' The document is marked as sent only after Verstuur returned
                                ' without an exception. An exception skips the marking and ends up
                                ' in the catch.
                                Await _diensten.Versturen.AlsVerstuurdAsync(soort, _bon.Nummer)
                                Melding(VtF($"Verstuurd naar {bericht.Aan}, met de PDF als bijlage. Het document is als verstuurd gemarkeerd.") & Await AutomatischBewaren.NaVersturenAsync(_diensten, soort, _bon.Nummer, bijlage))
                                ' Only invoices and credit notes are announced to the team.
                                If soort = DocumentSoort.Factuur OrElse soort = DocumentSoort.Creditnota Then
                                    SlackMeldingen.Meld(_diensten, "FactuurVerstuurd",
                                        $"{If(soort = DocumentSoort.Creditnota, "Creditnota", "Factuur")} {_bon.Nummer} voor {_bon.Naam} ({Fmt.Prijs(_bon.TotaalIncl)} incl. btw) per e-mail verstuurd.")
                                End If
                            Else
                                Dim pad = Mailprogramma.Open(bericht, {bijlage}.Concat(bericht.ExtraBijlagen))
                                ' Here "sent" means the mail was opened in the mail program, not
                                ' that it was delivered.
                                Await _diensten.Versturen.AlsVerstuurdAsync(soort, _bon.Nummer)
                                Melding(VtF($"De mail staat klaar in {pad}, met de PDF als bijlage. Het document is als verstuurd gemarkeerd.") & Await AutomatischBewaren.NaVersturenAsync(_diensten, soort, _bon.Nummer, bijlage))
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' The message is kept and shown after Finally, so the button is enabled before
                    ' it appears.
                    fout = ex.Message
                Finally
                    knop.IsEnabled = True
                End Try
                If fout <> "" Then
                    Me.Melding(Vt("Versturen lukte niet: ") & fout)
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Terug naar het scherm waar dit scherm vandaan kwam. Is een
    ''' stuk nog niet bewaard, dan eerst aanbieden het te bewaren.
    ''' </summary>
    Private Async Function TerugAsync() As Task
        If _gewijzigd AndAlso _magBewaren Then
            Dim keuze = Await Dialoog.VraagAsync(Me, "Wijzigingen bewaren?", VtF($"Deze {_bron.NaamTaal} heeft wijzigingen die nog niet bewaard zijn."),
                                               {"Annuleren", "Niet bewaren", "Bewaren"})
            ' 0 is "Annuleren", and anything below 0 also cancels. 1 leaves without saving.
            If keuze <= 0 Then Return
            Dim bewaren = keuze = 2
            If bewaren AndAlso Not Await BewaarAsync() Then Return
        End If
        ' Goes to the remembered screen if there is one, otherwise to the list screen of this
        ' document kind.
        _diensten.Ga(If(_terugNaar, Lijstschermen.OpLijst(_bron.Lijst())))
    End Function
End Class
