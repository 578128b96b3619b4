' Builds the stock management screen: a search row (text, location, filter) feeds a debounced,
' cancellable search into a grid, and the grid's place, stock, min and max cells can be edited in
' place. An overview dashboard, extra tabs and permission-gated action buttons sit around the
' grid. Every change to the search inputs restarts a 250 ms timer whose tick runs ZoekAsync. Each
' action or cell save ends by calling ZoekAsync again and then prefixing its message to the
' counter line, because ZoekAsync overwrites that line. An inventory mode adds a Geteld column and
' books all typed counts in one call, and the location combo is offset by one from _locaties for
' its "Alle locaties" entry.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports Avalonia.VisualTree
Imports PrivoNix.Etiketten

''' <summary>
''' <i>Voorraadbeheer</i>: wat ligt waar, en wat moet gesignaleerd worden. Filteren op onder min./geen
''' voorraad, zoeken over alles en per locatie. Etiketten per lijn afdrukken.
''' </summary>
Public Class VoorraadView
    Inherits UserControl
    Implements ILijstScherm

    ''' <summary>
    ''' Row cap passed to the search; a result of this many rows or more is reported as truncated
    ''' rather than as a plain count.
    ''' </summary>
    Private Const Maximum As Integer = 500
    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Debounce timer: Herstart stops and restarts it on each keystroke or combo change, so a
    ''' search only runs 250 ms after the last change.
    ''' </summary>
    Private ReadOnly _pauze As New DispatcherTimer() With {.Interval = TimeSpan.FromMilliseconds(250)}
    ''' <summary>
    ''' Token source of the search in flight; ZoekAsync replaces it on each call and checks its own
    ''' copy after awaiting, so a superseded search never writes to the grid.
    ''' </summary>
    Private _bezig As System.Threading.CancellationTokenSource
    Private ReadOnly _zoek As New TextBox() With {.Watermark = "Zoek op artikelnummer, EAN, omschrijving, locatie, plaats of leverancier…", .MinHeight = 36, .FontSize = 14}
    Private ReadOnly _filter As New ComboBox() With {.MinWidth = 200, .VerticalAlignment = VerticalAlignment.Stretch, .Margin = New Thickness(10, 0, 0, 0)}
    Private ReadOnly _locatie As New ComboBox() With {.MinWidth = 180, .VerticalAlignment = VerticalAlignment.Stretch, .Margin = New Thickness(10, 0, 0, 0)}
    Private ReadOnly _aantal As New TextBlock() With {.Margin = New Thickness(0, 0, 0, 6)}
    Private ReadOnly _grid As New DataGrid() With {.AutoGenerateColumns = False, .SelectionMode = DataGridSelectionMode.Extended, .IsReadOnly = True}
    ''' <summary>
    ''' Tab control returned by the overview layout; index 1 is used throughout as the tab that
    ''' holds the list.
    ''' </summary>
    Private _tabs As TabControl
    ' De locaties in dezelfde volgorde als de combo (na "Alle locaties").
    Private _locaties As New List(Of Voorraad.Locatie)
    ''' <summary>
    ''' Kept so ToonBestelwagens can switch to the vehicles tab from outside.
    ''' </summary>
    Private _wagenTab As TabItem
    ''' <summary>
    ''' True when the user may edit (permission 55 or 54 with Wijzigen); decides the editable
    ''' columns, the context menu and the grid's read-only state outside inventory mode.
    ''' </summary>
    Private _magTypen As Boolean
    ''' <summary>
    ''' Set when a cell edit begins and cleared when an edit is saved or Enter is pressed, so the
    ''' first Enter commits the edit instead of opening the stock card.
    ''' </summary>
    Private _typt As Boolean
    ''' <summary>
    ''' The four columns that can be edited in place; InvoerBewarenAsync compares the edited column
    ''' against these references to know what to save.
    ''' </summary>
    Private _kolAantal, _kolPlaats, _kolMin, _kolMax As DataGridColumn
    ''' <summary>
    ''' Only created when the user may edit, so it can be Nothing; Open checks it for that reason.
    ''' </summary>
    Private _inventaris As ToggleButton
    Private _boekTellingen As Button
    ''' <summary>
    ''' Created on first use by Inventaris and then reused, so the same column instance can be
    ''' inserted and removed repeatedly.
    ''' </summary>
    Private _geteldKolom As DataGridTextColumn

    ''' <summary>
    ''' Builds the whole layout synchronously; the locations and the first search are loaded
    ''' afterwards through a dispatcher post at the end.
    ''' </summary>
    Public Sub New(diensten As Diensten)
        _diensten = diensten

        Dim onder = New StackPanel() With {.Spacing = 4}
        onder.Children.Add(Kaart.CreateTextBlock("Voorraad", {"PageTitle"}))
        Dim uitleg = Kaart.CreateTextBlock("Wat ligt waar, wat moet bijbesteld worden en wat beweegt niet meer. " &
                   "Klik in Plaats ✎ (verhuizen), Voorraad ✎ (correctie), Min ✎ of Max ✎ en typ; Enter bewaart. " &
                   "Rechtsklik voor meer. Dubbelklik elders of Enter opent de voorraadfiche.", {"PageSubtitle"})
        uitleg.TextWrapping = TextWrapping.Wrap
        onder.Children.Add(uitleg)
        ' De actie-knoppen rechts, voor wie mag wijzigen.
        Dim balk = New Grid() With {.Margin = New Thickness(0, 0, 0, 14), .ColumnDefinitions = New ColumnDefinitions("*,Auto")}
        balk.Children.Add(onder)
        Dim knoppen = New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 8, .VerticalAlignment = VerticalAlignment.Top}
        ' The editing buttons and the Actions menu exist only with edit rights under permission 55
        ' or 54; without them _inventaris and _boekTellingen stay Nothing.
        If _diensten.Mag(55, Aanmelding.Toegang.Wijzigen) OrElse _diensten.Mag(54, Aanmelding.Toegang.Wijzigen) Then
            Dim bijAf = New Button() With {.Content = "Bij / af…"}
            bijAf.Classes.Add("Secondary")
            ToolTip.SetTip(bijAf, "Voorraad bij of af op de gekozen lijn (zoals Wijzig voorraad in TALTENIX).")
            ' Bij/af and Verplaatsen go through ActieAsync, which needs a selected row and reloads
            ' the list only when the dialog returns a message.
            AddHandler bijAf.Click, Async Sub() Await ActieAsync(Function(r) VoorraadDialogen.BijAfAsync(Me, _diensten, r, False))
            Dim verplaats = New Button() With {.Content = "Verplaatsen…"}
            verplaats.Classes.Add("Secondary")
            ToolTip.SetTip(verplaats, "De gekozen lijn (of een deel) naar een andere locatie of plaats.")
            AddHandler verplaats.Click, Async Sub() Await ActieAsync(Function(r) VoorraadDialogen.VerplaatsAsync(Me, _diensten, r))
            _inventaris = New ToggleButton() With {.Content = "Inventaris"}
            ToolTip.SetTip(_inventaris, "Tellen: typ per lijn wat er ligt en boek alle tellingen in één keer. Tip: kies eerst de locatie.")
            ' Toggling only switches the Geteld column and the grid's editability; the counts
            ' themselves are booked by the separate Tellingen boeken button.
            AddHandler _inventaris.IsCheckedChanged, Sub() Inventaris(_inventaris.IsChecked.GetValueOrDefault())
            ' Hidden until inventory mode is switched on.
            _boekTellingen = New Button() With {.Content = "Tellingen boeken", .IsVisible = False}
            _boekTellingen.Classes.Add("Primary")
            AddHandler _boekTellingen.Click, Async Sub() Await BoekTellingenAsync()
            Dim naarProject = New Button() With {.Content = "Naar project…"}
            naarProject.Classes.Add("Secondary")
            ToolTip.SetTip(naarProject, "Materiaal van de voorraad (magazijn of bestelwagen) naar een project boeken, of retour.")
            ' GaMetTerug gets a factory and this view, so the new screen can return here.
            AddHandler naarProject.Click, Sub() _diensten.GaMetTerug(Function() New ProjectMateriaalView(_diensten, ""), Me)
            Dim scannen = New Button() With {.Content = "Scannen…"}
            scannen.Classes.Add("Secondary")
            ToolTip.SetTip(scannen, "Scannen en verwerken: naar een project, op een werkbon, retour of verplaatsen; ook het bestand van een scanner inlezen.")
            AddHandler scannen.Click, Sub() _diensten.GaMetTerug(Function() New ScannenView(_diensten), Me)

            ' De overige acties in één menu.
            Dim actieMenu = New MenuFlyout()
            ' Local helper that adds one menu item with a tooltip and an async click handler; the
            ' items appear in the order of these calls.
            Dim voegToe = Sub(menuTekst As String, menuTip As String, actie As Func(Of Task))
                              Dim item = New MenuItem() With {.Header = menuTekst}
                              ToolTip.SetTip(item, menuTip)
                              AddHandler item.Click, Async Sub() Await actie()
                              actieMenu.Items.Add(item)
                          End Sub
            voegToe("Beginvoorraad importeren…", "De beginvoorraad (of een volledige telling) inlezen uit Excel " &
                    "of CSV: artikelcode, locatie, plaats en aantal. Eerst zie je wat er verandert.",
                    Async Function()
                        Dim keuze = Await Dialoog.VraagAsync(Me, "Beginvoorraad importeren",
                            "Een lijst uit Excel of CSV met per rij de artikelcode (of EAN), de locatie, de plaats en het aantal. " &
                            "De voorraad op die plaats wordt dat aantal, zoals bij een inventaris. Eerst zie je wat er verandert; " &
                            "er wordt pas iets geboekt als je bevestigt.", {"Annuleren", "Voorbeeldbestand", "Bestand kiezen…"})
                        ' The dialog returns the chosen button index: 0 cancels, 1 opens the
                        ' example file and does nothing more, 2 starts the import; the list is
                        ' reloaded only when the import reports true.
                        If keuze = 1 Then BeginvoorraadImport.OpenVoorbeeld()
                        Dim bevestigd = keuze = 2
                        If bevestigd AndAlso Await BeginvoorraadImport.ImporteerAsync(Me, _diensten) Then Await ZoekAsync()
                    End Function)
            actieMenu.Items.Add(New Separator())
            ' Users with hidden cost prices don't get the two price-related actions.
            If Not _diensten.KostprijzenVerborgen Then
                voegToe("Matchen met bibliotheek…", "De gekozen voorraadartikels (of alle) gelijkzetten met de " &
                        "bibliotheek: prijzen, omschrijving, eenheid, … (zoals in TALTENIX). Met een voorbeeld van " &
                        "de prijsverschillen.",
                        Async Function()
                            ' Both windows get the distinct selected articles from GekozenArtikels
                            ' and trigger a reload only when they return true.
                            If Await BibliotheekMatchVenster.ToonAsync(Me, _diensten, GekozenArtikels()) Then Await ZoekAsync()
                        End Function)
                voegToe("Kostprijzen volgens gemiddeld gewogen inkoop…", "De kostprijs herberekenen uit de huidige " &
                        "voorraad en de bestelbonnen van een periode (zoals in TALTENIX). Eerst zie je wat er verandert.",
                        Async Function()
                            If Await KostprijsVenster.ToonAsync(Me, _diensten, GekozenArtikels()) Then Await ZoekAsync()
                        End Function)
            End If
            voegToe("Standaardlocatie automatisch instellen…", "Artikels die op precies één locatie/plaats " &
                    "liggen en nog geen standaard hebben, krijgen die als standaard (zoals in TALTENIX).",
                    AddressOf StandaardlocatieAsync)
            actieMenu.Items.Add(New Separator())
            voegToe("Van locatie/plaats verwijderen…", "De gekozen lijnen weghalen als er niets meer ligt en niets " &
                    "gereserveerd is. Was het de laatste plaats, dan gaat het artikel uit voorraadbeheer; de " &
                    "historiek blijft.", AddressOf VerwijderVanLocatieAsync)
            Dim acties = New Button() With {.Content = "Acties ▾", .Flyout = actieMenu}
            acties.Classes.Add("Secondary")
            ToolTip.SetTip(acties, "Beginvoorraad importeren, matchen met bibliotheek, kostprijzen herberekenen, " &
                "standaardlocatie, van locatie verwijderen.")
            ' Left-to-right order of the buttons; Bestelvoorstel is inserted before them further
            ' on.
            For Each c As Control In New Control() {scannen, naarProject, bijAf, verplaats, _inventaris, _boekTellingen, acties}
                knoppen.Children.Add(c)
            Next
        End If
        ' Een bestelvoorstel: wat ondermaats ligt, direct tot bestelbonnen (per leverancier).
        If _diensten.Mag(57, Aanmelding.Toegang.Lezen) Then
            Dim btn = New Button() With {.Content = "Bestelvoorstel…"}
            btn.Classes.Add("Secondary")
            ToolTip.SetTip(btn, "Wat onder het minimum zit, aangevuld tot het maximum: per leverancier een bestelbon (zoals Bestellingen in TALTENIX).")
            AddHandler btn.Click, Sub() _diensten.GaMetTerug(Function() New BestelvoorstelView(_diensten), Me)
            ' Insert at 0 puts this button first, before the edit buttons added above.
            knoppen.Children.Insert(0, btn)
        End If

        If _diensten.Mag(59, Aanmelding.Toegang.Lezen) Then
            Dim locaties = New Button() With {.Content = "Locaties…"}
            locaties.Classes.Add("Secondary")
            AddHandler locaties.Click, Sub() _diensten.GaMetTerug(
                                              Function() New LocatiesView(_diensten, 0), Me)
            knoppen.Children.Add(locaties)
        End If
        ' Etiketten van de getoonde/gekozen lijnen: de hoeveelheid en de prijs kies je in een volgend scherm
        ' — de locatie/plaats staat altijd op het etiket.
        Dim etiketKnop = New Button() With {.Content = "Etiketten…"}
        etiketKnop.Classes.Add("Secondary")
        ToolTip.SetTip(etiketKnop, "Etiketten afdrukken van de gekozen lijnen (niets gekozen: de hele lijst), met de locatie en plaats van die lijn.")
        ' Available to every user, regardless of edit rights.
        AddHandler etiketKnop.Click, Sub() Me.Etiketten()
        knoppen.Children.Add(etiketKnop)
        Grid.SetColumn(knoppen, 1)
        balk.Children.Add(knoppen)

        ' The position of each entry must match the numeric value of Voorraad.VoorraadFilter,
        ' because the selected index is cast to that enum in ZoekAsync and set from it in
        ' ToonLijst.
        _filter.ItemsSource = New String() {"Alle artikels", "Onder minimum", "Geen voorraad",
            "Boven maximum", "Geen beweging (12 mnd)", "Met reservatie", "Negatieve voorraad"}
        _filter.SelectedIndex = 0
        ' Index 0 always means all locations; once loaded, entry i (from 1) stands for _locaties(i
        ' - 1).
        _locatie.ItemsSource = New String() {"Alle locaties"} ' gevuld na het laden van de locaties
        _locatie.SelectedIndex = 0
        ' De zoek-rij: het zoekveld, de locatie en het filter.
        Dim zoekrij = New Grid() With {.ColumnDefinitions = New ColumnDefinitions("*,Auto,Auto"), .Margin = New Thickness(0, 0, 0, 10)}
        zoekrij.Children.Add(_zoek)
        Grid.SetColumn(_locatie, 1)
        zoekrij.Children.Add(_locatie)
        Grid.SetColumn(_filter, 2)
        zoekrij.Children.Add(_filter)
        _aantal.Classes.Add("Muted")

        ' Kolommen.
        _grid.Columns.Add(Kolom.Tekst("Artikel", "Code", 120, 0, Nothing))
        _grid.Columns.Add(Kolom.Lang("Omschrijving", "Omschrijving", 220, Nothing, 3, True))
        _grid.Columns.Add(Kolom.Tekst(VertaalFuncties.Vt("Locatie", "voorraad"), "Locatie", 130, 0, Nothing))
        ' Same permission test as for the buttons above.
        _magTypen = _diensten.Mag(55, Aanmelding.Toegang.Wijzigen) OrElse _diensten.Mag(54, Aanmelding.Toegang.Wijzigen)
        ' Bewerkbare kolommen: de plaats, de voorraad, het minimum en het maximum aanpassen in het veld.
        _kolPlaats = If(_magTypen, Kolom.Bewerkbaar("Plaats ✎", "PlaatsInvoer", 90, False, 0),
            Kolom.Tekst(VertaalFuncties.Vt("Plaats", "voorraad"), "Plaats", 80, 0, Nothing))
        _grid.Columns.Add(_kolPlaats)
        _kolAantal = If(_magTypen, Kolom.Bewerkbaar("Voorraad ✎", "AantalInvoer", 90, True, 0),
            Kolom.Rechts("Voorraad", "Aantal", "{0:#,##0.##}", 90, False))
        _grid.Columns.Add(_kolAantal)
        _grid.Columns.Add(Kolom.Rechts("Gereserv.", "Gereserveerd", "{0:#,##0.##}", 90, False))
        _grid.Columns.Add(Kolom.Rechts("Vrij", "Vrij", "{0:#,##0.##}", 80, False))
        _kolMin = If(_magTypen, Kolom.Bewerkbaar("Min ✎", "MinInvoer", 70, True, 0),
            Kolom.Rechts("Min", "Minimum", "{0:#,##0.##}", 70, False))
        _kolMax = If(_magTypen, Kolom.Bewerkbaar("Max ✎", "MaxInvoer", 70, True, 0),
            Kolom.Rechts("Max", "Maximum", "{0:#,##0.##}", 70, False))
        _grid.Columns.Add(_kolMin)
        _grid.Columns.Add(_kolMax)
        _grid.Columns.Add(Kolom.Badge(Of Voorraad.VoorraadRij)("Toestand", Function(r) r.Toestand, 150))
        If Not _diensten.KostprijzenVerborgen Then _grid.Columns.Add(Kolom.Rechts("Waarde", "Waarde", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 100, False))
        _grid.Columns.Add(Kolom.Lang("Leverancier", "Leverancier", 140, Nothing, 1, True))
        ' Marks every column read-only except the four editable ones, and all of them when the
        ' user may not edit.
        For Each kol In _grid.Columns
            kol.IsReadOnly = Not _magTypen OrElse
            (kol IsNot _kolAantal AndAlso kol IsNot _kolMin AndAlso kol IsNot _kolMax AndAlso Not (kol Is _kolPlaats))
        Next
        _grid.IsReadOnly = Not _magTypen
        ' Eén klik in de cel van een bewerkbare kolom: die staat open (dubbelklik anders = fiche).
        AddHandler _grid.CellPointerPressed, Sub(s, e)
                                                 Dim rk = e.PointerPressedEventArgs
                                                 If rk.GetCurrentPoint(_grid).Properties.IsLeftButtonPressed AndAlso
                                                    rk.KeyModifiers = KeyModifiers.None AndAlso rk.ClickCount <= 1 AndAlso
                                                    Not _grid.IsReadOnly AndAlso e.Column IsNot Nothing AndAlso
                                                    Not e.Column.IsReadOnly Then
                                                     ' Posted at Input priority so the grid has first
                                                     ' processed the click and updated CurrentColumn; the
                                                     ' edit starts only if that is still the clicked
                                                     ' column.
                                                     Dispatcher.UIThread.Post(Sub()
                                                                                  If _grid.CurrentColumn Is e.Column Then _grid.BeginEdit()
                                                                              End Sub, DispatcherPriority.Input)
                                                 End If
                                             End Sub
        ' Only committed edits are saved; a cancelled edit leaves the row and the stored data
        ' untouched.
        AddHandler _grid.CellEditEnded, Async Sub(s, e)
                                            If e.EditAction = DataGridEditAction.Commit Then Await InvoerBewarenAsync(
                                                TryCast(e.Row.DataContext, Voorraad.VoorraadRij), e.Column)
                                        End Sub

        ' Rechtsklikken: wat je op die lijn kan doen. Wie niets kan wijzigen, ziet ook geen menu.
        If _magTypen Then
            Dim rechtsMenu = New ContextMenu()
            Dim verplaatsItem = New MenuItem() With {.Header = "Verplaatsen…"}
            AddHandler verplaatsItem.Click, Async Sub() Await ActieAsync(Function(r) VoorraadDialogen.VerplaatsAsync(Me, _diensten, r))
            Dim bijAfItem = New MenuItem() With {.Header = "Bij / af…"}
            AddHandler bijAfItem.Click, Async Sub() Await ActieAsync(Function(r) VoorraadDialogen.BijAfAsync(Me, _diensten, r, False))
            Dim ficheItem = New MenuItem() With {.Header = "Voorraadfiche openen"}
            AddHandler ficheItem.Click, Sub() Open()
            Dim verwijderItem = New MenuItem() With {.Header = "Van deze locatie/plaats verwijderen…"}
            AddHandler verwijderItem.Click, Async Sub() Await VerwijderVanLocatieAsync()
            rechtsMenu.Items.Add(verplaatsItem)
            rechtsMenu.Items.Add(bijAfItem)
            rechtsMenu.Items.Add(verwijderItem)
            rechtsMenu.Items.Add(New Separator())
            rechtsMenu.Items.Add(ficheItem)
            _grid.ContextMenu = rechtsMenu
            ' Bij rechtermuisknop ook de lijn eronder kiezen.
            _grid.[AddHandler](InputElement.PointerPressedEvent,
                               Sub(s As Object, e As PointerPressedEventArgs)
                                   ' Only right-clicks change the selection here, and only when
                                   ' the row under the pointer isn't already selected, so a
                                   ' multi-selection survives opening the menu.
                                   If Not e.GetCurrentPoint(_grid).Properties.IsRightButtonPressed Then Return
                                   Dim bron = TryCast(e.Source, Visual)
                                   If bron Is Nothing Then Return
                                   Dim rij = bron.FindAncestorOfType(Of DataGridRow)(False)
                                   If rij IsNot Nothing AndAlso
                                      Not _grid.SelectedItems.Contains(rij.DataContext) Then _grid.SelectedItem = rij.DataContext
                               End Sub, RoutingStrategies.Tunnel, False)
        End If

        ' De lijst onder de zoek-rij, met het overzicht ernaast in een tab.
        Dim inhoud = New Grid() With {.RowDefinitions = New RowDefinitions("Auto,Auto,*")}
        inhoud.Children.Add(zoekrij)
        Grid.SetRow(_aantal, 1)
        inhoud.Children.Add(_aantal)
        Grid.SetRow(_grid, 2)
        inhoud.Children.Add(_grid)
        ' MetOverzicht returns a pair: Item1 is the control to show, Item2 the tab control holding
        ' the list tab; the function passed in builds the dashboard from the service's overview
        ' data.
        Dim scherm = Overzichtschermen.MetOverzicht(balk, inhoud,
            Async Function() Overzicht(Await _diensten.Voorraadbeheer.OverzichtAsync()), Nothing)
        _tabs = scherm.Item2
        Content = scherm.Item1

        ' Tabbladen voor de bestelwagens, de reservaties en de mutaties.
        Dim wagens = New BestelwagensPaneel(_diensten)
        Dim wTab = New TabItem() With {.Header = "Bestelwagens", .FontSize = 14, .Content = wagens}
        Dim reservaties = New ReservatiesPaneel(_diensten)
        Dim rTab = New TabItem() With {.Header = "Reservaties", .FontSize = 14, .Content = reservaties}
        Dim mutaties = New MutatiesPaneel(_diensten)
        Dim mTab = New TabItem() With {.Header = "Mutaties", .FontSize = 14, .Content = mutaties}
        _tabs.Items.Add(wTab)
        ' De reservaties ziet maar wie daar ook recht op heeft.
        If _diensten.Mag(56, Aanmelding.Toegang.Lezen) OrElse _diensten.Mag(54, Aanmelding.Toegang.Lezen) _
            Then _tabs.Items.Add(rTab)
        _tabs.Items.Add(mTab)
        AddHandler _tabs.SelectionChanged, Async Sub(s, e)
                                               ' Ignores selection-change events that bubble up
                                               ' from controls inside the tab panels; each panel
                                               ' loads its data when its tab is selected, not at
                                               ' construction.
                                               If e.Source IsNot _tabs Then Return
                                               If _tabs.SelectedItem Is wTab Then Await wagens.LaadAsync()
                                               If _tabs.SelectedItem Is rTab Then Await reservaties.LaadAsync()
                                               If _tabs.SelectedItem Is mTab Then Await mutaties.EersteKeerAsync()
                                           End Sub

        _wagenTab = wTab
        ' Een browserlink met een tab-nummer opent het scherm op die tab.
        If Program.Schermafdruk <> "" AndAlso Program.OpenTab > 0 Then _
            Dispatcher.UIThread.Post(Sub() _tabs.SelectedIndex = Program.OpenTab)

        ' The tick stops the timer first, so one burst of changes gives exactly one search.
        AddHandler _pauze.Tick, Async Sub()
                                    _pauze.Stop()
                                    Await ZoekAsync()
                                End Sub
        AddHandler _zoek.TextChanged, Sub() Herstart()
        AddHandler _filter.SelectionChanged, Sub() Herstart()
        AddHandler _locatie.SelectionChanged, Sub() Herstart()
        EnterOpent.Aan(_grid)
        ' Een dubbelklik in de lijst opent de fiche — maar niet op een open bewerking-cel.
        AddHandler _grid.DoubleTapped, Sub(s, e)
                                           If _grid.CurrentColumn Is Nothing OrElse _grid.CurrentColumn.IsReadOnly OrElse
                                              _grid.IsReadOnly Then Open()
                                       End Sub
        AddHandler _grid.BeginningEdit, Sub() _typt = True
        ' Enter during an open edit only clears _typt and is left for the grid to commit; any
        ' other Enter is marked handled and opens the selected row's stock card.
        AddHandler _grid.KeyDown, Sub(s, e)
                                      If e.Key = Key.Enter AndAlso _typt Then
                                          _typt = False
                                      ElseIf e.Key = Key.Enter Then
                                          e.Handled = True
                                          Open()
                                      End If
                                  End Sub

        ' De locaties laden in de combo, dan de eerste zoekopdracht.
        Dispatcher.UIThread.Post(Async Sub()
                                     Try
                                         _locaties = Await _diensten.Voorraadbeheer.LocatiesAsync()
                                         _locatie.ItemsSource = (New String() {"Alle locaties"}).Concat(_locaties.Select(Function(l) l.Naam)).ToList()
                                         _locatie.SelectedIndex = 0
                                     Catch
                                     End Try
                                     _pauze.Stop()
                                     Await ZoekAsync()
                                 End Sub)
    End Sub

    ''' <summary>
    ''' Stopping and starting resets the countdown: three keystrokes 100 ms apart give one search,
    ''' 250 ms after the last.
    ''' </summary>
    Private Sub Herstart()
        _pauze.Stop()
        _pauze.Start()
    End Sub

    ''' <summary>
    ''' Open het tabblad Bestelwagens, zodat je daar een wagen kiest.
    ''' </summary>
    Public Sub ToonBestelwagens()
        _tabs.SelectedItem = _wagenTab
    End Sub

    ''' <summary>
    ''' Het lijstscherm per browserlink: de tab met de lijst.
    ''' </summary>
    Private Sub ILijstScherm_ToonLijstTab() Implements ILijstScherm.ToonLijstTab
        _tabs.SelectedIndex = 1
    End Sub

    ''' <summary>
    ''' ToonLijst clears the search text, so the text from the link is set afterwards; that change
    ''' restarts the timer again.
    ''' </summary>
    Private Sub ILijstScherm_ToonLijst(filter As Integer, zoek As String) Implements ILijstScherm.ToonLijst
        ToonLijst(CType(filter, Voorraad.VoorraadFilter), 0)
        _zoek.Text = zoek
    End Sub

    ''' <summary>
    ''' Maps a location id to a combo index: an id not in _locaties gives FindIndex -1 and so index
    ''' 0 (all), a match at position 2 gives index 3. It then shows the list tab and restarts the
    ''' timer so the new filter is searched.
    ''' </summary>
    Private Sub ToonLijst(filter As Voorraad.VoorraadFilter, Optional locatieId As Integer = 0)
        _filter.SelectedIndex = CInt(filter)
        Dim index = _locaties.FindIndex(Function(l) l.Id = locatieId)
        _locatie.SelectedIndex = If(index < 0, 0, index + 1)
        _zoek.Text = ""
        _tabs.SelectedIndex = 1
        Herstart()
    End Sub

    ''' <summary>
    ''' Etiketten: de getoonde lijnen (of de gekozen), in een volgend scherm met hoeveel/welke prijs.
    ''' </summary>
    Private Sub Etiketten()
        ' With no selection, every row shown in the grid is used.
        Dim rijen = _grid.SelectedItems.OfType(Of Voorraad.VoorraadRij)().ToList()
        Dim alle = rijen.Count = 0
        If alle Then rijen = If(TryCast(_grid.ItemsSource, IEnumerable(Of Voorraad.VoorraadRij))?.ToList(),
            New List(Of Voorraad.VoorraadRij)())
        ' Only rows with ArtType 1 become label requests, each with quantity 1 and the row's own
        ' location and place; the count in the title is of these requests, not of all rows.
        Dim gevonden = rijen.Where(Function(r) r.ArtType = 1).Select(Function(r) New EtiketVraag() With {
            .ArtId = r.ArtId, .LocatieId = r.LocatieId, .Plaats = r.Plaats, .Aantal = 1}).ToList()
        ' Same index offset as in ZoekAsync; an index beyond the loaded list gives no name.
        Dim naam = If(_locatie.SelectedIndex > 0 AndAlso _locatie.SelectedIndex <= _locaties.Count,
                      _locaties(_locatie.SelectedIndex - 1).Naam, "")
        Dim zoek = If(_zoek.Text, "").Trim()
        ' For location L, search "kabel" and two selected rows of type 1, the title reads
        ' "Voorraad: L · 'kabel' · gekozen 2 lijn(en)", before translation.
        Dim titel = If(naam <> "", VertaalFuncties.VtF($"Voorraad: {naam}"), VertaalFuncties.Vt("Voorraad")) &
            If(zoek <> "", $" · '{zoek}'", "") & " · " & If(alle,
                         VertaalFuncties.VtF($"alle {gevonden.Count} lijn(en)"),
                         VertaalFuncties.VtF($"gekozen {gevonden.Count} lijn(en)"))
        ' The labels are only fetched when the next screen calls this function with the chosen
        ' price.
        _diensten.GaMetTerug(Function() New EtikettenView(_diensten,
            Function(prijs) _diensten.Etiketten.ArtikelsAsync(gevonden, prijs), titel, Nothing), Me)
    End Sub

    ''' <summary>
    ''' Opens the stock card of the current row via GaMetTerug; without a selected row nothing
    ''' happens.
    ''' </summary>
    Private Sub Open()
        ' De inventaris gebruikt het raster om te TELLEN — geen voorraadfiche onderbreken.
        If _inventaris IsNot Nothing AndAlso _inventaris.IsChecked.GetValueOrDefault() Then Return
        Dim r = TryCast(_grid.SelectedItem, Voorraad.VoorraadRij)
        If r IsNot Nothing Then _diensten.GaMetTerug(Function() New VoorraadFicheView(_diensten, r.ArtId, r.ArtType), Me)
    End Sub

    ''' <summary>
    ''' De gekozen artikels (artikel en type), zonder dubbels.
    ''' </summary>
    Private Function GekozenArtikels() As List(Of (ArtId As Integer, ArtType As Integer))
        ' Several selected rows of one article on different locations give that article once,
        ' because the (ArtId, ArtType) tuples are made distinct; with nothing selected the list is
        ' empty.
        Dim rijen = Me._grid.SelectedItems.OfType(Of Voorraad.VoorraadRij)()
        Return rijen.Select(Function(r) (r.ArtId, r.ArtType)).Distinct().ToList()
    End Function

    ''' <summary>
    ''' De inventaris: in de kolom Geteld typen wat er ligt, en alles in één keer boeken.
    ''' </summary>
    Private Sub Inventaris(aan As Boolean)
        ' Bound to the row's GeteldTekst; inserted at index 5, right after Artikel, Omschrijving,
        ' Locatie, Plaats and Voorraad.
        If _geteldKolom Is Nothing Then _geteldKolom = Kolom.Bewerkbaar("Geteld", "GeteldTekst", 90, True, 0)
        If aan Then
            ' The Contains check keeps the column from being added twice.
            If Not _grid.Columns.Contains(_geteldKolom) Then _grid.Columns.Insert(5, _geteldKolom)
            _grid.IsReadOnly = False
            ' Shows the list tab and puts the instructions before the current counter text; the
            ' next search overwrites them.
            _tabs.SelectedIndex = 1
            _aantal.Text = VertaalFuncties.Vt("Inventaris: typ in de kolom Geteld wat er ligt " &
                "(leeg = niet geteld) en klik op Tellingen boeken. ") & _aantal.Text
        Else
            _grid.Columns.Remove(_geteldKolom)
            ' Back to the normal rule: editable only with edit rights.
            _grid.IsReadOnly = Not _magTypen
        End If
        ' Only reached from the inventory toggle, which is created together with _boekTellingen.
        _boekTellingen.IsVisible = aan
    End Sub

    ''' <summary>
    ''' Een klikbare kaart: met handje en tooltip.
    ''' </summary>
    Private Function Klik(c As Control, actie As Action, uitleg As String) As Control
        ' Any pointer press on the card runs the action, whichever button.
        c.Cursor = New Cursor(StandardCursorType.Hand)
        ToolTip.SetTip(c, uitleg)
        AddHandler c.PointerPressed, Sub(s, e) actie()
        Return c
    End Function

    ''' <summary>
    ''' Builds the dashboard tab from one overview result; with hidden cost prices, euro amounts
    ''' give way to counts and the value panels are left out.
    ''' </summary>
    Private Function Overzicht(o As Voorraad.VoorraadOverzicht) As Control
        Dim paneel = New StackPanel()
        ' Het dashboard: de voorraadwaarde, wat onder het minimum, zonder beweging of boven het maximum zit,
        ' en de bewegingen van de laatste twaalf maanden.
        Dim verborgen = _diensten.KostprijzenVerborgen
        Dim kpis = New UniformGrid() With {.Columns = 4, .Margin = New Thickness(0, 0, -12, 4)}
        ' With hidden costs this first card shows the article count instead of the stock value.
        kpis.Children.Add(Kaart.KpiCard(If(verborgen, "Artikels", "Voorraadwaarde"), If(verborgen,
                            o.Artikels.ToString("N0"), Fmt.Euro(o.Waarde)),
                            If(verborgen, "in voorraad", VertaalFuncties.VtF($"{o.Artikels:N0} artikels")),
              If(verborgen, VertaalFuncties.Vt("Het aantal artikels in voorraad, over alle locaties. ") &
                    VertaalFuncties.Vt("Kostprijzen en marges zijn voor jou verborgen (instelling van je gebruiker in TALTENIX)."),
               "Wat er ligt × de aankoopprijs van het artikel (stock.costprice), over alle locaties. Negatieve voorraad telt niet mee."), "#5F6773", "#0A72C2"))
        ' Clicking a card calls ToonLijst with the matching filter, all locations and an empty
        ' search.
        kpis.Children.Add(Klik(Kaart.KpiCard("Onder minimum", o.OnderMinimum.ToString("N0"), "lijnen om bij te bestellen",
            "Minder dan het minimum van de locatie (of van het artikel). Klik voor de lijst.",
            If(o.OnderMinimum > 0, "#C53030", "#5F6773"), "#E3A21A"),
            Sub() ToonLijst(Voorraad.VoorraadFilter.OnderMinimum), "Toon wat onder het minimum zit"))
        kpis.Children.Add(Klik(Kaart.KpiCard("Geen beweging", If(verborgen, o.ZonderBeweging.ToString("N0"), Fmt.Euro(o.ZonderBewegingWaarde)),
                            If(verborgen, "lijnen, 12 maanden niets", VertaalFuncties.VtF($"{o.ZonderBeweging:N0} lijnen, 12 maanden niets")),
            "Er ligt nog iets, maar er was al 12 maanden geen enkele beweging op die locatie. Klik voor de lijst.",
            "#5F6773", "#B8C0CA"), Sub() ToonLijst(Voorraad.VoorraadFilter.ZonderBeweging), "Toon de voorraad die niet beweegt"))
        ' The sub-line of this card shows the number of lines without stock, not a maximum figure.
        kpis.Children.Add(Klik(Kaart.KpiCard("Boven maximum", o.BovenMaximum.ToString("N0"),
            VertaalFuncties.VtF($"{o.GeenVoorraad:N0} lijnen zonder voorraad"),
            "Meer dan het maximum van de locatie (of van het artikel). Klik voor de lijst.",
            "#5F6773", "#E3A21A"), Sub() ToonLijst(Voorraad.VoorraadFilter.BovenMaximum), "Toon wat boven het maximum zit"))
        paneel.Children.Add(kpis)
        ' Twaalf maanden, het laatste het lopende; ontbrekende maanden tellen als nul.
        Dim nu = New Date(Date.Today.Year, Date.Today.Month, 1)
        ' The window runs from the first of the month eleven months back up to the current month:
        ' in month 12 of a year it starts at month 1 of that year.
        Dim vanaf = nu.AddMonths(-11)
        Dim labels = New List(Of String)(), instaand = New List(Of Double)(), uitgaand = New List(Of Double)()
        For m = 0 To 11
            Dim maand = vanaf.AddMonths(m)
            ' For a missing month FirstOrDefault yields a default tuple, so its in and out values
            ' are 0.
            Dim cel = o.Maanden.FirstOrDefault(Function(x) x.Item1 = maand)
            labels.Add(Fmt.MaandKort(maand))
            instaand.Add(cel.Item2)
            uitgaand.Add(cel.Item3)
        Next
        Dim bewegingen = Staafgrafiek.Maak(labels, {("In", "#81C019", CType(instaand, IList(Of Double))),
                            ("Uit", "#0A72C2", CType(uitgaand, IList(Of Double)))},
                            Function(v) v.ToString("N0"), 170, Nothing, False, Nothing)
        ' Users with hidden costs only see the movement chart; the method returns before any value
        ' panel.
        If verborgen Then
            paneel.Children.Add(Projectoverzicht.Kaartje("Bewegingen per maand", "Aantal voorraadbewegingen (lijnen in de historiek) in en uit.", bewegingen))
            Return paneel
        End If
        ' Only locations with a positive value, the first ten in the service's order; the click
        ' index refers to this filtered list, so perLocatie(i) is the clicked bar's location.
        Dim perLocatie = o.PerLocatie.Where(Function(l) l.Waarde > 0).Take(10).ToList()
        paneel.Children.Add(Projectoverzicht.Naast(Projectoverzicht.Kaartje("Bewegingen per maand",
            "Aantal voorraadbewegingen (lijnen in de historiek) in en uit.", bewegingen),
            Projectoverzicht.Kaartje("Waarde per locatie", "Klik voor de voorraad op die locatie.",
            Balkenlijst.Maak(perLocatie.Select(Function(l) (l.Naam, l.Waarde, VertaalFuncties.VtF($"{l.AantalArtikels:N0} artikels"))).ToList(),
            "#0A72C2", AddressOf Fmt.EuroKort,
            Sub(i) ToonLijst(Voorraad.VoorraadFilter.Alle, perLocatie(i).Id)))))
        ' De voorraad met de grootste waarde: welke artikels geld vastzetten.
        Dim grootste = o.GrootsteWaarde
        ' The click index is mapped back into grootste to open that article's stock card.
        paneel.Children.Add(Projectoverzicht.Kaartje("Grootste voorraadwaarde", "Klik om de voorraadfiche te openen.",
            Balkenlijst.Maak(grootste.Select(Function(r) ($"{r.Code} · {r.Omschrijving}", r.Waarde,
                VertaalFuncties.VtF($"{r.Aantal:#,##0.##} {r.Eenheid} op {r.Locatie}"))).ToList(),
            "#0A72C2", AddressOf Fmt.EuroKort,
            Sub(i) _diensten.GaMetTerug(Function() New VoorraadFicheView(_diensten,
                grootste(i).ArtId, grootste(i).ArtType), Me))))
        Return paneel
    End Function

    ''' <summary>
    ''' Een actie op de gekozen lijn; daarna de lijst opnieuw en de boodschap.
    ''' </summary>
    Private Async Function ActieAsync(actie As Func(Of Voorraad.VoorraadRij, Task(Of String))) As Task
        ' Works on the current row only; with a multi-selection just SelectedItem counts.
        Dim r = TryCast(_grid.SelectedItem, Voorraad.VoorraadRij)
        If r Is Nothing Then
            _aantal.Text = "Kies eerst een lijn in de lijst."
            _tabs.SelectedIndex = 1
            Return
        End If
        Dim melding = Await actie(r)
        ' Nothing from the dialog means nothing was done, so the list is not reloaded.
        If melding Is Nothing Then Return
        ' The reload rewrites the counter text, so the message is prefixed afterwards to stay
        ' visible.
        Await ZoekAsync()
        _aantal.Text = melding & " " & _aantal.Text
    End Function

    ''' <summary>
    ''' De lijst zoeken met de zoekterm, het filter en de locatie; een vorige zoekopdracht wordt gestopt.
    ''' </summary>
    Private Async Function ZoekAsync() As Task
        ' The previous token source is handed to ZoekVak.StopVorige before a new one replaces it
        ' in _bezig.
        ZoekVak.StopVorige(_bezig)
        Dim bezig = New System.Threading.CancellationTokenSource()
        _bezig = bezig
        Try
            Dim timer = Stopwatch.StartNew()
            ' Combo index 0, or an index past the loaded locations, searches all locations with id
            ' 0.
            Dim locatieId = If(_locatie.SelectedIndex > 0 AndAlso _locatie.SelectedIndex <= _locaties.Count, _locaties(_locatie.SelectedIndex - 1).Id, 0)
            ' A negative SelectedIndex (no entry chosen) is clamped to 0, the first filter.
            Dim lijst = Await _diensten.Voorraadbeheer.ZoekAsync(If(_zoek.Text, ""), CType(Math.Max(0, _filter.SelectedIndex), Voorraad.VoorraadFilter), locatieId, Maximum, bezig.Token)
            ' A newer search has taken over _bezig, so this stale result is dropped.
            If bezig.IsCancellationRequested Then Return
            _grid.ItemsSource = lijst
            ' 500 rows give "De eerste 500 — verfijn de zoekopdracht" and 37 rows give "37
            ' lijnen"; the total value is added only when costs are visible, then the elapsed
            ' milliseconds.
            _aantal.Text = If(lijst.Count >= Maximum, VertaalFuncties.VtF($"De eerste {Maximum} — verfijn de zoekopdracht"),
                VertaalFuncties.VtF($"{lijst.Count} lijnen")) & If(Not _diensten.KostprijzenVerborgen,
                VertaalFuncties.VtF($" · waarde {Fmt.Euro(lijst.Sum(Function(r) r.Waarde))}"), "") & $" · {timer.ElapsedMilliseconds} ms"
        Catch ex As OperationCanceledException
        Catch ex As Exception
            ' Cancellation stays silent; other errors are shown only if this search is still the
            ' current one.
            If Not bezig.IsCancellationRequested Then _aantal.Text = VertaalFuncties.Vt("Zoeken mislukt: ") & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Een bewerking in een cel bewaren: de plaats, de voorraad (correctie) of het minimum en maximum.
    ''' </summary>
    Private Async Function InvoerBewarenAsync(r As Voorraad.VoorraadRij, kol As DataGridColumn) As Task
        ' Any save ends the typing state, so the next Enter opens the card again.
        _typt = False
        ' Edits in any other column are ignored.
        If r Is Nothing OrElse (kol IsNot _kolAantal AndAlso kol IsNot _kolMin AndAlso kol IsNot _kolMax _
                                AndAlso kol IsNot _kolPlaats) Then Return
        ' Typed numbers are parsed in the user's current culture.
        Dim cultuur = System.Globalization.CultureInfo.CurrentCulture
        If kol Is _kolPlaats Then
            ' De plaats direct wijzigen.
            Dim nieuwePlaats = If(r.PlaatsInvoer, "").Trim()
            ' An unchanged place, after trimming, only resets the typed text; no call is made.
            If nieuwePlaats = r.Plaats Then
                r.InvoerWissen()
                Return
            End If
            Dim meldingP As String
            ' The 20-character limit is checked here, before the service is called.
            If nieuwePlaats.Length > 20 Then
                meldingP = VertaalFuncties.VtF($"Een plaats is hoogstens 20 tekens ('{nieuwePlaats}').")
            Else
                ' The service returns an empty string on success and a reason otherwise; the
                ' reason is passed through translation.
                Dim antP = Await _diensten.Voorraadbeheer.PlaatsWijzigenAsync(r.ArtId, r.ArtType,
                        r.LocatieId, r.Plaats, nieuwePlaats)
                ' An empty place is shown as "(geen plaats)" in the message.
                Dim plaatsTekst = Function(p As String) If(p = "", VertaalFuncties.Vt("(geen plaats)"), p)
                If antP <> "" Then
                    meldingP = VertaalFuncties.VtF($"{r.Code}: niet verplaatst: {VertaalFuncties.Vt(antP)}")
                Else
                    ' The moved quantity is mentioned only when the row's stock isn't zero.
                    meldingP = VertaalFuncties.VtF($"{r.Code} op {r.Locatie}: {plaatsTekst(r.Plaats)} → {plaatsTekst(nieuwePlaats)}") &
                        If(Math.Abs(r.Aantal) > 0.0000001, VertaalFuncties.VtF($" ({r.Aantal:#,##0.##} verplaatst)."), ".")
                End If
            End If
            ' The typed text is reset and the list reloaded whether the move succeeded or not, so
            ' the grid shows the stored place.
            r.InvoerWissen()
            Await ZoekAsync()
            _aantal.Text = meldingP & " " & _aantal.Text
            Return
        End If
        Dim nieuw As Double
        ' Parser for typed numbers: blanks are removed, so spaces as thousand separators pass, and
        ' an empty field counts as 0. "1 250,5" in a culture with a decimal comma gives 1250.5.
        Dim poging = Function(t As String, ByRef d As Double) As Boolean
                         Dim s = If(t, "").Trim().Replace(" ", "")
                         If s = "" Then
                             d = 0
                             Return True
                         End If
                         Return Double.TryParse(s, System.Globalization.NumberStyles.Number, cultuur, d)
                     End Function
        Dim melding As String
        If kol Is _kolAantal Then
            If Not poging(r.AantalInvoer, nieuw) Then
                melding = VertaalFuncties.VtF($"'{r.AantalInvoer}' bij {r.Code} is geen getal.")
            ElseIf Math.Abs(nieuw - r.Aantal) < 0.000001 Then
                r.InvoerWissen()
                Return
            Else
                ' A stock edit is booked as a single count: the typed number becomes the stock on
                ' that location and place, as a correction.
                Dim ant = Await _diensten.Voorraadbeheer.TellingenAsync({New Voorraad.VoorraadTelling() _
                    With {.ArtId = r.ArtId, .ArtType = r.ArtType, .LocatieId = r.LocatieId, .Plaats = r.Plaats,
                          .Geteld = nieuw}})
                melding = If(ant <> "", VertaalFuncties.VtF($"{r.Code}: niet aangepast: {VertaalFuncties.Vt(ant)}"),
                             VertaalFuncties.VtF($"{r.Code} op {r.Locatie}{If(r.Plaats <> "", " " & r.Plaats, "")}: voorraad {r.Aantal:#,##0.##} → {nieuw:#,##0.##} (correctie)."))
            End If
            ' The row's input is cleared and the list reloaded in both outcomes.
            r.InvoerWissen()
            Await ZoekAsync()
            _aantal.Text = melding & " " & _aantal.Text
            Return
        End If
        ' Min and max are saved together, so an edit of one cell also sends the other cell's
        ' current text.
        Dim nieuwMin, nieuwMax As Double
        If Not poging(r.MinInvoer, nieuwMin) OrElse Not poging(r.MaxInvoer, nieuwMax) Then
            melding = VertaalFuncties.VtF($"Minimum en maximum bij {r.Code} moeten getallen zijn.")
        ElseIf Math.Abs(nieuwMin - r.Minimum) < 0.000001 AndAlso Math.Abs(nieuwMax - r.Maximum) < 0.000001 Then
            r.InvoerWissen()
            Return
        Else
            Dim ant = Await _diensten.Voorraadbeheer.MinMaxAsync(r.ArtId, r.ArtType, r.LocatieId, nieuwMin, nieuwMax)
            If ant = "" Then
                ' On success the row is updated in place instead of reloading the list, and the
                ' message replaces the counter text rather than being prefixed.
                r.Minimum = nieuwMin
                r.Maximum = nieuwMax
                ' A maximum of 0 is shown as "—".
                melding = VertaalFuncties.VtF($"{r.Code}: minimum {nieuwMin:#,##0.##}, maximum {If(nieuwMax = 0, "—", nieuwMax.ToString("#,##0.##", cultuur))} bewaard.")
            Else
                melding = VertaalFuncties.VtF($"{r.Code}: niet bewaard: {VertaalFuncties.Vt(ant)}")
            End If
        End If
        r.InvoerWissen()
        _aantal.Text = melding
    End Function

    ''' <summary>
    ''' Standaardlocatie automatisch: artikels die op precies één plaats liggen, krijgen die als standaard.
    ''' </summary>
    Private Async Function StandaardlocatieAsync() As Task
        ' The call with True only yields the number of articles that would get a default. The call
        ' with False, after confirmation, sets them and returns the number done.
        Dim stap1 = Await _diensten.Voorraadbeheer.StandaardlocatieAutomatischAsync(True)
        If stap1 = 0 Then
            Await Dialoog.VraagAsync(Me, "Standaardlocatie",
                "Er is niets te doen: elk artikel dat op één plaats ligt, heeft daar al zijn standaard.", {"OK"})
            Return
        End If
        ' Button index 1 is "Instellen"; any other answer cancels.
        If (Await Dialoog.VraagAsync(Me, "Standaardlocatie", VertaalFuncties.VtF($"{stap1:#,##0} artikel(s) liggen op precies één locatie/plaats zonder standaard. Die locatie/plaats wordt hun standaard. Dit kan niet ongedaan gemaakt worden."), {"Annuleren", "Instellen"})) <> 1 Then Return
        Dim nu = Await _diensten.Voorraadbeheer.StandaardlocatieAutomatischAsync(False)
        Await ZoekAsync()
        Await Dialoog.VraagAsync(Me, "Standaardlocatie", VertaalFuncties.VtF($"{nu:#,##0} artikel(s) hebben nu een standaardlocatie."), {"OK"})
    End Function

    ''' <summary>
    ''' De gekozen lijnen van hun locatie/plaats verwijderen, zoals in TALTENIX.
    ''' </summary>
    Private Async Function VerwijderVanLocatieAsync() As Task
        ' Works on all selected rows; with none selected a notice is shown and nothing else
        ' happens.
        Dim rijen = _grid.SelectedItems.OfType(Of Voorraad.VoorraadRij)().ToList()
        If rijen.Count = 0 Then
            Await Dialoog.VraagAsync(Me, VertaalFuncties.Vt("Van locatie verwijderen"), VertaalFuncties.Vt("Kies eerst de lijnen in de lijst."), {"OK"})
            Return
        End If
        ' Wat meteen niet kan, wordt gezegd voor je toestemt.
        Dim nietVrij = rijen.Where(Function(r) Math.Abs(r.Aantal) > 0.0000001 OrElse r.Gereserveerd > 0.0000001).ToList()
        Dim vraag = If(rijen.Count = 1,
            VertaalFuncties.VtF($"{rijen(0).Code} van {rijen(0).Locatie}{If(rijen(0).Plaats <> "", " / " & rijen(0).Plaats, "")} verwijderen?"),
            VertaalFuncties.VtF($"{rijen.Count} lijnen van hun locatie/plaats verwijderen?")) &
            VertaalFuncties.Vt(" Ligt het artikel daarna nergens nog iets, dan gaat het uit voorraadbeheer, zoals in TALTENIX (de historiek blijft).") &
            If(nietVrij.Count > 0, VertaalFuncties.VtF($" {nietVrij.Count} lijn(en) waar nog iets ligt of gereserveerd is, worden overgeslagen."), "")
        If (Await Dialoog.VraagAsync(Me, VertaalFuncties.Vt("Van locatie verwijderen"), vraag, {VertaalFuncties.Vt("Annuleren", "van locatie verwijderen"), VertaalFuncties.Vt("Verwijderen")})) <> 1 Then Return
        ' Rows are handled one by one; failures are collected with the service's reason, and at
        ' most eight are listed in the closing dialog.
        Dim weg = 0
        Dim niet = New List(Of String)()
        Dim gezien = New HashSet(Of (Integer, Integer))()
        For Each r In rijen
            Dim ant = Await _diensten.Voorraadbeheer.VanLocatieVerwijderenAsync(r.ArtId, r.ArtType,
                r.LocatieId, r.Plaats)
            If ant = "" OrElse gezien.Contains((r.ArtId, r.ArtType)) Then
                weg += 1
                gezien.Add((r.ArtId, r.ArtType))
            Else
                niet.Add($"{r.Code} ({VertaalFuncties.Vt(ant)})")
            End If
        Next
        Await ZoekAsync()
        Await Dialoog.VraagAsync(Me, VertaalFuncties.Vt("Van locatie verwijderen"), VertaalFuncties.VtF($"{weg} lijn(en) verwijderd.") &
            If(niet.Count > 0, VertaalFuncties.Vt(" Niet: ") & String.Join("; ", niet.Take(8)) & ".", ""), {"OK"})
    End Function

    ''' <summary>
    ''' De inventaris boeken: alle ingevulde tellingen in één keer.
    ''' </summary>
    Private Async Function BoekTellingenAsync() As Task
        ' CommitEdit first, so a count still being typed in a cell is included.
        _grid.CommitEdit()
        ' Only a List set as ItemsSource, as ZoekAsync does, is handled; otherwise nothing
        ' happens.
        Dim rijen = TryCast(_grid.ItemsSource, List(Of Voorraad.VoorraadRij))
        If rijen Is Nothing Then Return
        Dim tellingen = New List(Of Voorraad.VoorraadTelling)()
        Dim fout = ""
        ' Rows with an empty Geteld field are skipped, so a blank means not counted, not zero.
        For Each rij In rijen.Where(Function(x) If(x.GeteldTekst, "").Trim() <> "")
            Dim geteld As Double
            ' The first invalid number stops the loop, and nothing is booked.
            If Not VoorraadDialogen.LeesGetal(rij.GeteldTekst, geteld) Then
                fout = VertaalFuncties.VtF($"'{rij.GeteldTekst}' bij {rij.Code} is geen getal.")
                Exit For
            End If
            tellingen.Add(New Voorraad.VoorraadTelling() With {.ArtId = rij.ArtId, .ArtType = rij.ArtType,
                          .LocatieId = rij.LocatieId, .Plaats = rij.Plaats, .Geteld = geteld})
        Next
        If fout <> "" Then
            _aantal.Text = fout
            Return
        End If
        If tellingen.Count = 0 Then
            _aantal.Text = "Er is nog niets geteld: typ de aantallen in de kolom Geteld."
            Return
        End If
        ' Each count is matched to its row by article, type, location and place, and compared
        ' exactly: stock 4 counted as 4 is no difference, counted as 3.5 is.
        Dim verschillen = tellingen.Where(Function(t) Not (rijen.First(Function(r) r.ArtId = t.ArtId AndAlso r.ArtType = t.ArtType AndAlso
                                                                                 r.LocatieId = t.LocatieId AndAlso r.Plaats = t.Plaats).Aantal = t.Geteld)).Count()
        If (Await Dialoog.VraagAsync(Me, "Tellingen boeken", VertaalFuncties.VtF($"{tellingen.Count} tellingen boeken ({verschillen} met een verschil)? De getelde aantallen worden de voorraad, zoals een inventariscorrectie in TALTENIX."), {"Annuleren", "Boeken"})) <> 1 Then Return
        ' All counts go in one call; a non-empty answer is the reason nothing was booked.
        Dim ant = Await _diensten.Voorraadbeheer.TellingenAsync(tellingen)
        If ant <> "" Then
            _aantal.Text = VertaalFuncties.Vt("Niet geboekt: ") & VertaalFuncties.Vt(ant)
            Return
        End If
        ' Unchecking the toggle runs Inventaris(False), which removes the Geteld column and hides
        ' this button before the list is reloaded.
        _inventaris.IsChecked = False
        Await ZoekAsync()
        _aantal.Text = VertaalFuncties.VtF($"{tellingen.Count} tellingen geboekt ({verschillen} met een verschil). ") & _aantal.Text
    End Function

End Class
