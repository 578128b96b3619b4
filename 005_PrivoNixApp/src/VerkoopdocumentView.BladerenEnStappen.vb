' Runs the sales document screen's origin marking, message and VAT bars, browsing between
' neighbouring documents, the number button, copying, the language button, keyboard shortcuts and
' undo history. All of it reads the shared state _bon, _bron, _lijnen and _diensten. Browsing is
' handed to a Documentbladeren object whose callbacks read these fields only when called, so
' KoppelBladeren must run before WerkBladerenBijAsync or BladerAsync. Undo history stores JSON
' snapshots of the lines. BeginStappen sets the starting snapshot, and LegStapVast then pushes the
' previous snapshot on each real change.
Imports System.Collections.ObjectModel
Imports System.Text.Json
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports PrivoNix.Aanmelding
Imports PrivoNix.Afdrukken
Imports PrivoNix.Documenten
Imports PrivoNix.Relaties


Partial Public Class VerkoopdocumentView
    Inherits UserControl
    Implements IHerkenbaar

    ''' <summary>
    ''' While this is set, LegStapVast records nothing, so loading a document onto the screen does
    ''' not become an undo step.
    ''' </summary>
    Private _vullen As Boolean      ' vullen (tonen) mag geen stappen vastleggen.
    ' Waar terugkeren als dit document weer weg gaat.
    Private ReadOnly _terugNaar As Avalonia.Controls.Control
    ' Het bladeren en de knoppen van dit document (zie Documentbladeren).
    Private _bladeren As Documentbladeren
    ''' <summary>
    ''' Backing field of VoorKopie. PasKopieToe reads it and clears it, so a copy is applied at most
    ''' once.
    ''' </summary>
    Private _VoorKopie As Kopie
    ' De knop met de taal van het document.
    Private _taalKnop As Button

    ''' <summary>Hoeveel stappen er teruggedraaid (ongedaan gemaakt) kunnen worden.</summary>
    Private Const MaxStappen As Integer = 40
    ' Het bewerkingsgeheugen van het document.
    Private ReadOnly _ongedaan As List(Of String)
    ''' <summary>
    ''' Redo snapshots, filled by Herstel when undoing. In _ongedaan the newest snapshot is the last
    ''' item, because LegStapVast appends and drops index 0.
    ''' </summary>
    Private ReadOnly _opnieuw As List(Of String)
    ''' <summary>
    ''' Nothing means recording is off. BeginStappen sets it so when there is no _bon, and
    ''' LegStapVast then returns at once.
    ''' </summary>
    Private _huidigeStand As String     ' de JSON waarop de schermlijnen nu staan
    ''' <summary>
    ''' Keeps LegStapVast from turning a restored snapshot into a fresh step, which would clear the
    ''' redo list.
    ''' </summary>
    Private _herstellen As Boolean      ' bezig met terugdraaien/opnieuw (niet nieuw vastleggen)

    ''' <summary>Zet bij elke lijn het document waar ze vandaan komt.</summary>
    Private Sub MarkeerHerkomstPerLijn(lijst As List(Of Herkomst))
        ' With exactly one origin, every line defaults to it. With several, lines get no origin
        ' until a free line names one of them.
        Dim eerste = If(lijst.Count = 1, lijst(0), Nothing)
        For Each r In _lijnen
            Dim l = r.Lijn
            If l.ArtikelId = 0 AndAlso Not l.IsUren Then
                ' Only free lines (no article, not hours) are searched, for the first origin whose
                ' non-empty number appears in the description. A match stays in eerste for all
                ' following lines. For origins numbered L100 and L200, a free line "Levering L200"
                ' assigns L200 to itself and to the article lines below it until another match.
                Dim passend = lijst.FirstOrDefault(Function(h) h.Nummer <> "" AndAlso If(l.Omschrijving, "").Contains(h.Nummer))
                If passend IsNot Nothing Then eerste = passend
            End If
            ' Only lines with NaarSoort 0 are marked. The value is written and the trace refreshed
            ' only when it differs, which avoids needless redraws.
            If eerste IsNot Nothing AndAlso l.NaarSoort = 0 AndAlso l.VanDocument <> eerste.ToString Then _
                l.VanDocument = eerste.ToString() : r.VerversSpoor()
        Next
    End Sub

    ''' <summary>
    ''' Geeft een functie die het document van de herkomst opent,
    ''' of <i>Nothing</i> als er geen blad van dat soort is.
    ''' </summary>
    Private Function OpenVoorHerkomst(h As Herkomst) As Func(Of Control)
        ' Maps origin kinds to document constructors. Kinds 3 and 21 both open Factuur and differ
        ' only in FactuurSoort. The returned function defers building the document until it is
        ' invoked. Unknown kinds give Nothing.
        Select Case h.Soort
            Case 2 : Return Function() Leveringsbon(_diensten, h.Nummer)
            Case 9 : Return Function() Werkbon(_diensten, h.Nummer)
            Case 1 : Return Function() Orderbevestiging(_diensten, h.Nummer)
            Case 11 : Return Function() Werkvoorbereiding(_diensten, h.Nummer)
            Case 3 : Return Function() Factuur(_diensten, h.Nummer, FactuurSoort.Factureren)
            Case 21 : Return Function() Factuur(_diensten, h.Nummer, FactuurSoort.Crediteren)
            Case 4 : Return Function() Offerte(_diensten, h.Nummer)
            Case Else : Return Nothing
        End Select
    End Function

