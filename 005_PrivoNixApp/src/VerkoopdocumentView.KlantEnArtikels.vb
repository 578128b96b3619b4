' Builds the customer and article part of a sales document view: going back to customer search,
' the status badge with tick boxes that write flags onto the document, the price-determination
' flyout, and the two search boxes that feed articles and text lines into the line grid. Search
' results use the shared Regel row layout. Chosen articles and text become DocumentLijn objects
' wrapped in LijnRij, which then pass through VoegRijToe and NaToevoegen. Edits mark the view as
' changed through Gewijzigd, while _magBewaren decides whether ticks and price options can be
' changed at all. Focus and editing steps are posted to the UI dispatcher so they run once the
' controls are in the visual tree.
Imports System.Threading
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Threading
Imports Avalonia.VisualTree
Imports PrivoNix.Aanmelding
Imports PrivoNix.Documenten
Imports PrivoNix.Relaties

Partial Public Class VerkoopdocumentView
    Inherits UserControl
    Implements IHerkenbaar

    ''' <summary>
    ''' Swaps the chosen-customer grid and address panel for an emptied, visible customer search
    ''' box, then moves focus into it.
    ''' </summary>
    Private Sub KiesKlant()
        Me.FindControl(Of Grid)("KlantGekozen").IsVisible = False
        Me.FindControl(Of StackPanel)("PanelAdres").IsVisible = False
        Dim zoeker = Me.FindControl(Of ZoekVak)("KlantZoeker")
        zoeker.IsVisible = True
        zoeker.Leeg()
        ' A control outside the visual tree cannot take focus, so a one-shot handler waits for
        ' attachment and removes itself first, so later re-attachments do not grab focus again.
        If zoeker.GetVisualRoot() Is Nothing Then
            ' Declared as Nothing first so the lambda can refer to its own variable when it
            ' unsubscribes.
            Dim bijAanhechten As EventHandler(Of Avalonia.VisualTreeAttachmentEventArgs) = Nothing
            bijAanhechten = Sub(s, e)
                       RemoveHandler zoeker.AttachedToVisualTree, bijAanhechten
                       zoeker.Focus2()
                   End Sub
            AddHandler zoeker.AttachedToVisualTree, bijAanhechten
        Else
            ' Already attached: posting at Background priority lets the pending visibility changes
            ' and layout settle before focus is set.
            Dispatcher.UIThread.Post(Sub() zoeker.Focus2(), DispatcherPriority.Background)
        End If
        ' Not awaited, so the project button update can still be running after KiesKlant returns.
        ToonProjectknopAsync()
    End Sub

    ''' <summary>
    ''' Returns a wrap panel holding the status badge and one tick box per document flag; documents
    ''' that are not a Factuur only get the active tick.
    ''' </summary>
    Private Function ToestandMetVinkjes(ByVal b As Verkoopdocument) As Control
        Dim badge = Kaart.Badge(_bron.Toestand(b))
        Dim vinkjes As New WrapPanel() With {.Orientation = Orientation.Horizontal, .ItemSpacing = 6, .LineSpacing = 4, .VerticalAlignment = Avalonia.Layout.VerticalAlignment.Center}
        vinkjes.Children.Add(badge)
        ' Read once, so every tick box built here keeps the permission that held when the panel
        ' was made.
        Dim magBewaren = _magBewaren
        ' Each tick box reads its state through lees and writes through zet, and it is enabled
        ' only when saving is allowed, it is not read-only and a setter exists.
        Dim voegVinkjeToe =
            Sub(sleutel As String, lees As Func(Of Boolean), zet As Action(Of Boolean), tekst As String, tip As String,
                alleenLezen As Boolean, vraag As Func(Of Boolean, Task(Of Boolean)))
                Dim vink As New CheckBox() With {.Content = tekst, .Tag = sleutel, .IsChecked = lees(),
                    .IsEnabled = magBewaren AndAlso Not alleenLezen AndAlso zet IsNot Nothing,
                    .VerticalAlignment = Avalonia.Layout.VerticalAlignment.Center}
                If alleenLezen Then vink.Classes.Add("AlleenLezen")
                ToolTip.SetTip(vink, tip)
                AddHandler vink.IsCheckedChanged,
                    Async Sub(s, ev)
                        Dim waarde As Boolean = vink.IsChecked.GetValueOrDefault()
                        ' Skips the change when there is no setter or the box already matches the
                        ' model, which is also the case when the code resets IsChecked below, so
                        ' that reset does not write again.
                        If zet Is Nothing OrElse waarde = lees() Then Return
                        If vraag IsNot Nothing Then
                            ' When the confirmation callback answers False, the box is put back to
                            ' the model value and nothing is written.
                            If Not Await vraag(waarde) Then vink.IsChecked = lees() : Return
                        End If
                        zet(waarde)
                        ' Each key is recorded once, so ticking and unticking the same box leaves
                        ' a single entry in GewijzigdeVinkjes.
                        If Not b.GewijzigdeVinkjes.Contains(sleutel) Then b.GewijzigdeVinkjes.Add(sleutel)
                        Gewijzigd()
                    End Sub
                vinkjes.Children.Add(vink)
            End Sub
        voegVinkjeToe("actief", Function() b.IsActief, Sub(v) b.IsActief = v, "Actief",
            "Actief (vinkje in TALTENIX). Passieve documenten staan niet meer in de lijsten (tenzij je ‘Ook passieve’ aanvinkt).", False, Nothing)
        Dim fac = TryCast(b, Factuur)
        If fac Is Nothing Then Return vinkjes
        ' A paid invoice shows no status badge; this is decided when the panel is built, not when
        ' the tick changes later.
        If fac.IsBetaald Then vinkjes.Children.Remove(badge)
        ' Changing paid goes through DoeBetaald, which can refuse before the flag is written.
        voegVinkjeToe("betaald", Function() fac.IsBetaald, Sub(v) fac.IsBetaald = v, "Betaald",
            "Betaald (vinkje in TALTENIX). Wordt ook gezet als de betalingen het totaal dekken.", False,
            AddressOf DoeBetaald)
        voegVinkjeToe("afgedrukt", Function() fac.IsAfgedrukt, Sub(v) fac.IsAfgedrukt = v, "Afgedrukt",
            "Afgedrukt (vinkje in TALTENIX). Wijzigen mag nog.", False, Nothing)
        voegVinkjeToe("verstuurd", Function() fac.IsVerstuurd, Sub(v) fac.IsVerstuurd = v, "Verstuurd",
            "Verstuurd per mail (vinkje in TALTENIX). Wijzigen mag nog.", False, Nothing)
        voegVinkjeToe("afgewerkt", Function() fac.IsAfgewerkt, Sub(v) fac.IsAfgewerkt = v, "Afgewerkt",
            "Afgewerkt (vinkje in TALTENIX).", False, Nothing)
        If fac.Soort = FactuurSoort.Verkoop Then
            ' The box is worded as "do not remind", so both reader and setter invert Aanmanen:
            ' ticking it sets Aanmanen to False.
            voegVinkjeToe("aanmanen", Function() Not fac.Aanmanen, Sub(v) fac.Aanmanen = Not v, "Niet aanmanen",
                "Aan: deze factuur komt nooit in de aanmaningen (in TALTENIX: ‘Aanmaning afdrukken’ uit).", False, Nothing)
        End If
        ' No setter and read-only True give a disabled box with the AlleenLezen class that only
        ' shows the state.
        voegVinkjeToe("peppol", Function() fac.IsNaarPeppol, Nothing, "Peppol",
            "Via Peppol verstuurd: niet meer te wijzigen; zo blijft ze ook te raadplegen en af te drukken.", True, Nothing)
        voegVinkjeToe("boekhouding", Function() fac.IsGeboekt, Nothing, "Boekhouding",
            "Doorgeboekt naar het boekhoudpakket (fl_booked_in_cubic): niet meer te wijzigen.", True, Nothing)
        Return vinkjes
    End Function

    ''' <summary>
    ''' Refreshes the prices button from the document's Prijsbepaling and, when saving is allowed,
    ''' builds a fresh flyout on every call.
    ''' </summary>
    Private Sub ToonPrijsbepaling()
        Dim knop = Me.FindControl(Of Button)("BtnPrijzen")
        ' Without a document the button is hidden and nothing else is set.
        If _bon Is Nothing Then knop.IsVisible = False : Return
        Dim bepaling = _bon.Prijsbepaling
        knop.IsVisible = True
        knop.Content = VtF($"Prijzen: {VerkoopTaal.PrijsbepalingTekst(bepaling)}") &
            If(bepaling.Bron <> "", $"  ({Vt(bepaling.Bron)})", "") &
            If(_magBewaren, "  ▾", "")
        ToolTip.SetTip(knop, Vt("Hoe de verkoopprijzen van artikels berekend worden, zoals de prijsbepaling in TALTENIX. ") &
            Vt("Standaard die van het project, anders die van de klant.") &
            If(_magBewaren, Vt(" Klik om te wijzigen of de lijnen te herrekenen."), ""))
        knop.IsEnabled = True
        ' Without save permission the summary still shows, and the flyout is cleared so one from
        ' an earlier call does not stay attached.
        If Not _magBewaren Then knop.Flyout = Nothing : Return
        Dim wijzen As (Label As String, Wijze As PrijsWijze)() = {
            ("Adviesprijs (bruto, zoals de leverancier ze aanraadt)", PrijsWijze.Adviesprijs),
            ("Verkoopprijs", PrijsWijze.Verkoopprijs),
            ("Kostprijs + marge", PrijsWijze.KostprijsMarge),
            ("Kostprijs + toeslag van de artikelgroep", PrijsWijze.KostprijsGroepstoeslag)}
        ' A new GUID gives each build its own radio group name, so these radios never join a group
        ' left over from an earlier flyout.
        Dim groep = "prijswijze-" & Guid.NewGuid().ToString("N")
        Dim radios = wijzen.Select(Function(w) New RadioButton() With {
            .Content = w.Label, .GroupName = groep, .Tag = w.Wijze, .IsChecked = (w.Wijze = bepaling.Wijze)}).ToList()
        ' Yields the Tag of the checked radio, or the enum's default value when none is checked.
        Dim gekozenWijze = Function() radios.Where(Function(r) r.IsChecked.GetValueOrDefault()).Select(Function(r) CType(r.Tag, PrijsWijze)).FirstOrDefault()
        Dim prijstype = New ComboBox() With {.ItemsSource = New String() {
            "Adviesprijs (bruto)", "Verkoopprijs 1", "Verkoopprijs 2", "Verkoopprijs 3"},
            .MinWidth = 200, .SelectedIndex = Math.Max(0, Math.Min(3, bepaling.Prijstype - 1))}
        Dim groepje = New ComboBox() With {.ItemsSource = New String() {
            "geen korting", "kortingsgroep 1", "kortingsgroep 2", "kortingsgroep 3", "kortingsgroep 4", "kortingsgroep 5"},
            .MinWidth = 200, .SelectedIndex = Math.Max(0, Math.Min(5, bepaling.Kortingsgroep))}
        Dim factor = New TextBox() With {.Text = bepaling.FactorMateriaal.ToString("0.##", Globalization.CultureInfo.CurrentCulture),
            .Width = 80, .HorizontalContentAlignment = Avalonia.Layout.HorizontalAlignment.Right}
        ' The combo boxes only apply to the selling-price option (radio 1) and the percentage only
        ' to cost plus margin (radio 2); this depends on the order of the wijzen array.
        Dim toonKeuze = Sub()
                            prijstype.IsEnabled = radios(1).IsChecked.GetValueOrDefault()
                            groepje.IsEnabled = radios(1).IsChecked.GetValueOrDefault()
                            factor.IsEnabled = radios(2).IsChecked.GetValueOrDefault()
                        End Sub
        For Each rb In radios
            AddHandler rb.IsCheckedChanged, Sub(s, e) toonKeuze()
        Next
        ' Run once so the enabled state matches the radio that starts checked.
        toonKeuze()
        Dim inhoud = New StackPanel() With {.Spacing = 8, .Margin = New Avalonia.Thickness(6), .Width = 420}
        inhoud.Children.Add(Kaart.CreateTextBlock("Prijsbepaling van dit document", New String() {"SectionTitle"}))
        inhoud.Children.Add(radios(0))
        inhoud.Children.Add(radios(1))
        Dim rij1 = New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 8, .Margin = New Avalonia.Thickness(26, 0, 0, 0)}
        rij1.Children.Add(prijstype) : rij1.Children.Add(groepje)
        inhoud.Children.Add(rij1)
        inhoud.Children.Add(radios(2))
        Dim rij2 = New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 6, .Margin = New Avalonia.Thickness(26, 0, 0, 0)}
        rij2.Children.Add(factor)
        rij2.Children.Add(New TextBlock() With {.Text = "% op de kostprijs", .VerticalAlignment = Avalonia.Layout.VerticalAlignment.Center})
        inhoud.Children.Add(rij2)
        inhoud.Children.Add(radios(3))
        Dim toelichting = Kaart.CreateTextBlock("Nieuwe lijnen krijgen meteen deze prijs. " &
            "Bestaande lijnen pas als je herrekent; gefactureerde lijnen blijven zoals ze zijn.", New String() {"Muted"})
        toelichting.TextWrapping = Avalonia.Media.TextWrapping.Wrap
        inhoud.Children.Add(toelichting)
        If Not String.IsNullOrWhiteSpace(bepaling.Afspraak) Then
            Dim afspraak = Kaart.CreateTextBlock(VtF($"Deze klant heeft prijsafspraak {bepaling.Afspraak}: artikels die erin staan, krijgen de afgesproken prijs, enkel bij Verkoopprijs (zoals in TALTENIX)."), New String() {"Muted"})
            afspraak.TextWrapping = Avalonia.Media.TextWrapping.Wrap
            inhoud.Children.Add(afspraak)
        End If
        Dim toepassen = New Button() With {.Content = "Toepassen en lijnen herrekenen"}
        toepassen.Classes.Add("Primary")
        Dim alleenNieuwe = New Button() With {.Content = "Enkel voor nieuwe lijnen"}
        alleenNieuwe.Classes.Add("Secondary")
        Dim knoppen = New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        knoppen.Children.Add(toepassen) : knoppen.Children.Add(alleenNieuwe)
        inhoud.Children.Add(knoppen)
        Dim vouwer As New Flyout With {.Content = inhoud, .Placement = PlacementMode.BottomEdgeAlignedLeft}
        knop.Flyout = vouwer
        ' Builds a new Prijsbepaling with only these four fields set: 1 is added back to the
        ' price-type index, and an unreadable percentage becomes 100.
        Dim leesKeuze = Function() As Prijsbepaling
                        Return New Prijsbepaling() With {.Wijze = gekozenWijze(),
                            .Prijstype = prijstype.SelectedIndex + 1, .Kortingsgroep = groepje.SelectedIndex, .FactorMateriaal = ZetGetal(factor.Text, 100)}
                    End Function
        AddHandler toepassen.Click, Sub(s, e)
                                        Dim nieuw = leesKeuze()
                                        ' NaPrijsverandering stores the choice, marks the view
                                        ' changed, refreshes this button and recalculates the
                                        ' lines.
                                        NaPrijsverandering(nieuw)
                                        vouwer.Hide()
                                    End Sub
        ' Unlike the apply button, this path neither calls Gewijzigd nor recalculates existing
        ' lines.
        AddHandler alleenNieuwe.Click, Sub(s, e)
                                           Dim nieuw = leesKeuze()
                                           ' Enkel voor nieuwe lijnen: de bon krijgt de keuze, enkel nieuwe lijnen de prijs.
                                           _bon.Prijsbepaling = nieuw : ToonPrijsbepaling()
                                           vouwer.Hide()
                                       End Sub
    End Sub

    ''' <summary>
    ''' Wires both search boxes: their search functions, how a result is shown and what a choice or
    ''' a bare Enter does.
    ''' </summary>
    Private Sub ZetZoekers()
        Dim klantZoeker = Me.FindControl(Of ZoekVak)("KlantZoeker")
        klantZoeker.Watermark = "Zoek de klant: naam, klantnummer, gemeente, btw-nummer…"
        ' The customer box only has a fast search, and the cancellation token is passed on
        ' unchanged.
        klantZoeker.Snel = Async Function(t As String, annuleer As CancellationToken) As Task(Of IList)
                               Return Await ZoekRelatieNummer(t, annuleer)
                           End Function
        klantZoeker.Weergave = Function(o)
                                   Dim k = CType(o, RelatieKort)
                                   ' The number gets a separator only when present, for example
                                   ' "1042  ·  Gent", otherwise only the town shows; empty
                                   ' right-hand texts keep Regel to one column.
                                   Return Regel(k.Naam, If(k.Nummer <> "", k.Nummer & "  ·  ", "") & k.Gemeente, "", "")
                               End Function
        AddHandler klantZoeker.Gekozen, Async Sub(o) Await KlantGekozenAsync(o)
        Dim artikelZoeker = Me.FindControl(Of ZoekVak)("ArtikelZoeker")
        artikelZoeker.Watermark = "Artikel: code of omschrijving (leeg = wat deze klant vaak krijgt)  ·  Enter zonder keuze = tekstlijn"
        artikelZoeker.Snel = Async Function(t As String, annuleer As CancellationToken) As Task(Of IList)
                                 Return Await ZoekArtikelenSnelAsync(t, annuleer)
                             End Function
        ' Besides the fast search, the article box has a slower search in descriptions.
        artikelZoeker.Traag = Async Function(t As String, annuleer As CancellationToken) As Task(Of IList)
                                  Return Await ZoekArtikelenInOmschrijvingAsync(t, annuleer)
                              End Function
        artikelZoeker.Weergave = Function(o)
                                     Dim a = CType(o, Artikel)
                                     ' The usage count is added only when positive, and the price
                                     ' gets " / unit" only when the article has a unit.
                                     Return Regel(a.Omschrijving, a.Artikelcode &
                                                  If(a.KeerGebruikt > 0, VtF($"  ·  {a.KeerGebruikt}× het laatste jaar"), ""),
                                         Fmt.Prijs(a.Prijs) & If(a.Eenheid <> "", " / " & a.Eenheid, ""),
                                         VerkoopTaal.PrijsbronTekst(a.Prijsbron))
                                 End Function
        AddHandler artikelZoeker.Gekozen, Sub(o) VoegArtikelToe(CType(o, Artikel))
        ' Enter without a chosen result turns the typed text into a text line.
        AddHandler artikelZoeker.EnterZonderKeuze, Sub(t) VoegTekstToe(t)
        ' De bibliotheek met catalogi: de lijnen kiezen per leverancier én groep.
        Dim bibliotheek = New Button() With {.Content = Iconen.Maak("boek", 16, ""), .Padding = New Avalonia.Thickness(8, 2),
            .Margin = New Avalonia.Thickness(0, 0, 2, 0), .Background = Avalonia.Media.Brushes.Transparent,
            .BorderThickness = New Avalonia.Thickness(0), .VerticalAlignment = Avalonia.Layout.VerticalAlignment.Center}
        ToolTip.SetTip(bibliotheek, "Bibliotheek: kies uit de catalogi (per leverancier) en hun groepen (Ctrl+B)")
        AddHandler bibliotheek.Click, Async Sub(s, e) Await BibliotheekAsync()
        ' The catalogue button is placed inside the right side of the article search box.
        artikelZoeker.RechtsInVak = bibliotheek
    End Sub

    ''' <summary>
    ''' Builds a two-line result row with title and subtitle on the left; the right column is added
    ''' only when either right-hand text is non-empty.
    ''' </summary>
    Private Shared Function Regel(ByVal titel As String, ByVal onder As String, ByVal rechts As String, _
            ByVal rechtsOnder As String) As Control
        ' The left column takes the remaining width and the right one sizes to its content.
        Dim rij As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("*,Auto"), .Margin = New Avalonia.Thickness(4, 2), .MinWidth = 520}
        Dim links As New StackPanel()
        links.Children.Add(New TextBlock With {.Text = titel, .FontWeight = Avalonia.Media.FontWeight.SemiBold, .TextTrimming = Avalonia.Media.TextTrimming.CharacterEllipsis, .MaxWidth = 420})
        links.Children.Add(New TextBlock With {.Text = onder, .FontSize = 11, .Foreground = Thema.Borstel("#5F6773")})
        rij.Children.Add(links)
        If rechts <> "" OrElse rechtsOnder <> "" Then
            Dim rechterkant As New StackPanel() With {.HorizontalAlignment = Avalonia.Layout.HorizontalAlignment.Right, .Margin = New Avalonia.Thickness(16, 0, 0, 0)}
            rechterkant.Children.Add(New TextBlock With {.Text = rechts, .FontWeight = Avalonia.Media.FontWeight.SemiBold, .HorizontalAlignment = Avalonia.Layout.HorizontalAlignment.Right})
            rechterkant.Children.Add(New TextBlock With {.Text = rechtsOnder, .FontSize = 11, .Foreground = Thema.Borstel("#5F6773"), .HorizontalAlignment = Avalonia.Layout.HorizontalAlignment.Right})
            Grid.SetColumn(rechterkant, 1)
            rij.Children.Add(rechterkant)
        End If
        Return rij
    End Function

    ''' <summary>
    ''' Reads the quantity field; unreadable text or zero gives 1, so "" or "0" both yield 1.
    ''' </summary>
    Private Function GevraagdAantal() As Double
        Dim x As Double
        If Not LijnRij.LeesGetal(Velden.Lees(Me, "TxtAantal"), x) OrElse x = 0 Then Return 1
        Return x
    End Function

    ''' <summary>Het getal in de tekst, of <paramref name="standaard"/> als er geen leesbaar getal staat.</summary>
    Private Shared Function ZetGetal(tekst As String, standaard As Double) As Double
        Dim x As Double
        Return If(LijnRij.LeesGetal(tekst, x), x, standaard)
    End Function

    ''' <summary>
    ''' Betaald uitzetten op een factuur waarop al betaald is, vraagt eerst bevestiging (BadgeState
    ''' doet het werk).
    ''' </summary>
    Private Function DoeBetaald(nieuw As Boolean) As Task(Of Boolean)
        ' A new BadgeState gets the document as invoice (Nothing if it is not one) and this view,
        ' and its task result decides whether the tick change goes through.
        Return New BadgeState With {.FactuurDoc = TryCast(_bon, Factuur), .View = Me}.ToggleBetaaldAsync(nieuw)
    End Function

    ''' <summary>De bon krijgt de nieuwe prijsbepaling; daarna worden de lijnen herrekend.</summary>
    Private Async Sub NaPrijsverandering(nieuw As Prijsbepaling)
        ' The choice is stored and shown before the recalculation is awaited; as an Async Sub, its
        ' caller does not wait for the recalculation.
        _bon.Prijsbepaling = nieuw
        Gewijzigd()
        ToonPrijsbepaling()
        Await HerrekenLijnenAsync()
    End Sub

    ''' <summary>
    ''' Quantity comes from a non-zero aantal; otherwise, if the source prefers sales quantities and
    ''' the field is empty, from Verkoophoeveelheid (1 if not positive); otherwise from
    ''' GevraagdAantal. For example: empty field and Verkoophoeveelheid 6 give 6, and field "3"
    ''' gives 3. Price type and discount group are copied only in selling-price mode and are 0 in
    ''' all other modes.
    ''' </summary>
    Private Sub VoegArtikelToe(ByVal a As Artikel, Optional ByVal aantal As Double = 0)
        If _bon Is Nothing Then Return
        Dim lijn = New DocumentLijn() With {
            .ArtikelId = a.Id, .ArtikelType = 1, .Artikelcode = a.Artikelcode,
            .Omschrijving = a.Omschrijving, .Aantal = If(aantal <> 0, aantal, If(_bron.VerkoophoeveelheidGebruiken AndAlso _
                String.IsNullOrWhiteSpace(Velden.Lees(Me, "TxtAantal")), If(a.Verkoophoeveelheid > 0, a.Verkoophoeveelheid, 1), GevraagdAantal())),
            .Eenheid = a.Eenheid, .Eenheidsprijs = a.Prijs, .Catalogusprijs = a.Catalogusprijs, .Kostprijs = a.Kostprijs,
            .Bijdragen = a.Bijdragen, .BtwCode = a.BtwCode, .Standaardprijs = a.Standaardprijs, .Korting = a.Korting,
            .Prijstype = If(_bon.Prijsbepaling.Wijze = PrijsWijze.Verkoopprijs, _bon.Prijsbepaling.Prijstype, 0),
            .Kortingsgroep = If(_bon.Prijsbepaling.Wijze = PrijsWijze.Verkoopprijs, _bon.Prijsbepaling.Kortingsgroep, 0)}
        ' The article's price source goes onto the row so the grid can show where the price came
        ' from.
        VoegRijToe(New LijnRij(lijn) With {.Prijsbron = a.Prijsbron})
        NaToevoegen()
    End Sub

    Private Sub VoegTekstToe(ByVal tekst As String)
        ' Empty text adds nothing here, unlike TekstlijnToevoegen.
        If _bon Is Nothing OrElse tekst = "" Then Return
        ' Quantity 0 and price source "tekstlijn" mark the row as a text line.
        VoegRijToe(New LijnRij(New DocumentLijn() With {.Omschrijving = tekst, .Aantal = 0}) With {.Prijsbron = "tekstlijn"})
        NaToevoegen()
    End Sub

    Private Sub TekstlijnToevoegen()
        ' Besides a document, this needs create permission on lines.
        If _bon Is Nothing OrElse Not MagLijn(Toegang.Aanmaken) Then Return
        ' The search text may be Nothing, and If turns it into "" before trimming.
        Dim tekst = If(Me.FindControl(Of ZoekVak)("ArtikelZoeker").Tekst, "").Trim()
        Dim lijn = New LijnRij(New DocumentLijn() With {.Omschrijving = tekst, .Aantal = 0}) With {.Prijsbron = "tekstlijn"}
        VoegRijToe(lijn)
        NaToevoegen()
        ' Only an empty text line is opened straight into editing, so the description can be typed
        ' at once.
        If tekst = "" Then
            Dim grid = Me.FindControl(Of DataGrid)("GridLijnen")
            ' Editing starts at Background priority, so the grid has taken up the new row first.
            Dim bewerk As New EditOmschrijvingHandler With {.DataGrid = grid, .Lijn = lijn}
            Dispatcher.UIThread.Post(AddressOf bewerk.StartEditOmschrijving, DispatcherPriority.Background)
        End If
    End Sub

End Class
