' Supplies the invoice and credit-note side of the sales document screen: its options, its status
' text, the extra panels and the save, PDF and credit actions. The base screen calls MaakExtra
' once to build the controls, then VulExtra to fill them from a loaded document and LeesExtra to
' copy edits back. LaadLijstenAsync must have run first, because filling and NieuwAsync read the
' choice lists it stores in _lijsten. The payments and Peppol parts load from the services after
' filling, work on the document kept in _doc, and report back through their own status text
' blocks.
Imports System.Text
Imports System.IO
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Afdrukken
Imports PrivoNix.Aanmelding
Imports PrivoNix.Data.Documenten
Imports PrivoNix.Documenten
Imports PrivoNix.Peppol
Imports PrivoNix.Relaties

''' <summary>Een factuur of een crediteringsfactuur, volledig welke soort die is.</summary>
Public Class FactuurBron : Inherits DocumentBron
    ''' <summary>
    ''' Fixed at construction; it picks the labels, print kind, credit-action text and stock
    ''' direction, and it is passed to every service call that needs the document kind.
    ''' </summary>
    Private ReadOnly _soort As Documenten.FactuurSoort
    Private Const OptieBestand As String = "InvoiceSettings.xml"
    Private Const OptieScherm As String = "FInvoice"
''' <summary>
''' Shared by all instances. Entries with Bestand and Scherm are settings kept per screen, and
''' entries with a BedrijfId apply to the whole company. NaPdfAsync reads "InvoicePrinted" from this
''' same list.
''' </summary>
Private Shared ReadOnly FactuurOpties As New List(Of Documentoptie) From {New Documentoptie With {.Bestand = OptieBestand, .Scherm = OptieScherm, .Naam = "GenerateOGM", .Tekst = "Automatisch OGM genereren", .InErp = False, .Uitleg = "In TALTENIX krijgt een factuur enkel met deze optie een OGM. In de ERP krijgt een factuur altijd een OGM bij het eerste bewaren (nodig voor de QR-code, Peppol en het inlezen van betalingen)."},
        New Documentoptie With {.Bestand = OptieBestand, .Scherm = OptieScherm, .Naam = "InvoicePrinted", .Tekst = "Factuur afgedrukt aanzetten bij afdrukken", .Uitleg = "Na het maken van de PDF staat de factuur op ‘afgedrukt’."},
        New Documentoptie With {.Bestand = OptieBestand, .Scherm = OptieScherm, .Naam = "StartFollowup", .Tekst = "Betalingsopvolging starten na afsluiten bon", .InErp = False, .Uitleg = "In TALTENIX opent het venster van de betalingen als je een gewijzigde factuur sluit. In de ERP gebeurt er dan niets: open de betalingen zelf op de factuur."},
        New Documentoptie With {.BedrijfId = "Bedrijf:fl_invoice_vatrequired", .Naam = "VatRequired", .Tekst = "Btw-nummer verplicht", .Uitleg = "Voor het hele bedrijf: een factuur voor een btw-plichtige klant (Normaal of Medecontractant) kan niet bewaard worden zonder btw-nummer. Particulieren wel."},
        New Documentoptie With {.BedrijfId = "Bedrijf:fl_invoice_accountrequired", .Naam = "AccountRequired", .Tekst = "Grootboekrekening verplicht in de lijnen", .InErp = False, .Uitleg = "Ook TALTENIX controleert dit niet bij het bewaren; de optie wordt enkel bewaard (voor de boekhoudexport). De ERP neemt de grootboekrekening altijd over van het artikel."},
        New Documentoptie With {.BedrijfId = "Bedrijf:fl_invoice_remarknotpassing", .Naam = "RemarkNotPassing", .Tekst = "Opmerkingen niet meenemen naar het volgende document", .Uitleg = "Uit: een nieuwe factuur krijgt de laatst gekozen factuurmededelingen. Aan: de opmerkingen blijven leeg."}}
    Public Overrides Function Spoorsoort(doc As Verkoopdocument) As Integer
        ' Only a Factuur whose Soort is Krediet gets 21; any other document, including a
        ' non-Factuur, gets 3.
        Return If(TypeOf doc Is Factuur AndAlso DirectCast(doc, Factuur).Soort = Documenten.FactuurSoort.Krediet, 21, 3)
    End Function
    Public Overrides Function ExtraActies() As IList(Of Bronactie)
        Return FactuurNaarDocument.Acties(Diensten)
    End Function
    Public ReadOnly Property SoortFactuur As Documenten.FactuurSoort
        Get
            Return _soort
        End Get
    End Property
    Public Overrides Function Opties() As IList(Of Documentoptie)
        Return FactuurOpties
    End Function
    Public Overrides ReadOnly Property DoorboekSoort As SqlDocumentacties.Soort?
        Get
            Return SqlDocumentacties.Soort.Factuur
        End Get
    End Property
    Public Overrides ReadOnly Property DocumentType As Integer
        Get
            ' The kind enum is returned as its integer value, so invoices and credit notes report
            ' different document types.
            Return _soort
        End Get
    End Property
    Public Sub New(diensten As Diensten, Optional soort As Documenten.FactuurSoort = Documenten.FactuurSoort.Factuur)
        MyBase.New(diensten)
        _soort = soort
    End Sub

    Public Overrides ReadOnly Property Naam As String
        Get
            Return If(_soort = Documenten.FactuurSoort.Creditnota, "creditnota", "factuur")
        End Get
    End Property
    Public Overrides ReadOnly Property MenuId As Integer = 14
    Public Overrides ReadOnly Property ExtraTitel As String = "Betaling"
    Public Overrides ReadOnly Property PdfSoort As Afdrukken.DocumentSoort?
        Get
            ' Credit notes print with the credit-note layout and everything else with the invoice
            ' layout; VerstuurPeppolAsync uses this value to build the PDF it sends.
            Return If(_soort = Documenten.FactuurSoort.Krediet, Afdrukken.DocumentSoort.Creditnota, Afdrukken.DocumentSoort.Factuur)
        End Get
    End Property
    Public Overrides ReadOnly Property Uitleg As String = "Versturen via Peppol en de Peppol-status vind je onder Betaling. Aanmaningen staan in het tabblad Aanmaningen bij de facturen."
    ''' <summary>Memo erbij (intern, niet op de afdruk).</summary>
    Public Overrides Function ExtraTekstvelden() As IList(Of (String, TextBox))
        Return New List(Of (String, TextBox)) From {("Memo (intern, niet op de afdruk)", _memo)}
    End Function

    Public Overrides Function ExtraPanelen() As IList(Of Documentpaneel)
        ' The title is a function, so it is re-evaluated and shows the current count of filled
        ' extra fields, for example "Extra velden (2)", or no suffix when none are filled.
        Return New List(Of Documentpaneel) From {New Documentpaneel With {.Sleutel = "velden", .Inhoud = _extra.Paneel, .Titel = Function() VertaalFuncties.Vt("Extra velden") & If(_extra.AantalIngevuld > 0, $" ({_extra.AantalIngevuld})", "")}}
    End Function

    ''' <summary>
    ''' The result is "Betaald" when paid. Otherwise it is "Vervallen" only if the due date is
    ''' strictly before today, so an unpaid invoice due today is still "Open". Only the date parts
    ''' are compared.
    ''' </summary>
    Public Overrides Function Toestand(doc As Verkoopdocument) As String
        With DirectCast(doc, Factuur)
            Return If(.IsBetaald, "Betaald", If(.Vervaldag.Date < Date.Today, "Vervallen", "Open"))
        End With
    End Function

    Public Overrides Function Lijst() As Control
        Return New FacturenView(Diensten)
    End Function

    Public Overrides ReadOnly Property ActieTekst As String
        Get
            ' An empty text hides the credit action, so it appears only for this kind and only for
            ' users with write access.
            Return If(_soort = 1 AndAlso Diensten.Mag(14, Toegang.Schrijven), "Crediteren", "")
        End Get
    End Property

    Public Overrides ReadOnly Property ActieUitleg As String = "Maakt een creditnota met de lijnen van deze factuur die nog niet gecrediteerd zijn."

    Public Overrides Function ActieZichtbaar(doc As Verkoopdocument) As Boolean
        ' An unsaved document has no number yet, and crediting needs a saved invoice number.
        Return doc.Nummer <> ""
    End Function