#Region "Knopvenster"

    ''' <summary>Zet <i>tekst</i> als melding (leeg = geen).</summary>
    Private Sub Melding(tekst As String)
        ' Empty text hides the message card as well as clearing it.
        Me.FindControl(Of TextBlock)("TxtMelding").Text = tekst
        Me.FindControl(Of Border)("KaartMelding").IsVisible = tekst <> ""
    End Sub

    ''' <summary>Toont de btw-balk met het aantal lijnen waarvan het btw-type of -tarief afwijkt van dat van de klant.</summary>
    Private Sub ToonBtwBalk(c As BtwControle)
        Dim kaart = Me.FindControl(Of Border)("KaartBtw")
        ' A missing check counts as zero deviations. The early return below keeps c from being
        ' dereferenced when it is Nothing.
        Dim aantal = If(c Is Nothing, 0, c.Afwijkingen.Count)
        kaart.IsVisible = aantal > 0
        If aantal = 0 Then Return
        ' Counts deviations flagged as recommended. With 3 deviations of which 1 is flagged, the
        ' text reads "3 lijnen hebben … , waarvan 1 zeker fout."; with none flagged it ends in ",
        ' misschien bewust.".
        Dim nazicht = c.Afwijkingen.Where(Function(a) a.Aanbevolen).Count()
        Me.FindControl(Of TextBlock)("TxtBtwNazicht").Text =
            VertaalFuncties.VtF(
            $"{aantal} {VertaalFuncties.Vt(If(aantal = 1, "lijn heeft", "lijnen hebben"))} een ander btw-type of -tarief dan de klant (‘{VertaalFuncties.Vt(c.Kop)}’)") &
            If(nazicht > 0, VertaalFuncties.VtF($", waarvan {nazicht} zeker fout."), VertaalFuncties.Vt(", misschien bewust."))
    End Sub

#End Region

