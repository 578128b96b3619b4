' Supplies the quote-specific behaviour to the shared document screen: its fixed labels, menu id,
' PDF type and options, a state label, and loading, creating and saving through the quote service.
' MaakExtra creates the valid-until picker and the Finished checkbox, and it must run before
' KopVelden, VulExtra or LeesExtra touch them. VulExtra pushes a loaded quote into those controls
' while the _vullen flag mutes change notifications, and LeesExtra copies them back onto the quote
' before it is saved. The convert action offers only the targets the user has rights for, then
' returns a message and, on success, a view of the new document.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media

Imports PrivoNix.Aanmelding
Imports PrivoNix.Afdrukken
Imports PrivoNix.Contract
Imports PrivoNix.Data
Imports PrivoNix.Documenten

''' <summary>Offerte: Geldig tot staat in de kop, het vinkje Afgewerkt (een toestand, geen datum)
''' in de vinkjeswolk, met een duiding als het geheel of deels al omgezet is. Omzetten naar
''' bevestiging/factuur/leveringsbon/werkbon kiest eerst een doel.</summary>
Public Class OfferteBron : Inherits DocumentBron

#Region "Opties"
    ''' <summary>
    ''' One shared list for all instances; Opties returns it as is and VerkoophoeveelheidGebruiken
    ''' looks up its UseSellQuantity entry, so a renamed Naam must change in both places.
    ''' </summary>
    Private Shared ReadOnly VerkoopOpties As New List(Of Documentoptie) From {
        New Documentoptie() With {.Bestand = "SalesEstimateSettings.xml", .Scherm = "FInvoice",
            .Naam = "UseSellQuantity", .Tekst = "Verkoophoeveelheid gebruiken",
            .Uitleg = "Kies je een artikel zonder zelf een aantal in te vullen, dan wordt het aantal de verkoophoeveelheid van het artikel (‘Verkocht per’; leeg = 1)."},
        New Documentoptie() With {.BedrijfId = "Bedrijf:fl_salesestimate_remarknotpassing",
            .Naam = "RemarkNotPassing", .Tekst = "Opmerkingen niet meenemen naar het volgende document",
            .Uitleg = "Uit: een nieuwe offerte krijgt de laatst gekozen mededelingen. Aan: de opmerkingen blijven leeg."}
        }
    ''' <summary>
    ''' A new list is built on each call; the single action passes only the quote number to the
    ''' ordering code, so the quote is looked up again from that number rather than from the edited
    ''' object.
    ''' </summary>
    Public Overrides Function ExtraActies() As IList(Of Bronactie)
        Return New List(Of Bronactie) From {
            New Bronactie() With {.Tekst = "Materiaal bestellen…",
                .Uitleg = "De artikels van deze offerte bij de leveranciers bestellen: per leverancier een bestelbon met de offerte en de klant erop (Doorboeken › Bestelbon in TALTENIX). De offerte zelf blijft ongewijzigd.",
                .Actie = Function(vanaf, doc) OrderUitvoeren.VerkoopofferteBestellenAsync(vanaf, Me.Diensten, doc.Nummer)}
        }
    End Function

    ''' <summary>
    ''' The value is read through Documentopties.Lees on each access, looked up by the option name.
    ''' </summary>
    Public Overrides ReadOnly Property VerkoophoeveelheidGebruiken As Boolean
        Get
            Return Documentopties.Lees(VerkoopOpties, "UseSellQuantity")
        End Get
    End Property

    Public Overrides Function Opties() As IList(Of Documentoptie)
        Return VerkoopOpties
    End Function

    ''' <summary>
    ''' Always returns the quote kind, so this source never yields Nothing here.
    ''' </summary>
    Public Overrides ReadOnly Property DoorboekSoort As PrivoNix.Data.Documenten.SqlDocumentacties.Soort?
        Get
            Return PrivoNix.Data.Documenten.SqlDocumentacties.Soort.Verkoopofferte
        End Get
    End Property
