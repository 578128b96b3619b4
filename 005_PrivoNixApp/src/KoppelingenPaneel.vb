' Lists the per-supplier order links in a read-only grid and opens a dialog to create, edit or
' remove one. The constructor builds the layout, allows adding and double-click editing only with
' write access to purchase orders, and queues the first load on the UI dispatcher. LaadAsync fills
' the grid and the status line. BewerkAsync fetches purchase-order statuses once, edits a link
' object in a dialog, then saves or deletes it through the order-link service and reloads. Both
' methods write the shared status line _melding, and LaadAsync only replaces an empty one or one
' starting with "Nog geen".
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Aankoop
Imports PrivoNix.Aanmelding
Imports PrivoNix.Relaties

''' <summary>Instellingen ▸ Koppelingen: per leverancier bepalen hoe bestellingen
''' in het aankoopsysteem van de leverancier komen.</summary>
Public Class KoppelingenPaneel
    Inherits UserControl

    Private ReadOnly _diensten As Diensten
    Private ReadOnly _grid As New DataGrid With {.AutoGenerateColumns = False,
        .IsReadOnly = True, .SelectionMode = DataGridSelectionMode.Single}
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    ''' <summary>
    ''' Status choices cached on the first edit; a failed fetch leaves it Nothing, so the next edit
    ''' tries again.
    ''' </summary>
    Private _statussen As List(Of Relaties.Keuze)

    Public Sub New(diensten As Diensten)
        _diensten = diensten
        ' Read once at construction and captured by both the add button and the double-tap
        ' handler, so a change in rights only shows once the panel is rebuilt.
        Dim magSchrijven As Boolean = diensten.Mag(TaltenixMenu.Bestelbonnen, Toegang.Schrijven)

        Dim nieuw As New Button With {.Content = "+  Leverancier koppelen",
            .IsEnabled = magSchrijven}
        nieuw.Classes.Add("Primary")
        ' Nothing tells BewerkAsync to start a new link instead of editing a grid row.
        AddHandler nieuw.Click, Async Sub(s, e) Await BewerkAsync(Nothing)

        Dim uitleg = Kaart.CreateTextBlock("Met een koppeling krijgt de mail bij ""Versturen"" " &
            "naast de PDF ook de bestelling als bestand dat het systeem van de " &
            "leverancier kan inlezen: UBL volgens Peppol (de Europese standaard, " &
            "ook voor bestellen) of een CSV. Vraag de leverancier welk adres en " &
            "formaat ze verwerken; zonder koppeling blijft het een gewone mail " &
            "met de PDF.", "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        Dim kop As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto"),
            .Margin = New Thickness(0, 0, 0, 10)}
        kop.Children.Add(uitleg)
        Grid.SetColumn(nieuw, 1)
        kop.Children.Add(nieuw)
        nieuw.Margin = New Thickness(16, 0, 0, 0)
        nieuw.VerticalAlignment = VerticalAlignment.Top

        _grid.Columns.Add(Kolom.Lang("Leverancier", "Leverancier", 200, Nothing, 2, True))
        _grid.Columns.Add(Kolom.Tekst("Hoe", "KanaalTekst", 260, 0, Nothing))
        _grid.Columns.Add(Kolom.Lang("Adres voor bestellingen", "Email", 180,
            Nothing, 1, True))
        _grid.Columns.Add(Kolom.Tekst("Ons klantnummer", "Klantnummer", 120, 0, Nothing))
        _grid.Columns.Add(Kolom.Tekst("Peppol-id", "PeppolId", 140, 0, Nothing))
        _grid.Columns.Add(Kolom.Tekst("Gewijzigd", "GewijzigdOp", 100, 0,
            "{0:dd/MM/yyyy}"))
        AddHandler _grid.DoubleTapped, Async Sub(s, e)
            ' SelectedItem is Nothing when the tap lands on no row.
            If Not magSchrijven OrElse _grid.SelectedItem Is Nothing Then Return
            Await BewerkAsync(CType(_grid.SelectedItem, Leverancierskoppeling))
        End Sub

        Dim stapel As New Grid With {.RowDefinitions = New RowDefinitions("Auto,Auto,*")}
        stapel.Children.Add(kop)
        _melding.Margin = New Thickness(0, 0, 0, 6)
        Grid.SetRow(_melding, 1)
        stapel.Children.Add(_melding)
        Grid.SetRow(_grid, 2)
        stapel.Children.Add(_grid)
        Content = stapel

        ' Posted so the load starts after the constructor has finished building the panel;
        ' LaadAsync catches its own errors.
        Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

    Private Async Function LaadAsync() As Task
        Try
            Dim rijen = Await _diensten.Orderkoppeling.KoppelingenAsync()
            _grid.ItemsSource = rijen
            ' A message set by BewerkAsync, such as a save result, is kept; only an empty line or
            ' the earlier "Nog geen" text is replaced by the count.
            If _melding.Text = "" OrElse
                    If(CStr(Vertaalhaak.Nederlands(_melding, TextBlock.TextProperty)), "").StartsWith("Nog geen") Then _
                _melding.Text = If(rijen.Count = 0, "Nog geen leveranciers gekoppeld.",
                    VtF($"{rijen.Count} leverancier{VerkoopTaal.PluralSuffix(rijen.Count, "s")} gekoppeld. Dubbelklik om te wijzigen."))
        Catch ex As Exception
            _melding.Text = Vt("Laden lukte niet: ") & ex.Message
        End Try
    End Function

    Private Async Function BewerkAsync(k As Leverancierskoppeling) As Task
        Dim nieuw = k Is Nothing
        Try
            ' Must succeed before the dialog is built, because the status combo box is filled from
            ' this list.
            If _statussen Is Nothing Then _statussen = Await _diensten.Bestelbonnen.StatussenAsync()
        Catch ex As Exception
            _melding.Text = Vt("Laden lukte niet: ") & ex.Message
            Return
        End Try
        ' When editing, the grid's own row object is changed in place, not a copy.
        Dim koppeling As Leverancierskoppeling = If(k, New Leverancierskoppeling)

        ' The supplier can only be chosen for a new link; an existing link keeps its supplier.
        Dim leverancier As New ZoekVak With {.Watermark = "Zoek de leverancier…",
            .IsVisible = nieuw,
            .Snel = Async Function(t, annuleer) Await _diensten.Relaties.ZoekAsync(t,
                RelatieFilter.Leveranciers, False, 30, annuleer),
            .Weergave = Function(o) New TextBlock With {.Text = CType(o, RelatieKort).Naam}}
        Dim tekstOpgeslagen = Kaart.CreateTextBlock(If(nieuw, "", koppeling.Leverancier), "SectionTitle")
        ' The chosen supplier's id and name go straight into the link, and the label below the
        ' search box shows the name.
        AddHandler leverancier.Gekozen, Sub(o)
            Dim r = CType(o, RelatieKort)
            koppeling.LeverancierId = r.Id
            koppeling.Leverancier = r.Naam
            tekstOpgeslagen.Text = r.Naam
        End Sub

        ' The item order must match the array used when saving. CSV selects 1. Geen selects 2 only
        ' for an existing link. Any other value, and Geen on a new link, selects 0 (Peppol).
        Dim hoe As New ComboBox With {.ItemsSource = {Koppelkanaal.BestandPeppolSoort,
            Koppelkanaal.BestandCsv, Koppelkanaal.Geen}.
            Select(Function(kanaal) Leverancierskoppeling.KanaalOmschrijving(kanaal)).ToList(),
            .HorizontalAlignment = HorizontalAlignment.Stretch,
            .SelectedIndex = If(koppeling.Kanaal = Koppelkanaal.BestandCsv, 1,
            If(koppeling.Kanaal = Koppelkanaal.Geen AndAlso Not nieuw, 2, 0))}
        Dim mailadres As New TextBox With {.Text = koppeling.Email,
            .Watermark = "bv. orders@groothandel.be (leeg = het adres van de bestelbon)"}
        Dim klantnr As New TextBox With {.Text = koppeling.Klantnummer,
            .Watermark = "ons klantnummer bij deze leverancier"}
        Dim peppol As New TextBox With {.Text = koppeling.PeppolId,
            .Watermark = "leeg = uit het btw-nummer (0208:KBO-nummer)"}
        Dim bevestiger As New TextBox With {.Text = koppeling.Bevestigingsadres,
            .Watermark = "bv. @groothandel.be"}
        ' Waarde 0 is prepended as "leave the status unchanged", ahead of the fetched statuses.
        Dim statusKeuzes = New List(Of Relaties.Keuze) From {
            New Relaties.Keuze With {.Waarde = 0, .Tekst = Vt("(status niet wijzigen)")}}
        statusKeuzes.AddRange(_statussen)
        Dim statusVak As New ComboBox With {.ItemsSource = statusKeuzes,
            .HorizontalAlignment = HorizontalAlignment.Stretch,
            .SelectedItem = statusKeuzes.FirstOrDefault(
                Function(x) x.Waarde = koppeling.StatusNaBevestiging)}
        ' A stored status that matches no option falls back to entry 0, so saving writes 0.
        If statusVak.SelectedItem Is Nothing Then statusVak.SelectedIndex = 0
        Dim opm As New TextBox With {.Text = koppeling.Opmerking, .AcceptsReturn = True,
            .Height = 60, .TextWrapping = TextWrapping.Wrap}

        Dim inhoud As New StackPanel With {.Spacing = 6}
        ' A new link shows the search box with the chosen name below it; an existing link shows
        ' only its name as a title.
        inhoud.Children.Add(If(nieuw, CType(leverancier, Control), tekstOpgeslagen))
        If nieuw Then inhoud.Children.Add(tekstOpgeslagen)
        Dim rij = Sub(label As String, c As Control)
                      inhoud.Children.Add(Kaart.CreateTextBlock(label, "Muted"))
                      inhoud.Children.Add(c)
                  End Sub
        rij("Hoe vertrekt de bestelling", hoe)
        rij("E-mailadres voor bestellingen", mailadres)
        rij("Ons klantnummer bij de leverancier (komt op de bestelling)", klantnr)
        rij("Peppol-id van de leverancier (schema:nummer)", peppol)
        rij("Afzender van hun orderbevestigingen", bevestiger)
        rij("Status van de bestelbon na een bevestiging", statusVak)
        rij("Opmerking", opm)

        ' Button indices differ: for a new link 1 is Bewaren, when editing 1 is Ontkoppelen and 2
        ' is Bewaren.
        Dim knoppen = If(nieuw, {"Annuleren", "Bewaren"},
                         {"Annuleren", "Ontkoppelen", "Bewaren"})
        ' Background priority lets the focus call run after the dialog content has been put on
        ' screen.
        If nieuw Then Dispatcher.UIThread.Post(Sub() leverancier.Focus2(),
            DispatcherPriority.Background)
        Dim keuze = Await Dialoog.ToonAsync(Me, If(nieuw, "Leverancier koppelen",
            "Koppeling wijzigen"), inhoud, 560, knoppen)
        ' 0 is Annuleren; lower values also end without changes.
        If keuze <= 0 Then Return
        Dim fout = ""
        Try
            ' Checking nieuw is required, because for a new link index 1 means Bewaren.
            If Not nieuw AndAlso keuze = 1 Then
                Await _diensten.Orderkoppeling.VerwijderKoppelingAsync(koppeling.LeverancierId)
                _melding.Text = VtF($"{koppeling.Leverancier} is ontkoppeld: bestellingen gaan weer als gewone mail met de PDF.")
            Else
                ' Math.Max turns an empty selection (-1) into index 0, Peppol.
                koppeling.Kanaal = {Koppelkanaal.BestandPeppolSoort,
                    Koppelkanaal.BestandCsv, Koppelkanaal.Geen}(
                    Math.Max(0, hoe.SelectedIndex))
                ' Empty text boxes can give Nothing, which is stored as an empty string.
                koppeling.Email = If(mailadres.Text, "")
                koppeling.Klantnummer = If(klantnr.Text, "")
                koppeling.PeppolId = If(peppol.Text, "")
                koppeling.Bevestigingsadres = If(bevestiger.Text, "")
                ' With no selected item, the null-conditional yields Nothing and the status
                ' becomes 0.
                koppeling.StatusNaBevestiging = If(TryCast(statusVak.SelectedItem,
                    Relaties.Keuze)?.Waarde, 0)
                koppeling.Opmerking = If(opm.Text, "")
                Await _diensten.Orderkoppeling.BewaarKoppelingAsync(koppeling)
                _melding.Text = VtF($"{koppeling.Leverancier}: {Vt(koppeling.KanaalTekst)}.")
            End If
        Catch ex As Exception
            fout = ex.Message
        End Try
        ' After an error the row object may already hold unsaved input, so reloading restores what
        ' is actually stored.
        If fout = "" Then
            ' The grid is reloaded after saving; after a failure too, so it shows the stored values.
            Await LaadAsync()
        Else
            ' The error dialog comes first, and the grid reload waits until it is closed.
            Await Dialoog.VraagAsync(Me, "Bewaren lukte niet", fout, {"Sluiten"})
            Await LaadAsync()
        End If
    End Function
End Class
