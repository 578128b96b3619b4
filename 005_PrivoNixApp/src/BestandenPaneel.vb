' Shows one record's document folder, looked up from its Mapsoort and id through Documentmappen,
' as a browsable list, and writes to disk whatever is added, dropped, created, renamed or deleted
' there. The constructor shows a loading placeholder, wires up drag and drop, and posts LaadAsync.
' LaadAsync fetches the Recordmap and checks within 8 seconds that it can be reached. Only then
' does Bouw build the layout once, after which Toon fills the grid. _huidig is the listed folder,
' and GaNaar keeps it inside _map.Pad. Every disk action ends by calling Toon, and a
' FileSystemWatcher feeding a 400 ms timer refreshes the list after outside changes.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports Avalonia
Imports Avalonia.Collections
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Media.Imaging
Imports Avalonia.Platform.Storage
Imports Avalonia.Threading
Imports PrivoNix.Afdrukken
Imports PrivoNix.Documenten

''' <summary>
''' Toont en beheert de bestandenmap van een dossier, relatie of record:
''' bladeren door submappen, bestanden toevoegen of hierheen slepen, mappen
''' aanmaken, hernoemen en verwijderen.
''' </summary>
Public Class BestandenPaneel
    Inherits UserControl

    ''' <summary>Een regel in de verkenner: een bestand of een submap.</summary>
    Public Class Item
        ''' <summary>
        ''' Toon fills these from DirectoryInfo. Grootte stays 0 for folders, and Pad is the full
        ''' path that opening, renaming, previewing and deleting work on.
        ''' </summary>
        Public Property Naam As String = ""
        Public Property Pad As String = ""
        Public Property IsMap As Boolean
        Public Property Gewijzigd As DateTime
        Public Property Grootte As Long

        ''' <summary>
        ''' Maps the lowercased extension to a fixed key: "scan.TIFF" gives "TIFF" and a name
        ''' without extension gives "Bestand". Kleur and IsAfbeelding compare against these exact
        ''' keys, so a key renamed here must be renamed there too.
        ''' </summary>
        ReadOnly Property Soort As String
            Get
                If IsMap Then Return "Map"
                Dim ext = IO.Path.GetExtension(Naam).ToLowerInvariant
                Select Case ext
                    Case ".pdf" : Return "PDF"
                    Case ".doc", ".docx" : Return "Word"
                    Case ".xls", ".xlsx", ".xlsm", ".csv" : Return "Excel"
                    Case ".jpg", ".jpeg", ".png", ".gif", ".bmp", ".webp", ".heic" : Return "Afbeelding"
                    Case ".msg", ".eml" : Return "Mail"
                    Case ".dwg", ".dxf" : Return "Tekening"
                    Case ".zip", ".7z", ".rar" : Return "Archief"
                    Case "" : Return "Bestand"
                    ' Takes the extension from Naam again, so the case comes from ToUpperInvariant
                    ' and not from the lowercased ext.
                    Case Else : Return IO.Path.GetExtension(Naam).TrimStart("."c).ToUpperInvariant
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Bound to the Soort column. Soort itself keeps the raw key that the comparisons elsewhere
        ''' rely on.
        ''' </summary>
        ReadOnly Property SoortTekst As String
            Get
                Return Vt(Soort)
            End Get
        End Property

        ''' <summary>
        ''' Below 1024 bytes the number is shown as is, below 1 MiB as whole kB, and otherwise as MB
        ''' with one decimal. For example, 1600 bytes gives "2 kB" (1.5625 rounded by the "0"
        ''' format), and 5242880 bytes gives 5.0 MB, with the decimal separator taken from the
        ''' current culture.
        ''' </summary>
        ReadOnly Property GrootteTekst As String
            Get
                If IsMap Then Return ""
                If Grootte < 1024 Then Return VtF($"{Grootte} B")
                If Grootte < 1024L * 1024 Then Return VtF($"{Grootte / 1024:0} kB")
                Return VtF($"{Grootte / 1024 / 1024:0.0} MB")
            End Get
        End Property

        ''' <summary>Afbeeldingen krijgen een voorbeeld, HEIC-bestanden niet.</summary>
        ReadOnly Property IsAfbeelding As Boolean
            Get
                ' Decided from the name alone. ToonVoorbeeld still applies its size limit and
                ' catches any file that fails to decode.
                Return Soort = "Afbeelding" AndAlso Not Naam.EndsWith(".heic", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Together these pick which record's folder Documentmappen returns. _id is never Nothing,
    ''' because the constructor turns Nothing into an empty string.
    ''' </summary>
    Private ReadOnly _diensten As Diensten
    Private ReadOnly _soort As Mapsoort
    Private ReadOnly _id As String
    ''' <summary>Krijgt het aantal bestanden in de hele map (tot 10.000),
    ''' of 0 als er geen map is.</summary>
    Private ReadOnly _aantal As Action(Of Integer)
    ''' <summary>
    ''' Nothing until LaadAsync has fetched it. An empty Pad means no folder is configured, and
    ''' DragOver, Toon and VoegToeAsync all refuse to work on it.
    ''' </summary>
    Private _map As Recordmap
    ''' <summary>
    ''' The folder shown in the list. GaNaar keeps it under _map.Pad with a trailing backslash, and
    ''' Toon falls back to _map.Pad when it no longer exists.
    ''' </summary>
    Private _huidig As String = ""

    ''' <summary>
    ''' Extended selection lets VerwijderAsync remove several items in one go. Renaming goes through
    ''' HernoemAsync (F2 or the menu), never through cell editing.
    ''' </summary>
    Private ReadOnly _grid As New DataGrid With {
        .AutoGenerateColumns = False, .IsReadOnly = True, .SelectionMode = DataGridSelectionMode.Extended}

    ''' <summary>De broodkruimel: de huidige map en haar oudermappen tot de hoofdmap.</summary>
    Private ReadOnly _pad As New StackPanel With {
        .Orientation = Orientation.Horizontal, .Spacing = 2, .VerticalAlignment = VerticalAlignment.Center}

    ''' <summary>
    ''' The status line under the table. It receives counts, paths, progress texts and the message
    ''' of every exception caught by a handler.
    ''' </summary>
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")

    ''' <summary>Het voorbeeld van een geselecteerde afbeelding, rechts van de lijst.</summary>
    Private ReadOnly _voorbeeld As New Border With {.Width = 280, .Margin = New Thickness(12, 0, 0, 0), .IsVisible = False}

    ''' <summary>
    ''' Built in Bouw and laid over the list. Toon reads and toggles these three without a null
    ''' check, so Bouw must have run before Toon does anything beyond its guard.
    ''' </summary>
    Private _leeg As Control
    Private ReadOnly _leegTekst As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private _leegKnop As Button

    ''' <summary>Volgt de getoonde map: verandert er iets, dan ververst de lijst zich.</summary>
    Private _wachter As IO.FileSystemWatcher
    ''' <summary>
    ''' Each watcher event restarts this timer. A burst of changes, such as ten files copied in at
    ''' once, therefore gives a single Toon 400 ms after the last event. The Tick handler stops the
    ''' timer, which makes it fire only once per burst.
    ''' </summary>
    Private ReadOnly _naWijziging As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(400)}

    ''' <summary>
    ''' Called only by Prullenbak, so that deletions go through the Windows shell.
    ''' </summary>
    <DllImport("shell32.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function SHFileOperation(ByRef op As SHFILEOPSTRUCT) As Integer
    End Function

    ''' <summary>
    ''' Sequential layout with Unicode strings matches the shell's wide-character structure, so the
    ''' fields must keep this order and these types.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure SHFILEOPSTRUCT
        Public hwnd As IntPtr
        Public wFunc As UInteger
        Public pFrom As String
        Public pTo As String
        Public fFlags As UShort
        Public fAnyOperationsAborted As Integer
        Public hNameMappings As IntPtr
        Public lpszProgressTitle As String
    End Structure

    ''' <summary>
    ''' No file I/O happens here: loading is posted to the dispatcher. The aantal callback, when
    ''' given, later receives the recursive file count, or 0 when there is no folder.
    ''' </summary>
    Public Sub New(diensten As Diensten, soort As Mapsoort, id As String, Optional aantal As Action(Of Integer) = Nothing)
        _diensten = diensten
        _soort = soort
        _id = If(id, "")
        _aantal = aantal
        Content = Kaart.Laden("Bestanden laden…")
        AddHandler _naWijziging.Tick, Sub(s, e)
                                          _naWijziging.Stop()
                                          Toon()
                                      End Sub
        ' Disposing the watcher on detach stops file-system events from reaching a panel that is
        ' no longer shown.
        AddHandler DetachedFromVisualTree, Sub(s, e)
                                               StopWachter()
                                           End Sub
        ' Bestanden uit de Verkenner en mails uit Outlook mogen op de lijst vallen.
        DragDrop.SetAllowDrop(Me, True)
        Me.AddHandler(DragDrop.DragOverEvent,
            Sub(s As Object, e As DragEventArgs)
                ' Copy is offered only for file lists or the Outlook descriptor, and only while a
                ' folder is configured. DragDropEffects.None refuses the drop.
                Dim formaat = e.Data.Contains(DataFormats.Files) OrElse e.Data.Contains(OutlookFormaat)
                e.DragEffects = If(formaat AndAlso _map IsNot Nothing AndAlso _map.Pad <> "",
                                   DragDropEffects.Copy, DragDropEffects.None)
            End Sub)
        Me.AddHandler(DragDrop.DropEvent,
            Async Sub(s As Object, e As DragEventArgs)
                Try
                    ' Local file paths take precedence. Storage items without a local path are
                    ' filtered out, and if none are left the code falls through to the Outlook
                    ' check.
                    If e.Data.Contains(DataFormats.Files) Then
                        Dim items = If(e.Data.GetFiles()?.ToList(), New List(Of IStorageItem))
                        Dim paden = items.Select(Function(x) x.TryGetLocalPath()).Where(Function(x) x IsNot Nothing).ToList()
                        If paden.Count > 0 Then
                            Await VoegToeAsync(paden)
                            Return
                        End If
                    End If
                    If e.Data.Contains(OutlookFormaat) Then
                        Await UitOutlookAsync(e.Data)
                    Else
                        ' Neither files nor the Outlook descriptor came along, so UitNieuweOutlook
                        ' picks which explanation the user sees.
                        _melding.Text = If(UitNieuweOutlook(e.Data),
                            "Uit de nieuwe Outlook geeft het slepen geen bestand mee, enkel een verwijzing naar de mail in Microsoft 365 (dat kan later met de Microsoft 365-koppeling). Sleep vanuit de klassieke Outlook, of eerst naar het bureaublad en dan hierheen.",
                            "Er kwam geen bestand mee met het slepen. Sleep het eerst naar het bureaublad en dan hierheen.")
                    End If
                Catch ex As Exception
                    ' Errors from VoegToeAsync and UitOutlookAsync end up here. In an Async Sub
                    ' nothing else would observe them.
                    _melding.Text = ex.Message
                End Try
            End Sub)
        ' Posting lets the constructor return and the control get attached before the first folder
        ' lookup starts.
        Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

    ''' <summary>
    ''' Replaces the loading placeholder with one of four outcomes: an error text, the reason no
    ''' path is set, an unreachable notice, or the full UI built by Bouw followed by Toon.
    ''' </summary>
    Private Async Function LaadAsync() As Task
        Try
            _map = Await _diensten.Documentmappen.MapAsync(_soort, _id)
        Catch ex As Exception
            Content = Kaart.CreateTextBlock(Vt("De map ophalen lukte niet: ") & ex.Message, "Muted")
            Return
        End Try
        ' An empty Pad comes with a Waarom text, which is shown as is. The count is reported as 0
        ' so the caller can clear any badge.
        If _map.Pad = "" Then
            Dim waarom = Kaart.CreateTextBlock(_map.Waarom, "Muted")
            waarom.TextWrapping = TextWrapping.Wrap
            Content = waarom
            _aantal?.Invoke(0)
            Return
        End If
        ' Een onbereikbare server kan lang blijven hangen: na 8 seconden geven we het op.
        Dim hoofdmap = _map.Hoofdmap
        Dim bereikbaar As Boolean
        Try
            ' The folder counts as reachable if the main folder exists, or otherwise if its drive
            ' or share root does. A record folder not yet created on a live server therefore still
            ' counts as reachable. On timeout, WaitAsync throws TimeoutException, which the Catch
            ' turns into unreachable; the background check itself may still be running.
            bereikbaar = Await Task.Run(Function() As Boolean
                                            If IO.Directory.Exists(hoofdmap) Then Return True
                                            Dim wortel = IO.Path.GetPathRoot(hoofdmap)
                                            Return Not String.IsNullOrEmpty(wortel) AndAlso IO.Directory.Exists(wortel)
                                        End Function).WaitAsync(TimeSpan.FromSeconds(8))
        Catch
            bereikbaar = False
        End Try
        If Not bereikbaar Then
            Dim fout = Kaart.CreateTextBlock(VtF($"De map {hoofdmap} is niet bereikbaar vanaf deze pc (server niet bereikbaar, of geen VPN). In TALTENIX staat ze bij Instellingen › Paden."), "Muted")
            fout.TextWrapping = TextWrapping.Wrap
            Content = fout
            _aantal?.Invoke(0)
        Else
            ' Browsing always starts at the record's own folder, not at the main folder checked
            ' above.
            _huidig = _map.Pad
            Bouw()
            Toon()
        End If
    End Function

    ''' <summary>
    ''' Builds the toolbar, grid columns, key and menu handlers, preview pane, empty-state overlay
    ''' and status row. It is meant to run once, from LaadAsync: a second call would attach the grid
    ''' handlers and context-menu items again.
    ''' </summary>
    Private Sub Bouw()
        ' Wraps each toolbar action so that any exception becomes the status text. This includes
        ' the InvalidOperationException thrown for a bad or duplicate name.
        Dim knop = Function(tekst As String, uitleg As String, actie As Func(Of Task)) As Button
                       Dim knp As New Button With {.Content = tekst}
                       knp.Classes.Add("Secondary")
                       ToolTip.SetTip(knp, uitleg)
                       AddHandler knp.Click, Async Sub(s As Object, e As RoutedEventArgs)
                                                 Try
                                                     Await actie()
                                                 Catch ex As Exception
                                                     _melding.Text = ex.Message
                                                 End Try
                                             End Sub
                       Return knp
                   End Function

        Dim knoppen As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        knoppen.Children.Add(knop("Bestanden toevoegen…",
                                  "Bestanden kiezen om in deze map te zetten (een kopie). Slepen uit de Verkenner kan ook.",
                                  AddressOf KiesAsync))
        knoppen.Children.Add(knop("Nieuwe map", "Een submap in de map die je nu ziet.", AddressOf NieuweMapAsync))
        ' MapKlaarAsync creates the record folder when it is missing, and CreateDirectory does
        ' nothing for a folder that exists, so Explorer is always handed an existing path.
        knoppen.Children.Add(knop("In Verkenner", "De map openen in de Verkenner van Windows.",
                                  Async Function() As Task
                                      Await MapKlaarAsync()
                                      IO.Directory.CreateDirectory(_huidig)
                                      Process.Start(New ProcessStartInfo(_huidig) With {.UseShellExecute = True})
                                  End Function))

        Dim balk As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto"), .Margin = New Thickness(0, 0, 0, 8)}
        balk.Children.Add(New ScrollViewer With {.Content = _pad, .HorizontalScrollBarVisibility = Avalonia.Controls.Primitives.ScrollBarVisibility.Auto, .VerticalScrollBarVisibility = Avalonia.Controls.Primitives.ScrollBarVisibility.Disabled})
        Grid.SetColumn(knoppen, 1)
        balk.Children.Add(knoppen)

        _grid.Columns.Clear()
        ' Folders get the "dossier" icon and everything else the "pdf" icon. The colour comes from
        ' Kleur, and sorting uses the plain Naam.
        _grid.Columns.Add(New DataGridTemplateColumn With {
            .Header = "Naam", .SortMemberPath = "Naam", .Width = New DataGridLength(3, DataGridLengthUnitType.Star), .MinWidth = 220,
            .CellTemplate = New Avalonia.Controls.Templates.FuncDataTemplate(Of Item)(
                Function(i As Item, ns As INameScope) As Control
                    If i Is Nothing Then Return New TextBlock
                    Dim lijn As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8, .Margin = New Thickness(8, 4), .VerticalAlignment = VerticalAlignment.Center}
                    lijn.Children.Add(Iconen.Maak(If(i.IsMap, "dossier", "pdf"), 16, Kleur(i)))
                    lijn.Children.Add(New TextBlock With {.Text = i.Naam, .VerticalAlignment = VerticalAlignment.Center, .TextTrimming = TextTrimming.CharacterEllipsis})
                    Return lijn
                End Function, False)})
        _grid.Columns.Add(Kolom.Tekst("Soort", "SoortTekst", 100, 0, Nothing))
        _grid.Columns.Add(Kolom.Tekst("Gewijzigd", "Gewijzigd", 135, 0, "{0:dd/MM/yyyy HH:mm}"))
        ' Displays GrootteTekst but sorts on the numeric Grootte. Text sorting would place "900 B"
        ' after "2 kB".
        _grid.Columns.Add(New DataGridTextColumn With {
            .Header = "Grootte", .Binding = New Avalonia.Data.Binding("GrootteTekst"),
            .SortMemberPath = "Grootte", .Width = New DataGridLength(90)})
        ' Mappen openen met dubbelklik of Enter, net als in de Verkenner.
        ' F2 hernoemt, Delete verwijdert, Backspace gaat een map omhoog.
        EnterOpent.Aan(_grid)
        AddHandler _grid.DoubleTapped, Sub(s, e) Open(TryCast(_grid.SelectedItem, Item))
        ' Setting e.Handled keeps the grid from also acting on these keys. Backspace is ignored at
        ' the root. Otherwise GetDirectoryName on the trimmed path gives the parent, so
        ' "…\123\Facturen\" becomes "…\123", and GaNaar adds the backslash back.
        AddHandler _grid.KeyDown, Async Sub(s As Object, e As KeyEventArgs)
                                      If e.Key = Key.Enter Then
                                          e.Handled = True
                                          Open(TryCast(_grid.SelectedItem, Item))
                                      ElseIf e.Key = Key.Delete Then
                                          e.Handled = True
                                          Await VerwijderAsync()
                                      ElseIf e.Key = Key.F2 Then
                                          e.Handled = True
                                          Await HernoemAsync()
                                      ElseIf e.Key = Key.Back AndAlso Not PadGelijk(_huidig, _map.Pad) Then
                                          e.Handled = True
                                          GaNaar(IO.Path.GetDirectoryName(_huidig.TrimEnd("\"c)))
                                      End If
                                  End Sub
        ' With several rows selected, SelectedItem is the only one considered for the preview.
        AddHandler _grid.SelectionChanged, Sub(s, e) ToonVoorbeeld(TryCast(_grid.SelectedItem, Item))

        ' De eigen menu-items komen bovenaan een eventueel bestaand contextmenu.
        If _grid.ContextMenu Is Nothing Then _grid.ContextMenu = New ContextMenu
        Dim snel As ContextMenu = _grid.ContextMenu
        Dim voegToe = Sub(tekst As String, actie As Func(Of Task))
                          Dim knp = New MenuItem With {.Header = tekst, .Tag = "bestanden"}
                          AddHandler knp.Click, Async Sub(s, e)
                                                    Try
                                                        Await actie()
                                                    Catch ex As Exception
                                                        _melding.Text = ex.Message
                                                    End Try
                                                End Sub
                          ' The insert index equals the number of "bestanden" items already
                          ' present. The first call inserts at 0, the third at 2, and so on, so
                          ' these items keep their call order above any entries the menu already
                          ' had.
                          snel.Items.Insert(snel.Items.OfType(Of Control).Count(Function(c) Equals(c.Tag, "bestanden")), knp)
                      End Sub
        voegToe("Openen", Function() As Task
                              Open(TryCast(_grid.SelectedItem, Item))
                              Return Task.CompletedTask
                          End Function)
        voegToe("Hernoemen… (F2)", AddressOf HernoemAsync)
        voegToe("Verwijderen… (Delete)", AddressOf VerwijderAsync)
        voegToe("Tonen in Verkenner", Function() As Task
                                          Dim i = TryCast(_grid.SelectedItem, Item)
                                          ' The /select argument makes Explorer open the parent
                                          ' folder with this item highlighted.
                                          If i IsNot Nothing Then Process.Start("explorer.exe", $"/select,""{i.Pad}""")
                                          Return Task.CompletedTask
                                      End Function)
        voegToe("Pad kopiëren", Async Function() As Task
                                    Dim gekozen = TryCast(_grid.SelectedItem, Item)
                                    Dim top = TopLevel.GetTopLevel(Me)
                                    If top?.Clipboard IsNot Nothing Then
                                        ' Copies the selected item's path, or the current folder's
                                        ' path when nothing is selected.
                                        Await top.Clipboard.SetTextAsync(If(gekozen?.Pad, _huidig))
                                    End If
                                End Function)
        ' Index 5 is the spot right after the five items added above. Adding or removing a voegToe
        ' call means this index must change with it.
        snel.Items.Insert(5, New Separator With {.Tag = "bestanden"})

        Dim tabel As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto")}
        tabel.Children.Add(Ouder.Los(_grid))
        Grid.SetColumn(_voorbeeld, 1)
        tabel.Children.Add(Ouder.Los(_voorbeeld))

        ' Zolang er geen map is, staat hier een uitleg met een knop om ze aan te maken.
        Dim leegKnop As New Button With {.Content = "Map aanmaken", .HorizontalAlignment = HorizontalAlignment.Center}
        ' Creating the folder and calling Toon makes Toon hide this button, because the folder now
        ' exists.
        leegKnop.Classes.Add("Primary")
        AddHandler leegKnop.Click, Async Sub(s, e)
                                       Try
                                           Await MapKlaarAsync()
                                           Toon()
                                       Catch ex As Exception
                                           _melding.Text = ex.Message
                                       End Try
                                   End Sub
        _leegTekst.TextAlignment = TextAlignment.Center
        _leegTekst.TextWrapping = TextWrapping.Wrap
        _leegTekst.MaxWidth = 520
        _leegKnop = leegKnop
        Dim leegIcoon = Iconen.Maak("dossier", 36, "#9AA3AE")
        leegIcoon.HorizontalAlignment = HorizontalAlignment.Center
        Dim leegInhoud As New StackPanel With {.Spacing = 12, .HorizontalAlignment = HorizontalAlignment.Center, .VerticalAlignment = VerticalAlignment.Center, .IsVisible = False}
        leegInhoud.Children.Add(leegIcoon)
        leegInhoud.Children.Add(Ouder.Los(_leegTekst))
        leegInhoud.Children.Add(leegKnop)
        _leeg = leegInhoud
        ' No column is set, so the overlay shares column 0 with the grid and covers it while
        ' visible. It starts out hidden.
        tabel.Children.Add(leegInhoud)

        ' Three rows: the toolbar with the breadcrumb, the table taking all remaining height, and
        ' the status line.
        Dim root As New Grid With {.RowDefinitions = New RowDefinitions("Auto,*,Auto")}
        root.Children.Add(balk)
        Grid.SetRow(tabel, 1)
        root.Children.Add(tabel)
        _melding.Margin = New Thickness(0, 6, 0, 0)
        _melding.TextWrapping = TextWrapping.Wrap
        Grid.SetRow(_melding, 2)
        root.Children.Add(Ouder.Los(_melding))

        Content = root
    End Sub

    ''' <summary>Een passend kleurtje bij het soort, voor het icoontje.</summary>
    Private Shared Function Kleur(i As Item) As String
        ' Matches the Soort keys. Tekening, Archief, Bestand and plain-extension types all get the
        ' default grey.
        Select Case i.Soort
            Case "Map" : Return "#C9820A"
            Case "PDF" : Return "#C53030"
            Case "Word" : Return "#2B579A"
            Case "Excel" : Return "#217346"
            Case "Afbeelding" : Return "#6B46C1"
            Case "Mail" : Return "#0A72C2"
            Case Else : Return "#6B7280"
        End Select
    End Function

    ''' <summary>Leest de getoonde map opnieuw in: eerst de submappen op naam,
    ''' dan de bestanden, nieuwste eerst.</summary>
    Private Sub Toon()
        ' Leaves the panel as it is until a configured folder is known. That includes timer ticks
        ' that arrive before loading has finished.
        If _map Is Nothing OrElse _map.Pad = "" Then Return
        ToonPad()
        Dim bestaat As Boolean
        Try
            ' An error while checking, such as a dropped network path, is treated the same as a
            ' missing folder.
            bestaat = IO.Directory.Exists(_map.Pad)
        Catch
            bestaat = False
        End Try
        ' The record folder does not exist yet. The watcher and list are cleared, the overlay
        ' offers to create the folder, the status line shows the intended path, and the count
        ' becomes 0. When Standaardmappen is not empty, its count is added to the text.
        If Not bestaat Then
            StopWachter()
            _grid.ItemsSource = Nothing
            Dim wat = Vt(If(_soort = Mapsoort.Dossier, "dit dossier", If(_soort = Mapsoort.Relatie, "deze relatie", "dit record")))
            _leegTekst.Text = VtF($"Er is nog geen map voor {wat}. ") &
                Vt("Sleep bestanden hierheen, kies Bestanden toevoegen, of maak de map aan") &
                If(_map.Standaardmappen.Count > 0, VtF($" (met de {_map.Standaardmappen.Count} vaste submappen uit TALTENIX)."), ".")
            _leegKnop.IsVisible = True
            _leeg.IsVisible = True
            _melding.Text = _map.Pad
            _aantal?.Invoke(0)
            Return
        End If
        ' A subfolder that was deleted or renamed elsewhere sends the view back to the record
        ' folder.
        If Not IO.Directory.Exists(_huidig) Then _huidig = _map.Pad
        Dim lijst As New List(Of Item)
        Try
            Dim info As New IO.DirectoryInfo(_huidig)
            ' Hidden folders are skipped, and folders are sorted by name, ignoring case, in the
            ' current culture. Files follow, newest first, without hidden files, "~$" Office lock
            ' files, Thumbs.db and desktop.ini.
            For Each d In info.EnumerateDirectories().Where(Function(x) Not x.Attributes.HasFlag(IO.FileAttributes.Hidden)).OrderBy(Function(x) x.Name, StringComparer.CurrentCultureIgnoreCase)
                lijst.Add(New Item With {.Naam = d.Name, .Pad = d.FullName, .IsMap = True, .Gewijzigd = d.LastWriteTime})
            Next
            For Each f In info.EnumerateFiles().Where(Function(x) Not x.Attributes.HasFlag(IO.FileAttributes.Hidden) AndAlso Not x.Name.StartsWith("~$") AndAlso Not x.Name.Equals("Thumbs.db", StringComparison.OrdinalIgnoreCase) AndAlso Not x.Name.Equals("desktop.ini", StringComparison.OrdinalIgnoreCase)).OrderByDescending(Function(x) x.LastWriteTime)
                lijst.Add(New Item With {.Naam = f.Name, .Pad = f.FullName, .Gewijzigd = f.LastWriteTime, .Grootte = f.Length})
            Next
        Catch ex As Exception
            ' On a read error the grid keeps its previous list and the watcher is not restarted
            ' for this folder.
            _melding.Text = Vt("De map lezen lukte niet: ") & ex.Message
            Return
        End Try
        ' Every Toon creates new Item objects, so the selection is carried over by matching Pad.
        Dim gekozen = TryCast(_grid.SelectedItem, Item)?.Pad
        _grid.ItemsSource = lijst
        If gekozen IsNot Nothing Then _grid.SelectedItem = lijst.FirstOrDefault(Function(x) x.Pad = gekozen)
        ' The overlay shows only for an existing but empty folder, so the create button stays
        ' hidden.
        _leeg.IsVisible = lijst.Count = 0
        _leegKnop.IsVisible = False
        _leegTekst.Text = "Deze map is leeg. Sleep bestanden hierheen of kies Bestanden toevoegen."
        Dim bestanden = lijst.Where(Function(x) Not x.IsMap).Count()
        Dim mappen = lijst.Count - bestanden
        If lijst.Count = 0 Then
            _melding.Text = "Deze map is leeg. Sleep bestanden hierheen of kies Bestanden toevoegen."
        Else
            ' Builds text such as "1 map, 3 bestanden · <current folder>", choosing singular or
            ' plural for each count.
            Dim mapTekst = If(mappen = 1, VtF($"{mappen} map"), VtF($"{mappen} mappen"))
            Dim bestandTekst = If(bestanden = 1, VtF($"{bestanden} bestand"), VtF($"{bestanden} bestanden"))
            _melding.Text = String.Format("{0}, {1} · {2}", mapTekst, bestandTekst, _huidig)
        End If
        ' StartWachter returns at once when it is already watching _huidig, so calling it on every
        ' refresh costs nothing.
        StartWachter()
        ' Het aantal bestanden in de hele map wordt op de achtergrond geteld.
        Dim zoekPad = _map.Pad
        Task.Run(Function() As Integer
                     Try
                         Return IO.Directory.EnumerateFiles(zoekPad, "*", IO.SearchOption.AllDirectories).Take(10000).Count()
                     Catch
                         Return 0
                     End Try
                 End Function).ContinueWith(Sub(t) Dispatcher.UIThread.Post(Sub() _aantal?.Invoke(t.Result)))
    End Sub

    ''' <summary>De broodkruimel: de hoofdmap en de submappen tot de huidige map,
    ''' die vet staat. Een klik gaat naar die map.</summary>
    Private Sub ToonPad()
        ' The first crumb is labelled with the kind and id and points at the record folder. For
        ' the root "…\123\" and _huidig "…\123\Facturen\Inkomend\", the crumbs are root › Facturen
        ' › Inkomend, with the last one in bold.
        _pad.Children.Clear()
        Dim parkoers As New List(Of (Naam As String, Pad As String))
        Dim naam = If(_soort = Mapsoort.Dossier, Vt("Dossier "), If(_soort = Mapsoort.Relatie, Vt("Relatie "), "")) & _id
        parkoers.Add((naam, _map.Pad))
        If Not PadGelijk(_huidig, _map.Pad) AndAlso _huidig.StartsWith(_map.Pad, StringComparison.OrdinalIgnoreCase) Then
            ' Substring is only reached after the StartsWith check above. Trimming backslashes at
            ' both ends keeps Split from yielding empty segments.
            Dim deel = _huidig.Substring(_map.Pad.Length).Trim("\"c)
            Dim pad = _map.Pad
            For Each map In deel.Split("\"c)
                pad = IO.Path.Combine(pad, map)
                parkoers.Add((map, pad))
            Next
        End If
        For i = 0 To parkoers.Count - 1
            If i > 0 Then _pad.Children.Add(Kaart.CreateTextBlock("›", "Muted"))
            Dim stap = parkoers(i)
            Dim knop As New Button With {.Content = stap.Item1, .Padding = New Thickness(6, 2),
                                         .Background = Brushes.Transparent, .BorderThickness = New Thickness(0),
                                         .FontWeight = If(i = parkoers.Count - 1, FontWeight.SemiBold, FontWeight.Normal)}
            ' stap is declared inside the loop, so each button's lambda keeps its own target path.
            AddHandler knop.Click, Sub(s, e) GaNaar(stap.Item2)
            _pad.Children.Add(knop)
        Next
    End Sub

    ''' <summary>Ga naar een submap; een pad buiten de hoofdmap wordt de hoofdmap.</summary>
    Private Sub GaNaar(pad As String)
        ' An empty path, or one that does not start with the record folder (compared as strings,
        ' ignoring case), is replaced by the root, so Backspace and the crumbs stay inside it. The
        ' trailing backslash is added so later comparisons see one form. Clearing the selection
        ' stops Toon from restoring an item of the old folder.
        If String.IsNullOrEmpty(pad) OrElse Not pad.StartsWith(_map.Pad.TrimEnd("\"c), StringComparison.OrdinalIgnoreCase) Then pad = _map.Pad
        _huidig = If(pad.EndsWith("\"), pad, pad & "\")
        _grid.SelectedItem = Nothing
        Toon()
    End Sub

    Private Shared Function PadGelijk(a As String, b As String) As Boolean
        ' Ignores case and trailing backslashes, so "C:\A\" equals "c:\a".
        Return String.Equals(a.TrimEnd("\"c), b.TrimEnd("\"c), StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>Mappen zijn er om in te gaan, bestanden om te openen.</summary>
    Private Sub Open(i As Item)
        If i Is Nothing Then Return
        If i.IsMap Then
            GaNaar(i.Pad)
            Return
        End If
        Try
            ' UseShellExecute opens the file in whatever program Windows associates with it.
            Process.Start(New ProcessStartInfo(i.Pad) With {.UseShellExecute = True})
        Catch ex As Exception
            _melding.Text = VtF($"{i.Naam} openen lukte niet: {ex.Message}")
        End Try
    End Sub

    ''' <summary>Een geselecteerde afbeelding (tot 25 MB) krijgt een voorbeeld
    ''' naast de lijst.</summary>
    Private Sub ToonVoorbeeld(i As Item)
        ' Non-images and files over 25 MiB (26214400 bytes) hide the pane and drop its content.
        If i Is Nothing OrElse Not i.IsAfbeelding OrElse i.Grootte > 25 * 1024 * 1024 Then
            _voorbeeld.IsVisible = False : _voorbeeld.Child = Nothing : Return
        End If
        Try
            Using stream = IO.File.OpenRead(i.Pad)
                ' Decodes at 560 pixels wide, twice the pane's 280 width.
                Dim bmp = Bitmap.DecodeToWidth(stream, 560, BitmapInterpolationMode.HighQuality)
                ' The previous bitmap is disposed only after the new Image has replaced it, so the
                ' pane never shows a disposed bitmap.
                Dim oud = TryCast(TryCast(_voorbeeld.Child, Image)?.Source, Bitmap)
                _voorbeeld.Child = New Image With {.Source = bmp, .Stretch = Stretch.Uniform, .VerticalAlignment = VerticalAlignment.Top}
                oud?.Dispose()
                _voorbeeld.IsVisible = True
            End Using
        Catch
            ' A file that cannot be opened or decoded simply hides the pane, without a message.
            _voorbeeld.IsVisible = False
        End Try
    End Sub

    ''' <summary>
    ''' Called before every write. When the record folder is missing it is created through
    ''' Documentmappen, and _huidig resets to the root, since no subfolder can exist yet.
    ''' </summary>
    Private Async Function MapKlaarAsync() As Task
        If IO.Directory.Exists(_map.Pad) Then Return
        Await _diensten.Documentmappen.AanmakenAsync(_map)
        _huidig = _map.Pad
    End Function

    ''' <summary>
    ''' Picker results without a local path are dropped. A cancelled picker returns Nothing or an
    ''' empty list, and nothing happens.
    ''' </summary>
    Private Async Function KiesAsync() As Task
        Dim top = TopLevel.GetTopLevel(Me)
        If top Is Nothing Then Return
        Dim gekozen = Await top.StorageProvider.OpenFilePickerAsync(New FilePickerOpenOptions With {.Title = "Bestanden toevoegen", .AllowMultiple = True})
        If gekozen Is Nothing OrElse gekozen.Count = 0 Then Return
        Await VoegToeAsync(gekozen.Select(Function(x) x.TryGetLocalPath()).Where(Function(x) x IsNot Nothing).ToList())
    End Function

    ''' <summary>Kopieert bestanden en mappen naar de getoonde map; een bestand
    ''' dat al in die map staat, wordt overgeslagen.</summary>
    Private Async Function VoegToeAsync(paden As List(Of String)) As Task
        ' MapKlaarAsync runs first, so a drop onto a record without a folder creates the folder.
        ' doel is captured, so browsing elsewhere during the copy does not change the target.
        If paden.Count = 0 OrElse _map Is Nothing OrElse _map.Pad = "" Then Return
        Await MapKlaarAsync()
        Dim doel = _huidig
        _melding.Text = "Kopiëren…"
        ' Runs on a background thread. Folders are copied recursively under a free name. Files
        ' already in doel are skipped, so dragging a file onto its own folder does nothing; other
        ' files are copied under a free name, and "offerte.pdf" becomes "offerte (2).pdf" when
        ' taken. An exception midway leaves the earlier copies in place and reaches the caller's
        ' handler.
        Dim aantal = Await Task.Run(Function() As Integer
                                        Dim gekopieerd = 0
                                        For Each pad In paden
                                            If IO.Directory.Exists(pad) Then
                                                KopieerMap(pad, VrijeNaam(IO.Path.Combine(doel, IO.Path.GetFileName(pad.TrimEnd("\"c)))))
                                                gekopieerd += 1
                                            ElseIf IO.File.Exists(pad) AndAlso Not PadGelijk(IO.Path.GetDirectoryName(pad), doel) Then
                                                IO.File.Copy(pad, VrijeNaam(IO.Path.Combine(doel, IO.Path.GetFileName(pad))))
                                                gekopieerd += 1
                                            End If
                                        Next
                                        Return gekopieerd
                                    End Function)
        ' Toon writes its own status line, so the result message is set after it.
        Toon()
        _melding.Text = VtF($"{aantal} toegevoegd in {doel}")
    End Function

    ''' <summary>Bewaart mails of bijlagen die uit de klassieke Outlook gesleept
    ''' zijn: één bestand met inhoud wordt meteen geschreven, anders haalt
    ''' Outlook zelf de mails op.</summary>
    Private Async Function UitOutlookAsync(data As IDataObject) As Task
        ' A payload that is not a byte array gives Nothing, and LeesNamen then returns an empty
        ' list.
        Dim namen = LeesNamen(TryCast(data.Get(OutlookFormaat), Byte()))
        If namen.Count = 0 Then
            _melding.Text = "Uit Outlook kwam geen bestand mee. Sleep de mail eerst naar het bureaublad en dan hierheen."
            Return
        End If
        Await MapKlaarAsync()
        Dim doel = _huidig
        Dim bewaard As New List(Of String)
        ' Only a single name is written directly from FileContents, which may come as a byte array
        ' or a MemoryStream. Errors there are swallowed and leave inhoud empty, which leads to the
        ' fallback below. The name is cleaned by Veilig and made unique with VrijeNaam.
        If namen.Count = 1 Then
            Dim inhoud As Byte() = Nothing
            Try
                Dim o = data.Get("FileContents")
                inhoud = If(TryCast(o, Byte()), If(TypeOf o Is IO.MemoryStream, CType(o, IO.MemoryStream).ToArray(), Nothing))
            Catch
            End Try
            If inhoud IsNot Nothing AndAlso inhoud.Length > 0 Then
                Dim pad = VrijeNaam(IO.Path.Combine(doel, Veilig(namen(0))))
                Await IO.File.WriteAllBytesAsync(pad, inhoud)
                bewaard.Add(pad)
            End If
        End If
        ' The Outlook route is taken only when Mailprogramma.KanDirectVersturen allows it.
        ' SleepBewaren gets the names, the target folder and VrijeNaam, so its files follow the
        ' same collision naming.
        If bewaard.Count = 0 Then
            If Not Mailprogramma.KanDirectVersturen() Then
                _melding.Text = "Mails slepen kan met de klassieke Outlook. Sleep de mail eerst naar het bureaublad en dan hierheen."
                Return
            End If
            _melding.Text = "Uit Outlook halen…"
            Await Mailprogramma.KlaarAsync()
            bewaard = Await Task.Run(Function() OutlookMails.SleepBewaren(namen, doel, Function(p) VrijeNaam(p)))
        End If
        Toon()
        _melding.Text = If(bewaard.Count = 0,
                           "Niets bewaard: kies de mail eerst in Outlook (geselecteerd of open) en sleep ze dan hierheen.",
                           VtF($"{bewaard.Count} uit Outlook bewaard in {doel}"))
    End Function

    Private Async Function NieuweMapAsync() As Task
        ' An empty result, from Cancel or a blank entry, does nothing.
        Dim naam = Await VraagNaamAsync("Nieuwe map", "Naam van de map", "")
        If naam = "" Then Return
        ' MapKlaarAsync may reset _huidig to the root, so a first folder on a new record lands
        ' directly under the root. CreateDirectory on a name that already exists does nothing.
        Await MapKlaarAsync()
        IO.Directory.CreateDirectory(IO.Path.Combine(_huidig, naam))
        Toon()
    End Function

    Private Async Function HernoemAsync() As Task
        Dim gekozen = TryCast(_grid.SelectedItem, Item)
        If gekozen Is Nothing Then Return
        Dim naam = Await VraagNaamAsync("Hernoemen", "Nieuwe naam", gekozen.Naam)
        ' The new name stays in the same parent folder. The PadGelijk test allows a case-only
        ' rename such as "factuur.pdf" to "Factuur.pdf", which Exists would otherwise report as
        ' taken on a case-insensitive file system.
        If naam <> "" AndAlso naam <> gekozen.Naam Then
            Dim doel = IO.Path.Combine(IO.Path.GetDirectoryName(gekozen.Pad), naam)
            If Not PadGelijk(doel, gekozen.Pad) AndAlso (IO.File.Exists(doel) OrElse IO.Directory.Exists(doel)) Then
                Throw New InvalidOperationException(VtF($"Er bestaat al iets met de naam {naam}."))
            End If
            If gekozen.IsMap Then
                IO.Directory.Move(gekozen.Pad, doel)
            Else
                IO.File.Move(gekozen.Pad, doel)
            End If
            Toon()
        End If
    End Function

    ''' <summary>Vraagt een bestands- of mapnaam; de naam zonder extensie staat
    ''' al geselecteerd. Annuleren geeft een lege naam.</summary>
    Private Async Function VraagNaamAsync(titel As String, label As String, waarde As String) As Task(Of String)
        ' Returns the trimmed name, or "" when cancelled, and throws for invalid file-name
        ' characters.
        Dim invoer As New TextBox With {.Text = waarde}
        Dim paneel As New StackPanel With {.Spacing = 6, .Width = 420}
        paneel.Children.Add(Kaart.CreateTextBlock(label, "FieldLabel"))
        paneel.Children.Add(invoer)
        ' Posted at Background priority so that it runs once the dialog is showing and the box can
        ' take focus. "offerte.v2.pdf" selects "offerte.v2", while a name with no dot, or only a
        ' leading one (punt = 0), is selected in full.
        Dispatcher.UIThread.Post(Sub()
                                     invoer.Focus()
                                     Dim punt = waarde.LastIndexOf("."c)
                                     invoer.SelectionStart = 0
                                     invoer.SelectionEnd = If(punt > 0, punt, waarde.Length)
                                 End Sub, DispatcherPriority.Background)
        ' A result of 1 is the second button, OK. Anything else counts as cancelled.
        If Await Dialoog.ToonAsync(Me, titel, paneel, 480, "Annuleren", "OK") <> 1 Then Return ""
        Dim naam = If(invoer.Text, "").Trim()
        If naam.IndexOfAny(IO.Path.GetInvalidFileNameChars()) >= 0 Then
            Throw New InvalidOperationException(Vt("Een naam mag geen \ / : * ? "" < > | bevatten."))
        End If
        Return naam
    End Function

    ''' <summary>Verwijdert de geselecteerde items na bevestiging; op een
    ''' netwerkmap is dat definitief.</summary>
    Private Async Function VerwijderAsync() As Task
        Dim gekozen = _grid.SelectedItems?.OfType(Of Item).ToList()
        If gekozen Is Nothing OrElse gekozen.Count = 0 Then Return
        ' A UNC path or a drive of type Network chooses the wording that says there is no recycle
        ' bin.
        Dim netwerk = _huidig.StartsWith("\\") OrElse New IO.DriveInfo(IO.Path.GetPathRoot(_huidig)).DriveType = IO.DriveType.Network
        Dim wat = If(gekozen.Count = 1, gekozen(0).Naam, VtF($"{gekozen.Count} items"))
        Dim vraag = If(netwerk,
                       VtF($"{wat} definitief verwijderen? Op een netwerkmap is er geen prullenbak."),
                       VtF($"{wat} naar de prullenbak?"))
        ' A result of 1 is the Verwijderen button. Items are removed one by one. When Prullenbak
        ' throws, the rest are left untouched, earlier items stay deleted and Toon is skipped, so
        ' the watcher's refresh has to update the list.
        If Await Dialoog.VraagAsync(Me, "Verwijderen", vraag, "Annuleren", "Verwijderen") = 1 Then
            For Each i In gekozen
                Prullenbak(i.Pad)
            Next
            Toon()
        End If
    End Function

    ''' <summary>Het formaat waarmee de klassieke Outlook gesleepte mails en
    ''' bijlagen beschrijft.</summary>
    Private Const OutlookFormaat As String = "FileGroupDescriptorW"

    ''' <summary>Komt de sleep uit de nieuwe Outlook (een webapplicatie)?</summary>
    Private Shared Function UitNieuweOutlook(data As IDataObject) As Boolean
        ' Only drags that carry this Chromium format are examined. The payload is read as UTF-8
        ' and checked for "outlook.", and any error counts as false.
        Try
            If Not data.Contains("chromium/x-renderer-taint") Then Return False
            Dim tekst = TryCast(data.Get("chromium/x-renderer-taint"), Byte())
            Return tekst IsNot Nothing AndAlso System.Text.Encoding.UTF8.GetString(tekst).Contains("outlook.", StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lets NoteerFormaten write a line only when the list of formats differs from the previous
    ''' call.
    ''' </summary>
    Private _laatsteFormaten As String = ""

    ''' <summary>Schrijft de formaten van een sleep naar slepen.log in de
    ''' tijdelijke map, telkens ze veranderen.</summary>
    Private Sub NoteerFormaten(data As IDataObject)
        Try
            Dim formaten = String.Join(", ", data.GetDataFormats)
            If formaten = _laatsteFormaten Then Return
            _laatsteFormaten = formaten
            Dim map = IO.Path.Combine(IO.Path.GetTempPath, "PrivoNix")
            IO.Directory.CreateDirectory(map)
            IO.File.AppendAllText(IO.Path.Combine(map, "slepen.log"), $"{DateTime.Now:yyyy-MM-dd HH:mm:ss}  {formaten}{Environment.NewLine}")
        Catch
        End Try
    End Sub

    ''' <summary>Schrijft naar slepen.log wat er neergezet werd: de items met hun
    ''' lokale pad en de inhoud van de overige formaten.</summary>
    Private Shared Sub NoteerNeerzetten(data As IDataObject, items As List(Of IStorageItem), paden As List(Of String))
        ' Byte payloads are logged twice, as UTF-16 from the first 600 bytes and as UTF-8 from the
        ' first 300, with null characters shown as "·". Each format line is cut to 900 characters,
        ' and every error is swallowed.
        Try
            Dim sb As New System.Text.StringBuilder
            sb.AppendLine($"{DateTime.Now:yyyy-MM-dd HH:mm:ss}  neergezet: {If(items?.Count, 0)} item(s), {paden.Count} pad(en)")
            For Each i In If(items, New List(Of IStorageItem))
                Dim lokaal = i.TryGetLocalPath
                sb.AppendLine($"    item: naam={i.Name} pad={If(lokaal, "(geen)")} bestaat={If(lokaal Is Nothing, "-", (IO.File.Exists(lokaal) OrElse IO.Directory.Exists(lokaal)).ToString)} uri={i.Path}")
            Next
            For Each formaat In data.GetDataFormats.Where(Function(x) x <> DataFormats.Files)
                Dim inhoud As Object = Nothing
                Try
                    inhoud = data.Get(formaat)
                Catch ex As Exception
                    inhoud = "(fout: " & ex.Message & ")"
                End Try
                Dim tekst As String
                If TypeOf inhoud Is Byte() Then
                    Dim bytes = CType(inhoud, Byte())
                    tekst = $"{bytes.Length} bytes: " & System.Text.Encoding.Unicode.GetString(bytes, 0, Math.Min(bytes.Length, 600)).Replace(vbNullChar, "·") & " | " & System.Text.Encoding.UTF8.GetString(bytes, 0, Math.Min(bytes.Length, 300)).Replace(vbNullChar, "·")
                Else
                    tekst = If(inhoud?.ToString, "(leeg)")
                End If
                sb.AppendLine($"    {formaat}: {If(tekst.Length > 900, tekst.Substring(0, 900), tekst)}")
            Next
            Dim map = IO.Path.Combine(IO.Path.GetTempPath, "PrivoNix")
            IO.Directory.CreateDirectory(map)
            IO.File.AppendAllText(IO.Path.Combine(map, "slepen.log"), sb.ToString)
        Catch
        End Try
    End Sub

    ''' <summary>Leest de bestandsnamen uit een FileGroupDescriptorW.</summary>
    Private Shared Function LeesNamen(b As Byte()) As List(Of String)
        ' A buffer shorter than 4 bytes yields nothing, and a zero or negative count runs no
        ' iterations. The second entry (i = 1) starts at 4 + 592 + 72 = 668 and needs bytes up to
        ' 1188; a shorter buffer ends the loop. Names are trimmed, and blank ones are skipped.
        Dim namen As New List(Of String)
        ' Eerst het aantal (4 bytes), dan per bestand een blok van 592 bytes
        ' met op positie 72 de naam: 520 bytes UTF-16, afgesloten met een nul.
        If b Is Nothing OrElse b.Length < 4 Then Return namen
        For i = 0 To BitConverter.ToInt32(b, 0) - 1
            Dim basis = 4 + i * 592 + 72
            If basis + 520 > b.Length Then Exit For
            Dim naam = System.Text.Encoding.Unicode.GetString(b, basis, 520)
            Dim eind = naam.IndexOf(ChrW(0))
            If eind >= 0 Then naam = naam.Substring(0, eind)
            If naam.Trim <> "" Then namen.Add(naam.Trim)
        Next
        Return namen
    End Function

    ''' <summary>Vervangt tekens die niet in een bestandsnaam mogen door _.</summary>
    Private Shared Function Veilig(naam As String) As String
        ' Each invalid character becomes "_", so "Re: offerte?.msg" turns into "Re_ offerte_.msg".
        ' A name that is empty after trimming becomes "bestand".
        Dim ongeldig = IO.Path.GetInvalidFileNameChars
        Dim s = New String(naam.Select(Function(c) If(ongeldig.Contains(c), "_"c, c)).ToArray).Trim
        Return If(s = "", "bestand", s)
    End Function

    ''' <summary>Kopieert een map met alle bestanden en submappen.</summary>
    Private Shared Sub KopieerMap(bron As String, doel As String)
        ' File.Copy does not overwrite. The top target folder comes from VrijeNaam, so its
        ' subfolders are new as well. Hidden files are copied too, even though Toon does not list
        ' them.
        IO.Directory.CreateDirectory(doel)
        For Each f In IO.Directory.GetFiles(bron) : IO.File.Copy(f, IO.Path.Combine(doel, IO.Path.GetFileName(f))) : Next
        For Each m In IO.Directory.GetDirectories(bron) : KopieerMap(m, IO.Path.Combine(doel, IO.Path.GetFileName(m))) : Next
    End Sub

    ''' <summary>Een pad dat nog niet bestaat: zo nodig met (2), (3) … achter de naam.</summary>
    Private Shared Function VrijeNaam(pad As String) As String
        ' Tries "(2)" up to "(999)" and then falls back to a GUID. With "rapport.docx" and
        ' "rapport (2).docx" present, the result is "rapport (3).docx". A folder without an
        ' extension, such as "Foto's", becomes "Foto's (2)".
        If Not IO.File.Exists(pad) AndAlso Not IO.Directory.Exists(pad) Then Return pad
        Dim map = IO.Path.GetDirectoryName(pad), naam = IO.Path.GetFileNameWithoutExtension(pad), ext = IO.Path.GetExtension(pad)
        For i = 2 To 999
            Dim kandidaat = IO.Path.Combine(map, $"{naam} ({i}){ext}")
            If Not IO.File.Exists(kandidaat) AndAlso Not IO.Directory.Exists(kandidaat) Then Return kandidaat
        Next
        Return IO.Path.Combine(map, $"{naam} ({Guid.NewGuid:N}){ext}")
    End Function

    ''' <summary>Verwijdert een bestand of map via de prullenbak van Windows.</summary>
    Private Shared Sub Prullenbak(pad As String)
        ' pFrom ends in two null characters because the shell reads it as a list of paths ended by
        ' an empty entry. A nonzero return becomes an IOException that carries the code.
        Dim op As New SHFILEOPSTRUCT With {.wFunc = 3, .pFrom = pad & vbNullChar & vbNullChar, .fFlags = &H454}
        Dim fout = SHFileOperation(op)
        If fout <> 0 Then Throw New IO.IOException(VtF($"Verwijderen van {IO.Path.GetFileName(pad.TrimEnd("\"c))} lukte niet (code {fout})."))
    End Sub

    ''' <summary>Volgt de getoonde map; na een wijziging ververst de lijst zich
    ''' met een korte vertraging.</summary>
    Private Sub StartWachter()
        ' Only the listed folder is watched, not its subfolders. If creating the watcher fails,
        ' for instance because the folder just vanished, _wachter stays Nothing and the list only
        ' refreshes on user actions.
        If _wachter IsNot Nothing AndAlso PadGelijk(_wachter.Path, _huidig) Then Return
        StopWachter()
        Try
            _wachter = New IO.FileSystemWatcher(_huidig) With {
                .IncludeSubdirectories = False,
                .NotifyFilter = IO.NotifyFilters.FileName Or IO.NotifyFilters.DirectoryName Or IO.NotifyFilters.Size Or IO.NotifyFilters.LastWrite}
            ' Watcher events arrive on thread-pool threads, so restarting the timer is posted to
            ' the UI thread.
            Dim ververs = Sub(s As Object, e As IO.FileSystemEventArgs)
                              Dispatcher.UIThread.Post(Sub()
                                                           _naWijziging.Stop()
                                                           _naWijziging.Start()
                                                       End Sub)
                          End Sub
            ' AddressOf ververs.Invoke adapts the lambda to each event's delegate type. Renamed
            ' passes RenamedEventArgs, which derives from FileSystemEventArgs.
            AddHandler _wachter.Created, AddressOf ververs.Invoke
            AddHandler _wachter.Deleted, AddressOf ververs.Invoke
            AddHandler _wachter.Changed, AddressOf ververs.Invoke
            AddHandler _wachter.Renamed, AddressOf ververs.Invoke
            _wachter.EnableRaisingEvents = True
        Catch
            _wachter = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Events are switched off before disposing. Errors are ignored, and the field is cleared in
    ''' every case, so StartWachter always begins fresh.
    ''' </summary>
    Private Sub StopWachter()
        If _wachter Is Nothing Then Return
        Try
            _wachter.EnableRaisingEvents = False
            _wachter.Dispose()
        Catch
        End Try
        _wachter = Nothing
    End Sub
End Class