#End Region

    Public Sub New(diensten As Diensten)
        MyBase.New(diensten)
    End Sub

    Public Overrides ReadOnly Property Naam As String = "offerte"
    Public Overrides ReadOnly Property ExtraTitel As String = "Offerte"
    Public Overrides ReadOnly Property MenuId As Integer = 51
    Public Overrides ReadOnly Property PdfSoort As DocumentSoort? = DocumentSoort.Verkoopofferte
    Public Overrides ReadOnly Property Uitleg As String = "Omzetten naar een orderbevestiging, factuur, leveringsbon of werkbon doe je met Omzetten…; materiaal bestellen via ⚙. Vaste prijzen per klant (TALTENIX: prijszettingen) staan onder Verkoop › Prijsafspraken."

    ''' <summary>
    ''' The checks run in priority order: converted beats finished, which beats expired. A quote
    ''' valid until yesterday but ticked finished shows "Afgewerkt". One valid until today is still
    ''' "Open", because only dates strictly before today count as expired. A document that is not a
    ''' Verkoopofferte makes DirectCast throw.
    ''' </summary>
    Public Overrides Function Toestand(doc As Verkoopdocument) As String
        Dim off = DirectCast(doc, Verkoopofferte)
        If off.IsOmgezet Then Return If(off.IsVolledigOmgezet, "Omgezet", "Deels omgezet")
        If off.IsAfgewerkt Then Return "Afgewerkt"
        If off.GeldigTot.HasValue AndAlso off.GeldigTot.Value.Date < DateTime.Today Then Return "Vervallen"
        Return "Open"
    End Function

    Public Overrides Function Lijst() As Control
        Return New VerkoopoffertesView(Me.Diensten)
    End Function

    Public Overrides ReadOnly Property ActieTekst As String = "Omzetten…"
    Public Overrides ReadOnly Property ActieUitleg As String = "De offerte omzetten naar een orderbevestiging, factuur, leveringsbon of werkbon (zoals 'doorboeken' in TALTENIX). De lijnen gaan mee; de offerte toont waarheen."
    ''' <summary>
    ''' Hidden for an unsaved quote (empty number) and for one whose lines are all converted; a
    ''' partly converted quote can still be converted again.
    ''' </summary>
    Public Overrides Function ActieZichtbaar(doc As Verkoopdocument) As Boolean
        Return doc.Nummer <> "" AndAlso Not DirectCast(doc, Verkoopofferte).IsVolledigOmgezet
    End Function

#Region "Extra: Geldig tot + Afgewerkt vinkje (boven de kop)"
    Private _geldig As CalendarDatePicker
    Private _afgewerkt As CheckBox
    Private _staat As TextBlock
    ''' <summary>
    ''' Set while VulExtra loads values, so the change handlers do not report programmatic updates
    ''' as user edits.
    ''' </summary>
    Private _vullen As Boolean

    ''' <summary>
    ''' Returns an empty Panel because the real controls are placed elsewhere: the date box through
    ''' KopVelden and the checkbox row through KopVinkjesPaneel.
    ''' </summary>
    Public Overrides Function MaakExtra(gewijzigd As Action) As Control
        ' Geldig tot komt bij de kopvelden, gekoppeld aan gewijzigd;
        ' het Afgewerkt-vinkje komt in de vinkjeswolk.
        _geldig = New CalendarDatePicker() With {.HorizontalAlignment = HorizontalAlignment.Stretch, .SelectedDateFormat = CalendarDatePickerFormat.Short}
        _afgewerkt = New CheckBox() With {.Content = "Afgewerkt (geen opvolging meer nodig)"}
        _staat = Kaart.CreateTextBlock("", "Muted")
        _staat.TextWrapping = TextWrapping.Wrap
        ' Both handlers call gewijzigd only outside VulExtra, so loading a quote does not mark the
        ' screen as changed.
        AddHandler _geldig.SelectedDateChanged, Sub(s, e) If Not _vullen Then gewijzigd()
        AddHandler _afgewerkt.IsCheckedChanged, Sub(s, e) If Not _vullen Then gewijzigd()
        _geldigVak = New StackPanel() With {.Spacing = 6}
        _geldigVak.Children.Add(Kaart.CreateTextBlock("Geldig tot", "FieldLabel"))
        _geldigVak.Children.Add(_geldig)
        _afgewerkt.Margin = New Thickness(0, 0, 16, 0)
        _staat.VerticalAlignment = VerticalAlignment.Center
        Dim vinkjes = New WrapPanel()
        vinkjes.Children.Add(_afgewerkt)
        vinkjes.Children.Add(_staat)
        Me.KopVinkjesPaneel = vinkjes
        Return New Panel()
    End Function

    ''' <summary>
    ''' Stays Nothing until MaakExtra runs, so calling KopVelden earlier yields a list holding
    ''' Nothing.
    ''' </summary>
    Private _geldigVak As StackPanel
    Public Overrides ReadOnly Property ExtraAlsTabblad As Boolean = False
    Public Overrides Function KopVelden() As IList(Of Control)
        Return New List(Of Control) From {_geldigVak}
    End Function

    ''' <summary>
    ''' The controls are disabled when saving is not allowed. The status line is left empty for a
    ''' quote with no converted lines.
    ''' </summary>
    Public Overrides Sub VulExtra(doc As Verkoopdocument, magBewaren As Boolean)
        Dim off = DirectCast(doc, Verkoopofferte)
        _vullen = True
        Try
            _geldig.SelectedDate = off.GeldigTot
            _afgewerkt.IsChecked = off.IsAfgewerkt
            _geldig.IsEnabled = magBewaren
            _afgewerkt.IsEnabled = magBewaren
            _staat.Text = If(off.IsVolledigOmgezet, "Alle lijnen zijn omgezet.",
                           If(off.IsOmgezet, "Een deel van de lijnen is al omgezet (die liggen vast).", ""))
        Finally
            _vullen = False
        End Try
    End Sub
    ''' <summary>
    ''' An unchecked or undetermined checkbox both give False through GetValueOrDefault. A cleared
    ''' date picker leaves GeldigTot empty, which Toestand treats as never expiring.
    ''' </summary>
    Public Overrides Sub LeesExtra(doc As Verkoopdocument)
        Dim off = DirectCast(doc, Verkoopofferte)
        off.GeldigTot = _geldig.SelectedDate
        off.IsAfgewerkt = _afgewerkt.IsChecked.GetValueOrDefault()
    End Sub
