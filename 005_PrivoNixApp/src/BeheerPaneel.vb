' Builds the management panel's screen from a BeheerDefinitie: a search column on the left (filter
' lists, search box, count, grid) and a card column on the right (action buttons, title, message,
' scrolling card). Which lists, columns and buttons appear depends on the definition's flags and
' on the user's rights checked through Mag. Typing does not search at once: it restarts the _pauze
' timer. Filter turns the current control state into a BeheerFilter capped at Maximum rows. Grid
' selection leads to RijGekozenAsync, the buttons and Ctrl+S to NieuwAsync, VerwijderAsync and
' BewaarAsync, and Leeg resets the card to its empty prompt.
Imports System.Globalization
Imports System.Threading
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Aanmelding
Imports PrivoNix.Beheer
Imports PrivoNix.Etiketten
Imports PrivoNix.Relaties

Partial Public Class BeheerPaneel
    Inherits UserControl

    ''' <summary>
    ''' Returns the root grid and wires every event handler on the shared controls, so each extra
    ''' call would attach the handlers a second time.
    ''' </summary>
    Private Function Bouw() As Control

        ' Only a large table gets the longer hint listing the searchable fields.
        _zoek.Watermark =
            If(_definitie.GroteTabel,
               "Zoek op code, tweede code, referentie of woorden uit de omschrijving…",
               "Zoeken…")
        ' Each keystroke restarts the pause timer, so a search runs only once typing stops.
        AddHandler _zoek.TextChanged, Sub() Herstart()
        ' Down or Enter moves focus from the search box to the grid, but only once results are
        ' bound; otherwise the key is left unhandled.
        AddHandler _zoek.KeyDown, Sub(s, e)
                                      If e.Key = Key.Down OrElse e.Key = Key.Enter Then
                                          If _grid.ItemsSource IsNot Nothing Then
                                              ' Selecting row 0 raises SelectionChanged, so Down
                                              ' or Enter on a fresh result list also opens its
                                              ' first row.
                                              If _grid.SelectedItem Is Nothing Then _grid.SelectedIndex = 0
                                              _grid.Focus()
                                              e.Handled = True
                                          End If
                                      End If
                                  End Sub
        _aantal.Classes.Add("Muted")
        _aantal.Margin = New Thickness(0, 0, 0, 6)

        ' Keuzelijsten boven de kolommen: type (enkel bij samenstellingen),
        ' catalogus en groep.
        Dim rij As New Grid With {
        .ColumnDefinitions = New ColumnDefinitions("Auto,*,*"),
        .Margin = New Thickness(0, 0, 0, 10)}
        ' Column layout: composites put type in the Auto column 0 and catalogue in column 1, with
        ' no group list. Otherwise catalogue plus group gives catalogue in column 1 and group in
        ' column 2 with a 10 px gap. Group alone takes columns 1–2 with no gap, leaving the Auto
        ' column empty.
        If _definitie.Soort = BeheerSoort.Samenstellingen Then
            rij.Children.Add(Ouder.Los(_cmbType))
            _cmbCatalogus.Margin = New Thickness(10, 0, 0, 0)
            Grid.SetColumn(_cmbCatalogus, 1)
            rij.Children.Add(Ouder.Los(_cmbCatalogus))
        Else
            If _definitie.MetCatalogus Then
                Grid.SetColumn(_cmbCatalogus, 1)
                rij.Children.Add(Ouder.Los(_cmbCatalogus))
            End If
            If _definitie.MetGroep Then
                _cmbGroep.Margin = New Thickness(If(_definitie.MetCatalogus, 10, 0), 0, 0, 0)
                Grid.SetColumn(_cmbGroep, If(_definitie.MetCatalogus, 2, 1))
                Grid.SetColumnSpan(_cmbGroep, If(_definitie.MetCatalogus, 1, 2))
                rij.Children.Add(Ouder.Los(_cmbGroep))
            End If
        End If
        ' Hides the row when no list was added, so it takes no height.
        rij.IsVisible = rij.Children.Count > 0
        ' A wide card leaves less room for the list, hence the narrower Code and Omschrijving
        ' columns.
        _grid.Columns.Add(Kolom.Tekst("Code", "Code", If(_definitie.BredeFiche, 130, 160), 0, Nothing))
        _grid.Columns.Add(Kolom.Lang("Omschrijving", "Omschrijving", If(_definitie.BredeFiche, 120, 160), Nothing, 2, False))
        ' Binding names follow the index in the definition, not the visible position. If the
        ' second of three columns is a hidden cost column, the grid binds Extra1 and Extra3.
        For i = 0 To _definitie.Kolommen.Count - 1
            Dim k = _definitie.Kolommen(i)
            ' Beperkte gebruiker: een Kost-kolom staat niet in de lijst.
            If k.Kost AndAlso _diensten.KostprijzenVerborgen Then Continue For
            ' Amount columns are right-aligned and 96 wide; all other extra columns are 72-wide
            ' text.
            _grid.Columns.Add(
            If(k.Bedrag,
               Kolom.Rechts(VertaalFuncties.Vt(k.Label, "kolom"), "Extra" & (i + 1), Nothing, 96, False),
               Kolom.Tekst(VertaalFuncties.Vt(k.Label, "kolom"), "Extra" & (i + 1), 72, 0, Nothing)))
        Next

        ' Een klik op een rij opent de kaart.
        AddHandler _grid.SelectionChanged, Async Sub(s, e)
                                               ' A cleared selection or a row of another type
                                               ' makes RijGekozenAsync stop without opening a fiche.
                                               Await RijGekozenAsync()
                                           End Sub

        ' Rows: filter lists, search box, result count, then the grid filling the rest.
        Dim zoekrijen As New Grid With {
        .RowDefinitions = New RowDefinitions("Auto,Auto,Auto,*")}
        zoekrijen.Children.Add(rij)
        Grid.SetRow(_zoek, 1)
        _zoek.Margin = New Thickness(0, 0, 0, 8)
        zoekrijen.Children.Add(Ouder.Los(_zoek))
        Grid.SetRow(_aantal, 2)
        zoekrijen.Children.Add(Ouder.Los(_aantal))
        Grid.SetRow(_grid, 3)
        zoekrijen.Children.Add(Ouder.Los(_grid))

        ' De kop: titel en uitleg.
        _titel.Classes.Add("SectionTitle")
        _titel.FontSize = 20
        _onder.Classes.Add("Muted")
        _btnNieuw.Classes.Add("Secondary")
        _btnKopie.Classes.Add("Secondary")
        _btnVerwijder.Classes.Add("Ghost")
        _btnBewaar.Classes.Add("Primary")
        _btnBewaar.Classes.Add("Bewaar")
        ToolTip.SetTip(_btnBewaar, "Bewaren (Ctrl+S)")
        ' Nieuw and Kopie share NieuwAsync; True asks for a copy of the open card.
        AddHandler _btnNieuw.Click, Async Sub(s, e) Await NieuwAsync(False)
        AddHandler _btnKopie.Click, Async Sub(s, e) Await NieuwAsync(True)
        AddHandler _btnVerwijder.Click, Async Sub(s, e) Await VerwijderAsync()
        AddHandler _btnBewaar.Click, Async Sub(s, e) Await BewaarAsync()
        ' Ctrl+S bewaart de kaart.
        AddHandler KeyDown, Async Sub(s, e)
                                ' Ignores keys already handled elsewhere and anything pressed
                                ' without Ctrl.
                                If e.Handled OrElse Not e.KeyModifiers.HasFlag(KeyModifiers.Control) Then Return
                                If e.Key = Key.S Then
                                    e.Handled = True
                                    ' A held or repeated Ctrl+S cannot start a second save while
                                    ' one is still awaited. The Finally clears the flag even when
                                    ' saving throws.
                                    If _bewaarToets Then Return
                                    _bewaarToets = True
                                    Try
                                        Await BewaarAsync()
                                    Finally
                                        _bewaarToets = False
                                    End Try
                                End If
                            End Sub

        ' De knoppen: verwijderen eerst, dan kopiëren, nieuw, bewaren.
        Dim knoppen As New StackPanel With {
        .Orientation = Avalonia.Layout.Orientation.Horizontal,
        .Spacing = 8,
        .VerticalAlignment = Avalonia.Layout.VerticalAlignment.Top}
        ' Price update is offered only for articles, to users who may edit, and only when cost
        ' prices are visible to them.
        If _definitie.Soort = BeheerSoort.Artikels AndAlso Mag(Toegang.Muteren) AndAlso Not _diensten.KostprijzenVerborgen Then
            Dim btnPrijs As New Button With {.Content = "Prijzen bijwerken…"}
            btnPrijs.Classes.Add("Ghost")
            ToolTip.SetTip(btnPrijs, "De prijzen van een leverancier overnemen uit zijn catalogus; " &
               "de artikels die hem volgen, volgen mee. Je ziet eerst wat er verandert.")
            ' The supplier list comes from _lijsten, so this click relies on it having been
            ' filled.
            AddHandler btnPrijs.Click, Async Sub(s, e) Await PrijzenBijwerken.ToonAsync(Me, _diensten, _lijsten.Van("leverancier"))
            knoppen.Children.Add(btnPrijs)
        End If
        If _definitie.Soort = BeheerSoort.Artikels Then
            Dim mnuEtiket As New MenuFlyout
            Dim mEen As New MenuItem With {.Header = "Etiket van dit artikel…"}
            Dim mAlle As New MenuItem With {.Header = "Etiketten van alle gevonden artikels…"}
            AddHandler mEen.Click, AddressOf PrintLabelsClick
            AddHandler mAlle.Click, Sub(s, e)
                                        ' Takes every row currently in the result list, at most
                                        ' Maximum. When nothing is bound, or the source is not
                                        ' BeheerRij rows, ids is empty and nothing opens.
                                        Dim ids = If(TryCast(_grid.ItemsSource, IEnumerable(Of BeheerRij)),
                                                     Enumerable.Empty(Of BeheerRij)()) _
                                                  .Select(Function(r) r.Id).ToList
                                        If ids.Count > 0 Then OpenEtiketten(ids,
                                            VertaalFuncties.VtF($"{ids.Count} gevonden artikels"))
                                    End Sub
            mnuEtiket.Items.Add(mEen)
            mnuEtiket.Items.Add(mAlle)
            Dim btnEtiket As New Button With {.Content = "Etiketten ▾", .Flyout = mnuEtiket}
            btnEtiket.Classes.Add("Ghost")
            ToolTip.SetTip(btnEtiket, "Etiketten afdrukken (rek, magazijn, labelprinter) " &
               "met een ontwerp uit Beheer › Lay-outs.")
            knoppen.Children.Add(btnEtiket)
        End If
        ' Button order left to right: delete, copy, new, save.
        knoppen.Children.Add(Ouder.Los(_btnVerwijder))
        knoppen.Children.Add(Ouder.Los(_btnKopie))
        knoppen.Children.Add(Ouder.Los(_btnNieuw))
        knoppen.Children.Add(Ouder.Los(_btnBewaar))
        Dim onderdeel As New StackPanel With {.Spacing = 2}
        onderdeel.Children.Add(Ouder.Los(_titel))
        onderdeel.Children.Add(Ouder.Los(_onder))
        ' The header stacks the right-aligned buttons above the title and explanation.
        knoppen.HorizontalAlignment = HorizontalAlignment.Right
        Dim kop As New StackPanel With {.Spacing = 10, .Margin = New Thickness(0, 0, 0, 12)}
        kop.Children.Add(knoppen)
        kop.Children.Add(onderdeel)
        _titel.TextWrapping = TextWrapping.Wrap
        _melding.Classes.Add("Uitleg")
        _melding.Child = Ouder.Los(_meldingTekst)
        _scroll.Content = Ouder.Los(_kaart)
        _scroll.Padding = New Thickness(0, 0, 14, 0)
        ' Header and message size to content; the scrolling card takes the remaining height.
        Dim rechter As New Grid With {
        .RowDefinitions = New RowDefinitions("Auto,Auto,*")}
        rechter.Children.Add(kop)
        Grid.SetRow(_melding, 1)
        rechter.Children.Add(Ouder.Los(_melding))
        Grid.SetRow(_scroll, 2)
        rechter.Children.Add(_scroll)

        ' Zoekpaneel (links) en invulblad (rechts), naast elkaar.
        Dim geheel As New Grid With {
        .ColumnDefinitions =
            New ColumnDefinitions(If(_definitie.BredeFiche, "1*,24,2*", "3*,24,2*"))}
        zoekrijen.MinWidth = If(_definitie.BredeFiche, 320, 420)
        geheel.Children.Add(zoekrijen)
        Grid.SetColumn(rechter, 2)
        geheel.Children.Add(rechter)
        Return geheel

    End Function

    ''' <summary>
    ''' Prepends an entry with Waarde 0 and the given text. 0 is also what Filter sends for a hidden
    ''' catalogue list.
    ''' </summary>
    Private Shared Function MetAlle(tekst As String,
                                    lijst As IEnumerable(Of Keuze)) As List(Of Keuze)

        Dim keuzes As New List(Of Keuze)({New Keuze With {.Waarde = 0,
                                                         .Tekst = tekst}})
        keuzes.AddRange(lijst)
        Return keuzes

    End Function

    ''' <summary>
    ''' Asks for one label per article id, each with quantity 1. The view factory goes to GaMetTerug
    ''' with the enclosing BeheerView, or this panel when no such ancestor exists.
    ''' </summary>
    Private Sub OpenEtiketten(ids As IEnumerable(Of Integer), bron As String)

        Dim context As New ArticleLabelContext With {.Panel = Me, .TitleSuffix = bron}
        context.Questions = ids.Select(Function(i) New EtiketVraag With {.ArtId = i, .Aantal = 1}).ToList()
        Dim ouderView As Control = Avalonia.VisualTree.VisualExtensions.FindAncestorOfType(Of BeheerView)(Me, False)
        _diensten.GaMetTerug(AddressOf context.CreateView, If(ouderView, Me))

    End Sub

    Partial Private NotInheritable Class ArticleLabelContext
        Public Questions As List(Of EtiketVraag)
        Public TitleSuffix As String
        Public Panel As BeheerPaneel

        ''' <summary>
        ''' The view gets a function, not data: labels are fetched per requested price, using the
        ''' Questions list held by this context.
        ''' </summary>
        Public Function CreateView() As Control
            Return New EtikettenView(Panel._diensten, Function(prijs) Panel._diensten.Etiketten.ArtikelsAsync(Questions, prijs), TitleSuffix)
        End Function
    End Class

    ''' <summary>
    ''' Rights are checked against the menu entry of this panel's definition.
    ''' </summary>
    Private Function Mag(nodig As Toegang) As Boolean
        Return _diensten.Mag(_definitie.MenuId, nodig)
    End Function

    Private Function MagSamenstelling() As Boolean
        Return Mag(Toegang.Muteren)
    End Function

    ' ============================================================
    '  Zoeken en lezen
    ' ============================================================
    Private ReadOnly _diensten As Diensten
    Private ReadOnly _definitie As BeheerDefinitie

    ' De keuzelijsten (leveranciers, klanten, groepen…) worden parallel geladen.
    Private ReadOnly _lijstenTask As Task(Of BeheerKeuzelijsten)
    ''' <summary>
    ''' Filled from _lijstenTask; read when building filter lists and by the price-update button.
    ''' </summary>
    Private _lijsten As BeheerKeuzelijsten

    Private _bezig As CancellationTokenSource
    Private _bewaarToets As Boolean
    ''' <summary>
    ''' Upper bound on rows per search, passed to every filter.
    ''' </summary>
    Private Const Maximum As Integer = 500

    ''' <summary>
    ''' Stop followed by Start resets the interval, so only the last keystroke in a burst triggers
    ''' the search.
    ''' </summary>
    Private Sub Herstart()
        _pauze.Stop()
        _pauze.Start()
    End Sub

    ''' <summary>
    ''' A null search text becomes empty, and the catalogue counts only while its list is visible.
    ''' For composites, a type choice of 0 becomes 1 and a choice of 3 stays 3; every other kind
    ''' always sends type 1.
    ''' </summary>
    Private Function Filter() As BeheerFilter
        Return New BeheerFilter With {
            .Tekst = If(_zoek.Text, ""),
            .Maximum = Maximum,
            .CatalogusId = If(_cmbCatalogus.IsVisible, Gekozen(_cmbCatalogus), 0),
            .GroepId = Gekozen(_cmbGroep),
            .GroepType = If(_definitie.Soort = BeheerSoort.Samenstellingen,
                            Math.Max(1, Gekozen(_cmbType)), 1)
        }
    End Function

    ' ============================================================
    '  De kaart
    ' ============================================================

    Private _fiche As BeheerFiche
    Private _metSamenstelling As Boolean
    Private _vullen As Boolean
    Private _vorigeRij As BeheerRij
    Private _terugzetten As Boolean
    Private _samenKaart As Border
    Private _samenTotaal As TextBlock
    ''' <summary>
    ''' Fixed Belgian-Dutch culture, independent of the machine's settings.
    ''' </summary>
    Private Shared ReadOnly NL As CultureInfo = CultureInfo.GetCultureInfo("nl-BE")

    ''' <summary>
    ''' Clears the open card and its fields and shows the definition's title and a prompt. Save,
    ''' copy and delete are hidden because there is no card to act on.
    ''' </summary>
    Private Sub Leeg()

        _fiche = Nothing
        _velden.Clear()
        _kaart.Children.Clear()
        _titel.Text = _definitie.Titel
        ' The "or make a new one" hint is added only for users with the add right; others get a
        ' plain full stop.
        _onder.Text = VertaalFuncties.Vt(_definitie.Uitleg) & Environment.NewLine & Environment.NewLine &
                VertaalFuncties.VtF($"Kies links een {VertaalFuncties.Vt(_definitie.Enkelvoud, "een")}") &
                If(Mag(Toegang.Toevoegen), VertaalFuncties.Vt(", of maak met ‘Nieuw’ een nieuw(e)."), ".")
        _btnBewaar.IsVisible = False
        _btnKopie.IsVisible = False
        _btnVerwijder.IsVisible = False

    End Sub

End Class