#Region "Opeenvolgende documenten"

    ''' <summary>Koppelt het bladeren tussen de documenten.</summary>
    Private Sub KoppelBladeren()
        ' Each callback is a lambda over the fields, so it sees _bon and _bron as they are at call
        ' time. Sleutel is empty for an unsaved document (empty number) or when services are
        ' missing. Openen navigates to the same document kind through _diensten.GaMetTerug,
        ' keeping _terugNaar as the return target.
        _bladeren = New Documentbladeren With {
                .Naam = Function() If(_bron?.Naam, "document"),
                .Schermen = AddressOf Bladerschermen,
                .TerugNaar = Function() _terugNaar,
                .Sleutel = Function() If(_bon Is Nothing OrElse _bon.Nummer = "" OrElse _diensten Is Nothing, "",
                       Lijstsleutel(_bon.Nummer)),
                .OpNummer = Async Function(vooruit As Boolean)
                                Return Await OpVolgendNummer(vooruit)
                            End Function,
                .Openen = Sub(nr) _diensten.GaMetTerug(Function() ZelfdeSoort(nr), _terugNaar),
                .MagWeggaan = AddressOf MagWeggaanAsync,
                .Melding = AddressOf Melding}
        ' Binds the previous and next buttons. The number button gets its own handler because
        ' choosing a number is outside Documentbladeren.
        _bladeren.Koppel(Me.FindControl(Of Button)("BtnVorige"), Me.FindControl(Of Button)("BtnVolgende"))
        AddHandler Me.FindControl(Of Button)("BtnNummer").Click, Async Sub(s, e) Await NummerKiezenAsync()
    End Sub

    ''' <summary>De nummerreeks van dit document.</summary>
    Private Function MijnReeks() As Nummerreeks
        ' The FactuurBron check splits invoices from credit notes. For any source type not listed,
        ' the enum's default value is returned.
        If TypeOf _bron Is FactuurBron Then
            Return If(DirectCast(_bron, FactuurBron).SoortFactuur = FactuurSoort.Crediteren, Nummerreeks.Creditfacturen, Nummerreeks.Facturen)
        ElseIf TypeOf _bron Is WerkbonBron Then
            Return Nummerreeks.Werkbonnen
        ElseIf TypeOf _bron Is OfferteBron Then
            Return Nummerreeks.Offertes
        ElseIf TypeOf _bron Is OrderbevestigingBron Then
            ' An order confirmation source also serves work preparations; the two are told apart
            ' only by the source name.
            Return If(_bron.Naam = "werkvoorbereiding", Nummerreeks.Werkvoorbereidingen, Nummerreeks.Orderbevestigingen)
        End If
        Return Nothing
    End Function

    ''' <summary>De schermen met de lijst van documenten van deze reeks.</summary>
    Private Function Bladerschermen() As String()
        Select Case MijnReeks()
            ' Invoices and credit notes share one list screen. Any unmatched series falls back to
            ' the delivery note screen.
            Case Nummerreeks.Facturen, Nummerreeks.Creditfacturen : Return {"Facturen"}
            Case Nummerreeks.Werkbonnen : Return {"Werkbonnen"}
            Case Nummerreeks.Offertes : Return {"Verkoopoffertes"}
            Case Nummerreeks.Orderbevestigingen : Return {"Orderbevestigingen"}
            Case Nummerreeks.Werkvoorbereidingen : Return {"Werkvoorbereidingen"}
            Case Else : Return {"Leveringsbonnen"}
        End Select
    End Function

    ''' <summary>De lijstsleutel: bij een factuur zowel nummer als soort.</summary>
    Private Function Lijstsleutel(nummer As String) As String
        Select Case MijnReeks()
            ' Invoice keys add the numeric invoice kind, so an invoice and a credit note with the
            ' same number stay distinct. Number "105" becomes "105|" followed by the integer of
            ' SoortFactuur.
            Case Nummerreeks.Facturen, Nummerreeks.Creditfacturen : Return $"{nummer}|{CInt(CType(_bron, FactuurBron).SoortFactuur)}"
            Case Else : Return nummer
        End Select
    End Function

    ''' <summary>Het venster van een document van dezelfde soort met <i>nummer</i>.</summary>
    Private Function ZelfdeSoort(nummer As String) As VerkoopdocumentView
        Select Case MijnReeks()
            ' Reuses the current invoice kind, so browsing from a credit note opens credit notes.
            Case Nummerreeks.Facturen, Nummerreeks.Creditfacturen : Return Factuur(_diensten, nummer, CType(_bron, FactuurBron).SoortFactuur)
            Case Nummerreeks.Werkbonnen : Return Werkbon(_diensten, nummer)
            Case Nummerreeks.Offertes : Return Offerte(_diensten, nummer)
            Case Nummerreeks.Orderbevestigingen : Return Orderbevestiging(_diensten, nummer)
            Case Nummerreeks.Werkvoorbereidingen : Return Werkvoorbereiding(_diensten, nummer)
            ' Like Bladerschermen, any series not listed opens a delivery note.
            Case Else : Return Leveringsbon(_diensten, nummer)
        End Select
    End Function

    ''' <summary>Werkt de nummerknop en de bladerknoppen bij.</summary>
    Private Function WerkBladerenBijAsync() As Task
        ' The number button is updated synchronously, before the browse buttons' asynchronous
        ' update starts.
        ToonNummerknop()
        Return _bladeren.WerkBijAsync()
    End Function

    ''' <summary>Gaat naar het vorige of volgende document.</summary>
    Private Function BladerAsync(vooruit As Boolean) As Task
        Return _bladeren.BladerAsync(vooruit)
    End Function

    ''' <summary>Het vorige of volgende nummer in de reeks van dit document, als (sleutel, tekst); "" als er geen is.</summary>
    Private Async Function OpVolgendNummer(vooruit As Boolean) As Task(Of (String, String))
        ' With no document, the current number passed is Nothing, and BuurAsync alone decides
        ' which neighbour to return. The plain number is used as both key and text, without the
        ' invoice kind that Lijstsleutel adds.
        Dim nummer = Await PrivoNix.Data.Documenten.Documentnummers.BuurAsync(_diensten.Database, MijnReeks(), _bon?.Nummer, vooruit)
        Return (nummer, nummer)
    End Function

    ''' <summary>Of de gebruiker het nummer mag kiezen: bij facturen en creditnota's enkel een administrator.</summary>
    Private Function MagNummerKiezen() As Boolean
        Select Case MijnReeks()
            ' The null-conditional guards missing services; without a user, choosing an invoice or
            ' credit note number is refused.
            Case Nummerreeks.Facturen, Nummerreeks.Creditfacturen : Return _diensten?.Gebruiker IsNot Nothing AndAlso _diensten.Gebruiker.IsAdministrator
            Case Else : Return True
        End Select
    End Function

    Private Sub ToonNummerknop()
        Dim knop = Me.FindControl(Of Button)("BtnNummer")
        If knop Is Nothing Then Exit Sub
        ' The button only appears for a document that has no number yet, can be saved, and whose
        ' series allows choosing.
        Dim kiesbaar = _bon IsNot Nothing AndAlso _bon.Nummer = "" AndAlso _magBewaren AndAlso MagNummerKiezen()
        knop.IsVisible = kiesbaar
        If kiesbaar Then
            Dim doorlopend = MijnReeks() = Nummerreeks.Facturen OrElse MijnReeks() = Nummerreeks.Creditfacturen
            ' Once a number is chosen, the label shows it with a pencil so it can be changed again
            ' before the first save.
            knop.Content = If(_bon.GekozenNummer <> "", VertaalFuncties.VtF($"Nummer {_bon.GekozenNummer} ✎"), "Ander nummer kiezen…")
            ToolTip.SetTip(knop, VertaalFuncties.Vt("Dit document een ander nummer geven dan het volgende (zoals Acties › Nummering in TALTENIX).") &
                If(doorlopend, VertaalFuncties.Vt(" Bij facturen en creditnota's enkel hoger dan het laatste nummer, bv. om een nieuwe reeks te beginnen."), ""))
            ' TxtOnder is only overwritten when a number has been chosen; otherwise its text is
            ' left as it is.
            If _bon.GekozenNummer <> "" _
                Then Me.FindControl(Of TextBlock)("TxtOnder").Text = VertaalFuncties.VtF($"Krijgt nummer {_bon.GekozenNummer} bij het eerste bewaren.")
        End If
    End Sub

#End Region

#Region "Kopie"

    ''' <summary>De kopie die op dit document wordt toegepast.</summary>
    Public Property VoorKopie() As Kopie
        Get
            Return _VoorKopie
        End Get
        Set(value As Kopie)
            _VoorKopie = value
        End Set
    End Property

    ''' <summary>
    ''' Parameterless overload that forwards Nothing to the overload taking an argument.
    ''' </summary>
    Private Function KopieerNaarNieuwAsync() As Task
        Return KopieerNaarNieuwAsync(Nothing)
    End Function

    ''' <summary>Neemt de velden en lijnen van de kopie over in dit (nog niet bewaarde) document.</summary>
    Private Sub PasKopieToe()
        ' The property is cleared before the checks, so the copy is used up even when there is no
        ' document to apply it to.
        Dim kopie = VoorKopie : VoorKopie = Nothing
        If kopie Is Nothing OrElse _bon Is Nothing Then Exit Sub
        If kopie.Referentie <> "" Then Velden.Zet(Me, "TxtReferentie", kopie.Referentie)
        If kopie.Opmerking1 <> "" Then Velden.Zet(Me, "TxtOpmerking1", kopie.Opmerking1)
        If kopie.Opmerking2 <> "" Then Velden.Zet(Me, "TxtOpmerking2", kopie.Opmerking2)
        ' Copied lines are appended after the existing ones, each paired with an empty string, and
        ' only with edit rights. Header fields are copied even without them.
        If kopie.Lijnen.Count > 0 AndAlso MagLijn(Toegang.Bewerken) Then _
            ZetNieuweLijnen(kopie.Lijnen.Select(Function(l) (l, "")).ToList(), _lijnen.Count)
        ' Marks the document as changed so the copy must be saved explicitly.
        Gewijzigd()
        Melding(VertaalFuncties.VtF($"Kopie van {kopie.Van}, nog niet bewaard. Kijk de prijzen en de datum na en bewaar (Ctrl+S)."))
    End Sub

    ''' <summary>De rijen voor de margecontrole: de lijnen met een aantal, met de klantkorting verrekend.</summary>
    Private Function MargeRijen() As List(Of Margecontrole.Rij)
        ' A 10 % customer discount gives factor 0.9, so a unit price of 50 becomes Verkoop 45.
        ' Without a document the discount is 0 and the factor 1. Text lines and lines with
        ' quantity 0 are left out.
        Dim kortingsfactor = 1 - If(_bon?.KlantkortingPct, 0) / 100
        Return _lijnen.Select(Function(r) r.Lijn).
            Where(Function(l) Not l.IsTekstlijn AndAlso l.Aantal <> 0).
            Select(Function(l) New Margecontrole.Rij With {.Code = l.Artikelcode, .Omschrijving = l.Omschrijving, .Aantal = l.Aantal,
                                                          .Kost = l.Kostprijs, .Verkoop = l.Eenheidsprijs * kortingsfactor}).ToList()
    End Function

#End Region

    Private Function MaakTaalknop() As Button
        ' Starts hidden; ToonTaal shows it once a document is present.
        Me._taalKnop = New Button With {.Margin = New Thickness(0, 0, 8, 0), .IsVisible = False}
        Me._taalKnop.Classes.Add("FilterLabel")
        ' The button is returned through the function name and also kept in the field so ToonTaal
        ' can update it later.
        MaakTaalknop = Me._taalKnop
    End Function

    ''' <summary>
    ''' Toont de taal van het document op de taalknop; als het document bewerkbaar is,
    ''' kan via het menu van de knop een andere taal gekozen worden.
    ''' </summary>
    Private Sub ToonTaal()
        If _taalKnop Is Nothing Then Exit Sub
        ' Without a document the button is hidden and no menu is built.
        If _bon Is Nothing Then _taalKnop.IsVisible = False : Exit Sub
        _taalKnop.IsVisible = True
        ' The arrow hints at a menu only when the document can be saved.
        _taalKnop.Content = VertaalFuncties.VtF($"Taal: {VertaalFuncties.Vt(Documenttaal.Naam(_bon.Taal), "taal")}") & If(_magBewaren, "  ▾", "")
        ToolTip.SetTip(_taalKnop, VertaalFuncties.Vt("De taal van dit document: nieuwe artikels krijgen hun omschrijving in deze taal, en de afdruk (vaste teksten, btw-vermeldingen) en de e-mail zijn in deze taal. Een nieuw document krijgt de taal van de klant.") &
                       If(_magBewaren, VertaalFuncties.Vt(" Klik om een andere taal te kiezen."), ""))
        ' A read-only document drops any earlier flyout, so clicking the button does nothing.
        If Not _magBewaren Then _taalKnop.Flyout = Nothing : Exit Sub
        Dim menu As MenuFlyout = New MenuFlyout With {.Placement = PlacementMode.BottomEdgeAlignedLeft}
        For Each k In Documenttaal.Talen()
            ' A fresh local per iteration, so each menu item's handler captures its own language.
            Dim taal = k.Waarde
            ' The current language is found by comparing against Documenttaal.OfNederlands of the
            ' document language, and gets a check mark; the others are padded to line up.
            Dim i As New MenuItem With {.Header = If(taal = Documenttaal.OfNederlands(_bon.Taal), "✓  ", "     ") & VertaalFuncties.Vt(k.Tekst)}
            AddHandler i.Click, Async Sub(s, ev) Await KiesTaalAsync(taal)
            menu.Items.Add(i)
        Next
        _taalKnop.Flyout = menu
    End Sub

    ''' <summary>Verwerkt de sneltoetsen van het document.</summary>
    Private Sub DocumentToets(e As KeyEventArgs)
        If _bon Is Nothing Then Exit Sub
        ' Ctrl+PageDown browses forward and Ctrl+PageUp back. The task is not awaited, so the key
        ' event returns at once.
        If VensterToetsen.IsKeyWithModifiers(e, Key.PageUp, KeyModifiers.Control) OrElse VensterToetsen.IsKeyWithModifiers(e, Key.PageDown, KeyModifiers.Control) Then _
            e.Handled = True : BladerAsync(e.Key = Key.PageDown) : Exit Sub
        If VensterToetsen.IsKeyWithModifiers(e, Key.T, KeyModifiers.Control) Then
            If MagLijn(Toegang.Bewerken) Then e.Handled = True : TekstlijnToevoegen()
        ElseIf VensterToetsen.IsKeyWithModifiers(e, Key.U, KeyModifiers.Control) Then
            Dim extraKnop = Me.FindControl(Of Button)("BtnLijnExtra")
            ' Ctrl+U only fires when the extra button is visible and enabled, so the shortcut
            ' obeys the same conditions as a click.
            If extraKnop IsNot Nothing AndAlso extraKnop.IsVisible AndAlso extraKnop.IsEffectivelyEnabled AndAlso MagLijn(Toegang.Bewerken) _
                Then e.Handled = True : extraKnop.RaiseEvent(New RoutedEventArgs(Button.ClickEvent))
        ElseIf VensterToetsen.IsKeyWithModifiers(e, Key.B, KeyModifiers.Control) Then
            If MagLijn(Toegang.Bewerken) Then e.Handled = True : BibliotheekAsync()
        ElseIf VensterToetsen.IsKeyWithModifiers(e, Key.L, KeyModifiers.Control) Then
            If MagLijn(Toegang.Bewerken) Then e.Handled = True : Me.FindControl(Of ZoekVak)("ArtikelZoeker").Focus2()
        ElseIf VensterToetsen.IsKeyWithModifiers(e, Key.E, KeyModifiers.Control) Then
            Dim versturenKnop = Me.FindControl(Of Button)("BtnVersturen")
            If versturenKnop IsNot Nothing AndAlso versturenKnop.IsVisible AndAlso versturenKnop.IsEffectivelyEnabled _
                Then e.Handled = True : versturenKnop.RaiseEvent(New RoutedEventArgs(Button.ClickEvent))
        ElseIf VensterToetsen.IsKeyWithModifiers(e, Key.Enter, KeyModifiers.Control) AndAlso InDeLijnen(e) Then
            e.Handled = True : OpenLijnAsync(TryCast(Me.FindControl(Of DataGrid)("GridLijnen")?.SelectedItem, LijnRij))
        ElseIf Not VensterToetsen.InTekstvak(e) Then
            ' Enkele toetsen enkel buiten een tekstvak.
            If VensterToetsen.IsKeyWithModifiers(e, Key.D, KeyModifiers.Control) Then
                e.Handled = True : DupliceerGekozen()
            ElseIf VensterToetsen.IsKeyWithModifiers(e, Key.I, KeyModifiers.Control) Then
                e.Handled = True : InvoegenBovenGekozen()
            ElseIf e.Key = Key.Delete AndAlso e.KeyModifiers = KeyModifiers.None AndAlso InDeLijnen(e) Then
                e.Handled = True : VerwijderGekozenAsync()
            ElseIf VensterToetsen.IsKeyWithModifiers(e, Key.C, KeyModifiers.Control) AndAlso InDeLijnen(e) Then
                e.Handled = True : KopieerGekozenAsync()
            ElseIf VensterToetsen.IsKeyWithModifiers(e, Key.V, KeyModifiers.Control) AndAlso Lijnklembord.Aantal > 0 Then
                e.Handled = True : PlakLijnen()
            ElseIf VensterToetsen.IsKeyWithModifiers(e, Key.Z, KeyModifiers.Control) Then
                ' Undo and redo share Herstel with the two lists swapped: undo takes from
                ' _ongedaan and feeds _opnieuw, redo the reverse.
                e.Handled = True : Herstel(_ongedaan, _opnieuw, "Ongedaan gemaakt")
            ElseIf VensterToetsen.IsKeyWithModifiers(e, Key.Y, KeyModifiers.Control) OrElse VensterToetsen.IsKeyWithModifiers(e, Key.Z, KeyModifiers.Control Or KeyModifiers.Shift) Then
                e.Handled = True : Herstel(_opnieuw, _ongedaan, "Opnieuw gedaan")
            End If
        End If
    End Sub

