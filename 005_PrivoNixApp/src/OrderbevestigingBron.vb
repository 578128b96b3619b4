' Supplies everything a generic document screen needs to show and edit an order confirmation, or,
' when constructed with the flag set, a work preparation that shares the same data, service
' interface and list. A single read-only flag picks the service, name, menu, PDF kind, trace kind
' and list view, and decides whether the second action exists. MaakExtra builds the delivery,
' project and dossier controls and must run before VulExtra and LeesExtra, which copy values
' between those controls and an Orderbevestiging. The main, selection and second actions each hand
' back a message and an optional view to open.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Aanmelding
Imports PrivoNix.Afdrukken
Imports PrivoNix.Data.Documenten
Imports PrivoNix.Documenten

''' <summary>
''' De orderbevestiging als document: regels, leverdatum, project,
''' dossier en vinkjes, en ‘Bestellen, leveren, factureren…’ om bestellen, leveren (ook deel), reserveren
''' en factureren. Werkvoorbereiding deelt alles met de orderbevestiging:
''' gelijke gegevens en lijst, alleen nummerreeks, naam en vermelding.
''' </summary>
Public Class OrderbevestigingBron
    Inherits DocumentBron

    ''' <summary>
    ''' Fixed at construction; every mode-dependent member below reads it, so one instance never
    ''' switches between order confirmation and work preparation.
    ''' </summary>
    Private ReadOnly _wv As Boolean

    Public Sub New(diensten As Diensten, Optional werkvoorbereiding As Boolean = False)
        MyBase.New(diensten)
        _wv = werkvoorbereiding
    End Sub

    Public ReadOnly Property IsWerkvoorbereiding As Boolean
        Get
            Return _wv
        End Get
    End Property

    Private ReadOnly Property Dienst As IOrderbevestigingen
        Get
            ' Both modes use the same IOrderbevestigingen interface, so loading, saving, creating
            ' and pick lists all go through this one property and differ only in which service
            ' answers.
            Return If(_wv, Diensten.Werkvoorbereidingen, Diensten.Orderbevestigingen)
        End Get
    End Property

    Public Overrides ReadOnly Property Naam As String
        Get
            Return If(_wv, "werkvoorbereiding", "orderbevestiging")
        End Get
    End Property

    Public Overrides ReadOnly Property ExtraTitel As String
        Get
            Return "Levering & project"
        End Get
    End Property

    Public Overrides ReadOnly Property MenuId As Integer
        Get
            Return If(_wv, 89, 36)
        End Get
    End Property

    Public Overrides ReadOnly Property PdfSoort As DocumentSoort?
        Get
            Return If(_wv, DocumentSoort.WerkVoorbereiding, DocumentSoort.OrderCustomer)
        End Get
    End Property

    Public Overrides ReadOnly Property Uitleg As String
        Get
            Return If(_wv,
              "Bestellen, leveren, reserveren en factureren doe je met 'Bestellen, leveren, factureren…' bovenaan.",
              "Bestellen, leveren, reserveren en factureren doe je met 'Bestellen, leveren, factureren…' bovenaan. " &
              "Een deel factureren: kies de lijnen en rechtsklik › Gekozen lijnen factureren.")
        End Get
    End Property

    Public Overrides Function BewaarAsync(doc As Verkoopdocument) As Task(Of DocumentResultaat)
        ' The document must be an Orderbevestiging; any other Verkoopdocument fails the DirectCast
        ' with an InvalidCastException.
        Return Dienst.BewaarAsync(DirectCast(doc, Orderbevestiging))
    End Function

    Public Overrides ReadOnly Property AanvullingKolom As String = "Leverancier · voorraad"
    Public Overrides ReadOnly Property ActieTekst As String = "Bestellen, leveren, factureren…"
    Public Overrides ReadOnly Property ActieUitleg As String = "Bestelbonnen per leverancier, een leveringsbon (ook voor een deel), de voorraadartikels reserveren, of een factuur voor wat nog niet geleverd is."

    Public Overrides Function ActieZichtbaar(doc As Verkoopdocument) As Boolean
        ' The action needs a saved document (non-empty number) that carries no lock text, so a
        ' new, unsaved document never shows it.
        Return doc.Nummer <> "" AndAlso doc.Vergrendeld = ""
    End Function

    Public Overrides Function ActieAsync(vanaf As Control, doc As Verkoopdocument) _
            As Task(Of (String, Control))
        ' The number is copied into a local so the view factory reopens this document by the
        ' number it had when the action started.
        Dim nummer = doc.Nummer
        ' A factory is passed instead of a view, so a view is only built when KiesAsync calls it,
        ' and it matches the current mode.
        Return OrderUitvoeren.KiesAsync(vanaf, Diensten, DirectCast(doc, Orderbevestiging),
            Dienst, Function() If(_wv, VerkoopdocumentView.Werkvoorbereiding(Diensten, nummer), VerkoopdocumentView.Orderbevestiging(Diensten, nummer)))
    End Function

    Public Overrides ReadOnly Property SelectieTekst As String
        Get
            ' De deeluitgaande factuur aanmaken kost facturatierecht: alleen wie factureren
            ' mag, ziet zo’n opdracht (facturatiemenu 14, schrijven).
            Return If(Diensten.Mag(14, Toegang.Schrijven), "Gekozen lijnen factureren", "")
        End Get
    End Property
    ''' <summary>
    ''' Empty in work-preparation mode; together with the Not _wv test in Actie2Zichtbaar, this
    ''' means a work preparation cannot spawn another work preparation.
    ''' </summary>
    Public Overrides ReadOnly Property Actie2Tekst As String
        Get
            Return If(_wv, "",
                "Werkvoorbereiding…")
        End Get
    End Property
    Public Overrides ReadOnly Property Actie2Uitleg As String
        Get
            Return "Een werkvoorbereiding (materiaallijst om te bestellen en te leveren) maken met de artikellijnen van deze orderbevestiging."
        End Get
    End Property

    ''' <summary>
    ''' Besides the write right on the work-preparation menu (the MenuId this class uses in that
    ''' mode), the same saved-and-unlocked test as ActieZichtbaar applies.
    ''' </summary>
    Public Overrides Function Actie2Zichtbaar(doc As Verkoopdocument) As Boolean
        ' “Naar een werkvoorbereiding” maakt een nieuwe — vraagt dus nieuw-schrijfrecht.
        Return Not _wv AndAlso doc.Nummer <> "" AndAlso doc.Vergrendeld = "" AndAlso Diensten.Mag(89, Toegang.Schrijven)
    End Function

    Public Overrides Function Toestand(doc As Verkoopdocument) As String
        Dim bon = DirectCast(doc, Orderbevestiging)
        ' Checks run in priority order: a bon that is both cancelled and finished shows
        ' "Geannuleerd", and a bon that is posted but not finished shows "Deels geleverd".
        Return If(bon.IsGeannuleerd, "Geannuleerd",
               If(bon.IsAfgewerkt, "Afgewerkt",
               If(bon.IsDoorgeboekt, "Deels geleverd", "Open")))
    End Function

    Public Overrides Function Lijst() As Control
        Return New OrderbevestigingenView(Diensten, _wv)
    End Function
    Public Overrides ReadOnly Property ReferentieLabel As String = "Referentie van de klant (bestelbon, werf)"

    ''' <summary>
    ''' Created only by MaakExtra; VulExtra and LeesExtra use them without null checks, so MaakExtra
    ''' must have run first, and only ExtraSamenvatting tolerates their absence.
    ''' </summary>
    Private _lever As CalendarDatePicker,
            _project As TextBox, _dossier As TextBox,
            _afgewerkt As CheckBox, _geannuleerd As CheckBox, _bron As TextBlock,
            _links As StackPanel
    ''' <summary>
    ''' True while VulExtra writes values, so the change handlers do not report programmatic filling
    ''' as a user edit.
    ''' </summary>
    Private _vullen As Boolean

    Public Overrides Function MaakExtra(gewijzigd As Action) As Control
        _lever = New CalendarDatePicker With {.HorizontalAlignment = HorizontalAlignment.Stretch,
            .SelectedDateFormat = CalendarDatePickerFormat.Short,
            .Watermark = "nog niet gekend"}
        _project = New TextBox With {.Watermark = "projectnummer"}
        _dossier = New TextBox With {.Watermark = "dossiernummer"}
        _afgewerkt = New CheckBox With {.Content = "Afgewerkt (volledig geleverd)"}
        _geannuleerd = New CheckBox With {.Content = "Geannuleerd"}
        _bron = Kaart.CreateTextBlock("", "Muted") : _bron.TextWrapping = TextWrapping.Wrap
        _links = New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}

        AddHandler _lever.SelectedDateChanged, Sub(s, e) If Not _vullen Then gewijzigd()
        AddHandler _project.TextChanged, Sub(s, e) If Not _vullen Then gewijzigd()
        AddHandler _dossier.TextChanged, Sub(s, e) If Not _vullen Then gewijzigd()
        AddHandler _afgewerkt.IsCheckedChanged, Sub(s, e) If Not _vullen Then gewijzigd()
        AddHandler _geannuleerd.IsCheckedChanged, Sub(s, e) If Not _vullen Then gewijzigd()

        ' The delivery date gets a fixed 200-pixel column; project and dossier share the remaining
        ' width equally, with 12-pixel gaps in between.
        Dim rij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("200,12,*,12,*")}
        Dim pLever As New StackPanel With {.Spacing = 3}
        pLever.Children.Add(Kaart.CreateTextBlock("Leverdatum", "FieldLabel")) : pLever.Children.Add(_lever)
        Dim pProject As New StackPanel With {.Spacing = 3}
        pProject.Children.Add(Kaart.CreateTextBlock("Project", "FieldLabel")) : pProject.Children.Add(_project)
        Dim pDossier As New StackPanel With {.Spacing = 3}
        pDossier.Children.Add(Kaart.CreateTextBlock("Dossier", "FieldLabel")) : pDossier.Children.Add(_dossier)
        rij.Children.Add(pLever)
        Grid.SetColumn(pProject, 2) : rij.Children.Add(pProject)
        Grid.SetColumn(pDossier, 4) : rij.Children.Add(pDossier)

        Dim paneel As New StackPanel With {.Spacing = 8}
        paneel.Children.Add(rij)
        ' Project en dossier dragen een klikbaar knopje naar het project- of dossierblad.
        paneel.Children.Add(_links)
        _afgewerkt.Margin = New Thickness(0, 0, 16, 0) : _geannuleerd.Margin = New Thickness(0, 0, 16, 0)
        Dim vinkjes As New WrapPanel()
        vinkjes.Children.Add(_afgewerkt) : vinkjes.Children.Add(_geannuleerd)
        ' The two checkboxes are not added to this panel but handed to the base class through
        ' KopVinkjesPaneel, which decides where they appear.
        KopVinkjesPaneel = vinkjes
        paneel.Children.Add(_bron)
        Return paneel
    End Function

    Public Overrides Function ExtraSamenvatting() As String
        Dim delen As New List(Of String)
        ' Formats the day without a leading zero and the month with two digits; with no date
        ' chosen, nothing is added.
        If _lever IsNot Nothing AndAlso _lever.SelectedDate.HasValue Then _
            delen.Add(Vt("levering ") & _lever.SelectedDate.Value.ToString("d/MM/yyyy"))
        ' Appending "" turns a Nothing Text into an empty string before Trim; a blank project is
        ' left out, and with no parts at all the result is an empty string.
        If _project IsNot Nothing AndAlso (_project.Text & "").Trim() <> "" Then delen.Add(_project.Text.Trim())
        Return String.Join(" · ", delen)
    End Function

    Public Overrides Sub VulExtra(doc As Verkoopdocument, magBewaren As Boolean)
        Dim bon = DirectCast(doc, Orderbevestiging)
        ' The Finally resets the flag even if a setter throws; otherwise every later user edit
        ' would go unreported.
        _vullen = True
        Try
            _lever.SelectedDate = bon.Leverdatum
            _project.Text = bon.ProjectId : _dossier.Text = bon.DossierId
            _afgewerkt.IsChecked = bon.IsAfgewerkt : _geannuleerd.IsChecked = bon.IsGeannuleerd
            ' Saving rights lock or unlock every field except the cancel box, which follows the
            ' modify right on this mode's own menu, so cancelling can be allowed when saving is
            ' not, or the reverse.
            For Each w As Control In New Control() {_lever, _project, _dossier, _afgewerkt}
                w.IsEnabled = magBewaren
            Next
            _geannuleerd.IsEnabled = Diensten.Mag(MenuId, Toegang.Wijzigen)
            ' A non-empty Referentie is shown as a muted source line; an empty one clears the
            ' text.
            _bron.Text = If(bon.Referentie <> "", Vt("Bron: ") & bon.Referentie, "")

            ' Knopjes project en dossier die naar het projectblad en het dossier wijzen.
            _links.Children.Clear()
            If bon.ProjectId <> "" Then
                Dim projectknop As New Button With {.Content = Vt("Project ") & bon.ProjectId}
                projectknop.Classes.Add("Secondary")
                ' Captures the id as loaded, so the click opens that project even if the text box
                ' is edited afterwards; project navigation uses GaMetTerug, while dossier
                ' navigation below uses Ga.
                Dim project = bon.ProjectId
                AddHandler projectknop.Click, Sub(s, e) Diensten.GaMetTerug(Function() New ProjectFicheView(Diensten, project, Nothing), Nothing)
                _links.Children.Add(projectknop)
            End If
            If bon.DossierId <> "" Then
                Dim knop As New Button With {.Content = Vt("Dossier ") & bon.DossierId}
                knop.Classes.Add("Secondary")
                Dim dossier = bon.DossierId
                AddHandler knop.Click, Sub(s, e) Diensten.Ga(New DossierView(Diensten, dossier))
                _links.Children.Add(knop)
            End If
        Finally
            _vullen = False
        End Try
    End Sub

    Public Overrides Sub LeesExtra(doc As Verkoopdocument)
        Dim bon = DirectCast(doc, Orderbevestiging)
        ' Mirrors VulExtra: ids are trimmed, and the nullable IsChecked becomes False when it has
        ' no value.
        bon.Leverdatum = _lever.SelectedDate
        bon.ProjectId = (_project.Text & "").Trim()
        bon.DossierId = (_dossier.Text & "").Trim()
        bon.IsAfgewerkt = _afgewerkt.IsChecked.GetValueOrDefault()
        bon.IsGeannuleerd = _geannuleerd.IsChecked.GetValueOrDefault()
    End Sub

    Public Overrides Async Function LaadLijstenAsync() As Task
        ' Fetches the statuses and VAT codes from the current mode's service into the base-class
        ' properties.
        Dim keuzes = Await Dienst.KeuzelijstenAsync()
        Statussen = keuzes.Statussen : BtwCodes = keuzes.BtwCodes
    End Function

    Public Overrides Async Function HaalAsync(nummer As String) _
            As Task(Of Verkoopdocument)
        Return Await Dienst.HaalAsync(nummer)
    End Function

    Public Overrides Async Function NieuwAsync(relatieId As Integer) _
            As Task(Of Verkoopdocument)
        Return Await Dienst.NieuwAsync(relatieId)
    End Function

    Public Overrides Async Function SelectieAsync(vanaf As Control, doc As Verkoopdocument,
            lijnen As IReadOnlyList(Of DocumentLijn)) As Task(Of (String, Control))
        ' A Nothing target means the user backed out, which yields an empty message and no view to
        ' open.
        Dim doel = Await Facturatie.KiesDoelAsync(vanaf, Diensten, 1, doc.Nummer)
        If doel.doel Is Nothing Then Return ("", Nothing)
        ' Only the line numbers (Volgnr) of the chosen lines are sent; on an error, only a message
        ' is returned and no view opens.
        Dim resultaat = Await Diensten.Facturen.OrderNaarFactuurAsync(doc.Nummer, doel.facturatiebedrijf,
            lijnen.Select(Function(l) l.Volgnr), doel.doel)
        If resultaat.Fout <> "" Then Return (VtF($"Niet gefactureerd: {resultaat.Fout}."), Nothing)
        ' The plural ending comes from VerkoopTaal.PluralSuffix on the line count, and the
        ' returned view opens the new customer invoice.
        Return (VtF($"{lijnen.Count} lijn{VerkoopTaal.PluralSuffix(lijnen.Count, "en")} gefactureerd op factuur {resultaat.Nummer}."),
               VerkoopdocumentView.Factuur(Diensten, resultaat.Nummer, FactuurSoort.klant))
    End Function

    Public Overrides Async Function Actie2Async(vanaf As Control, doc As Verkoopdocument) _
            As Task(Of (String, Control))
        ' The dialog yields the index of the chosen button; only 1 ("Maken") continues, and any
        ' other result ends with no message and no view.
        If Await Dialoog.VraagAsync(vanaf, "Werkvoorbereiding",
                VtF($"Een werkvoorbereiding maken met de artikellijnen (geen arbeid) van orderbevestiging {doc.Nummer}? Project en dossier gaan mee."),
                New String() {"Annuleren", "Maken"}) <> 1 Then _
            Return ("", Nothing)
        ' Always calls the work-preparation service, whatever the mode, since this action is only
        ' reachable from an order confirmation.
        Dim resultaat = Await Diensten.Werkvoorbereidingen.UitOrderbevestigingAsync(doc.Nummer)
        If resultaat.Fout <> "" Then Return (Vt("Niet gemaakt: ") & resultaat.Fout, Nothing)
        Return (VtF($"Werkvoorbereiding {resultaat.Nummer} gemaakt ({resultaat.Lijnen} lijnen)."),
                VerkoopdocumentView.Werkvoorbereiding(Diensten, resultaat.Nummer))
    End Function

    Public Overrides ReadOnly Property DoorboekSoort As SqlDocumentacties.Soort?
        Get
            Return SqlDocumentacties.Soort.Orderbevestiging
        End Get
    End Property

    Public Overrides ReadOnly Property VerkoophoeveelheidGebruiken As Boolean
        Get
            ' Read from the shared option list, so both modes follow the same setting.
            Return Documentopties.Lees(OrderOpties, "OrderCustomerUseSellQuantity")
        End Get
    End Property

    Public Overrides ReadOnly Property Deelleveringen As Boolean
        Get
            Return DeelleveringenAan()
        End Get
    End Property

    ''' <summary>Of leveringen in delen mogelijk zijn: in delen of integraal in één keer.</summary>
    Public Shared Function DeelleveringenAan() As Boolean
        Return Documentopties.Lees(OrderOpties, "OrderCustomerUsePartialDeliveries")
    End Function

    ''' <summary>
    ''' De document-eigen opties van een orderbevestiging (en werkvoorbereiding) bij klanten.
    ''' </summary>
    Private Shared ReadOnly OrderOpties As New List(Of Documentoptie) From {
        New Documentoptie With {.Register = True, .Naam = "HidePriceOnPrintOrdCust", .Tekst = "Prijzen verbergen op afdruk",
            .Uitleg = "De PDF en het afdrukken van de orderbevestiging (en werkvoorbereiding) tonen geen prijzen."},
        New Documentoptie With {.Register = True, .Naam = "OrderCustomerUseSellQuantity", .Tekst = "Verkoophoeveelheid gebruiken",
            .Uitleg = "Kies je een artikel zonder zelf een aantal in te vullen, dan wordt het aantal de verkoophoeveelheid van het artikel (‘Verkocht per’; leeg = 1)."},
        New Documentoptie With {.Register = True, .Naam = "OrderCustomerStartFollowUp", .Tekst = "Betalingsopvolging starten na afsluiten bon", .InErp = False,
            .Uitleg = "In TALTENIX opent het venster van de betalingen als je een gewijzigde orderbevestiging sluit. In de ERP gebeurt er dan niets: open de betalingen zelf op de factuur."},
        New Documentoptie With {.Register = True, .Naam = "OrderCustomerUsePartialDeliveries", .Tekst = "Werken met deelleveringen",
            .Uitleg = "Aan: bij Leveren kies je per lijn hoeveel er nu geleverd wordt; de rest blijft te leveren (backorder). Uit: elke gekozen lijn wordt volledig geleverd, zoals TALTENIX."}}

    Public Overrides Function Opties() As IList(Of Documentoptie)
        ' Returns the shared list itself, not a copy, so a caller that changes it changes it for
        ' every instance.
        Return OrderOpties
    End Function

    Public Overrides Function Spoorsoort(doc As Verkoopdocument) As Integer
        ' The trace kind depends only on the mode (11 for work preparation, 1 otherwise); the
        ' document argument is not used.
        Return If(_wv, 11, 1)
    End Function

    Public Overrides Function ExtraActies() As IList(Of Bronactie)
        ' A new list is built on each call, and it stays empty when contract management is not
        ' allowed.
        Dim extra As New List(Of Bronactie)
        If NaarOnderhoudscontract.CanManageContracts(Diensten) Then
            ' The "order" kind is passed in both modes, together with the document number.
            extra.Add(New Bronactie With {.Tekst = "Naar een onderhoudscontract…",
                .Uitleg = "Het materiaal van deze order als componenten op een (nieuw) onderhoudscontract van de klant (Doorboeken › Onderhoudscontract in TALTENIX).",
                .Actie = Function(vanaf, doc) NaarOnderhoudscontract.DoeAsync(vanaf, Diensten, "order", doc.Nummer)})
        End If
        Return extra
    End Function

End Class