#Region "De extra panelen: de betaling onderaan"
    ''' <summary>
    ''' Payment term choice; picking one recalculates the due date from _datum.
    ''' </summary>
    Private _termijn As ComboBox
    Private _verval As CalendarDatePicker
    ''' <summary>
    ''' Billing company; it can only change before the invoice has a number.
    ''' </summary>
    Private _bedrijf As ComboBox
    Private _bedrijfBlok As StackPanel
    ''' <summary>
    ''' Shows the structured payment reference, or a placeholder while none exists.
    ''' </summary>
    Private _ogm As TextBlock
    Private _staat As TextBlock
    ''' <summary>
    ''' Summary row with the button that opens the payments dialog; hidden for unsaved documents.
    ''' </summary>
    Private _betalingen As StackPanel
    ' Eén enkele betaling registreren
    Private _betaalRegels As StackPanel
    Private _betaalDatum As CalendarDatePicker
    Private _betaalBedrag As TextBox
    Private _betaalWijze As ComboBox
    Private _betaalOntvangen As TextBox
    Private _betaalTerug As TextBlock
    Private _betaalMelding As TextBlock
    ''' <summary>
    ''' The document last passed to VulExtra. The payment and Peppol code reads its number and kind
    ''' from it.
    ''' </summary>
    Dim _doc As Factuur
    ''' <summary>
    ''' The document date used as the base for due-date calculations; kept current by VulExtra and
    ''' DatumGewijzigd.
    ''' </summary>
    Private _datum As Date = Date.Today
    ''' <summary>
    ''' True while VulExtra sets the controls, so their change handlers do not report the
    ''' programmatic changes as user edits.
    ''' </summary>
    Private _vullen As Boolean

    ''' <summary>
    ''' Must run before VulExtra, which writes into every control created here. Each change handler
    ''' first checks _vullen and then calls gewijzigd.
    ''' </summary>
    Public Overrides Function MaakExtra(gewijzigd As Action) As Control
        _termijn = New ComboBox With {.HorizontalAlignment = HorizontalAlignment.Left}
        _verval = New CalendarDatePicker With {.HorizontalAlignment = HorizontalAlignment.Left, .SelectedDateFormat = CalendarDatePickerFormat.Short}
        _bedrijf = New ComboBox With {.HorizontalAlignment = HorizontalAlignment.Left}
        _ogm = New TextBlock With {.FontSize = 13, .FontWeight = FontWeight.SemiBold, .FontFeatures = Kolom.Tabulair, .VerticalAlignment = VerticalAlignment.Center}
        _staat = Kaart.CreateTextBlock("", "Muted") : _staat.TextWrapping = TextWrapping.Wrap
        AddHandler _termijn.SelectionChanged, Sub(s, e)
                                                  If _vullen Then Return
                                                  Dim keuze = TryCast(_termijn.SelectedItem, Relaties.Keuze)
                                                  ' Selecting a term computes the due date from the
                                                  ' current document date, for example a new term on a
                                                  ' changed date immediately moves the date picker.
                                                  If keuze IsNot Nothing Then _verval.SelectedDate = Documenten.FactuurRegels.Vervaldag(_datum, keuze.Waarde)
                                                  gewijzigd()
                                              End Sub
        AddHandler _verval.SelectedDateChanged, Sub(s, e)
                                                    If _vullen Then Return
                                                    gewijzigd()
                                                End Sub
        AddHandler _bedrijf.SelectionChanged, Sub(s, e)
                                                  If _vullen Then Return
                                                  gewijzigd()
                                              End Sub
        _voorschot = New TextBox With {.HorizontalContentAlignment = HorizontalAlignment.Right, .Watermark = "0,00"}
        ToolTip.SetTip(_voorschot, "Voorschot op deze factuur (advance), zoals in TALTENIX op het tabblad Betaling.")
        AddHandler _voorschot.TextChanged, Sub(s, e)
                                               If _vullen Then Return
                                               gewijzigd()
                                           End Sub
        _memo = New TextBox With {.AcceptsReturn = True, .TextWrapping = TextWrapping.Wrap, .Height = 64}
        ToolTip.SetTip(_memo, "Enkel voor intern gebruik: komt niet op de afdruk (memo, zoals in TALTENIX).")
        AddHandler _memo.TextChanged, Sub(s, e)
                                          If _vullen Then Return
                                          gewijzigd()
                                      End Sub
        ' De extra (vrije) velden: drie herbenoembare velden.
        _extra = New ExtraVelden(gewijzigd, VertaalFuncties.Vt("facturen"))
        ' Columns: term, gap, due date, gap, and a fixed 110-wide advance field.
        Dim lijn = New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,12,*,12,110")}
        lijn.Children.Add(Blok("Betalingstermijn", _termijn))
        Dim vervalBlok = Blok("Vervaldag", _verval) : Grid.SetColumn(vervalBlok, 2) : lijn.Children.Add(vervalBlok)
        Dim voorschotBlok = Blok("Voorschot (€)", _voorschot) : Grid.SetColumn(voorschotBlok, 4) : lijn.Children.Add(voorschotBlok)
        _bedrijfBlok = Blok("Facturatiebedrijf (bepaalt de nummering)", _bedrijf)
        Dim ogmBlok As New StackPanel With {.Spacing = 4} : ogmBlok.Children.Add(Kaart.CreateTextBlock("Gestructureerde mededeling", "FieldLabel")) : ogmBlok.Children.Add(_ogm)
        ' Factureren verandert de voorraad: de optie als een vinkje. Uitgevinkt
        ' factureert enkel het geld, niet de artikels.
        _afboeken = Voorraadactie.FactuurVinkje(Diensten, _soort)
        ' The stock checkbox is handed to the base screen as its bar element; NaBewarenAsync reads
        ' it after saving.
        BalkElement = _afboeken
        Dim paneel = MaakBetalingen()
        Dim peppolDeel = MaakPeppol()
        ' Compact header: terms, payment details and Peppol sit side by side in a three-column
        ' grid. Otherwise the same blocks stack vertically in one column.
        If CompacteKop Then
            Dim termijnBlok As New StackPanel With {.Spacing = 8}
            termijnBlok.Children.Add(lijn)
            termijnBlok.Children.Add(_bedrijfBlok)
            Dim betaalBlok As New StackPanel With {.Spacing = 8}
            betaalBlok.Children.Add(ogmBlok)
            betaalBlok.Children.Add(_staat)
            betaalBlok.Children.Add(paneel)
            ' Clears the top margin set in MaakPeppol so the Peppol block lines up with the other
            ' grid columns.
            peppolDeel.Margin = New Thickness(0)
            Dim rooster As New Grid With {.ColumnDefinitions = New ColumnDefinitions("4*,24,3*,24,3*")}
            rooster.Children.Add(termijnBlok)
            Grid.SetColumn(betaalBlok, 2) : rooster.Children.Add(betaalBlok)
            Grid.SetColumn(peppolDeel, 4) : rooster.Children.Add(peppolDeel)
            Return rooster
        Else
            Dim stapel As New StackPanel With {.Spacing = 8}
            stapel.Children.Add(lijn)
            stapel.Children.Add(_bedrijfBlok)
            stapel.Children.Add(ogmBlok)
            stapel.Children.Add(_staat)
            stapel.Children.Add(paneel)
            stapel.Children.Add(peppolDeel)
            Return stapel
        End If
    End Function

    Public Overrides Function ExtraSamenvatting() As String
        Dim pillen As New List(Of String)
        ' Both checks are needed because this can be called before MaakExtra or with no due date
        ' picked.
        If _verval IsNot Nothing AndAlso _verval.SelectedDate IsNot Nothing Then pillen.Add(VertaalFuncties.Vt("vervalt ") & _verval.SelectedDate.Value.ToString("d/MM/yyyy"))
        ' _betaaldKort is set by VulExtra to "betaald", "deels betaald" or empty; the pills are
        ' joined with " · ".
        If _betaaldKort <> "" Then pillen.Add(VertaalFuncties.Vt(_betaaldKort, "factuur"))
        Return String.Join(" · ", pillen)
    End Function
