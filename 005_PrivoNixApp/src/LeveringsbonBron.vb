' Adapts the generic document screen to delivery notes by overriding the hooks of DocumentBron.
' LaadLijstenAsync fills the status, VAT and transporter lists, and MaakExtra builds the header
' checkboxes, the stock checkbox on the bar and the transport panel. MaakExtra must run before
' VulExtra, LeesExtra or NaBewarenAsync, because those use the controls it creates. HaalAsync and
' NieuwAsync record the status the note had on load, and BewaarAsync compares against it to write
' a memo line. The action methods invoice the whole note or chosen lines, book stock, post the
' lines to a project, or mail the note's PDF to the chosen transporter.
Imports System.IO
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Interactivity
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Afdrukken
Imports PrivoNix.Aanmelding
Imports PrivoNix.Data.Documenten
Imports PrivoNix.Documenten
Imports PrivoNix.Relaties

''' <summary>
''' One instance holds the controls and per-document state (_huidig, _statusBij) for the delivery
''' note currently on screen, so its methods assume a single note at a time.
''' </summary>
Public Class LeveringsbonBron
    Inherits DocumentBron

    ''' <summary>
    ''' Both stay Nothing until MaakExtra creates them; NaBewarenAsync checks _afgewerkt for
    ''' Nothing, but VulExtra and LeesExtra do not.
    ''' </summary>
    Private _afgewerkt, _geannuleerd As CheckBox
    Private _Naam As String = "leveringsbon"
    Private _ExtraTitel As String = "Afwerking"
    Private _MenuId As Integer = 34
    Private _PdfSoort As DocumentSoort? = DocumentSoort.Leveringsbon
    Private _Uitleg As String = "Nog niet in deze versie: prijzen volgens de prijsopties van TALTENIX. Doe dat voorlopig in TALTENIX; de bon staat er gewoon in."
    ''' <summary>
    ''' Status code as last loaded or saved; BewaarAsync compares the saved status against it to
    ''' decide whether a memo line is written, and 0 means a new note.
    ''' </summary>
    Private _statusBij As Integer
    ''' <summary>
    ''' The transporters exactly as loaded, without the "(geen)" entry that the combo box gets in
    ''' front of them.
    ''' </summary>
    Private _transporteurs As New List(Of Keuze)
    ''' <summary>
    ''' Its ItemsSource is a List(Of Keuze) whose first entry is "(geen)" with Waarde 0; VulExtra
    ''' may replace it with a longer list.
    ''' </summary>
    Private ReadOnly _transporteur As New ComboBox With {.MinWidth = 260, .HorizontalAlignment = HorizontalAlignment.Left}
    ''' <summary>
    ''' Shown only when LaadLijstenAsync found no transporters at all.
    ''' </summary>
    Private ReadOnly _geenTransporteurs As TextBlock = Kaart.CreateTextBlock("Nog geen transporteurs: vink ‘Transporteur’ aan op de relatiefiche van de transportfirma (Relaties).", "Muted")
    Private ReadOnly _terugname As New CheckBox With {.Content = "Terugnamebon", .Margin = New Thickness(0, 0, 18, 0)}
    ''' <summary>
    ''' A whole percentage, clamped to 0–100 by LeesExtra; it is editable only for a return note.
    ''' </summary>
    Private ReadOnly _terugnameKosten As New TextBox With {.Width = 80, .HorizontalContentAlignment = HorizontalAlignment.Right}
    ''' <summary>
    ''' Built by MaakExtra; ExtraPanelen reads it at call time, so the panel content is Nothing if
    ''' asked for before MaakExtra.
    ''' </summary>
    Private _transportPaneel As Control
    ''' <summary>
    ''' The note last passed to VulExtra; the Actie2 texts depend on it, and before the first fill
    ''' the "?." yields Nothing, which picks the stock-off wording.
    ''' </summary>
    Private _huidig As Documenten.Leveringsbon

    ''' <summary>
    ''' Shared by every instance. Options with InErp = False are listed only to explain how
    ''' TALTENIX behaves. GlobalBookStock is the one that NaBewarenAsync reads.
    ''' </summary>
    Private Shared ReadOnly BonOpties As New List(Of Documentoptie) From {
        New Documentoptie With {.Bestand = "DeliverySettings.xml", .Scherm = "FInvoice", .Naam = "HidePriceOnPrintDel",
            .Tekst = "Prijzen verbergen op afdruk",
            .Uitleg = "De PDF en het afdrukken van de leveringsbon tonen geen prijzen."},
        New Documentoptie With {.Bestand = "DeliverySettings.xml", .Scherm = "FInvoice", .Naam = "GlobalBookStock",
            .Tekst = "Afgewerkt = voorraadwijziging",
            .Uitleg = "Een afgewerkte bon gaat bij het bewaren van de voorraad, ook zonder het vinkje ‘Voorraad afboeken bij bewaren’."},
        New Documentoptie With {.Bestand = "DeliverySettings.xml", .Scherm = "FInvoice", .Naam = "DeliveryUseEAN",
            .Tekst = "Met EAN-code werken", .InErp = False,
            .Uitleg = "In TALTENIX zoek je met deze optie op EAN-code. In de ERP vind je een artikel altijd ook op zijn EAN-code, met of zonder deze optie."},
        New Documentoptie With {.Bestand = "DeliverySettings.xml", .Scherm = "FInvoice", .Naam = "StartFollowup",
            .Tekst = "Betalingsopvolging starten na afsluiten bon", .InErp = False,
            .Uitleg = "In TALTENIX opent het venster van de betalingen als je een gewijzigde bon sluit. In de ERP gebeurt er dan niets: open de betalingen zelf op de factuur."},
        New Documentoptie With {.BedrijfId = "Bedrijf:fl_delivery_remarknotpassing", .Naam = "RemarkNotPassing",
            .Tekst = "Opmerkingen niet meenemen naar het volgende document",
            .Uitleg = "Uit: een nieuwe bon krijgt de laatst gekozen mededelingen. Aan: de opmerkingen blijven leeg."},
        New Documentoptie With {.BedrijfId = "Bedrijf:fl_delivery_statetomemo", .Naam = "SaveStateToMemo",
            .Tekst = "Statuswijziging bijhouden in memo",
            .Uitleg = "TALTENIX zet bij een andere status een regel in het memo."}
    }

    ''' <summary>
    ''' Returns the constant 2 whatever document is passed.
    ''' </summary>
    Public Overrides Function Spoorsoort(doc As Verkoopdocument) As Integer
        Return 2
    End Function

    Public Overrides Function Opties() As IList(Of Documentoptie)
        Return BonOpties
    End Function

    Public Overrides ReadOnly Property DoorboekSoort As Nullable(Of Data.Documenten.SqlDocumentacties.Soort)
        Get
            Return Data.Documenten.SqlDocumentacties.Soort.Leveringsbon
        End Get
    End Property

    Public Sub New(alleDiensten As Diensten)
        MyBase.New(alleDiensten)
    End Sub

    Public Overrides ReadOnly Property Naam As String
        Get
            Return _Naam
        End Get
    End Property

    Public Overrides ReadOnly Property ExtraTitel As String
        Get
            Return _ExtraTitel
        End Get
    End Property

    Public Overrides ReadOnly Property MenuId As Integer
        Get
            Return _MenuId
        End Get
    End Property

    Public Overrides ReadOnly Property PdfSoort As DocumentSoort?
        Get
            Return _PdfSoort
        End Get
    End Property

    Public Overrides ReadOnly Property Uitleg As String
        Get
            Return _Uitleg
        End Get
    End Property

    ''' <summary>
    ''' The title is a function, not a string, so it is worked out each time the panel title is
    ''' shown. For example, a chosen transporter "Van Dijk" on a return note gives "Transport en
    ''' terugname (Van Dijk, terugname)". The "(geen)" entry (Waarde 0) adds nothing to the
    ''' brackets.
    ''' </summary>
    Public Overrides Function ExtraPanelen() As IList(Of Documentpaneel)
        Return New List(Of Documentpaneel) From {
            New Documentpaneel With {.Sleutel = "transport", .Inhoud = _transportPaneel,
                .Titel = Function()
                             Dim tr = TryCast(_transporteur.SelectedItem, Keuze)
                             Dim wat As New List(Of String)
                             If tr IsNot Nothing AndAlso tr.Waarde <> 0 Then wat.Add(tr.Tekst)
                             If _terugname.IsChecked.GetValueOrDefault Then wat.Add(Vt("terugname"))
                             Return Vt("Transport en terugname") & If(wat.Count > 0, $" ({String.Join(", ", wat)})", "")
                         End Function}
        }
    End Function

    ''' <summary>
    ''' The restant action gets an opener that builds a fresh delivery-note view for a given number.
    ''' </summary>
    Public Overrides Function ExtraActies() As IList(Of Bronactie)
        Return New List(Of Bronactie) From {
            TransportMailActie(),
            Voorraadactie.RestantActie(Diensten, VoorraadDocument.Leveringsbon,
                                       Function(nr) VerkoopdocumentView.Leveringsbon(Diensten, nr))
        }
    End Function

    ' De mail naar de transporteur; bijlage is de PDF van deze bon. Tekst uit
    ' Beheer › Bedrijfsinstellingen › E-mailteksten › Transport.
    Private Function TransportMailActie() As Bronactie
        ' A new Bronactie is built on each call; both ExtraActies and the panel button use this,
        ' so both run TransportMailAsync.
        Return New Bronactie With {
            .Tekst = "Mail naar de transporteur…",
            .Uitleg = "De leveringsbon mailen naar de transporteur (tabblad Transport en terugname), met de tekst van Beheer › Bedrijfsinstellingen › E-mailteksten › Transport.",
            .Actie = AddressOf TransportMailAsync}
    End Function

    ''' <summary>
    ''' Status priority is cancelled, then invoiced, then finished, else open. A return note
    ''' prefixes the lowercased state, e.g. "Terugnamebon · afgewerkt".
    ''' </summary>
    Public Overrides Function Toestand(doc As Verkoopdocument) As String
        Dim b = CType(doc, Documenten.Leveringsbon)
        Dim basis As String = If(b.IsGeannuleerd, "Geannuleerd",
                                If(b.IsDoorgeboekt, "Gefactureerd",
                                   If(b.IsAfgewerkt, "Afgewerkt", "Open")))
        Return If(b.IsTerugname, "Terugnamebon · " & basis.ToLowerInvariant(), basis)
    End Function

    Public Overrides Function Lijst() As Avalonia.Controls.Control
        Return New LeveringsbonnenView(Diensten)
    End Function

    ' Doorboeken naar factuur.
    Public Overrides ReadOnly Property ActieTekst As String
        Get
            ' Without the right from Mag(14, Toegang.Toevoegen) the label is an empty text instead
            ' of "Factureren"; SelectieTekst applies the same check.
            Return If(Diensten.Mag(14, Toegang.Toevoegen),
                "Factureren", "")
        End Get
    End Property

    Private _ActieUitleg As String = "Maakt een factuur van deze bon (doorboeken), zoals in TALTENIX."
    Public Overrides ReadOnly Property ActieUitleg As String
        Get
            Return _ActieUitleg
        End Get
    End Property

    Public Overrides ReadOnly Property SelectieTekst As String
        Get
            Return If(Diensten.Mag(14, Toegang.Toevoegen),
                "Gekozen lijnen factureren", "")
        End Get
    End Property

    Public Overrides ReadOnly Property Actie2Tekst As String
        Get
            ' Switches wording between booking goods back into stock and taking them out,
            ' following the return flag of the note on screen.
            Return If(_huidig?.IsTerugname,
                      "Terug in voorraad", "Voorraad afboeken")
        End Get
    End Property

    Public Overrides ReadOnly Property Actie2Uitleg As String
        Get
            Return If(_huidig?.IsTerugname,
                      "Terugnamebon: het materiaal dat nog niet geboekt is, komt terug in de voorraad (standaardlocatie van elk artikel).",
                      "Het materiaal dat nog niet van de voorraad komt, afboeken van de standaardlocatie van elk artikel.")
        End Get
    End Property

    Public Overrides Function Actie2Zichtbaar(doc As Verkoopdocument) As Boolean
        Dim b = CType(doc, Documenten.Leveringsbon)
        ' Visible only for a saved (numbered), not cancelled note with at least one article line
        ' that is not yet booked and has a non-zero quantity.
        Return doc.Nummer <> "" AndAlso Not b.IsGeannuleerd AndAlso
               doc.Lijnen.Any(Function(l) l.ArtikelId <> 0 AndAlso Not l.IsAfgeboekt AndAlso l.Aantal <> 0)
    End Function

    Public Overrides Function Actie2Async(vanaf As Control, doc As Verkoopdocument) As Task(Of (Foutmelding As String, Opening As Control))
        ' The opener reloads the delivery-note view so the booked lines show their new state.
        Return Voorraadactie.AfboekenAsync(vanaf, Diensten, VoorraadDocument.Leveringsbon, doc.Nummer,
            Function() VerkoopdocumentView.Leveringsbon(Diensten, doc.Nummer))
    End Function

    Private _afboeken As CheckBox
    ''' <summary>
    ''' Creates the checkboxes and wires each change to gewijzigd. The checkboxes go into
    ''' KopVinkjesPaneel and the stock checkbox becomes BalkElement, so the returned Panel is empty
    ''' on purpose. The transport panel is built here as well, which ExtraPanelen later hands out.
    ''' </summary>
    Public Overrides Function MaakExtra(gewijzigd As Action) As Control
        _afgewerkt = New CheckBox With {.Content = "Afgewerkt (klaar om te factureren)", .Margin = New Thickness(0, 0, 18, 0)}
        _geannuleerd = New CheckBox With {.Content = "Geannuleerd", .Margin = New Thickness(0, 0, 18, 0)}
        AddHandler _afgewerkt.IsCheckedChanged, Sub(s, e) gewijzigd()
        AddHandler _geannuleerd.IsCheckedChanged, Sub(s, e) gewijzigd()

        ' Afwerking is geen balkknop maar een vinkje bij de kopvinkjes.
        _afboeken = Voorraadactie.AutomatischVinkje(Diensten, VoorraadDocument.Leveringsbon)
        Dim kop As New WrapPanel
        kop.Children.Add(_afgewerkt)
        kop.Children.Add(_geannuleerd)
        KopVinkjesPaneel = kop
        ' Het balkvinkje komt op de balk.
        BalkElement = _afboeken

        _transportPaneel = MaakTransportPaneel(gewijzigd)
        Return New Panel()
    End Function

    Public Overrides ReadOnly Property ExtraAlsTabblad As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property NaarProjectMogelijk As Boolean
        Get
            Return Diensten.Mag(38, Toegang.Schrijven)
        End Get
    End Property

    ' Na bewaren de voorraad boeken volgens het balkvinkje. Met de optie
    ' "Afgewerkt = voorraadwijziging" gaat een afgewerkte bon ook zonder dat vinkje.
    Public Overrides Function NaBewarenAsync(nummer As String) As Task(Of String)
        ' With "finished" ticked, the bar checkbox unticked and the GlobalBookStock option on, a
        ' throwaway checkbox that is ticked and copies the bar checkbox's visibility is passed
        ' instead. That way the stock is booked without touching the user's checkbox. In every
        ' other case the bar checkbox decides.
        If _afgewerkt IsNot Nothing AndAlso _afgewerkt.IsChecked.GetValueOrDefault AndAlso
           Not _afboeken.IsChecked.GetValueOrDefault AndAlso
           Documentopties.Lees(BonOpties, "GlobalBookStock") Then
            Dim boek = New CheckBox With {.IsChecked = True, .IsVisible = _afboeken.IsVisible}
            Return Voorraadactie.NaBewarenAsync(Diensten, boek, VoorraadDocument.Leveringsbon, nummer)
        End If
        Return Voorraadactie.NaBewarenAsync(Diensten, _afboeken, VoorraadDocument.Leveringsbon, nummer)
    End Function

    ''' <summary>
    ''' Copies the loaded note into the controls; magBewaren turns all inputs on or off together,
    ''' and _huidig is set so the Actie2 texts follow this note.
    ''' </summary>
    Public Overrides Sub VulExtra(doc As Verkoopdocument, magBewaren As Boolean)
        Dim b = CType(doc, Documenten.Leveringsbon)
        _afgewerkt.IsChecked = b.IsAfgewerkt
        _geannuleerd.IsChecked = b.IsGeannuleerd
        _afgewerkt.IsEnabled = magBewaren
        _geannuleerd.IsEnabled = magBewaren
        _huidig = b

        ' Transporteur: staat die van deze bon niet in de lijst (een oude bon
        ' of een uitgevinkte relatie), dan komt hij erbij als "relatie <nr>".
        Dim keuzes = TryCast(_transporteur.ItemsSource, List(Of Keuze))
        ' If the note's transporter is missing from the list, it is appended as "relatie <id>".
        ' For example, TransporteurId 57 gives "relatie 57". Concat builds a new list, which
        ' becomes the new ItemsSource. This is skipped while the lists are not loaded yet (keuzes
        ' is Nothing).
        If keuzes IsNot Nothing AndAlso b.TransporteurId <> 0 AndAlso
           Not keuzes.Any(Function(k) k.Waarde = b.TransporteurId) Then
            keuzes = keuzes.Concat({
                New Keuze With {.Waarde = b.TransporteurId, .Tekst = VtF($"relatie {b.TransporteurId}")}}).ToList()
            _transporteur.ItemsSource = keuzes
        End If
        ' A TransporteurId of 0 selects the "(geen)" entry; with no list loaded the selection is
        ' cleared.
        _transporteur.SelectedItem = If(keuzes IsNot Nothing,
            keuzes.FirstOrDefault(Function(k) k.Waarde = b.TransporteurId), Nothing)
        _transporteur.IsEnabled = magBewaren

        _terugname.IsChecked = b.IsTerugname
        ' Once stock has been booked or the note invoiced, the return flag is locked, and the
        ' tooltip below says why.
        _terugname.IsEnabled = magBewaren AndAlso Not b.HeeftBoekingen
        ToolTip.SetTip(_terugname,
            If(b.HeeftBoekingen,
               "Er is al voorraad geboekt of gefactureerd op deze bon: terugname aan- of uitzetten kan niet meer. Maak een nieuwe bon.",
               "Een terugnamebon: de klant brengt goederen terug. Voorraad boeken telt ze bij (niet af), en factureren geeft een creditnota. " &
               "Zoals het vinkje Terugnamebon in TALTENIX; de afdruk heet dan ‘Terugnamebon’."))
        ' A cost of 0 is shown as an empty box rather than "0".
        _terugnameKosten.Text =
            If(b.TerugnameKosten = 0, "", CStr(b.TerugnameKosten))
        ' The cost box is only editable on a return note; the IsCheckedChanged handler from
        ' MaakTransportPaneel keeps this in step when the checkbox is toggled.
        _terugnameKosten.IsEnabled = magBewaren AndAlso b.IsTerugname
    End Sub

    Public Overrides Sub LeesExtra(doc As Verkoopdocument)
        Dim b = CType(doc, Documenten.Leveringsbon)
        b.IsAfgewerkt = _afgewerkt.IsChecked.GetValueOrDefault
        b.IsGeannuleerd = _geannuleerd.IsChecked.GetValueOrDefault
        ' With no selected Keuze the transporter becomes 0.
        b.TransporteurId = If(TryCast(_transporteur.SelectedItem, Keuze)?.Waarde, 0)
        b.IsTerugname = _terugname.IsChecked.GetValueOrDefault
        Dim kosten As Integer
        ' The cost text is trimmed, a trailing "%" is removed and the rest is parsed as an
        ' integer. For example, " 15 %" becomes "15" and then 15, "150" is clamped to 100, and
        ' "-5" becomes 0. Text that does not parse, or a note that is not a return note, stores 0.
        b.TerugnameKosten =
            If(b.IsTerugname AndAlso Integer.TryParse(
                    If(_terugnameKosten.Text, "").Trim.TrimEnd("%"c).Trim, kosten),
               Math.Max(0, Math.Min(100, kosten)), 0)
    End Sub

    ' ==== Keuzelijsten asynchroon laden.
    Public Overrides Async Function LaadLijstenAsync() As Task
        ' One call returns all lists; the statuses are also what Status() looks up for the memo
        ' text.
        Dim lijsten = Await Diensten.Leveringsbonnen.KeuzelijstenAsync
        Statussen = lijsten.Statussen
        BtwCodes = lijsten.BtwCodes
        _transporteurs = lijsten.Transporteurs
        ' "(geen)" with Waarde 0 always leads the list. Assigning a new list drops any "relatie
        ' <id>" entry that VulExtra added earlier.
        _transporteur.ItemsSource = {New Keuze With {.Waarde = 0, .Tekst = "(geen)"}}.Concat(_transporteurs).ToList
        _geenTransporteurs.IsVisible = _transporteurs.Count = 0
    End Function

    ''' <summary>
    ''' Returns (message, view to open). An empty message with Nothing means the user stopped, or
    ''' there is nothing to report.
    ''' </summary>
    Private Async Function TransportMailAsync(vanaf As Control, doc As Verkoopdocument) As Task(Of (Foutmelding As String, Opening As Control))
        Dim bon = CType(doc, Documenten.Leveringsbon)
        ' Reads the TransporteurId stored on the note, not the combo box, so an unsaved choice
        ' does not count yet.
        If bon.TransporteurId = 0 Then Return ("Kies eerst een transporteur (tabblad Transport en terugname) en bewaar.", Nothing)
        ' A Nothing proposal ends the action quietly.
        Dim bericht = Await Diensten.Versturen.VoorstelAsync(DocumentSoort.Transport, bon.Nummer)
        If bericht Is Nothing Then Return ("", Nothing)
        ' A missing address only triggers a warning. The flow goes on so the address can be typed
        ' in the mail dialog that follows.
        If bericht.Aan = "" Then
            Await Dialoog.VraagAsync(vanaf, "Geen e-mailadres",
                "De transporteur heeft geen e-mailadres op zijn relatiefiche. Vul het hierna zelf in, of zet het op de fiche.",
                {"Verder"})
        End If
        Dim mailKeuze = Await MailDialoog.NakijkenAsync(vanaf, bericht)
        If mailKeuze = MailDialoog.MailKeuze.Annuleren Then Return ("", Nothing)
        Dim soort = DocumentSoort.Leveringsbon
        ' The PDF is made with the print options for delivery notes, so option-driven changes such
        ' as hidden prices also apply to the attachment.
        Dim pdf = Await Diensten.Afdrukken.PdfAsync(soort, bon.Nummer, Documentopties.Afdrukopties(soort))
        If pdf.Fout <> "" Then Return (Vt("PDF maken lukte niet: ") & pdf.Fout, Nothing)
        ' A fresh folder per mail lets the attachment carry bericht.Bestandsnaam as its file name
        ' without clashing with earlier attachments; Copy overwrites within that folder.
        Dim map = Path.Combine(Path.GetTempPath(), "PrivoNix", "bijlage-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(map)
        Dim bijlage = Path.Combine(map, bericht.Bestandsnaam & ".pdf")
        File.Copy(pdf.PdfPad, bijlage, True)
        Await Mailprogramma.KlaarVoorAsync(mailKeuze = MailDialoog.MailKeuze.Versturen)
        ' "Versturen" sends straight away; any other non-cancel choice opens the message in the
        ' mail program for the user to finish. Extra attachments of the proposal follow the PDF in
        ' both cases.
        If mailKeuze = MailDialoog.MailKeuze.Versturen Then
            Mailprogramma.Verstuur(bericht, {bijlage}.Concat(bericht.ExtraBijlagen))
            Return (VtF($"Verstuurd naar de transporteur ({bericht.Aan}), met de leveringsbon als bijlage."), Nothing)
        End If
        Dim programma = Mailprogramma.Open(bericht, {bijlage}.Concat(bericht.ExtraBijlagen))
        Return (VtF($"De mail naar de transporteur staat klaar in {programma}, met de leveringsbon als bijlage."), Nothing)
    End Function

    Private Function MaakTransportPaneel(gewijzigd As Action) As Control
        ' These handlers go on the ReadOnly field controls, which exist from construction, so they
        ' can be attached here rather than in the constructor.
        AddHandler _transporteur.SelectionChanged, Sub() gewijzigd()
        AddHandler _terugname.IsCheckedChanged, Sub()
                                                    ' The cost box follows both the checkbox's own
                                                    ' enabled state and its tick. A read-only note
                                                    ' therefore keeps the box disabled even when ticked.
                                                    ' The panel title is refreshed because it mentions
                                                    ' "terugname".
                                                    _terugnameKosten.IsEnabled = _terugname.IsEnabled AndAlso _terugname.IsChecked.GetValueOrDefault
                                                    gewijzigd()
                                                    TitelsBijwerken?.Invoke()
                                                End Sub
        AddHandler _terugnameKosten.TextChanged, Sub() gewijzigd()
        ToolTip.SetTip(_terugname,
            "Een terugnamebon: de klant brengt goederen terug. Voorraad boeken telt ze bij (niet af), en factureren geeft een creditnota. " &
            "Zoals het vinkje Terugnamebon in TALTENIX; de afdruk heet dan ‘Terugnamebon’.")
        ToolTip.SetTip(_terugnameKosten,
            "Terugnamekosten: zoveel procent minder op het totaal van de terugnamebon (een geheel getal, zoals in TALTENIX).")
        _geenTransporteurs.TextWrapping = TextWrapping.Wrap

        ' De mail naar de transporteur; de bijlage is onze bon. Het e-mailadres
        ' komt van de transporteur onder Relaties.
        Dim transportMail As New Button With {
            .Content = "✉  Mail naar de transporteur…"}
        transportMail.Classes.Add("Secondary")
        ToolTip.SetTip(transportMail,
            "Een mail naar het e-mailadres van de transporteur met de leveringsbon als bijlage. " &
            "De tekst stel je in bij Beheer › Bedrijfsinstellingen › E-mailteksten › Transport (TALTENIX: Begeleidende emailtekst transport).")
        AddHandler transportMail.Click, Async Sub(s, e)
                                            ' The button goes through the host's Uitvoeren
                                            ' callback, the same path as the action list; without
                                            ' a host callback the click does nothing.
                                            If Uitvoeren IsNot Nothing Then
                                                Await Uitvoeren(TransportMailActie())
                                            End If
                                        End Sub

        Dim transporteurRij As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 10}
        transporteurRij.Children.Add(New TextBlock With {.Text = "Transporteur", .Width = 130, .VerticalAlignment = VerticalAlignment.Center})
        ' The three ReadOnly controls go through Ouder.Los before being added to a new parent row.
        transporteurRij.Children.Add(Ouder.Los(_transporteur))
        transporteurRij.Children.Add(transportMail)
        Dim terugnameRij As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 10}
        terugnameRij.Children.Add(New TextBlock With {.Text = "Terugname", .Width = 130, .VerticalAlignment = VerticalAlignment.Center})
        terugnameRij.Children.Add(Ouder.Los(_terugname))
        terugnameRij.Children.Add(New TextBlock With {.Text = "Terugnamekosten", .VerticalAlignment = VerticalAlignment.Center})
        terugnameRij.Children.Add(Ouder.Los(_terugnameKosten))
        terugnameRij.Children.Add(New TextBlock With {.Text = "%", .VerticalAlignment = VerticalAlignment.Center})
        Dim paneel As New StackPanel With {.Spacing = 10}
        paneel.Children.Add(transporteurRij)
        paneel.Children.Add(Ouder.Los(_geenTransporteurs))
        paneel.Children.Add(terugnameRij)
        Return paneel
    End Function

    Public Overrides Async Function HaalAsync(nummer As String) As Task(Of Verkoopdocument)
        Dim doc = Await Diensten.Leveringsbonnen.HaalAsync(nummer)
        ' Records the loaded status so BewaarAsync can detect a status change.
        If doc IsNot Nothing Then _statusBij = CType(doc, Documenten.Leveringsbon).Status
        Return doc
    End Function

    Public Overrides Async Function NieuwAsync(relatieId As Integer) As Task(Of Verkoopdocument)
        ' Er is nog geen status om bij te houden.
        Dim doc = Await Diensten.Leveringsbonnen.NieuwAsync(relatieId)
        _statusBij = 0
        ' Fills the remarks of the new note through Mededelingen.VulAsync.
        Await Mededelingen.VulAsync(Diensten, doc, Mededelingen.Leveringsbon)
        Return doc
    End Function

    ' Een statuswijziging gaat als regel in het memo bij bewaren
    ' (bedrijfsvlag "fl_delivery_statetomemo").
    Public Overrides Async Function BewaarAsync(doc As Verkoopdocument) As Task(Of DocumentResultaat)
        ' On a failed save it returns before the memo and before _statusBij changes, so the next
        ' attempt still compares against the original status.
        Dim resultaat = Await Diensten.Leveringsbonnen.BewaarAsync(CType(doc, Documenten.Leveringsbon))
        If resultaat.Fout <> "" Then Return resultaat
        Await Mededelingen.OnthoudAsync(Diensten, doc, Mededelingen.Leveringsbon)
        ' The memo line is written only for a numbered note whose status changed and when the
        ' company setting is exactly "1". It reads "date ; login ; old -> new", with the names
        ' coming from Status(). Any exception from reading settings or writing the memo is
        ' swallowed, so the save result still stands.
        If doc.Nummer <> "" AndAlso doc.Status <> _statusBij Then
            Try
                Dim instellingen = Await Diensten.Bedrijfsinstellingen.LeesAsync
                Dim waarde As String = Nothing
                If instellingen.TryGetValue("Bedrijf:fl_delivery_statetomemo", waarde) AndAlso waarde = "1" Then _
                    Await Diensten.Documentacties.LeveringsbonMemoAsync(resultaat.Nummer,
                                                                        $"{Date.Today.ToShortDateString} ; {Diensten.Gebruiker?.Login} ; {Status(_statusBij)} -> {Status(doc.Status)}")
            Catch
            End Try
        End If
        ' The saved status becomes the new baseline, so saving again without a change writes no
        ' memo.
        _statusBij = doc.Status
        Return resultaat
    End Function

    ''' <summary>
    ''' Refuses invoiced or cancelled notes, then asks for the target with KiesDoelAsync. A Nothing
    ''' in Item1 means the user cancelled. A non-empty Item1 makes the message say "Bijgeboekt"
    ''' rather than "Gefactureerd".
    ''' </summary>
    Public Overrides Async Function ActieAsync(vanaf As Control, doc As Verkoopdocument) As Task(Of (Foutmelding As String, Opening As Control))
        Dim bon = CType(doc, Documenten.Leveringsbon)
        If bon.IsDoorgeboekt Then Return ("Deze bon is al gefactureerd.", Nothing)
        If bon.IsGeannuleerd Then Return ("Een geannuleerde bon kan niet gefactureerd worden.", Nothing)
        Dim doel = Await Facturatie.KiesDoelAsync(vanaf, Diensten, 2, bon.Nummer)
        If doel.Item1 Is Nothing Then Return ("", Nothing)
        Dim resultaat = Await Diensten.Facturen.DoorboekenAsync({bon.Nummer}, doel.Item2, doel.Item1)
        ' When nothing was invoiced, the reason of the first skipped entry is shown.
        If resultaat.Facturen.Count = 0 Then
            Return (VtF($"Niet gefactureerd: {resultaat.Overgeslagen.FirstOrDefault.Item2}."), Nothing)
        End If
        ' Only the first resulting invoice is reported and opened. Its kind decides between the
        ' words creditnota and factuur.
        Dim f = resultaat.Facturen(0)
        Return (VtF($"{Vt(If(doel.Item1 <> "", "Bijgeboekt", "Gefactureerd"))} op {Vt(If(f.Item2 = FactuurSoort.Creditnota, "creditnota", "factuur"), "aantal")} {f.Item1}."),
                VerkoopdocumentView.Factuur(Diensten, f.Item1, f.Item2))
    End Function

    ' Gekozen lijnen factureren; de resterende lijnen blijven op de bon open.
    Public Overrides Async Function SelectieAsync(vanaf As Control, doc As Verkoopdocument, lijnen As IReadOnlyList(Of DocumentLijn)) As Task(Of (Foutmelding As String, Opening As Control))
        ' Unlike ActieAsync, only cancelled notes are refused here. The chosen lines are passed by
        ' their Volgnr, and the remaining lines stay open on the note.
        Dim bon = CType(doc, Documenten.Leveringsbon)
        If bon.IsGeannuleerd Then Return ("Een geannuleerde bon kan niet gefactureerd worden.", Nothing)
        Dim doel = Await Facturatie.KiesDoelAsync(vanaf, Diensten, 2, bon.Nummer)
        If doel.Item1 Is Nothing Then Return ("", Nothing)
        Dim resultaat = Await Diensten.Facturen.BonDoorboekenAsync(bon.Nummer, lijnen.Select(Function(l) l.Volgnr),
                                                                    doel.Item2, doel.Item1)
        If resultaat.Facturen.Count = 0 Then
            Return (VtF($"Niet gefactureerd: {resultaat.Overgeslagen.FirstOrDefault.Item2}."), Nothing)
        End If
        Dim f = resultaat.Facturen(0)
        ' The line count drives the plural. For example, 1 gives "1 lijn" and 3 gives "3 lijnen".
        Return (VtF($"{lijnen.Count} lijn{VerkoopTaal.PluralSuffix(lijnen.Count, "en")} gefactureerd op {Vt(If(f.Item2 = FactuurSoort.Creditnota, "creditnota", "factuur"), "aantal")} {f.Item1}; de rest van de bon blijft open."),
                VerkoopdocumentView.Factuur(Diensten, f.Item1, f.Item2))
    End Function

    ' Naar project: de lijnen gaan als materiaal naar de nacalculatie van het
    ' project, met kost- en verkoopprijs. Factureren kan daarna nog.
    Public Overrides Async Function NaarProjectAsync(vanaf As Control, doc As Verkoopdocument) As Task(Of (Foutmelding As String, Opening As Control))
        ' A preview runs first, so errors and an empty transfer are reported before any
        ' confirmation is asked.
        Dim voorbeeld = Await Diensten.Leveringsbonnen.NaarProjectVoorbeeldAsync(doc.Nummer)
        If voorbeeld.Fout <> "" Then Return (voorbeeld.Fout, Nothing)
        If voorbeeld.Materiaal = 0 Then Return ("Er is niets (meer) naar het project door te boeken: alles is al geleverd, gefactureerd of op het project geboekt.", Nothing)
        Dim antwoord = Await Dialoog.VraagAsync(vanaf, "Naar het project?",
            (If(voorbeeld.Materiaal = 1,
               VtF($"{voorbeeld.Materiaal} lijn van deze bon gaat naar de nacalculatie van project {voorbeeld.ProjectId} {voorbeeld.Project}, met kost- en verkoopprijs. "),
               VtF($"{voorbeeld.Materiaal} lijnen van deze bon gaan naar de nacalculatie van project {voorbeeld.ProjectId} {voorbeeld.Project}, met kost- en verkoopprijs. "))) &
            Vt("Factureren kan daarna nog, zoals in TALTENIX."),
            {"Annuleren", "Naar het project"})
        ' Answer index 1 is the second button, "Naar het project"; anything else cancels without a
        ' message.
        If antwoord <> 1 Then Return ("", Nothing)
        Dim resultaat = Await Diensten.Leveringsbonnen.NaarProjectAsync(doc.Nummer)
        If resultaat.Fout <> "" Then Return (Vt("Niet doorgeboekt: ") & resultaat.Fout, Nothing)
        ' Reopens the delivery note so the lines posted to the project show their new state.
        Return (VtF($"{resultaat.Materiaal} lijn{VerkoopTaal.PluralSuffix(resultaat.Materiaal, "en")} doorgeboekt naar project {resultaat.ProjectId}."),
                VerkoopdocumentView.Leveringsbon(Diensten, doc.Nummer))
    End Function

    ' De naam bij een statuscode, voor het statuswijzigingsmemo.
    Private Function Status(code As Integer) As String
        ' Code 0 and codes missing from Statussen both give an empty name, so the memo line then
        ' shows an empty side.
        Return If(code <> 0,
                  If(Statussen.FirstOrDefault(Function(k) k.Waarde = code)?.Tekst, ""), "")
    End Function

End Class