#Region "Bewerkingsgeheugen"

    ''' <summary>De toestand van de lijnen op dit ogenblik, als JSON.</summary>
    Private Function Stand() As String
        ' Only the line objects are serialized, so comparing two snapshots as strings tells
        ' whether the lines changed.
        Return JsonSerializer.Serialize(_lijnen.Select(Function(r) r.Lijn).ToList())
    End Function

    ''' <summary>Maakt het bewerkingsgeheugen leeg en neemt de huidige stand als vertrekpunt.</summary>
    Private Sub BeginStappen()
        _ongedaan.Clear() : _opnieuw.Clear()
        ' A new document gives a fresh starting snapshot; no document gives Nothing, which
        ' disables recording.
        _huidigeStand = If(_bon Is Nothing, Nothing, Stand())
        ZetNietBewaardTekst()
        WerkStapknoppenBij()
    End Sub

    ''' <summary>Legt een wijziging van de lijnen vast als een stap die ongedaan gemaakt kan worden.</summary>
    Private Sub LegStapVast()
        ' Skips recording while restoring, while loading, before BeginStappen has set a starting
        ' point, or without a document.
        If _herstellen OrElse _vullen OrElse _huidigeStand Is Nothing OrElse _bon Is Nothing Then Exit Sub
        Dim nu = Stand()
        ' An unchanged snapshot, such as after leaving a cell without editing it, records no step.
        If nu = _huidigeStand Then Exit Sub
        _ongedaan.Add(_huidigeStand)
        ' The list is capped at MaxStappen: adding a 41st snapshot drops the oldest one at index
        ' 0.
        If _ongedaan.Count > MaxStappen Then _ongedaan.RemoveAt(0)
        ' A new edit starts a new branch, so earlier redo snapshots no longer apply and are
        ' discarded.
        _opnieuw.Clear()
        _huidigeStand = nu
        ZetNietBewaardTekst()
        WerkStapknoppenBij()
    End Sub

#End Region

End Class
