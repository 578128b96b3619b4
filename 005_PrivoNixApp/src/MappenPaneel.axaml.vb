' Settings panel for where document files live: one root folder per document kind, how the folder
' inside each root is named, and per document type the automatic save location and subfolder. The
' constructor shows a loading placeholder and queues LaadAsync. LaadAsync fetches the stored
' settings and save rules, then builds three cards plus a save button and replaces the content.
' The path boxes, their status lines and the save-rule rows are kept in _velden and _regels, which
' KiesAsync, ControleerAsync and BewaarAsync read later. Every editing control is enabled only
' when _mag is true, and BewaarAsync writes the settings first and then the rules.
Imports System.Threading.Tasks
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Interactivity
Imports Avalonia.Platform.Storage
Imports Avalonia.Threading
Imports PrivoNix.Aanmelding
Imports PrivoNix.Documenten
''' <summary>
''' De instellingen waar de bestanden staan: per soort (dossiers, relaties,
''' projecten, werkbonnen, onderhoudscontracten, werknemers, materieel en
''' aankoopfacturen) de hoofdmap, hoe de mappen er binnen heten, en waar
''' verstuurde of ontvangen documenten vanzelf bewaard worden. Dezelfde
''' instellingen als in TALTENIX.
''' </summary>
Public Class MappenPaneel
    Inherits UserControl

    ''' <summary>
    ''' Service access used for permission checks, for loading, and for saving both the folder
    ''' settings and the save rules.
    ''' </summary>
    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Edit right, computed once in the constructor; it drives IsEnabled or IsReadOnly on every
    ''' input and on the save button.
    ''' </summary>
    Private ReadOnly _mag As Boolean
    ''' <summary>
    ''' Shared status line next to the save button: it shows the view-only notice, the save error or
    ''' the success text.
    ''' </summary>
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")

    ' Per veldnaam de padvakken met hun toestand-regel.
    Private ReadOnly _velden As New Dictionary(Of String, (Vak As TextBox, Toestand As TextBlock))

    ' Naam en formaat van de mappen er binnen.
    Private ReadOnly _dossierNaam As New ComboBox With {
        .ItemsSource = {"Nummer (D001864)",
                        "Nummer-naam (D001864-Jansen - Werf)",
                        "Naam-nummer (Jansen - Werf-D001864)"},
        .MinWidth = 320}
    ''' <summary>
    ''' Free-form name formats; per the watermarks, an empty box falls back to the default naming.
    ''' They are saved untrimmed, unlike the root paths.
    ''' </summary>
    Private ReadOnly _dossierFormaat As New TextBox With {
        .Watermark = "leeg = zoals hierboven gekozen; bv. @D_NUMBER @D_PROJECT_NAME"}
    Private ReadOnly _relatieFormaat As New TextBox With {
        .Watermark = "leeg = het nummer; bv. @NAME (@ID)"}
    Private ReadOnly _projectFormaat As New TextBox With {
        .Watermark = "leeg = het nummer"}
    Private ReadOnly _werknemerFormaat As New TextBox With {
        .Watermark = "leeg = naam-nummer"}
    Private ReadOnly _onderhoudNaam As New CheckBox With {
        .Content = "Mappen van onderhoudscontracten als naam-nummer (anders enkel het nummer)"}

    ' Automatisch-bewaren-kaart: per soort document wat de ERP verstuurt of
    ' ontvangt, de naar keuze beschikbare plaatsen en de gekozen ervan, en de
    ' submap.
    Private ReadOnly _ingebed As Boolean
    ''' <summary>
    ''' One entry per save rule. Mogelijk is the same list the combo's items were built from, so
    ''' combo index i always maps back to Mogelijk(i) when saving.
    ''' </summary>
    Private ReadOnly _regels As New List(Of (Regel As Bewaarregel, Plaats As ComboBox, Submap As TextBox, Mogelijk As List(Of Bewaarplaats)))
    ''' <summary>
    ''' Item1 is the key into padden, _velden and Tekst and must match the literal keys used in
    ''' LaadAsync and BewaarAsync; Item2 is the label and the watermark's folder name.
    ''' </summary>
    Private Shared ReadOnly Soorten As (String, String)() = {
        ("Dossiers", "Dossiers"), ("Relaties", "Relaties"),
        ("Projecten", "Projecten"), ("Werkbonnen", "Werkbonnen"),
        ("Onderhoud", "Onderhoudscontracten"), ("Werknemers", "Werknemers"),
        ("Materieel", "Materieel"), ("Aankoopfacturen", "Aankoopfacturen")}

    ''' <summary>
    ''' De naam van een bewaarplaats voor de keuzevelden van het scherm.
    ''' </summary>
    Private Shared Function PlaatsTekst(p As Bewaarplaats) As String
        ' Several places share one label, so Dossier and DossierVanDocument both read as the
        ' dossier folder, and any unlisted value, including Geen, shows as "Niet bewaren".
        Select Case p
            Case Bewaarplaats.Dossier, Bewaarplaats.DossierVanDocument : Return "In de map van het dossier"
            Case Bewaarplaats.Project, Bewaarplaats.VerzamelmapVanDocument : Return "In de map van het project"
            Case Bewaarplaats.Relatie : Return "In de map van de klant / leverancier"
            Case Bewaarplaats.Werkbon, Bewaarplaats.DocumentOfDossier : Return "In de map van de werkbon"
            Case Else : Return "Niet bewaren"
        End Select
    End Function

    ''' <summary>
    ''' Per soort document: waar het bewaard wordt ("Niet bewaren" eerst, dan
    ''' de soorten map die ervoor mogelijk zijn) en in welke submap.
    ''' </summary>
    Private Function BewarenKaart(regels As List(Of Bewaarregel)) As Control
        ' Three columns: title, place choice and subfolder box. Each rule takes an Auto row
        ' followed by an 8-pixel spacer row.
        Dim kolommen As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("260,320,*")}
        ' For three rules this yields "Auto,8,Auto,8,Auto,8", so rule rij sits in grid row rij*2.
        kolommen.RowDefinitions = New RowDefinitions(String.Join(",", regels.Select(Function(x) "Auto,8")))
        ' Clearing first keeps _regels in step with the rows on screen if this card is built
        ' again.
        _regels.Clear()
        For rij = 0 To regels.Count - 1
            Dim regel = regels(rij)
            ' "Niet bewaren" is always index 0, and the rule's own allowed places follow it in
            ' their given order.
            Dim mogelijk As New List(Of Bewaarplaats) From {Bewaarplaats.Geen}
            mogelijk.AddRange(regel.Mogelijk)
            ' If the stored place is not among the allowed ones, IndexOf returns -1 and Math.Max
            ' selects 0. Example: allowed {Dossier, Relatie} gives the list {Geen, Dossier,
            ' Relatie}, so a stored Relatie selects index 2.
            Dim plaats As New ComboBox() With {.ItemsSource = mogelijk.Select(Function(k) PlaatsTekst(k)).ToList(), .HorizontalAlignment = Avalonia.Layout.HorizontalAlignment.Stretch, .IsEnabled = _mag, .SelectedIndex = Math.Max(0, mogelijk.IndexOf(regel.Plaats))}
            Dim submap As New TextBox() With {.Text = regel.Submap, .Watermark = "submap (leeg = de map zelf), bv. 05 - Offertes", .IsReadOnly = Not _mag, .Margin = New Avalonia.Thickness(10, 0, 0, 0)}
            Dim titel = Kaart.CreateTextBlock(regel.Titel, "FieldLabel")
            titel.VerticalAlignment = Avalonia.Layout.VerticalAlignment.Center
            Grid.SetRow(titel, rij * 2) : kolommen.Children.Add(titel)
            Grid.SetRow(plaats, rij * 2) : Grid.SetColumn(plaats, 1) : kolommen.Children.Add(plaats)
            Grid.SetRow(submap, rij * 2) : Grid.SetColumn(submap, 2) : kolommen.Children.Add(submap)
            _regels.Add((regel, plaats, submap, mogelijk))
        Next
        Dim uitleg = Kaart.CreateTextBlock("Wat de ERP verstuurt of ontvangt, komt dan vanzelf als PDF in de juiste map, ook om het later in TALTENIX terug te vinden. Bij Dossier: het dossier van het document, of anders dat van zijn project. Heeft het geen dossier, dan komt het in het project, en anders bij de klant (of leverancier). De melding na het versturen zegt waar het staat, en waarom als het niet het dossier werd.", "Muted")
        uitleg.TextWrapping = Avalonia.Media.TextWrapping.Wrap
        Dim stapel As New StackPanel() With {.Spacing = 10}
        stapel.Children.Add(kolommen)
        stapel.Children.Add(uitleg)
        Return stapel
    End Function

    Public Sub New(diensten As Diensten, Optional ingebed As Boolean = False)
        _diensten = diensten
        _ingebed = ingebed
        ' Editing is allowed with change rights on either of two permission codes.
        _mag = diensten.Mag(21, Toegang.Wijzigen) OrElse diensten.Mag(19, Toegang.Wijzigen)
        Content = Kaart.Laden("Mappen laden…")
        ' Loading is posted to the UI thread, so the constructor returns at once with the
        ' placeholder and LaadAsync swaps the content in later.
        Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

    Private Async Function LaadAsync() As Task
        Dim regels As List(Of Bewaarregel)
        Dim inst As Mapinstellingen
        Try
            ' Both loads must succeed. If either throws, the panel shows only the error text, no
            ' controls are built and _velden stays empty.
            inst = Await _diensten.Documentmappen.InstellingenAsync()
            regels = Await _diensten.Documentmappen.BewaarregelsAsync()
        Catch ex As Exception
            Content = Kaart.CreateTextBlock(VertaalFuncties.Vt("Laden lukte niet: ") & ex.Message, "Muted")
            Exit Function
        End Try

        ' Columns: label, path box, folder-picker button and reachability status.
        Dim hoofdmappen As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("170,*,Auto,190")}
        hoofdmappen.RowDefinitions = New RowDefinitions(String.Join(",", Soorten.Select(Function(x) "Auto,8")))
        ' Maps each Soorten key to its stored path so the loop below can fill the boxes by key.
        Dim padden As New Dictionary(Of String, String) From {
            {"Dossiers", inst.Dossiers}, {"Relaties", inst.Relaties},
            {"Projecten", inst.Projecten}, {"Werkbonnen", inst.Werkbonnen},
            {"Onderhoud", inst.Onderhoud}, {"Werknemers", inst.Werknemers},
            {"Materieel", inst.Materieel}, {"Aankoopfacturen", inst.Aankoopfacturen}}
        For i = 0 To Soorten.Length - 1
            Dim soort = Soorten(i)
            Dim label = Kaart.CreateTextBlock(soort.Item2, "FieldLabel")
            label.VerticalAlignment = Avalonia.Layout.VerticalAlignment.Center
            Dim vak As New TextBox() With {.Text = padden(soort.Item1), .IsReadOnly = Not _mag,
                .Watermark = "\\server\gedeeld\Taltenix\" & soort.Item2,
                .MaxLength = 150}
            Dim kiezer As New Button With {.Content = "…", .IsEnabled = _mag,
                .Margin = New Avalonia.Thickness(6, 0, 0, 0)}
            kiezer.Classes.Add("Secondary")
            ToolTip.SetTip(kiezer, "Een map kiezen. Ligt ze in OneDrive of SharePoint, dan wordt het %OneDriveCommercial%\… zodat ze voor elke gebruiker klopt.")
            Dim toestand = Kaart.CreateTextBlock("", "Muted")
            toestand.VerticalAlignment = Avalonia.Layout.VerticalAlignment.Center
            toestand.Margin = New Avalonia.Thickness(10, 0, 0, 0)
            ' vak and toestand are declared inside the loop body, so each handler captures its own
            ' row's controls.
            AddHandler kiezer.Click, Async Sub(o, e) Await KiesAsync(vak)
            ' Leaving a path box re-checks whether that folder is reachable.
            AddHandler vak.LostFocus, Async Sub(o, e) Await ControleerAsync(vak, toestand)
            _velden(soort.Item1) = (vak, toestand)

            ' Places one control in column k of this kind's row; the lambda is called immediately
            ' within the same iteration, so i is the current row.
            Dim voeg = Sub(c As Control, k As Integer)
                           Grid.SetRow(c, i * 2) : Grid.SetColumn(c, k) : hoofdmappen.Children.Add(c)
                       End Sub
            voeg(label, 0)
            voeg(vak, 1)
            voeg(kiezer, 2)
            voeg(toestand, 3)
        Next

        ' Wat de gebruikers in TALTENIX reeds instelden, toont men reeds.
        _dossierNaam.SelectedIndex = CInt(inst.DossierNaam)
        _dossierFormaat.Text = inst.DossierFormaat
        _relatieFormaat.Text = inst.RelatieFormaat
        _projectFormaat.Text = inst.ProjectFormaat
        _werknemerFormaat.Text = inst.WerknemerFormaat
        _onderhoudNaam.IsChecked = inst.OnderhoudNaamNummer
        For Each w In New Control() {_dossierNaam, _dossierFormaat, _relatieFormaat,
                                     _projectFormaat, _werknemerFormaat, _onderhoudNaam}
            w.IsEnabled = _mag
        Next
        For Each vak In New TextBox() {_dossierFormaat, _relatieFormaat,
                                       _projectFormaat, _werknemerFormaat}
            vak.MaxLength = 100
        Next

        ' Naam en formaat van de mappen, samen in één kaartje van twee kolommen.
        Dim namenmappen As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("170,*")}
        ' Rows 0, 2, 4, 6, 8 and 10 hold fields with 8-pixel spacers between them, matching the
        ' row numbers passed to veldrij and the checkbox's row 10.
        namenmappen.RowDefinitions = New RowDefinitions("Auto,8,Auto,8,Auto,8,Auto,8,Auto,8,Auto")
        Dim veldrij =
            Sub(r As Integer, label As String, c As Control)
                Dim lbl = Kaart.CreateTextBlock(label, "FieldLabel")
                lbl.VerticalAlignment = Avalonia.Layout.VerticalAlignment.Center
                Grid.SetRow(lbl, r) : namenmappen.Children.Add(lbl)
                Grid.SetRow(c, r) : Grid.SetColumn(c, 1) : namenmappen.Children.Add(c)
            End Sub
        veldrij(0, "Dossiermap", _dossierNaam)
        ' Each format box is wrapped by Veldkeuze.Met together with the field set for its kind of
        ' folder.
        veldrij(2, "Eigen formaat dossiers", Veldkeuze.Met(_dossierFormaat, Afdrukken.MailVelden.MapDossier))
        veldrij(4, "Eigen formaat relaties", Veldkeuze.Met(_relatieFormaat, Afdrukken.MailVelden.MapRelatie))
        veldrij(6, "Eigen formaat projecten", Veldkeuze.Met(_projectFormaat, Afdrukken.MailVelden.MapProject))
        veldrij(8, "Eigen formaat werknemers", Veldkeuze.Met(_werknemerFormaat, Afdrukken.MailVelden.MapWerknemer))
        Grid.SetRow(_onderhoudNaam, 10) : Grid.SetColumn(_onderhoudNaam, 1)
        namenmappen.Children.Add(Ouder.Los(_onderhoudNaam))
        Dim uitleg = Kaart.CreateTextBlock("Een eigen formaat bouw je met velden (bv. nummer en naam): kies ze met ‘@ Veld’ naast het vak. Zoals in TALTENIX.", "Muted")
        uitleg.TextWrapping = Avalonia.Media.TextWrapping.Wrap

        Dim bewaarknop As New Button With {.Content = "Bewaren", .IsEnabled = _mag, .HorizontalAlignment = Avalonia.Layout.HorizontalAlignment.Left}
        bewaarknop.Classes.Add("Primary")
        ' Saving reads whatever is currently in the controls; there is no separate dirty tracking.
        AddHandler bewaarknop.Click, Async Sub(o, e) Await BewaarAsync()
        Dim melding = Kaart.CreateTextBlock("Waar de bestanden van dossiers, relaties, … staan: dezelfde instellingen als in TALTENIX (Instellingen › Paden), dus ze gelden in beide. Een servermap (\\server\gedeeld\…), een gewone map, of een map in OneDrive of SharePoint die Windows synchroniseert. Gebruik dan %OneDriveCommercial%\… (of %OneDrive%\…): zo klopt het pad voor elke gebruiker.", "Muted")
        melding.TextWrapping = Avalonia.Media.TextWrapping.Wrap
        Dim inhoud = New StackPanel() With {.Spacing = 14, .MaxWidth = 1000, .HorizontalAlignment = Avalonia.Layout.HorizontalAlignment.Left, .Margin = New Avalonia.Thickness(0, 0, 14, 20)}
        inhoud.Children.Add(melding)
        inhoud.Children.Add(Projectoverzicht.Kaartje("Hoofdmappen", "Per soort één map; daarin komt per dossier, relatie, … een eigen map.", hoofdmappen))
        Dim namenstapel As New StackPanel() With {.Spacing = 10}
        namenstapel.Children.Add(namenmappen)
        namenstapel.Children.Add(uitleg)
        inhoud.Children.Add(Projectoverzicht.Kaartje("Namen van de mappen", "Hoe de map van één dossier, relatie, … heet.", namenstapel))
        ' BewarenKaart also fills _regels, which BewaarAsync later reads.
        inhoud.Children.Add(Projectoverzicht.Kaartje("Automatisch bewaren", "Een optie per soort document: wat de ERP verstuurt of binnenkrijgt, meteen in de juiste map zetten.", BewarenKaart(regels)))
        Dim knopstapel As New StackPanel() With {.Orientation = Avalonia.Layout.Orientation.Horizontal, .Spacing = 12}
        knopstapel.Children.Add(bewaarknop)
        _melding.VerticalAlignment = Avalonia.Layout.VerticalAlignment.Center
        _melding.TextWrapping = Avalonia.Media.TextWrapping.Wrap
        knopstapel.Children.Add(Ouder.Los(_melding))
        inhoud.Children.Add(knopstapel)
        If Not _mag Then _melding.Text = "Enkel bekijken: je hebt in TALTENIX geen recht om de documentinstellingen te wijzigen."
        ' When embedded, the stack is used directly; otherwise it is wrapped in its own
        ' ScrollViewer.
        Content = If(_ingebed, CType(inhoud, Control), New ScrollViewer() With {.Content = inhoud})

        ' Wat reeds ingevuld staat, meteen nakijken.
        For Each vak In _velden.Values
            ' The checks are started without awaiting, so the panel appears at once and each
            ' status line fills in when its own check ends.
            ControleerAsync(vak.Item1, vak.Item2)
        Next
    End Function

    ' Kijkt na of de map op deze pc bereikbaar is, met een maximum van
    ' 6 seconden.
    Private Shared Async Function ControleerAsync(vak As TextBox, toestand As TextBlock) As Task
        ' Trimmed text passed through SqlDocumentmappen.Variabele; a null or blank box ends up as
        ' "niet ingesteld" without touching the disk.
        Dim pad = PrivoNix.Data.Documenten.SqlDocumentmappen.Variabele(If(vak.Text, "").Trim())
        ' Only the most recent check of this status line may show its result.
        Dim beurt As New Object()
        ' A fresh token per call. A slower, older check that finishes later sees a different Tag
        ' at the check below and leaves the newer result alone.
        toestand.Tag = beurt
        If pad = "" Then
            toestand.Text = "niet ingesteld"
            toestand.Foreground = Thema.Borstel("#9AA3AE")
            Exit Function
        End If
        toestand.Text = "nakijken…"
        Dim bereikbaar As Boolean
        Try
            ' Directory.Exists runs off the UI thread because a network path can hang. After 6
            ' seconds WaitAsync throws, and the catch treats that or any other error as
            ' unreachable.
            bereikbaar = Await Task.Run(Function() System.IO.Directory.Exists(pad)).WaitAsync(TimeSpan.FromSeconds(6))
        Catch
            bereikbaar = False
        End Try
        If toestand.Tag IsNot beurt Then Exit Function
        toestand.Text = If(bereikbaar, "✓ bereikbaar", "niet bereikbaar op deze pc")
        toestand.Foreground = Thema.Borstel(If(bereikbaar, "#4E7A0F", "#C05621"))
    End Function

    Private Async Function KiesAsync(vak As TextBox) As Task
        Dim top = TopLevel.GetTopLevel(Me)
        ' Without a top-level window there is no storage provider to open a picker.
        If top Is Nothing Then Exit Function
        Dim mappen = Await top.StorageProvider.OpenFolderPickerAsync(New FolderPickerOpenOptions() With {.Title = "Map kiezen", .AllowMultiple = False})
        ' Cancelling the picker, or picking a folder with no local path, leaves the box unchanged.
        Dim pad = mappen?.FirstOrDefault()?.TryGetLocalPath()
        If String.IsNullOrEmpty(pad) Then Exit Function
        ' Ligt ze in OneDrive of SharePoint: als omgevingsvariabele
        ' (%OneDriveCommercial%\…) opslaan, want het pad verschilt per
        ' gebruiker; anders blijft het pad ongewijzigd.
        For Each naam In {"OneDriveCommercial", "OneDriveConsumer", "OneDrive"}
            Dim wortel = Environment.GetEnvironmentVariable(naam)
            ' Appending "\" to the trimmed root makes only paths inside it match, not a sibling
            ' folder whose name starts the same. Variables are tried in the listed order and the
            ' first match wins.
            If Not String.IsNullOrEmpty(wortel) AndAlso pad.StartsWith(wortel.TrimEnd("\"c) & "\", StringComparison.OrdinalIgnoreCase) Then
                pad = "%" & naam & "%" & pad.Substring(wortel.TrimEnd("\"c).Length)
                Exit For
            End If
        Next
        vak.Text = pad
        ' Looks up the status line belonging to this box; the picker is only wired to boxes
        ' registered in _velden.
        Await ControleerAsync(vak, _velden.Values.First(Function(x) x.Vak Is vak).Toestand)
    End Function

    Private Function Tekst(sleutel As String) As String
        ' Trimmed path for a Soorten key; the dictionary throws if the key was never registered.
        Return If(_velden(sleutel).Vak.Text, "").Trim()
    End Function

    Private Async Function BewaarAsync() As Task
        Dim instellingen As New Mapinstellingen() With {
            .Dossiers = Tekst("Dossiers"), .Relaties = Tekst("Relaties"),
            .Projecten = Tekst("Projecten"), .Werkbonnen = Tekst("Werkbonnen"),
            .Onderhoud = Tekst("Onderhoud"), .Werknemers = Tekst("Werknemers"),
            .Materieel = Tekst("Materieel"), .Aankoopfacturen = Tekst("Aankoopfacturen"),
            .DossierNaam = CType(Math.Max(0, _dossierNaam.SelectedIndex), Dossiernaam),
            .DossierFormaat = If(_dossierFormaat.Text, ""),
            .RelatieFormaat = If(_relatieFormaat.Text, ""),
            .ProjectFormaat = If(_projectFormaat.Text, ""),
            .WerknemerFormaat = If(_werknemerFormaat.Text, ""),
            .OnderhoudNaamNummer = _onderhoudNaam.IsChecked.GetValueOrDefault()}
        Try
            Await _diensten.Documentmappen.BewaarInstellingenAsync(instellingen)
            ' Rules are sent only after the settings were saved. Each rule keeps its key and maps
            ' the combo index back through its own Mogelijk list, so index 0 stores Geen.
            Await _diensten.Documentmappen.BewaarBewaarregelsAsync(
                _regels.Select(Function(x) New Bewaarregel() With {.Sleutel = x.Regel.Sleutel,
                                                                   .Plaats = x.Mogelijk(Math.Max(0, x.Plaats.SelectedIndex)),
                                                                   .Submap = If(x.Submap.Text, "")}))
        Catch ex As Exception
            ' Any exception from either save shows its message here and skips the success text.
            _melding.Text = VertaalFuncties.Vt("Niet bewaard: ") & ex.Message
            Exit Function
        End Try
        _melding.Text = "Bewaard. Geldt meteen, ook in TALTENIX."
    End Function
End Class
