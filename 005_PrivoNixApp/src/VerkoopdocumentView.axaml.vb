' Shows one sales document as an Avalonia user control, with a source object (_bron) that decides
' its kind: delivery note, invoice, quote, order confirmation, work preparation or work order. The
' shared factory functions pair the services with a matching source and a document number, then
' call the three-argument constructor. Herkenning turns the loaded document (_bon) and its source
' into a favourite entry whose key depends on the document kind. ToonBegeleiding draws a guidance
' panel for work orders opened from the planning. ZetKopBreedte caps the header button panel from
' the current layout bounds.
Imports PrivoNix.Afdrukken
Imports PrivoNix.Data
Imports PrivoNix.Relaties
Imports PrivoNix.Documenten
Imports PrivoNix.Favorieten
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports System.Runtime.InteropServices
Imports Avalonia.Threading
Imports PrivoNix.Contract
Imports Avalonia.Controls.Documents
Imports Avalonia
Imports Avalonia.Styling
Partial Public Class VerkoopdocumentView
    Inherits UserControl
    Implements IHerkenbaar
    Private _nummer As String
    Private _gewijzigd As Boolean
    Private _contacten As List(Of Contactpersoon)
    Private _VoorKlant As Integer
    Private _VanuitPlanning As String
    ''' <summary>
    ''' Width reserved for the header title, subtracted in ZetKopBreedte before the button panel
    ''' gets the rest.
    ''' </summary>
    Private Const KopTitelMinimum As Double = 300
    Private _naKlantMelding As String
    Private Const SleepFormaat As String = "privonix-documentlijn"
    Private _lijnKeuzes As LijnKeuzes
    Private _tabs As Paneeltabs
    Private _startpaneelGekozen As Boolean
    Private _doelgetroffen As Object
    Private _herkomst As List(Of Herkomst)
    Private _herkomstVan As String
    Private _taalMetDeHand As Boolean
    Private _weergave As Lijnweergave
    Private _mijnWeergave As Boolean
    Private _weergaveBouwen As Boolean
    Private _weergaveTimer As DispatcherTimer
    Private _infoBezig As Boolean
    Private _kopVast As Boolean
    Private _kopStijl As Style
    ''' <summary>
    ''' Maps each grid column to its column key string.
    ''' </summary>
    Private ReadOnly _kolomSleutel As Dictionary(Of DataGridColumn, String)
    Private _btwTypen As List(Of Keuze)
    ''' <summary>
    ''' Shared, so one value is seen by every instance of this view.
    ''' </summary>
    Private Shared _pendingAction As Action(Of Object)
    ''' <summary>
    ''' Column keys shown by default. ExtraSleutels lists the optional ones, and every key in both
    ''' arrays has an entry in Codes.
    ''' </summary>
    Private Shared ReadOnly StandaardSleutels As String() = {"code", "omschrijving", "aantal", "eenheid", "aanvulling", "prijs", "korting", "btw", "totaal", "spoor"}
    Private Shared ReadOnly ExtraSleutels As String() = {"btwtype", "kostprijs", "marge", "catalogusprijs", "standaardprijs", "bijdragen", "recupel", "auvibel", "bebat", "rekening", "fase", "lot", "serie", "leverancier", "groep"}
    ''' <summary>
    ''' Both required keys also appear among the default keys.
    ''' </summary>
    Private Shared ReadOnly VerplichteSleutels As String() = {"omschrijving", "totaal"}
    ''' <summary>
    ''' Short code per column key, 25 entries in all, one for each default and extra key.
    ''' </summary>
    Private Shared ReadOnly Codes As New Dictionary(Of String, String) From {
        {"code", "c"}, {"omschrijving", "o"}, {"aantal", "a"}, {"eenheid", "e"}, {"aanvulling", "v"},
        {"prijs", "p"}, {"korting", "k"}, {"btw", "b"}, {"totaal", "t"}, {"spoor", "s"},
        {"kostprijs", "kp"}, {"marge", "m"}, {"catalogusprijs", "cp"}, {"standaardprijs", "sp"}, {"bijdragen", "bd"},
        {"leverancier", "l"}, {"groep", "g"}, {"btwtype", "bt"}, {"recupel", "rc"}, {"auvibel", "av"},
        {"bebat", "bb"}, {"rekening", "rk"}, {"fase", "f"}, {"lot", "lt"}, {"serie", "sn"}}

    Public Function Herkenning() As Favoriet Implements IHerkenbaar.Herkenning
        ' A document that has no number yet, or has no source, cannot become a favourite.
        If _bon Is Nothing OrElse String.IsNullOrEmpty(_bon.Nummer) OrElse _bron Is Nothing Then Return Nothing
        Dim nr = _bon.Nummer
        Dim sleutel As String, icoon As String
        ' Select Case True tests the TypeOf cases from top to bottom, and the first match wins.
        Select Case True
            Case TypeOf _bron Is FactuurBron
                ' The key includes the numeric invoice kind, so the same number in two invoice
                ' kinds gives two distinct keys. For example, kind value 2 with number F10 gives
                ' "factuur:2:F10".
                sleutel = $"factuur:{CInt(CType(_bron, FactuurBron).SoortFactuur)}:{nr}" : icoon = "factuur"
            Case TypeOf _bron Is WerkbonBron
                sleutel = "werkbon:" & nr : icoon = "werkbon"
            Case TypeOf _bron Is LeveringsbonBron
                sleutel = "leveringsbon:" & nr : icoon = "leveringsbon"
            Case TypeOf _bron Is OfferteBron
                sleutel = "offerte:" & nr : icoon = "offerte"
            Case TypeOf _bron Is OrderbevestigingBron
                ' Order confirmations and work preparations share one source type. The flag gives
                ' them different key prefixes, but both use the same icon.
                sleutel = If(CType(_bron, OrderbevestigingBron).IsWerkvoorbereiding,
                    "werkvoorbereiding:" & nr, "order:" & nr)
                icoon = "orderbevestiging"
            Case Else : Return Nothing
        End Select
        ' Onder joins the date and the client reference and drops blank parts, so a document
        ' without a reference shows only its date.
        Return New Favoriet With {.Sleutel = sleutel,
            .Titel = nr & "  ·  " & _bon.Naam, .Icoon = icoon, .Soort = _bron.Titel,
            .Onder = String.Join("  ·  ", {_bon.Datum.ToString("dd/MM/yyyy"),
                _bon.ReferentieKlant}.Where(Function(x) Not String.IsNullOrWhiteSpace(x)))}
    End Function
    Public Sub New()
        ' Passes no services, no source and an empty number, so Bronsoort returns "" and
        ' Herkenning returns Nothing for such an instance.
        Me.New(Nothing, Nothing, "")
    End Sub
    Public Property VoorKlant() As Integer
        Get
            Return _VoorKlant
        End Get
        Set(ByVal value As Integer)
            _VoorKlant = value
        End Set
    End Property
    Public Readonly Property Bronsoort As String
        Get
            ' Runtime type name of the source, or an empty string when no source is set.
            Return If(_bron?.GetType.Name, "")
        End Get
    End Property
    Public Shared Function Leveringsbon(diensten As Diensten, nummer As String) As VerkoopdocumentView
        Return New VerkoopdocumentView(diensten, New LeveringsbonBron(diensten), nummer)
    End Function
    Public Shared Function Factuur(diensten As Diensten, nummer As String, Optional soort As FactuurSoort = FactuurSoort.Gewone) As VerkoopdocumentView
        Return New VerkoopdocumentView(diensten, New FactuurBron(diensten, soort), nummer)
    End Function
    Public Shared Function Offerte(diensten As Diensten, nummer As String) As VerkoopdocumentView
        Return New VerkoopdocumentView(diensten, New OfferteBron(diensten), nummer)
    End Function
    Public Shared Function Orderbevestiging(diensten As Diensten, nummer As String) As VerkoopdocumentView
        Return New VerkoopdocumentView(diensten, New OrderbevestigingBron(diensten, False), nummer)
    End Function
    Public Shared Function Werkvoorbereiding(diensten As Diensten, nummer As String) As VerkoopdocumentView
        Return New VerkoopdocumentView(diensten, New OrderbevestigingBron(diensten, True), nummer)
    End Function
    Public Shared Function Werkbon(diensten As Diensten, nummer As String) As VerkoopdocumentView
        Return New VerkoopdocumentView(diensten, New WerkbonBron(diensten), nummer)
    End Function
    Public Shared Function NieuweWerkbon(diensten As Diensten, datum As Date, van As TimeSpan?, tot As TimeSpan?, technieker As Integer,
        Optional omschrijving As String = "") As VerkoopdocumentView
        ' Starts with an empty number, and the Vooraf tuple carries the date, the optional from
        ' and to times and the technician id. VanuitPlanning is assigned only after the
        ' constructor has run.
        Dim nieuw = New VerkoopdocumentView(diensten, New WerkbonBron(diensten) With {.Vooraf = (datum, van, tot, technieker)}, "")
        nieuw.VanuitPlanning = omschrijving
        Return nieuw
    End Function
    Public Property VanuitPlanning() As String
        Get
            Return _VanuitPlanning
        End Get
        Set(ByVal value As String)
            _VanuitPlanning = value
        End Set
    End Property
    Private Sub ToonBegeleiding()
        Dim begeleiding = Me.FindControl(Of ContentControl)("Begeleiding")
        ' Clears the panel when the view was not opened from the planning, or when a number was
        ' asked for but no document was loaded.
        If _VanuitPlanning = "" OrElse (_bon Is Nothing AndAlso _nummer <> "") Then begeleiding.Content = Nothing : Exit Sub
        Me.FindControl(Of Button)("BtnTerug").Content = "← Terug naar de planning"
        ' Counts as new while no document exists or its number is still empty, which means it has
        ' not been saved yet.
        Dim nieuw = _bon Is Nothing OrElse _bon.Nummer = ""
        Dim inhoud = New StackPanel With {.Spacing = 8}
        Dim kader = New Border With {.Child = inhoud, .CornerRadius = New CornerRadius(10), .Padding = New Thickness(18, 14),
            .Margin = New Thickness(0, 0, 0, 12), .BorderThickness = New Thickness(1)}
        If nieuw Then
            Dim stappen = New NewWorkOrderChecklist
            kader.Background = Thema.Borstel("#E8F2FA") : kader.BorderBrush = Thema.Borstel("#BFD9EC")
            inhoud.Children.Add(New TextBlock With {.Text = VertaalFuncties.VtF($"Nieuwe werkbon voor {VanuitPlanning}"), .FontSize = 15, .FontWeight = FontWeight.SemiBold})
            Dim klantIngevuld = _bon IsNot Nothing AndAlso _bon.RelatieId <> 0
            stappen.Panel = New WrapPanel With {.Orientation = Orientation.Horizontal}
            ' Each call adds one numbered step to stappen.Panel with its text and a done flag.
            Dim toon = New NumberedProgressCallback(Of Integer, String, Boolean)(AddressOf stappen.AddStep)
            toon(1, "Kies de klant (hieronder)", klantIngevuld)
            ' Step 2 counts as done only when a client is chosen and TxtOpmerking1 has text.
            ' Appending "" turns a Nothing text into an empty string before the comparison.
            toon(2, "Vul in wat er moet gebeuren", klantIngevuld AndAlso Me.FindControl(Of TextBox)("TxtOpmerking1").Text & "" <> "")
            ' The save step is never shown as done, because once the work order is saved the other
            ' branch is drawn instead.
            toon(3, "Klik op Bewaren (rechtsboven, of Ctrl+S)", False)
            inhoud.Children.Add(stappen.Panel)
            Dim tekstje = Kaart.CreateTextBlock("Daarna kan je meteen de afspraak mailen naar de klant en de technieker, en terug naar de planning.", "Muted")
            tekstje.TextWrapping = TextWrapping.Wrap : inhoud.Children.Add(tekstje)
        Else
            kader.Background = Thema.Borstel("#F0F8E4") : kader.BorderBrush = Thema.Borstel("#CDE6A8")
            inhoud.Children.Add(New TextBlock With {.Text = VertaalFuncties.VtF($"✓  Werkbon {_bon.Nummer} is bewaard en staat in de planning."),
                .FontSize = 15, .FontWeight = FontWeight.SemiBold, .Foreground = Thema.Borstel("#2F5F0A"), .TextWrapping = TextWrapping.Wrap})
            Dim knoppen = New WrapPanel With {.Orientation = Orientation.Horizontal}
            Dim mailKnop = New Button With {.Content = "✉  Afspraak mailen naar klant en technieker", .Margin = New Thickness(0, 0, 8, 0)}
            mailKnop.Classes.Add("Primary")
            AddHandler mailKnop.Click, Async Sub(o As Object, e As RoutedEventArgs)
                ' Reads _bon.Nummer when the button is clicked, not when the panel is built.
                Await Afspraakmail.ToonAsync(Me, _diensten, _bon.Nummer)
            End Sub
            Dim terugKnop = New Button With {.Content = "←  Terug naar de planning"}
            terugKnop.Classes.Add("Terug")
            AddHandler terugKnop.Click, Async Sub(o As Object, e As RoutedEventArgs)
                ' Stays on the view when MagWeggaanAsync returns False, and otherwise navigates to
                ' _terugNaar.
                If Not Await MagWeggaanAsync() Then Exit Sub
                _diensten.Ga(_terugNaar)
            End Sub
            knoppen.Children.Add(mailKnop) : knoppen.Children.Add(terugKnop)
            inhoud.Children.Add(knoppen)
            Dim verderTekst = Kaart.CreateTextBlock("Nog iets aanpassen? Gewoon verder invullen en opnieuw bewaren.", "Muted")
            inhoud.Children.Add(verderTekst)
        End If
        ' Replaces any earlier content, so calling ToonBegeleiding again redraws the panel from
        ' the current state.
        begeleiding.Content = kader
    End Sub
    ' De knoppen krijgen de breedte die naast de titel en de ruimte voor de titel overblijft, met een minimum van 200.
    Private Sub ZetKopBreedte()
        Dim kop = Me.FindControl(Of Grid)("Kop"), links = Me.FindControl(Of StackPanel)("KopLinks"), knoppen = Me.FindControl(Of WrapPanel)("KopKnoppen")
        ' Does nothing until layout has given the header a width.
        If kop IsNot Nothing AndAlso links IsNot Nothing AndAlso knoppen IsNot Nothing AndAlso kop.Bounds.Width > 0 Then
            ' Example: a 1200 header, 400 title block and right margin of 20 give 1200-400-20-300
            ' = 480. An 800 header gives 80, so the minimum of 200 applies.
            Dim breedte = Math.Max(200, kop.Bounds.Width - links.Bounds.Width - links.Margin.Right - KopTitelMinimum)
            ' Sets MaxWidth only when it changes by more than one pixel, so tiny rounding
            ' differences do not trigger another layout pass.
            If Math.Abs(knoppen.MaxWidth - breedte) > 1 Then knoppen.MaxWidth = breedte
        End If
    End Sub

End Class
