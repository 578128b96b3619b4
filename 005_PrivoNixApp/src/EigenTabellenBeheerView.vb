' Builds the screen for managing user-defined tables: a left column with buttons for a new table,
' an example or an import above the list of tables, and a scrollable editor on the right.
' Selecting a list item, the new-table button, an example or an import all end in ToonEditor,
' which rebuilds every editor control from one EigenTabel. BewaarAsync reads those controls back
' through UitEditor, saves through the services, reloads the list with LaadAsync and refreshes the
' main window's menu. _huidig and the editor control fields are shared between the editor build
' and the save, export and delete actions, so those actions depend on ToonEditor having run first.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Controls.Templates
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Platform.Storage
Imports Avalonia.Threading
Imports PrivoNix.Eigen
''' <summary>
'''   Beheer van de eigen tabellen: tabel kiezen, structuur bewerken
'''   (naam, velden, menugroep, koppeling aan klant/project), bewaren,
'''   openen (de lijst), exporteren en verwijderen. De knoppen per tabel
'''   wonen in <see cref="EigenKnoppenPaneel"/>, ingebed in de editor van een bestaande tabel.
''' </summary>
Public Class EigenTabellenBeheerView : Inherits UserControl

    Private Shared ReadOnly Nl As System.Globalization.CultureInfo =
        System.Globalization.CultureInfo.GetCultureInfo("nl-BE")

    ''' <summary>De koppelingsopties: machinenaam en tekst.</summary>
    Private Shared ReadOnly Koppelingen() As (Naam As String, Tekst As String) =
        {("", "Geen: een losse lijst"),
         ("relatie", "Klant of leverancier (tabblad op de klantfiche)"),
         ("project", "Project (tabblad op het project)")}

    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Taken once from the services at construction; when it is Nothing, no back button is created.
    ''' </summary>
    Private ReadOnly _terugNaar As Control        ' van waaraf we kwamen
    Private ReadOnly _lijst As New ListBox With {.MinHeight = 200}
    Private ReadOnly _editor As New ContentControl
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    ''' <summary>
    ''' Replaced as a whole by each LaadAsync and handed to the list as its ItemsSource.
    ''' </summary>
    Private _tabellen As New List(Of EigenTabel)
    ''' <summary>
    ''' The table whose structure the editor shows; Id 0 means not yet saved. UitEditor copies its
    ''' Id, Sleutel, Icoon and Volgorde, so the editor cannot change those. It is set to Nothing
    ''' after a delete.
    ''' </summary>
    Private _huidig As EigenTabel

    '--- Veldregels in de editor: controls (geen binding; we lezen bij bewaren) ---
    Private Class VeldRegel
        Public Veld As EigenVeld
        Public Label As TextBox
        Public Soort As ComboBox
        Public Keuzes As TextBox
        Public Verplicht As CheckBox
        Public InLijst As CheckBox
    End Class
    ''' <summary>
    ''' Its order must match _veldenPaneel.Children, because Verschuif moves both by the same index;
    ''' the remove handler and VoegVeldToe also change both together. UitEditor saves the fields in
    ''' this order.
    ''' </summary>
    Private _velden As New List(Of VeldRegel)

    '--- velden van de tabel-structuur (rebouwd bij openen) ---
    Private _kies As Integer                          ' een tabel die bij het eerste laden gekozen wordt
    ''' <summary>
    ''' Recreated by every ToonEditor call; UitEditor always reads the instances of the editor
    ''' currently shown.
    ''' </summary>
    Private _naam, _enkel, _omschr, _groep As TextBox
    Private _koppeling As ComboBox
    Private _inMenu, _beheerders, _actief As CheckBox
    ''' <summary>
    ''' One panel instance reused by every editor: ToonEditor clears it and places it again through
    ''' Ouder.Los.
    ''' </summary>
    Private ReadOnly _veldenPaneel As New StackPanel With {.Spacing = 6}

    ''' <param name="kies">Een Id die meteen geselecteerd wordt (vanuit het menu).</param>
    Public Sub New(diensten As Diensten, Optional kies As Integer = 0)
        ' Only the layout is built here; data loading is posted to the dispatcher at the end, so
        ' the list exists before LaadAsync fills it.
        _diensten = diensten
        _terugNaar = diensten.NeemTerug()
        _kies = kies
        _melding.TextWrapping = TextWrapping.Wrap

        Dim koptekst As New StackPanel With {.Spacing = 4}
        koptekst.Children.Add(Kaart.CreateTextBlock("Eigen tabellen", "PageTitle"))
        Dim uitleg = Kaart.CreateTextBlock("Lijsten die TALTENIX niet kent (sleutels, keuringen, voertuigen, …) " &
            "met je eigen velden. Gekoppeld aan een klant of project staan ze als tabblad op " &
            "die fiche; in het menu staan ze onder de groep die je kiest. Zie de handleiding Beheer.", "PageSubtitle")
        uitleg.TextWrapping = TextWrapping.Wrap
        koptekst.Children.Add(uitleg)

        Dim bovenbalk As New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,*"),
                                        .Margin = New Thickness(0, 0, 0, 12)}
        If _terugNaar IsNot Nothing Then
            Dim terugknop As New Button With {.Content = Lijstschermen.TerugTekst(_terugNaar),
                                              .VerticalAlignment = VerticalAlignment.Top,
                                              .Margin = New Thickness(0, 0, 12, 0)}
            terugknop.Classes.Add("Terug")
            ' The handler navigates to the control captured at construction, not to whatever
            ' screen is shown later.
            AddHandler terugknop.Click, Sub(s, e) _diensten.Ga(_terugNaar)
            bovenbalk.Children.Add(terugknop)
        End If
        Grid.SetColumn(koptekst, 1)
        bovenbalk.Children.Add(koptekst)

        Dim nieuwKnop As New Button With {.Content = "+  Nieuwe tabel", .HorizontalAlignment = HorizontalAlignment.Stretch}
        nieuwKnop.Classes.AddRange({"Primary", "Nieuw"})
        ' A new table starts with one required field. Its Id of 0 hides Openen, Exporteren and
        ' Verwijderen and keeps the link choice editable.
        AddHandler nieuwKnop.Click, Sub(s, e) ToonEditor(New EigenTabel With {
            .Naam = "", .Velden = New List(Of EigenVeld) From {New EigenVeld With {.Label = Vt("Naam"), .Verplicht = True}}})

        ' Ingebouwde voorbeelden om een tabel mee te beginnen.
        Dim voorbeeldKnop As New Button With {.Content = "Voorbeeld toevoegen ▾", .HorizontalAlignment = HorizontalAlignment.Stretch}
        voorbeeldKnop.Classes.Add("Secondary")
        Dim voorbeeldMenu As New ContextMenu()
        For Each vb In EigenVoorbeelden.Alle()
            Dim vbCap = vb
            Dim mi As New MenuItem With {.Header = $"{vbCap.Naam}: {vbCap.Omschrijving}"}
            ' On click the example is looked up by name in a new call to Alle(); if two examples
            ' share a name, the first one is opened.
            AddHandler mi.Click, Sub(s, e) ToonEditor(EigenVoorbeelden.Alle().First(Function(x) x.Naam = vbCap.Naam))
            voorbeeldMenu.Items.Add(mi)
        Next
        voorbeeldKnop.ContextMenu = voorbeeldMenu
        ' A normal click opens the context menu anchored to the button, so the examples do not
        ' need a right-click.
        AddHandler voorbeeldKnop.Click, Sub(s, e) voorbeeldMenu.Open(voorbeeldKnop)

        ' Een tabel elders (of uit een vorige installatie) ophalen: een JSON-
        ' bestand van 'Exporteren…', als nieuwe tabel toegevoegd.
        Dim importKnop As New Button With {.Content = "Importeren…", .HorizontalAlignment = HorizontalAlignment.Stretch}
        importKnop.Classes.Add("Secondary")
        ToolTip.SetTip(importKnop, "Een tabel uit een ander bedrijf of een andere database (JSON-bestand van 'Exporteren…').")
        ' Errors after the file picker are caught inside ImporteerAsync, so this Async Sub handler
        ' does not have to catch them itself.
        AddHandler importKnop.Click, Async Sub(s, e) Await ImporteerAsync()

        Dim linkerkant As New StackPanel With {.Spacing = 8, .Width = 280}
        linkerkant.Children.Add(nieuwKnop)
        linkerkant.Children.Add(voorbeeldKnop)
        linkerkant.Children.Add(importKnop)
        linkerkant.Children.Add(_lijst)
        ' A Nothing item renders as an empty TextBlock. Otherwise the first line is the name, with
        ' a marker when the table is inactive. The second line shows the field count, then the row
        ' count with "rij" only for exactly 1 (0 and 2 both give "rijen"), then a suffix for a
        ' client or project link.
        _lijst.ItemTemplate = New FuncDataTemplate(Of EigenTabel)(
            Function(t As EigenTabel, ns As INameScope) As Control
                Dim weergave As Control
                If t Is Nothing Then
                    weergave = New TextBlock
                Else
                    Dim p As New StackPanel With {.Spacing = 1}
                    p.Children.Add(Kaart.CreateTextBlock(t.Naam & If(t.Actief, "", Vt("  (uit)")), "Body"))
                    p.Children.Add(Kaart.CreateTextBlock(VtF($"{t.Velden.Count} velden · {t.AantalRijen} {If(t.AantalRijen = 1, Vt("rij"), Vt("rijen"))}") &
                        If(t.Koppeling = "relatie", Vt(" · klant"), If(t.Koppeling = "project", Vt(" · project"), "")), "Muted"))
                    weergave = p
                End If
                Return weergave
            End Function)
        ' Opens the editor for each new selection, including selections that LaadAsync makes in
        ' code; a cleared selection leaves the editor as it is.
        AddHandler _lijst.SelectionChanged,
            Sub(s, e)
                Dim t = TryCast(_lijst.SelectedItem, EigenTabel)
                If t IsNot Nothing Then ToonEditor(t)
            End Sub

        Dim werkvenster As New ScrollViewer With {.Content = _editor, .Padding = New Thickness(0, 0, 12, 0)}
        ' Column layout: the left column takes its 280-pixel width, 20 pixels of gap follow, and
        ' the editor fills the rest.
        Dim kolommen As New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,20,*")}
        kolommen.Children.Add(linkerkant)
        Grid.SetColumn(werkvenster, 2)
        kolommen.Children.Add(werkvenster)

        Dim werkveld As New Grid With {.RowDefinitions = New RowDefinitions("Auto,*")}
        werkveld.Children.Add(bovenbalk)
        Grid.SetRow(kolommen, 1)
        werkveld.Children.Add(kolommen)
        Content = werkveld

        ' A placeholder shown until a table is chosen or created.
        _editor.Content = Kaart.CreateTextBlock("Kies een tabel links, of maak een nieuwe (ook vanuit een voorbeeld).", "Muted")

        ' Eerst het scherm opbouwen en pas daarna de data laden.
        Dispatcher.UIThread.Post(
            Async Sub()
                ' Passing 0 lets LaadAsync fall back to the _kies value given to the constructor.
                Await LaadAsync(0)
            End Sub)
    End Sub

    ''' <summary>Een bijschrift/veld-paar in de editor, gestapeld zoals bij Instellingen.</summary>
    Private Shared Function Vak(label As String, c As Control, Optional uitleg As String = "") As StackPanel
        ' Stacks the label above the control; the muted explanation is added only when it is
        ' non-empty.
        Dim stapel As New StackPanel With {.Spacing = 4}
        stapel.Children.Add(Kaart.CreateTextBlock(label, "FieldLabel"))
        stapel.Children.Add(c)
        If uitleg <> "" Then
            Dim onder = Kaart.CreateTextBlock(uitleg, "Muted")
            onder.TextWrapping = TextWrapping.Wrap
            stapel.Children.Add(onder)
        End If
        Return stapel
    End Function

    '--- De tabel-structuur ---------------------------------------------------------

    Private Sub ToonEditor(t As EigenTabel)
        ' Every editor control is built anew from t, and edits stay in those controls until
        ' Bewaren. Choosing another table or example therefore discards unsaved edits, and the
        ' message line is cleared.
        _huidig = t
        _melding.Text = ""
        _naam = New TextBox With {.Text = t.Naam, .Watermark = "Meervoud, bv. Sleutels"}
        _enkel = New TextBox With {.Text = t.Enkelvoud, .Watermark = "Enkelvoud, bv. Sleutel"}
        _omschr = New TextBox With {.Text = t.Omschrijving, .Watermark = "Waarvoor dient deze tabel? (staat bovenaan de lijst)"}
        ' An empty group is shown as EIGEN, so saving without touching the box stores EIGEN.
        _groep = New TextBox With {.Text = If(t.Groep = "", "EIGEN", t.Groep), .Watermark = "EIGEN"}
        ToolTip.SetTip(_groep,
            "De kop in het menu: EIGEN, of een bestaande groep zoals RELATIES, VERKOOP of PROJECTEN.")
        _koppeling = New ComboBox With {
            .ItemsSource = Koppelingen.Select(Function(k) k.Tekst).ToList(),
            .HorizontalAlignment = HorizontalAlignment.Stretch,
            .SelectedIndex = Math.Max(0, Array.FindIndex(Koppelingen, Function(k) k.Naam = t.Koppeling))}
        ' Alleen te wijzigen zolang de tabel geen rijen heeft.
        _koppeling.IsEnabled = t.Id = 0 OrElse t.AantalRijen = 0
        If Not _koppeling.IsEnabled Then
            ToolTip.SetTip(_koppeling, "De koppeling wijzigen kan niet meer: de tabel heeft al rijen.")
        End If
        _inMenu = New CheckBox With {.Content = "In het menu", .IsChecked = t.InMenu}
        _beheerders = New CheckBox With {.Content = "Enkel beheerders mogen gegevens toevoegen, wijzigen en verwijderen",
                                         .IsChecked = t.EnkelBeheerders}
        _actief = New CheckBox With {.Content = "Actief (uit = nergens meer te zien, de gegevens blijven)", .IsChecked = t.Actief}

        ' Koppen: drie kolommen; de Sleutel (alleen-lezen) staat naast Naam en Enkelvoud.
        Dim koppen As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,16,*,16,*"),
                                     .RowDefinitions = New RowDefinitions("Auto,Auto,Auto,Auto")}
        ' Places a control at a column, row and column span with a bottom margin. Columns 0, 2 and
        ' 4 hold content and 1 and 3 are 16-pixel gaps, so span 5 covers the full width and span 3
        ' from column 2 covers the right two columns.
        Dim zet = Sub(c As Control, kol As Integer, r As Integer, span As Integer)
                      c.Margin = New Thickness(0, 0, 0, 10)
                      Grid.SetColumn(c, kol) : Grid.SetRow(c, r) : Grid.SetColumnSpan(c, span)
                      koppen.Children.Add(c)
                  End Sub
        zet(Vak("Naam (meervoud)", _naam), 0, 0, 1)
        zet(Vak("Enkelvoud", _enkel), 2, 0, 1)
        ' The key is only displayed; for a new table a placeholder text replaces it, and the
        ' explanation line is left empty.
        zet(Vak("Sleutel", Kaart.CreateTextBlock(If(t.Id = 0, "(wordt gemaakt uit de naam)", t.Sleutel), "Body"),
                If(t.Id = 0, "", VtF($"View voor Excel en rapporten: TALTENIX.erp_eigen_v_{t.Sleutel}"))), 4, 0, 1)
        zet(Vak("Omschrijving", _omschr), 0, 1, 5)
        zet(Vak("Groep in het menu", _groep), 0, 2, 1)
        zet(Vak("Gekoppeld aan", _koppeling), 2, 2, 3)
        ' De drie keuzevakjes onder mekaar.
        Dim vinkjes As New StackPanel With {.Spacing = 4}
        vinkjes.Children.Add(_inMenu)
        vinkjes.Children.Add(_beheerders)
        vinkjes.Children.Add(_actief)
        zet(vinkjes, 0, 3, 5)
        Dim koppenkaart As New Border With {.Child = koppen}
        koppenkaart.Classes.Add("Card")

        ' Velden: een bewerkbare regel per veld, op een kopie van het veld.
        _velden = New List(Of VeldRegel)
        _veldenPaneel.Children.Clear()
        For Each v In t.Velden
            VoegVeldToe(New EigenVeld With {.Id = v.Id, .Sleutel = v.Sleutel, .Label = v.Label,
                .Soort = v.Soort, .Keuzes = v.Keuzes, .Verplicht = v.Verplicht, .InLijst = v.InLijst})
        Next

        Dim veldToevoegenKnop As New Button With {.Content = "+  Veld"}
        veldToevoegenKnop.Classes.Add("Secondary")
        ' A field added here has Id 0 and no key, so it gets no key tooltip.
        AddHandler veldToevoegenKnop.Click, Sub(s, e) VoegVeldToe(New EigenVeld With {.Label = ""})

        ' Kolomkoppen met dezelfde kolombreedten als de veldregels
        ' (Label, Soort, Keuzes, Verplicht, Lijst).
        Dim kolommen As New Grid With {.ColumnDefinitions = New ColumnDefinitions("220,8,170,8,*,8,90,8,80,8,120")}
        Dim kolomKop = Sub(tx As String, kol As Integer)
                     Dim hoofd = Kaart.CreateTextBlock(tx, "FieldLabel") : Grid.SetColumn(hoofd, kol) : kolommen.Children.Add(hoofd)
                 End Sub
        kolomKop("Veld", 0)
        kolomKop("Soort", 2)
        kolomKop("Keuzes (enkel bij een keuzelijst, gescheiden door ;)", 4)
        kolomKop("Verplicht", 6)
        kolomKop("In de lijst", 8)
        Dim velden = New StackPanel With {.Spacing = 8}
        velden.Children.Add(Kaart.CreateTextBlock("Velden", "SectionTitle"))
        velden.Children.Add(kolommen)
        velden.Children.Add(Ouder.Los(_veldenPaneel))
        velden.Children.Add(veldToevoegenKnop)
        Dim velden_kaart As New Border With {.Child = velden}
        velden_kaart.Classes.Add("Card")

        Dim bewaarKnop As New Button With {.Content = "Bewaren"}
        bewaarKnop.Classes.Add("Primary")
        AddHandler bewaarKnop.Click, Async Sub(s, e) Await BewaarAsync()
        ' Openen brengt naar de lijst van de tabel zelf; Exporteren schrijft
        ' de structuur als JSON, om in een ander bedrijf te importeren; alleen
        ' bij een bestaande tabel.
        Dim openenKnop As New Button With {.Content = "Openen", .IsVisible = (t.Id <> 0)}
        openenKnop.Classes.Add("Secondary")
        ToolTip.SetTip(openenKnop, "De lijst van deze tabel.")
        ' The EigenTabelView is created only at click time from _huidig, and this view is passed
        ' along as the place to return to.
        AddHandler openenKnop.Click, Sub(s, e) _diensten.GaMetTerug(Function() New EigenTabelView(_diensten, _huidig), Me)
        Dim exporteerKnop As New Button With {.Content = "Exporteren…", .IsVisible = (t.Id <> 0)}
        exporteerKnop.Classes.Add("Secondary")
        ToolTip.SetTip(exporteerKnop, "De structuur (zonder gegevens) als JSON-bestand, om in een ander bedrijf te importeren.")
        AddHandler exporteerKnop.Click, Async Sub(s, e) Await ExporteerAsync()
        ' Hidden for unsaved tables; VerwijderAsync and ExporteerAsync repeat the Id check
        ' themselves.
        Dim verwijderKnop As New Button With {.Content = "Verwijderen…", .IsVisible = (t.Id <> 0)}
        verwijderKnop.Classes.Add("Secondary")
        AddHandler verwijderKnop.Click, Async Sub(s, e) Await VerwijderAsync()
        Dim knopvak As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        knopvak.Children.Add(bewaarKnop)
        knopvak.Children.Add(openenKnop)
        knopvak.Children.Add(exporteerKnop)
        knopvak.Children.Add(verwijderKnop)

        Dim inhoud As New StackPanel With {.Spacing = 12, .MaxWidth = 1100, .HorizontalAlignment = HorizontalAlignment.Left}
        ' Three title cases: a new table with no name, a new table that already has a name (such
        ' as an example), or the name of an existing table.
        inhoud.Children.Add(Kaart.CreateTextBlock(If(t.Id = 0, If(t.Naam = "", Vt("Nieuwe tabel"), Vt("Nieuwe tabel: ") & t.Naam), t.Naam), "SectionTitle"))
        inhoud.Children.Add(koppenkaart)
        inhoud.Children.Add(velden_kaart)
        inhoud.Children.Add(knopvak)
        inhoud.Children.Add(Ouder.Los(_melding))
        ' De knoppen per tabel, alleen bij een bestaande tabel.
        If t.Id <> 0 Then inhoud.Children.Add(New EigenKnoppenPaneel(_diensten, t))
        _editor.Content = inhoud
    End Sub

    ''' <summary>
    ''' Builds one row of controls for v and appends it to both _velden and _veldenPaneel, keeping
    ''' their indexes aligned.
    ''' </summary>
    Private Sub VoegVeldToe(v As EigenVeld)
        Dim regel As New VeldRegel With {.Veld = v}
        regel.Label = New TextBox With {.Text = v.Label, .Watermark = "Naam van het veld"}
        ' The ComboBox lists the display texts (Item2) of VeldSoort.Alle, and the selected index
        ' maps back to the code in Item1; an unknown Soort shows as index 0.
        regel.Soort = New ComboBox With {
            .ItemsSource = VeldSoort.Alle.Select(Function(x) x.Item2).ToList(),
            .HorizontalAlignment = HorizontalAlignment.Stretch,
            .SelectedIndex = Math.Max(0, VeldSoort.Alle.ToList().FindIndex(Function(x) x.Item1 = v.Soort))}
        ' The stored choices are shown joined with "; ", but UitEditor saves the raw text of this
        ' box as entered.
        regel.Keuzes = New TextBox With {.Text = String.Join("; ", v.KeuzeLijst), .Watermark = "bv. Rood; Groen; Blauw"}
        regel.Verplicht = New CheckBox With {.IsChecked = v.Verplicht, .HorizontalAlignment = HorizontalAlignment.Center}
        regel.InLijst = New CheckBox With {.IsChecked = v.InLijst, .HorizontalAlignment = HorizontalAlignment.Center}

        ' De Keuzes-box is enkel zinvol bij een keuzelijst; daarbuiten
        ' onbeschikbaar, zodat je niet per ongeluk iets intikt.
        Dim pasAan As Action = Sub() regel.Keuzes.IsEnabled =
            (VeldSoort.Alle(Math.Max(0, regel.Soort.SelectedIndex)).Item1 = "keuze")
        pasAan()
        AddHandler regel.Soort.SelectionChanged, Sub(s, e) pasAan()

        ' Bij een bestaand veld de sleutel als tooltip.
        If v.Id <> 0 Then ToolTip.SetTip(regel.Label, VtF($"Sleutel: {v.Sleutel} (blijft, ook als je de naam wijzigt)"))

        ' Volgorde wijzigen en veld weghalen.
        Dim omhoog As New Button With {.Content = "↑", .Padding = New Thickness(8, 4)}
        Dim omlaag As New Button With {.Content = "↓", .Padding = New Thickness(8, 4)}
        Dim weg As New Button With {.Content = "✕", .Padding = New Thickness(8, 4)}
        For Each v2 In {omhoog, omlaag, weg} : v2.Classes.Add("Secondary") : Next
        ToolTip.SetTip(weg,
            "Veld weg (bij Bewaren). De waarden die al ingevuld waren, blijven bewaard maar worden niet meer getoond.")

        Dim regelmatrix As New Grid With {.ColumnDefinitions = New ColumnDefinitions("220,8,170,8,*,8,90,8,80,8,120")}
        Dim knoppen As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 4}
        knoppen.Children.Add(omhoog) : knoppen.Children.Add(omlaag) : knoppen.Children.Add(weg)
        regelmatrix.Children.Add(regel.Label)
        Grid.SetColumn(regel.Soort, 2) : regelmatrix.Children.Add(regel.Soort)
        Grid.SetColumn(regel.Keuzes, 4) : regelmatrix.Children.Add(regel.Keuzes)
        Grid.SetColumn(regel.Verplicht, 6) : regelmatrix.Children.Add(regel.Verplicht)
        Grid.SetColumn(regel.InLijst, 8) : regelmatrix.Children.Add(regel.InLijst)
        Grid.SetColumn(knoppen, 10) : regelmatrix.Children.Add(knoppen)

        ' Each button captures its own row and grid, so it acts on that row wherever the row has
        ' moved.
        AddHandler omhoog.Click, Sub(s, e) Verschuif(regel, regelmatrix, -1)
        AddHandler omlaag.Click, Sub(s, e) Verschuif(regel, regelmatrix, +1)
        AddHandler weg.Click,
            Sub(s, e)
                ' Removal changes only the editor; the stored field disappears only when Bewaren
                ' is used.
                _velden.Remove(regel)
                _veldenPaneel.Children.Remove(regelmatrix)
            End Sub
        _velden.Add(regel)
        _veldenPaneel.Children.Add(regelmatrix)
    End Sub

    ''' <summary>
    ''' Moves a row one step up or down in both lists. Example: with 3 rows, moving index 2 down
    ''' gives j = 3, which is not below Count, so nothing happens; a row not found gives i = -1 and
    ''' also exits.
    ''' </summary>
    Private Sub Verschuif(r As VeldRegel, regel As Control, richting As Integer)
        Dim i = _velden.IndexOf(r) : Dim j = i + richting
        If i < 0 OrElse j < 0 OrElse j >= _velden.Count Then Exit Sub
        _velden.RemoveAt(i) : _velden.Insert(j, r)
        _veldenPaneel.Children.RemoveAt(i) : _veldenPaneel.Children.Insert(j, regel)
    End Sub

    ''' <summary>
    ''' Builds a new EigenTabel from the controls. Id, Sleutel and Volgorde come from _huidig, and
    ''' Icoon becomes "codes" when it is empty. Naam and Enkelvoud use ?., so a Nothing text stays
    ''' Nothing, while the other texts default to "". Unchecked or indeterminate checkboxes give
    ''' False.
    ''' </summary>
    Private Function UitEditor() As EigenTabel
        Dim t As New EigenTabel With {
            .Id = _huidig.Id, .Sleutel = _huidig.Sleutel,
            .Naam = _naam.Text?.Trim(), .Enkelvoud = _enkel.Text?.Trim(),
            .Omschrijving = If(_omschr.Text, "").Trim(),
            .Groep = If(_groep.Text, "").Trim(),
            .Icoon = If(_huidig.Icoon = "", "codes", _huidig.Icoon),
            .Koppeling = Koppelingen(Math.Max(0, _koppeling.SelectedIndex)).Naam,
            .InMenu = _inMenu.IsChecked.GetValueOrDefault(), .EnkelBeheerders = _beheerders.IsChecked.GetValueOrDefault(),
            .Actief = _actief.IsChecked.GetValueOrDefault(), .Volgorde = _huidig.Volgorde}
        ' The fields follow the on-screen order of _velden, each with the Id and Sleutel of its
        ' copied field.
        For Each regel As VeldRegel In _velden
            t.Velden.Add(New EigenVeld With {
                .Id = regel.Veld.Id, .Sleutel = regel.Veld.Sleutel,
                .Label = If(regel.Label.Text, "").Trim(),
                .Soort = VeldSoort.Alle(Math.Max(0, regel.Soort.SelectedIndex)).Item1,
                .Keuzes = If(regel.Keuzes.Text, ""),
                .Verplicht = regel.Verplicht.IsChecked.GetValueOrDefault(), .InLijst = regel.InLijst.IsChecked.GetValueOrDefault()})
        Next
        Return t
    End Function

    '--- De bewerkingen --------------------------------------------------------------

    Private Async Function LaadAsync(Optional kies As Integer = 0) As Task
        ' Loads the tables (with argument True) and replaces the list's source, then selects one,
        ' which opens it in the editor through SelectionChanged. The priority is the argument,
        ' then _kies, then the environment variable. If no table matches, nothing is selected. On
        ' failure the editor shows the error and the list keeps its previous source.
        Try
            _tabellen = Await _diensten.EigenTabellen.TabellenAsync(True)
            _lijst.ItemsSource = _tabellen
            ' Eerst de gevraagde tabel (kies, anders _kies); zonder keuze de tabel
            ' uit de omgevingsvariabele; anders blijft er niets geselecteerd.
            Dim teKiezen = If(kies <> 0, kies, _kies)
            _kies = 0
            Dim vasteTabel = Environment.GetEnvironmentVariable("TALTENIX_EIGEN")
            If teKiezen = 0 AndAlso Not String.IsNullOrEmpty(vasteTabel) Then
                ' The variable is matched against Sleutel, not Id; when no table has that key,
                ' teKiezen stays 0.
                teKiezen = If(_tabellen.FirstOrDefault(Function(x) x.Sleutel = vasteTabel)?.Id, 0)
            End If
            If teKiezen <> 0 Then
                _lijst.SelectedItem = _tabellen.FirstOrDefault(Function(t) t.Id = teKiezen)
            End If
        Catch ex As Exception
            _editor.Content = Kaart.CreateTextBlock(Vt("Laden lukte niet: ") & ex.Message, "Muted")
        End Try
    End Function

    Private Async Function BewaarAsync() As Task
        ' The controls are read before the Try. A message from an InvalidOperationException is
        ' shown as it is, while other errors get a prefix.
        Dim t As EigenTabel = UitEditor()
        Try
            ' Captured before saving, because the saved table already has an Id.
            Dim nieuw = (t.Id = 0)
            Dim bewaard = Await _diensten.EigenTabellen.BewaarTabelAsync(t)
            ' Reloading with the saved Id reselects the table and rebuilds the editor from the
            ' saved version, so a new table shows its key and its per-table buttons.
            Await LaadAsync(bewaard.Id)
            ' Hot reload: bij een nieuwe tabel verschijnt deze meteen in het menu.
            Await VernieuwMenuAsync()
            ' Set after LaadAsync, because ToonEditor clears the message. Example for a new linked
            ' table: "Bewaard. 'Sleutels' staat nu in het menu onder EIGEN en als tabblad op de
            ' klantfiche."; saving an existing table gives just "Bewaard.".
            _melding.Text = If(nieuw, VtF($"Bewaard. '{bewaard.Naam}' staat nu ") &
                If(bewaard.InMenu, VtF($"in het menu onder {Vt(bewaard.Groep)}"), Vt("niet in het menu")) &
                If(bewaard.Koppeling = "relatie", Vt(" en als tabblad op de klantfiche."),
                If(bewaard.Koppeling = "project", Vt(" en als tabblad op het project."), ".")), "Bewaard.")
        Catch ex As InvalidOperationException
            _melding.Text = ex.Message
        Catch ex As Exception
            _melding.Text = Vt("Bewaren lukte niet: ") & ex.Message
        End Try
    End Function

    ''' <summary>Hoofdvenster opnieuw laten lezen, zodat een nieuwe of
    ''' gewijzigde tabel al in het menu staat.</summary>
    Private Async Function VernieuwMenuAsync() As Task
        ' The menu is refreshed only when the top-level window is a MainWindow; otherwise nothing
        ' happens.
        Dim venster = TryCast(TopLevel.GetTopLevel(Me), MainWindow)
        If venster IsNot Nothing Then Await venster.VernieuwEigenModulesAsync()
    End Function

    Private Async Function VerwijderAsync() As Task
        ' The dialogs return the index of the clicked button, so 1 means "Verwijderen". A table
        ' without rows needs one confirmation. A table with rows also requires its name, compared
        ' trimmed and case-insensitively, so "sleutels " matches "Sleutels".
        Dim t = _huidig
        If t Is Nothing OrElse t.Id = 0 Then Return
        If t.AantalRijen = 0 Then
            If Await Dialoog.VraagAsync(Me, "Tabel verwijderen", VtF($"De tabel '{t.Naam}' verwijderen? Ze heeft geen rijen."), "Annuleren", "Verwijderen") <> 1 Then Return
        Else
            ' Tabel met gegevens: eerst de naam laten typen ter bevestiging.
            Dim naamBox As New TextBox With {.Watermark = t.Naam}
            Dim koppen As New StackPanel With {.Spacing = 8}
            Dim vraag = Kaart.CreateTextBlock(VtF($"De tabel '{t.Naam}' heeft {t.AantalRijen} rijen. Die gaan allemaal verloren. Typ de naam van de tabel om te bevestigen."), "Body")
            vraag.TextWrapping = TextWrapping.Wrap
            koppen.Children.Add(vraag) : koppen.Children.Add(naamBox)
            If Await Dialoog.ToonAsync(Me, "Tabel met gegevens verwijderen", koppen, 480, "Annuleren", "Verwijderen") <> 1 Then Return
            If Not String.Equals(If(naamBox.Text, "").Trim(), t.Naam, StringComparison.OrdinalIgnoreCase) Then
                _melding.Text = "De naam klopt niet: niets verwijderd." : Return
            End If
        End If
        Try
            Await _diensten.EigenTabellen.VerwijderTabelAsync(t.Id)
            ' Cleared and replaced before the reload, because LaadAsync without an argument
            ' selects nothing and would otherwise leave the deleted table in the editor.
            _huidig = Nothing
            _editor.Content = Kaart.CreateTextBlock(VtF($"'{t.Naam}' is verwijderd."), "Muted")
            Await LaadAsync()
            ' Hot reload: de tabel verdwijnt meteen uit het menu.
            Await VernieuwMenuAsync()
        Catch ex As Exception
            _melding.Text = Vt("Verwijderen lukte niet: ") & ex.Message
        End Try
    End Function

    ''' <summary>Schrijft de structuur van de gekozen tabel (zonder rijen) als
    ''' JSON-bestand: om in een ander bedrijf weer te importeren.</summary>
    Private Async Function ExporteerAsync() As Task
        ' The JSON is fetched from the services before the picker opens. A cancelled picker or a
        ' file without a local path ends silently, and the file is written as UTF-8 without a
        ' byte-order mark.
        Dim t = _huidig
        If t Is Nothing OrElse t.Id = 0 Then Return
        Try
            Dim json = Await _diensten.EigenTabellen.ExporteerAsync(t.Id)
            Dim window = TopLevel.GetTopLevel(Me) : If window Is Nothing Then Return
            Dim bestand = Await window.StorageProvider.SaveFilePickerAsync(New FilePickerSaveOptions With {
                .Title = "Eigen tabel exporteren", .SuggestedFileName = $"eigen-tabel-{t.Sleutel}.json", .DefaultExtension = "json",
                .FileTypeChoices = New FilePickerFileType() {New FilePickerFileType("Eigen tabel (JSON)") With {.Patterns = New String() {"*.json"}}}})
            Dim pad = bestand?.TryGetLocalPath() : If String.IsNullOrEmpty(pad) Then Return
            System.IO.File.WriteAllText(pad, json, New System.Text.UTF8Encoding(False))
            _melding.Text = Vt("Geëxporteerd naar ") & pad
        Catch ex As Exception
            _melding.Text = Vt("Exporteren lukte niet: ") & ex.Message
        End Try
    End Function

    ''' <summary>Leest een JSON-bestand van 'Exporteren…' en voegt het toe als
    ''' nieuwe eigen tabel.</summary>
    Private Async Function ImporteerAsync() As Task
        ' Only one file can be picked, with a JSON filter and an all-files filter. The text goes
        ' to the services, which return the new table, and the reload then selects it.
        Dim window = TopLevel.GetTopLevel(Me) : If window Is Nothing Then Return
        Dim bestanden = Await window.StorageProvider.OpenFilePickerAsync(New FilePickerOpenOptions With {
            .Title = "Eigen tabel importeren", .AllowMultiple = False,
            .FileTypeFilter = New FilePickerFileType() {
                New FilePickerFileType("Eigen tabel (JSON)") With {.Patterns = New String() {"*.json"}},
                FilePickerFileTypes.All}})
        If bestanden Is Nothing OrElse bestanden.Count = 0 Then Return
        Try
            Dim json As String
            Using stroom = Await bestanden(0).OpenReadAsync(), lezer As New System.IO.StreamReader(stroom)
                json = Await lezer.ReadToEndAsync()
            End Using
            Dim t = Await _diensten.EigenTabellen.ImporteerAsync(json)
            Await LaadAsync(t.Id)
            ' Hot reload: de tabel verschijnt meteen in het menu.
            Await VernieuwMenuAsync()
            _melding.Text = VtF($"'{t.Naam}' geïmporteerd ({t.Velden.Count} velden, zonder gegevens).")
        Catch ex As Exception
            ' Unlike the other actions, a failed import replaces the editor content instead of
            ' setting the message line.
            _editor.Content = Kaart.CreateTextBlock(Vt("Importeren lukte niet: ") & ex.Message, "Muted")
        End Try
    End Function

End Class
