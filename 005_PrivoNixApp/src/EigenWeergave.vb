' A user control that lists rows from an IWeergavebron in a read-only DataGrid. Above the grid
' sits one toolbar for picking a saved view, choosing a period, quick search, clearing filters,
' choosing columns, managing views and exporting to Excel. The constructor loads the saved screen
' settings for its key and makes sure there is at least one view. It picks the active view, builds
' the toolbar and grid, and attaches event handlers in a deliberate order so that code-driven
' changes can be told apart from user actions. Column width and order changes are saved only after
' a 600 ms timer ticks, not on every drag step. The shared Opmaak function renders cell values in
' nl-BE format according to the column kind.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Lijsten

Partial Public Class EigenWeergave
    Inherits UserControl

    ''' <summary>
    ''' Shared across every instance. The constructor hands it to Lijstacties.KoppelLijstacties, so
    ''' it must be assigned before the first EigenWeergave is created.
    ''' </summary>
    Public Shared Property Diensten As Diensten
    ''' <summary>
    ''' Not invoked at construction. The lambda passed to KoppelLijstacties calls it each time it
    ''' runs, and falls back to an empty list when this property is Nothing or returns Nothing.
    ''' </summary>
    Public Property ExtraActies As Func(Of IList(Of Lijstactie))

    ' Het paneel dat nu open staat.
    Public Shared Property OpenFlyout As Control

    ''' <summary>
    ''' The screen key. It is used both to read the saved screen settings and to register the list
    ''' actions.
    ''' </summary>
    Private ReadOnly _sleutel As String
    Private ReadOnly _standaardPeriode As String   ' standaard periode voor een nieuwe weergave
    Private ReadOnly _meervoud As String
    Private ReadOnly _bron As IWeergavebron
    Private ReadOnly _open As Action(Of String)
    ''' <summary>
    ''' Filled once from the source in the constructor and never reassigned.
    ''' </summary>
    Private ReadOnly _alle As List(Of WeergaveKolom)
    ''' <summary>
    ''' Case-insensitive lookup over _alle. ToDictionary throws if two columns share a key that
    ''' differs only in case.
    ''' </summary>
    Private ReadOnly _perSleutel As Dictionary(Of String, WeergaveKolom)
    Private _scherm As WeergaveScherm
    ''' <summary>
    ''' The active view. The clear-filters handler empties its Filters, and the Sorting handler
    ''' reads and flips its Sorteer and Aflopend values.
    ''' </summary>
    Private _instelling As WeergaveInstelling

    Private ReadOnly _keuze As New ComboBox With {.MinWidth = 200, .VerticalAlignment = VerticalAlignment.Stretch}   ' kiest de actieve weergave
    Private ReadOnly _periode As New ComboBox With {.MinWidth = 170, .VerticalAlignment = VerticalAlignment.Stretch,
                                                    .Margin = New Thickness(8, 0, 0, 0)}   ' periode (op de datum van het document)
    Private ReadOnly _zoek As New TextBox With {.Watermark = "Snel zoeken in deze weergave…", .MinWidth = 220,
                                                .Margin = New Thickness(8, 0, 0, 0)}   ' snel zoeken in deze weergave
    Private ReadOnly _wis As New Button With {.Content = "✕  Filters wissen", .Margin = New Thickness(8, 0, 0, 0),
                                              .IsVisible = False, .VerticalAlignment = VerticalAlignment.Stretch}
    Private ReadOnly _info As New TextBlock With {.Margin = New Thickness(0, 0, 0, 6), .TextWrapping = TextWrapping.Wrap}
    Private ReadOnly _grid As New DataGrid With {
        .AutoGenerateColumns = False, .IsReadOnly = True, .SelectionMode = DataGridSelectionMode.Extended,
        .CanUserReorderColumns = True, .CanUserResizeColumns = True, .CanUserSortColumns = True,
        .HorizontalScrollBarVisibility = ScrollBarVisibility.Auto}

    ' Breedte/volgorde bewaren bij rust, niet per gesleepte pixel
    Private ReadOnly _bewaarTimer As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(600)}
    ''' <summary>
    ''' Column keys as currently loaded in the grid. Index searches this list case-insensitively.
    ''' </summary>
    Private _geladenKolommen As New List(Of String)
    Private _geladenPeriode As String = Nothing
    Private _rijen As New List(Of WeergaveTabelRij)
    Private _afgekapt As Boolean
    Private _getoond As New List(Of WeergaveTabelRij)
    Private _bezig As System.Threading.CancellationTokenSource
    ''' <summary>
    ''' True only while code sets a selection, so the period handler can ignore that change.
    ''' </summary>
    Private _vullen As Boolean
    Private _geladen As Boolean

    ' Gegroepeerde weergaves: groepskop- en totaalrijen staan tussen de gewone rijen in dezelfde tabel,
    ' zodat breedte en volgorde van de kolommen voor alle rijen gelijk blijven.
    Private Const GewoneRij = 0, GroepsKopRij = 1, TotaalRij = 2
    ''' <summary>
    ''' Case-insensitive, so group keys differing only in letter case count as the same entry.
    ''' </summary>
    Private ReadOnly _dicht As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _allesKnop As New Button With {
        .Margin = New Thickness(8, 0, 0, 0), .IsVisible = False, .VerticalAlignment = VerticalAlignment.Stretch,
        .HorizontalAlignment = HorizontalAlignment.Left}
    Private _aantalGroepen As Integer
    Private _startDicht As Boolean

    Private Const GroepMerk = "groepen"

    Friend Shared ReadOnly BelgianCulture As Globalization.CultureInfo = Globalization.CultureInfo.GetCultureInfo("nl-BE")
    Friend Shared ReadOnly Leeg As String = "(Leeg)"

    ''' <summary>
    ''' Each entry has a key, a label and a function that computes the start date at the moment it
    ''' is called, so the dates follow the current day. For example, "jaar" gives 1 January of this
    ''' year and "3m" gives today minus three months. "Alles" is the only entry whose function
    ''' returns Nothing.
    ''' </summary>
    Friend Shared ReadOnly Periodes As (Sleutel As String, Tekst As String, Datum As Func(Of Date?))() = {
        ("maand", "Deze maand", Function() New Date(Date.Today.Year, Date.Today.Month, 1)),
        ("3m", "Laatste 3 maanden", Function() Date.Today.AddMonths(-3)),
        ("12m", "Laatste 12 maanden", Function() Date.Today.AddMonths(-12)),
        ("jaar", "Dit jaar", Function() New Date(Date.Today.Year, 1, 1)),
        ("2j", "Laatste 2 jaar", Function() Date.Today.AddYears(-2)),
        ("", "Alles", Function() CType(Nothing, Date?))}

    Private ReadOnly Property Meervoud As String
        Get
            Return VertaalFuncties.Vt(_meervoud, "aantal")
        End Get
    End Property

    Private Shared Function Hoofdletter(t As String) As String
        ' Uppercases only the first character and leaves the rest unchanged, so "weergave" becomes
        ' "Weergave". Nothing and empty strings are returned as they are.
        Return If(String.IsNullOrEmpty(t), t, Char.ToUpper(t(0)) & t.Substring(1))
    End Function

    Public Sub New(sleutel As String, meervoud As String, bron As IWeergavebron, open As Action(Of String),
                   Optional standaardPeriode As String = "12m")
        _standaardPeriode = standaardPeriode
        _sleutel = sleutel
        _meervoud = meervoud
        _bron = bron
        _open = open
        ' The column list is read from the source once; changes to the source's columns after
        ' construction are not picked up.
        _alle = bron.WeergaveKolommen()
        _perSleutel = _alle.ToDictionary(Function(k) k.Sleutel, StringComparer.OrdinalIgnoreCase)

        _grid.Classes.Add("EigenBreedte")

        _scherm = LeesScherm(sleutel)
        ' Guarantees at least one view, so the fallback to Weergaven(0) on the next line cannot
        ' fail.
        If _scherm.Weergaven.Count = 0 Then _scherm.Weergaven.Add(Standaard("Mijn weergave"))
        ' Matches the saved active name with VB string equality. When no view has that name, the
        ' first view becomes active.
        _instelling = If(_scherm.Weergaven.FirstOrDefault(Function(x) x.Naam = _scherm.Actief),
                _scherm.Weergaven(0))
        Opschonen(_instelling)

        ' Eén balk boven de tabel: alles waarmee je de weergave kiest en instelt (kiezer, periode,
        ' zoeken, wissen, kolommen) staat naast elkaar.
        Dim kolommen As New Button With {.Content = "Kolommen…", .Margin = New Thickness(8, 0, 0, 0),
                                         .VerticalAlignment = VerticalAlignment.Stretch}
        kolommen.Classes.Add("Secondary")
        ToolTip.SetTip(kolommen,
            "Kiezen welke kolommen je ziet, en in welke volgorde. Breedte: sleep de rand van een kolomkop; volgorde: sleep de kop.")
        AddHandler kolommen.Click, AddressOf OnKolommenKiezenClick
        Dim nieuw As New Button With {.Content = "+  Nieuwe weergave", .Margin = New Thickness(8, 0, 0, 0),
                                      .VerticalAlignment = VerticalAlignment.Stretch}
        nieuw.Classes.Add("Secondary")
        AddHandler nieuw.Click, AddressOf OnNieuweWeergaveClick
        Dim beheer As New Button With {.Content = "⋯", .Margin = New Thickness(4, 0, 0, 0),
                                       .VerticalAlignment = VerticalAlignment.Stretch, .MinWidth = 36}
        beheer.Classes.Add("Secondary")
        ToolTip.SetTip(beheer, "Hernoemen, kopiëren of verwijderen")
        Dim menu As New MenuFlyout()
        Dim hernoem As New MenuItem With {.Header = "Hernoemen…"}
        AddHandler hernoem.Click, AddressOf OnHernoemClick
        Dim kopie As New MenuItem With {.Header = "Kopie maken…"}
        AddHandler kopie.Click, AddressOf OnNieuweWeergaveCopyClick
        Dim verwijder As New MenuItem With {.Header = "Verwijderen…"}
        AddHandler verwijder.Click, AddressOf OnVerwijderClick
        menu.Items.Add(hernoem)
        menu.Items.Add(kopie)
        menu.Items.Add(verwijder)
        menu.Items.Add(New Separator())
        Dim autoExport As New MenuItem With {.Header = "Automatisch exporteren…"}
        ToolTip.SetTip(autoExport,
            "Deze weergave op vaste tijden als Excel- of CSV-bestand in een map zetten (bv. een share voor Power BI of de boekhouder).")
        AddHandler autoExport.Click, AddressOf OnExportInstellenClick
        menu.Items.Add(autoExport)
        beheer.Flyout = menu

        ' Exporteer wat er nu in de tabel staat: de zichtbare kolommen, de filters en de sortering.
        Dim export As New Button With {.Content = "Excel", .Margin = New Thickness(8, 0, 0, 0),
                                       .VerticalAlignment = VerticalAlignment.Stretch}
        export.Classes.Add("Secondary")
        ToolTip.SetTip(export, "Wat je nu ziet (kolommen, filters, sortering) naar Excel")
        ' ExcelAsync reads the grid and _instelling when the button is clicked, so it exports the
        ' view that is active at that moment.
        AddHandler export.Click, AddressOf OnExcelClick

        ' Filters are cleared and the search box is emptied before Bewaar and Toon run, so both
        ' work on the reset state.
        AddHandler _wis.Click, Sub()
                                   _instelling.Filters.Clear()
                                   _zoek.Text = ""
                                   Bewaar()
                                   Toon()
                               End Sub

        ' The labels are built in the same order as Periodes, so a combo box index maps directly
        ' to an index in that array.
        _periode.ItemsSource = Periodes.Select(Function(p) p.Tekst).ToList()
        ToolTip.SetTip(_periode, "Op de datum van het document. Een kortere periode laadt sneller.")

        ' Kies-balk: weergavekiezer, kolommen, nieuw, beheer, en rechts wissen, zoeken, periode en Excel-export.
        Dim balk As New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,Auto,Auto,Auto,*,Auto,Auto,Auto,Auto")}
        balk.Margin = New Thickness(0, 0, 0, 10)
        Dim zet = Sub(element As Control, kolom As Integer)
                      Grid.SetColumn(element, kolom)
                      balk.Children.Add(element)
                  End Sub
        zet(_keuze, 0)
        zet(kolommen, 1)
        zet(nieuw, 2)
        zet(beheer, 3)
        zet(_wis, 5)
        zet(_zoek, 6)
        zet(_periode, 7)
        zet(export, 8)

        _info.Classes.Add("Muted")
        ' Three rows: toolbar, info text, then the grid filling the remaining height.
        Dim stapel As New Grid With {.RowDefinitions = New RowDefinitions("Auto,Auto,*")}
        stapel.Children.Add(balk)
        Grid.SetRow(_info, 1)
        stapel.Children.Add(_info)
        Grid.SetRow(_grid, 2)
        stapel.Children.Add(_grid)
        ' KoppelGroeperen receives the layout grid before it becomes Content.
        KoppelGroeperen(stapel)
        Content = stapel

        ' Fills the view chooser while its SelectionChanged handler is not yet attached.
        VulKeuze()

        ' These handlers are added after VulKeuze, so filling the chooser cannot trigger OnViewSelectionChanged.
        AddHandler _keuze.SelectionChanged, AddressOf OnViewSelectionChanged
        AddHandler _periode.SelectionChanged, AddressOf OnPeriodeSelectionChanged
        ' The SelectionChanged handler is already attached, so setting the index here fires
        ' OnPeriodeSelectionChanged. _vullen is True only for this one assignment, marking the change as
        ' coming from code and not from the user.
        _vullen = True
        ' Runs while _vullen is True; it is reset right afterwards, so only later changes are
        ' treated as user choices.
        _periode.SelectedIndex = PeriodeIndex(_instelling.Periode)
        _vullen = False
        ' Each text change, including each keystroke, calls Toon again.
        AddHandler _zoek.TextChanged, Sub() Toon()
        AddHandler _grid.Sorting, Sub(s, e)
                                      ' Marking the event handled suppresses the grid's built-in
                                      ' sort, so SorteerOp decides the order. Columns without a
                                      ' string Tag are ignored. Clicking the column that is
                                      ' already sorted flips the direction; clicking any other
                                      ' column starts ascending.
                                      e.Handled = True
                                      Dim kolomSleutel = TryCast(e.Column.Tag, String)
                                      If kolomSleutel IsNot Nothing Then
                                          SorteerOp(kolomSleutel, If(String.Equals(_instelling.Sorteer, kolomSleutel, StringComparison.OrdinalIgnoreCase), Not _instelling.Aflopend, False))
                                      End If
                                  End Sub
        AddHandler _grid.ColumnReordered, Sub() BewaarKolommenLater()
        EnterOpent.Aan(_grid)
        AddHandler _grid.DoubleTapped, Sub() OpenGekozen()
        ' The timer is stopped first, so each restart produces a single read-and-save of the
        ' current column layout.
        AddHandler _bewaarTimer.Tick, Sub()
                                          _bewaarTimer.Stop()
                                          LeesKolommenUitTabel()
                                          Bewaar()
                                      End Sub
        ' A row's key is taken only from WeergaveTabelRij items; other row objects yield Nothing.
        ' ReloadAsync is passed as the reload callback.
        Lijstacties.KoppelLijstacties(_grid, Diensten, sleutel, Function(r) TryCast(r, WeergaveTabelRij)?.Sleutel,
                                      open, AddressOf ReloadAsync,
                                      Function() If(ExtraActies?.Invoke(), New List(Of Lijstactie)()))
    End Sub

    ''' <summary>Toont een waarde in het Belgisch-Nederlandse formaat dat bij de soort kolom hoort.</summary>
    Friend Shared Function Opmaak(v As Object, soort As WeergaveSoort) As String
        ' Nothing always renders as an empty string, whatever the kind.
        If v Is Nothing Then Return ""
        Select Case soort
            Case WeergaveSoort.Datum
                ' A Date becomes dd/MM/yyyy. Any other value falls back to its nl-BE string form.
                Return If(TypeOf v Is Date, CType(v, Date).ToString("dd/MM/yyyy", BelgianCulture),
                          Convert.ToString(v, BelgianCulture))
            Case WeergaveSoort.Tijd
                ' Tijdstip: het uur alleen als het ingevuld is, zonder seconden.
                If Not (TypeOf v Is Date) Then Return Convert.ToString(v, BelgianCulture)
                Dim d = CType(v, Date)
                ' A time of exactly midnight counts as "no time entered". For example, a value at
                ' 00:00 shows only the date, while one at 14:30 shows the date followed by
                ' "14:30".
                Return If(d.TimeOfDay = TimeSpan.Zero, d.ToString("dd/MM/yyyy", BelgianCulture), d.ToString("dd/MM/yyyy HH:mm", BelgianCulture))
            Case WeergaveSoort.Getal
                ' Nederlands leesformaat: duizendtallen met een punt, decimalen met een komma.
                Return Convert.ToDouble(v, BelgianCulture).ToString("#,##0.##", BelgianCulture)
            Case WeergaveSoort.Geldbedrag
                ' Always two decimals. For example, 1234.5 gives "€ 1.234,50".
                Return String.Format(BelgianCulture, "€ {0:#,##0.00}", Convert.ToDouble(v, BelgianCulture))
            Case WeergaveSoort.JaNee
                Return If(Convert.ToBoolean(v, BelgianCulture), "Ja", "Nee")
        End Select
        ' Reached for any kind not handled above. Surrounding whitespace is trimmed only on this
        ' path.
        Return Convert.ToString(v, BelgianCulture).Trim()
    End Function

    Private Function Index(sleutel As String) As Integer
        ' Returns -1 when the key is not among the loaded columns.
        Return _geladenKolommen.FindIndex(Function(k) String.Equals(k, sleutel, StringComparison.OrdinalIgnoreCase))
    End Function
End Class