#End Region

    ''' <summary>
    ''' Fills the inherited Statussen and BtwCodes lists from a single call to the quote service.
    ''' </summary>
    Public Overrides Async Function LaadLijstenAsync() As Task
        Dim keuzes = Await Diensten.Verkoopoffertes.KeuzelijstenAsync()
        Statussen = keuzes.Statussen
        BtwCodes = keuzes.BtwCodes
    End Function
    Public Overrides Async Function HaalAsync(nummer As String) As Task(Of Verkoopdocument)
        Return Await Diensten.Verkoopoffertes.HaalAsync(nummer)
    End Function
    ''' <summary>
    ''' A new quote first gets its notices filled through Mededelingen before it is returned to the
    ''' screen.
    ''' </summary>
    Public Overrides Async Function NieuwAsync(relatieId As Integer) As Task(Of Verkoopdocument)
        Dim offerte = Await Diensten.Verkoopoffertes.NieuwAsync(relatieId)
        Await Mededelingen.VulAsync(Diensten, offerte, Mededelingen.Verkoopofferte)
        Return offerte
    End Function

    ''' <summary>
    ''' The notices are remembered only when the save reports an empty Fout, so a failed save does
    ''' not replace the remembered set.
    ''' </summary>
    Public Overrides Async Function BewaarAsync(doc As Verkoopdocument) As Task(Of DocumentResultaat)
        Dim res = Await Diensten.Verkoopoffertes.BewaarAsync(DirectCast(doc, Verkoopofferte))
        If res.Fout = "" Then Await Mededelingen.OnthoudAsync(Diensten, doc, Mededelingen.Verkoopofferte)
        Return res
    End Function
    ''' <summary>
    ''' The tuple holds a message and, when a document was made, its view; cancelling gives an empty
    ''' message and Nothing.
    ''' </summary>
    Public Overrides Async Function ActieAsync(vanaf As Control, doc As Verkoopdocument) As Task(Of (String, Control))
        ' Omzetten naar welk document? De keuzes volgen het recht van de aangemelde gebruiker
        Dim offerte = DirectCast(doc, Verkoopofferte)
        ' The list order sets the button order after "Annuleren", and each target is added only
        ' when its right number is held at normal access.
        Dim keuzes As New List(Of (Tekst As String, Doel As OfferteDoel))
        If Diensten.Mag(36, Toegang.Normaal) Then keuzes.Add(("Orderbevestiging", OfferteDoel.Orderbevestiging))
        If Diensten.Mag(14, Toegang.Normaal) Then keuzes.Add(("Factuur", OfferteDoel.Factuur))
        If Diensten.Mag(34, Toegang.Normaal) Then keuzes.Add(("Leveringsbon", OfferteDoel.Leveringsbon))
        If Diensten.Mag(71, Toegang.Normaal) Then keuzes.Add(("Werkbon", OfferteDoel.Werkbon))
        If keuzes.Count = 0 Then Return ("Je hebt in TALTENIX geen recht om facturen, leveringsbonnen of werkbonnen te maken.", Nothing)

        ' "Annuleren" sits at index 0, so button index keuze maps to keuzes(keuze - 1). With
        ' rights only for invoice and work order, kies is {Annuleren, Factuur, Werkbon}, and keuze
        ' 2 picks keuzes(1), which is Werkbon. Any value of zero or below is treated as a cancel.
        Dim kies = New List(Of String) From {"Annuleren"}
        kies.AddRange(keuzes.Select(Function(k) k.Tekst))
        Dim keuze As Integer = Await Dialoog.VraagAsync(vanaf, VertaalFuncties.VtF($"Offerte {offerte.Nummer} omzetten naar…"),
            "De lijnen die nog niet omgezet zijn, gaan mee naar een nieuw document. Daarna kun je dat nog aanpassen.", kies.ToArray())
        If keuze <= 0 Then Return ("", Nothing)      ' geannuleerd
        Select Case keuzes(keuze - 1).Doel
            Case OfferteDoel.Orderbevestiging
                Return Await OrderDoorboeken.UitVerkoopofferteAsync(vanaf, Diensten, offerte)
            Case OfferteDoel.Factuur
                ' A negative company id stops the conversion without a message.
                Dim bedrijfId = Await Facturatie.KiesBedrijfAsync(vanaf, Diensten)  ' financieel eigenaar
                If bedrijfId < 0 Then Return ("", Nothing)
                Dim nieuweFactuur = Await Diensten.Verkoopoffertes.OmzettenAsync(offerte.Nummer, OfferteDoel.Factuur, bedrijfId)
                If nieuweFactuur.Fout <> "" Then Return (VertaalFuncties.VtF($"Niet omgezet: {nieuweFactuur.Fout}."), Nothing)
                Return (VertaalFuncties.VtF($"Omgezet naar factuur {nieuweFactuur.Nummer}."), VerkoopdocumentView.Factuur(Diensten, nieuweFactuur.Nummer, FactuurSoort.Factuur))
            Case OfferteDoel.Leveringsbon
                ' Een leveringsbon vraagt geen bedrijf: de offerte zet zonder keuze meteen om.
                Dim lev = Await Diensten.Verkoopoffertes.OmzettenAsync(offerte.Nummer, OfferteDoel.Leveringsbon, 0)
                If lev.Fout <> "" Then Return (VertaalFuncties.VtF($"Niet omgezet: {lev.Fout}."), Nothing)
                Return (VertaalFuncties.VtF($"Omgezet naar leveringsbon {lev.Nummer}."), VerkoopdocumentView.Leveringsbon(Diensten, lev.Nummer))
            Case Else   ' OfferteDoel.Werkbon
                ' Een nieuwe werkbon neemt de klant, het leveringsadres, de contactpersoon, de referentie
                ' klant, de opmerking en de nog niet omgezette lijnen van de offerte over; daarna wordt
                ' de offerte als omgezet naar die werkbon gemarkeerd.
                Dim werkbon = Await Diensten.Werkbonnen.NieuwAsync(offerte.RelatieId)
                If werkbon Is Nothing Then Return ("De klant bestaat niet meer.", Nothing)
                werkbon.LeveringsadresVolgnr = offerte.LeveringsadresVolgnr
                werkbon.Contactpersoon = offerte.Contactpersoon
                werkbon.ReferentieKlant = offerte.ReferentieKlant
                ' De opmerking van de offerte (het werk/onderwerp) komt in het opmerking-1-veld van de werkbon.
                werkbon.Opmerking1 = $"Offerte {offerte.Nummer}" & If(offerte.Opmerking1 <> "", vbCrLf & offerte.Opmerking1, "")
                ' Only lines not yet converted are copied. Each copy is a new DocumentLijn
                ' carrying the listed fields, so any field not named here is not carried over.
                For Each lijn In offerte.Lijnen.Where(Function(x) Not x.IsDoorgeboekt)
                    werkbon.Lijnen.Add(New DocumentLijn() With {.ArtikelId = lijn.ArtikelId, .ArtikelType = lijn.ArtikelType, .Artikelcode = lijn.Artikelcode, .Omschrijving = lijn.Omschrijving, .Aantal = lijn.Aantal, .Eenheid = lijn.Eenheid, .Eenheidsprijs = lijn.Eenheidsprijs, .Catalogusprijs = lijn.Catalogusprijs, .Kostprijs = lijn.Kostprijs, .Bijdragen = lijn.Bijdragen, .BtwCode = lijn.BtwCode})
                Next
                Dim bewaard = Await Diensten.Werkbonnen.BewaarAsync(werkbon)
                If bewaard.Fout <> "" Then Return (VertaalFuncties.VtF($"Niet omgezet: {bewaard.Fout}."), Nothing)
                ' The quote is marked as converted only after the work order was saved with an
                ' empty Fout, so a failed save leaves the quote as it was.
                Await Diensten.Verkoopoffertes.MarkeerOmgezetAsync(offerte.Nummer, OfferteDoel.Werkbon, bewaard.Nummer)
                Return (VertaalFuncties.VtF($"Omgezet naar werkbon {bewaard.Nummer}."), VerkoopdocumentView.Werkbon(Diensten, bewaard.Nummer))
        End Select
    End Function
End Class
