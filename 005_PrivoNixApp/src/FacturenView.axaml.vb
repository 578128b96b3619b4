' Shows a searchable list of invoices and credit notes, with an overview tab and a reminders tab,
' and lets the user open, create, export or send them. Typing in the search box, changing the
' status filter or changing the filter bar all restart one 250 ms timer, so a burst of changes
' becomes a single call to ZoekAsync. ZoekAsync fetches at most 200 rows and writes both the grid
' and the count line. Each search stores its cancellation source in `_bezig`, so a slower, older
' search cannot overwrite newer results. Rows are identified by the key "number|kind", where kind
' 2 means a credit note; opening, reselecting on return and the list actions all rely on that key.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Afdrukken
Imports PrivoNix.Documenten
Imports PrivoNix.Lijsten
Imports System.Threading

''' <summary>Het overzicht van alle facturen: wat werd gefactureerd, wat staat nog open.</summary>
Public Class FacturenView
    Inherits UserControl
    Implements ILijstScherm

    ''' <summary>
    ''' Caps how many rows one search returns; the filter bar receives the same cap, and the count
    ''' line asks the user to refine the search when the cap is reached.
    ''' </summary>
    Private Const Maximum As Integer = 200

    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Debounce timer: Herstart restarts it on every change, and its Tick runs one search 250 ms
    ''' after the last change.
    ''' </summary>
    Private ReadOnly _pauze As New DispatcherTimer() With {.Interval = TimeSpan.FromMilliseconds(250)}
    ''' <summary>
    ''' Source of the search now running; ZoekAsync replaces it on each call, so an older search can
    ''' tell it has been superseded and drops its rows.
    ''' </summary>
    Private _bezig As CancellationTokenSource
    Private ReadOnly _zoek As New TextBox() With {.Watermark = "Zoek op nummer, klant, referentie, project of gestructureerde mededeling…", .MinHeight = 36, .FontSize = 14}
    ''' <summary>
    ''' The selected index is cast straight to FactuurFilter, so the order of the items below must
    ''' match that enum.
    ''' </summary>
    Private ReadOnly _filter As New ComboBox() With {.MinWidth = 190, .VerticalAlignment = VerticalAlignment.Stretch, .Margin = New Thickness(10, 0, 0, 0)}
    Private ReadOnly _aantal As New TextBlock() With {.Margin = New Thickness(0, 0, 0, 6)}
    Private ReadOnly _grid As New DataGrid() With {.AutoGenerateColumns = False, .SelectionMode = DataGridSelectionMode.Single, .IsReadOnly = True}
    Private _tabs As TabControl
    Private _aanmTab As TabItem
    Private ReadOnly _balk As Lijstfilterbalk

    Public Sub New(diensten As Diensten)
        _diensten = diensten

        Dim nieuweKnop = New Button() With {.Content = "+  Nieuwe factuur", .VerticalAlignment = VerticalAlignment.Top, .Margin = New Thickness(16, 0, 0, 0)}
        nieuweKnop.Classes.AddRange({"Primary", "Nieuw"})
        ' The credit note button copies this visibility, so both create buttons need the same
        ' write permission.
        nieuweKnop.IsVisible = _diensten.Mag(14, Aanmelding.Toegang.Schrijven)
        AddHandler nieuweKnop.Click, Sub(s, e)
                                         ' An empty number opens an empty invoice form; passing Me
                                         ' lets the form return to this screen.
                                         _diensten.GaMetTerug(Function() VerkoopdocumentView.Factuur(_diensten, "", FactuurSoort.Factuur), Me)
                                     End Sub

        Dim nieuweCreditnota = New Button() With {.Content = "+  Creditnota", .VerticalAlignment = VerticalAlignment.Top, .Margin = New Thickness(10, 0, 0, 0)}
        nieuweCreditnota.Classes.Add("Secondary")
        nieuweCreditnota.IsVisible = nieuweKnop.IsVisible
        ToolTip.SetTip(nieuweCreditnota, "Een lege creditnota. Een factuur crediteren doe je in de factuur zelf (knop Crediteren).") 'vertaling: exempt
        AddHandler nieuweCreditnota.Click, Sub(s, e)
                                               _diensten.GaMetTerug(Function() VerkoopdocumentView.Factuur(_diensten, "", FactuurSoort.Creditnota), Me)
                                           End Sub

        Dim vernieuwPeppol = New Button() With {.Content = "Peppol-status vernieuwen", .VerticalAlignment = VerticalAlignment.Top}
        vernieuwPeppol.Classes.Add("Secondary")
        ToolTip.SetTip(vernieuwPeppol, "Vraagt de status op van alle facturen die via Peppol verstuurd zijn en nog niet afgeleverd (zoals TALTENIX bij het openen van de facturen).")
        ' VernieuwPeppolAsync catches its own exceptions and restores the button, so this Async
        ' Sub handler does not let errors escape.
        AddHandler vernieuwPeppol.Click, Async Sub(s, e) Await VernieuwPeppolAsync(vernieuwPeppol)

        Dim bankafschriften = New Button() With {.Content = "Bankafschriften…", .VerticalAlignment = VerticalAlignment.Top, .Margin = New Thickness(0, 0, 10, 0)}
        bankafschriften.Classes.Add("Secondary")
        ToolTip.SetTip(bankafschriften, "CODA-bestanden van de bank inlezen en de ontvangsten als betaling op de facturen boeken.")
        AddHandler bankafschriften.Click, Sub(s, e)
                                              _diensten.Ga(New CodaView(_diensten))
                                          End Sub

        ' The panel sits in the Auto column on the right, and the children appear left to right in
        ' the order they are added here.
        Dim nieuweKnoppen = New StackPanel() With {.Orientation = Orientation.Horizontal, .VerticalAlignment = VerticalAlignment.Top}
        nieuweKnoppen.Children.Add(bankafschriften)
        nieuweKnoppen.Children.Add(vernieuwPeppol)
        nieuweKnoppen.Children.Add(nieuweCreditnota)
        nieuweKnoppen.Children.Add(nieuweKnop)

        Dim koppen = New StackPanel() With {.Spacing = 4}
        koppen.Children.Add(Kaart.CreateTextBlock("Facturen", "PageTitle"))
        Dim ondertitel = Kaart.CreateTextBlock("Wat werd er gefactureerd, en wat staat er nog open? Dubbelklik of Enter opent de factuur.", "PageSubtitle")
        ondertitel.TextWrapping = TextWrapping.Wrap
        koppen.Children.Add(ondertitel)

        Dim kopRij = New Grid() With {.ColumnDefinitions = New ColumnDefinitions("*,Auto"), .Margin = New Thickness(0, 0, 0, 14)}
        kopRij.Children.Add(koppen)
        Grid.SetColumn(nieuweKnoppen, 1)
        kopRij.Children.Add(nieuweKnoppen)

        ' Zoek + filter. De volgorde volgt FactuurFilter: de index gaat zo naar de zoekopdracht
        ' Alle facturen (0), Nog niet betaald (1), Vervallen (2), Betaald (3),
        ' Peppol-facturen die nog niet afgeleverd zijn (4), Peppol-facturen met een fout (5).
        _filter.ItemsSource = {"Alle facturen", "Nog niet betaald", "Vervallen", "Betaald", "Peppol: nog niet afgeleverd", "Peppol: fouten"}
        ' Index 1 is "Nog niet betaald", so the screen opens on unpaid invoices.
        _filter.SelectedIndex = 1
        Dim zoekRij = New Grid() With {.ColumnDefinitions = New ColumnDefinitions("*,Auto,Auto"), .Margin = New Thickness(0, 0, 0, 10)}
        zoekRij.Children.Add(_zoek)
        Grid.SetColumn(_filter, 1)
        zoekRij.Children.Add(_filter)

        ' The choice callback queries with the current search text and status filter, plus the
        ' bar's own filter. Math.Max turns a SelectedIndex of -1 (nothing selected) into 0, which
        ' means all invoices. The lambda reads `_balk` only when it is called, and by then `_balk`
        ' is assigned.
        _balk = New Lijstfilterbalk("Facturen", Filtervelden(), Function() _diensten.Facturen.FilterKeuzesAsync(If(_zoek.Text, ""), CType(Math.Max(0, _filter.SelectedIndex), FactuurFilter), _balk.Filter, CancellationToken.None), True)
        Grid.SetColumn(_balk.Knoppen, 2)
        zoekRij.Children.Add(_balk.Knoppen)
        AddHandler _balk.Gewijzigd, Sub(s, e) Herstart()

        _aantal.Classes.Add("Muted")
        _grid.Columns.Add(Kolom.Tekst("Nummer", "Nummer", 110))
        Dim soort = Kolom.Tekst("Soort", "SoortNaam", 100)
        LijstCelVertaling.Zet(soort, "") 'vertaling: exempt
        _grid.Columns.Add(soort)
        _grid.Columns.Add(Kolom.Tekst("Datum", "Datum", 105, 0, "{0:dd/MM/yyyy}"))
        _grid.Columns.Add(Kolom.Lang("Klant", "Klant", 200))
        _grid.Columns.Add(Kolom.Lang("Referentie", "Referentie", 140))
        _grid.Columns.Add(Kolom.Tekst("Vervaldag", "Vervaldag", 110, 0, "{0:dd/MM/yyyy}"))
        _grid.Columns.Add(Kolom.Badge(VertaalFuncties.Vt("Toestand", "naast status"), Function(f As FactuurKort) f.Toestand, 110))
        _grid.Columns.Add(Kolom.Badge("Peppol", Function(f As FactuurKort) f.Peppol, 110))
        ' Three format sections: positive amounts, negative amounts prefixed with a minus sign,
        ' and zero shown as "€ 0". Digit grouping follows the current culture.
        _grid.Columns.Add(Kolom.Rechts("Incl. btw", "TotaalIncl", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 120))
        _grid.Columns.Add(Kolom.Rechts("Open", "Openstaand", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 110))
        ' Credit notes fetch their PDF as DocumentSoort.Creditnota, and every other row as
        ' Factuur.
        _grid.Columns.Add(PdfKolom.Maak(_diensten, Function(f As FactuurKort) If(f.Soort = FactuurSoort.Creditnota, DocumentSoort.Creditnota, DocumentSoort.Factuur), Function(f As FactuurKort) f.Nummer))

        Dim lijstStapel = New Grid() With {.RowDefinitions = New RowDefinitions("Auto,Auto,Auto,*")}
        lijstStapel.Children.Add(zoekRij)
        Grid.SetRow(_balk.Labels, 1)
        lijstStapel.Children.Add(_balk.Labels)
        Grid.SetRow(_aantal, 2)
        lijstStapel.Children.Add(_aantal)
        Grid.SetRow(_grid, 3)
        lijstStapel.Children.Add(_grid)
        _balk.KoppelAan(_grid)
        _balk.Maximum = Maximum
        ' When the bar needs every matching row instead of the first 200, it runs the same query
        ' with a limit of 100000.
        _balk.AllesOphalen = Async Function() Await _diensten.Facturen.ZoekAsync(If(_zoek.Text, ""), CType(Math.Max(0, _filter.SelectedIndex), FactuurFilter), 100000, CancellationToken.None, _balk.Filter)

        ' Facturen versturen en PDF's maken voor de gekozen rijen.
        Dim acties As ResultFunc(Of List(Of Lijstactie)) = Function() New List(Of Lijstactie) From {FacturenVersturen.Actie(_diensten), New Lijstactie() With {.Tekst = "PDF's maken", .Uitleg = "Van elke gekozen factuur een PDF, samen in één map.", .Doe = Function(v, ks) Lijstacties.PdfsAsync(v, _diensten, ks, Function(k) (CType(If(k.EndsWith("|2"), 2, 1), DocumentSoort), k.Split("|"c)(0)))}}
        ' The open callback splits the same key; a second part of "2" opens a credit note, and a
        ' missing or other part opens an invoice.
        Dim lijst = New EigenWeergave("Facturen", "facturen", CType(_diensten.Facturen, IWeergavebron), Sub(k)
                                                                                                          Dim delen = k.Split("|"c)
                                                                                                          _diensten.GaMetTerug(Function() VerkoopdocumentView.Factuur(_diensten, delen(0), If(delen.Length > 1 AndAlso delen(1) = "2", FactuurSoort.Creditnota, FactuurSoort.Factuur)), Me)
                                                                                                      End Sub, "12m")
        lijst.ExtraActies = Function() acties.Invoke()
        ' MetOverzicht returns the content in Item1 and the tab control in Item2. The overview
        ' loads asynchronously and receives ToonLijst and ToonFilter, so its tiles can jump to a
        ' filtered list.
        Dim opbouw = Overzichtschermen.MetOverzicht(kopRij, lijstStapel, Async Function()
                                                                              Dim overzicht As FactuurOverzicht = Await _diensten.Facturen.OverzichtAsync()
                                                                              Return Overzichtschermen.Facturen(overzicht, _diensten, New Overzichtschermen.ToonLijst(AddressOf ToonLijst), New Overzichtschermen.ToonFilter(AddressOf ToonFilter))
                                                                          End Function, lijst)
        _tabs = opbouw.Item2
        ' Clicking a customer in the reminders panel shows the list on filter 2 (Vervallen),
        ' narrowed to that customer.
        Dim aanmaningen = New AanmaningenPaneel(_diensten, Sub(klant) ToonFilter(2, "Klant", klant, Nothing)) 'vertaling: exempt
        Dim aanmTab = New TabItem() With {.Header = "Aanmaningen", .FontSize = 14, .Content = aanmaningen} 'vertaling: exempt
        _aanmTab = aanmTab
        _tabs.Items.Add(aanmTab)
        ' Bij een schermafdruk meteen de gevraagde tab tonen.
        If Program.Schermafdruk <> "" AndAlso Program.OpenTab > 0 Then Dispatcher.UIThread.Post(Sub() _tabs.SelectedIndex = Program.OpenTab)
        AddHandler _tabs.SelectionChanged, Async Sub(s, e)
                                               ' SelectionChanged is a routed event that also
                                               ' bubbles up from selectors inside the tabs, so the
                                               ' source check keeps those from reloading reminders.
                                               ' The panel reloads every time its tab is chosen.
                                               If e.Source Is _tabs AndAlso _tabs.SelectedItem Is aanmTab Then Await aanmaningen.LaadAsync()
                                           End Sub

        Content = opbouw.Item1

        AddHandler _pauze.Tick, Async Sub(s, e)
                                    ' The timer is stopped before the await, so it does not tick
                                    ' again while the search is still running.
                                    _pauze.Stop()
                                    Await ZoekAsync()
                                End Sub
        AddHandler _zoek.TextChanged, Sub(s, e) Herstart()
        AddHandler _filter.SelectionChanged, Sub(s, e) Herstart()
        EnterOpent.Aan(_grid)
        AddHandler _grid.DoubleTapped, Sub(s, e) Open()
        ' On return from a document, this key is used to find the previously selected row again,
        ' and Herstart refreshes the list.
        Lijstschermen.VernieuwBijTerugkeer(Me, _grid, Function(r) If(TypeOf r Is FactuurKort, DirectCast(r, FactuurKort).Nummer & "|" & CInt(DirectCast(r, FactuurKort).Soort), Nothing), AddressOf Herstart)
        ' Uses the same "number|kind" key and the same two list actions as the custom view above,
        ' so changes to either list of actions must be made in both places.
        Lijstacties.KoppelLijstacties(_grid, _diensten, "Facturen", Function(r) If(TypeOf r Is FactuurKort, $"{DirectCast(r, FactuurKort).Nummer}|{CInt(DirectCast(r, FactuurKort).Soort)}", Nothing), Sub(k) _diensten.GaMetTerug(Function() DirectCast(VerkoopdocumentView.Factuur(_diensten, k.Split("|"c)(0), If(k.EndsWith("|2"), FactuurSoort.Creditnota, FactuurSoort.Factuur)), Control), Me), AddressOf ZoekAsync, Function() New List(Of Lijstactie) From {FacturenVersturen.Actie(_diensten), New Lijstactie() With {.Tekst = "PDF's maken", .Uitleg = "Van elke gekozen factuur een PDF, samen in één map.", .Doe = Function(v, ks) Lijstacties.PdfsAsync(v, _diensten, ks, Function(k) (CType(If(k.EndsWith("|2"), 2, 1), DocumentSoort), k.Split("|"c)(0)))}})
        AddHandler _zoek.KeyDown, Sub(s, e)
                                      ' Pijltje omlaag gaat naar de lijst; Enter opent de factuur.
                                      If (e.Key = Key.Enter OrElse e.Key = Key.Down) AndAlso _grid.ItemsSource IsNot Nothing Then
                                          If _grid.SelectedItem Is Nothing Then _grid.SelectedIndex = 0
                                          If e.Key = Key.Enter Then Open() Else _grid.Focus()
                                      End If
                                  End Sub
        AddHandler AttachedToVisualTree, Sub(s, e) _zoek.Focus()
        ' The first search is posted, so it runs after construction completes rather than inside
        ' it.
        Dispatcher.UIThread.Post(Async Sub() Await ZoekAsync())
    End Sub

    ''' <summary>Toont de tab 'Aanmaningen' (vanuit het filterscherm).</summary>
    Public Sub ToonAanmaningen()
        Standaardtab.Kies(_tabs, _aanmTab)
    End Sub

    Private Shared Function Filtervelden() As List(Of FilterVeld)
        Dim alsFactuur As RowFunc(Of Object, FactuurKort) = Function(r) TryCast(r, FactuurKort)
        Return New List(Of FilterVeld) From {
            New FilterVeld() With {.Naam = "Soort", .Titel = "Soort", .Kolom = "Soort", .InPaneel = True, .Waarden = Function(r) {alsFactuur(r)?.SoortNaam}},
            New FilterVeld() With {.Naam = "Toestand", .Titel = VertaalFuncties.Vt("Toestand", "naast status"), .Kolom = VertaalFuncties.Vt("Toestand", "naast status"), .InPaneel = True, .Waarden = Function(r) {alsFactuur(r)?.Toestand}},
            New FilterVeld() With {.Naam = "Peppol", .Titel = "Peppol", .Kolom = "Peppol", .InPaneel = True, .Waarden = Function(r) {alsFactuur(r)?.Peppol}},
            New FilterVeld() With {.Naam = "Klant", .Titel = "Klant", .Kolom = "Klant", .Waarden = Function(r) {alsFactuur(r)?.Klant}}}
    End Function

    ''' <summary>Toont de tab 'Facturen'.</summary>
    Private Sub ToonLijstTab() Implements ILijstScherm.ToonLijstTab
        ' Index 1 is the list tab; ToonLijst and ToonFilter select the same index.
        _tabs.SelectedIndex = 1
    End Sub

    ''' <summary>Toont de lijst met de gegeven filter en zoekterm.</summary>
    Private Sub ToonLijst(filter As Integer, zoek As String) Implements ILijstScherm.ToonLijst
        ' Changing the filter and the text each fire Herstart through their handlers. The explicit
        ' Herstart still forces a search when both values are unchanged, and the timer merges all
        ' of these into one search.
        _balk.Wis()
        _filter.SelectedIndex = filter
        _zoek.Text = zoek
        _tabs.SelectedIndex = 1
        Herstart()
    End Sub

    ''' <summary>Toont de lijst gefilterd op één waarde van een veld, eventueel vanaf een datum.</summary>
    Private Sub ToonFilter(keuze As Integer, veld As String, waarde As String, vanaf As Date?)
        ' Restricts the bar to a single value of one field, optionally from a date, and clears the
        ' free text so it cannot narrow the result further.
        _balk.ToonEnkel(veld, waarde, vanaf)
        _filter.SelectedIndex = keuze
        _zoek.Text = ""
        _tabs.SelectedIndex = 1
        Herstart()
    End Sub

    Private Sub Herstart()
        ' Stop followed by Start restarts the interval. For example, typing "abc" with less than
        ' 250 ms between keys runs one search 250 ms after the "c".
        _pauze.Stop() : _pauze.Start()
    End Sub

    Private Sub Open()
        ' TryCast yields Nothing when no row is selected, and then nothing opens.
        Dim r = TryCast(_grid.SelectedItem, FactuurKort)
        If r IsNot Nothing Then _diensten.GaMetTerug(Function() DirectCast(VerkoopdocumentView.Factuur(_diensten, r.Nummer, r.Soort), Control), Me)
    End Sub

    Private Async Function ZoekAsync() As Task
        ' The previous search is cancelled, and the new source is stored before the first await,
        ' so any later call can cancel this one.
        ZoekVak.StopVorige(_bezig)
        Dim tok = New CancellationTokenSource() : _bezig = tok
        Try
            Dim tijd = Stopwatch.StartNew()
            Dim rijen = Await _diensten.Facturen.ZoekAsync(If(_zoek.Text, ""), CType(Math.Max(0, _filter.SelectedIndex), FactuurFilter), Maximum, tok.Token, _balk.Filter)
            ' Results that arrive after cancellation are discarded, so only the newest search
            ' fills the grid.
            If tok.IsCancellationRequested Then Return
            _grid.ItemsSource = rijen
            ' Totals cover only the returned rows. For example, open amounts of 100, 50
            ' (Vervallen) and 0 give "3 facturen", then open 150 and overdue 50, followed by the
            ' elapsed milliseconds.
            Dim openstaand = Aggregate f In rijen Into Sum(f.Openstaand)
            Dim vervallen = Aggregate f In rijen Where f.Toestand = "Vervallen" Into Sum(f.Openstaand) 'vertaling: exempt
            ' When the row count equals the cap, the count line says "first 200"; amounts of zero
            ' omit their part of the text.
            _aantal.Text = If(rijen.Count >= Maximum, VertaalFuncties.VtF($"De eerste {Maximum} — verfijn de zoekopdracht"), VertaalFuncties.VtF($"{rijen.Count} facturen")) &
                If(openstaand <> 0, VertaalFuncties.VtF($" · open {Fmt.Prijs(openstaand)}"), "") &
                If(vervallen <> 0, VertaalFuncties.VtF($", waarvan vervallen {Fmt.Prijs(vervallen)}"), "") &
                $" · {tijd.ElapsedMilliseconds} ms"
        Catch geannuleerd As OperationCanceledException
        Catch ex As Exception
            ' Cancellation is silent, and other errors are shown only if this search is still the
            ' current one.
            If Not tok.IsCancellationRequested Then _aantal.Text = VertaalFuncties.Vt("Zoeken mislukt: ") & ex.Message
        End Try
    End Function

    ''' <summary>Vraagt de Peppol-status op van alle facturen die via Peppol verstuurd zijn en nog
    ''' niet afgeleverd, en zoekt daarna opnieuw zodat het resultaat zichtbaar is.</summary>
    Private Async Function VernieuwPeppolAsync(knop As Button) As Task
        ' The button stays disabled until Finally, which prevents a second run from starting while
        ' the first is busy.
        knop.IsEnabled = False
        Dim eerder = knop.Content
        knop.Content = "Peppol nakijken…"
        Try
            ' A non-empty text means the service is not ready; it is shown in the count line, and
            ' Finally still restores the button.
            Dim fout = Await _diensten.Peppol.KlaarAsync(0)
            If fout <> "" Then
                _aantal.Text = fout
                Return
            End If
            ' Item1 is the number of invoices checked, and Item2 is the number of those with an
            ' error.
            Dim resultaat = Await _diensten.Peppol.VernieuwAllesAsync(CancellationToken.None)
            ' ZoekAsync rewrites the count line, so the status message is put in front of the new
            ' text. For example, (5, 1) gives "5 Peppol-facturen nagekeken, 1 met een fout (filter
            ' Peppol: fouten). " followed by the count.
            Await ZoekAsync()
            _aantal.Text = If(resultaat.Item1 = 0, VertaalFuncties.Vt("Geen facturen die op Peppol wachten. "), VertaalFuncties.VtF($"{resultaat.Item1} Peppol-facturen nagekeken") & If(resultaat.Item2 > 0, VertaalFuncties.VtF($", {resultaat.Item2} met een fout (filter Peppol: fouten). "), ". ")) & _aantal.Text
        Catch ex As Exception
            ' On an error the count line holds only the error message, because the search has not
            ' refreshed it.
            _aantal.Text = VertaalFuncties.Vt("Peppol nakijken lukte niet: ") & ex.Message
        Finally
            knop.Content = eerder
            knop.IsEnabled = True
        End Try
    End Function

End Class
