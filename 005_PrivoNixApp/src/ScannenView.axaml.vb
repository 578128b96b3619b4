' Builds the Scannen screen, where scanned article lines are collected and then booked to a
' project, a work order (werkbon), a return from a project or a move to another location. The
' constructor builds the controls, wires their events and posts LaadAsync, which fills the
' employee, location and project choices. A code typed or scanned into the input box, and each
' line of a scanner file read by BestandAsync, goes through ScanAsync. ScanAsync either changes
' the destination (project or werkbon barcodes), adds to an existing line, or looks the code up,
' with OnbekendAsync as a fallback that links an unknown code as an EAN. All lines live in _items,
' and ToonLijnen shows them in the grid. VerwerkAsync groups the lines by destination, sends each
' group to its service and removes only the groups that succeeded; _bezig blocks new scans while
' that runs.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Templates
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Platform.Storage
Imports Avalonia.Threading
Imports System.IO
Imports PrivoNix.Aanmelding
Imports PrivoNix.Documenten
Imports PrivoNix.Personeel
Imports PrivoNix.Voorraad

''' <summary>Het scherm Scannen: scan artikels (EAN, artikelcode, tweede code
''' of barcode) of lees een bestand van de scanner in, en verwerk de lijst naar
''' een project, op een werkbon, als retour van een project of als verplaatsing
''' naar een locatie. Een onbekende EAN koppel je meteen aan een artikel.</summary>
Public Class ScannenView
    Inherits UserControl

    ''' <summary>
    ''' The four Doel values equal the positions of the choices in the _doel combo box, so
    ''' SelectedIndex is compared with them directly; reordering the choices changes what each index
    ''' means.
    ''' </summary>
    Private Const DoelProject As Integer = 0
    Private Const DoelWerkbon As Integer = 1
    Private Const DoelRetour As Integer = 2
    Private Const DoelVerplaatsen As Integer = 3

    Private ReadOnly _diensten As Diensten
    Private ReadOnly _doel As ComboBox
    Private ReadOnly _project As AutoCompleteBox
    Private ReadOnly _werkbon As TextBox
    Private ReadOnly _medewerker As ComboBox
    Private ReadOnly _naarLocatie As ComboBox
    Private ReadOnly _naarPlaats As AutoCompleteBox
    Private ReadOnly _vanLocatie As ComboBox
    Private ReadOnly _vanLabel As TextBlock
    Private ReadOnly _perScan As TextBox
    Private ReadOnly _scan As TextBox
    Private ReadOnly _lijnen As DataGrid
    Private ReadOnly _voortgang As Voortgangsbalk
    Private ReadOnly _melding As TextBlock
    Private ReadOnly _totaal As TextBlock
    Private ReadOnly _verwerk As Button
    ''' <summary>
    ''' Maps a key to the labelled wrapper made by Veld, so ToonVelden hides or shows the label and
    ''' its input together.
    ''' </summary>
    Private ReadOnly _velden As New Dictionary(Of String, Control)
    ''' <summary>
    ''' The list of record for the scanned lines: every add, increase and removal happens here, and
    ''' ToonLijnen then hands the grid a fresh copy.
    ''' </summary>
    Private ReadOnly _items As New List(Of Lijn)
    ' de kolom "Naar": zichtbaar zodra een lijn een eigen bestemming heeft
    Private ReadOnly _naarKolom As DataGridColumn =
        Kolom.Tekst("Naar", "Naar", 150, 0, Nothing)

    ''' <summary>
    ''' Id of the chosen project, empty when none is chosen; it is set by choosing from the list or
    ''' by KiesProjectAsync, and cleared by ProjectGetypt when the typed text no longer matches a
    ''' loaded project. VerwerkAsync uses it for project and retour, and an empty value stops
    ''' processing with the Ontbreekt message.
    ''' </summary>
    Private _projectId As String = ""
    ''' <summary>
    ''' The project list last loaded; the box shows only Omschrijving, so a choice is mapped back to
    ''' its Id through the first entry with that text.
    ''' </summary>
    Private _projecten As New List(Of (Id As String, Omschrijving As String))
    ''' <summary>
    ''' Order matters: _vanLocatie shows an extra first entry, so its index i means _locaties(i -
    ''' 1), while _naarLocatie has no extra entry and index i means _locaties(i).
    ''' </summary>
    Private _locaties As List(Of Locatie) = New List(Of Locatie)
    ''' <summary>
    ''' True while VerwerkAsync is sending groups; ScanAsync refuses every scan in that time by
    ''' returning False.
    ''' </summary>
    Private _bezig As Boolean

    Public Sub New(diensten As Diensten)
        _diensten = diensten

        ' de kop
        Dim kop As New StackPanel With {.Spacing = 4}
        kop.Children.Add(Kaart.CreateTextBlock("Scannen en verwerken", "PageTitle"))
        Dim uitleg = Kaart.CreateTextBlock("Kies wat er gebeurt, scan dan de artikels (of lees " &
                      "het bestand van de scanner in) en klik Verwerken. Twee keer " &
                      "hetzelfde scannen telt op. Een barcode van een project " &
                      "(PR@) of werkbon (WB@) kiest meteen het doel. Een onbekende " &
                      "EAN koppel je meteen aan een artikel.", "PageSubtitle")
        uitleg.TextWrapping = TextWrapping.Wrap
        kop.Children.Add(uitleg)
        Dim terug As New Button With {
        .Content = "← Terug", .VerticalAlignment = VerticalAlignment.Top
    }
        terug.Classes.Add("Terug")
        ' The previous screen is taken once, here; Terug goes back to it, or shows the Voorraad
        ' module when there was none (nothing happens if ToonModule is not set).
        Dim vorige As Control = diensten.NeemTerug()
        AddHandler terug.Click, Sub(sender, e)
                                    If vorige IsNot Nothing Then
                                        diensten.Ga(vorige)
                                    Else
                                        diensten.ToonModule?.Invoke("Voorraad")
                                    End If
                                End Sub
        Dim bovenrand As New Grid With {
        .ColumnDefinitions = New ColumnDefinitions("*,Auto")
    }
        bovenrand.Margin = New Thickness(0, 0, 0, 12)
        bovenrand.Children.Add(kop)
        Grid.SetColumn(terug, 1)
        bovenrand.Children.Add(terug)

        ' de stuurbalk: wat gebeurt er, met welke codes en welke hoeveelheid
        Dim stuurbalk As New WrapPanel With {.Orientation = Orientation.Horizontal}
        stuurbalk.Margin = New Thickness(0, 0, 0, 10)
        _doel = New ComboBox With {.MinWidth = 230,
                                   .ItemsSource = New String() {
                                       "Naar een project", "Op een werkbon",
                                       "Retour van een project", "Verplaatsen naar een locatie"},
                                   .SelectedIndex = 0}
        ' With FilterMode None the box shows its ItemsSource unfiltered, because ProjectGetypt
        ' reloads that list with the typed text as the search; MinimumPrefixLength 0 lets the list
        ' open on empty text.
        _project = New AutoCompleteBox With {.Watermark = VertaalFuncties.Vt("Zoek een project (nummer, omschrijving of klant)…"),
                                             .MinimumPrefixLength = 0,
                                             .FilterMode = AutoCompleteFilterMode.None,
                                             .MinWidth = 380}
        _werkbon = New TextBox With {.Watermark = "Nummer van de werkbon",
                                     .MinWidth = 180}
        _medewerker = New ComboBox With {.MinWidth = 200}
        _naarLocatie = New ComboBox With {.MinWidth = 200}
        _naarPlaats = New AutoCompleteBox With {.Watermark = VertaalFuncties.Vt("(waar het al ligt)"),
                                                .MinimumPrefixLength = 0,
                                                .MinWidth = 140}
        _vanLocatie = New ComboBox With {.MinWidth = 220}
        _vanLabel = Kaart.CreateTextBlock("Vanaf locatie", "FieldLabel")
        ' Read again by PerScan at every scan, so changing it affects only the scans that follow.
        _perScan = New TextBox With {.Text = "1", .Width = 70,
                                     .HorizontalContentAlignment = HorizontalAlignment.Right}
        ' de scaninvoer: groter en met ruimte
        _scan = New TextBox With {
            .Watermark = "Scan of typ een EAN, artikelcode of barcode (PR@…, WB@…) en druk Enter",
            .FontSize = 18, .Padding = New Thickness(10, 8)
        }
        ' Extended selection lets the Delete key remove several lines at once.
        _lijnen = New DataGrid With {.AutoGenerateColumns = False,
                                     .SelectionMode = DataGridSelectionMode.Extended,
                                     .IsReadOnly = False}
        _voortgang = New Voortgangsbalk()
        _melding = Kaart.CreateTextBlock("", "Muted")
        _totaal = Kaart.CreateTextBlock("", "Muted")
        _verwerk = New Button With {.Content = "Verwerken"}

        ' Each entry gives the key in _velden, the label text and the control that goes under the
        ' label.
        Dim invoer = {
            ("doel", "Wat gebeurt er", CType(_doel, Control)),
            ("project", "Project", CType(_project, Control)),
            ("werkbon", "Werkbon", CType(_werkbon, Control)),
            ("naarLocatie", "Naar locatie", CType(_naarLocatie, Control)),
            ("naarPlaats", "Naar plaats", CType(_naarPlaats, Control)),
            ("medewerker", "Technieker (wie haalt het)", CType(_medewerker, Control))}
        For Each rij In invoer
            Dim stuk = Veld(rij.Item2, rij.Item3)
            stuk.Margin = New Thickness(0, 0, 16, 8)
            _velden(rij.Item1) = stuk
            stuurbalk.Children.Add(stuk)
        Next
        ' "vanaf locatie": label en keuze onder elkaar
        Dim vanaf As New StackPanel With {.Spacing = 5}
        vanaf.Margin = New Thickness(0, 0, 16, 8)
        vanaf.Children.Add(_vanLabel)
        vanaf.Children.Add(_vanLocatie)
        stuurbalk.Children.Add(vanaf)
        Dim aantalVeld = Veld("Aantal per scan", _perScan)
        aantalVeld.Margin = New Thickness(0, 0, 16, 8)
        ToolTip.SetTip(_perScan, "Zoveel telt elke scan. Typ bv. 10 en scan één doos van 10.")
        stuurbalk.Children.Add(aantalVeld)

        ' de scaninvoer krijgt rechts de knop voor een bestand van de scanner
        Dim scanrij As New Grid With {
            .ColumnDefinitions = New ColumnDefinitions("*,Auto"),
            .Margin = New Thickness(0, 4, 0, 0)
        }
        scanrij.Children.Add(_scan)
        ' de knop leest een bestand van de scanner in, zodat je niets moet typen
        Dim bestand As New Button With {
            .Content = "Bestand van de scanner…",
            .Margin = New Thickness(8, 0, 0, 0),
            .VerticalAlignment = VerticalAlignment.Stretch
        }
        bestand.Classes.Add("Secondary")
        ToolTip.SetTip(bestand, "Een bestand van een scanner inlezen: P360 (project%EAN%aantal), MT2070, CS3000, de algemene TXT (PROJ./ART./AANT.) of één code per regel.")
        ' The button awaits BestandAsync, which feeds every line of the file through ScanAsync.
        AddHandler bestand.Click, Async Sub(s, e) Await BestandAsync()
        Grid.SetColumn(bestand, 1)
        scanrij.Children.Add(bestand)

        ' de lijst met gescande lijnen
        _lijnen.Columns.Add(Kolom.Tekst("Artikel", "Code", 140, 0, Nothing))
        _lijnen.Columns.Add(Kolom.Lang("Omschrijving", "Omschrijving", 220, Nothing, 3, True))
        _lijnen.Columns.Add(Kolom.Tekst("EAN", "Ean", 130, 0, Nothing))
        _lijnen.Columns.Add(Kolom.Tekst(VertaalFuncties.Vt("Locatie / plaats", "voorraad"), "Waar", 210, 0, Nothing))
        _lijnen.Columns.Add(Kolom.Rechts("Vrij", "Vrij", "{0:#,##0.##}", 70, False))
        _lijnen.Columns.Add(_naarKolom)
        _naarKolom.IsVisible = False
        ' Only this column stays editable, because the loop below makes all other columns
        ' read-only; CellEditEnded then refreshes the total.
        Dim aantal = Kolom.Bewerkbaar("Aantal", "Aantal", 90, True, 0)
        _lijnen.Columns.Add(aantal)
        ' Each cell's button captures its own Lijn, removes exactly that line from _items and
        ' rebuilds the grid.
        _lijnen.Columns.Add(New DataGridTemplateColumn With {
            .Header = "",
            .Width = New DataGridLength(46),
            .IsReadOnly = True,
            .CellTemplate = New FuncDataTemplate(Of Lijn)(
                    Function(l As Lijn, ns As INameScope) As Control
                        Dim weg As New Button With {.Content = Iconen.Maak("verwijder", 14, "")}
                        weg.Padding = New Thickness(6, 4)
                        weg.Classes.Add("Secondary")
                        ToolTip.SetTip(weg, "Lijn weghalen (of Delete)")
                        AddHandler weg.Click,
                            Sub(s, e)
                                _items.Remove(l)
                                ToonLijnen()
                            End Sub
                        Return weg
                    End Function, False)
        })
        For Each k As DataGridColumn In _lijnen.Columns
            If k IsNot aantal Then k.IsReadOnly = True
        Next
        ' de lijst krijgt ruimte, zodat de scanlijnen zichtbaar blijven
        _lijnen.MinHeight = 200
        _verwerk.Classes.Add("Primary")
        ' Verwerken is enabled when the user has write access for either of the two rights passed
        ' to Mag.
        _verwerk.IsEnabled = diensten.Mag(55, Toegang.Schrijven) OrElse
                             diensten.Mag(54, Toegang.Schrijven)
        AddHandler _verwerk.Click, Async Sub(s, e) Await VerwerkAsync()
        Dim leegmaken As New Button With {.Content = "Lijst leegmaken"}
        leegmaken.Margin = New Thickness(0, 0, 8, 0)
        leegmaken.Classes.Add("Secondary")
        AddHandler leegmaken.Click, Sub(s, e)
                                       _items.Clear()
                                       ToonLijnen()
                                       _scan.Focus()
                                   End Sub
        Dim onderbalk As New Grid With {
        .ColumnDefinitions = New ColumnDefinitions("*,Auto,Auto")
    }
        onderbalk.Margin = New Thickness(0, 8, 0, 0)
        _totaal.VerticalAlignment = VerticalAlignment.Center
        onderbalk.Children.Add(_totaal)
        Grid.SetColumn(leegmaken, 1)
        onderbalk.Children.Add(leegmaken)
        Grid.SetColumn(_verwerk, 2)
        onderbalk.Children.Add(_verwerk)

        ' de kaart, met de lijst eronder
        Dim lijsttitel = Kaart.CreateTextBlock("Gescand", "SectionTitle")
        lijsttitel.Margin = New Thickness(0, 14, 0, 6)
        _melding.TextWrapping = TextWrapping.Wrap
        _melding.Margin = New Thickness(0, 6, 0, 0)
        Dim inhoud As New StackPanel()
        ' The order of this array is the order on screen, top to bottom.
        For Each stuk As Control In New Control() {bovenrand, stuurbalk, scanrij, _melding,
                                     lijsttitel, _lijnen, onderbalk, _voortgang}
            inhoud.Children.Add(stuk)
        Next
        ' wordt het geheel langer dan het scherm, dan scroll je; rechts wat
        ' ruimte voor de scrollbalk
        Dim scroller As New ScrollViewer With {.Content = inhoud,
                                               .Padding = New Thickness(0, 0, 14, 0)}
        Content = scroller

        ' wisselingen
        AddHandler _doel.SelectionChanged, Sub(s, e) ToonVelden()
        AddHandler _project.TextChanged, Sub(s, e) ProjectGetypt()
        ' Maps the chosen description back to its project Id; when no entry matches,
        ' FirstOrDefault gives a default tuple whose Id is Nothing.
        AddHandler _project.SelectionChanged, Sub(s, e)
                                                  Dim k = TryCast(_project.SelectedItem, String)
                                                  If k IsNot Nothing Then _projectId = _projecten.FirstOrDefault(Function(x) x.Omschrijving = k).Id
                                              End Sub
        ' Choosing a target location loads its places as suggestions for Naar plaats.
        AddHandler _naarLocatie.SelectionChanged, Async Sub(s, e) Await PlaatsenAsync()
        ' Only Enter ends a scan; the box is cleared before the lookup is awaited, so the next
        ' scan starts in an empty box, and focus returns afterwards so a scanner keeps typing into
        ' it.
        AddHandler _scan.KeyDown, Async Sub(s, e)
                                      If e.Key <> Key.Enter Then Return
                                      e.Handled = True
                                      Dim code As String = If(_scan.Text, "").Trim()
                                      _scan.Text = ""
                                      Await ScanAsync(code, PerScan())
                                      _scan.Focus()
                                  End Sub
        ' Delete removes every selected line; a copy of the selection is taken before lines are
        ' removed and the grid is rebuilt.
        AddHandler _lijnen.KeyDown, Sub(s, e)
                                        If e.Key <> Key.Delete OrElse _lijnen.SelectedItems.Count = 0 Then Return
                                        e.Handled = True
                                        For Each l In _lijnen.SelectedItems.OfType(Of Lijn)().ToList()
                                            _items.Remove(l)
                                        Next
                                        ToonLijnen()
                                    End Sub
        AddHandler _lijnen.CellEditEnded, Sub(s, e) ToonTotaal()

        ' Field visibility is set for the first choice straight away; loading is posted so it runs
        ' after construction, and focus goes to the scan box only once the lists are filled.
        ToonVelden()
        Dispatcher.UIThread.Post(Async Sub()
                                     Await LaadAsync()
                                     _scan.Focus()
                                 End Sub)
    End Sub

    ''' <summary>Een veldje: het label met de invoer eronder.</summary>
    Private Shared Function Veld(label As String, c As Control) As Control
        Dim stapel As New StackPanel With {.Spacing = 5}
        stapel.Children.Add(Kaart.CreateTextBlock(label, "FieldLabel"))
        stapel.Children.Add(c)
        Return stapel
    End Function
    Private Function PerScan() As Double
        ' Only exactly zero falls back to 1, for example "10" gives 10 and "0" gives 1; a negative
        ' number is passed on as it is.
        Dim n = ScanBestand.Getal(_perScan.Text)
        Return If(n <> 0, n, 1)
    End Function

    ' Welke velden zichtbaar zijn hangt af van wat er gebeurt.
    Private Sub ToonVelden()
        ' Example: Op een werkbon (index 1) shows only the werkbon field, Verplaatsen (index 3)
        ' shows Naar locatie and Naar plaats, and project and retour show the project and
        ' technician.
        Dim d = _doel.SelectedIndex
        _velden("project").IsVisible = d = DoelProject OrElse d = DoelRetour
        _velden("medewerker").IsVisible = d = DoelProject OrElse d = DoelRetour
        _velden("werkbon").IsVisible = d = DoelWerkbon
        _velden("naarLocatie").IsVisible = d = DoelVerplaatsen
        _velden("naarPlaats").IsVisible = d = DoelVerplaatsen
        _vanLabel.Text = If(d = DoelRetour, "Terug naar locatie", "Vanaf locatie")
        _verwerk.Content = If(d = DoelVerplaatsen, "Verplaatsen",
                              If(d = DoelRetour, "Retour verwerken", "Verwerken"))
    End Sub

    ' De locatie waar het vandaan komt (bij retour: waar het naartoe gaat);
    ' 0 = per artikel nemen wat op zijn standaardlocatie ligt.
    Private Function VanLocatieId() As Integer
        ' Index 0 is the "(standaard per artikel)" entry and gives 0, as does any index out of
        ' range; with three locations, index 2 gives the Id of _locaties(1).
        Dim i = _vanLocatie.SelectedIndex
        Return If(i > 0 AndAlso i <= _locaties.Count, _locaties(i - 1).Id, 0)
    End Function

    ' ----- De lijst -----
    Private Sub ToonLijnen(Optional kies As Lijn = Nothing)
        ' The source is set to Nothing first and then to a new copy, so the grid redraws even when
        ' only an Aantal changed in place on an existing line.
        _lijnen.ItemsSource = Nothing
        _lijnen.ItemsSource = _items.ToList()
        If kies IsNot Nothing Then
            _lijnen.SelectedItem = kies
            _lijnen.ScrollIntoView(kies, Nothing)
        End If
        ' de "Naar"-kolom enkel zichtbaar als ze iets toont
        _naarKolom.IsVisible = _items.Any(Function(l) l.DoelSoort <> "")
        ToonTotaal()
    End Sub
    Private Sub ToonTotaal()
        ' The total counts every line, including lines with an Aantal of zero that VerwerkAsync
        ' will skip.
        _totaal.Text = If(_items.Count = 0, VertaalFuncties.Vt("Nog niets gescand."),
                         VertaalFuncties.VtF($"{_items.Count} lijn(en), {_items.Sum(Function(l) l.Aantal):#,##0.##} stuks"))
    End Sub

    ' ----- De bestemming van de lijnen -----
    Private Shared Function Ontbreekt(soort As String) As String
        ' Message for a group whose destination number is empty; verplaatsen and any other kind
        ' fall to the location message.
        Select Case soort
            Case "project", "retour" : Return "Kies eerst het project (of scan zijn barcode PR@…)."
            Case "werkbon" : Return "Geef eerst het nummer van de werkbon (of scan zijn barcode WB@…)."
            Case Else : Return "Kies eerst naar welke locatie het gaat."
        End Select
    End Function
    ''' <summary>
    ''' For verplaatsen the number is a location Id as text: "7" gives the Naam of the location with
    ''' Id 7, or "locatie 7" when none matches; text that does not parse looks up Id 0.
    ''' </summary>
    Private Function Beschrijf(soort As String, nummer As String) As String
        Select Case soort
            Case "verplaatsen"
                Dim nr As Integer : Integer.TryParse(nummer, nr)
                Return VertaalFuncties.VtF($"locatie {If(_locaties.FirstOrDefault(Function(l) l.Id = nr)?.Naam, nummer)}")
            Case "retour"
                Return VertaalFuncties.VtF($"retour van project {nummer}")
            Case Else
                Return $"{VertaalFuncties.Vt(soort)} {nummer}"
        End Select
    End Function
    ''' <summary>Een lijn uit de schermlijst als projectmateriaallijn.</summary>
    Private Shared Function AlsProjectLijn(x As Lijn) As ProjectMateriaalLijn
        ' Article data comes from the ScanLijn, but the quantity comes from the Lijn, so an edit
        ' made in the grid is what gets booked; Vrij becomes Beschikbaar.
        Return New ProjectMateriaalLijn With {
                .ArtId = x.Item.ArtId, .ArtType = x.Item.ArtType, .Code = x.Item.Code,
                .Omschrijving = x.Item.Omschrijving, .Eenheid = x.Item.Eenheid,
                .LocatieId = x.Item.LocatieId, .Locatie = x.Item.Locatie, .Plaats = x.Item.Plaats,
                .Aantal = x.Aantal, .Beschikbaar = x.Item.Vrij, .Kostprijs = x.Item.Kostprijs}
    End Function
    ''' <summary>
    ''' One row of the grid: a ScanLijn plus the quantity to book and an optional own destination;
    ''' an empty DoelSoort means the destination chosen at the top applies. The read-only properties
    ''' exist for the grid columns.
    ''' </summary>
    Public Class Lijn
        Public Property Item As ScanLijn
        Public Property Aantal As Double
        Public Property DoelSoort As String = ""
        Public Property DoelNummer As String = ""
        Public ReadOnly Property Code As String
            Get
                Return Item.Code
            End Get
        End Property
        Public ReadOnly Property Omschrijving As String
            Get
                Return Item.Omschrijving
            End Get
        End Property
        Public ReadOnly Property Ean As String
            Get
                Return Item.Ean
            End Get
        End Property
        Public ReadOnly Property Waar As String
            Get
                ' Example: Locatie "Magazijn" with Plaats "A1" shows "Magazijn / A1"; an empty
                ' Plaats shows only the location.
                Return Item.Locatie & If(Item.Plaats <> "", " / " & Item.Plaats, "")
            End Get
        End Property
        Public ReadOnly Property Vrij As Double
            Get
                Return Item.Vrij
            End Get
        End Property
        ''' <summary>Het eigen doel van de lijn, of “(bovenaan)” als het doel bovenaan geldt.</summary>
        Public ReadOnly Property Naar As String
            Get
                Return If(DoelSoort <> "", $"{VertaalFuncties.Vt(DoelSoort)} {DoelNummer}", VertaalFuncties.Vt("(bovenaan)"))
            End Get
        End Property
    End Class

    ' ----- Laden -----
    Private Async Function LaadAsync() As Task
        Try
            ' The list starts with a "(geen)" entry that has no Id set, so index 0 means no
            ' technician; the full list is kept in Tag so VerwerkAsync can map the chosen index
            ' back to an employee.
            Dim mensen = Await _diensten.Personeel.ZoekAsync("", WerknemerFilter.Alles)
            Dim technici As New List(Of WerknemerKort) From {New WerknemerKort With {.Naam = "(geen)"}}
            technici.AddRange(mensen)
            _medewerker.ItemsSource = technici.Select(Function(m) m.Naam).ToList()
            _medewerker.Tag = technici
            _medewerker.SelectedIndex = 0
            ' The same locations fill both combo boxes, with a leading "(standaard per artikel)"
            ' only in _vanLocatie; VanLocatieId and VerwerkAsync depend on that offset.
            _locaties = Await _diensten.Voorraadbeheer.LocatiesAsync()
            Dim namen = _locaties.Select(Function(l) l.Naam).ToList()
            _vanLocatie.ItemsSource = (New List(Of String) From {"(standaard per artikel)"}).Concat(namen).ToList()
            _vanLocatie.SelectedIndex = 0
            ToolTip.SetTip(_vanLocatie, "Waar het vandaan komt (bij retour: waar het naartoe gaat). " & "Standaard: de standaardlocatie van elk artikel. Geldt voor wat je hierna scant.")
            _naarLocatie.ItemsSource = namen
            ' An empty search loads the first project list.
            _projecten = Await _diensten.VoorraadProject.ProjectenAsync("")
            _project.ItemsSource = _projecten.Select(Function(x) x.Omschrijving).ToList()
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("Laden lukte niet: ") & ex.Message
        End Try
    End Function

    ' ----- De plaatsen van de gekozen locatie -----
    Private Async Function PlaatsenAsync() As Task
        ' An index outside the list, such as -1 when nothing is chosen, is ignored; a failed load
        ' leaves the old places in place.
        Dim i = _naarLocatie.SelectedIndex
        If i < 0 OrElse i >= _locaties.Count Then Return
        Try
            _naarPlaats.ItemsSource = Await _diensten.Voorraadbeheer.PlaatsenAsync(_locaties(i).Id)
        Catch
        End Try
    End Function

    ' ----- Het getypte project opzoeken -----
    Private Async Sub ProjectGetypt()
        ' Text equal to a loaded description (after choosing from the list, or after
        ' KiesProjectAsync sets it) keeps the current project; any other text clears the Id and
        ' reloads the list with that text as the search, ignoring failures.
        Dim tekst As String = If(_project.Text, "")
        If _projecten.Any(Function(x) x.Omschrijving = tekst) Then Return
        _projectId = ""
        Try
            _projecten = Await _diensten.VoorraadProject.ProjectenAsync(tekst)
            _project.ItemsSource = _projecten.Select(Function(x) x.Omschrijving).ToList()
        Catch
        End Try
    End Sub
    ''' <summary>Een project via zijn barcode (PR@…) kiezen. Geeft door of het gelukt is.</summary>
    Private Async Function KiesProjectAsync(nummer As String) As Task(Of Boolean)
        ' The search may return several partial matches; only an Id equal to the scanned number,
        ' ignoring case, counts. A default tuple (Id Nothing) means no match and nothing on screen
        ' changes.
        Dim projecten As List(Of (Id As String, Omschrijving As String)) = Await _diensten.VoorraadProject.ProjectenAsync(nummer)
        Dim gevonden = projecten.FirstOrDefault(Function(x) String.Equals(x.Id, nummer, StringComparison.OrdinalIgnoreCase))
        If gevonden.Id Is Nothing Then Return False
        ' _projecten is replaced before Text is set, so the TextChanged handler finds the match
        ' and does not clear the Id or start a new search.
        _projecten = New List(Of (Id As String, Omschrijving As String)) From {gevonden}
        _project.ItemsSource = _projecten.Select(Function(x) x.Omschrijving).ToList()
        _project.Text = gevonden.Omschrijving
        _projectId = gevonden.Id
        Return True
    End Function

    ' ----- Scannen: de code die je scant of intikt -----
    ' samen met het doel waar die naartoe gaat. Werkbon- en project-barcodes
    ' passen het doel aan.
    Private Async Function ScanAsync(code As String, hoeveel As Double,
            Optional doelSoort As String = "", Optional doelNummer As String = "") As Task(Of Boolean)
        ' An empty code or a scan during processing returns False, which BestandAsync counts as
        ' skipped.
        If code = "" OrElse _bezig Then Return False
        ' A code that ScanBestand.Context recognises as a context barcode yields its kind and
        ' number; for an ordinary code it gives Nothing and the article path below runs.
        Dim context = ScanBestand.Context(code)
        If context IsNot Nothing Then
            Try
            Select Case context.Value.Item1
                Case "project"
                    If Await KiesProjectAsync(context.Value.Item2) Then
                        ' Index 2 is Retour: a project barcode keeps Retour when it is chosen and
                        ' otherwise switches to Naar een project.
                        If _doel.SelectedIndex <> 2 Then _doel.SelectedIndex = 0
                        _melding.Text = VertaalFuncties.VtF($"Doel: project {context.Value.Item2}.")
                    Else
                        _melding.Text = VertaalFuncties.VtF($"Project {context.Value.Item2} bestaat niet of is niet actief.")
                    End If
                Case "werkbon"
                    ' A werkbon barcode always switches to Op een werkbon and fills the number;
                    ' the service check only sets the message, so the werkbon stays chosen even
                    ' when it reports a problem.
                    _doel.SelectedIndex = 1
                    _werkbon.Text = context.Value.Item2
                    Dim fout = Await _diensten.Scannen.WerkbonOkAsync(context.Value.Item2)
                    _melding.Text = If(fout = "", VertaalFuncties.VtF($"Doel: werkbon {context.Value.Item2}."), VertaalFuncties.Vt(fout))
                ' Other kinds of barcode only produce a message here.
                Case Else
                    _melding.Text = VertaalFuncties.VtF($"Een barcode van een {VertaalFuncties.Vt(context.Value.Item1)} wordt in dit scherm niet verwerkt; open de {VertaalFuncties.Vt(context.Value.Item1)} zelf.")
            End Select
            Catch ex As Exception
                _melding.Text = VertaalFuncties.Vt("Opzoeken lukte niet: ") & ex.Message
                Return False
            End Try
            ' Every context barcode returns True, even a project that was not found; only a lookup
            ' error returns False.
            Return True
        End If
        ' The chosen source location is used both to match existing lines and to look the code up.
        Dim van = VanLocatieId()
        ' hetzelfde: ophogen (op dezelfde plaats, naar hetzelfde doel)
        Dim bestaand = _items.LastOrDefault(Function(l) (String.Equals(l.Item.Gescand, code, StringComparison.OrdinalIgnoreCase) OrElse
                                                        String.Equals(l.Item.Code, code, StringComparison.OrdinalIgnoreCase)) AndAlso
                                                        l.DoelSoort = doelSoort AndAlso l.DoelNummer = doelNummer AndAlso
                                                        (van = 0 OrElse l.Item.LocatieId = van))
        If bestaand IsNot Nothing Then
            bestaand.Aantal += hoeveel
            _melding.Text = $"{bestaand.Code}: {bestaand.Aantal:#,##0.##}"
            ToonLijnen(bestaand)
            Return True
        End If
        ' A code the service does not know goes to the link dialog; a lookup error stops this scan
        ' with False.
        Dim gevonden As ScanArtikel = Nothing
        Try
            gevonden = Await _diensten.Scannen.ZoekCodeAsync(code, van)
            If gevonden Is Nothing Then gevonden = Await OnbekendAsync(code, van)
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("Opzoeken lukte niet: ") & ex.Message
            Return False
        End Try
        ' Nothing here means the dialog was skipped or the link failed.
        If gevonden Is Nothing Then Return False
        ' hetzelfde (artikel + locatie + plaats + doel): ophogen
        bestaand = _items.LastOrDefault(Function(l) l.Item.ArtId = gevonden.ArtId AndAlso
                                                     l.Item.LocatieId = gevonden.LocatieId AndAlso
                                                     l.Item.Plaats = gevonden.Plaats AndAlso
                                                     l.DoelSoort = doelSoort AndAlso l.DoelNummer = doelNummer)
        If bestaand IsNot Nothing Then
            bestaand.Aantal += hoeveel
        Else
            ' Gescand keeps the text exactly as scanned, so the first check can match the next
            ' identical scan without a lookup.
            bestaand = New Lijn With {.Aantal = hoeveel, .DoelSoort = doelSoort, .DoelNummer = doelNummer,
                            .Item = New ScanLijn With {
                                .ArtId = gevonden.ArtId, .ArtType = gevonden.ArtType,
                                .Code = gevonden.Code, .Omschrijving = gevonden.Omschrijving,
                                .Eenheid = gevonden.Eenheid, .Ean = gevonden.Ean,
                                .Kostprijs = gevonden.Kostprijs, .LocatieId = gevonden.LocatieId,
                                .Locatie = gevonden.Locatie, .Plaats = gevonden.Plaats,
                                .Vrij = gevonden.Vrij, .GevondenOp = gevonden.GevondenOp,
                                .Gescand = code}}
            _items.Add(bestaand)
        End If
        ' A line without a location is still added, but VerwerkAsync refuses to process while such
        ' a line is in the list.
        _melding.Text = VertaalFuncties.VtF($"{gevonden.Code} · {gevonden.Omschrijving} (gevonden op {VertaalFuncties.Vt(gevonden.GevondenOp)})") &
                        If(gevonden.LocatieId = 0, VertaalFuncties.Vt(" — geen locatie: kies Vanaf locatie."), "")
        ToonLijnen(bestaand)
        Return True
    End Function

    ' Komt een scan met geen enkel artikel overeen, dan koppel je hier de code
    ' als EAN aan een artikel. Geeft het gevonden artikel (met zijn locatie)
    ' terug, of Nothing als het niet lukte.
    Private Async Function OnbekendAsync(code As String, locatie As Integer) As Task(Of ScanArtikel)
        ' A dialog to pick the article the unknown code belongs to; each search replaces treffers,
        ' which the lambdas share, so the final choice is looked up in the latest results.
        Dim zoek As New AutoCompleteBox With {
            .Watermark = VertaalFuncties.Vt("Zoek het artikel (code of leverancierscode)…"),
            .MinimumPrefixLength = 2, .FilterMode = AutoCompleteFilterMode.None}
        Dim treffers As New List(Of Artikel)
        Dim naam = Function(x As Artikel) $"{x.Artikelcode} · {x.Omschrijving}"
        AddHandler zoek.TextChanged, Async Sub(s, e)
                                         Dim t = (If(zoek.Text, "")).Trim()
                                         ' Choosing a suggestion sets the text to its display
                                         ' name; matching that name stops a new search that would
                                         ' replace the list just chosen from.
                                         If t.Length < 2 OrElse treffers.Any(Function(x) naam(x) = t) Then Return
                                         Try
                                             treffers = Await _diensten.Artikelen.ZoekSnelAsync(t, 0, 30, Nothing, Nothing, 0)
                                             zoek.ItemsSource = treffers.Select(naam).ToList()
                                         Catch
                                         End Try
                                     End Sub
        Dim stapel As New StackPanel With {.Spacing = 8}
        Dim tekst = Kaart.CreateTextBlock(VertaalFuncties.VtF($"Code {code} is niet gekend (niet als EAN, artikelcode of tweede code). Zoek het artikel: de code wordt dan zijn EAN, en volgende keer meteen herkend."), "")
        tekst.TextWrapping = TextWrapping.Wrap
        stapel.Children.Add(tekst)
        stapel.Children.Add(zoek)
        ' The focus is posted at background priority so it runs once the dialog is on screen.
        Dispatcher.UIThread.Post(Sub() zoek.Focus(), DispatcherPriority.Background)
        ' Anything other than 1 is treated as Overslaan and the code is skipped.
        If Await Dialoog.ToonAsync(Me, "Onbekende code", stapel, 560, "Overslaan", "Koppelen en toevoegen") <> 1 Then
            _melding.Text = VertaalFuncties.VtF($"Code {code} overgeslagen.")
            Return Nothing
        End If
        ' The choice is matched by display name, using the selected item or else the typed text,
        ' so text that does not exactly match a result counts as no choice.
        Dim gekozen = treffers.FirstOrDefault(Function(x) naam(x) = If(TryCast(zoek.SelectedItem, String), zoek.Text))
        If gekozen Is Nothing Then
            _melding.Text = VertaalFuncties.VtF($"Geen artikel gekozen: code {code} overgeslagen.")
            Return Nothing
        End If
        ' The chosen article is looked up to see its current EAN; if it already has a different
        ' one, the user must confirm replacing it, and cancelling skips the code without a
        ' message.
        Dim art = Await _diensten.Scannen.ZoekCodeAsync(gekozen.Artikelcode, locatie)
        If art IsNot Nothing AndAlso art.ArtId = gekozen.Id AndAlso art.Ean <> "" AndAlso Not String.Equals(art.Ean, code, StringComparison.OrdinalIgnoreCase) Then
            Dim antwoord = Await Dialoog.VraagAsync(Me, "EAN vervangen?",
                                        VertaalFuncties.VtF($"{art.Code} heeft al EAN {art.Ean}. Vervangen door {code}?"),
                                        "Annuleren", "Vervangen")
            If antwoord <> 1 Then Return Nothing
        End If
        ' An empty result means the link succeeded; the code is then looked up again so the
        ' article comes back in the same form, with the same location, as a normal scan.
        Dim fout = Await _diensten.Scannen.KoppelEanAsync(gekozen.Id, code)
        If fout <> "" Then
            _melding.Text = fout
            Return Nothing
        End If
        Return Await _diensten.Scannen.ZoekCodeAsync(code, locatie)
    End Function

    ' ----- Een bestand van de scanner inlezen -----
    Private Async Function BestandAsync() As Task
        ' The file picker is reached through the window that holds this view; a view not in a
        ' window does nothing.
        Dim venster = TopLevel.GetTopLevel(Me)
        If venster Is Nothing Then Return
        Dim gekozen = Await venster.StorageProvider.OpenFilePickerAsync(New FilePickerOpenOptions With {
            .Title = VertaalFuncties.Vt("Bestand van de scanner"), .AllowMultiple = False,
            .FileTypeFilter = {New FilePickerFileType(VertaalFuncties.Vt("Scannerbestand")) With {
                .Patterns = {"*.txt", "*.csv", "*.dat", "*.*"}}}})
        If gekozen Is Nothing OrElse gekozen.Count = 0 Then Return
        ' A file without a local path (for example from a non-local storage provider) is ignored.
        Dim pad = gekozen(0).TryGetLocalPath()
        If String.IsNullOrEmpty(pad) Then Return
        Dim regels As List(Of ScanRegel)
        Try
            ' The whole file is read at once and parsed into scan lines; a read or parse error
            ' stops before anything is added.
            regels = ScanBestand.Lees(Await File.ReadAllTextAsync(pad))
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("Het bestand lezen lukte niet: ") & ex.Message
            Return
        End Try
        If regels.Count = 0 Then
            _melding.Text = "Er staan geen scans in dat bestand."
            Return
        End If
        ' een bestand kan voor meerdere projecten of werkbonnen zijn: elke
        ' scan krijgt dan in de lijst zijn eigen bestemming. Is er maar één
        ' project of werkbon, dan kiest dat het doel bovenaan
        Dim bestemmingen = regels.Select(Function(r) If(r.Werkbon <> "", "werkbon|" & r.Werkbon,
                           If(r.Project <> "", "project|" & r.Project, ""))).Distinct().ToList()
        Dim gemengd = bestemmingen.Count > 1
        ' Both prefixes are eight characters long, so Substring(8) leaves only the number; at
        ' least one line exists here, so bestemmingen(0) is present.
        If Not gemengd AndAlso bestemmingen(0).StartsWith("project|") Then
            Try
                ' A project that is not found changes nothing and shows no message; the scans then
                ' use whatever destination is chosen at the top.
                If Await KiesProjectAsync(bestemmingen(0).Substring(8)) Then
                    If _doel.SelectedIndex <> 2 Then _doel.SelectedIndex = 0
                End If
            Catch ex As Exception
                _melding.Text = VertaalFuncties.Vt("Opzoeken lukte niet: ") & ex.Message
                Return
            End Try
        ElseIf Not gemengd AndAlso bestemmingen(0).StartsWith("werkbon|") Then
            _doel.SelectedIndex = 1
            _werkbon.Text = bestemmingen(0).Substring(8)
        End If
        ' Counts every scan that returned False: an empty code, a lookup error or an unknown code
        ' that was skipped or not linked.
        Dim onbekend = 0
        _voortgang.Bezig(0, "", VertaalFuncties.VtF($"{regels.Count} scans inlezen…"))
        ' Lines are scanned one by one, so an unknown code opens its dialog and waits before the
        ' next line is read.
        For Each regel As ScanRegel In regels
            ' bij een gemengd bestand krijgt elke scan zijn eigen bestemming,
            ' anders geldt het doel bovenaan
            Dim doel = If(Not gemengd, "", If(regel.Werkbon <> "", "werkbon",
                          If(regel.Project <> "", "project", "")))
            Dim doelnr = If(Not gemengd, "", If(regel.Werkbon <> "", regel.Werkbon, regel.Project))
            If Not Await ScanAsync(regel.Code, regel.Aantal, doel, doelnr) Then onbekend += 1
        Next
        _voortgang.Klaar(VertaalFuncties.VtF($"{regels.Count - onbekend} van {regels.Count} scans ingelezen uit {IO.Path.GetFileName(pad)}."),
                         If(onbekend > 0, VertaalFuncties.VtF($"{onbekend} code(s) overgeslagen."), "") &
                         If(gemengd, VertaalFuncties.Vt(" Het bestand bevat meerdere projecten of werkbonnen: zie kolom Naar."), ""))
        _scan.Focus()
    End Function

    ' ----- Verwerken: de hele lijst -----
    Private Async Function VerwerkAsync() As Task
        ' Commits a quantity still being typed in the grid, so it counts in this run.
        _lijnen.CommitEdit()
        ' Lines with Aantal zero or less are not sent, and they stay in the list afterwards.
        Dim aanwezig = _items.Where(Function(l) l.Aantal > 0).ToList()
        If aanwezig.Count = 0 Then
            _melding.Text = "Scan eerst iets."
            Return
        End If
        Dim doel = _doel.SelectedIndex
        ' elke lijn naar haar eigen bestemming; zonder eigen bestemming geldt
        ' het doel bovenaan
        Dim kop = Function() As (String, String)
                      Select Case doel
                          Case DoelProject : Return ("project", _projectId)
                          Case DoelRetour : Return ("retour", _projectId)
                          Case DoelWerkbon : Return ("werkbon", (If(_werkbon.Text, "")).Trim())
                          Case Else
                              Dim i = _naarLocatie.SelectedIndex
                              Return ("verplaatsen", If(i >= 0 AndAlso i < _locaties.Count, _locaties(i).Id.ToString(), ""))
                      End Select
                  End Function
        Dim bestemming = Function(l As Lijn) As (String, String)
                             ' An own destination "project" becomes "retour" when Retour is chosen
                             ' at the top, so a mixed file read in Retour mode returns to each
                             ' project; werkbon lines keep going to their werkbon.
                             If l.DoelSoort <> "" Then Return (If(doel = DoelRetour AndAlso l.DoelSoort = "project", "retour", l.DoelSoort), l.DoelNummer)
                             Return kop()
                         End Function
        ' Groups by value of the (kind, number) pair: two lines for P1 and one for W5 give two
        ' groups, each sent in a single call below.
        Dim groepen = aanwezig.GroupBy(bestemming).ToList()
        For Each g In groepen
            ' One group without a number stops the whole run before anything is sent.
            If g.Key.Item2 = "" Then
                _melding.Text = Ontbreekt(g.Key.Item1)
                Return
            End If
        Next
        Dim naar = String.Join(", ", groepen.Select(Function(g) VertaalFuncties.VtF($"{g.Count()} naar {Beschrijf(g.Key.Item1, g.Key.Item2)}")))
        Dim zonderLocatie = aanwezig.Where(Function(l) l.Item.LocatieId = 0).ToList()
        If zonderLocatie.Count > 0 Then
            _melding.Text = VertaalFuncties.VtF($"{zonderLocatie.Count} lijn(en) zonder locatie (bv. {zonderLocatie(0).Code}): kies Vanaf locatie en scan ze opnieuw.")
            Return
        End If
        ' lijnen met minder vrije voorraad dan je boekt (niet bij retour)
        Dim tekorten = aanwezig.Where(Function(l) bestemming(l).Item1 <> "retour").Count(Function(l) l.Aantal > l.Vrij + 0.0001)
        Dim bevestig = VertaalFuncties.VtF($"{aanwezig.Count} lijn(en): {naar}.") &
                       If(tekorten > 0, VertaalFuncties.VtF($" Let op: bij {tekorten} lijn(en) ligt er minder dan je boekt (de voorraad wordt negatief, zoals TALTENIX toelaat)."), "")
        If Await Dialoog.VraagAsync(Me, "Verwerken?", bevestig,
                                    "Annuleren", CStr(_verwerk.Content)) <> 1 Then Return
        ' The selected index maps back to the employee list kept in Tag by LaadAsync; without that
        ' list or a selection the Id is 0.
        Dim technici As List(Of WerknemerKort) = TryCast(_medewerker.Tag, List(Of WerknemerKort))
        Dim idMedewerker As Integer = If(technici Is Nothing OrElse _medewerker.SelectedIndex < 0, 0,
                                         technici(_medewerker.SelectedIndex).Id)
        ' de plaats op de locatie waarnaar verplaatst wordt (vrij te typen)
        Dim vrijeLocatie As String = If(_naarPlaats.Text, "").Trim()
        ' Blocks scans and a second click while the groups are being sent.
        _bezig = True
        _verwerk.IsEnabled = False
        Dim gelukt As New List(Of String)
        Dim fouten As New List(Of String)
        Try
            For Each g In groepen
                Dim lijst = g.ToList()
                For Each l In lijst
                    ' The edited quantity is copied into the ScanLijn, because the werkbon and
                    ' verplaatsen calls send the ScanLijn items themselves.
                    l.Item.Aantal = l.Aantal
                Next
                Dim fout As String = ""
                ' An exception becomes that group's error, so the remaining groups are still sent.
                Try
                    Select Case g.Key.Item1
                        Case "project" : fout = Await _diensten.VoorraadProject.NaarProjectAsync(g.Key.Item2, idMedewerker, lijst.Select(Function(l) AlsProjectLijn(l)))
                        Case "retour" : fout = Await _diensten.VoorraadProject.RetourAsync(g.Key.Item2, idMedewerker, lijst.Select(Function(l) AlsProjectLijn(l)))
                        Case "werkbon" : fout = Await _diensten.Scannen.NaarWerkbonAsync(g.Key.Item2, lijst.Select(Function(l) l.Item).ToList())
                        Case Else : fout = Await _diensten.Scannen.VerplaatsAsync(CInt(g.Key.Item2), vrijeLocatie, lijst.Select(Function(l) l.Item).ToList())
                    End Select
                Catch ex As Exception
                    fout = ex.Message
                End Try
                If fout = "" Then
                    gelukt.Add(VertaalFuncties.VtF($"{lijst.Count} naar {Beschrijf(g.Key.Item1, g.Key.Item2)}"))
                    ' Only the lines of a successful group leave the list, so a retry sends just
                    ' the groups that failed.
                    For Each l In lijst : _items.Remove(l) : Next
                Else
                    fouten.Add($"{Beschrijf(g.Key.Item1, g.Key.Item2)}: {VertaalFuncties.Vt(fout)}")
                End If
            Next
        Finally
            ' Runs even when something outside the per-group handling throws, so scanning is never
            ' left blocked.
            _bezig = False
            _verwerk.IsEnabled = True
        End Try
        ToonLijnen()
        If fouten.Count = 0 Then
            ' The extra note about prices appears when Op een werkbon is chosen or any group went
            ' to a werkbon.
            _voortgang.Klaar(VertaalFuncties.Vt("Verwerkt: ") & String.Join(", ", gelukt) & ".",
                             If(doel <> DoelWerkbon AndAlso Not groepen.Any(Function(g) g.Key.Item1 = "werkbon"),
                                "", "De lijnen staan op de werkbon, afgeboekt van hun locatie, met de prijs volgens de werkbon."))
        Else
            _voortgang.Fout(If(gelukt.Count > 0, VertaalFuncties.Vt("Deels verwerkt: ") & String.Join(", ", gelukt) &
                                         VertaalFuncties.Vt(". Wat niet lukte blijft in de lijst."), "Niet verwerkt; alles blijft in de lijst."),
                            String.Join(Environment.NewLine, fouten))
        End If
        _scan.Focus()
    End Function

End Class
