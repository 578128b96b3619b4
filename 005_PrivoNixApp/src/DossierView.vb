' Builds a one-page editor for a single dossier: the constructor posts LaadAsync, which loads the
' option lists and the dossier (or a blank one), and then Toon builds the header, data fields,
' applicant grid and linked-document grid from them. Field edits are copied into the dossier
' object only when Bewaren is clicked. Applicant additions, edits and removals change the
' in-memory Aanvragers list at once and are stored only with that same save. After a successful
' save, the id returned by the service replaces _id, and the whole page is reloaded and rebuilt,
' so a new dossier gets its files panel and document grid. _fiche, _keuzes, _rijen and the
' _melding message line are shared by all of these steps.
Imports System.Globalization
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports PrivoNix.Aanmelding
Imports PrivoNix.Dossiers
Imports PrivoNix.Favorieten
Imports PrivoNix.Relaties

''' <summary>
''' Het dossier rond een aanvraag, op één pagina: de gegevens, de offerte-aanvragers en alles wat
''' aan het dossier hangt (offertes, projecten, orderbevestigingen, werkvoorbereidingen en bestanden).
''' </summary>
Public Class DossierView
    Inherits UserControl
    Implements IHerkenbaar

    ''' <summary>
    ''' Service hub used for permission checks, navigation, and dossier and relation lookups.
    ''' </summary>
    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' An empty string means a new, unsaved dossier. It picks the page title, the permission kind
    ''' and whether files and documents are shown, and it is replaced by the stored number after a
    ''' successful save.
    ''' </summary>
    Private _id As String
    ''' <summary>
    ''' Nothing until LaadAsync has finished, so Herkenning returns Nothing while the page is still
    ''' loading.
    ''' </summary>
    Private _fiche As DossierFiche
    ''' <summary>
    ''' Option lists that Toon, MaakRij and AanvragerAsync index into, so they must be loaded before
    ''' any of them runs.
    ''' </summary>
    Private _keuzes As DossierKeuzes

    ''' <summary>
    ''' One message line shared by save results, refused removals and the applicant-dialog reminder.
    ''' The same instance is put back on every rebuild, so text set after a reload stays visible.
    ''' </summary>
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    ''' <summary>
    ''' The control's fixed content. Each load replaces its Content with either the full page or a
    ''' single message.
    ''' </summary>
    Private ReadOnly _inhoud As New ContentControl()
    ''' <summary>
    ''' Rows currently bound to the applicant grid. They are rebuilt from Aanvragers after every
    ''' change instead of being edited row by row.
    ''' </summary>
    Private _rijen As New List(Of AanvragerRij)
    Private Shared ReadOnly Be As CultureInfo = CultureInfo.GetCultureInfo("nl-BE")

    ''' <summary>
    ''' For id 1234 with Omschrijving "Werf" this gives key "dossier:1234" and title "1234 - Werf".
    ''' A page that is new or not yet loaded yields Nothing, so no favourite is built for it.
    ''' </summary>
    Public Function Herkenning() As Favoriet Implements IHerkenbaar.Herkenning
        If _fiche Is Nothing OrElse String.IsNullOrEmpty(_id) Then Return Nothing
        Return New Favoriet() With {.Sleutel = "dossier:" & _id, .Titel = _id & " - " & _fiche.Dossier.Omschrijving,
                               .Icoon = "dossier", .Soort = "Dossier", .Onder = _fiche.Dossier.Naam}
    End Function

    ''' <summary>
    ''' A Nothing id becomes "", which means a new dossier. Loading is posted to the UI thread so
    ''' the constructor returns at once; the page stays empty until LaadAsync fills _inhoud, and
    ''' LaadAsync catches its own errors.
    ''' </summary>
    Public Sub New(diensten As Diensten, id As String)
        _diensten = diensten
        _id = If(id, "")
        Content = _inhoud
        Avalonia.Threading.Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

    ''' <summary>
    ''' Wraps a control with its label above it, so every field in the form and in the dialog looks
    ''' the same.
    ''' </summary>
    Private Shared Function Veld(label As String, c As Control) As Control
        Dim paneel As New StackPanel() With {.Spacing = 3}
        paneel.Children.Add(Kaart.CreateTextBlock(label, "FieldLabel"))
        paneel.Children.Add(c)
        Return paneel
    End Function

    ''' <summary>
    ''' Index 0 is always "(geen)", so list positions are shifted by one. With lijst
    ''' [(5,"Open"),(7,"Gesloten")] and waarde 7, FindIndex gives 1 and SelectedIndex becomes 2. A
    ''' value that is not in the list, 0 included, selects "(geen)".
    ''' </summary>
    Private Shared Function Keuze(lijst As List(Of (Waarde As Integer, Naam As String)), waarde As Integer) As ComboBox
        Dim items As New List(Of String) From {"(geen)"}
        items.AddRange(lijst.Select(Function(x) x.Naam))
        Dim index = lijst.FindIndex(Function(x) x.Waarde = waarde)
        Return New ComboBox() With {.ItemsSource = items, .SelectedIndex = If(index >= 0, index + 1, 0),
                                    .HorizontalAlignment = HorizontalAlignment.Stretch}
    End Function

    ''' <summary>
    ''' Inverse of Keuze: index 0 or -1 gives 0, and index 2 gives lijst(1).Waarde, which is 7 in
    ''' the Keuze example. The round trip only holds when the combo was built from this same list.
    ''' </summary>
    Private Shared Function Waarde(lijst As List(Of (Waarde As Integer, Naam As String)), c As ComboBox) As Integer
        If c.SelectedIndex <= 0 Then Return 0
        Return lijst(c.SelectedIndex - 1).Waarde
    End Function

    ''' <summary>
    ''' Builds the whole page from _fiche and _keuzes and swaps it into _inhoud. Its handlers
    ''' capture DossierData and the local controls, so every call makes a new set of controls and
    ''' handlers tied to the current fiche.
    ''' </summary>
    Private Sub Toon()
        Dim DossierData = _fiche.Dossier
        ' A new dossier needs the add right and an existing one needs the change right. The result
        ' enables Bewaren and the applicant buttons, and EditHandler checks it again because a
        ' double tap has no button to disable.
        Dim CanEdit = _diensten.Mag(69, If(_id = "", Toegang.Toevoegen, Toegang.Wijzigen))
        ' --- kop: terug, titel, bewaren ---
        Dim terug As New Button() With {.Content = "← Dossiers", .VerticalAlignment = VerticalAlignment.Top,
                                        .Margin = New Avalonia.Thickness(0, 0, 12, 0)}
        terug.Classes.Add("Terug")
        AddHandler terug.Click, Sub(s, e) _diensten.[Ga](New DossiersView(_diensten))
        Dim kop As New StackPanel() With {.Spacing = 4}
        ' A new dossier shows a fixed note. A stored one shows its applicant and document counts,
        ' and adds the last-modified part only when GewijzigdDoor is non-empty.
        kop.Children.Add(Kaart.CreateTextBlock(If(_id = "", "Nieuw dossier", VertaalFuncties.VtF($"Dossier {_id}")), "PageTitle"))
        kop.Children.Add(Kaart.CreateTextBlock(If(_id = "", "Na het bewaren krijgt het dossier een nummer.",
            VertaalFuncties.VtF($"{DossierData.Aanvragers.Count} aanvrager{VerkoopTaal.PluralSuffix(DossierData.Aanvragers.Count, "s")} · {_fiche.Documenten.Count} documenten") &
            If(DossierData.GewijzigdDoor <> "", VertaalFuncties.VtF($" · laatst gewijzigd door {DossierData.GewijzigdDoor} op {DossierData.GewijzigdOp:dd/MM/yyyy}"), "")),
            "PageSubtitle"))
        Dim bewaren As New Button() With {.Content = "Bewaren", .IsEnabled = CanEdit,
                                          .VerticalAlignment = VerticalAlignment.Top}
        bewaren.Classes.Add("Primary")
        ' Three columns: back button on the left, title block filling the middle, save button on
        ' the right.
        Dim balk As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("Auto,*,Auto"), .Margin = New Avalonia.Thickness(0, 0, 0, 10)}
        balk.Children.Add(terug)
        Grid.SetColumn(kop, 1)
        balk.Children.Add(kop)
        Grid.SetColumn(bewaren, 2)
        balk.Children.Add(bewaren)

        ' --- gegevens ---
        Dim OmschrijvingBox As New TextBox() With {.Text = DossierData.Omschrijving, .Watermark = "bv. aannemer - werf - gemeente"}
        Dim NaamBox As New TextBox() With {.Text = DossierData.Naam, .Watermark = "projectnaam (optioneel)"}
        Dim OnderwerpBox As New TextBox() With {.Text = DossierData.Onderwerp}
        Dim DatumPicker As New CalendarDatePicker() With {.SelectedDate = DossierData.Datum, .SelectedDateFormat = CalendarDatePickerFormat.Short,
                                                          .HorizontalAlignment = HorizontalAlignment.Stretch}
        Dim AanbestedingPicker As New CalendarDatePicker() With {.SelectedDate = DossierData.Aanbesteding, .SelectedDateFormat = CalendarDatePickerFormat.Short,
                                                                 .HorizontalAlignment = HorizontalAlignment.Stretch}
        Dim OpvolgenPicker As New CalendarDatePicker() With {.SelectedDate = DossierData.Opvolgen, .SelectedDateFormat = CalendarDatePickerFormat.Short,
                                                             .HorizontalAlignment = HorizontalAlignment.Stretch}
        ' Each combo preselects the dossier's current value; the save handler reads it back
        ' through Waarde with the same list.
        Dim StatusCombo = Keuze(_keuzes.Statussen, DossierData.Status)
        Dim SoortCombo = Keuze(_keuzes.Soorten, DossierData.Soort)
        Dim HerkomstCombo = Keuze(_keuzes.Herkomsten, DossierData.Herkomst)
        Dim VerantwoordelijkeBox As New AutoCompleteBox() With {.Text = DossierData.Verantwoordelijke, .ItemsSource = _keuzes.Verantwoordelijken,
                                                                .FilterMode = AutoCompleteFilterMode.ContainsOrdinal,
                                                                .HorizontalAlignment = HorizontalAlignment.Stretch}
        Dim ActiefCheck As New CheckBox() With {.Content = "Actief", .IsChecked = DossierData.Actief}
        ' The 12-wide columns and 10-high rows are spacers, so fields sit only in rows and columns
        ' 0, 2 and 4. The first column is twice as wide as the other two.
        Dim GegevensGrid As New Grid() With {
            .ColumnDefinitions = New ColumnDefinitions("2*,12,*,12,*"),
            .RowDefinitions = New RowDefinitions("Auto,10,Auto,10,Auto,10,Auto")}
        ' Places a control in a grid cell and adds it in one step, so every field placement is a
        ' single line below.
        Dim plaats = Sub(c As Control, r As Integer, k As Integer)
                         Grid.SetRow(c, r)
                         Grid.SetColumn(c, k)
                         GegevensGrid.Children.Add(c)
                     End Sub
        plaats(Veld("Omschrijving", OmschrijvingBox), 0, 0)
        plaats(Veld("Datum", DatumPicker), 0, 2)
        plaats(Veld("Status", StatusCombo), 0, 4)
        plaats(Veld("Naam", NaamBox), 2, 0)
        plaats(Veld("Aanbesteding", AanbestedingPicker), 2, 2)
        plaats(Veld("Opvolgen op", OpvolgenPicker), 2, 4)
        plaats(Veld("Onderwerp", OnderwerpBox), 4, 0)
        plaats(Veld("Soort", SoortCombo), 4, 2)
        plaats(Veld("Herkomst", HerkomstCombo), 4, 4)
        plaats(Veld("Verantwoordelijke", VerantwoordelijkeBox), 6, 0)
        ' Bottom alignment lines the checkbox up with the inputs of the labelled fields in the
        ' same row.
        ActiefCheck.VerticalAlignment = VerticalAlignment.Bottom
        plaats(ActiefCheck, 6, 2)

        ' --- offerte-aanvragers ---
        _rijen = DossierData.Aanvragers.Select(AddressOf MaakRij).ToList()
        ' The grid is read-only; applicants are changed only through the dialog in AanvragerAsync.
        Dim AanvragersGrid As New DataGrid() With {.AutoGenerateColumns = False, .IsReadOnly = True,
                                                   .SelectionMode = DataGridSelectionMode.Single, .MaxHeight = 260,
                                                   .ItemsSource = _rijen}
        AanvragersGrid.Columns.Add(Kolom.Lang("Aanvrager", "Naam", 180, Nothing, 2, False))
        AanvragersGrid.Columns.Add(Kolom.Tekst("Status", "Status", 170, 0, Nothing))
        AanvragersGrid.Columns.Add(Kolom.Tekst("Ontvangen", "Ontvangen", 95, 0, Nothing))
        AanvragersGrid.Columns.Add(Kolom.Lang("Omschrijving", "Omschrijving", 140, Nothing, 2, False))
        AanvragersGrid.Columns.Add(Kolom.Tekst("Ref. klant", "ReferentieKlant", 110, 0, Nothing))
        AanvragersGrid.Columns.Add(Kolom.Tekst("Offertes", "Offertes", 120, 0, Nothing))
        Dim aanvrager As New Button() With {.Content = "+ Aanvrager", .IsEnabled = CanEdit}
        aanvrager.Classes.Add("Secondary")
        Dim wijzigen As New Button() With {.Content = "Wijzigen…", .IsEnabled = CanEdit}
        wijzigen.Classes.Add("Secondary")
        Dim verwijderen As New Button() With {.Content = "Verwijderen", .IsEnabled = CanEdit}
        verwijderen.Classes.Add("Secondary")
        ' Rebuilds the rows from Aanvragers so that names, status texts and matched quotes reflect
        ' the latest edit. The source is set to Nothing first so the grid drops its old rows
        ' before binding the new list.
        Dim OnChanged = Sub()
                            AanvragersGrid.ItemsSource = Nothing
                            _rijen = DossierData.Aanvragers.Select(AddressOf MaakRij).ToList()
                            AanvragersGrid.ItemsSource = _rijen
                        End Sub
        AddHandler aanvrager.Click,
            Async Sub(s, e)
                ' The new applicant's Verantwoordelijke is taken from the text currently in the
                ' box, not the saved value. The applicant is added to the list only when the
                ' dialog returns True.
                Dim a As New Aanvrager() With {.Verantwoordelijke = VerantwoordelijkeBox.Text}
                If Await AanvragerAsync(a, True) Then
                    DossierData.Aanvragers.Add(a)
                    OnChanged()
                End If
            End Sub
        ' Shared by the button and by double tap. It passes the existing Aanvrager object, so the
        ' dialog edits it in place and only the rows need rebuilding.
        Dim EditHandler = Async Function() As Task
                              Dim gekozen = TryCast(AanvragersGrid.SelectedItem, AanvragerRij)
                              If gekozen Is Nothing OrElse Not CanEdit Then Return
                              If Await AanvragerAsync(gekozen.Aanvrager, False) Then OnChanged()
                          End Function
        AddHandler wijzigen.Click, Async Sub(s, e) Await EditHandler()
        AddHandler AanvragersGrid.DoubleTapped, Async Sub(s, e) Await EditHandler()
        AddHandler verwijderen.Click,
            Sub(s, e)
                ' Removal only changes the in-memory list; the dossier must still be saved for it
                ' to last.
                Dim gekozen = TryCast(AanvragersGrid.SelectedItem, AanvragerRij)
                If gekozen Is Nothing Then Return
                ' Een aanvrager met een offerte blijft: wie rekening doet, wordt niet zomaar weggehaald.
                If gekozen.Offertes <> "" Then
                    _melding.Text = VertaalFuncties.VtF($"{gekozen.Naam} heeft al een offerte ({gekozen.Offertes}): die aanvrager blijft.")
                    Return
                End If
                DossierData.Aanvragers.Remove(gekozen.Aanvrager)
                OnChanged()
            End Sub
        Dim knoppen As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 8,
                                              .Margin = New Avalonia.Thickness(0, 6, 0, 0)}
        knoppen.Children.Add(aanvrager)
        knoppen.Children.Add(wijzigen)
        knoppen.Children.Add(verwijderen)
        Dim aanvragerKant As New StackPanel()
        aanvragerKant.Children.Add(AanvragersGrid)
        aanvragerKant.Children.Add(knoppen)

        ' --- documenten: alle offertes, projecten, orderbevestigingen en werkvoorbereidingen ---
        Dim DocumentenGrid As New DataGrid() With {.AutoGenerateColumns = False, .IsReadOnly = True,
                                                   .SelectionMode = DataGridSelectionMode.Single, .MaxHeight = 320,
                                                   .ItemsSource = _fiche.Documenten}
        ' The Soort column gets its cell translation under the key "soort" before it is added.
        Dim soortKolom = Kolom.Tekst("Soort", "Soort", 130, 0, Nothing)
        LijstCelVertaling.Zet(soortKolom, "soort")
        DocumentenGrid.Columns.Add(soortKolom)
        DocumentenGrid.Columns.Add(Kolom.Tekst("Nummer", "Nummer", 95, 0, Nothing))
        DocumentenGrid.Columns.Add(Kolom.Tekst("Datum", "Datum", 95, 0, "{0:dd/MM/yyyy}"))
        DocumentenGrid.Columns.Add(Kolom.Lang("Klant", "Klant", 150, Nothing, 2, False))
        DocumentenGrid.Columns.Add(Kolom.Lang("Omschrijving", "Omschrijving", 160, Nothing, 3, False))
        DocumentenGrid.Columns.Add(Kolom.Tekst("Status", "Status", 130, 0, Nothing))
        DocumentenGrid.Columns.Add(Kolom.Rechts("Bedrag", "Bedrag", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 110, False))
        EnterOpent.Aan(DocumentenGrid)
        AddHandler DocumentenGrid.DoubleTapped,
            Sub(s, e)
                Dim r = TryCast(DocumentenGrid.SelectedItem, DossierDocument)
                If r Is Nothing Then Return
                ' Opens the document by its Soort. Offerte and Project go through GaMetTerug with
                ' this page passed along, while the three sales documents use Ga. Any other Soort
                ' does nothing.
                Select Case r.Soort
                    Case "Offerte" : _diensten.GaMetTerug(Function() New OfferteView(_diensten, r.Nummer, False), Me)
                    Case "Verkoopofferte" : _diensten.[Ga](VerkoopdocumentView.Offerte(_diensten, r.Nummer))
                    Case "Project" : _diensten.GaMetTerug(Function() New ProjectFicheView(_diensten, r.Nummer, Nothing), Me)
                    Case "Orderbevestiging" : _diensten.[Ga](VerkoopdocumentView.Orderbevestiging(_diensten, r.Nummer))
                    Case "Werkvoorbereiding" : _diensten.[Ga](VerkoopdocumentView.Werkvoorbereiding(_diensten, r.Nummer))
                End Select
            End Sub
        AddHandler bewaren.Click,
            Async Sub(s, e)
                ' Every field is copied into DossierData only here, at save time. Null texts
                ' become "" and combo indexes are mapped back to stored values.
                DossierData.Omschrijving = If(OmschrijvingBox.Text, "")
                DossierData.Naam = If(NaamBox.Text, "")
                DossierData.Onderwerp = If(OnderwerpBox.Text, "")
                DossierData.Datum = DatumPicker.SelectedDate
                DossierData.Aanbesteding = AanbestedingPicker.SelectedDate
                DossierData.Opvolgen = OpvolgenPicker.SelectedDate
                DossierData.Status = Waarde(_keuzes.Statussen, StatusCombo)
                DossierData.Soort = Waarde(_keuzes.Soorten, SoortCombo)
                DossierData.Herkomst = Waarde(_keuzes.Herkomsten, HerkomstCombo)
                DossierData.Verantwoordelijke = If(VerantwoordelijkeBox.Text, "")
                ' IsChecked is nullable; Nothing counts as False.
                DossierData.Actief = ActiefCheck.IsChecked.GetValueOrDefault()
                ' Item2 holds an error text and Item1 the stored id. On an error the page is not
                ' rebuilt, so all edits stay on screen for another try.
                Dim resultaat = Await _diensten.Dossiers.BewaarAsync(DossierData)
                If resultaat.Item2 <> "" Then
                    _melding.Text = VertaalFuncties.Vt("Niet bewaard: ") & resultaat.Item2
                    Return
                End If
                ' The id is set before reloading, so a new dossier is fetched under its new
                ' number. The message is written after LaadAsync because the rebuild reuses the
                ' same _melding.
                _id = resultaat.Item1
                Await LaadAsync()
                _melding.Text = VertaalFuncties.VtF($"Dossier {resultaat.Item1} bewaard.")
            End Sub

        ' --- alles op één pagina, in kaartjes ---
        Dim inhoud As New StackPanel() With {.Spacing = 10}
        inhoud.Children.Add(balk)
        _melding.TextWrapping = Avalonia.Media.TextWrapping.Wrap
        inhoud.Children.Add(Ouder.Los(_melding))
        inhoud.Children.Add(Projectoverzicht.Kaartje("Gegevens", "", GegevensGrid))
        inhoud.Children.Add(Projectoverzicht.Kaartje("Offerteaanvragers", "Wie vraagt een prijs (meestal aannemers). Dubbelklik om te wijzigen.", aanvragerKant))
        ' De bestanden van het dossier staan in dezelfde map als die van de browser in TALTENIX (soort "dossier").
        If _id <> "" Then
            Dim bestanden As New BestandenPaneel(_diensten, Documenten.Mapsoort.Dossier, _id, Nothing) With {.Height = 380}
            inhoud.Children.Add(Projectoverzicht.Kaartje("Bestanden",
                "Plannen, lastenboeken, foto's, mails: dezelfde map als de browser in TALTENIX. Sleep bestanden hierheen; dubbelklik om te openen.", bestanden))
        End If
        ' A new dossier cannot have linked documents yet, so their grid is likewise shown only for
        ' a stored id.
        If _id <> "" Then inhoud.Children.Add(Projectoverzicht.Kaartje("Offertes, projecten en orderbevestigingen",
            "Alles wat aan dit dossier hangt. Dubbelklik om te openen.", DocumentenGrid))
        _inhoud.Content = New ScrollViewer() With {.Content = inhoud}
    End Sub

    ' Een rij in de tabel: de aanvrager zoals hij nu in het scherm staat (ook als hij nog niet bewaard
    ' is), met de tekst van zijn status en de offertes die aan hem hangen.
    Private Function MaakRij(a As Aanvrager) As AanvragerRij
        ' When no status matches, FirstOrDefault returns the default tuple, whose Item2 is
        ' Nothing; the If below turns that into "".
        Dim statusTekst = _keuzes.AanvragerStatussen.FirstOrDefault(Function(x) x.Item1 = a.Status).Item2
        ' Only documents of Soort "Offerte" count, and only for an applicant whose Volgnr is not
        ' 0. A quote matches by AanvragerVolgnr, or, when that is 0, by Klant equal to Naam
        ' ignoring case and outer spaces. Applicant 3 "Alfa" with quotes 101 (AanvragerVolgnr 3),
        ' 102 (0, Klant " alfa") and 103 (5) shows "101, 102".
        Return New AanvragerRij() With {.Aanvrager = a, .Naam = a.Naam, .Status = If(statusTekst, ""),
            .Ontvangen = If(a.Ontvangen.HasValue, a.Ontvangen.Value.ToString("dd/MM/yyyy"), ""),
            .Omschrijving = a.Omschrijving, .ReferentieKlant = a.ReferentieKlant,
            .Offertes = String.Join(", ", _fiche.Documenten.Where(
                Function(x) x.Soort = "Offerte" AndAlso a.Volgnr <> 0 AndAlso (x.AanvragerVolgnr = a.Volgnr OrElse
                                       (x.AanvragerVolgnr = 0 AndAlso String.Equals(x.Klant.Trim(), a.Naam.Trim(), StringComparison.OrdinalIgnoreCase)))).Select(Function(x) x.Nummer))}
    End Function

    ''' <summary>
    ''' Display strings for one grid row, plus the underlying Aanvrager, so that editing and
    ''' removing act on the real object in the dossier.
    ''' </summary>
    Public Class AanvragerRij
        Public Property Aanvrager As Aanvrager
        Public Property Naam As String = ""
        Public Property Status As String = ""
        Public Property Ontvangen As String = ""
        Public Property Omschrijving As String = ""
        Public Property ReferentieKlant As String = ""
        Public Property Offertes As String = ""
    End Class

    ''' <summary>
    ''' Search result shown in the applicant box. ToString returns Naam, and the TextChanged handler
    ''' compares the typed text against that.
    ''' </summary>
    Public Class RelatieKeuze
        Public Property Id As Integer
        Public Property Naam As String = ""
        Public Property Gemeente As String = ""
        Public Overrides Function ToString() As String
            Return Naam
        End Function
    End Class

    ''' <summary>
    ''' Options load first, then either a blank dossier with the current user as responsible or the
    ''' stored one. A missing dossier or any exception leaves a single message instead of the page.
    ''' This runs from the constructor and again after each save.
    ''' </summary>
    Private Async Function LaadAsync() As Task
        Try
            _keuzes = Await _diensten.Dossiers.KeuzesAsync()
            If _id = "" Then
                _fiche = New DossierFiche() With {.Dossier = New Dossier() With {.Verantwoordelijke = If(_diensten.Gebruiker?.Naam, "")}}
            Else
                _fiche = Await _diensten.Dossiers.HaalAsync(_id)
            End If
            If _fiche Is Nothing Then
                _inhoud.Content = Kaart.CreateTextBlock(VertaalFuncties.VtF($"Dossier {_id} bestaat niet (meer)."), "Muted") : Return
            End If
            Toon()
        Catch ex As Exception
            _inhoud.Content = Kaart.CreateTextBlock(VertaalFuncties.Vt("Laden lukte niet: ") & ex.Message, "Muted")
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when the dialog is confirmed with a non-empty name; only then are all
    ''' fields written onto a in place. On cancel a is left untouched.
    ''' </summary>
    Private Async Function AanvragerAsync(a As Aanvrager, nieuw As Boolean) As Task(Of Boolean)
        ' Een aanvrager kan ook een vrije naam zijn (wat niet (meer) in het relatiebestand staat):
        ' wie je aanvraagt, hoeft geen relatie. Toch eerst in het bestand zoeken — zo blijft de
        ' relatie aan het dossier verbonden.
        Dim RelatieId As Integer = a.RelatieId
        ' Filtering is off because the relation service already filters. At least 2 characters
        ' trigger a search for up to 20 results, and the cancellation token lets the box drop
        ' outdated searches.
        Dim SearchBox As New AutoCompleteBox() With {.Text = a.Naam, .Watermark = "relatie zoeken (naam, nummer) of een vrije naam",
                                                     .MinimumPrefixLength = 2, .FilterMode = AutoCompleteFilterMode.None, .HorizontalAlignment = HorizontalAlignment.Stretch}
        SearchBox.AsyncPopulator = Async Function(t As String, annuleer As System.Threading.CancellationToken) As Task(Of IEnumerable(Of Object))
                                       Dim gevonden = Await _diensten.Relaties.ZoekAsync(t, RelatieFilter.Alle, False, 20, annuleer)
                                       Return gevonden.Select(Function(x) CType(New RelatieKeuze() With {.Id = x.Id, .Naam = x.Naam, .Gemeente = x.Gemeente}, Object))
                                   End Function
        AddHandler SearchBox.SelectionChanged,
            Sub(s, e)
                Dim relatie = TryCast(SearchBox.SelectedItem, RelatieKeuze)
                If relatie IsNot Nothing Then RelatieId = relatie.Id
            End Sub
        AddHandler SearchBox.TextChanged,
            Sub(s, e)
                Dim ander = TryCast(SearchBox.SelectedItem, RelatieKeuze)
                ' Typing away from the selected relation's name drops the link to 0, and typing
                ' the original name back restores the original id. With a.Naam "Alfa" and
                ' RelatieId 42, "Alfx" gives 0 and "Alfa" gives 42 again.
                If ander Is Nothing OrElse ander.ToString() <> SearchBox.Text Then RelatieId = If(SearchBox.Text = a.Naam, a.RelatieId, 0)
            End Sub
        Dim StatusCombo = Keuze(_keuzes.AanvragerStatussen, a.Status)
        Dim OntvangenPicker As New CalendarDatePicker() With {.SelectedDate = a.Ontvangen, .SelectedDateFormat = CalendarDatePickerFormat.Short,
                                                              .HorizontalAlignment = HorizontalAlignment.Stretch}
        Dim OmschrijvingBox As New TextBox() With {.Text = a.Omschrijving}
        Dim ReferentieBox As New TextBox() With {.Text = a.ReferentieKlant}
        Dim paneel As New StackPanel() With {.Spacing = 10}
        paneel.Children.Add(Veld("Aanvrager", SearchBox))
        Dim rij As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("*,12,*")}
        rij.Children.Add(Veld("Status", StatusCombo))
        Dim ontvangenVeld = Veld("Ontvangen", OntvangenPicker)
        Grid.SetColumn(ontvangenVeld, 2)
        rij.Children.Add(ontvangenVeld)
        paneel.Children.Add(rij)
        paneel.Children.Add(Veld("Omschrijving", OmschrijvingBox))
        paneel.Children.Add(Veld("Referentie van de aanvrager", ReferentieBox))
        ' Any result other than 1 counts as cancel.
        If Await Dialoog.ToonAsync(Me, If(nieuw, "Aanvrager toevoegen", "Aanvrager wijzigen"), paneel, 520, "Annuleren", "OK") <> 1 Then Return False
        Dim gekozen = TryCast(SearchBox.SelectedItem, RelatieKeuze)
        ' The relation's own name is used when the selected relation is still the linked one;
        ' otherwise the typed text becomes a free name, trimmed. An empty name returns False
        ' without changing a.
        Dim naam = If(gekozen IsNot Nothing AndAlso gekozen.Id = RelatieId, gekozen.Naam, If(SearchBox.Text, "").Trim())
        If naam = "" Then Return False
        a.RelatieId = RelatieId
        a.Naam = naam
        a.Status = Waarde(_keuzes.AanvragerStatussen, StatusCombo)
        a.Ontvangen = OntvangenPicker.SelectedDate
        a.Omschrijving = If(OmschrijvingBox.Text, "")
        a.ReferentieKlant = If(ReferentieBox.Text, "")
        ' The dialog only changes memory; nothing is stored until Bewaren.
        _melding.Text = "Vergeet niet te bewaren."
        Return True
    End Function

End Class
