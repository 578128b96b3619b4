' Shows delivery notes in two ways: a searchable, filterable list and an overview tab with summary
' cards, a weekly chart and two small grids. Changes to the search box, the filter combo and the
' filter bar all call Herstart, which restarts a 250 ms timer. When the timer ticks it calls
' ZoekAsync, so a burst of changes leads to a single search. Each search stores its token source
' in _bezig so that a newer search can stop an older one. FacturerenAsync turns the chosen notes,
' or all open ones, into invoices and then reloads the list.
Imports System.Threading
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Markup.Xaml
Imports Avalonia.Threading
Imports PrivoNix.Aanmelding
Imports PrivoNix.Afdrukken
Imports PrivoNix.Documenten
Imports PrivoNix.Lijsten

Public Class LeveringsbonnenView
    Inherits UserControl
    Implements ILijstScherm

    Private Sub ToonLijstTab() Implements ILijstScherm.ToonLijstTab
        FindControl(Of TabControl)("Tabs").SelectedIndex = 1
    End Sub

    ''' <summary>
    ''' Setting the combo and the text already fires their change handlers, which restart the timer.
    ''' The explicit Herstart also restarts it when both values were unchanged. Because Herstart
    ''' only resets the timer, all of these calls still end in one search.
    ''' </summary>
    Private Sub ToonLijst(filter As Integer, zoek As String) Implements ILijstScherm.ToonLijst
        FindControl(Of ComboBox)("CmbFilter").SelectedIndex = filter
        FindControl(Of TextBox)("TxtZoek").Text = zoek
        FindControl(Of TabControl)("Tabs").SelectedIndex = 1
        Herstart()
    End Sub

    ''' <summary>
    ''' Row cap for a normal search, also given to the filter bar. When a search returns this many
    ''' rows, the count line says the list is cut off instead of giving a total.
    ''' </summary>
    Private Const Maximum = 200
    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Debounce timer: every change stops and restarts it, and only a quiet pause of 250 ms lets it
    ''' tick and run ZoekAsync.
    ''' </summary>
    Private ReadOnly _pauze As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(250)}
    ''' <summary>
    ''' Token source of the latest search. It is handed to ZoekVak.StopVorige before a new one
    ''' replaces it.
    ''' </summary>
    Private _bezig As CancellationTokenSource
    Private ReadOnly _balk As Lijstfilterbalk
    ''' <summary>
    ''' Age limit for the "old" card, passed to OverzichtAsync and shown in that card's title.
    ''' </summary>
    Private Const OudNaDagen = 30

    ''' <summary>
    ''' Without services there is no overview tab and no PDF column, both buttons are hidden and no
    ''' initial search or overview load is posted.
    ''' </summary>
    Public Sub New()
        Me.New(Nothing)
    End Sub

    Public Sub New(diensten As Diensten)
        _diensten = diensten
        ' Must run before any FindControl call, since the named controls only exist once the
        ' markup is loaded.
        AvaloniaXamlLoader.Load(Me)

        If _diensten IsNot Nothing Then
            Overzichtschermen.VoegEigenToe(FindControl(Of TabControl)("Tabs"),
                New EigenWeergave("Leveringsbonnen", "leveringsbonnen",
                                  _diensten.Leveringsbonnen,
                                  Sub(nr) _diensten.GaMetTerug(Function() VerkoopdocumentView.Leveringsbon(_diensten, nr), Me), "12m"), -1)
            Standaardtab.Koppel(FindControl(Of TabControl)("Tabs"), "Leveringsbonnen")
        End If

        ' Columns are added in code because the PDF column is added only when services are
        ' present.
        Dim bonnenGrid = FindControl(Of DataGrid)("GridBonnen")
        bonnenGrid.Columns.Add(Kolom.Tekst("Nummer", "Nummer", 110, 0, Nothing))
        bonnenGrid.Columns.Add(Kolom.Tekst("Datum", "Datum", 105, 0, "{0:dd/MM/yyyy}"))
        bonnenGrid.Columns.Add(Kolom.Lang("Klant", "Klant", 200, Nothing, 2, True))
        bonnenGrid.Columns.Add(Kolom.Lang("Referentie", "Referentie", 160, Nothing, 2, True))
        bonnenGrid.Columns.Add(Kolom.Lang("Status", "Status", 110, Nothing, 1, True))
        bonnenGrid.Columns.Add(Kolom.Badge(Of LeveringsbonKort)(Vt("Toestand", "naast status"), Function(b) b.Toestand, 120))
        ' Three-part format: positive, negative (written with a real minus sign before the euro
        ' sign) and zero, so a zero total shows as "€ 0" without decimals.
        bonnenGrid.Columns.Add(Kolom.Rechts("Excl. btw", "Totaal", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 120, False))
        If _diensten IsNot Nothing Then
            bonnenGrid.Columns.Add(PdfKolom.Maak(Of LeveringsbonKort)(_diensten, DocumentSoort.Leveringsbon, Function(b) b.Nummer))
        End If

        ' The lambda reads _balk.Filter when it runs, not when it is built, because _balk is only
        ' assigned once this constructor call returns. It also reads the current search text and
        ' combo choice at call time.
        _balk = New Lijstfilterbalk("Leveringsbonnen", Filtervelden,
                                    Function() _diensten.Leveringsbonnen.FilterKeuzesAsync(
                                        If(FindControl(Of TextBox)("TxtZoek").Text, ""), Filterkeuze(), _balk.Filter, Nothing),
                                    True)
        ' The filter bar's buttons go into column 2 of the search row, and its labels go into row
        ' 1 of the list grid.
        With FindControl(Of Grid)("ZoekRij")
            Grid.SetColumn(_balk.Knoppen, 2)
            .Children.Add(_balk.Knoppen)
        End With
        With FindControl(Of Grid)("Lijst")
            Grid.SetRow(_balk.Labels, 1)
            .Children.Add(_balk.Labels)
        End With
        _balk.KoppelAan(bonnenGrid)
        _balk.Maximum = Maximum
        ' Unlike ZoekAsync, this fetches up to 100000 rows with no cancellation, using the same
        ' text, combo choice and bar filter.
        _balk.AllesOphalen = Async Function() Await _diensten.Leveringsbonnen.ZoekAsync(
                                 FindControl(Of TextBox)("TxtZoek").Text, Filterkeuze(), 100000, CancellationToken.None, _balk.Filter)
        AddHandler _balk.Gewijzigd, Sub() Herstart()

        ' Stopping first makes the timer tick once per pause rather than repeat every 250 ms while
        ' the search runs.
        AddHandler _pauze.Tick, Async Sub()
                                    _pauze.Stop()
                                    Await ZoekAsync()
                                End Sub
        ' Typing "abc" quickly restarts the timer three times, so one search runs 250 ms after the
        ' last key.
        AddHandler FindControl(Of TextBox)("TxtZoek").TextChanged, Sub() Herstart()
        AddHandler FindControl(Of ComboBox)("CmbFilter").SelectionChanged, Sub() Herstart()

        EnterOpent.Aan(bonnenGrid)
        AddHandler bonnenGrid.DoubleTapped, Sub() Open()
        Lijstschermen.VernieuwBijTerugkeer(Me, bonnenGrid, Function(r) TryCast(r, LeveringsbonKort)?.Nummer, AddressOf Herstart)
        ' The "Factureren" action runs FacturerenAsync, which reads the grid's own selection, and
        ' returns an empty string. The PDF action pairs each key with the delivery-note document
        ' type.
        Lijstacties.KoppelLijstacties(bonnenGrid, _diensten, "Leveringsbonnen", Function(r) TryCast(r, LeveringsbonKort)?.Nummer,
            Sub(nr) _diensten.GaMetTerug(Function() VerkoopdocumentView.Leveringsbon(_diensten, nr), Me),
            AddressOf ZoekAsync,
            Function() New List(Of Lijstactie) From {
                New Lijstactie With {.Tekst = "Factureren",
                    .Uitleg = "De gekozen bonnen factureren: per klant één factuur.",
                    .Doe = Async Function(v, ks)
                               Await FacturerenAsync()
                               Return ""
                           End Function},
                New Lijstactie With {.Tekst = "PDF's maken",
                    .Uitleg = "Van elke gekozen lijn een PDF, samen in één map.",
                    .Doe = Function(v, ks) Lijstacties.PdfsAsync(v, _diensten, ks, Function(k) (DocumentSoort.Leveringsbon, k))}})

        ' Enter opens the selected row, or the first row if none is selected, but only once a
        ' search has filled the grid. Down selects the first row if needed and moves focus to the
        ' grid, so the keyboard can take over from the search box.
        AddHandler FindControl(Of TextBox)("TxtZoek").KeyDown, Sub(s, e)
                                                                   If e.Key = Key.Enter AndAlso bonnenGrid.ItemsSource IsNot Nothing Then
                                                                       If bonnenGrid.SelectedItem Is Nothing Then bonnenGrid.SelectedIndex = 0
                                                                       Open()
                                                                   ElseIf e.Key = Key.Down Then
                                                                       If bonnenGrid.SelectedItem Is Nothing Then bonnenGrid.SelectedIndex = 0
                                                                       bonnenGrid.Focus()
                                                                   End If
                                                               End Sub

        ' Posted at Input priority so the focus call runs after attaching has finished rather than
        ' inside it.
        AddHandler AttachedToVisualTree, Sub()
                                             Dispatcher.UIThread.Post(Sub() FindControl(Of TextBox)("TxtZoek").Focus(), DispatcherPriority.Input)
                                         End Sub

        With FindControl(Of Button)("BtnFactureren")
            ' Both buttons need services and a write permission check. Each checks its own number.
            .IsVisible = _diensten IsNot Nothing AndAlso _diensten.Mag(14, Toegang.Schrijven)
            AddHandler .Click, Async Sub() Await FacturerenAsync()
        End With
        With FindControl(Of Button)("BtnNieuw")
            .IsVisible = _diensten IsNot Nothing AndAlso _diensten.Mag(34, Toegang.Schrijven)
            AddHandler .Click, Sub() _diensten.GaMetTerug(Function() VerkoopdocumentView.Leveringsbon(_diensten, ""), Me)
        End With
        ' Posted to the UI thread so the first search and the overview load start after the
        ' constructor has returned.
        If _diensten IsNot Nothing Then
            Dispatcher.UIThread.Post(Async Sub() Await ZoekAsync())
            Dispatcher.UIThread.Post(Async Sub() Await LaadOverzichtAsync())
        End If
    End Sub

    ''' <summary>
    ''' Limits the bar to one customer, then sets the combo and clears the text. Those changes fire
    ''' the handlers that restart the search, and the last step switches to tab index 1, the list
    ''' tab that ToonLijst and ToonLijstTab also select.
    ''' </summary>
    Private Sub ToonBonnenVan(klant As String)
        _balk.ToonEnkel("Klant", klant, Nothing)
        FindControl(Of ComboBox)("CmbFilter").SelectedIndex = 1
        FindControl(Of TextBox)("TxtZoek").Text = ""
        FindControl(Of TabControl)("Tabs").SelectedIndex = 1
    End Sub

    ''' <summary>
    ''' Builds a title and a wrapped, muted explanation stacked with 2 px spacing. Kaartje puts it
    ''' above the content.
    ''' </summary>
    Private Shared Function Kop(titel As String, uitleg As String) As Control
        Dim paneel As New StackPanel With {.Spacing = 2}
        Dim t = New TextBlock With {.Text = titel}
        t.Classes.Add("SectionTitle")
        Dim u = New TextBlock With {.Text = uitleg, .TextWrapping = Avalonia.Media.TextWrapping.Wrap}
        u.Classes.Add("Muted")
        paneel.Children.Add(t)
        paneel.Children.Add(u)
        Return paneel
    End Function

    Private Shared Function Kaartje(titel As String, uitleg As String, inhoud As Control) As Border
        Dim b = New Border
        b.Classes.Add("Card")
        Dim paneel = New StackPanel With {.Spacing = 10}
        paneel.Children.Add(Kop(titel, uitleg))
        paneel.Children.Add(inhoud)
        b.Child = paneel
        Return b
    End Function

    ''' <summary>
    ''' The panel is cleared only after the summary has arrived, so the old content stays visible
    ''' while loading. If anything fails, the catch replaces it with the error text.
    ''' </summary>
    Private Async Function LaadOverzichtAsync() As Task
        Dim paneel = FindControl(Of StackPanel)("Overzicht")
        Try
            Dim z = Await _diensten.Leveringsbonnen.OverzichtAsync(OudNaDagen)
            paneel.Children.Clear()

            Dim kaarten = New UniformGrid With {.Columns = 4, .Margin = New Thickness(0, 0, -12, 0)}
            kaarten.Children.Add(Kaart.KpiCard(
                "Nog te factureren", Fmt.Euro(z.OpenWaarde),
                VtF($"{z.OpenAantal} bonnen, excl. btw"),
                "Geleverd maar nog niet doorgeboekt naar een factuur (en niet geannuleerd). Bij elke testklant wordt in de praktijk elke bon gefactureerd, ook kassatickets.",
                "#5F6773", "#E3A21A"))
            kaarten.Children.Add(Kaart.KpiCard(
                VtF($"Ouder dan {OudNaDagen} dagen"), Fmt.Euro(z.OudWaarde),
                VtF($"{z.OudAantal} bonnen"),
                "Bonnen die al meer dan een maand wachten op een factuur: vergeten, of wacht de klant op iets?",
                If(z.OudAantal > 0, "#C53030", "#5F6773"), "#D64545"))
            kaarten.Children.Add(Kaart.KpiCard(
                "Oudste open bon",
                If(z.OudsteOpen Is Nothing, "—",
                   VtF($"{(Date.Today - z.OudsteOpen.Value).Days} dagen")),
                If(z.OudsteOpen Is Nothing, Vt("alles is gefactureerd"), VtF($"van {z.OudsteOpen:dd/MM/yyyy}")) &
                    If(z.VreemdeDatumAantal > 0, VtF($" · {z.VreemdeDatumAantal} bon(nen) met een datum van meer dan 3 jaar geleden (tikfout?)"), ""),
                "De oudste bon die nog niet gefactureerd of geannuleerd is.",
                "#5F6773", "#B8C0CA"))
            ' Left empty when last month is 0 to avoid dividing by zero. For example, 1200 this
            ' month against 1000 gives "▲" and about 20 percent, and 800 against 1000 gives "▼"
            ' and 20 percent.
            Dim mnd = If(z.VorigeMaandWaarde = 0, "",
                        VtF($"{If(z.DezeMaandWaarde >= z.VorigeMaandWaarde, "▲", "▼")} {Math.Abs(z.DezeMaandWaarde - z.VorigeMaandWaarde) / z.VorigeMaandWaarde:P0} t.o.v. vorige maand"))
            kaarten.Children.Add(Kaart.KpiCard(
                "Geleverd deze maand", Fmt.Euro(z.DezeMaandWaarde),
                VtF($"{z.DezeMaandAantal} bonnen") & If(mnd <> "", " · " & mnd, ""),
                "Waarde van de bonnen van deze maand (excl. btw, zonder geannuleerde), vergeleken met dezelfde dagen van vorige maand.",
                "#5F6773", "#0A72C2"))
            paneel.Children.Add(kaarten)

            ' De leveringen van de laatste 12 weken, per maandag:
            ' oranje op wat nog op een factuur wacht.
            Dim start = Date.Today.AddDays(-((CInt(Date.Today.DayOfWeek) + 6) Mod 7)).AddDays(-77)
            ' The start date above is the Monday 11 weeks before this week's Monday. (DayOfWeek +
            ' 6) Mod 7 counts days since Monday: Sunday 0 gives 6 and Wednesday 3 gives 2.
            ' Subtracting 77 more days lets the 12 loop steps end at the current week.
            Dim labels As New List(Of String)
            Dim gefactureerd As New List(Of Double)
            Dim nogTeFactureren As New List(Of Double)
            For i = 0 To 11
                Dim maandag = start.AddDays(7 * i)
                ' A week matches only when its Maandag equals this date exactly. A week without
                ' data yields 0 in both series, so the chart always has 12 bars.
                Dim w = z.Weken.FirstOrDefault(Function(x) x.Maandag = maandag)
                labels.Add(maandag.ToString("dd/MM"))
                gefactureerd.Add(If(w?.Gefactureerd, 0))
                nogTeFactureren.Add(If(w?.Open, 0))
            Next
            paneel.Children.Add(Kaartje("Geleverd per week (excl. btw)",
                "De laatste 12 weken, per maandag. Oranje = nog niet gefactureerd.",
                Staafgrafiek.Maak(labels,
                                 {("Gefactureerd", "#81C019", CType(gefactureerd, IList(Of Double))),
                                  ("Nog te factureren", "#E3A21A", CType(nogTeFactureren, IList(Of Double)))},
                                 AddressOf Fmt.EuroKort, 170, Nothing, False, Nothing)))

            Dim onderpaneel As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,16,*")}
            ' Read-only, single-selection grid of customers. A double tap or Enter on a row
            ' switches to the list filtered on that customer through ToonBonnenVan.
            Dim klanten = New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True, .SelectionMode = DataGridSelectionMode.Single, .MaxHeight = 420}
            klanten.Columns.Add(Kolom.Lang("Klant", "Klant", 160, Nothing, 2, True))
            klanten.Columns.Add(Kolom.Rechts("Bonnen", "Aantal", "{0:N0}", 80, False))
            klanten.Columns.Add(Kolom.Rechts("Waarde", "Waarde", "{0:€ #,##0;−€ #,##0;€ 0}", 125, False))
            klanten.Columns.Add(Kolom.Lang("Oudste", "Oudste", 105, "{0:dd/MM/yyyy}", 0.01, False))
            klanten.ItemsSource = z.Klanten
            EnterOpent.Aan(klanten)
            AddHandler klanten.DoubleTapped, Sub(s, e)
                                                 Dim li = TryCast(klanten.SelectedItem, OpenKlant)
                                                 If li IsNot Nothing Then ToonBonnenVan(li.Klant)
                                             End Sub
            onderpaneel.Children.Add(Kaartje("Wie wacht op een factuur?",
                "De 10 klanten met de meeste waarde nog te factureren. Dubbelklik toont hun bonnen.", klanten))
            ' Grid of the oldest unbilled notes. A double tap opens the note with a way back to
            ' this view.
            Dim oudste = New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True, .SelectionMode = DataGridSelectionMode.Single, .MaxHeight = 420}
            oudste.Columns.Add(Kolom.Tekst("Nummer", "Nummer", 105, 0, Nothing))
            oudste.Columns.Add(Kolom.Lang("Datum", "Datum", 105, "{0:dd/MM/yyyy}", 0.01, False))
            oudste.Columns.Add(Kolom.Lang("Klant", "Klant", 140, Nothing, 2, True))
            oudste.Columns.Add(Kolom.Rechts("Waarde", "Totaal", "{0:€ #,##0;−€ #,##0;€ 0}", 100, False))
            oudste.Columns.Add(PdfKolom.Maak(Of LeveringsbonKort)(_diensten, DocumentSoort.Leveringsbon, Function(b) b.Nummer))
            oudste.ItemsSource = z.Oudste
            EnterOpent.Aan(oudste)
            AddHandler oudste.DoubleTapped, Sub(s, e)
                                                Dim li = TryCast(oudste.SelectedItem, LeveringsbonKort)
                                                If li IsNot Nothing Then _diensten.GaMetTerug(Function() VerkoopdocumentView.Leveringsbon(_diensten, li.Nummer), Me)
                                            End Sub
            Dim rechts = Kaartje("Oudste bonnen zonder factuur", "Dubbelklik opent de bon.", oudste)
            Grid.SetColumn(rechts, 2)
            onderpaneel.Children.Add(rechts)
            paneel.Children.Add(onderpaneel)
        Catch ex As Exception
            ' The panel may already hold part of the overview when an error occurs, so it is
            ' cleared before the message is shown.
            paneel.Children.Clear()
            paneel.Children.Add(New TextBlock With {.Text = Vt("Overzicht laden lukte niet: ") & ex.Message, .TextWrapping = Avalonia.Media.TextWrapping.Wrap})
        End Try
    End Function

    ''' <summary>
    ''' De gekozen bonnen factureren: per klant één factuur, zoals doorboeken in TALTENIX.
    ''' Wordt geen rij gekozen, dan alle afgewerkte bonnen die nog niet gefactureerd zijn.
    ''' </summary>
    Private Async Function FacturerenAsync() As Task
        ' OfType keeps only delivery-note rows from the untyped SelectedItems collection.
        Dim gekozen = CType(FindControl(Of DataGrid)("GridBonnen").SelectedItems, IEnumerable).
            OfType(Of LeveringsbonKort)().ToList()
        Dim alleOpen = gekozen.Count = 0
        If alleOpen Then
            ' The error is kept in a string and shown after the Try block, because Visual Basic
            ' does not allow Await inside a Catch block.
            Dim ophaalfout = ""
            Try
                ' With nothing selected, this takes every note in the "to invoice" filter that
                ' matches the current search text and filter bar, up to 100000 rows.
                gekozen = Await _diensten.Leveringsbonnen.ZoekAsync(
                        If(FindControl(Of TextBox)("TxtZoek").Text, ""), BonFilter.TeFactureren, 100000, CancellationToken.None, _balk.Filter)
            Catch ex As Exception
                ophaalfout = ex.Message
            End Try
            If ophaalfout <> "" Then
                Await Dialoog.VraagAsync(Me, "Factureren lukte niet", ophaalfout, "Sluiten")
                Exit Function
            End If
            If gekozen.Count = 0 Then
                Await Dialoog.VraagAsync(Me, "Niets te factureren", "Er zijn geen afgewerkte bonnen die nog gefactureerd moeten worden. Kies anders zelf bonnen in de lijst (Ctrl+klik of Shift+klik).", "Sluiten")
                Exit Function
            End If
        End If
        ' Notes that are already posted or cancelled are dropped here. The confirmation text later
        ' reports how many were skipped.
        Dim teFactureren = gekozen.Where(Function(b) Not b.IsDoorgeboekt AndAlso Not b.IsGeannuleerd).ToList()
        If teFactureren.Count = 0 Then
            Await Dialoog.VraagAsync(Me, "Niets te factureren", If(gekozen.Count = 0, "Kies eerst een of meer bonnen in de lijst (Ctrl+klik of Shift+klik voor meerdere).", "De gekozen bonnen zijn al gefactureerd of geannuleerd."), "Sluiten")
            Exit Function
        End If
        ' Distinct customers among the remaining notes, shown as the invoice count. For example, 5
        ' notes for 2 customers gives "2 factu(u)r(en)".
        Dim aantalKlanten = teFactureren.Select(Function(b) b.Klant).Distinct().Count()
        Dim keus = Await Dialoog.VraagAsync(Me,
                                            VtF($"{teFactureren.Count} bon(nen) factureren?"),
                                            If(alleOpen, "Je koos geen bonnen: dit zijn alle afgewerkte bonnen die nog niet gefactureerd zijn. Wil je er maar enkele, kies ze dan eerst in de lijst. ", "") &
                                            VtF($"Per klant komt er één factuur: {aantalKlanten} factu(u)r(en). De bonnen worden als gefactureerd gemarkeerd, ook in TALTENIX.") &
                                            If(teFactureren.Count < gekozen.Count, VtF($" {gekozen.Count - teFactureren.Count} gekozen bon(nen) zijn al gefactureerd of geannuleerd en worden overgeslagen."), ""),
                                            "Annuleren", "Factureren")
        ' Answer 1 is the second button, "Factureren". Cancelling or closing the dialog stops
        ' here.
        If keus <> 1 Then Exit Function
        Dim bedrijf = Await Facturatie.KiesBedrijfAsync(Me, _diensten)
        ' A negative value means no company was chosen.
        If bedrijf < 0 Then Exit Function
        ' Filled in the Catch block and shown afterwards for the same Await reason as ophaalfout.
        Dim melding As String = ""
        Try
            Dim resultaat = Await _diensten.Facturen.DoorboekenAsync(teFactureren.Select(Function(b) b.Nummer), bedrijf, "")
            ' The list is reloaded before the VAT check so the grid already shows the notes as
            ' invoiced.
            Await ZoekAsync()
            Await BtwNazicht.NaDoorboekenAsync(Me, _diensten, resultaat.Facturen)
            ' Lists the number (Item1) of each invoice made, followed by each skipped note as its
            ' first item with its reason (Item2) in brackets.
            Dim tekst = If(resultaat.Facturen.Count <> 0,
                Vt("Gemaakt: ") & String.Join(", ", resultaat.Facturen.Select(Function(f) f.Item1)) & ".",
                Vt("Er werd geen factuur gemaakt.")) &
                If(resultaat.Overgeslagen.Count > 0, Vt(" Niet gefactureerd: ") & String.Join(", ", resultaat.Overgeslagen.Select(Function(o) $"{o.Item1} ({o.Item2})")) & ".", "")
            ' Only with exactly one invoice is there an offer to open it. That opens with Ga
            ' rather than GaMetTerug, passing both parts of the first result.
            If resultaat.Facturen.Count = 1 Then
                Dim wil = Await Dialoog.VraagAsync(Me, "Gefactureerd", tekst, "Sluiten", "Factuur openen")
                If wil = 1 Then _diensten.Ga(VerkoopdocumentView.Factuur(_diensten, resultaat.Facturen(0).Item1, resultaat.Facturen(0).Item2))
            Else
                Await Dialoog.VraagAsync(Me, "Gefactureerd", tekst, "Sluiten")
            End If
        Catch ex As Exception
            melding = ex.Message
        End Try
        If melding <> "" Then Await Dialoog.VraagAsync(Me, "Factureren lukte niet", melding, "Sluiten")
    End Function


    ''' <summary>
    ''' Three filter fields: state and status appear in the panel, customer does not. Each returns a
    ''' one-element array, holding Nothing when the row is not a delivery note.
    ''' </summary>
    Private Shared Function Filtervelden() As List(Of FilterVeld)
        Dim alsBon As Func(Of Object, LeveringsbonKort) = Function(r) TryCast(r, LeveringsbonKort)
        Return New List(Of FilterVeld) From {
            New FilterVeld With {.Naam = "Toestand", .Titel = Vt("Toestand", "naast status"), .Kolom = Vt("Toestand", "naast status"), .InPaneel = True, .Waarden = Function(r) {alsBon(r)?.Toestand}},
            New FilterVeld With {.Naam = "Status", .Titel = "Status", .Kolom = "Status", .InPaneel = True, .Waarden = Function(r) {alsBon(r)?.Status}},
            New FilterVeld With {.Naam = "Klant", .Titel = "Klant", .Kolom = "Klant", .Waarden = Function(r) {alsBon(r)?.Klant}}}
    End Function

    ''' <summary>
    ''' A SelectedIndex of -1 (no choice) becomes 0. The index is cast straight to BonFilter, so the
    ''' combo's item order must follow the enum values.
    ''' </summary>
    Private Function Filterkeuze() As BonFilter
        Return CType(Math.Max(0, FindControl(Of ComboBox)("CmbFilter").SelectedIndex), BonFilter)
    End Function

    ''' <summary>
    ''' Stop then Start resets the interval, so the tick always comes 250 ms after the latest call.
    ''' </summary>
    Private Sub Herstart()
        _pauze.Stop()
        _pauze.Start()
    End Sub

    Private Sub Open()
        Dim li = TryCast(FindControl(Of DataGrid)("GridBonnen").SelectedItem, LeveringsbonKort)
        If li IsNot Nothing Then _diensten.GaMetTerug(Function() VerkoopdocumentView.Leveringsbon(_diensten, li.Nummer), Me)
    End Sub

    ''' <summary>
    ''' Each call stops the previous search and makes its own token source. Results and errors are
    ''' applied only while that token is not cancelled, so a slow older search cannot overwrite a
    ''' newer one.
    ''' </summary>
    Private Async Function ZoekAsync() As Task
        ZoekVak.StopVorige(_bezig)
        Dim cts As New CancellationTokenSource
        _bezig = cts
        Dim aantalRegel = FindControl(Of TextBlock)("TxtAantal")
        Try
            Dim z = Stopwatch.StartNew()
            Dim lijst = Await _diensten.Leveringsbonnen.ZoekAsync(
                FindControl(Of TextBox)("TxtZoek").Text, Filterkeuze(), Maximum, cts.Token, _balk.Filter)
            If Not cts.IsCancellationRequested Then
                FindControl(Of DataGrid)("GridBonnen").ItemsSource = lijst
                ' A full page of 200 rows is reported as "the newest 200", since more may match.
                ' Otherwise the real count is shown, followed by the elapsed milliseconds.
                aantalRegel.Text = If(lijst.Count >= Maximum, VtF($"De nieuwste {Maximum} — verfijn de zoekopdracht"), VtF($"{lijst.Count} bonnen")) &
                    $" · {z.ElapsedMilliseconds} ms"
            End If
        Catch ex As OperationCanceledException
        Catch ex As Exception
            ' Cancellation is caught silently above. Other errors replace the count line unless
            ' this search has already been superseded.
            If Not cts.IsCancellationRequested Then aantalRegel.Text = Vt("Zoeken mislukt: ") & ex.Message
        End Try
    End Function

End Class
