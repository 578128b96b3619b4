' Loads one quotation in the background and reports the outcome through a task that other screens
' can await via Geladen. The constructor shows a loading card, wires save-on-detach, window keys
' and Ctrl+Z/Ctrl+Y, then posts Laad to the UI dispatcher. Laad awaits Laden, which calls
' LaadAsync and counts the load as failed when no choice lists arrived. On failure, the user may
' retry in shared-folder mode; otherwise a message is shown and the application is asked to shut
' down, after which DoeTerug leaves the screen.
Imports System.Collections.ObjectModel
Imports Avalonia.Controls
Imports Avalonia.Controls.ApplicationLifetimes
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Afdrukken
Imports PrivoNix.Data
Imports PrivoNix.Offertes

''' <summary>Een offerte. Links de posten: bewerken (invoer: hele regels, Tab-plakken,
''' Excel), met volgorde, lijnen en toestand. Rechts per bewerkte post: middelen met
''' prijs en opslagkosten. De kosten-kant: de marges, daaronder de verkoopprijzen.</summary>
Partial Public Class OfferteView
    Inherits UserControl
    Implements IHerkenbaar, ILaadbaar
    Private ReadOnly _diensten As Diensten, _id As String
    ''' <summary>
    ''' Settled True after a successful load and False after a failed one; TrySetResult lets later
    ''' attempts to settle it pass silently instead of throwing.
    ''' </summary>
    Private ReadOnly _klaar As New TaskCompletionSource(Of Boolean)
    Private _offerte As Offerte, _keuzes As OfferteKeuzes
    Private _middelen As ILookup(Of Integer, ElementMiddel)
    Private ReadOnly _rijen As New ObservableCollection(Of OfferteRij)
    Private _mag, _vergrendeld, _gewijzigd As Boolean
    ''' <summary>
    ''' Columns are declared by hand, and users can neither sort nor reorder them, so the rows
    ''' always appear in the order of the underlying collection.
    ''' </summary>
    Private ReadOnly _grid As New DataGrid With {.AutoGenerateColumns = False,
        .SelectionMode = DataGridSelectionMode.Extended,
        .CanUserSortColumns = False, .CanUserReorderColumns = False}
    Private ReadOnly _totalen As New WrapPanel With {.Orientation = Orientation.Horizontal}
    Private ReadOnly _detail As New ContentControl
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", New String() {"Muted"})
    Private _bewaar As Button
    Private _gebouwd As Boolean
    Private ReadOnly _overnemen As Boolean
    Private ReadOnly _terugNaar As Control
    Private _status As ComboBox
    Private _omschrijving As TextBox
    Private _ref As TextBox
    Private _geldig As CalendarDatePicker
    Private _opvolgen As CalendarDatePicker
    Private _goedgekeurd As CheckBox
    Private _kopTaal As ComboBox
    Private _kopTaalStil As Boolean
    Private _omsVak As TextBox
    Private _voorlopig As Integer
    Private _schort As Boolean    ' zolang gezet voegt een keuze in het artikelzoekvak niets in
    Private Const AfdrukBestand As String = "EstimateSettings.xml"
    Private Const AfdrukScherm As String = "FEstimatePrint"
    Private Const AfdrukGroep As String = "PrintSettings"
    Private _pdf As Button
    Private _versturen As Button
    Private _tekenbalk As ContentControl
    Private Const TipDoorvoeren As String = "De hoeveelheid van de gekozen post (of titel) komt op alle posten eronder, tot de volgende titel; subtitels en tekst worden overgeslagen. Zoals TALTENIX (Ctrl+Q)."
    Private Const TipPaginaEinde As String = "Bij het afdrukken begint na de gekozen lijn een nieuwe pagina, zoals ""Invoegen pagina-einde"" in TALTENIX. Nog eens kiezen haalt het weg. De lijn toont ⤓ nieuwe pagina."
    Private Const TipSamenvoegen As String = "De gekozen posten worden de middelen van één element op de plaats van de eerste (aantal 1), zoals TALTENIX. Elementen in je keuze blijven staan. Je kan de prijs behouden."
    Private Const TipNul As String = "Alle posten met hoeveelheid 0 weg, en de middelen met hoeveelheid 0 uit de elementen die blijven, zoals TALTENIX. Titels, subtitels en tekst blijven. Je ziet eerst wat weggaat."
    Private Const TipFormules As String = "Hoeveelheden berekenen uit de offerte, met artikelnummers tussen [ ] (bv. ([STOPC]+[DUBSTOPC])/8). De formules gelden voor alle offertes, ook in TALTENIX. Het resultaat kan je als aantal van de gekozen post zetten."
    Private Const TipTaal As String = "De omschrijving van de posten en van de middelen van elementen wordt die van het artikel in een andere taal (Nederlands, Frans, …), zoals TALTENIX. Posten zonder artikel blijven."
    Private _analyse As Analyse
    ''' <summary>
    ''' Shared fields, so every open quotation view sees the same copied lines and resources.
    ''' </summary>
    Private Shared _klembordLijnen As String
    Private Shared _klembordMiddelen As String
    Private _hernummeren As Boolean?
    Private _magToevoegen As Boolean
    Private _magWeg As Boolean
    Private _magVerplaatsen As Boolean
    Private _tabeltoetsenGekoppeld As Boolean
    Private _tekstKnop As Button
    Private _prijzenTekst As TextBlock
    Private Const MaxStappen As Integer = 40
    Private Const Vensterverschuiving As Integer = 40
    Private ReadOnly _ongedaan As New List(Of String)
    Private ReadOnly _opnieuw As New List(Of String)
    Private _huidigeStand As String
    Private _herstellen As Boolean
    Private _knopOngedaan As Button
    Private _knopOpnieuw As Button
    Private _statusNaarMemo As Boolean
    Private ReadOnly _vorige As New Dictionary(Of OfferteRij, (Double, Double, Double, Double, Double, Double))
    Private _zelfdeBezig As Boolean
    Private Const TipVervangen As String = "Onderdelen in de hele offerte vervangen, ook in de middelen van elementen: bv. een andere schakelaarreeks (Niko Original → Intense). Per gevonden artikel kies je de vervanger, met een voorstel; de hoeveelheden blijven, de prijzen worden opnieuw bepaald. Bewaar het als omzetting voor een volgende offerte (Ctrl+H)."
    Private _werkblad As Werkblad
    Private _toetsVenster As TopLevel
    Private _vensterToets As EventHandler(Of KeyEventArgs)
    Private _bibliotheek As Window
    Private Shared _klembordBron As String = ""
    ''' <summary>
    ''' Pairs each measurement-sheet field with its Dutch label; Geen marks a column that is not
    ''' read in.
    ''' </summary>
    Private Shared ReadOnly VeldNamen As (MeetstaatVeld, String)() = {
        (MeetstaatVeld.Geen, "— niet inlezen —"),
        (MeetstaatVeld.Positie, "Positie"),
        (MeetstaatVeld.Omschrijving, "Omschrijving"),
        (MeetstaatVeld.Eenheid, "Eenheid"),
        (MeetstaatVeld.Hoeveelheid, "Hoeveelheid"),
        (MeetstaatVeld.Meettype, "Meettype (VH/FF)"),
        (MeetstaatVeld.Eenheidsprijs, "Eenheidsprijs"),
        (MeetstaatVeld.Artikelnummer, "Artikelnummer (TALTENIX)"),
        (MeetstaatVeld.Totaal, "Totaal (niet inlezen)")}
    ''' <summary>
    ''' The four surcharge kinds, in this fixed order.
    ''' </summary>
    Private Shared ReadOnly OpslagSoorten As String() = {"Materiaal", "Arbeid", "Materieel", "Onderaanneming"}

    Public Function Herkenning() As Favorieten.Favoriet Implements IHerkenbaar.Herkenning
        ' No favourite exists until a quotation is loaded and an id is known, so an empty or
        ' missing id also returns Nothing.
        If _offerte Is Nothing OrElse String.IsNullOrEmpty(_id) Then Return Nothing
        ' For id "A12" the key becomes "groteofferte:A12" and the title "A12  ·  " followed by the
        ' customer, so quotations are kept apart from other favourite kinds.
        Return New Favorieten.Favoriet With {.Sleutel = "groteofferte:" & _id, .Titel = _id & "  ·  " & _offerte.Klant, .Icoon = "offerte", .Soort = "Grote offerte", .Onder = _offerte.Omschrijving}
    End Function
    ''' <summary>Kostprijzen verborgen (Class rights)? Dan ziet deze offerte-view ze niet.</summary>
    Private ReadOnly Property GeenKost As Boolean
        Get
            ' Without services, cost prices count as visible.
            Return _diensten IsNot Nothing AndAlso _diensten.KostprijzenVerborgen
        End Get
    End Property

    Public Sub New(diensten As Diensten, id As String, Optional overnemen As Boolean = False)
        _overnemen = overnemen
        ' The screen to return to is taken here, before loading; when diensten is Nothing the
        ' null-conditional leaves it Nothing, and TerugAsync then falls back to the quotation
        ' list.
        _terugNaar = diensten?.NeemTerug()
        _diensten = diensten
        _id = id
        ' This loading card stays until the loading code replaces Content.
        Content = Kaart.Laden("Offerte laden…")
        ' Every removal from the visual tree saves, so any navigation away, including TerugAsync,
        ' goes through BewaarAsync.
        AddHandler DetachedFromVisualTree, Async Sub(s, e) Await BewaarAsync()
        AddHandler AttachedToVisualTree, Sub(s, e) KoppelVensterToetsen()
        ' Ctrl+Z / Ctrl+Y voor het nabewerken (preview tunnelt), niet in de DataGrid –
        ' die heeft zijn eigen ongedaan-maken van cellen.
        AddHandler KeyDown, Sub(s, e)
                                ' Only unhandled Z and Y presses go further; all other keys pass
                                ' through untouched.
                                If e.Handled OrElse (e.Key <> Key.Z AndAlso e.Key <> Key.Y) Then Exit Sub
                                ' When the grid has focus, the key is left to the grid's own cell
                                ' undo.
                                If TypeOf TopLevel.GetTopLevel(Me)?.FocusManager?.GetFocusedElement() Is DataGrid Then Exit Sub
                                ' StapToets takes only Ctrl+Z / Ctrl+Y (Ctrl+Shift+Z) outside a text box.
                                e.Handled = StapToets(e)
                            End Sub
        ' Posting defers loading until the constructor has returned, so the view can be shown with
        ' its loading card first.
        Dispatcher.UIThread.Post(AddressOf Laad)
    End Sub
    ''' <summary>Laadt de offerte; lukt dat niet, dan volgt een melding.</summary>
    Private Async Sub Laad()
        ' A True result from Laden means the choice lists arrived.
        If Await Laden() Then
            _klaar.TrySetResult(True)
        Else
            ' In shared-folder mode the failure is offered for retry instead of ending the
            ' application.
            If GebruikersInstellingenService.Laden.GroteOfferte = "Gedeeld" Then
                ' Answer 0 ("Blijven proberen") starts a fresh Laad, which settles _klaar and
                ' navigates itself; the Exit Sub keeps this call from doing the same after it.
                If (Await Dialoog.VraagAsync(Me, $"'{_id}' niet opgehaald.",
                                "Geen toegang tot de map van de companies. Probeer opnieuw wanneer de map terug bereikbaar is.",
                                "Blijven proberen", "Opgeven")) = 0 Then Laad()
                Exit Sub
            Else
                Await Dialoog.VraagAsync(Me, $"'{_id}' niet opgehaald.",
                              "Geen toegang tot de database Grote-offerte." & vbLf &
                              "Probeer opnieuw wanneer de connectie terug bereikbaar is.", "OK")
                ' Requests application exit with code -1; outside a classic desktop lifetime the
                ' TryCast yields Nothing and nothing happens.
                TryCast(Avalonia.Application.Current?.ApplicationLifetime, IClassicDesktopStyleApplicationLifetime)?.Shutdown(-1)
            End If
        End If
        ' Reached only after the database message; awaiting callers of Geladen receive False.
        _klaar.TrySetResult(False)
        DoeTerug()
    End Sub

    ''' <summary>LaadAsync met de gevraagde overname; False als de database niet bereikbaar was (geen keuzelijsten).</summary>
    Private Async Function Laden() As Task(Of Boolean)
        ' Success is judged by whether LaadAsync left _keuzes set, not by any value it returns.
        Await LaadAsync(_overnemen)
        Return _keuzes IsNot Nothing
    End Function

    ''' <summary>Na het laden: lukte dat niet (geen verbinding, dus geen keuzelijsten), dan terug. Een geladen
    ''' offerte blijft staan.</summary>
    Private Sub DoeTerug()
        ' A quotation that did load is never left here; the returned task is already complete, so
        ' ignoring it loses nothing.
        If _keuzes Is Nothing Then Call TerugAsync(Nothing)
    End Sub

    ''' <summary>Naar doel, anders naar het scherm van daarnet, anders naar de lijst van de offertes. Het verlaten
    ''' bewaart (DetachedFromVisualTree).</summary>
    Private Function TerugAsync(doel As Control) As Task
        ' Target order: the given doel, else the screen captured at construction, else a fresh
        ' quotation list.
        _diensten?.Ga(If(doel, If(_terugNaar, Lijstschermen.OpLijst(New OffertesView(_diensten)))))
        Return Task.CompletedTask
    End Function
    Public ReadOnly Property Geladen As System.Threading.Tasks.Task Implements ILaadbaar.Geladen
        Get
            ' Completes with True once loading succeeds, or False when it fails and the view falls
            ' back.
            Return _klaar.Task
        End Get
    End Property
End Class
