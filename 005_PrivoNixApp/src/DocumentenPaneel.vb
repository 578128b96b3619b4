' Builds a settings panel with a searchable list of document settings on the left and, on the
' right, an editable card for the chosen document: its layout file, its options and three printer
' slots. LaadAsync runs once after construction and fetches the choice lists and the short list,
' which Filter then puts in the grid. Selecting a row goes through GekozenAsync, which can offer
' to save pending edits before it fetches the full setting and passes it to Vul. Every edit
' handler calls Gewijzigd, which enables saving. The _vullen flag and the _controle counter keep
' programmatic filling from counting as an edit and keep stale path checks from overwriting newer
' ones.
Imports System.Threading
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Afdrukken
Imports PrivoNix.Relaties

''' <summary>
''' Instellingenpaneel "Documenten": welk document welk lay-outbestand,
''' welke opties en welke printers krijgt. Links een lijst met zoekveld,
''' rechts een kaart per document. Wat bewaard wordt, geldt ook in TALTENIX.
''' </summary>
Public Class DocumentenPaneel
    Inherits UserControl

    ''' <summary>
    ''' Shared by all three printer combo boxes. Vul selects an entry by matching Waarde against the
    ''' stored duplex value, and Ingevuld stores 0 when nothing is selected.
    ''' </summary>
    Private Shared ReadOnly DuplexKeuzes As New List(Of Keuze) From {
        New Keuze With {.Waarde = 0, .Tekst = "Zoals de printer"},
        New Keuze With {.Waarde = 1, .Tekst = "Enkelzijdig"},
        New Keuze With {.Waarde = 2, .Tekst = "Dubbelzijdig, korte zijde"},
        New Keuze With {.Waarde = 3, .Tekst = "Dubbelzijdig, lange zijde"}}

    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Filled by LaadAsync and read by Vul to select type and language, so Vul depends on loading
    ''' having succeeded first.
    ''' </summary>
    Private _lijsten As DocumentInstellingLijsten
    ''' <summary>
    ''' The unfiltered short list. It stays Nothing until LaadAsync fetches it, and Filter does
    ''' nothing while it is Nothing.
    ''' </summary>
    Private _alles As List(Of DocumentInstellingKort)
    ''' <summary>
    ''' The setting shown on the card. It is Nothing until the first selection, and Gewijzigd,
    ''' BewaarAsync and ProefAsync all check for that before doing anything.
    ''' </summary>
    Private _doc As DocumentInstelling
    ''' <summary>
    ''' True while Vul writes values into the controls, so that the change events those writes raise
    ''' are not counted as edits.
    ''' </summary>
    Private _vullen As Boolean
    Private _gewijzigd As Boolean
    Private ReadOnly _zoek As New TextBox With {.Watermark = "Zoek een document…",
        .MinHeight = 36, .Margin = New Thickness(0, 0, 0, 8)}
    Private ReadOnly _grid As New DataGrid With {.AutoGenerateColumns = False,
        .IsReadOnly = True, .SelectionMode = DataGridSelectionMode.Single}
    Private ReadOnly _titel As TextBlock = Kaart.CreateTextBlock("Documenten", "SectionTitle")
    Private ReadOnly _onder As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _melding As New Border With {.IsVisible = False, .Margin = New Thickness(0, 0, 0, 10)}
    Private ReadOnly _meldingTekst As New TextBlock With {.TextWrapping = TextWrapping.Wrap,
        .FontWeight = FontWeight.SemiBold}
    Private ReadOnly _btnBewaar As New Button With {.Content = "Bewaren", .IsEnabled = False}
    Private ReadOnly _btnProef As New Button With {.Content = "Proef-PDF", .IsVisible = False}
    Private ReadOnly _kaart As New StackPanel With {.Spacing = 16}
    Private ReadOnly _map As New TextBox
    Private ReadOnly _bestand As New TextBox
    Private ReadOnly _bestandAlt As New TextBox
    Private ReadOnly _alias As New TextBox
    Private ReadOnly _aliasAlt As New TextBox
    Private ReadOnly _bereikbaar As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _type As New ComboBox With {.HorizontalAlignment = HorizontalAlignment.Stretch}
    Private ReadOnly _taal As New ComboBox With {.HorizontalAlignment = HorizontalAlignment.Stretch}
    Private ReadOnly _voorbeeld As New CheckBox With {.Content = "Voorbeeld tonen voor het afdrukken"}
    Private ReadOnly _kopie As New CheckBox With {.Content = "Kopieer naar tijdelijke map"}
    Private ReadOnly _logo As CheckBox() = {
        New CheckBox With {.Content = "Logo 1"},
        New CheckBox With {.Content = "Logo 2"},
        New CheckBox With {.Content = "Logo 3"}}
    ''' <summary>
    ''' Holds three entries, created in Bouw. Entry i edits slot d.Printers(i) in both Vul and
    ''' Ingevuld.
    ''' </summary>
    Private ReadOnly _printers As New List(Of (Drukker As AutoCompleteBox,
                                               Kopies As TextBox, Lade As TextBox,
                                               Duplex As ComboBox, Liggend As CheckBox,
                                               Bereik As TextBox, AantalPaginas As TextBox))
    ''' <summary>
    ''' Serial number for ToonBereikbaar. Each call takes a new value, and a run that finds a newer
    ''' value after an await drops its result.
    ''' </summary>
    Private _controle As Integer

    Public Sub New(diensten As Diensten)
        _diensten = diensten
        Content = Bouw()
        ' Loading is posted to the UI dispatcher so the constructor can return before any data
        ' arrives. LaadAsync catches its own errors and shows them in the banner.
        Dispatcher.UIThread.Post(Async Sub()
                                     Await LaadAsync()
                                 End Sub)
    End Sub

    Private Function Mag(nodig As Aanmelding.Toegang) As Boolean
        ' Asks the service whether the requested access level is allowed for the fixed value 21.
        ' Vul uses the answer to enable or disable the card.
        Return _diensten.Mag(21, nodig)
    End Function

    Private Function Bouw() As Control
        _grid.Columns.Add(Kolom.Lang("Document", "Naam", 160, Nothing, 2, False))
        _grid.Columns.Add(Kolom.Tekst("Lay-out", "Bestand", 150, 0, Nothing))
        _grid.Columns.Add(Kolom.Lang("Printer", "Printer", 120, Nothing, 1, False))
        ' If replacing ItemsSource clears or changes the selection, GekozenAsync ignores a null
        ' item and the Report that is already open.
        AddHandler _grid.SelectionChanged, Async Sub() Await GekozenAsync()
        AddHandler _zoek.TextChanged, Sub() Filter()

        Dim links As New Grid With {.RowDefinitions = New RowDefinitions("Auto,*"),
            .MinWidth = 380}
        links.Children.Add(Ouder.Los(_zoek))
        Grid.SetRow(_grid, 1)
        links.Children.Add(Ouder.Los(_grid))

        _titel.FontSize = 20
        _onder.TextWrapping = TextWrapping.Wrap
        _btnBewaar.Classes.Add("Primary")
        _btnBewaar.Classes.Add("Bewaar")
        _btnProef.Classes.Add("Secondary")
        ToolTip.SetTip(_btnProef, "Maakt een PDF van het laatste document van deze soort, met deze lay-out.")
        AddHandler _btnBewaar.Click, Async Sub() Await BewaarAsync()
        AddHandler _btnProef.Click, Async Sub() Await ProefAsync()
        Dim knoppen As New StackPanel With {.Orientation = Orientation.Horizontal,
            .Spacing = 8, .HorizontalAlignment = HorizontalAlignment.Right}
        knoppen.Children.Add(Ouder.Los(_btnProef))
        knoppen.Children.Add(Ouder.Los(_btnBewaar))
        Dim kop As New StackPanel With {.Spacing = 8, .Margin = New Thickness(0, 0, 0, 12)}
        kop.Children.Add(knoppen)
        kop.Children.Add(Ouder.Los(_titel))
        kop.Children.Add(Ouder.Los(_onder))
        _melding.Classes.Add("Uitleg")
        _melding.Child = Ouder.Los(_meldingTekst)

        _bereikbaar.TextWrapping = TextWrapping.Wrap
        Dim laydout As New StackPanel With {.Spacing = 8}
        laydout.Children.Add(Kaart.CreateTextBlock("Lay-out", "SectionTitle"))
        laydout.Children.Add(Veld("Map met de lay-outs", _map))
        laydout.Children.Add(Twee(Veld("Bestand", _bestand), Veld("Alternatief bestand", _bestandAlt)))
        laydout.Children.Add(Ouder.Los(_bereikbaar))
        laydout.Children.Add(Twee(Veld("Naam (alias)", _alias), Veld("Naam alternatief", _aliasAlt)))
        laydout.Children.Add(Twee(Veld("Soort", _type), Veld("Taal", _taal)))
        Dim opties As New WrapPanel
        For Each ck In {_voorbeeld, _kopie, _logo(0), _logo(1), _logo(2)}
            ck.Margin = New Thickness(0, 0, 18, 4)
            opties.Children.Add(ck)
        Next
        laydout.Children.Add(opties)
        _kaart.Children.Add(KaartRand(laydout))
        ' The tuple is added before its block is built, so _printers(i - 1) is the entry just
        ' created for printer i.
        For i = 1 To 3
            _printers.Add((New AutoCompleteBox With {.FilterMode = AutoCompleteFilterMode.Contains,
                .MinimumPrefixLength = 0, .HorizontalAlignment = HorizontalAlignment.Stretch},
                New TextBox With {.TextAlignment = TextAlignment.Right},
                New TextBox With {.TextAlignment = TextAlignment.Right},
                New ComboBox With {.ItemsSource = DuplexKeuzes, .HorizontalAlignment = HorizontalAlignment.Stretch},
                New CheckBox With {.Content = "Liggend"},
                New TextBox With {.TextAlignment = TextAlignment.Right},
                New TextBox With {.TextAlignment = TextAlignment.Right}))
            Dim blok As New StackPanel With {.Spacing = 8}
            blok.Children.Add(Kaart.CreateTextBlock(VertaalFuncties.VtF($"Printer {i}"), "SectionTitle"))
            blok.Children.Add(Veld("Printer", _printers(i - 1).Drukker))
            blok.Children.Add(Twee(Veld("Aantal kopies", _printers(i - 1).Kopies),
                Veld("Lade", _printers(i - 1).Lade)))
            blok.Children.Add(Twee(Veld("Duplex", _printers(i - 1).Duplex),
                Veld("Vanaf pagina (0 = alle)", _printers(i - 1).Bereik)))
            blok.Children.Add(Twee(Veld("Aantal pagina's", _printers(i - 1).AantalPaginas),
                Veld("", _printers(i - 1).Liggend)))
            _kaart.Children.Add(KaartRand(blok))
        Next
        ' Every input control reports edits through Gewijzigd. Only map and bestand also start a
        ' reachability check, because the checked path is built from those two fields.
        For Each t As TextBox In {_map, _bestand, _bestandAlt, _alias, _aliasAlt}
            AddHandler t.TextChanged, Sub() Gewijzigd()
        Next
        AddHandler _map.TextChanged, Sub() ToonBereikbaar()
        AddHandler _bestand.TextChanged, Sub() ToonBereikbaar()
        For Each c In {_type, _taal}
            AddHandler c.SelectionChanged, Sub() Gewijzigd()
        Next
        For Each ck In {_voorbeeld, _kopie, _logo(0), _logo(1), _logo(2)}
            AddHandler ck.IsCheckedChanged, Sub() Gewijzigd()
        Next
        For Each p In _printers
            AddHandler p.Drukker.TextChanged, Sub() Gewijzigd()
            For Each t As TextBox In {p.Kopies, p.Lade, p.Bereik, p.AantalPaginas}
                AddHandler t.TextChanged, Sub() Gewijzigd()
            Next
            AddHandler p.Duplex.SelectionChanged, Sub() Gewijzigd()
            AddHandler p.Liggend.IsCheckedChanged, Sub() Gewijzigd()
        Next

        Dim scroller As New ScrollViewer With {.Content = _kaart, .Padding = New Thickness(0, 0, 14, 0)}
        Dim inhoud As New Grid With {.RowDefinitions = New RowDefinitions("Auto,Auto,*")}
        inhoud.Children.Add(kop)
        Grid.SetRow(_melding, 1)
        inhoud.Children.Add(Ouder.Los(_melding))
        Grid.SetRow(scroller, 2)
        inhoud.Children.Add(scroller)
        ' The card stays hidden until Vul shows a document.
        _kaart.IsVisible = False

        ' The list takes two parts of the width and the card three, with a fixed 24-pixel gap
        ' between them.
        Dim indeling As New Grid With {.ColumnDefinitions = New ColumnDefinitions("2*,24,3*")}
        indeling.Children.Add(links)
        Grid.SetColumn(inhoud, 2)
        indeling.Children.Add(inhoud)
        Return indeling
    End Function

    ''' <summary>
    ''' An empty label gives the control a 24-pixel top margin instead, so it lines up with a
    ''' labelled neighbour. The Liggend checkbox is placed this way.
    ''' </summary>
    Private Shared Function Veld(label As String, c As Control) As Control
        Dim blok As New StackPanel With {.Spacing = 5}
        If label <> "" Then
            blok.Children.Add(Kaart.CreateTextBlock(label, "FieldLabel"))
        Else
            c.Margin = New Thickness(0, 24, 0, 0)
        End If
        blok.Children.Add(c)
        Return blok
    End Function

    ''' <summary>
    ''' Puts two controls side by side in equal-width columns with a 16-pixel gap.
    ''' </summary>
    Private Shared Function Twee(a As Control, b As Control) As Control
        Dim rij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,16,*")}
        rij.Children.Add(a)
        Grid.SetColumn(b, 2)
        rij.Children.Add(b)
        Return rij
    End Function

    Private Shared Function KaartRand(inhoud As Control) As Border
        Dim r As New Border With {.Child = inhoud}
        r.Classes.Add("Card")
        Return r
    End Function

    Private Sub Filter()
        If _alles Is Nothing Then Return
        Dim zoek = If(_zoek.Text, "").Trim
        ' Matches case-insensitively on a substring of Naam or Bestand, and an empty search shows
        ' everything. For example, "fact" matches a Naam of "Factuur". A new list is built on
        ' every keystroke.
        _grid.ItemsSource = _alles.Where(Function(d) zoek = "" OrElse
            d.Naam.Contains(zoek, StringComparison.OrdinalIgnoreCase) OrElse
            d.Bestand.Contains(zoek, StringComparison.OrdinalIgnoreCase)).ToList
    End Sub

    ''' <summary>
    ''' _vullen is set before any control is touched, so the events raised by the assignments below
    ''' do not mark the card as changed.
    ''' </summary>
    Private Sub Vul(d As DocumentInstelling)
        _vullen = True
        _doc = d
        Melding("")
        _titel.Text = d.Naam
        ' A new document gets an instruction line. An existing one shows its Report number, plus
        ' the last change time and author when GewijzigdOp has a value.
        _onder.Text = If(d.IsNieuw,
            "Voor dit document is nog geen lay-out ingesteld. Vul minstens het bestand in en bewaar.",
            VertaalFuncties.VtF($"Document {d.Report}") & If(d.GewijzigdOp.HasValue,
                VertaalFuncties.VtF($" · laatst gewijzigd {d.GewijzigdOp:dd/MM/yyyy HH:mm} door {d.GewijzigdDoor}"), ""))
        _map.Text = d.Map
        _bestand.Text = d.Bestand
        _bestandAlt.Text = d.BestandAlternatief
        _alias.Text = d.AliasNaam
        _aliasAlt.Text = d.AliasAlternatief
        ' A stored value with no matching entry leaves the combo box empty, and Ingevuld then
        ' saves 1 for type and language.
        _type.SelectedItem = _lijsten.Types.FirstOrDefault(Function(k) k.Waarde = d.Type)
        _taal.SelectedItem = _lijsten.Talen.FirstOrDefault(Function(k) k.Waarde = d.Taal)
        _voorbeeld.IsChecked = d.Voorbeeld
        _kopie.IsChecked = d.KopieNaarTijdelijkeMap
        _logo(0).IsChecked = d.Logo1
        _logo(1).IsChecked = d.Logo2
        _logo(2).IsChecked = d.Logo3
        For i = 0 To 2
            Dim p = d.Printers(i)
            With _printers(i)
                .Drukker.Text = p.Printer
                .Kopies.Text = p.Kopies.ToString
                .Lade.Text = p.Lade.ToString
                .Duplex.SelectedItem = DuplexKeuzes.FirstOrDefault(Function(k) k.Waarde = p.Duplex)
                .Liggend.IsChecked = p.Liggend
                .Bereik.Text = p.Bereik.ToString
                .AantalPaginas.Text = p.AantalPaginas.ToString
            End With
        Next
        _kaart.IsVisible = True
        ' Adding requires Toevoegen and editing requires Wijzigen. A disabled card also keeps
        ' Bewaren off, because both Gewijzigd and the reset below read _kaart.IsEnabled.
        _kaart.IsEnabled = Mag(If(d.IsNieuw, Aanmelding.Toegang.Toevoegen, Aanmelding.Toegang.Wijzigen))
        ' The test PDF is offered only for documents that are already saved and whose Report is
        ' one of the five listed values.
        _btnProef.IsVisible = Not d.IsNieuw AndAlso
            (d.Report = 1 OrElse d.Report = 7 OrElse d.Report = 8 OrElse d.Report = 34 OrElse d.Report = 67)
        ToonBereikbaar()
        ' Wat hier zelf ingevuld wordt, hoort niet als een wijziging te tellen.
        Dispatcher.UIThread.Post(Sub()
                                     _vullen = False
                                     _gewijzigd = d.IsNieuw
                                     _btnBewaar.IsEnabled = _gewijzigd AndAlso _kaart.IsEnabled
                                 End Sub, DispatcherPriority.Background)
    End Sub

    Private Sub Gewijzigd()
        ' Edits are ignored while Vul is filling the card and before any document is open.
        If _vullen OrElse _doc Is Nothing Then Return
        _gewijzigd = True
        _btnBewaar.IsEnabled = _kaart.IsEnabled
    End Sub

    ''' <summary>
    ''' Writes the control values back into the _doc object itself and returns that same object.
    ''' Missing text becomes "", a missing type or language becomes 1, and a missing duplex choice
    ''' becomes 0.
    ''' </summary>
    Private Function Ingevuld() As DocumentInstelling
        Dim d = _doc
        d.Map = If(_map.Text, "")
        d.Bestand = If(_bestand.Text, "")
        d.BestandAlternatief = If(_bestandAlt.Text, "")
        d.AliasNaam = If(_alias.Text, "")
        d.AliasAlternatief = If(_aliasAlt.Text, "")
        d.Type = If(TryCast(_type.SelectedItem, Keuze)?.Waarde, 1)
        d.Taal = If(TryCast(_taal.SelectedItem, Keuze)?.Waarde, 1)
        d.Voorbeeld = _voorbeeld.IsChecked.GetValueOrDefault()
        d.KopieNaarTijdelijkeMap = _kopie.IsChecked.GetValueOrDefault()
        d.Logo1 = _logo(0).IsChecked.GetValueOrDefault()
        d.Logo2 = _logo(1).IsChecked.GetValueOrDefault()
        d.Logo3 = _logo(2).IsChecked.GetValueOrDefault()
        For i = 0 To 2
            Dim p = _printers(i)
            d.Printers(i) = New PrinterInstelling With {
                .Printer = If(p.Drukker.Text, ""), .Kopies = Geheel(p.Kopies.Text),
                .Lade = Geheel(p.Lade.Text), .Duplex = If(TryCast(p.Duplex.SelectedItem, Keuze)?.Waarde, 0),
                .Liggend = p.Liggend.IsChecked.GetValueOrDefault(), .Bereik = Geheel(p.Bereik.Text),
                .AantalPaginas = Geheel(p.AantalPaginas.Text)}
        Next
        Return d
    End Function

    ''' <summary>
    ''' Trims the text and parses it, returning 0 when it cannot. For example, " 2 " gives 2, while
    ''' "2a", an empty field or a number beyond Integer range gives 0.
    ''' </summary>
    Private Shared Function Geheel(t As String) As Integer
        Dim v As Integer
        Return If(Integer.TryParse((If(t, "")).Trim, v), v, 0)
    End Function

    ''' <summary>
    ''' Passing an empty text hides the banner.
    ''' </summary>
    Private Sub Melding(tekst As String)
        _meldingTekst.Text = tekst
        _melding.IsVisible = tekst <> ""
    End Sub

    ''' <summary>
    ''' The choice lists are loaded before the document list because Vul needs them. If either call
    ''' throws, the error appears in the banner and the grid stays empty when _alles was never set.
    ''' </summary>
    Private Async Function LaadAsync() As Task
        Try
            _lijsten = Await _diensten.DocumentInstellingen.LijstenAsync()
            _type.ItemsSource = _lijsten.Types
            _taal.ItemsSource = _lijsten.Talen
            For Each p In _printers
                ' All three printer boxes share the same list of printers for autocompletion.
                p.Drukker.ItemsSource = _lijsten.Printers
            Next
            _alles = Await _diensten.DocumentInstellingen.LijstAsync()
            Filter()
            _onder.Text = "Kies links een document. Wat hier staat, geldt ook in TALTENIX (Instellingen › Documenten)."
        Catch ex As Exception
            Melding(VertaalFuncties.Vt("Laden lukte niet: ") & ex.Message)
        End Try
    End Function

    Private Async Function GekozenAsync() As Task
        Dim d = TryCast(_grid.SelectedItem, DocumentInstellingKort)
        ' Choosing the row whose Report is already open does nothing, which also absorbs the
        ' selection events that Filter can cause.
        If d Is Nothing OrElse (_doc IsNot Nothing AndAlso _doc.Report = d.Report) Then Return
        ' The question is asked only when there are edits the user is allowed to save.
        If _gewijzigd AndAlso _kaart.IsEnabled Then
            Dim antwoord = Await Dialoog.VraagAsync(Me, "Wijzigingen bewaren?",
                VertaalFuncties.VtF($"De instellingen van {_doc.Naam} zijn nog niet bewaard."),
                "Niet bewaren", "Bewaren")
            ' Answer 1 saves first. If that save fails, the switch is cancelled and the old
            ' document stays on the card.
            If antwoord = 1 AndAlso Not Await BewaarAsync() Then Return
        End If
        Try
            Vul(Await _diensten.DocumentInstellingen.HaalAsync(d.Report))
        Catch ex As Exception
            Melding(VertaalFuncties.Vt("Openen lukte niet: ") & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Een netwerkmap (UNC) antwoordt de eerste keer soms pas na tientallen
    ''' seconden. Daarom kijkt dit op de achtergrond na, met een limiet van
    ''' 3 seconden, zonder de kaart te vertragen.
    ''' </summary>
    Private Async Sub ToonBereikbaar()
        ' Environment variables in the folder are expanded, so a folder such as
        ' %USERPROFILE%\layouts is checked as the real path.
        Dim map = Environment.ExpandEnvironmentVariables(If(_map.Text, "").Trim)
        Dim bestand = If(_bestand.Text, "").Trim
        ' The counter is increased before the empty check, so clearing a field also cancels any
        ' check still pending.
        Dim serie = Interlocked.Increment(_controle)
        If map = "" OrElse bestand = "" Then
            _bereikbaar.Text = ""
            Return
        End If
        Dim pad = IO.Path.Combine(map, bestand)
        _bereikbaar.Text = VertaalFuncties.VtF($"Nakijken of {pad} bereikbaar is…")
        _bereikbaar.Foreground = Thema.Borstel("#5F6773")
        ' Acts as a debounce. Each keystroke starts a new run, and only the run whose serial
        ' number is still current after 400 ms goes on. For example, typing three characters
        ' within 400 ms leaves only the third run active.
        Await Task.Delay(400)
        If serie <> _controle Then Return
        ' File.Exists runs on the thread pool so a slow network folder cannot freeze the UI. Any
        ' exception counts as not found.
        Dim vraag = Task.Run(Function()
                                 Try
                                     Return IO.File.Exists(pad)
                                 Catch
                                     Return False
                                 End Try
                             End Function)
        ' Races the existence check against a 3-second delay. If the delay finishes first, the
        ' result of the check is never read.
        Dim klaar = Await Task.WhenAny(vraag, Task.Delay(3000))
        If serie <> _controle Then Return
        ' A path counts as found only when the check finished first and returned True. The texts
        ' below tell apart "not found" from "no answer in time".
        Dim gevonden = (klaar Is vraag AndAlso vraag.Result)
        _bereikbaar.Text =
            If(gevonden,
                VertaalFuncties.VtF($"✓ Gevonden: {pad}"),
                If(klaar Is vraag,
                   VertaalFuncties.VtF($"Niet gevonden vanaf deze pc: {pad}"),
                   VertaalFuncties.VtF($"Geen antwoord van {map} binnen 3 seconden (netwerkmap niet bereikbaar vanaf deze pc?)"))) &
            If(Not gevonden AndAlso _diensten.Instellingen.LayoutMap <> "",
               VertaalFuncties.VtF($" Deze app gebruikt nu de map {_diensten.Instellingen.LayoutMap} (Instellingen)."), "")
        _bereikbaar.Foreground = Thema.Borstel(If(gevonden, "#2F7D32", "#C53030"))
    End Sub

    ''' <returns>Of het bewaren gelukt is.</returns>
    Private Async Function BewaarAsync() As Task(Of Boolean)
        ' The button is disabled while saving so a second click cannot start a parallel save.
        If _doc Is Nothing Then Return False
        _btnBewaar.IsEnabled = False
        Try
            Dim fout = Await _diensten.DocumentInstellingen.BewaarAsync(Ingevuld())
            ' A non-empty string from the service means the save was refused. It is shown in the
            ' banner and the user can try again.
            If fout <> "" Then
                Melding(fout)
                _btnBewaar.IsEnabled = True
                Return False
            End If
            ' The Report is kept before reloading because Vul replaces _doc. The list is fetched
            ' again so the grid shows the new layout and printer, and Vul then clears _gewijzigd.
            Dim volgEen = _doc.Report
            _alles = Await _diensten.DocumentInstellingen.LijstAsync()
            Filter()
            Vul(Await _diensten.DocumentInstellingen.HaalAsync(volgEen))
            Melding("Bewaard. Ook TALTENIX gebruikt nu deze instelling.")
            Return True
        Catch ex As Exception
            Melding(VertaalFuncties.Vt("Bewaren lukte niet: ") & ex.Message)
            _btnBewaar.IsEnabled = True
            Return False
        End Try
    End Function

    Private Async Function ProefAsync() As Task
        ' Pending edits are saved before the test run, and a failed save stops it. The test then
        ' uses the stored setting, not what is on screen.
        If _doc Is Nothing OrElse (_gewijzigd AndAlso Not Await BewaarAsync()) Then Return
        _btnProef.IsEnabled = False
        Try
            Dim laatste = Await _diensten.DocumentInstellingen.LaatsteDocumentAsync(_doc.Report)
            ' If Item1 is empty or Item2 has no value, there is no previous document to print.
            If laatste.Item1 = "" OrElse Not laatste.Item2.HasValue Then
                Melding("Er is nog geen document van deze soort om mee te proberen.")
                Return
            End If
            Dim uitkomst = Await _diensten.Afdrukken.PdfAsync(laatste.Item2.Value, laatste.Item1, Nothing)
            If uitkomst.Fout <> "" Then
                Melding(VertaalFuncties.VtF($"Proef met {laatste.Item1} lukte niet: {uitkomst.Fout}"))
                Return
            End If
            Melding(VertaalFuncties.VtF($"Proef-PDF van {laatste.Item1} ({uitkomst.AantalPaginas} pagina's) met {uitkomst.Layout}."))
            ' UseShellExecute opens the PDF in whatever application the system associates with PDF
            ' files.
            Process.Start(New ProcessStartInfo(uitkomst.PdfPad) With {.UseShellExecute = True})
        Catch ex As Exception
            Melding(VertaalFuncties.Vt("Proef lukte niet: ") & ex.Message)
        Finally
            ' The button is enabled again on every path out of the Try, including the early
            ' returns.
            _btnProef.IsEnabled = True
        End Try
    End Function

End Class
