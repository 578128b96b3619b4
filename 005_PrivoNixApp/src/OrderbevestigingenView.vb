' Shows a searchable, filterable list of order confirmations or, when the constructor flag is set,
' of work preparations. The flag picks the service, document view, titles, permission and PDF
' type. The constructor builds the page (header, search bar, filter bar labels, count line, grid)
' and wires every input to Herstart. Herstart restarts a 250 ms timer whose tick runs ZoekAsync.
' ZoekAsync cancels the previous search, asks the chosen service for at most Maximum rows, then
' fills the grid and the count line. Opening a row, double-clicking or pressing Enter navigates to
' the document view with a way back to this screen.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports Avalonia.VisualTree
Imports PrivoNix.Documenten
Imports PrivoNix.Lijsten

''' <summary>De orderbevestigingen of (als <paramref name="werkvoorbereiding"/>) de
''' werkvoorbereidingen; werkvoorbereidingen dragen een eigen PDF-code.</summary>
Public Class OrderbevestigingenView
    Inherits UserControl
    Implements ILijstScherm

    ''' <summary>
    ''' Row cap for the on-screen search, also handed to the filter bar. When a result reaches it,
    ''' the count line asks the user to refine instead of showing a count.
    ''' </summary>
    Private Const Maximum As Integer = 200

    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Debounce timer: every Herstart stops and restarts it, so a search runs only 250 ms after the
    ''' last keystroke or filter change.
    ''' </summary>
    Private ReadOnly _pauze As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(250)}
    ''' <summary>
    ''' Token source of the latest search; each ZoekAsync passes it to ZoekVak.StopVorige before
    ''' replacing it with its own.
    ''' </summary>
    Private _bezig As System.Threading.CancellationTokenSource
    Private ReadOnly _zoek As New TextBox With {.Watermark = "Zoek op nummer, klant, referentie, project of dossier…", .MinHeight = 36, .FontSize = 14}
    Private ReadOnly _filter As New ComboBox With {.MinWidth = 190, .VerticalAlignment = VerticalAlignment.Stretch, .Margin = New Thickness(10, 0, 0, 0)}
    Private ReadOnly _aantal As New TextBlock With {.Margin = New Thickness(0, 0, 0, 6)}
    Private ReadOnly _grid As New DataGrid With {.AutoGenerateColumns = False, .SelectionMode = DataGridSelectionMode.Single, .IsReadOnly = True}
    Private ReadOnly _wv As Boolean
    Private ReadOnly _balk As Lijstfilterbalk

    Private Sub ToonLijstTab() Implements ILijstScherm.ToonLijstTab
    End Sub
    ''' <summary>Toont de orderbevestigingen (<paramref name="filter"/>, <paramref name="zoek"/>).</summary>
    Private Sub ToonLijst(filter As Integer, zoek As String) Implements ILijstScherm.ToonLijst
        ' The explicit Herstart at the end schedules a search even when the filter index and text
        ' already held these values, because then no change event fires.
        _balk.Wis()
        _filter.SelectedIndex = filter
        _zoek.Text = zoek
        ' The first TabControl among the visual descendants is set to its first tab; without one
        ' this step does nothing.
        Dim tab = Me.GetVisualDescendants.OfType(Of TabControl).FirstOrDefault
        If tab IsNot Nothing Then tab.SelectedIndex = 0
        Herstart()
    End Sub

    Private ReadOnly Property Dienst As IOrderbevestigingen
        Get
            ' The CType gives both branches of the If the common type IOrderbevestigingen.
            Return If(_wv, CType(_diensten.Werkvoorbereidingen, IOrderbevestigingen), _diensten.Orderbevestigingen)
        End Get
    End Property
    Private Function Document(nummer As String) As Control
        ' An empty number is passed by the "new" button to open an empty document.
        Return If(_wv, VerkoopdocumentView.Werkvoorbereiding(_diensten, nummer), VerkoopdocumentView.Orderbevestiging(_diensten, nummer))
    End Function

    Public Sub New(diensten As Diensten, Optional werkvoorbereiding As Boolean = False)
        _diensten = diensten
        _wv = werkvoorbereiding
        Dim nieuw = New Button With {.Content = If(_wv, "+  Nieuwe werkvoorbereiding", "+  Nieuwe orderbevestiging"), .VerticalAlignment = VerticalAlignment.Top}
        nieuw.Classes.AddRange({"Primary", "Nieuw"})
        ' The button shows only with write access, checked against a different right number for
        ' each mode.
        nieuw.IsVisible = _diensten.Mag(If(_wv, 89, 36), Aanmelding.Toegang.Schrijven)
        ToolTip.SetTip(nieuw, If(_wv, "Een lege werkvoorbereiding. Meestal maak je ze vanuit de offerte (materiaallijst) of de orderbevestiging.",
                                 "Een lege orderbevestiging. Meestal boek je ze door vanuit de offerte (knop 'Orderbevestiging…')."))
        AddHandler nieuw.Click, Sub(s, e) _diensten.GaMetTerug(Function() Document(""), Me)

        Dim links = New StackPanel With {.Spacing = 4}
        links.Children.Add(Kaart.CreateTextBlock(If(_wv, "Werkvoorbereiding", "Orderbevestigingen"), "PageTitle"))
        Dim ondertitel = Kaart.CreateTextBlock(
            If(_wv, "De materiaallijsten van de projecten: wat moet er besteld en geleverd worden. Maken doe je vanuit de offerte (de elementen opgesplitst in hun materialen) of de orderbevestiging. Dubbelklik of Enter opent ze.",
                    "Offertes die de klant goedkeurde. Doorboeken doe je vanuit de offerte of verkoopofferte: dat maakt meteen het dossier (en desgewenst het project). Dubbelklik of Enter opent de orderbevestiging."), "PageSubtitle")
        ondertitel.TextWrapping = TextWrapping.Wrap
        links.Children.Add(ondertitel)
        Dim kop = New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto"), .Margin = New Thickness(0, 0, 0, 14)}
        kop.Children.Add(links)
        Grid.SetColumn(nieuw, 1) : kop.Children.Add(nieuw)

        ' The order of these items matters: ZoekAsync and the filter bar cast the selected index
        ' straight to OrderbevestigingFilter.
        _filter.ItemsSource = {"Open", "Afgewerkt of geannuleerd", "Alle", "Leverdatum voorbij (laatste 6 maanden)"}
        _filter.SelectedIndex = 0
        Dim zoekbalk = New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto,Auto"), .Margin = New Thickness(0, 0, 0, 10)}
        zoekbalk.Children.Add(_zoek)
        Grid.SetColumn(_filter, 1) : zoekbalk.Children.Add(_filter)
        ' The options callback reads _balk.Filter only when it runs, after _balk is assigned.
        ' Math.Max(0, …) maps an index of -1 (no selection) to 0, the first filter.
        _balk = New Lijstfilterbalk(If(_wv, "Werkvoorbereidingen", "Orderbevestigingen"), Filtervelden(), Function() Dienst.FilterKeuzesAsync(If(_zoek.Text, ""), CType(Math.Max(0, _filter.SelectedIndex), OrderbevestigingFilter), _balk.Filter, Nothing), True)
        Grid.SetColumn(_balk.Knoppen, 2) : zoekbalk.Children.Add(_balk.Knoppen)
        AddHandler _balk.Gewijzigd, Sub(s, e) Herstart()
        _aantal.Classes.Add("Muted")

        _grid.Columns.Add(Kolom.Tekst("Nummer", "Nummer", 100, 0, Nothing))
        _grid.Columns.Add(Kolom.Tekst("Datum", "Datum", 100, 0, "{0:dd/MM/yyyy}"))
        _grid.Columns.Add(Kolom.Lang("Klant", "Klant", 190, Nothing, 2, True))
        _grid.Columns.Add(Kolom.Lang("Referentie", "Referentie", 200, Nothing, 3, True))
        _grid.Columns.Add(Kolom.Tekst("Project", "ProjectId", 95, 0, Nothing))
        _grid.Columns.Add(Kolom.Tekst("Dossier", "DossierId", 90, 0, Nothing))
        _grid.Columns.Add(Kolom.Tekst("Levering", "Leverdatum", 100, 0, "{0:dd/MM/yyyy}"))
        _grid.Columns.Add(Kolom.Badge(Of OrderbevestigingKort)(Vt("Toestand", "naast status"), Function(o) o.Toestand, 115))
        ' The three-part format prints positives, negatives with a minus sign, and zero as "€ 0".
        _grid.Columns.Add(Kolom.Rechts("Excl. btw", "TotaalExcl", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 120, False))
        ' The PDF column uses the document type matching the mode and identifies each row by its
        ' Nummer.
        _grid.Columns.Add(PdfKolom.Maak(Of OrderbevestigingKort)(_diensten, If(_wv, Afdrukken.DocumentSoort.Werkvoorbereiding, Afdrukken.DocumentSoort.Orderbevestiging), Function(o) o.Nummer))

        Dim gridRij = New Grid With {.RowDefinitions = New RowDefinitions("Auto,Auto,Auto,Auto,*")}
        gridRij.Children.Add(kop) : Grid.SetRow(zoekbalk, 1) : gridRij.Children.Add(zoekbalk)
        Grid.SetRow(_balk.Labels, 2) : gridRij.Children.Add(_balk.Labels)
        Grid.SetRow(_aantal, 3) : gridRij.Children.Add(_aantal)
        Grid.SetRow(_grid, 4) : gridRij.Children.Add(_grid)
        _balk.KoppelAan(_grid) : _balk.Maximum = Maximum
        ' Runs the same query as ZoekAsync, but with a cap of 100000 and no cancellation.
        _balk.AllesOphalen = Async Function() Await Dienst.ZoekAsync(If(_zoek.Text, ""), CType(Math.Max(0, _filter.SelectedIndex), OrderbevestigingFilter), 100000, System.Threading.CancellationToken.None, _balk.Filter)
        ' Both the list and the EigenWeergave open a document by number through GaMetTerug, so
        ' navigation returns to this screen.
        Overzichtschermen.MetLijstEnEigen(gridRij, New EigenWeergave(If(_wv, "Werkvoorbereidingen", "Orderbevestigingen"), If(_wv, "werkvoorbereidingen", "orderbevestigingen"), CType(Dienst, Lijsten.IWeergavebron), Sub(nr) _diensten.GaMetTerug(Function() Document(nr), Me), "12m"))
        Content = gridRij

        ' Stopping first makes each restart produce exactly one search.
        AddHandler _pauze.Tick, Async Sub(s, e)
                                    _pauze.Stop()
                                    Await ZoekAsync()
                                End Sub
        AddHandler _zoek.TextChanged, Sub(s, e) Herstart()
        AddHandler _filter.SelectionChanged, Sub(s, e) Herstart()
        EnterOpent.Aan(_grid)
        AddHandler _grid.DoubleTapped, Sub(s, e) Open()
        ' Herstart is the refresh action on return, and rows are identified by Nummer; rows that
        ' are not OrderbevestigingKort give Nothing.
        Lijstschermen.VernieuwBijTerugkeer(Me, _grid, Function(r) TryCast(r, OrderbevestigingKort)?.Nummer, AddressOf Herstart)
        Lijstacties.KoppelLijstacties(_grid, _diensten, If(_wv, "Werkvoorbereidingen", "Orderbevestigingen"), Function(r) TryCast(r, OrderbevestigingKort)?.Nummer,
                Sub(nr) _diensten.GaMetTerug(Function() Document(nr), Me),
                AddressOf ZoekAsync,
                Function() New List(Of Lijstactie) From {New Lijstactie With {.Tekst = "PDF's maken", .Uitleg = "Van elke gekozen lijn een PDF, samen in één map.",
                    .Doe = Function(v, ks) Lijstacties.PdfsAsync(v, _diensten, ks, Function(k) (If(_wv, Afdrukken.DocumentSoort.Werkvoorbereiding, Afdrukken.DocumentSoort.Orderbevestiging), k))}})
        ' Posted rather than awaited so the first search runs on the UI thread after the
        ' constructor has finished building the page.
        Dispatcher.UIThread.Post(Async Sub() Await ZoekAsync())
    End Sub

    ''' <summary>
    ''' Each field reads its value through TryCast, so a row of another type yields a one-element
    ''' array holding Nothing. Only Toestand and Status are placed in the panel; Klant, Project and
    ''' Dossier name grid columns.
    ''' </summary>
    Private Shared Function Filtervelden() As List(Of FilterVeld)
        Dim kort = Function(r As Object) TryCast(r, OrderbevestigingKort)
        Return New List(Of FilterVeld) From {
            New FilterVeld With {.Naam = "Toestand", .Titel = Vt("Toestand", "naast status"), .Kolom = Vt("Toestand", "naast status"), .InPaneel = True, .Waarden = Function(r) {kort(r)?.Toestand}},
            New FilterVeld With {.Naam = "Status", .Titel = "Status", .InPaneel = True, .Waarden = Function(r) {kort(r)?.Status}},
            New FilterVeld With {.Naam = "Klant", .Titel = "Klant", .Kolom = "Klant", .Waarden = Function(r) {kort(r)?.Klant}},
            New FilterVeld With {.Naam = "Project", .Titel = "Project", .Kolom = "Project", .Waarden = Function(r) {kort(r)?.ProjectId}},
            New FilterVeld With {.Naam = "Dossier", .Titel = "Dossier", .Kolom = "Dossier", .Waarden = Function(r) {kort(r)?.DossierId}}}
    End Function

    Private Sub Herstart()
        _pauze.Stop()
        _pauze.Start()
    End Sub

    Private Sub Open()
        ' Without a selected OrderbevestigingKort nothing opens.
        Dim o = TryCast(_grid.SelectedItem, OrderbevestigingKort)
        If o Is Nothing Then Return
        _diensten.GaMetTerug(Function() Document(o.Nummer), Me)
    End Sub

    Private Async Function ZoekAsync() As Task
        ZoekVak.StopVorige(_bezig)
        Dim bron As New System.Threading.CancellationTokenSource : _bezig = bron
        Try
            Dim l = Await Dienst.ZoekAsync(If(_zoek.Text, ""), CType(Math.Max(0, _filter.SelectedIndex), OrderbevestigingFilter), Maximum, bron.Token, _balk.Filter)
            ' A newer ZoekAsync may have cancelled this source during the await. Its stale rows
            ' must not overwrite the newer result, so they are dropped here.
            If bron.IsCancellationRequested Then Return
            _grid.ItemsSource = l
            Dim eenheid = If(_wv, "werkvoorbereidingen", "orderbevestigingen")
            ' With 200 rows the text starts "De eerste 200 — verfijn de zoekopdracht", followed by
            ' the excl. VAT total of the shown rows. With 0 rows and filter "Open" it adds "
            ' open", and in order-confirmation mode it adds a hint on booking from the quote.
            _aantal.Text = If(l.Count <> 0,
                If(l.Count >= Maximum, VtF($"De eerste {Maximum} — verfijn de zoekopdracht"), $"{l.Count} {Vt(eenheid, "aantal")}") & VtF($" · {Fmt.Euro(l.Sum(Function(o) o.TotaalExcl))} excl. btw"),
                VtF($"Nog geen {Vt(eenheid, "aantal")}") & If(_filter.SelectedIndex = 0, Vt(" open"), "") & If(_wv, ".", Vt(". Boek een goedgekeurde offerte door met de knop 'Orderbevestiging…' in de offerte.")))
        Catch e As OperationCanceledException
        Catch ex As Exception
            ' A cancelled search shows nothing; other errors are shown only if this search is
            ' still the current one.
            If Not bron.IsCancellationRequested Then _aantal.Text = Vt("Zoeken mislukt: ") & ex.Message
        End Try
    End Function
End Class
