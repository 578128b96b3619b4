' Lets the user request prices for a purchase order, send it by mail, and reload the screen after
' a confirmation has been processed. PrijsaanvraagAsync and VersturenAsync both work on the order
' number held in _nummer. The first saves pending edits through BewaarAsync before opening the
' price request window; the second first checks KlaarVoorAfdrukAsync. Sending builds a mail
' proposal and lets the user review it. It then renders a PDF and copies it, with any UBL or CSV
' export, into a fresh temporary folder, hands everything to the mail program, marks the order as
' sent and reloads. Status and failures are reported through _melding.
Imports Avalonia.Controls
Imports Avalonia.Threading
Imports PrivoNix.Afdrukken
Imports PrivoNix.Aankoop

Partial Public Class BestelbonView
    Inherits UserControl
    Implements ILaadbaar, IHerkenbaar

    Private Async Function PrijsaanvraagAsync() As Task
        If _bon Is Nothing Then Return
        ' A save is attempted only when the save button exists and is enabled; if BewaarAsync
        ' reports failure, the request stops.
        If (_gewijzigd OrElse _nummer = "") AndAlso
                _bewaar IsNot Nothing AndAlso _bewaar.IsEnabled Then
            If Not Await BewaarAsync() Then Return
        End If
        ' An order that still has no number after the save attempt cannot be offered for pricing.
        If _nummer = "" Then Return
        Dim aangekruist = Await PrijsaanvraagVenster.ToonAsync(Me, _diensten, _nummer,
                                                               _mag AndAlso Not _bon.Vergrendeld)
        ' Reloads whatever the window returned, because the window may have changed the order.
        Await LaadAsync()
        If aangekruist Then
            _melding.Text =
                "De bestelling gaat nu naar een andere leverancier. Kijk de prijzen van de lijnen na en bewaar."
        End If
    End Function

    Private Async Function VersturenAsync() As Task
        If Not Await KlaarVoorAfdrukAsync() Then Return
        ' Holding the button locally lets Finally re-enable the same control, including after
        ' every early Return inside Try.
        Dim knop = _versturen
        knop.IsEnabled = False
        Try
            Dim soort = DocumentSoort.Bestelbon
            Dim bericht = Await _diensten.Versturen.VoorstelAsync(soort, _nummer)
            If bericht Is Nothing Then Return
            ' Neemt het adres over van de leverancierskoppeling.
            If _koppeling IsNot Nothing AndAlso _koppeling.Email <> "" Then
                bericht.Aan = _koppeling.Email
            End If

            Dim keuze = Await MailDialoog.NakijkenAsync(Me, bericht)
            ' Only an explicit cancel stops here; any other choice either sends directly or opens
            ' the mail for editing.
            If keuze = MailDialoog.MailKeuze.Annuleren Then Return

            _melding.Text = "PDF maken…"
            Dim afdruk = Await _diensten.Afdrukken.PdfAsync(soort, _nummer, Afdrukopties())
            If afdruk.Fout <> "" Then
                _melding.Text = Vt("PDF maken lukte niet: ") & afdruk.Fout
                Return
            End If
            Dim tijdelijk = IO.Path.Combine(IO.Path.GetTempPath(), "PrivoNix",
                                            "bijlage-" & Guid.NewGuid().ToString("N"))
            IO.Directory.CreateDirectory(tijdelijk)
            Dim pdfKopie = IO.Path.Combine(tijdelijk, bericht.Bestandsnaam & ".pdf")
            IO.File.Copy(afdruk.PdfPad, pdfKopie, True)

            Dim bijlagen As New List(Of String) From {pdfKopie}
            Dim bijlageWaarde = Vt("de PDF")
            If _koppeling IsNot Nothing AndAlso _koppeling.Kanaal = Koppelkanaal.Ubl Then
                ' Bij een UBL-koppeling gaat de gestructureerde bestelling mee.
                Dim xmlPad = IO.Path.Combine(tijdelijk, bericht.Bestandsnaam & ".xml")
                Await IO.File.WriteAllTextAsync(xmlPad, Await _diensten.Orderkoppeling.UblOrderAsync(_nummer),
                                                New Text.UTF8Encoding(False))
                bijlagen.Add(xmlPad)
                bijlageWaarde = Vt("de PDF en de UBL-bestelling")
            ElseIf _koppeling IsNot Nothing AndAlso _koppeling.Kanaal = Koppelkanaal.Csv Then
                Dim csvPad = IO.Path.Combine(tijdelijk, bericht.Bestandsnaam & ".csv")
                ' UTF-8 met byte-orde-markering, leesbaar in Excel.
                Await IO.File.WriteAllTextAsync(csvPad, Await _diensten.Orderkoppeling.CsvAsync(_nummer),
                                                New Text.UTF8Encoding(True))
                bijlagen.Add(csvPad)
                bijlageWaarde = Vt("de PDF en de CSV")
            End If

            ' The flag tells the mail program whether it will send directly rather than open the
            ' message.
            Await Mailprogramma.KlaarVoorAsync(keuze = MailDialoog.MailKeuze.Versturen)
            Dim bevestiging As String
            If keuze = MailDialoog.MailKeuze.Versturen Then
                Mailprogramma.Verstuur(bericht, bijlagen.Concat(bericht.ExtraBijlagen))
                bevestiging = VtF($"Verstuurd naar {bericht.Aan}, met {bijlageWaarde} als bijlage.")
            Else
                Dim gekozen = Mailprogramma.Open(bericht, bijlagen.Concat(bericht.ExtraBijlagen))
                bevestiging = VtF($"De mail staat klaar in {gekozen}, met {bijlageWaarde} als bijlage.")
            End If
            ' Reached only when sending or opening raised no exception, so a failed mail never
            ' marks the order as sent.
            Await _diensten.Versturen.AlsVerstuurdAsync(soort, _nummer)

            ' Bewaart de verstuurde PDF automatisch.
            Dim toegevoegd = Await AutomatischBewaren.NaVersturenAsync(_diensten, soort, _nummer, bijlagen(0))
            Await LaadAsync()
            ' The text returned by the automatic save step is appended as is.
            _melding.Text = bevestiging & Vt(" De bestelbon is als verstuurd gemarkeerd.") & toegevoegd
        Catch ex As Exception
            ' Any exception from the PDF, file, export or mail steps ends up here and leaves the
            ' order unmarked.
            _melding.Text = Vt("Versturen lukte niet: ") & ex.Message
        Finally
            knop.IsEnabled = True
        End Try
    End Function


    ''' <summary>Toont de samenvatting van een verwerkte bevestiging en laadt het scherm
    ''' opnieuw, tenzij de gebruiker niet-bewaarde wijzigingen wil houden.</summary>
    Private Async Function NaBevestigingAsync(samenvatting As String) As Task
        ' An empty summary means nothing was processed, so the screen is left untouched.
        If samenvatting = "" Then Return
        ' Niet-bewaarde wijzigingen gaan bij het herladen verloren; vraag eerst.
        If _gewijzigd AndAlso Await Dialoog.VraagAsync(Me, "Niet bewaard",
            "De bevestiging is verwerkt. Je eigen wijzigingen aan deze bestelbon " &
            "waren nog niet bewaard en gaan verloren bij het herladen.",
            {"Niet herladen", "Herladen"}) <> 1 Then
            ' Index 1 is "Herladen"; any other answer keeps the unsaved edits and only shows the
            ' summary.
            _melding.Text = samenvatting
            Return
        End If
        ' Without unsaved changes, the screen reloads without asking.
        Await LaadAsync()
        _melding.Text = samenvatting
    End Function

End Class
