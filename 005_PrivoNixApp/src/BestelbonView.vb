' Builds a user control for a single order with a supplier, lines and totals, and it shows a
' placeholder until its data arrives. The constructor stores the services and start parameters,
' and it wires an undo/redo helper (Stappen) and a neighbour-browsing helper (Documentbladeren) to
' the keyboard. It then posts LaadAsync to the UI thread. Geladen hands out the task of _klaar, so
' callers can await whatever completes it. KiesLeverancier swaps Content for a supplier search
' screen, whose choice goes on to LeverancierGeselecteerd.
Imports System.Collections.ObjectModel
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Afdrukken
Imports PrivoNix.Aankoop

Partial Public Class BestelbonView
    Inherits UserControl
    Implements ILaadbaar, IHerkenbaar

    Private ReadOnly _diensten As Diensten
    Private _nummer As String
    Private ReadOnly _startProject As String
    Private _leverancierId As Integer
    ''' <summary>
    ''' Backs Geladen; it is created once per view, so the task it exposes can complete only once.
    ''' </summary>
    Private ReadOnly _klaar As New TaskCompletionSource(Of Boolean)()
    ''' <summary>
    ''' Both helpers' Melding and NaHerstel callbacks write into this one muted text block, so their
    ''' messages replace each other.
    ''' </summary>
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    ''' <summary>
    ''' Captured once in the constructor and passed on when browsing, so every neighbouring order
    ''' opened from here keeps the same return target.
    ''' </summary>
    Private ReadOnly _terugNaar As Control
    Private _bon As Bestelbon
    Private ReadOnly _rijen As New ObservableCollection(Of BestelRij)()
    Private _statussen As List(Of PrivoNix.Relaties.Keuze)
    Private _rechten As BestelRechten
    Private _goedgekeurd As CheckBox
    Private _pdf, _versturen As Button
    Private _koppeling As Leverancierskoppeling
    Private _laatsteBevestiging As BevestigingHistoriek
    Private _alsDoel, _mag, _gewijzigd, _vullen As Boolean
    Private _contact As TextBox
    Private _datum, _leverdatum As CalendarDatePicker
    Private _status As ComboBox
    Private _ref, _opm1, _opm2, _adres As TextBox
    Private _project As ZoekVak
    Private _projectNaam As Button
    Private _lijnen As DataGrid
    Private _som As StackPanel
    Private _bewaar As Button
    Private _nietBewaard As TextBlock
    Private ReadOnly _stappen As Stappen
    Private ReadOnly _bladeren As Documentbladeren
    Private _gewichtKolom As DataGridColumn
    Private Const Instellingen As String = "OrderSettings.xml"
    Private Const Scherm As String = "FOrder"
    ''' <summary>
    ''' Shared by all instances; every entry points at the same settings file and screen name, and
    ''' only two of the three set Standaard to True.
    ''' </summary>
    Private Shared ReadOnly BestelOpties As New List(Of Documentoptie) From
        {New Documentoptie With {.Bestand = Instellingen, .Scherm = Scherm, .Naam = "UseEAN",
                                 .Tekst = "Met EAN-code werken", .InErp = False,
                                 .Uitleg = "In TALTENIX zoek je met deze optie op EAN-code. In de ERP vind je een artikel altijd ook op zijn EAN-code, met of zonder deze optie."},
         New Documentoptie With {.Bestand = Instellingen, .Scherm = Scherm, .Naam = "ShowWeight",
                                 .Tekst = "Bijhorend gewicht tonen", .Standaard = True,
                                 .Uitleg = "Een kolom Gewicht (aantal × gewicht van het artikel, als ‘gewicht gebruiken’ aan staat op de artikelfiche) en het totaal onderaan."},
         New Documentoptie With {.Bestand = Instellingen, .Scherm = Scherm, .Naam = "SurplusToStock",
                                 .Tekst = "Saldo voorraad", .Standaard = True, .InErp = False,
                                 .Uitleg = "In TALTENIX (enkel met een VDB-licentie) gaat het verschil tussen besteld en de volledige verpakking als saldo naar de voorraad. De ERP toont of boekt dat saldo niet."}}

    ''' <summary>Bij geen enkele prijs tonen in de weergaven en afdrukken.</summary>
    Private ReadOnly Property GeenPrijzen As Boolean
        Get
            ' AndAlso binds tighter than OrElse, so a Nothing _rechten leaves the result to the
            ' service flag alone.
            Return _diensten.AankoopprijzenVerborgen OrElse _rechten IsNot Nothing AndAlso _rechten.PrijzenVerborgen
        End Get
    End Property

    ''' <summary>
    ''' Nothing for nummer or projectId becomes an empty string, so later code can compare them
    ''' without null checks; leverancierId 0 means no supplier was given.
    ''' </summary>
    Public Sub New(diensten As Diensten, nummer As String, Optional leverancierId As Integer = 0, Optional projectId As String = "")
        _diensten = diensten
        _terugNaar = diensten.NeemTerug()
        _nummer = If(nummer, "")
        _leverancierId = leverancierId
        _startProject = If(projectId, "")

        ' Undo and redo are allowed only once a bon is loaded, _mag is set and the bon is not
        ' locked. VoorHerstel commits pending grid edits before a state is restored.
        _stappen = New Stappen(Function() LijnenStand(), AddressOf ZetLijnenStand) With {
            .Mag = Function() _bon IsNot Nothing AndAlso _mag AndAlso Not _bon.Vergrendeld,
            .VoorHerstel = AddressOf CommitLijnen,
            .NaHerstel = Sub(t) _melding.Text = t}
        _stappen.KoppelToetsen(Me)

        _bladeren = New Documentbladeren With {
            .Naam = Function() "bestelbon",
            .Schermen = Function() {"Bestelbonnen"},
            .TerugNaar = Function() _terugNaar,
            .Sleutel = Function() If(_bon Is Nothing, "", _bon.Nummer),
            .OpNummer = AddressOf BuurbonnummersAsync,
            .Openen = Sub(nr)
                          ' The new view gets the original _terugNaar rather than this view. Going
                          ' back from a browsed order therefore skips every order browsed in
                          ' between.
                          _diensten.GaMetTerug(Function() New BestelbonView(_diensten, nr), _terugNaar)
                      End Sub,
            .MagWeggaan = AddressOf MagWeggaanAsync,
            .Melding = Sub(t) _melding.Text = t}
        ' Both helpers attach their key handling to this control, alongside the KeyDown handler
        ' added below.
        _bladeren.KoppelToetsen(Me)

        ' This placeholder shows until LaadAsync replaces Content.
        Content = Kaart.Laden("Bestelbon laden…")
        AddHandler KeyDown, AddressOf ToetsOpSchermAangeslagen
        ' Posting defers loading until the constructor has returned, so the placeholder is shown
        ' first.
        Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

    Public ReadOnly Property Geladen As Task Implements ILaadbaar.Geladen
        Get
            Return _klaar.Task
        End Get
    End Property

    Private Sub KiesLeverancier()
        Dim zoek As New ZoekVak With
            {.Watermark = "Zoek de leverancier: naam, leveranciersnummer, gemeente…",
             .MaxWidth = 640, .HorizontalAlignment = HorizontalAlignment.Left}
        ' Each search first awaits GeldigeAsync, then asks for at most 50 supplier relations. The
        ' cancellation token is passed on, so typing can abandon an older query.
        zoek.Snel = Async Function(t, annuleer)
                        Await _diensten.GeldigeAsync()
                        Dim l As New List(Of Object)()
                        For Each r As Relaties.RelatieKort In Await _diensten.Relaties.ZoekAsync(t, Relaties.RelatieFilter.Leverancier, False, 50, annuleer)
                            l.Add(r)
                        Next
                        Return CType(l, IList)
                    End Function
        zoek.Weergave = Function(o)
                            Dim r = CType(o, Relaties.RelatieKort)
                            ' Empty parts are dropped before joining. For example, number "L12"
                            ' with an empty municipality gives "L12" with no dangling separator.
                            Return Regel(r.Naam, String.Join("  ·  ",
                     {r.Leveranciersnummer, r.Gemeente}.Where(Function(x) x <> "")), "", "")
                        End Function
        AddHandler zoek.Gekozen, Async Sub(o)
                                     Dim r = CType(o, Relaties.RelatieKort)
                                     ' A relation with Id 0 is ignored, so choosing it leaves the
                                     ' search screen as it is.
                                     If r.Id = 0 Then Return
                                     LeverancierGeselecteerd(r)
                                 End Sub
        Dim kop As New StackPanel With {.Spacing = 4}
        kop.Children.Add(Kaart.CreateTextBlock("Nieuwe bestelbon", "PageTitle"))
        kop.Children.Add(Kaart.CreateTextBlock(
    "Bij welke leverancier bestel je? Daarna voeg je de artikels toe; het nummer volgt bij het eerste bewaren.", "PageSubtitle"))
        ' The back button sits in the Auto column and the title block in the star column beside
        ' it.
        Dim k As New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,*")}
        k.Margin = New Thickness(0, 0, 0, 14)
        k.Children.Add(TerugKnop())
        Grid.SetColumn(kop, 1)
        k.Children.Add(kop)
        Dim paneel As New StackPanel
        paneel.Children.Add(k) : paneel.Children.Add(zoek)
        Content = paneel
        ' Focus is queued at Background priority, so it runs after the dispatcher has handled the
        ' new Content.
        Dispatcher.UIThread.Post(Sub() zoek.Focus(), DispatcherPriority.Background)
    End Sub
End Class
