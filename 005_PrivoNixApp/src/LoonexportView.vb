' Shows one month of hours ready for a payroll export, checks them, writes the export file, and
' locks or unlocks the month; it also edits the export profile. Data comes from
' _diensten.LoonExport into _profiel and _data through LaadAsync. Month navigation, a finished
' export, an unlock and a saved profile each end by calling it. Toon then rebuilds the whole
' content area from those two fields. LoonBestand produces the on-screen preview, the profile
' dialog preview and the written file from the same profile and data. A load counter lets only the
' newest LaadAsync result reach the screen.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Platform.Storage
Imports Avalonia.Threading
Imports PrivoNix.Uren

Public Class LoonexportView
    Inherits UserControl

    ''' <summary>
    ''' Shared service hub: it provides navigation, the back target and the LoonExport calls for
    ''' loading, locking, unlocking and saving the profile.
    ''' </summary>
    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Screen to return to, taken once at construction; when it is Nothing the back button builds a
    ''' fresh UrenView instead.
    ''' </summary>
    Private ReadOnly _terugNaar As Control
    ''' <summary>
    ''' Month currently being shown or loaded. NaarAsync changes these before loading, and LaadAsync
    ''' puts them back if that load fails.
    ''' </summary>
    Private _jaar As Integer
    Private _maand As Integer
    ''' <summary>
    ''' Profile and month data from the last successful load; both are Nothing until the first load
    ''' succeeds, which the export and profile actions check for.
    ''' </summary>
    Private _profiel As LoonProfiel
    Private _data As LoonMaand
    ''' <summary>
    ''' Incremented by each LaadAsync call so a slower, older load can recognise it was superseded
    ''' and drop its result.
    ''' </summary>
    Private _laadNummer As Integer
    Private ReadOnly _maandTekst As TextBlock
    Private ReadOnly _inhoud As ContentControl
    Private ReadOnly _melding As TextBlock
    ''' <summary>
    ''' Belgian Dutch culture, used only to format hour totals, so they get a comma decimal
    ''' separator and point grouping.
    ''' </summary>
    Private Shared ReadOnly Be As Globalization.CultureInfo = Globalization.CultureInfo.GetCultureInfo("nl-BE")

    ''' <summary>
    ''' Builds the header, month picker and content host, then queues the first load. The month
    ''' starts at the month before today, for example March when today falls in April.
    ''' </summary>
    Public Sub New(diensten As Diensten)
        _diensten = diensten
        _terugNaar = diensten.NeemTerug()
        Dim vorigeMaand = Date.Today.AddMonths(-1)
        _jaar = vorigeMaand.Year
        _maand = vorigeMaand.Month

        _maandTekst = Kaart.CreateTextBlock("", "SectionTitle")
        _inhoud = New ContentControl()
        Me._melding = Kaart.CreateTextBlock("", "Muted")
        Dim terug As New Button With {.Content = If(_terugNaar IsNot Nothing, "← Terug", "← Uren"),
            .VerticalAlignment = VerticalAlignment.Top, .Margin = New Thickness(0, 0, 12, 0)}
        terug.Classes.Add("Terug")
        ' _terugNaar is read when the button is clicked, so the back target is whatever was
        ' captured in the constructor.
        AddHandler terug.Click, Sub(s, e) _diensten.Ga(If(_terugNaar, New UrenView(_diensten, Nothing)))
        Dim kop As New StackPanel With {.Spacing = 4}
        kop.Children.Add(Kaart.CreateTextBlock("Loonexport", "PageTitle"))
        Dim onderschrift = Kaart.CreateTextBlock("De uren van een maand naar het sociaal secretariaat: eerst nakijken, dan exporteren. " &
            "Een geëxporteerde maand wordt vergrendeld, zodat er niets meer ongemerkt verandert.", "PageSubtitle")
        onderschrift.TextWrapping = TextWrapping.Wrap
        kop.Children.Add(onderschrift)
        Dim format As New Button With {.Content = "Formaat…"}
        format.Classes.Add("Secondary")
        ToolTip.SetTip(format, "Kolommen, scheidingsteken, datum en de prestatiecodes van jullie sociaal secretariaat.")
        ' Async Sub handlers let the click return at once while the dialog or picker is awaited.
        AddHandler format.Click, Async Sub(s, e) Await ProfielAsync()
        Dim exporteren As New Button With {.Content = "Exporteren…"}
        exporteren.Classes.Add("Primary")
        AddHandler exporteren.Click, Async Sub(s, e) Await ExporterenAsync()
        Dim rechts As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8, .VerticalAlignment = VerticalAlignment.Top}
        rechts.Children.Add(format)
        rechts.Children.Add(exporteren)
        Dim koprij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,*,Auto"), .Margin = New Thickness(0, 0, 0, 10)}
        koprij.Children.Add(terug)
        Grid.SetColumn(kop, 1) : koprij.Children.Add(kop)
        Grid.SetColumn(rechts, 2) : koprij.Children.Add(rechts)

        Dim vorige As New Button With {.Content = "◀"}
        vorige.Classes.Add("Secondary")
        AddHandler vorige.Click, Async Sub(s, e) Await NaarAsync(-1)
        Dim volgende As New Button With {.Content = "▶"}
        volgende.Classes.Add("Secondary")
        AddHandler volgende.Click, Async Sub(s, e) Await NaarAsync(1)
        Dim kies As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8, .Margin = New Thickness(0, 0, 0, 10)}
        _maandTekst.MinWidth = 170
        ' The status text sits in the same row as the month arrows, so load errors and save
        ' messages appear next to the month they concern.
        For Each c In New Control() {vorige, _maandTekst, volgende, _melding}
            c.VerticalAlignment = VerticalAlignment.Center
            kies.Children.Add(c)
        Next
        Dim rijen As New Grid With {.RowDefinitions = New RowDefinitions("Auto,Auto,*")}
        rijen.Children.Add(koprij)
        Grid.SetRow(kies, 1) : rijen.Children.Add(kies)
        Grid.SetRow(_inhoud, 2) : rijen.Children.Add(_inhoud)

        Content = rijen
        ' A constructor cannot await, so the first load is posted to the UI thread and runs after
        ' construction finishes.
        Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

    ''' <summary>
    ''' Stacks a small label above an input; used for every field in the profile dialog.
    ''' </summary>
    Private Shared Function Veld(label As String, c As Control) As Control
        Dim stapel As New StackPanel With {.Spacing = 3}
        stapel.Children.Add(Kaart.CreateTextBlock(label, "FieldLabel"))
        stapel.Children.Add(c)
        Return stapel
    End Function

    ''' <summary>
    ''' Row object for the read-only preview grid; the grid columns bind to these properties by
    ''' name, so renaming one means changing the matching Kolom call in Toon.
    ''' </summary>
    Public Class Voorbeeldrij
        Public Property Nummer As String = ""
        Public Property Naam As String = ""
        Public Property Datum As String = ""
        Public Property Code As String = ""
        Public Property Looncode As String = ""
        Public Property Uren As Double
        Public Property Dagen As Double
    End Class

    ''' <summary>
    ''' One editable row in the profile dialog's code grid. Code is the value the user types, and
    ''' bouwProfiel reads it back into the profile's Codes map.
    ''' </summary>
    Public Class CodeRij
        Public Property Looncode As Integer
        Public Property Naam As String = ""
        Public Property Code As String = ""
        Public Property Uren As Double
    End Class

    ''' <summary>
    ''' Moves the month by going through the first day of the month, so the year rolls over
    ''' correctly: January 2024 with -1 becomes December 2023.
    ''' </summary>
    Private Async Function NaarAsync(maanden As Integer) As Task
        Dim doel = New Date(_jaar, _maand, 1).AddMonths(maanden)
        _jaar = doel.Year : _maand = doel.Month
        Await LaadAsync()
    End Function

    ''' <summary>
    ''' Loads the profile first, because the month data is fetched with it, then renders. Both the
    ''' success and the failure path compare against the captured number, so only the latest call
    ''' changes the screen.
    ''' </summary>
    Private Async Function LaadAsync() As Task
        _laadNummer += 1
        Dim nummer = _laadNummer
        ' The month title is updated right away, before the data arrives, so the user sees the
        ' requested month while it loads.
        _maandTekst.Text = New Date(_jaar, _maand, 1).ToString("MMMM yyyy", UrenTaal.Datumcultuur)
        _melding.Text = "Laden…"
        Try
            _profiel = Await _diensten.LoonExport.LoonProfielAsync()
            Dim geladen = Await _diensten.LoonExport.LoonMaandAsync(_jaar, _maand, _profiel)
            If nummer <> _laadNummer Then Return
            _data = geladen
            _melding.Text = ""
            Toon()
        Catch ex As Exception
            ' On failure the shown month goes back to the month of the last good data. For
            ' example, on March, pressing ▶ sets April, the load fails, and the title returns to
            ' March so it still matches the content below.
            If nummer <> _laadNummer Then Return
            If _data IsNot Nothing Then
                _jaar = _data.Jaar : _maand = _data.Maand
                _maandTekst.Text = New Date(_jaar, _maand, 1).ToString("MMMM yyyy", UrenTaal.Datumcultuur)
            End If
            _melding.Text = VertaalFuncties.Vt("Laden lukte niet: ") & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Confirms, lets the user pick a file, writes it, optionally locks the month, then reloads. It
    ''' works on a local copy of _data so a reload during the dialogs cannot change what gets
    ''' written.
    ''' </summary>
    Private Async Function ExporterenAsync() As Task
        If _data Is Nothing Then Return
        Dim gegevens = _data
        ' A month that is already locked needs an explicit second confirmation; any dialog result
        ' other than 1 stops the export.
        If gegevens.Stand.Vergrendeld AndAlso
                Await Dialoog.VraagAsync(Me, "Loonexport", VertaalFuncties.VtF($"{New Date(gegevens.Jaar, gegevens.Maand, 1).ToString("MMMM yyyy", UrenTaal.Datumcultuur)} is al geëxporteerd op {gegevens.Stand.ExportOp:dd/MM/yyyy}. Opnieuw een bestand maken?"),
                                         "Annuleren", "Opnieuw exporteren") <> 1 Then Return
        ' Only checks not marked as a warning count as errors here; warnings never interrupt the
        ' export.
        Dim problemen = gegevens.Controles.Where(Function(c) Not c.Waarschuwing).ToList()
        If problemen.Count > 0 Then
            ' The list is cut to six items to keep the dialog readable. With 9 errors the header
            ' reads "Er zijn 9 fouten:" and six bullets follow.
            Dim hoofding = If(problemen.Count = 1, VertaalFuncties.Vt("Er is 1 fout:"), VertaalFuncties.VtF($"Er zijn {problemen.Count} fouten:"))
            If Await Dialoog.VraagAsync(Me, "Loonexport", hoofding & $"{System.Environment.NewLine}" & String.Join(System.Environment.NewLine, problemen.Take(6).Select(Function(x) "• " & x.Tekst)) & $"{System.Environment.NewLine}{System.Environment.NewLine}" & VertaalFuncties.Vt("Toch exporteren?"),
                                        "Annuleren", "Toch exporteren") <> 1 Then Return
        End If
        Dim venster = TopLevel.GetTopLevel(Me)
        If venster Is Nothing Then Return
        ' A blank profile extension falls back to csv, and a stored " .txt" becomes "txt". The
        ' result drives the suggested name, such as "Prestaties 2024-03.csv" with the month padded
        ' to two digits, and the file filter.
        Dim extensie = If(String.IsNullOrWhiteSpace(_profiel.Extensie), "csv", _profiel.Extensie.Trim().TrimStart("."c))
        Dim bestand = Await venster.StorageProvider.SaveFilePickerAsync(New Avalonia.Platform.Storage.FilePickerSaveOptions With {
            .Title = VertaalFuncties.Vt("Loonexport"),
            .SuggestedFileName = $"Prestaties {gegevens.Jaar}-{gegevens.Maand:00}.{extensie}",
            .DefaultExtension = extensie,
            .FileTypeChoices = New Avalonia.Platform.Storage.FilePickerFileType() {New Avalonia.Platform.Storage.FilePickerFileType(VertaalFuncties.Vt("Bestand")) With {.Patterns = New String() {"*." & extensie}}}
        })
        ' Only a local file path can be written with File.WriteAllText; a cancelled picker or a
        ' location without a local path ends the export without a message.
        Dim pad = If(bestand IsNot Nothing, bestand.TryGetLocalPath(), Nothing)
        If String.IsNullOrEmpty(pad) Then Return
        Dim inhoud As String
        Try
            inhoud = LoonBestand.Maak(_profiel, gegevens)
            ' UTF8Encoding(False) writes UTF-8 without a byte-order mark.
            IO.File.WriteAllText(pad, inhoud, New Text.UTF8Encoding(False))
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("") & ex.Message
            Return
        End Try
        If Await Dialoog.VraagAsync(Me, "Loonexport",
                                        VertaalFuncties.VtF($"Bewaard: {pad}{System.Environment.NewLine}{System.Environment.NewLine}De maand nu vergrendelen? Het ERP weigert dan wijzigingen in {New Date(gegevens.Jaar, gegevens.Maand, 1).ToString("MMMM yyyy", UrenTaal.Datumcultuur)}, en je ziet het als er in TALTENIX nog iets verandert."),
                                        "Niet vergrendelen", "Vergrendelen") = 1 Then
            ' The hour total and line count stored with the lock are what Toon later compares with
            ' the current data to detect changes after export.
            Await _diensten.LoonExport.VergrendelAsync(gegevens.Jaar, gegevens.Maand, pad, gegevens.Regels.Sum(Function(r) r.Uren), gegevens.Regels.Count)
        End If
        _melding.Text = VertaalFuncties.Vt("Bewaard: ") & pad
        ' Reloads even when the user chose not to lock, so the status and checks reflect the
        ' current state.
        Await LaadAsync()
    End Function
    ''' <summary>
    ''' Reached only from the button Toon adds for a locked month, so _data is set. An empty reason
    ''' box is sent as an empty string.
    ''' </summary>
    Private Async Function OntgrendelAsync() As Task
        Dim gegevens = _data
        Dim reden As New TextBox With {.Watermark = "waarom (bv. correctie ziekte Jan)"}
        Dim stapel As New StackPanel With {.Spacing = 8}
        stapel.Children.Add(Kaart.CreateTextBlock("Na het ontgrendelen kan je de uren van deze maand weer aanpassen. Vergeet niet de correctie aan het secretariaat te bezorgen.", "Muted"))
        stapel.Children.Add(reden)
        If Await Dialoog.ToonAsync(Me, "Maand ontgrendelen", stapel, 480, "Annuleren", "Ontgrendelen") <> 1 Then Return
        Await _diensten.LoonExport.OntgrendelAsync(gegevens.Jaar, gegevens.Maand, If(reden.Text, ""))
        Await LaadAsync()
    End Function

    ''' <summary>
    ''' Opens the profile editor with a live preview built from the current month's data, which is
    ''' why both _profiel and _data are required.
    ''' </summary>
    Private Async Function ProfielAsync() As Task
        If _profiel Is Nothing OrElse _data Is Nothing Then Return
        Dim p = _profiel
        Dim naam As New TextBox With {.Text = p.Naam}
        ' Each pair maps a stored value to its display label. The combo shows the labels and
        ' bouwProfiel maps the selected index back to the stored value.
        Dim scheidingsteken = {(";", "Puntkomma ;"), (",", "Komma ,"), ("TAB", "Tab"), ("|", "Streep |")}
        ' FindIndex gives -1 for a stored separator not in the list; Math.Max turns that into the
        ' first option, a semicolon.
        Dim scheiding As New ComboBox With {.ItemsSource = scheidingsteken.Select(Function(x) x.Item2).ToList(), .SelectedIndex = Math.Max(0, Array.FindIndex(scheidingsteken, Function(x) x.Item1 = p.Scheiding)), .HorizontalAlignment = HorizontalAlignment.Stretch}
        ' Any stored decimal other than "." shows as comma, and an unknown date format falls back
        ' to the first template.
        Dim decimaal As New ComboBox With {.ItemsSource = {"Komma (8,5)", "Punt (8.5)"}, .SelectedIndex = If(p.Decimaal = ".", 1, 0), .HorizontalAlignment = HorizontalAlignment.Stretch}
        Dim datumsjablonen = {"dd/MM/yyyy", "yyyy-MM-dd", "ddMMyyyy", "dd.MM.yyyy", "yyyyMMdd"}
        Dim datum As New ComboBox With {.ItemsSource = datumsjablonen, .SelectedItem = If(datumsjablonen.Contains(p.DatumFormaat), p.DatumFormaat, datumsjablonen(0)), .HorizontalAlignment = HorizontalAlignment.Stretch}
        Dim perdag As New ComboBox With {.ItemsSource = {"Per dag", "Maandtotalen"}, .SelectedIndex = If(p.PerDag, 0, 1), .HorizontalAlignment = HorizontalAlignment.Stretch}
        Dim werknemer = {("internalcode", "Interne code"), ("pers_registernr", "Personeelsregisternr."), ("id", "TALTENIX-nummer")}
        Dim werknemerveld As New ComboBox With {.ItemsSource = werknemer.Select(Function(x) x.Item2).ToList(), .SelectedIndex = Math.Max(0, Array.FindIndex(werknemer, Function(x) x.Item1 = p.WerknemerVeld)), .HorizontalAlignment = HorizontalAlignment.Stretch}
        Dim kop As New CheckBox With {.Content = "Kopregel met kolomnamen", .IsChecked = p.MetKop}
        Dim extensie As New TextBox With {.Text = p.Extensie, .Width = 80}
        Dim kolommen As New TextBox With {.Text = String.Join(", ", p.Kolommen)}
        Dim zonderCode As New CheckBox With {.Content = "Looncodes zonder prestatiecode niet meesturen", .IsChecked = p.ZonderCodeOverslaan}
        ' Hours per payroll code this month, used to show each code's volume next to the code the
        ' user must fill in.
        Dim prestaties = _data.Regels.GroupBy(Function(r) r.Looncode).ToDictionary(Function(x) x.Key, Function(x) x.Sum(Function(r) r.Uren))
        ' Looncode Id 0 is left out of the grid. TryGetValue leaves code Nothing and hours 0 when
        ' a code has no mapping or no hours, and the If turns a missing code into "".
        Dim codes = _data.Looncodes.Where(Function(l) l.Id <> 0).Select(Function(l)
                                                                             Dim code As String = Nothing
                                                                             p.Codes.TryGetValue(l.Id, code)
                                                                             Dim gepresteerd As Double
                                                                             prestaties.TryGetValue(l.Id, gepresteerd)
                                                                             Return New CodeRij With {.Looncode = l.Id, .Naam = l.Naam, .Code = If(code, ""), .Uren = gepresteerd}
                                                                         End Function).OrderByDescending(Function(r) r.Uren > 0).ThenBy(Function(r) r.Looncode).ToList()
        Dim codegrid As New DataGrid With {.AutoGenerateColumns = False, .ItemsSource = codes, .MaxHeight = 260, .CanUserSortColumns = False}
        codegrid.Columns.Add(Kolom.Tekst(VertaalFuncties.Vt("Looncode", "kolom"), "Looncode", 80, 0, Nothing))
        codegrid.Columns.Add(Kolom.Lang("Naam", "Naam", 180, Nothing, 1, True))
        ' The empty third section of the format shows zero hours as a blank cell instead of 0.
        codegrid.Columns.Add(Kolom.Rechts("Uren deze maand", "Uren", "{0:0.##;;''}", 120, False))
        codegrid.Columns.Add(Kolom.Bewerkbaar("Prestatiecode", "Code", 120, False, 0))

        ' Columns 1 and 3 and row 1 are fixed-size gaps, so the fields go in rows 0 and 2 and
        ' columns 0, 2 and 4.
        Dim rooster As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,12,*,12,*"), .RowDefinitions = New RowDefinitions("Auto,10,Auto")}
        Dim add = Sub(c As Control, r As Integer, k As Integer)
                      Grid.SetRow(c, r) : Grid.SetColumn(c, k) : rooster.Children.Add(c)
                  End Sub
        add(Veld("Scheidingsteken", scheiding), 0, 0)
        add(Veld("Decimaal", decimaal), 0, 2)
        add(Veld("Datum", datum), 0, 4)
        add(Veld("Regels", perdag), 2, 0)
        add(Veld("Werknemernummer", werknemerveld), 2, 2)
        Dim extra As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 12}
        extra.Children.Add(Veld("Extensie", extensie))
        kop.VerticalAlignment = VerticalAlignment.Bottom
        extra.Children.Add(kop)
        add(extra, 2, 4)
        Dim stapel As New StackPanel With {.Spacing = 10}
        Dim toelichting = Kaart.CreateTextBlock("Vraag het formaat op bij jullie sociaal secretariaat (SD Worx, Securex, Partena, Acerta, Liantis…): " &
            "welke kolommen, in welke volgorde, en hun prestatiecodes. Vul die hieronder in; het voorbeeld toont meteen het resultaat.", "Muted")
        toelichting.TextWrapping = TextWrapping.Wrap
        stapel.Children.Add(toelichting)
        stapel.Children.Add(Veld("Naam van het profiel", naam))
        stapel.Children.Add(rooster)
        Dim kolommenVeld = Veld(VertaalFuncties.VtF($"Kolommen (in volgorde, gescheiden door komma's; mogelijk: {String.Join(", ", LoonProfiel.MogelijkeKolommen)})"), kolommen)
        stapel.Children.Add(kolommenVeld)
        stapel.Children.Add(Veld("Prestatiecodes (leeg = de looncode zelf)", codegrid))
        stapel.Children.Add(zonderCode)
        Dim voorbeeld As New TextBox With {.IsReadOnly = True, .AcceptsReturn = True, .FontFamily = New FontFamily("Consolas,Courier New,monospace"), .FontSize = 12, .Height = 120, .TextWrapping = TextWrapping.NoWrap}
        Dim fout As TextBlock = Kaart.CreateTextBlock("", "Muted")
        fout.Foreground = Thema.Borstel("#C53030")
        ' Builds a new profile from the current dialog state without touching _profiel. The
        ' preview uses it on every change and the save uses it once more.
        Dim bouwProfiel = Function() As LoonProfiel
                              Dim nieuwProfiel As New LoonProfiel With {
                                .Naam = If(naam.Text, "").Trim(),
                                .Scheiding = scheidingsteken(Math.Max(0, scheiding.SelectedIndex)).Item1,
                                .Decimaal = If(decimaal.SelectedIndex = 1, ".", ","),
                                .DatumFormaat = CStr(If(datum.SelectedItem, "dd/MM/yyyy")),
                                .PerDag = perdag.SelectedIndex = 0
                            }
                              nieuwProfiel.MetKop = kop.IsChecked.GetValueOrDefault()
                              nieuwProfiel.Extensie = If(extensie.Text, "csv").Trim().TrimStart("."c)
                              nieuwProfiel.WerknemerVeld = werknemer(Math.Max(0, werknemerveld.SelectedIndex)).Item1
                              nieuwProfiel.ZonderCodeOverslaan = zonderCode.IsChecked.GetValueOrDefault()
                              ' Column names may be split by comma or semicolon and match
                              ' case-insensitively. Each is stored with its canonical spelling
                              ' from MogelijkeKolommen, and unknown names are dropped; "Datum;
                              ' foo" keeps only the matching column.
                              nieuwProfiel.Kolommen = If(kolommen.Text, "").Split(New Char() {","c, ";"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(x) x.Trim()).Select(Function(k) LoonProfiel.MogelijkeKolommen.FirstOrDefault(Function(x) String.Equals(x, k, StringComparison.OrdinalIgnoreCase))).Where(Function(x) x IsNot Nothing).ToList()
                              ' Only rows with a non-blank code are written into the map, trimmed;
                              ' a blank row adds no entry for that looncode.
                              For Each r In codes.Where(Function(x) Not String.IsNullOrWhiteSpace(x.Code))
                                  nieuwProfiel.Codes(r.Looncode) = r.Code.Trim()
                              Next
                              ' A blank profile name is saved as "Algemeen".
                              If nieuwProfiel.Naam = "" Then nieuwProfiel.Naam = "Algemeen"
                              Return nieuwProfiel
                          End Function
        ' Recomputes the error text and the preview. The error text also decides whether saving is
        ' allowed, because the save loop refuses while it is non-empty.
        Dim toonVoorbeeld = Sub()
                                Dim nieuwProfiel = bouwProfiel()
                                ' Reports the names that bouwProfiel silently dropped, so "uren,
                                ' foo" shows "Onbekende kolom: foo" instead of exporting without
                                ' that column.
                                Dim problemen = If(kolommen.Text, "").Split(New Char() {","c, ";"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(x) x.Trim()).Where(Function(k) k <> "" AndAlso Not LoonProfiel.MogelijkeKolommen.Any(Function(x) String.Equals(x, k, StringComparison.OrdinalIgnoreCase))).ToList()
                                fout.Text = If(problemen.Count > 0, VertaalFuncties.Vt("Onbekende kolom: ") & String.Join(", ", problemen), If(nieuwProfiel.Kolommen.Count = 0, "Kies minstens één kolom.", ""))
                                Dim tekst = LoonBestand.Maak(nieuwProfiel, _data)
                                ' Only the first 12 lines of the generated file, split on CRLF,
                                ' are shown in the preview.
                                voorbeeld.Text = String.Join(System.Environment.NewLine, tekst.Split(New String() {vbCrLf}, StringSplitOptions.None).Take(12))
                            End Sub
        For Each keuze In {scheiding, decimaal, datum, perdag, werknemerveld}
            AddHandler keuze.SelectionChanged, Sub(s, e) toonVoorbeeld()
        Next
        AddHandler kolommen.TextChanged, Sub(s, e) toonVoorbeeld()
        AddHandler kop.IsCheckedChanged, Sub(s, e) toonVoorbeeld()
        AddHandler zonderCode.IsCheckedChanged, Sub(s, e) toonVoorbeeld()
        ' Code cells update the preview only when an edit is committed, not on each keystroke.
        AddHandler codegrid.CellEditEnded, Sub(s, e) toonVoorbeeld()
        stapel.Children.Add(Veld("Voorbeeld", voorbeeld))
        stapel.Children.Add(fout)
        toonVoorbeeld()
        Dim scroll As New ScrollViewer With {.Content = stapel, .MaxHeight = 680}
        ' The same content is shown again after a rejected save, so the user's edits are kept.
        ' Saving happens only when the recomputed error text is empty, and it reloads so the main
        ' preview uses the new profile.
        Do
            If Await Dialoog.ToonAsync(Me, "Formaat voor het sociaal secretariaat",
                                       scroll, 820, "Annuleren", "Bewaren") <> 1 Then Exit Do
            ' Recomputed on Bewaren so the check reflects the final state, including a code cell
            ' whose edit may not have fired CellEditEnded.
            toonVoorbeeld()
            If fout.Text <> "" Then Continue Do
            Await _diensten.LoonExport.BewaarLoonProfielAsync(bouwProfiel())
            Await LaadAsync()
            Exit Do
        Loop
    End Function

    ''' <summary>
    ''' Rebuilds the whole content area from _profiel and _data. It must run only after both are
    ''' loaded, and nothing is kept between calls, so every reload starts from a new tree.
    ''' </summary>
    Private Sub Toon()
        Dim stapel As New StackPanel With {.Spacing = 10}
        ' Rows as they will go into the file: each item pairs a source row (Item1) with its
        ' payroll code text (Item2). The totals, per-code list and preview grid below all derive
        ' from it.
        Dim regels = LoonBestand.Groepeer(_profiel, _data)
        Dim stand = _data.Stand
        Dim standStapel As New StackPanel With {.Spacing = 6}
        If stand.Vergrendeld Then
            standStapel.Children.Add(Kaart.CreateTextBlock(VertaalFuncties.VtF($"Geëxporteerd en vergrendeld op {stand.ExportOp:dd/MM/yyyy HH:mm} door {stand.ExportDoor}: {stand.Lijnen} lijnen, {stand.Uren.ToString("0.##", Be)} u."), "FieldLabel"))
            If stand.Bestand <> "" Then standStapel.Children.Add(Kaart.CreateTextBlock(VertaalFuncties.Vt("Bestand: ") & stand.Bestand, "Muted"))
            Dim gesomd = _data.Regels.Sum(Function(r) r.Uren)
            ' Warns when the data no longer matches what was locked: any row changed after export,
            ' a total differing by more than 0.01 hour, or a different line count. For example,
            ' 160 h in 20 lines at export but 161.5 h now triggers it.
            If _data.GewijzigdNaExport > 0 OrElse Math.Abs(gesomd - stand.Uren) > 0.01 OrElse _data.Regels.Count <> stand.Lijnen Then
                Dim waarschuwing = Kaart.CreateTextBlock(VertaalFuncties.VtF($"Let op: na de export veranderd in TALTENIX — nu {_data.Regels.Count} lijnen en {gesomd.ToString("0.##", Be)} u") & If(_data.GewijzigdNaExport > 0, VertaalFuncties.VtF($", {_data.GewijzigdNaExport} lijnen aangepast"), "") & VertaalFuncties.Vt(". Bezorg de correctie aan het secretariaat."), "Muted")
                waarschuwing.Foreground = Thema.Borstel("#C53030")
                waarschuwing.TextWrapping = TextWrapping.Wrap
                standStapel.Children.Add(waarschuwing)
            End If
            Dim ontgrendel As New Button With {.Content = "Ontgrendelen…", .HorizontalAlignment = HorizontalAlignment.Left}
            ontgrendel.Classes.Add("Secondary")
            AddHandler ontgrendel.Click, Async Sub(s, e) Await OntgrendelAsync()
            standStapel.Children.Add(ontgrendel)
        Else
            ' For an unlocked month, an earlier export date means it was exported and then
            ' unlocked, so the unlock details and original export date are shown.
            standStapel.Children.Add(Kaart.CreateTextBlock(If(stand.ExportOp.HasValue,
                VertaalFuncties.VtF($"Ontgrendeld op {stand.OntgrendeldOp:dd/MM/yyyy HH:mm} door {stand.OntgrendeldDoor}") & If(stand.Reden <> "", $" ({stand.Reden})", "") & VertaalFuncties.VtF($". Eerder geëxporteerd op {stand.ExportOp:dd/MM/yyyy}."),
                "Nog niet geëxporteerd."), "FieldLabel"))
        End If
        stapel.Children.Add(Projectoverzicht.Kaartje("Stand", "", standStapel))
        Dim kpis As New UniformGrid With {.Columns = 4, .Margin = New Thickness(0, 0, -12, 0)}
        ' Compares all hours of the month with the hours in the file; the difference is what the
        ' file leaves out. The subtitle counts distinct employees.
        kpis.Children.Add(Kaart.KpiCard("Uren", _data.Regels.Sum(Function(r) r.Uren).ToString("#,##0.##", Be), VertaalFuncties.VtF($"{_data.Regels.Select(Function(r) r.MedewerkerId).Distinct().Count()} medewerkers"), "Alle uren van de maand in TALTENIX.", "#5F6773", "#0A72C2"))
        kpis.Children.Add(Kaart.KpiCard("In het bestand", regels.Sum(Function(r) r.Item1.Uren).ToString("#,##0.##", Be), VertaalFuncties.VtF($"{regels.Count} regels"), "Uren die met een prestatiecode meegaan.", "#5F6773", "#81C019"))
        Dim aantalFouten = _data.Controles.Where(Function(c) Not c.Waarschuwing).Count()
        Dim aantalWaarschuwingen = _data.Controles.Where(Function(c) c.Waarschuwing).Count()
        kpis.Children.Add(Kaart.KpiCard("Fouten", aantalFouten.ToString(), "eerst oplossen", "Dingen die de loonverwerking fout maken (geen werknemernummer, uren die niet meegaan).", If(aantalFouten > 0, "#C53030", "#5F6773"), "#D64545"))
        kpis.Children.Add(Kaart.KpiCard("Na te kijken", aantalWaarschuwingen.ToString(), "lege dagen, open weken…", "Waarschuwingen: kijk ze na, ze houden de export niet tegen.", If(aantalWaarschuwingen > 0, "#B7791F", "#5F6773"), "#E3A21A"))
        stapel.Children.Add(kpis)

        If _data.Controles.Count > 0 Then
            Dim controlestapel As New StackPanel With {.Spacing = 3}
            ' Sorting on the Boolean puts errors (False) before warnings (True).
            For Each c In _data.Controles.OrderBy(Function(x) x.Waarschuwing)
                Dim regel As TextBlock = Kaart.CreateTextBlock((If(c.Waarschuwing, "• ", "✕ ")) & c.Tekst, "Muted")
                regel.TextWrapping = TextWrapping.Wrap
                If Not c.Waarschuwing Then regel.Foreground = Thema.Borstel("#C53030")
                controlestapel.Children.Add(regel)
            Next
            stapel.Children.Add(Projectoverzicht.Kaartje("Controles", "Fouten in het rood; de rest zijn waarschuwingen. Lege werkdagen vul je aan in 'Uren verwerken' of met 'Verlof'.",
                                                          New ScrollViewer With {.Content = controlestapel, .MaxHeight = 220}))
        End If

        ' Totals per payroll code in the file, named after the looncode of the first row in each
        ' group and ordered by the code text.
        Dim perCode = regels.GroupBy(Function(r) r.Item2).Select(Function(groep) (groep.Key, _data.LooncodeNaam(groep.First().Item1.Looncode), groep.Sum(Function(r) r.Item1.Uren))).OrderBy(Function(x) x.Item1).ToList()
        Dim perCodeStapel As New StackPanel With {.Spacing = 3}
        For Each groep In perCode
            perCodeStapel.Children.Add(Kaart.CreateTextBlock(VertaalFuncties.VtF($"{groep.Item1}  {groep.Item2}: {groep.Item3.ToString("#,##0.##", Be)} u"), "Muted"))
        Next

        Dim voorbeeldgrid As New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True, .MaxHeight = 440}
        ' Dagen is hours divided by the daily workload, with the divisor at least 0.01 to avoid
        ' dividing by zero; 7.6 h with a workload of 7.6 gives 1. The date shows as a weekday and
        ' day for per-day profiles, otherwise as month and year.
        voorbeeldgrid.ItemsSource = regels.Select(Function(r) New Voorbeeldrij With {.Nummer = r.Item1.Nummer, .Naam = r.Item1.Naam, .Datum = If(_profiel.PerDag, r.Item1.Datum.ToString("ddd dd/MM", UrenTaal.Datumcultuur), r.Item1.Datum.ToString("MM/yyyy")), .Code = r.Item2, .Looncode = _data.LooncodeNaam(r.Item1.Looncode), .Uren = Math.Round(r.Item1.Uren, 2), .Dagen = Math.Round(r.Item1.Uren / Math.Max(0.01, r.Item1.Dagtaak), 2)}).ToList()
        voorbeeldgrid.Columns.Add(Kolom.Tekst("Nr", "Nummer", 80, 0, Nothing))
        voorbeeldgrid.Columns.Add(Kolom.Lang("Medewerker", "Naam", 170, Nothing, 2, False))
        voorbeeldgrid.Columns.Add(Kolom.Tekst(If(_profiel.PerDag, "Dag", "Maand"), "Datum", 95, 0, Nothing))
        voorbeeldgrid.Columns.Add(Kolom.Tekst("Code", "Code", 70, 0, Nothing))
        voorbeeldgrid.Columns.Add(Kolom.Lang("Looncode", "Looncode", 130, Nothing, 1, False))
        voorbeeldgrid.Columns.Add(Kolom.Rechts(VertaalFuncties.Vt("Uren", "kolom"), "Uren", "{0:0.##}", 70, False))
        voorbeeldgrid.Columns.Add(Kolom.Rechts("Dagen", "Dagen", "{0:0.##}", 70, False))
        ' Three fifths of the width go to the preview grid, the column after the 16-pixel gap to
        ' the per-code totals.
        Dim balk As New Grid With {.ColumnDefinitions = New ColumnDefinitions("3*,16,*")}
        balk.Children.Add(Projectoverzicht.Kaartje("Voorbeeld van het bestand",
                                                          VertaalFuncties.VtF($"Profiel '{_profiel.Naam}': {If(_profiel.PerDag, VertaalFuncties.Vt("per dag"), VertaalFuncties.Vt("maandtotalen"))}, kolommen {String.Join(", ", _profiel.Kolommen)}."), voorbeeldgrid))
        Dim perCodeKaart = Projectoverzicht.Kaartje("Per prestatiecode", "Totaal per code in het bestand.", perCodeStapel)
        Grid.SetColumn(perCodeKaart, 2) : balk.Children.Add(perCodeKaart)
        stapel.Children.Add(balk)
        ' Replacing the content wholesale removes any previous tree, including the unlock button
        ' and its handler.
        _inhoud.Content = New ScrollViewer With {.Content = stapel}
    End Sub
End Class
