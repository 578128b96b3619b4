' Shows a screen for managing stock locations and their places, with a location grid on the left
' and an edit card on the right. Selecting a row in the location grid runs Toon, which rebuilds
' the card from long-lived input controls and then posts a load of that location's places into the
' second grid. The save and delete handlers call Voorraadbeheer and then reload through LaadAsync
' or LaadPlaatsenAsync, passing the id to select again. _huidig and _plHuidig hold the location
' and place being edited. Every change action is built only when the user holds change rights on
' option 59.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Aanmelding
Imports PrivoNix.Voorraad

''' <summary>
''' Beheer van de locaties en hun plaatsen waar voorraad ligt (optie 59).
''' Een locatie of plaats met voorraad valt niet te verwijderen.
''' </summary>
Public Class LocatiesView
    Inherits UserControl

    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Screen to return to, taken once from the services at construction; when it is Nothing the
    ''' back button opens a new VoorraadView instead.
    ''' </summary>
    Private ReadOnly _terugNaar As Control
    ''' <summary>
    ''' Permission to change and delete on option 59. It decides whether the action buttons are
    ''' built and whether the inputs are enabled.
    ''' </summary>
    Private ReadOnly _magWijzigen As Boolean
    Private ReadOnly _locGrid As DataGrid = New DataGrid With {
        .AutoGenerateColumns = False, .SelectionMode = DataGridSelectionMode.Single, .IsReadOnly = True}
    Private ReadOnly _plGrid As DataGrid = New DataGrid With {
        .AutoGenerateColumns = False, .SelectionMode = DataGridSelectionMode.Single, .IsReadOnly = True,
        .MinHeight = 160, .MaxHeight = 280}
    ''' <summary>
    ''' The inputs below are created once and moved into each freshly built card, so what the user
    ''' typed lives in these fields and not in the card.
    ''' </summary>
    Private ReadOnly _naam As TextBox = New TextBox With {.HorizontalAlignment = HorizontalAlignment.Stretch}
    Private ReadOnly _standaard As New CheckBox With {.Content = "Standaardlocatie (voor nieuwe voorraad)"}
    Private ReadOnly _voorkeur As New CheckBox With {.Content = "Voorkeurslocatie"}
    Private ReadOnly _voertuig As New CheckBox With {.Content = "Voertuig (bestelwagen)"}
    Private ReadOnly _zonderMin As New CheckBox With {.Content = "Niet meetellen voor minimum/bestelvoorstel"}
    Private ReadOnly _ookPlaatsen As New CheckBox With {.Content = "…ook voor alle plaatsen van deze locatie"}
    Private ReadOnly _plNaam As TextBox = New TextBox With {
        .HorizontalAlignment = HorizontalAlignment.Stretch, .Watermark = "bv. Rek A3"}
    Private ReadOnly _plZonderMin As New CheckBox With {.Content = "Niet meetellen voor minimum"}
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _plMelding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _fiche As StackPanel = New StackPanel With {.Spacing = 10}

    Private _locaties As New List(Of Locatie)
    Private _plaatsen As New List(Of Plaats)
    ''' <summary>
    ''' Location shown in the card. Id 0 marks a new, unsaved location; Nothing means none is shown,
    ''' for example after a delete.
    ''' </summary>
    Private _huidig As Locatie
    ''' <summary>
    ''' Place picked in the places grid. It is Nothing when nothing is selected, which blocks
    ''' renaming and deleting a place.
    ''' </summary>
    Private _plHuidig As Plaats

    Public Sub New(diensten As Diensten, Optional kies As Integer = 0)
        _diensten = diensten
        _terugNaar = diensten.NeemTerug()
        _magWijzigen = _diensten.Mag(59, Toegang.WijzigenVerwijderen)
        _melding.TextWrapping = TextWrapping.Wrap
        _plMelding.TextWrapping = TextWrapping.Wrap

        Dim terug As New Button With {
            .Content = If(_terugNaar IsNot Nothing, "← Terug", "← Voorraad"),
            .VerticalAlignment = VerticalAlignment.Top,
            .Margin = New Thickness(0, 0, 12, 0)
        }
        terug.Classes.Add("Terug")
        AddHandler terug.Click, Sub(s, e) _diensten.Ga(If(_terugNaar, New VoorraadView(_diensten)))

        Dim koppen As New StackPanel With {.Spacing = 4}
        koppen.Children.Add(Kaart.CreateTextBlock("Locaties", "PageTitle"))
        Dim ondertitel As TextBlock = Kaart.CreateTextBlock(
            "Magazijnen, werven en bestelwagens waar voorraad ligt, met hun plaatsen. " &
            "Een locatie of plaats met voorraad kan je niet verwijderen.", "PageSubtitle")
        ondertitel.TextWrapping = TextWrapping.Wrap
        koppen.Children.Add(ondertitel)

        Dim balk As New Grid With {
            .ColumnDefinitions = New ColumnDefinitions("Auto,*,Auto"), .Margin = New Thickness(0, 0, 0, 12)}
        balk.Children.Add(terug)
        Grid.SetColumn(koppen, 1)
        balk.Children.Add(koppen)
        If _magWijzigen Then
            Dim nieuw As New Button With {
                .Content = "Nieuwe locatie", .VerticalAlignment = VerticalAlignment.Top}
            nieuw.Classes.Add("Primary")
            ' Clears the grid selection first, so that picking the same row again afterwards still
            ' raises SelectionChanged and shows it.
            AddHandler nieuw.Click, Sub(s, e)
                                        _locGrid.SelectedItem = Nothing
                                        Toon(New Locatie())
                                        _naam.Focus()
                                    End Sub

            Dim imp As New Button With {
                .Content = "Importeren…", .VerticalAlignment = VerticalAlignment.Top}
            imp.Classes.Add("Secondary")
            ToolTip.SetTip(imp, "Locaties en hun plaatsen (rekken, vakken) in één keer inlezen " &
                                "uit Excel of CSV. Eerst zie je wat nieuw is; bestaande blijven " &
                                "zoals ze zijn.")
            ' After a successful import, reloads the list and selects the current location again;
            ' with no current location, 0 selects nothing.
            AddHandler imp.Click, Async Sub(s, e)
                                      If Await LocatiesImport.ImporteerAsync(Me, _diensten) Then _
                                          Await LaadAsync(If(_huidig?.Id, 0))
                                  End Sub

            Dim model As New Button With {
                .Content = "Voorbeeldbestand", .VerticalAlignment = VerticalAlignment.Top}
            model.Classes.Add("Ghost")
            ToolTip.SetTip(model, "Een CSV met de juiste kolommen " &
                                  "(Locatie, Plaats, Voertuig, Geen minimum) om in Excel " &
                                  "in te vullen.")
            AddHandler model.Click, Sub(s, e) LocatiesImport.OpenVoorbeeld()

            Dim knoppen As New StackPanel With {
                .Orientation = Orientation.Horizontal, .Spacing = 8,
                .VerticalAlignment = VerticalAlignment.Top}
            knoppen.Children.Add(model)
            knoppen.Children.Add(imp)
            knoppen.Children.Add(nieuw)
            Grid.SetColumn(knoppen, 2)
            balk.Children.Add(knoppen)
        End If

        _locGrid.Columns.Add(Kolom.Lang(Vt("Locatie", "voorraad"), "Naam", 160, Nothing, 2.0, False))
        _locGrid.Columns.Add(Kolom.Badge(Of Locatie)("", AddressOf Kenmerk, 90))
        _locGrid.Columns.Add(Kolom.Rechts("Artikels", "AantalArtikels", "{0:#,##0}", 60, False))
        If Not diensten.KostprijzenVerborgen Then _
            _locGrid.Columns.Add(Kolom.Rechts("Waarde", "Waarde", "{0:€ #,##0}", 85, False))
        ' Toon runs only for a real Locatie, so clearing the selection, as the Nieuwe locatie
        ' button does, leaves the card unchanged.
        AddHandler _locGrid.SelectionChanged, Sub(s, e)
                                                  Dim l As Locatie = TryCast(_locGrid.SelectedItem, Locatie)
                                                  If l IsNot Nothing Then Toon(l)
                                              End Sub

        _plGrid.Columns.Add(Kolom.Lang("Plaats", "Naam", 120, Nothing, 2.0, False))
        _plGrid.Columns.Add(Kolom.Badge(Of Plaats)(
            "", Function(p) If(p.ZonderMinimum, "geen minimum", ""), 100))
        _plGrid.Columns.Add(Kolom.Rechts("Voorraadrijen", "InGebruik", "{0:#,##0}", 95, False))
        AddHandler _plGrid.SelectionChanged, AddressOf PlaatsGekozen

        Dim werkplek As New Grid With {
            .ColumnDefinitions = New ColumnDefinitions("1.4*,16,*"),
            .RowDefinitions = New RowDefinitions("Auto,*")}
        werkplek.Children.Add(balk)
        Grid.SetColumnSpan(balk, 3)
        Grid.SetRow(_locGrid, 1)
        werkplek.Children.Add(_locGrid)
        Dim fichePlek As New ScrollViewer With {.Content = _fiche}
        Grid.SetRow(fichePlek, 1)
        Grid.SetColumn(fichePlek, 2)
        werkplek.Children.Add(fichePlek)
        Content = werkplek

        _fiche.Children.Add(Kaart.CreateTextBlock("Kies links een locatie.", "Muted"))
        ' The constructor cannot await, so the first load is posted to the UI thread and runs
        ' after construction. kies preselects that location id, and 0 selects none.
        Dispatcher.UIThread.Post(
            Async Sub()
                Await LaadAsync(kies)
            End Sub)
    End Sub

    ''' <summary>
    ''' Builds the badge text from the flags in a fixed order. For example, a standard location that
    ''' is also a vehicle gives "standaard, voertuig", and a location with no flags gives an empty
    ''' string.
    ''' </summary>
    Private Shared Function Kenmerk(l As Locatie) As String
        Dim kenmerken As New List(Of String)
        If l.IsStandaard Then kenmerken.Add("standaard")
        If l.IsVoertuig Then kenmerken.Add("voertuig")
        If l.ZonderMinimum Then kenmerken.Add("geen min.")
        Return String.Join(", ", kenmerken)
    End Function

    ''' <summary>
    ''' Puts a label above a reused control. The control is detached first because it may still sit
    ''' in the field block of an earlier card, and an Avalonia control can have only one parent.
    ''' </summary>
    Private Shared Function Veld(label As String, c As Control) As Control
        Dim blok As New StackPanel With {.Spacing = 3}
        Los(c)
        blok.Children.Add(Kaart.CreateTextBlock(label, "FieldLabel"))
        blok.Children.Add(c)
        Return blok
    End Function

    ''' <summary>
    ''' Removes the control only when its parent is a Panel; any other parent is left as it is.
    ''' </summary>
    Private Shared Sub Los(c As Control)
        Dim panel As Panel = TryCast(c.Parent, Panel)
        If panel IsNot Nothing Then panel.Children.Remove(c)
    End Sub

    ''' <summary>
    ''' Fills the shared inputs from the location and rebuilds the whole card. _ookPlaatsen is reset
    ''' to unchecked on every call, so spreading the minimum setting to the places must be ticked
    ''' again each time.
    ''' </summary>
    Private Sub Toon(l As Locatie)
        _huidig = l
        _naam.Text = l.Naam
        _standaard.IsChecked = l.IsStandaard
        _voorkeur.IsChecked = l.IsVoorkeur
        _voertuig.IsChecked = l.IsVoertuig
        _zonderMin.IsChecked = l.ZonderMinimum
        _ookPlaatsen.IsChecked = False
        _melding.Text = ""
        ' Without change rights every input stays visible but disabled, including the place
        ' inputs.
        For Each c As Control In {_naam, _standaard, _voorkeur, _voertuig, _zonderMin, _ookPlaatsen,
                                  _plNaam, _plZonderMin}
            c.IsEnabled = _magWijzigen
        Next

        _fiche.Children.Clear()
        _fiche.Children.Add(Kaart.CreateTextBlock(If(l.Id = 0, "Nieuwe locatie", l.Naam), "SectionTitle"))
        _fiche.Children.Add(Veld("Naam", _naam))
        For Each veld As CheckBox In {_standaard, _voorkeur, _voertuig, _zonderMin, _ookPlaatsen}
            _fiche.Children.Add(veld)
        Next
        If _magWijzigen Then
            Dim rij As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
            Dim bewaren As New Button With {.Content = "Bewaren"}
            bewaren.Classes.Add("Primary")
            AddHandler bewaren.Click, Async Sub(s, e) Await BewaarAsync()
            rij.Children.Add(bewaren)
            ' A location that has not been saved yet has nothing to delete, so it gets no
            ' Verwijderen button.
            If l.Id <> 0 Then
                Dim weg As New Button With {.Content = "Verwijderen"}
                weg.Classes.Add("Secondary")
                AddHandler weg.Click, Async Sub(s, e) Await VerwijderAsync()
                rij.Children.Add(weg)
            End If
            _fiche.Children.Add(rij)
        End If
        _fiche.Children.Add(Ouder.Los(_melding))

        ' Places need a saved location id as LocatieId, so a new location ends the card after its
        ' own fields and no places load.
        If l.Id = 0 Then Return

        _fiche.Children.Add(New Border With {.Height = 8})
        _fiche.Children.Add(Kaart.CreateTextBlock("Plaatsen", "SectionTitle"))
        _fiche.Children.Add(Ouder.Los(_plGrid))
        If _magWijzigen Then
            Dim plaatsRij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,8,Auto")}
            plaatsRij.Children.Add(Veld("Plaats", _plNaam))
            ' _plZonderMin may still sit in the grid row of the previous card, so it is detached
            ' before it is placed in column 2 of the new row.
            Los(_plZonderMin)
            _plZonderMin.VerticalAlignment = VerticalAlignment.Bottom
            Grid.SetColumn(_plZonderMin, 2)
            plaatsRij.Children.Add(Ouder.Los(_plZonderMin))
            _fiche.Children.Add(plaatsRij)

            Dim knoppen As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
            Dim toev As New Button With {.Content = "Toevoegen"}
            toev.Classes.Add("Secondary")
            AddHandler toev.Click, Async Sub(s, e) Await PlaatsBewaarAsync(True)
            Dim pas As New Button With {.Content = "Wijzigen"}
            pas.Classes.Add("Secondary")
            ToolTip.SetTip(pas, "Hernoemt de gekozen plaats; de voorraad en reservaties op " &
                                "die plaats gaan mee.")
            AddHandler pas.Click, Async Sub(s, e) Await PlaatsBewaarAsync(False)
            Dim weg As New Button With {.Content = "Verwijderen"}
            weg.Classes.Add("Secondary")
            AddHandler weg.Click, Async Sub(s, e) Await PlaatsVerwijderAsync()
            For Each b In {toev, pas, weg}
                knoppen.Children.Add(b)
            Next
            _fiche.Children.Add(knoppen)
        End If
        _fiche.Children.Add(Ouder.Los(_plMelding))
        ' Loads the places only after the card has been built, with no place preselected.
        Dispatcher.UIThread.Post(
            Async Sub()
                Await LaadPlaatsenAsync(0)
            End Sub)
    End Sub

    ''' <summary>
    ''' Copies the selected place into the input fields. When the selection is cleared, for example
    ''' because the list was replaced, it empties the name and unticks the box.
    ''' </summary>
    Private Sub PlaatsGekozen(s As Object, e As SelectionChangedEventArgs)
        _plHuidig = TryCast(_plGrid.SelectedItem, Plaats)
        _plNaam.Text = If(_plHuidig?.Naam, "")
        _plZonderMin.IsChecked = If(_plHuidig?.ZonderMinimum, False)
        _plMelding.Text = ""
    End Sub

    ''' <summary>
    ''' Replacing ItemsSource and then setting SelectedItem raises SelectionChanged, so the matching
    ''' location is shown through Toon. When no id matches, such as 0, the card stays as it was.
    ''' </summary>
    Private Async Function LaadAsync(kies As Integer) As Task
        Try
            _locaties = Await _diensten.Voorraadbeheer.LocatiesAsync()
            _locGrid.ItemsSource = _locaties
            Dim l As Locatie = _locaties.FirstOrDefault(Function(x) x.Id = kies)
            If l IsNot Nothing Then _locGrid.SelectedItem = l
        Catch ex As Exception
            ' At first the card holds only the "Kies links" text, so the message block may need to
            ' be added before an error can be shown.
            If Not _fiche.Children.Contains(_melding) Then _fiche.Children.Add(Ouder.Los(_melding))
            _melding.Text = Vt("Laden lukte niet: ") & ex.Message
        End Try
    End Function

    Private Async Function LaadPlaatsenAsync(kies As Integer) As Task
        ' Nothing to load when no location is shown or the location is still unsaved.
        If _huidig Is Nothing OrElse _huidig.Id = 0 Then Return
        Dim loc As Locatie = _huidig
        Try
            Dim lijst As List(Of Plaats) = Await _diensten.Voorraadbeheer.PlaatsenBeheerAsync(loc.Id)
            ' The user may pick another location while the request is running. Results that arrive
            ' for a location no longer shown are dropped, so they cannot overwrite the grid of the
            ' current one.
            If _huidig IsNot loc Then Return
            _plaatsen = lijst
            _plGrid.ItemsSource = _plaatsen
            _plGrid.SelectedItem = _plaatsen.FirstOrDefault(Function(p) p.Id = kies)
            ' Clears any earlier message, which is why callers write their own result message only
            ' after this load returns.
            _plMelding.Text = If(_plaatsen.Count = 0, "Nog geen plaatsen.", "")
        Catch ex As Exception
            _plMelding.Text = Vt("Laden lukte niet: ") & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Builds a new Locatie from the form instead of changing _huidig. Unchecked or indeterminate
    ''' boxes count as False. For a new location the Id is 0 and the returned r.Id is used to select
    ''' the saved row.
    ''' </summary>
    Private Async Function BewaarAsync() As Task
        If _huidig Is Nothing Then Return
        Dim l As New Locatie() With {
            .Id = _huidig.Id, .Naam = If(_naam.Text, ""),
            .IsStandaard = _standaard.IsChecked.GetValueOrDefault(),
            .IsVoorkeur = _voorkeur.IsChecked.GetValueOrDefault(),
            .IsVoertuig = _voertuig.IsChecked.GetValueOrDefault(),
            .ZonderMinimum = _zonderMin.IsChecked.GetValueOrDefault()}
        Dim r As (Id As Integer, Fout As String) =
            Await _diensten.Voorraadbeheer.LocatieBewaarAsync(l, _ookPlaatsen.IsChecked.GetValueOrDefault())
        ' Both the message and the Return run only when the service reports an error; in that case
        ' the form keeps what the user typed.
        If r.Fout <> "" Then _melding.Text = r.Fout : Return
        ' Selecting the reloaded row runs Toon, which empties _melding, so "Bewaard." has to be
        ' set after this reload.
        Await LaadAsync(r.Id)
        _melding.Text = "Bewaard."
    End Function

    Private Async Function VerwijderAsync() As Task
        If _huidig Is Nothing OrElse _huidig.Id = 0 Then Return
        ' Asks for confirmation first; any answer other than 1 stops the delete.
        If Await Dialoog.VraagAsync(Me, "Locatie verwijderen",
            VtF($"Locatie '{_huidig.Naam}' en haar plaatsen verwijderen?"),
            "Annuleren", "Verwijderen") <> 1 Then Return
        Dim fout As String = Await _diensten.Voorraadbeheer.LocatieVerwijderAsync(_huidig.Id)
        If fout <> "" Then _melding.Text = fout : Return
        ' _huidig becomes Nothing so that later place actions and place loads return early, and
        ' the card is replaced with a plain note before the list reloads with nothing selected.
        _huidig = Nothing
        _fiche.Children.Clear()
        _fiche.Children.Add(Kaart.CreateTextBlock("Locatie verwijderd.", "Muted"))
        Await LaadAsync(0)
    End Function

    ''' <summary>
    ''' nieuw True always sends Id 0, so the service adds a place. False sends the selected place's
    ''' Id, so the place is renamed. For example, selecting "Rek A3" with id 12 and clicking
    ''' Wijzigen sends Id 12 with the new name.
    ''' </summary>
    Private Async Function PlaatsBewaarAsync(nieuw As Boolean) As Task
        If _huidig Is Nothing OrElse _huidig.Id = 0 Then Return
        If Not nieuw AndAlso _plHuidig Is Nothing Then
            _plMelding.Text = "Kies eerst een plaats in de lijst." : Return
        End If
        Dim p As New Plaats() With {
            .Id = If(nieuw, 0, _plHuidig.Id), .LocatieId = _huidig.Id,
            .Naam = If(_plNaam.Text, ""), .ZonderMinimum = _plZonderMin.IsChecked.GetValueOrDefault()}
        Dim r As (Id As Integer, Fout As String) =
            Await _diensten.Voorraadbeheer.PlaatsBewaarAsync(p)
        ' Errors from the service appear under the places grid, and the typed values stay in the
        ' fields.
        If r.Fout <> "" Then _plMelding.Text = r.Fout : Return
        ' Reloads the places and selects the saved place by its returned id, then shows the result
        ' message, since the load clears it.
        Await LaadPlaatsenAsync(r.Id)
        _plMelding.Text = If(nieuw, "Plaats toegevoegd.", "Plaats bewaard.")
    End Function

    ''' <summary>
    ''' Works from _plHuidig alone; the location is not checked here because the place grid only
    ''' appears for a saved location.
    ''' </summary>
    Private Async Function PlaatsVerwijderAsync() As Task
        If _plHuidig Is Nothing Then
            _plMelding.Text = "Kies eerst een plaats in de lijst." : Return
        End If
        Dim fout As String = Await _diensten.Voorraadbeheer.PlaatsVerwijderAsync(_plHuidig.Id)
        If fout <> "" Then _plMelding.Text = fout : Return
        ' Clears the name field before the reload. The reload selects nothing, and through
        ' PlaatsGekozen that also clears the checkbox.
        _plNaam.Text = ""
        Await LaadPlaatsenAsync(0)
        _plMelding.Text = "Plaats verwijderd."
    End Function
End Class
