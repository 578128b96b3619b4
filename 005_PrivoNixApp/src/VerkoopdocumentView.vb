' Builds the editing screen for one sales document: the constructor loads the XAML, wires the
' lines grid, buttons, context menu and keyboard shortcuts, then fills labels, extra fields and
' the gear-menu actions from the DocumentBron. The document's lines live in the _lijnen
' ObservableCollection that the grid shows, and the selected line reaches the context-menu items
' through UpdateMenus just before the menu opens. The bron gets two callbacks back: Werfadres,
' which reads the chosen delivery address on demand, and Uitvoeren, which runs a source action
' through BronactieAsync. When services are given, loading is posted to the UI dispatcher so it
' runs only after the constructor has finished wiring everything.
Imports System.Collections.ObjectModel
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Markup.Xaml
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Aanmelding
Imports PrivoNix.Afdrukken
Imports PrivoNix.Data
Imports PrivoNix.Data.Routes
Imports PrivoNix.Documenten
Imports PrivoNix.Relaties

Partial Public Class VerkoopdocumentView : Inherits UserControl
  Implements IHerkenbaar

  ''' <summary>
  ''' diensten may be Nothing; then the back target stays Nothing, no map buttons are added, no
  ''' margin action is offered, the gear gets no creation right and nothing is loaded.
  ''' </summary>
  Public Sub New(diensten As Diensten, bron As DocumentBron, nummer As String)
    _lijnen = New ObservableCollection(Of LijnRij)
    _contacten = New List(Of Contactpersoon)
    _minimumHoogte = 820
    VanuitPlanning = ""
    _naKlantMelding = ""
    _herkomst = New List(Of Herkomst)
    _herkomstVan = Nothing
    _ongedaan = New List(Of String)
    _opnieuw = New List(Of String)
    _weergave = New Lijnweergave
    _kolomSleutel = New Dictionary(Of DataGridColumn, String)
    _btwTypen = New List(Of Keuze)

    _diensten = diensten
    _terugNaar = diensten?.NeemTerug
    _bron = bron
    _nummer = nummer

    ' Every FindControl call below depends on this load; before it the named controls do not
    ' exist.
    AvaloniaXamlLoader.Load(Me)

    MaakKolommen
    KoppelLijnweergave

    ' The header width is recalculated each time the Kop grid is resized.
    AddHandler Me.FindControl(Of Grid)("Kop").SizeChanged,
      Sub(sender As System.Object, e As SizeChangedEventArgs) ZetKopBreedte()

    ' het werfadres van de bron is het gekozen afleveradres
    Dim werfadres As Func(Of Routeadres) =
      Function()
        ' Returns Nothing when nothing is chosen or the chosen item is not an Afleveradres;
        ' otherwise builds a route address from street, postcode and municipality with an empty
        ' fourth part.
        Dim aflever = TryCast(Me.FindControl(Of ComboBox)(
                                              "CmbAdres").SelectedItem,
                              Afleveradres)
        If aflever Is Nothing Then Return Nothing
        Return Routeadres.Van(aflever.Straat, aflever.Postcode,
                              aflever.Gemeente, "")
      End Function
    ' Because the bron receives a function rather than an address, it always reads the combo's
    ' current selection at the moment it asks.
    If bron IsNot Nothing Then bron.Werfadres = werfadres
    If diensten IsNot Nothing Then
      ' The address is passed as a function, so it is built from the chosen delivery address
      ' only when called, not during construction.
      Dim knoppen = Kaartlinks.Knoppen(diensten,
                                       Function() Kaartlinks.Adresregel(werfadres()))
      Me.FindControl(Of StackPanel)("KaartKnoppen").Children.Add(knoppen)
    End If
    Dim gridLijnen = Me.FindControl(Of DataGrid)("GridLijnen")
    ' The grid is bound to the ObservableCollection itself, so lines added to, removed from or
    ' moved within _lijnen appear in the grid without rebinding.
    gridLijnen.ItemsSource = _lijnen
    MaakSleepdoel(gridLijnen)
    ' Passing Nothing clears the insertion point, so new lines are placed in the default position
    ' again.
    AddHandler Me.FindControl(Of Button)("BtnInvoegStop").Click,
      Sub() ZetInvoegpunt(Nothing)

    ' The same grid serves as both line grid and main grid for the double-tap handler.
    Dim lijnmenu As New ContextMenuHandlers With {.View = Me, .LineGrid = gridLijnen, .MainGrid = gridLijnen}
    AddHandler gridLijnen.DoubleTapped, AddressOf lijnmenu.OnRowTapped

    AddHandler gridLijnen.LoadingRow,
      Sub(sender As System.Object, e As DataGridRowEventArgs)
        ' Rows can be reused for other lines, so the tooltip and class are set again each time a
        ' row is loaded.
        Dim lijn = TryCast(e.Row.DataContext, LijnRij)

        ' de lijnuitleg als tooltip bij de lijn
        ToolTip.SetTip(e.Row, lijn?.Uitleg)

        ' Classes.Set both adds and removes the class, so a reused row that now shows an ordinary
        ' line loses the Tekstlijn style.
        e.Row.Classes.Set("Tekstlijn", lijn IsNot Nothing AndAlso
                                       lijn.IsTekstlijn)
      End Sub
    AddHandler gridLijnen.CellEditEnded,
      Sub(sender As System.Object, e As DataGridCellEditEndedEventArgs)
        ' An edit can turn a line into a text line or back, so the class is reevaluated after
        ' every cell edit.
        Dim lijn = TryCast(e.Row.DataContext, LijnRij)
        e.Row.Classes.Set("Tekstlijn", lijn IsNot Nothing AndAlso
                                       lijn.IsTekstlijn)
      End Sub

    AddHandler Me.FindControl(Of Button)("BtnTerug").Click,
      Async Sub(sender As System.Object, e As RoutedEventArgs)
        Await TerugAsync
      End Sub

    ' Without a back target, the button keeps the content given in the XAML.
    If _terugNaar IsNot Nothing Then
      Me.FindControl(Of Button)("BtnTerug").Content =
        Lijstschermen.TerugTekst(_terugNaar)
    End If
    AddHandler Me.FindControl(Of Button)("BtnBtwNazicht").Click,
      Async Sub(sender As System.Object, e As RoutedEventArgs)
        Await BtwNakijkenAsync(False, True)
      End Sub
    AddHandler Me.FindControl(Of Button)("BtnBewaar").Click,
      Async Sub(sender As System.Object, e As RoutedEventArgs)
        Await BewaarAsync()
      End Sub
    AddHandler Me.FindControl(Of Button)("BtnAndereKlant").Click,
      Sub(sender As System.Object, e As RoutedEventArgs) KiesKlant
    AddHandler Me.FindControl(Of Button)("BtnKlantfiche").Click,
      AddressOf OpenRelatie
    AddHandler Me.FindControl(Of Button)("BtnProject").Click,
      Async Sub(sender As System.Object, e As RoutedEventArgs)
        Await ProjectAsync()
      End Sub
    AddHandler Me.FindControl(Of Button)("BtnToevoegen").Click,
      Sub() Me.FindControl(Of ZoekVak)("ArtikelZoeker").Focus2

    AddHandler Me.FindControl(Of Button)("BtnTekstlijn").Click,
      Sub() TekstlijnToevoegen
    AddHandler Me.FindControl(Of Button)("BtnPdf").Click,
      Async Sub(sender As System.Object, e As RoutedEventArgs)
        Await PdfAsync()
      End Sub
    AddHandler Me.FindControl(Of Button)("BtnActie").Click,
      Async Sub(sender As System.Object, e As RoutedEventArgs)
        Await ActieAsync(False)
      End Sub
    AddHandler Me.FindControl(Of Button)("BtnActie2").Click,
      Async Sub(sender As System.Object, e As RoutedEventArgs)
        Await ActieAsync(True)
      End Sub
    ' This is the same GridLijnen control as gridLijnen; its selection drives ToonKeuze and the
    ' context menu below.
    Dim gridKeuze = Me.FindControl(Of DataGrid)("GridLijnen")
    AddHandler gridKeuze.SelectionChanged, AddressOf ToonKeuze
    AddHandler Me.FindControl(Of Button)("BtnKeuzeActie").Click,
      Async Sub(sender As System.Object, e As RoutedEventArgs)
        Await KeuzeActieAsync()
      End Sub
    AddHandler Me.FindControl(Of Button)("BtnKeuzeWissen").Click,
      Sub() gridKeuze.SelectedItems.Clear()
    AddHandler Me.FindControl(Of Button)("BtnSelectieAanpassen").Click,
      Async Sub(sender As System.Object, e As RoutedEventArgs)
        Await SelectieAanpassenAsync
      End Sub
    ' When _bron is Nothing, the text is Nothing and VB compares Nothing equal to "", so the item
    ' stays hidden.
    Dim mnuInvoegen As New MenuItem With {.Header = _bron?.LijnKnopTekst, .IsVisible = _bron?.LijnKnopTekst <> ""}
    AddHandler mnuInvoegen.Click,
      Async Sub(sender As System.Object, e As RoutedEventArgs)
        Await LijnKnopAsync()
      End Sub

    ' The menu starts with the source's own line item, followed by a separator and the fixed line
    ' commands.
    gridKeuze.ContextMenu = New ContextMenu
    gridKeuze.ContextMenu.Items.Add(mnuInvoegen)

    Dim mnuLijnOpenen As New MenuItem With {
      .Header = "Lijn openen… (dubbelklik, Ctrl+Enter)"}
    AddHandler mnuLijnOpenen.Click,
      Sub(sender As System.Object, e As RoutedEventArgs)
        ' The DataContext is the line UpdateMenus handed over when the menu opened; without a
        ' LijnRij nothing happens.
        Dim lijn = TryCast(mnuLijnOpenen.DataContext, LijnRij)
        If lijn Is Nothing Then Exit Sub
        OpenLijnAsync(lijn)
      End Sub

    Dim mnuHoger As New MenuItem With {.Header = "Omhoog (Alt+↑)"}
    Dim mnuLager As New MenuItem With {.Header = "Omlaag (Alt+↓)"}
    Dim mnuInvoegstop As New MenuItem With {
      .Header = "Nieuwe lijnen hierboven invoegen (Ctrl+I)"}
    Dim mnuLijnWijzigen As New MenuItem With {
      .Header = "Selectie aanpassen… " &
                "(korting, btw, prijs, aantal)"}
    Dim mnuDupliceer As New MenuItem With {.Header = "Dupliceren (Ctrl+D)"}
    Dim mnuVerwijder As New MenuItem With {.Header = "Verwijderen (Delete)"}
    Dim mnuKopieer As New MenuItem With {
      .Header = "Kopiëren (Ctrl+C), ook naar een ander document"}
    Dim mnuPlak As New MenuItem With {.Header = "Plakken (Ctrl+V)"}

    AddHandler mnuKopieer.Click,
      Async Sub(sender As System.Object, e As RoutedEventArgs)
        Await KopieerGekozenAsync()
      End Sub
    AddHandler mnuPlak.Click, Sub() PlakLijnen
    AddHandler mnuDupliceer.Click, Sub() DupliceerGekozen

    AddHandler mnuVerwijder.Click,
      Async Sub(sender As System.Object, e As RoutedEventArgs)
        Await VerwijderGekozenAsync
      End Sub
    AddHandler mnuLijnWijzigen.Click,
      Async Sub(sender As System.Object, e As RoutedEventArgs)
        Await SelectieAanpassenAsync
      End Sub
    ' The target index is the current index minus one for up and plus one for down, e.g. a line at
    ' index 3 goes to 2 or 4.
    AddHandler mnuHoger.Click, Sub() Verschuif(gridKeuze.SelectedItem, _lijnen.IndexOf(gridKeuze.SelectedItem) - 1)
    AddHandler mnuLager.Click, Sub() Verschuif(gridKeuze.SelectedItem, _lijnen.IndexOf(gridKeuze.SelectedItem) + 1)
    AddHandler mnuInvoegstop.Click, Sub() InvoegenBovenGekozen()

    gridKeuze.ContextMenu.Items.Add(New Separator)
    gridKeuze.ContextMenu.Items.Add(mnuLijnOpenen)
    gridKeuze.ContextMenu.Items.Add(mnuHoger)
    gridKeuze.ContextMenu.Items.Add(mnuLager)
    gridKeuze.ContextMenu.Items.Add(mnuInvoegstop)
    gridKeuze.ContextMenu.Items.Add(mnuDupliceer)
    gridKeuze.ContextMenu.Items.Add(mnuKopieer)
    gridKeuze.ContextMenu.Items.Add(mnuPlak)
    gridKeuze.ContextMenu.Items.Add(mnuVerwijder)
    gridKeuze.ContextMenu.Items.Add(mnuLijnWijzigen)
    ' Opening runs before the menu is shown, so every item carries the line selected at that
    ' moment.
    AddHandler gridKeuze.ContextMenu.Opening, AddressOf UpdateMenus

    AddHandler Me.FindControl(Of Button)("BtnVersturen").Click,
      Async Sub(sender As System.Object, e As RoutedEventArgs)
        Await VersturenAsync()
      End Sub
    AddHandler Me.FindControl(Of Button)("BtnTekenen").Click,
      Async Sub(sender As System.Object, e As RoutedEventArgs)
        Await LatenTekenenAsync()
      End Sub
    AddHandler Me.FindControl(Of Button)("BtnBestanden").Click, AddressOf OnBestandenTonen

    AddHandler Me.FindControl(Of ScrollViewer)("InhoudScroll").SizeChanged,
      Sub(sender As System.Object, e As SizeChangedEventArgs) PasHoogteAan()

    AddHandler Me.KeyDown,
      Async Sub(s As System.Object, e As KeyEventArgs)
        ' Cases are tested in order and only the first match runs; keys that match none stay
        ' unhandled and keep bubbling.
        Select Case True
          Case e.IsCopy
            Await KopieerGekozenAsync()
            e.Handled = True

          ' The modifiers must be exactly Control, so Ctrl+Shift+V does not paste lines.
          Case e.KeyModifiers = KeyModifiers.Control AndAlso
                 e.Key = Key.V
            PlakLijnen
            e.Handled = True

          Case e.IsDuplicate
            DupliceerGekozen
            e.Handled = True

          ' Ctrl+Enter opent de gekozen lijn
          Case e.IsCtrlEnter
            ' Uses the line last handed to the open-line menu item by UpdateMenus.
            Await OpenLijnAsync(TryCast(mnuLijnOpenen.DataContext, LijnRij))
            e.Handled = True

          Case e.IsPageDown
            ' lijn toevoegen: focus op het artikelveld
            Me.FindControl(Of ZoekVak)("ArtikelZoeker").Focus2
            e.Handled = True
        End Select
      End Sub

    ' Window-wide keys for this document go to DocumentToets.
    VensterToetsen.Koppel(Me, AddressOf DocumentToets)

    KoppelStapknoppen
    KoppelBladeren

    If _bron IsNot Nothing Then
      ' The bron can start its own actions; they go through the same BronactieAsync as its entries
      ' in the gear menu.
      _bron.Uitvoeren = Function(a As Bronactie) BronactieAsync(a)
    End If

    ' Any edit in these text fields or combo boxes marks the document as changed.
    For Each veld As String In
           {"TxtReferentie", "TxtOpmerking1", "TxtOpmerking2", "TxtEmail"}
      AddHandler Me.FindControl(Of TextBox)(veld).TextChanged,
        Sub(sender As System.Object, e As TextChangedEventArgs) Gewijzigd()
    Next
    For Each kies As String In {"CmbAdres", "CmbContact", "CmbStatus"}
      AddHandler Me.FindControl(Of ComboBox)(kies).SelectionChanged,
        Sub(sender As System.Object, e As SelectionChangedEventArgs) Gewijzigd()
    Next
    ' A second handler on CmbContact; while _vullen is set, filling the form leaves the stored
    ' e-mail untouched.
    AddHandler Me.FindControl(Of ComboBox)("CmbContact").SelectionChanged,
      Sub(sender As System.Object, e As SelectionChangedEventArgs)
        If _vullen Then Exit Sub
        Dim contactNaam = TryCast(Me.FindControl(Of ComboBox)(
                                      "CmbContact").SelectedItem,
                                  String)
        ' The first contact with the chosen name wins; a contact without an e-mail leaves TxtEmail
        ' as it is.
        Dim contact = _contacten.FirstOrDefault(Function(c) c.Naam =
                                                              contactNaam)
        If contact IsNot Nothing AndAlso
           contact.Email <> "" Then Velden.Zet(Me, "TxtEmail",
                                               contact.Email)
      End Sub

    If _bron IsNot Nothing Then
      ' The extra content gets Gewijzigd so its own fields can mark the document as changed.
      Me.FindControl(Of ContentControl)("Extra").Content =
        _bron.MaakExtra(AddressOf Gewijzigd)
      Me.FindControl(Of TextBlock)("TxtUitleg").Text = _bron.Uitleg
      Me.FindControl(Of TextBlock)("TxtExtraTitel").Text = _bron.ExtraTitel
      ' The PDF button only shows for sources that have a PDF kind.
      Me.FindControl(Of Button)("BtnPdf").IsVisible = _bron.PdfSoort.HasValue
      Me.FindControl(Of TextBlock)("LblDatum").Text = _bron.DatumLabel
      Me.FindControl(Of TextBlock)("LblReferentie").Text = _bron.ReferentieLabel
      Me.FindControl(Of TextBlock)("LblOpmerking1").Text = _bron.Opmerking1Label
      Dim lblOpmerking2 = Me.FindControl(Of TextBlock)("LblOpmerking2")
      lblOpmerking2.Text = _bron.Opmerking2Label
      lblOpmerking2.IsVisible = _bron.Opmerking2Label <> ""
      ' een bron kan een hoger vak voor de eerste opmerking vragen, dan
      ' met meerdere regels en woordafbreking
      If _bron.Opmerking1Hoogte > 0 Then
        Dim txtOpmerking1 = Me.FindControl(Of TextBox)("TxtOpmerking1")
        txtOpmerking1.AcceptsReturn = True
        txtOpmerking1.TextWrapping = TextWrapping.Wrap
        txtOpmerking1.Height = _bron.Opmerking1Hoogte
        txtOpmerking1.VerticalContentAlignment = VerticalAlignment.Top
      End If
      ' The compact header is built after the labels above have been filled.
      If _bron.CompacteKop Then BouwCompacteKop

      Dim btnExtraLijn = Me.FindControl(Of Button)("BtnLijnExtra")
      btnExtraLijn.Content = _bron.LijnKnopTekst
      btnExtraLijn.IsVisible = _bron.LijnKnopTekst <> ""
      ' All trailing ellipses are removed before " toevoegen (Ctrl+U)" is appended to the button
      ' text.
      ToolTip.SetTip(btnExtraLijn,
                     VtF($"{Vt(_bron.LijnKnopTekst).TrimEnd("…"c)} toevoegen (Ctrl+U)"))
      AddHandler btnExtraLijn.Click,
        Async Sub(s As Object, e As RoutedEventArgs)
          Await LijnKnopAsync()
          ' After a line is added through this button, the document is marked as changed.
          Gewijzigd
        End Sub

      ' de opties van de bron plus de acties: marge, kopiëren naar een nieuw
      ' document, de versiegeschiedenis, de acties van de bron, naar het
      ' project en doorboekingen verwijderen
      Dim opties = _bron.Opties
      Dim acties = _bron.ExtraActies
      Dim versieSoort =
        Versiegeschiedenis.VersieSoort(_bron.ProjectSoort(Nothing))
      ' Gear actions in order: margin, copy to a new document, history, the source's own actions,
      ' to the project, remove posting; the ones with a condition are only added when it holds.
      Dim alleActies As New List(Of Documentactie)
      ' The margin action needs services and is left out when cost prices are hidden.
      If _diensten IsNot Nothing AndAlso Not _diensten.KostprijzenVerborgen Then
        alleActies.Add(New Documentactie With {
                       .Tekst = "Marge en kostprijzen…",
                       .Uitleg = "Verkoop, kost en marge van dit " &
                                 "document, per lijn; lijnen onder de " &
                                 "kostprijs en zonder kostprijs " &
                                 "bovenaan (zoals Inlichtingen en " &
                                 "Controle prijzen in TALTENIX).",
                       .Actie = AddressOf MargeAsync})
      End If
      alleActies.Add(New Documentactie With {
                     .Tekst = "Kopiëren naar een nieuw document…",
                     .Uitleg = "Een nieuwe factuur, leveringsbon, " &
                               "verkoopofferte, orderbevestiging of " &
                               "werkbon voor dezelfde klant, met " &
                               "dezelfde lijnen, referentie en " &
                               "opmerkingen. Zonder koppeling: de lijnen " &
                               "zijn nieuw (doorboeken doe je met de " &
                               "acties).",
                     .Actie = AddressOf KopieerNaarNieuwAsync})
      ' History is only offered when the project kind maps to a non-empty version kind.
      If versieSoort <> "" Then
        alleActies.Add(New Documentactie With {
                       .Tekst = "Geschiedenis (wie wijzigde wat)…",
                       .Uitleg = "Alle versies van dit document, ook " &
                                 "wijzigingen in TALTENIX: wie, wanneer, wat " &
                                 "er veranderde, en terugzetten naar een " &
                                 "vorige versie.",
                       .Actie = AddressOf GeschiedenisAsync})
      End If
      For Each actie As Bronactie In acties
        ' Each lambda binds its own Bronactie through this local copy.
        Dim a = actie
        alleActies.Add(New Documentactie With {.Tekst = a.Tekst,
                                               .Uitleg = a.Uitleg,
                                               .Actie = Function() BronactieAsync(a)})
      Next
      If _bron.NaarProjectMogelijk Then
        ' de lijnen naar het project (de nacalculatie)
        alleActies.Add(New Documentactie With {
                       .Tekst = "Naar het project (nacalculatie)…",
                       .Uitleg = "De lijnen naar de opvolging van het " &
                                 "project van dit document, zoals " &
                                 "Doorboeken › Project in TALTENIX.",
                       .Actie = AddressOf NaarProjectAsync})
      End If

      If _bron.DoorboekSoort IsNot Nothing Then
        alleActies.Add(New Documentactie With {
                       .Tekst = "Doorboeking verwijderen…",
                       .Uitleg = "De doorboeking van de gekozen lijn " &
                                 "verwijderen, zodat je ze opnieuw kan " &
                                 "doorboeken (zoals in TALTENIX).",
                       .Actie = AddressOf DoorboekingVerwijderenAsync})
      End If

      ' The last argument is the creation right on the source's menu; without services it is
      ' False.
      Me.FindControl(Of ContentControl)("Opties").Content =
        Documentopties.Tandwiel(_diensten, opties, alleActies,
                                _diensten IsNot Nothing AndAlso _diensten.Mag(_bron.MenuId, Toegang.Creatie))
    End If

    AddHandler Me.FindControl(Of CalendarDatePicker)(
               "DatDatum").SelectedDateChanged,
               Sub()
                 ' Changes made while the form is being filled are ignored.
                 If _vullen Then Exit Sub
                 Dim datum = Me.FindControl(Of CalendarDatePicker)(
                             "DatDatum").SelectedDate
                 ' Only a chosen date is passed to the bron; clearing the date still marks the
                 ' document as changed.
                 If datum IsNot Nothing Then _bron?.DatumGewijzigd(datum.Value)
                 Gewijzigd
               End Sub

    ZetZoekers
    If _diensten IsNot Nothing Then
      ' Loading is posted so it runs after the constructor returns and all handlers are in place.
      Dispatcher.UIThread.Post(
        Async Sub()
          Await LaadAsync()
        End Sub)
    End If
  End Sub

  ''' <summary>Geeft elk item van het lijnenmenu de gekozen lijn mee, net voor het menu opengaat.</summary>
  Private Sub UpdateMenus(sender As Object, e As System.ComponentModel.CancelEventArgs)
    ' Anything other than a LijnRij, including no selection, gives Nothing, so the open-line item
    ' then does nothing.
    Dim lijn = TryCast(Me.FindControl(Of DataGrid)("GridLijnen").SelectedItem, LijnRij)
    ' OfType skips the separator, which has no DataContext to set.
    For Each item As MenuItem In DirectCast(sender, ContextMenu).Items.OfType(Of MenuItem)
      item.DataContext = lijn
    Next
  End Sub

End Class