#Region "Peppol: verzenden en de status"
    Private _peppolStaat As TextBlock, _peppolKnoppen As WrapPanel, _peppolMelding As TextBlock
    Private _peppol As StackPanel
    Private _afboeken As CheckBox
    Private Function MaakPeppol() As Control
        _peppolStaat = New TextBlock With {.VerticalAlignment = VerticalAlignment.Center, .TextWrapping = TextWrapping.Wrap}
        _peppolKnoppen = New WrapPanel
        _peppolMelding = Kaart.CreateTextBlock("", "Muted") : _peppolMelding.TextWrapping = TextWrapping.Wrap

        Dim kop As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        kop.Children.Add(Kaart.CreateTextBlock("Peppol:", "FieldLabel"))
        kop.Children.Add(_peppolStaat)
        ' Starts hidden; ToonPeppol makes it visible once a status has been read, and
        ' LaadPeppolAsync hides it for unsaved invoices.
        _peppol = New StackPanel With {.Spacing = 6, .Margin = New Thickness(0, 6, 0, 0), .IsVisible = False}
        _peppol.Children.Add(kop)
        _peppol.Children.Add(_peppolKnoppen)
        _peppol.Children.Add(_peppolMelding)
        Return _peppol
    End Function

    ''' <summary>Een knoppen-rij-knop zoals in een factuur: met een uitleg erbij,
    ''' zodat de gebruiker ziet wat Verzenden, Vernieuwen, Uitleg en Vrijgeven doen.</summary>
    Private Function PeppolKnop(tekst As String, uitleg As String,
                                actie As Func(Of Button, Task), Optional hoofd As Boolean = False) As Button
        ' Builds one Peppol action button that passes itself to the action so dialogs can anchor
        ' on it.
        Dim knop As New Button With {.Content = tekst, .Margin = New Thickness(0, 0, 8, 4)}
        knop.Classes.Add(If(hoofd, "Primary", "Secondary"))
        ToolTip.SetTip(knop, uitleg)
        AddHandler knop.Click, Async Sub(s, e)
                                   ' The button stays disabled while its action runs, which stops
                                   ' a second click from starting the same send or release twice.
                                   knop.IsEnabled = False
                                   Try
                                       Await actie(knop)
                                   Catch ex As Exception
                                       ' Any exception from the action ends up as text in the
                                       ' Peppol message line instead of escaping the async
                                       ' handler.
                                       _peppolMelding.Text = ex.Message
                                   Finally
                                       knop.IsEnabled = True
                                   End Try
                               End Sub
        Return knop
    End Function

    Private Sub ToonPeppol(s As PeppolStatus)
        ' Rebuilds the whole Peppol block from a status, and is called again after refresh and
        ' release, so it starts by clearing the buttons to avoid duplicates.
        Dim t = s.Toestand
        _peppol.IsVisible = True
        _peppolStaat.Text = If(t = PeppolToestand.NietVerstuurd, VertaalFuncties.Vt("niet via Peppol verstuurd"), VerkoopTaal.PeppolTekst(s))
        ' One colour for refused, another for delivered, and a neutral one for every other state.
        _peppolStaat.Foreground = Thema.Borstel(If(t = PeppolToestand.Geweigerd, "#D64545", If(t = PeppolToestand.Afgeleverd, "#81C019", "#1F2933")))
        _peppolKnoppen.Children.Clear()
        ' Wie de factuur mag schrijven stuurt haar ook weg en maakt ze terug
        ' vrij: wie ze enkel mag bekijken ziet de status en de uitleg, maar geen
        ' knoppen die iets doen.
        Dim wijziging = Diensten.Mag(14, Toegang.Schrijven)
        ' Sending is offered only for a document not yet sent and only with write access.
        If t = PeppolToestand.NietVerstuurd Then
            If wijziging Then _peppolKnoppen.Children.Add(PeppolKnop("Via Peppol versturen…",
                "De factuur als UBL, met de PDF erin, naar de klant op het Peppol-netwerk (zoals in TALTENIX).", AddressOf VerstuurPeppolAsync, True))
        End If
        ' Refresh is offered whenever Peppol has given an id, regardless of access, since it only
        ' reads the status.
        If s.PeppolId.Trim <> "" Then
            _peppolKnoppen.Children.Add(PeppolKnop("Status vernieuwen", "De status opnieuw opvragen bij Peppol.",
                Async Function(k)
                    ' The refreshed error text replaces the message line, and the new status
                    ' redraws the block, including this button.
                    Dim nieuw = Await Diensten.Peppol.VernieuwAsync(_doc.Nummer, _doc.Soort)
                    _peppolMelding.Text = nieuw.Fout
                    ToonPeppol(nieuw.Status)
                End Function))
        End If
        ' A refused document gets the error explanation and, for writers, a release button.
        If t = PeppolToestand.Geweigerd Then
            _peppolKnoppen.Children.Add(PeppolKnop("Uitleg bij de fout", "De uitleg van TALTENIX bij deze Peppol-fout, in je browser.", AddressOf PeppolUitlegAsync))
            ' De fout in het document rechtzetten: vrijgeven maakt ze terug aanpasbaar.
            If wijziging Then _peppolKnoppen.Children.Add(PeppolKnop("Terug vrijgeven", "Zoals in TALTENIX: na het verbeteren van de factuur kan je ze opnieuw versturen.",
                Async Function(k)
                    ' The dialog returns the index of the chosen button; 1 is "Vrijgeven", so
                    ' cancelling or closing does nothing.
                    If Await Dialoog.VraagAsync(k, "Terug vrijgeven",
                                                VertaalFuncties.VtF($"{NaamTaal} {_doc.Nummer} terug vrijgeven? Ze staat dan niet meer als verstuurd, en je kan ze verbeteren en opnieuw via Peppol versturen."),
                                                {"Annuleren", "Vrijgeven"}) = 1 Then
                        Await Diensten.Peppol.VrijgevenAsync(_doc.Nummer, _doc.Soort)
                        _peppolMelding.Text = "Vrijgegeven. Open de factuur opnieuw om ze te verbeteren."
                        ' Reads the status again so the block reflects the released state.
                        Await LaadPeppolAsync()
                    End If
                End Function))
        End If
    End Sub

    Private _betaalSamenvatting As TextBlock
    ''' <summary>
    ''' Builds the one-line summary with the "Betalingen…" button; the editable list itself is only
    ''' created inside the dialog.
    ''' </summary>
    Private Function MaakBetalingen() As Control
        ' Op de factuur blijft enkel de samenvatting staan; de betalingen zelf komen
        ' in een losstaand venster, zoals in de PRIVONIX. Zo neemt de lijst niet
        ' telkens de helft van het scherm in, ook met geen enkele betaling.
        _betaalSamenvatting = Kaart.CreateTextBlock("", "Muted") : _betaalSamenvatting.VerticalAlignment = VerticalAlignment.Center
        Dim knop As New Button With {.Content = "Betalingen…", .Margin = New Thickness(12, 0, 0, 0)}
        knop.Classes.Add("Secondary")
        ' The button passes itself to the dialog as its anchor.
        AddHandler knop.Click, Async Sub(s, e) Await ToonBetalingenAsync(knop)
        _betalingen = New StackPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 6, 0, 0)}
        _betalingen.Children.Add(Kaart.CreateTextBlock("Betalingen:", "FieldLabel"))
        _betalingen.Children.Add(New Border With {.Width = 8})
        _betalingen.Children.Add(_betaalSamenvatting)
        _betalingen.Children.Add(knop)
        Return _betalingen
    End Function
    ''' <summary>
    ''' Puts a field label above a control; used for all labelled fields in the payment area.
    ''' </summary>
    Private Shared Function Blok(label As String, c As Control) As StackPanel
        Dim s As New StackPanel With {.Spacing = 6}
        s.Children.Add(Kaart.CreateTextBlock(label, "FieldLabel")) : s.Children.Add(c)
        Return s
    End Function
#End Region
    ''' <summary>
    ''' Fills every control from the document while _vullen is set, so no change handler fires
    ''' gewijzigd, then clears the flag at the end. magBewaren decides whether fields are editable.
    ''' </summary>
    Public Overrides Sub VulExtra(doc As Verkoopdocument, magBewaren As Boolean)
        Dim f As Factuur = doc
        _vullen = True
        _datum = f.Datum
        ' BetalingstermijnCode staat in Factuur, niet in het gemeenschappelijke
        ' Verkoopdocument: hier toont het scherm een factuur, dus casten we. Een
        ' oudere factuur houden we ook op haar eigen vrije tekst staan, zo gaat
        ' de gekozen termijn nooit verloren bij het heropenen.
        Dim termijnen As New List(Of Keuze)(_lijsten.Betalingstermijnen)
        ' A term stored only as text (code 0) gets its own first entry. For example, code 0 with
        ' text "30 dagen" adds an entry "30 dagen" with value 0.
        If f.BetalingstermijnCode = 0 AndAlso f.Betalingstermijn <> "" Then termijnen.Insert(0, New Keuze With {.Waarde = 0, .Tekst = f.Betalingstermijn})
        _termijn.ItemsSource = termijnen
        ' Code 0 entries also need matching text, so a free-text term selects its own inserted
        ' entry and not some other entry with value 0.
        _termijn.SelectedItem = termijnen.FirstOrDefault(Function(k) k.Waarde = f.BetalingstermijnCode AndAlso (k.Waarde <> 0 OrElse k.Tekst = f.Betalingstermijn))
        _verval.SelectedDate = f.Vervaldag
        _bedrijf.ItemsSource = _lijsten.Facturatiebedrijven
        _bedrijf.SelectedItem = _lijsten.Facturatiebedrijven.FirstOrDefault(Function(b) b.Waarde = f.Facturatiebedrijf)
        ' With no billing companies configured the company field is hidden entirely.
        _bedrijfBlok.IsVisible = _lijsten.Facturatiebedrijven.Count > 0
        ' Enkel kiesbaar bij een factuur die nog geen nummer heeft.
        _bedrijf.IsEnabled = magBewaren AndAlso f.Nummer = ""
        ' A reference in the form ddd/dddd/ddddd, such as "123/4567/89012", is shown as
        ' "+++123/4567/89012+++"; any other non-empty value is shown unchanged.
        _ogm.Text = If(f.Ogm = "", VertaalFuncties.Vt("(wordt gemaakt bij bewaren)"), If(System.Text.RegularExpressions.Regex.IsMatch(f.Ogm, "^\d{3}/\d{4}/\d{5}$"), "+++" & f.Ogm & "+++", f.Ogm))
        ' Collects the state phrases; with none, the status text stays empty, otherwise they are
        ' joined into one sentence.
        Dim stuks As New List(Of String)
        If f.IsGeboekt Then stuks.Add(VertaalFuncties.Vt("doorgeboekt naar de boekhouding", "factuur"))
        If f.IsNaarPeppol Then stuks.Add(VertaalFuncties.Vt("via Peppol verstuurd", "factuur"))
        If f.IsVerstuurd Then stuks.Add(VertaalFuncties.Vt("verstuurd", "factuur"))
        If f.IsBetaald Then
            stuks.Add(VertaalFuncties.Vt("betaald", "factuur"))
        ElseIf f.Betaald <> 0 Then
            stuks.Add(VertaalFuncties.VtF($"al {Fmt.Prijs(f.Betaald)} betaald"))
        End If
        _staat.Text = If(stuks.Count = 0, "", VertaalFuncties.VtF($"Deze factuur is {String.Join(", ", stuks)}."))
        _betaaldKort = If(f.IsBetaald, "betaald", If(f.Betaald <> 0, "deels betaald", ""))
        _doc = f
        ' Een nieuw of leeg document heeft nog geen betalingen: het blok verbergen.
        _betalingen.IsVisible = f.Nummer <> ""
        If f.Nummer <> "" Then
            ' Posted to the UI thread so the load starts after this method returns and _doc is
            ' set; LaadBetalingenAsync catches its own errors.
            Dispatcher.UIThread.Post(Async Sub()
                                         Await LaadBetalingenAsync()
                                     End Sub)
        End If
        _peppolMelding.Text = ""
        ' Runs for unsaved documents too; LaadPeppolAsync then hides the Peppol block. Read errors
        ' are shown in the Peppol message line.
        Dispatcher.UIThread.Post(Async Sub()
                                     Try
                                         Await LaadPeppolAsync()
                                     Catch ex As Exception
                                         _peppolMelding.Text = VertaalFuncties.Vt("Peppol-status lezen lukte niet: ") & ex.Message
                                     End Try
                                 End Sub)
        _termijn.IsEnabled = magBewaren : _verval.IsEnabled = magBewaren
        ' Zero shows as an empty field so the watermark appears.
        _voorschot.Text = If(f.Voorschot = 0, "", f.Voorschot.ToString("#,##0.00", Globalization.CultureInfo.CurrentCulture))
        _voorschot.IsReadOnly = Not magBewaren
        _memo.Text = f.Memo : _memo.IsReadOnly = Not magBewaren
        ' The field labels come from _veldNamen, loaded in LaadLijstenAsync.
        _extra.Vul({f.ExtraVeld1, f.ExtraVeld2, f.ExtraVeld3}, _veldNamen, magBewaren)
        _vullen = False
    End Sub

    ''' <summary>
    ''' Copies the edited values back onto the document before saving, so it must follow MaakExtra
    ''' and VulExtra.
    ''' </summary>
    Public Overrides Sub LeesExtra(doc As Verkoopdocument)
        Dim f As Factuur = doc
        ' Het veld bewaart zowel de code als de tekst: de code selecteert bij het
        ' tonen, de tekst blijft zoals hij op de afdruk komt.
        Dim k = TryCast(_termijn.SelectedItem, Keuze)
        ' With nothing selected, the stored code and text stay as they were.
        If k IsNot Nothing Then
            f.BetalingstermijnCode = k.Waarde
            f.Betalingstermijn = k.Tekst
        End If
        ' With no due date picked, the document date becomes the due date.
        f.Vervaldag = If(_verval.SelectedDate, f.Datum)
        Dim bedrijf = TryCast(_bedrijf.SelectedItem, Keuze)
        If bedrijf IsNot Nothing Then f.Facturatiebedrijf = bedrijf.Waarde
        Dim v As Double
        ' The euro sign and spaces are stripped before parsing; text that does not parse saves an
        ' advance of 0.
        f.Voorschot = If(LijnRij.LeesGetal(If(_voorschot.Text, "").Replace("€", "").Trim, v), v, 0)
        f.Memo = If(_memo.Text, "")
        f.ExtraVeld1 = _extra.Waarde(0) : f.ExtraVeld2 = _extra.Waarde(1) : f.ExtraVeld3 = _extra.Waarde(2)
    End Sub

    ''' <summary>
    ''' Called by the base screen when the document date changes, so new term selections and the
    ''' recalculation below use the new date.
    ''' </summary>
    Public Overrides Sub DatumGewijzigd(datum As Date)
        _datum = datum
        ' Wanneer een termijn is gekozen: haar vervaldag volgen bij het wijzigen van de datum.
        Dim keuze = TryCast(_termijn?.SelectedItem, Keuze)
        ' A free-text term (code 0) has no rule to compute from, so its due date is left alone.
        ' The ?. covers calls before MaakExtra.
        If keuze IsNot Nothing AndAlso keuze.Waarde <> 0 Then _verval.SelectedDate = Documenten.FactuurRegels.Vervaldag(datum, keuze.Waarde)
    End Sub
    ''' <summary>
    ''' Choice lists loaded by LaadLijstenAsync: statuses, VAT codes, terms, billing companies and
    ''' payment methods.
    ''' </summary>
    Dim _lijsten As FactuurKeuzelijsten

    Private Const BetaalWijzeCash As Integer = 1
    Private _betaaldKort As String = ""
    ''' <summary>
    ''' Labels of the three extra fields; three empty names when loading them fails.
    ''' </summary>
    Private _veldNamen As String() = {"", "", ""}
    Private _extra As ExtraVelden, _memo As TextBox, _voorschot As TextBox
    ''' <summary>
    ''' Shows the received-amount field and the change only for cash. Example: amount 42,50 and
    ''' received 50 show "terug 7,50"; received equal to or below the amount shows nothing.
    ''' </summary>
    Private Sub BetaalWijzeVeranderd()
        Dim contant = If(TryCast(_betaalWijze.SelectedItem, Keuze)?.Waarde, 0) = BetaalWijzeCash
        _betaalOntvangen.IsVisible = contant : _betaalTerug.IsVisible = contant
        Dim bedrag As Double, ontvangen As Double
        _betaalTerug.Text = If(contant AndAlso LijnRij.LeesGetal(_betaalBedrag.Text, bedrag) AndAlso LijnRij.LeesGetal(_betaalOntvangen.Text, ontvangen) AndAlso ontvangen > bedrag, VertaalFuncties.VtF($"terug {Fmt.Prijs(ontvangen - bedrag)}"), "")
    End Sub

    Private Async Function BetalingToevoegenAsync() As Task
        ' Payments need a saved invoice number.
        If _doc Is Nothing OrElse _doc.Nummer = "" Then Return
        Dim bedrag As Double, ontvangen As Double
        ' An unparseable or zero amount stops here with a message; negative amounts pass.
        If Not LijnRij.LeesGetal(_betaalBedrag.Text, bedrag) OrElse bedrag = 0 Then
            _betaalMelding.Text = "Geef een geldig bedrag." : Return
        End If
        ' The received amount counts only for cash, where its field is visible; otherwise it is
        ' stored as 0.
        If Not _betaalOntvangen.IsVisible OrElse Not LijnRij.LeesGetal(_betaalOntvangen.Text, ontvangen) Then ontvangen = 0

        ' Without a picked date the payment is dated today; without a picked method it gets value
        ' 7, the same default LaadBetalingenAsync preselects.
        Dim betaling = New Betaling With {
            .Datum = If(_betaalDatum.SelectedDate, Date.Today),
            .Bedrag = bedrag,
            .Wijze = If(TryCast(_betaalWijze.SelectedItem, Keuze)?.Waarde, 7),
            .Ontvangen = ontvangen}

        Dim n = Await Diensten.Facturen.BetalingToevoegenAsync(_doc.Nummer, _doc.Soort, betaling)
        ' The service error text, possibly empty, replaces the message line.
        _betaalMelding.Text = n.Fout
        ' Het bedrag is weg van het openstaande: opnieuw lezen — de betaling
        ' verschijnt in de lijst van het losstaande betalingenvenster.
        Await LaadBetalingenAsync()
    End Function

    ''' <summary>
    ''' Creates the payments dialog content. Its fields are new on every call, so each opened dialog
    ''' starts from a fresh form.
    ''' </summary>
    Private Function MaakBetaalPaneel() As Control
        _betaalRegels = New StackPanel With {.Spacing = 4}
        _betaalDatum = New CalendarDatePicker With {.SelectedDateFormat = CalendarDatePickerFormat.Short, .SelectedDate = Date.Today, .Width = 130}
        _betaalBedrag = New TextBox With {.Watermark = "Bedrag", .Width = 110, .TextAlignment = TextAlignment.Right}
        _betaalWijze = New ComboBox With {.MinWidth = 140}
        _betaalMelding = Kaart.CreateTextBlock("", "Muted")
        Dim toevoegen As New Button With {.Content = "Toevoegen"}
        toevoegen.Classes.Add("Secondary")
        AddHandler toevoegen.Click, Async Sub(s, e) Await BetalingToevoegenAsync()
        _betaalOntvangen = New TextBox With {.Watermark = "Ontvangen", .Width = 110, .TextAlignment = TextAlignment.Right, .IsVisible = False}
        ToolTip.SetTip(_betaalOntvangen, "Contant: wat de klant gaf. Het wisselgeld staat ernaast en komt zo in het kasboek.")
        _betaalTerug = Kaart.CreateTextBlock("", "Muted") : _betaalTerug.VerticalAlignment = VerticalAlignment.Center
        ' The change shown beside the cash field recalculates when the method, received amount or
        ' amount changes.
        AddHandler _betaalWijze.SelectionChanged, Sub(s, e) BetaalWijzeVeranderd()
        AddHandler _betaalOntvangen.TextChanged, Sub(s, e) BetaalWijzeVeranderd()
        AddHandler _betaalBedrag.TextChanged, Sub(s, e) BetaalWijzeVeranderd()
        Dim invoer As New WrapPanel
        For Each c As Control In New Control() {_betaalDatum, _betaalBedrag, _betaalWijze, _betaalOntvangen, _betaalTerug, toevoegen}
            c.Margin = New Thickness(0, 0, 8, 4)
            invoer.Children.Add(c)
        Next
        ' The input row is visible only with write access on this right; without it the dialog
        ' just lists payments.
        invoer.IsVisible = Diensten.Mag(99, Toegang.Schrijven)
        Dim paneel As New StackPanel With {.Spacing = 8, .Width = 560}
        paneel.Children.Add(_betaalRegels)
        paneel.Children.Add(invoer)
        paneel.Children.Add(_betaalMelding)
        Return paneel
    End Function

    ''' <summary>
    ''' Loading after MaakBetaalPaneel fills the rows of the new dialog, and loading again after it
    ''' closes refreshes the summary on the invoice.
    ''' </summary>
    Private Async Function ToonBetalingenAsync(vanaf As Control) As Task
        Dim paneel = MaakBetaalPaneel()
        Await LaadBetalingenAsync()
        Await Dialoog.ToonAsync(vanaf, VertaalFuncties.VtF($"Betalingen {NaamTaal} {_doc.Nummer}"), paneel, 620, {"Sluiten"})
        Await LaadBetalingenAsync()
    End Function

    ''' <summary>
    ''' Updates the summary line, and when the dialog exists also the payment rows, the message and
    ''' the proposed amount. Both the payments and the current invoice are read again so the open
    ''' amount matches the server.
    ''' </summary>
    Private Async Function LaadBetalingenAsync() As Task
        If _doc Is Nothing OrElse _doc.Nummer = "" Then Return
        Try
            Dim betaallijst = Await Diensten.Facturen.BetalingenAsync(_doc.Nummer, _doc.Soort)
            Dim fact = Await Diensten.Facturen.HaalAsync(_doc.Nummer, _doc.Soort)
            ' Open is the total including VAT minus the paid amount, for example 121,00 minus
            ' 21,00 leaves 100,00; without an invoice it is 0.
            Dim open As Double = If(fact Is Nothing, 0, fact.TotaalIncl - fact.Betaald)
            _betaalSamenvatting.Text = If(fact IsNot Nothing AndAlso fact.IsBetaald, "volledig betaald",
                If(betaallijst.Count = 0, VertaalFuncties.VtF($"nog geen, open {Fmt.Prijs(open)}"), VertaalFuncties.VtF($"{betaallijst.Count}, nog open {Fmt.Prijs(open)}")))
            ' Before the dialog has been opened only the summary is updated.
            If _betaalRegels Is Nothing Then Return
            _betaalWijze.ItemsSource = _lijsten.Betaalwijzen
            ' The default method is set only when none is chosen, so a user's choice survives
            ' reloads.
            If _betaalWijze.SelectedItem Is Nothing Then _betaalWijze.SelectedItem = _lijsten.Betaalwijzen.FirstOrDefault(Function(k) k.Waarde = 7)
            _betaalRegels.Children.Clear()
            Dim magVerwijderen = Diensten.Mag(99, Toegang.Verwijderen)
            For Each betaling In betaallijst
                Dim rij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,*,Auto,Auto")}
                rij.Children.Add(New TextBlock With {.Text = betaling.Datum.ToString("dd/MM/yyyy"), .Width = 90, .VerticalAlignment = VerticalAlignment.Center})
                Dim wijze As New TextBlock With {.Text = betaling.WijzeNaam & If(betaling.Opmerking <> "", " · " & betaling.Opmerking, ""), .VerticalAlignment = VerticalAlignment.Center, .TextTrimming = TextTrimming.CharacterEllipsis}
                Grid.SetColumn(wijze, 1) : rij.Children.Add(wijze)
                Dim bedrag As New TextBlock With {.Text = Fmt.Prijs(betaling.Bedrag), .FontWeight = FontWeight.SemiBold, .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(8, 0)}
                Grid.SetColumn(bedrag, 2) : rij.Children.Add(bedrag)
                If magVerwijderen Then
                    ' Copied into a local per row, so each delete button removes its own payment.
                    Dim volgnr = betaling.Volgnr
                    Dim weg As New Button With {.Content = Iconen.Maak("verwijder", 12, ""), .Padding = New Thickness(6, 3)}
                    weg.Classes.Add("Ghost")
                    ToolTip.SetTip(weg, "Betaling verwijderen")
                    AddHandler weg.Click, Async Sub(s, e)
                                              ' After deleting, the list reloads, which also
                                              ' rebuilds this row set.
                                              Dim r = Await Diensten.Facturen.BetalingVerwijderenAsync(_doc.Nummer, _doc.Soort, volgnr)
                                              _betaalMelding.Text = r.Fout
                                              Await LaadBetalingenAsync()
                                          End Sub
                    Grid.SetColumn(weg, 3) : rij.Children.Add(weg)
                End If
                _betaalRegels.Children.Add(rij)
            Next
            _betaalMelding.Text = If(betaallijst.Count = 0, "Nog geen betalingen.", "") &
                If(fact IsNot Nothing AndAlso fact.IsBetaald, VertaalFuncties.Vt(" Volledig betaald."), If(fact IsNot Nothing, VertaalFuncties.VtF($" Nog open: {Fmt.Prijs(open)}."), ""))
            ' An open balance is proposed as the next payment amount, for example "100,00" in a
            ' Dutch culture.
            If fact IsNot Nothing AndAlso Not fact.IsBetaald AndAlso open > 0 Then _betaalBedrag.Text = open.ToString("0.00", Globalization.CultureInfo.CurrentCulture)
        Catch ex As Exception
            If _betaalMelding IsNot Nothing Then _betaalMelding.Text = VertaalFuncties.Vt("Betalingen laden lukte niet: ") & ex.Message
        End Try
    End Function

    ''' <summary>De Peppol-status lezen.</summary>
    Private Async Function LaadPeppolAsync() As Task
        ' Hides the block for unsaved invoices. A status of Nothing from the service leaves the
        ' block as it was.
        If _doc Is Nothing OrElse _doc.Nummer = "" Then
            ' Een nieuwe, nog niet bewaarde factuur: geen Peppol om over te praten.
            _peppol.IsVisible = False
            Return
        End If
        Dim status = Await Diensten.Peppol.StatusAsync(_doc.Nummer, _doc.Soort)
        If status IsNot Nothing Then ToonPeppol(status)
    End Function

    ''' <summary>Verzenden via Peppol: PDF maken, versturen, en de status tonen.</summary>
    Private Async Function VerstuurPeppolAsync(vanaf As Control) As Task
        ' A non-empty text from KlaarAsync means the billing company cannot send yet; it is shown
        ' and nothing is sent.
        Dim blokkade = Await Diensten.Peppol.KlaarAsync(_doc.Facturatiebedrijf)
        If blokkade <> "" Then _peppolMelding.Text = blokkade : Return
        ' Any answer other than "Versturen" (index 1) cancels.
        If Await Dialoog.VraagAsync(vanaf, "Via Peppol versturen",
                                    VertaalFuncties.VtF($"{NaamTaal} {_doc.Nummer} via Peppol naar {_doc.Naam} versturen, zoals ze bewaard is? Daarna kan ze niet meer gewijzigd worden."),
                                    {"Annuleren", "Versturen"}) <> 1 Then Return
        _peppolMelding.Text = "PDF maken…"
        ' The PDF is made once and its path is reused if the send has to be retried below.
        Dim afdruk = Await Diensten.Afdrukken.PdfAsync(PdfSoort.Value, _doc.Nummer, Nothing)
        If afdruk.Fout <> "" Then _peppolMelding.Text = VertaalFuncties.Vt("PDF maken lukte niet: ") & afdruk.Fout : Return
        _peppolMelding.Text = "Versturen…"
        Dim r As PeppolResultaat = Await Diensten.Peppol.VerstuurAsync(_doc.Nummer, _doc.Soort, afdruk.PdfPad)
        ' When Peppol does not know the recipient, the customer is looked up once and the send is
        ' retried once; an unreachable customer ends here with an error text.
        If r.GeenOntvanger Then
            ' Niet gevonden als ontvanger: de klant op Peppol opzoeken en opnieuw versturen.
            _peppolMelding.Text = "De klant op Peppol zoeken…"
            Dim ontvanger = Await Diensten.Peppol.OntvangerAsync(_doc.RelatieId)
            If Not ontvanger.Bereikbaar Then
                ' Without a specific error the message names the reference that was searched.
                _peppolMelding.Text = If(ontvanger.Fout <> "", ontvanger.Fout, VertaalFuncties.VtF($"{_doc.Naam} is niet bereikbaar op Peppol (gezocht met {ontvanger.Referentie}). Verstuur de factuur per e-mail."))
                Return
            End If
            r = Await Diensten.Peppol.VerstuurAsync(_doc.Nummer, _doc.Soort, afdruk.PdfPad)
        End If
        If r.Fout <> "" Then
            _peppolMelding.Text = r.Fout
        Else
            _peppolMelding.Text = VertaalFuncties.VtF($"Verstuurd via Peppol (nummer {r.Status.PeppolId}). Vernieuw de status straks om te zien of ze afgeleverd is.")
            ' Ze is nu verstuurd: op het document onthouden, zonder nog te moeten bewaren.
            _doc.IsNaarPeppol = True : _doc.IsVerstuurd = True
            ' After a successful send a notification with number, name and total including VAT
            ' goes out through SlackMeldingen.Meld.
            SlackMeldingen.Meld(Diensten, "FactuurVerstuurd", $"Factuur {_doc.Nummer} voor {_doc.Naam} ({Fmt.Prijs(_doc.TotaalIncl)} incl. btw) via Peppol verstuurd.")
        End If
        ' Shows the returned status even after an error, when one was given.
        If r.Status IsNot Nothing Then ToonPeppol(r.Status)
    End Function

    ''' <summary>De uitleg van TALTENIX bij de Peppol-fout, in de browser.</summary>
    Private Async Function PeppolUitlegAsync() As Task
        _peppolMelding.Text = "Uitleg ophalen…"
        ' An empty result means there is no explanation; the current status text is shown instead.
        Dim uitlegHtml = Await Diensten.Peppol.UitlegAsync(_doc.Nummer, _doc.Soort, 1)
        If uitlegHtml = "" Then _peppolMelding.Text = VertaalFuncties.Vt("Er is geen uitleg voor deze fout. De status is: ") & _peppolStaat.Text : Return
        ' De uitleg is een HTML-bestand: in de browser openen.
        Dim pad = Path.Combine(Path.GetTempPath(), "PrivoNix", $"peppol-{_doc.Nummer.Trim}.html")
        Directory.CreateDirectory(Path.GetDirectoryName(pad))
        ' Written as UTF-8 with a byte order mark.
        File.WriteAllText(pad, uitlegHtml, New UTF8Encoding(True))
        ' Shell execute opens the file with the system's default handler for .html files.
        Process.Start(New ProcessStartInfo(pad) With {.UseShellExecute = True})
        _peppolMelding.Text = "De uitleg staat in je browser."
    End Function
#End Region
    ''' <summary>
    ''' Must finish before VulExtra or NieuwAsync, which read _lijsten. Statuses and VAT codes are
    ''' also handed to the base screen.
    ''' </summary>
    Public Overrides Async Function LaadLijstenAsync() As Task
        _lijsten = Await Diensten.Facturen.KeuzelijstenAsync()
        Statussen = _lijsten.Statussen : BtwCodes = _lijsten.BtwCodes
        Try
            ' The language code is 2 when the interface is French, otherwise 1; any failure falls
            ' back to three empty labels.
            _veldNamen = Await Diensten.Facturen.ExtraVeldNamenAsync(If(Vertaling.IsFrans, 2, 1))
        Catch
            _veldNamen = {"", "", ""}
        End Try
    End Function

    Public Overrides Async Function HaalAsync(nummer As String) As Task(Of Verkoopdocument)
        Return Await Diensten.Facturen.HaalAsync(nummer, _soort)
    End Function

    Public Overrides Async Function NieuwAsync(relatieId As Integer) As Task(Of Verkoopdocument)
        ' With billing companies configured, a new document starts on the first one; the remarks
        ' are then filled by Mededelingen.VulAsync.
        Dim doc = Await Diensten.Facturen.NieuwAsync(relatieId, _soort)
        ' Het eerste facturatiebedrijf vanzelf voorkiezen.
        If doc IsNot Nothing AndAlso _lijsten.Facturatiebedrijven.Count > 0 Then DirectCast(doc, Factuur).Facturatiebedrijf = _lijsten.Facturatiebedrijven.First.Waarde
        Await Mededelingen.VulAsync(Diensten, doc, Mededelingen.Factuur)
        Return doc
    End Function

    Public Overrides Async Function BewaarAsync(doc As Verkoopdocument) As Task(Of DocumentResultaat)
        ' After a successful save the remarks are remembered for the next document, and renamed
        ' extra-field labels are saved for the current language.
        Dim r = Await Diensten.Facturen.BewaarAsync(doc)
        If r.Fout = "" Then Await Mededelingen.OnthoudAsync(Diensten, doc, Mededelingen.Factuur)
        ' Een nieuwe extraveldnaam ververst de labels van alle nog te openen documenten.
        If r.Fout = "" AndAlso _extra IsNot Nothing AndAlso _extra.NamenGewijzigd Then
            Dim namen = _extra.Namen()
            Await Diensten.Facturen.BewaarExtraVeldNamenAsync(If(Vertaling.IsFrans, 2, 1), namen)
            ' Updating the cached names and clearing the flag keeps the next save from writing the
            ' labels again.
            _veldNamen = namen : _extra.NamenGewijzigd = False
        End If
        Return r
    End Function

    ''' <summary>
    ''' Returns a message and, on success, a view of the new credit note; an empty message with
    ''' Nothing means cancelled.
    ''' </summary>
    Public Overrides Async Function ActieAsync(vanaf As Control, doc As Verkoopdocument) As Task(Of (String, Control))
        ' Only lines not yet marked IsDoorgeboekt count; with none left there is nothing to
        ' credit.
        Dim lijnen = doc.Lijnen.Where(Function(l) Not l.IsDoorgeboekt).ToList
        If lijnen.Count = 0 Then Return ("Alle lijnen van deze factuur zijn al gecrediteerd.", Nothing)
        If Await Dialoog.VraagAsync(vanaf, "Creditnota maken?",
                                    VertaalFuncties.VtF($"Er komt een creditnota met {lijnen.Count} lijn(en) van factuur {doc.Nummer}. Daarna kun je ze nog aanpassen (bv. enkel een deel crediteren door lijnen te verwijderen of aantallen te wijzigen)."),
                                    {"Annuleren", "Creditnota maken"}) <> 1 Then Return ("", Nothing)
        ' The credit note is made server-side from the invoice number, then opened as a
        ' credit-kind document.
        Dim r = Await Diensten.Facturen.CrediterenAsync(doc.Nummer, Nothing)
        If r.Fout <> "" Then Return (r.Fout, Nothing)
        Return (VertaalFuncties.VtF($"Creditnota {r.Nummer} gemaakt."), VerkoopdocumentView.Factuur(Diensten, r.Nummer, Documenten.FactuurSoort.Krediet))
    End Function

    Public Overrides Async Function NaBewarenAsync(nummer As String) As Task(Of String)
        ' Stock is moved only when the checkbox exists, is visible and is checked; false is still
        ' sent to the service otherwise.
        Dim actie As Boolean = _afboeken IsNot Nothing AndAlso _afboeken.IsVisible AndAlso _afboeken.IsChecked.GetValueOrDefault
        Dim v = Await Diensten.Voorraad.FactuurVoorraadAsync(nummer, _soort, actie)
        ' Item2 is an error text and Item1 the number of lines updated; every non-empty result
        ' begins with a space.
        If v.Item2 <> "" Then Return VertaalFuncties.Vt(" Voorraad: ") & v.Item2 & "."
        If v.Item1 = 0 Then Return ""
        ' Credit notes put stock back, invoices take it out, so the sentence ends differently.
        Return VertaalFuncties.VtF($" Voorraad bijgewerkt voor {v.Item1} lijn(en)") & If(_soort = Documenten.FactuurSoort.Krediet, VertaalFuncties.Vt(" (terug in voorraad)."), VertaalFuncties.Vt(" (van de voorraad)."))
    End Function

    Public Overrides Async Function NaPdfAsync(nummer As String) As Task
        ' Marks the document as printed after a PDF only when the "InvoicePrinted" option is on.
        If Documentopties.Lees(FactuurOpties, "InvoicePrinted") Then
            Await Diensten.Documentacties.FactuurAfgedruktAsync(nummer, CInt(_soort))
        End If
    End Function
End Class
