' Shows HubSpot deals for all customers in a read-only grid, with a filter strip (search, state,
' pipeline, owner) and five KPI tiles above it. The constructor builds the layout once and posts
' LaadAsync to the UI thread. LaadAsync fetches the deals and the user's owner id at the same
' time, rebuilds the owner and pipeline choices, swaps the loading card for the list, then runs
' Filter and completes Geladen. Filter narrows _alle by pipeline and owner into a base set that
' the tiles count over, then by state and search text for the grid. _bezig keeps Filter quiet
' while LaadAsync repopulates the combo boxes, and the user's owner-id lookup is cached in shared
' fields across instances.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Gebruikers
Imports PrivoNix.Relaties

''' <summary>Alle open (HubSpot) deals over alle klanten.</summary>
Public Class OpenDealsView
    Inherits UserControl
    Implements ILaadbaar

    ''' <summary>
    ''' These texts are the items of the state combo box and also the keys Filter's Select Case and
    ''' Tegel compare against, so a text change has to stay the same in every place. The public ones
    ''' can also be passed to the constructor as the initial state.
    ''' </summary>
    Public Const Open As String = "Open"
    Public Const OpTeVolgen As String = "Op te volgen"
    Public Const Vergeten As String = "Vergeten (sluitdatum > 30 dagen voorbij)"
    Private Const Gewonnen As String = "Gewonnen dit jaar"
    Private Const Verloren As String = "Verloren dit jaar"
    Private Const Alles As String = "Alles"

    ''' <summary>
    ''' Special owner entries that Filter checks before comparing the choice to a deal's owner name.
    ''' </summary>
    Private Const Iedereen As String = "Iedereen"
    Private Const MijnDeals As String = "Mijn deals"
    Private Const NietToegewezen As String = "Niet toegewezen"

    Private Const AllePipelines As String = "Alle pipelines"

    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Completed by LaadAsync's Finally; later reloads call TrySetResult again, which leaves the
    ''' already completed task as it is.
    ''' </summary>
    Private ReadOnly _klaar As New TaskCompletionSource(Of Boolean)()

    Private ReadOnly _zoek As New TextBox With {.Watermark = "Zoek op deal, klant, fase of eigenaar…", .MinHeight = 36, .FontSize = 14}
    Private ReadOnly _toestand As New ComboBox With {.MinWidth = 180, .Margin = New Thickness(10, 0, 0, 0), .VerticalAlignment = VerticalAlignment.Center,
                                                     .ItemsSource = New List(Of String) From {Open, OpTeVolgen, Vergeten, Gewonnen, Verloren, Alles}}
    Private ReadOnly _eigenaar As New ComboBox With {.MinWidth = 180, .Margin = New Thickness(10, 0, 0, 0), .VerticalAlignment = VerticalAlignment.Center}
    Private ReadOnly _pipeline As New ComboBox With {.MinWidth = 180, .Margin = New Thickness(10, 0, 0, 0), .VerticalAlignment = VerticalAlignment.Center}
    ''' <summary>
    ''' Five columns, one for each tile that Tegels adds.
    ''' </summary>
    Private ReadOnly _kpis As New UniformGrid With {.Columns = 5, .Margin = New Thickness(0, 0, -12, 10)}
    Private ReadOnly _aantal As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _grid As New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True, .SelectionMode = DataGridSelectionMode.Single, .CanUserSortColumns = True}
    ''' <summary>
    ''' Kept in a field so LaadAsync can hide this column along with the pipeline picker when there
    ''' is at most one pipeline.
    ''' </summary>
    Private ReadOnly _pipelineKolom As DataGridTextColumn = Kolom.Tekst("Pipeline", "Pipeline", 130, 0, Nothing)
    Private ReadOnly _inhoud As New ContentControl

    ''' <summary>
    ''' Built once in the constructor and shown through _inhoud only after a load that returned
    ''' deals.
    ''' </summary>
    Private ReadOnly _lijst As Grid

    ''' <summary>
    ''' Replaced by each successful load. _mijnId stays empty while the user's owner is unknown, and
    ''' _bezig is true for the whole of LaadAsync.
    ''' </summary>
    Private _alle As New List(Of HubspotDeal)
    Private _melding As String = ""
    Private _mijnId As String = ""
    Private _bezig As Boolean

    ''' <summary>Het HubSpot-eigenaar-id van de gebruiker; eenmaal opgezocht en bewaard zolang het lukt.</summary>
    Public Shared Function MijnEigenaarAsync(d As Diensten) As Task(Of String)
        ' Without a HubSpot service or a signed-in user this returns an empty id at once and
        ' caches nothing.
        If d?.Hubspot Is Nothing OrElse d.Gebruiker Is Nothing Then
            Return Task.FromResult("")
        End If

        ' Starts a new lookup when there is none yet, when it was made for another Diensten
        ' instance, when it failed, or when it finished with an empty id. A lookup that is still
        ' running is shared, so two views opened together make one request, and a result of "" is
        ' retried on the next call.
        If _mijn Is Nothing OrElse _mijnVoor IsNot d OrElse _mijn.IsFaulted OrElse (_mijn.IsCompleted AndAlso _mijn.Result = "") Then
            _mijnVoor = d
            _mijn = ZoekMijnEigenaarAsync(d)
        End If
        Return _mijn
    End Function

    ''' <summary>
    ''' Shared by all instances and keyed on the Diensten reference, not its contents.
    ''' </summary>
    Private Shared _mijnVoor As Diensten
    Private Shared _mijn As Task(Of String)

    ''' <summary>
    ''' alleenMijn makes "Mijn deals" the only owner choice until the first load replaces the list.
    ''' toestand picks the initial state, and Nothing falls back to Open.
    ''' </summary>
    Sub New(ByVal diensten As Diensten, Optional ByVal alleenMijn As Boolean = False, Optional ByVal toestand As String = Open)

        _diensten = diensten

        Dim koptekst As New StackPanel With {.Spacing = 4}
        koptekst.Children.Add(Kaart.CreateTextBlock("Open deals", "PageTitle"))
        Dim onderschrift = Kaart.CreateTextBlock("De verkoopkansen in HubSpot van alle klanten. Op te volgen = sluitdatum binnen 14 dagen of hoogstens 30 dagen voorbij. Dubbelklik opent de klant op zijn deals; rechtsklik opent de deal in HubSpot.", "PageSubtitle")
        onderschrift.TextWrapping = TextWrapping.Wrap
        koptekst.Children.Add(onderschrift)

        Dim vernieuw As New Button With {.Content = "Vernieuwen", .VerticalAlignment = VerticalAlignment.Top}
        vernieuw.Classes.Add("Secondary")
        AddHandler vernieuw.Click, Sub() Herlaad()

        Dim kop As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto"), .Margin = New Thickness(0, 0, 0, 12)}
        kop.Children.Add(koptekst)
        Grid.SetColumn(vernieuw, 1)
        kop.Children.Add(vernieuw)

        With _grid.Columns
            ' The badge shows d.Toestand.
            .Add(Kolom.Badge(Of HubspotDeal)("", Function(d) d.Toestand, 120))
            .Add(Kolom.Lang("Deal", "Naam", 220, Nothing, 3, True))
            .Add(Kolom.Lang("Klant", "Klant", 170, Nothing, 2, False))
            ' Three format sections cover positive, negative (with a minus sign) and zero amounts,
            ' rounded to whole euros; the group separator follows the current culture.
            .Add(Kolom.Rechts("Bedrag", "Bedrag", "{0:€ #,##0;−€ #,##0;€ 0}", 110, False))
            .Add(Kolom.Lang("Fase", "Fase", 150, Nothing, 2, False))
            .Add(Kolom.Rechts("Kans", "Kans", "{0:0} %", 70, False))
            .Add(Kolom.Tekst("Sluitdatum", "Sluitdatum", 105, 0, "{0:dd/MM/yyyy}"))
            .Add(Kolom.Lang("Eigenaar", "Eigenaar", 130, Nothing, 1, False))
            .Add(_pipelineKolom)
            .Add(Kolom.Tekst("Gewijzigd", "Gewijzigd", 105, 0, "{0:dd/MM/yyyy}"))
        End With
        ' Rows are reused as the grid scrolls, so the tip is set again every time a row is loaded.
        AddHandler _grid.LoadingRow, Sub(o, e)
                                         Dim d = TryCast(e.Row.DataContext, HubspotDeal)
                                         If d Is Nothing Then Exit Sub
                                         ' de context van de deal in een tooltip
                                         Dim tip = String.Join(vbLf, {d.Omschrijving, If(d.VolgendeStap <> "", Vt("Volgende stap: ") & d.VolgendeStap, ""), If(d.RedenVerloren <> "", Vt("Verloren: ") & d.RedenVerloren, "")}.Where(Function(x) x <> ""))
                                         ' Nothing clears a tip left from the deal a reused row
                                         ' showed before.
                                         ToolTip.SetTip(e.Row, If(tip = "", Nothing, tip))
                                     End Sub

        EnterOpent.Aan(_grid)
        ' Acts on whichever row is selected; OpenKlant does nothing when none is.
        AddHandler _grid.DoubleTapped, Sub() OpenKlant()

        Dim rechtsklik As New ContextMenu
        Dim mOpKlant As New MenuItem With {.Header = "Klant openen (deals)"}
        AddHandler mOpKlant.Click, Sub() OpenKlant()
        Dim mInHubspot As New MenuItem With {.Header = "Deal openen in HubSpot ↗"}
        AddHandler mInHubspot.Click, Sub()
                                         Dim d = TryCast(_grid.SelectedItem, HubspotDeal)
                                         If d IsNot Nothing AndAlso d.Url <> "" Then ContactLinks.Open(d.Url)
                                     End Sub
        rechtsklik.Items.Add(mOpKlant)
        rechtsklik.Items.Add(mInHubspot)
        ' Each time the menu opens, the items are enabled from the current selection. A customer
        ' can only be opened when the deal is linked to one (KlantRelatieId > 0).
        AddHandler rechtsklik.Opening, Sub()
                                           Dim d = TryCast(_grid.SelectedItem, HubspotDeal)
                                           mOpKlant.IsEnabled = d IsNot Nothing AndAlso d.KlantRelatieId > 0
                                           mInHubspot.IsEnabled = d IsNot Nothing AndAlso d.Url <> ""
                                       End Sub
        _grid.ContextMenu = rechtsklik

        ' één filterstrook: zoek, toestand, pipeline en eigenaar
        Dim filters As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto,Auto,Auto"), .Margin = New Thickness(0, 0, 0, 8)}
        filters.Children.Add(_zoek)
        Grid.SetColumn(_toestand, 1)
        filters.Children.Add(_toestand)
        Grid.SetColumn(_pipeline, 2)
        filters.Children.Add(_pipeline)
        Grid.SetColumn(_eigenaar, 3)
        filters.Children.Add(_eigenaar)

        _aantal.Margin = New Thickness(0, 0, 0, 6)
        _aantal.TextWrapping = TextWrapping.Wrap

        ' de tegels, de filterstrook en de telling boven het grid
        _lijst = New Grid With {.RowDefinitions = New RowDefinitions("Auto,Auto,Auto,*")}
        _lijst.Children.Add(_kpis)
        Grid.SetRow(filters, 1)
        _lijst.Children.Add(filters)
        Grid.SetRow(_aantal, 2)
        _lijst.Children.Add(_aantal)
        Grid.SetRow(_grid, 3)
        _lijst.Children.Add(_grid)

        ' tot de deals binnen zijn
        _inhoud.Content = Kaart.Laden("Deals ophalen bij HubSpot…")

        Dim pagina As New Grid With {.RowDefinitions = New RowDefinitions("Auto,*")}
        pagina.Children.Add(kop)
        Grid.SetRow(_inhoud, 1)
        pagina.Children.Add(_inhoud)
        Content = pagina

        ' The selections are set before the handlers below are attached, so Filter does not run on
        ' the still empty data during construction.
        _toestand.SelectedItem = If(toestand, Open)
        _eigenaar.ItemsSource = New List(Of String) From {If(alleenMijn, MijnDeals, Iedereen)}
        _eigenaar.SelectedIndex = 0
        AddHandler _zoek.TextChanged, Sub(s, e) Filter()
        AddHandler _toestand.SelectionChanged, Sub(s, e) Filter()
        AddHandler _eigenaar.SelectionChanged, Sub(s, e) Filter()
        AddHandler _pipeline.SelectionChanged, Sub(s, e) Filter()

        ' Posting lets the constructor return first; LaadAsync catches its own exceptions, so the
        ' Async Sub does not throw.
        Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

    ''' <summary>
    ''' Completes after the first load ends, whether it worked or failed.
    ''' </summary>
    Public ReadOnly Property Geladen As Task Implements ILaadbaar.Geladen
        Get
            Return _klaar.Task
        End Get
    End Property

    ''' <summary>Toont de deals die aan de filters voldoen; de tegels tellen binnen de gekozen
    ''' pipeline en eigenaar.</summary>
    Private Sub Filter()
        ' LaadAsync resets ItemsSource and SelectedItem on the combo boxes, which raises
        ' SelectionChanged. Its Finally runs Filter once it is done.
        If _bezig Then Exit Sub

        Dim zoekwoord As String = If(_zoek.Text, "").Trim
        Dim wie As String = If(TryCast(_eigenaar.SelectedItem, String), Iedereen)
        Dim pipeline As String = If(TryCast(_pipeline.SelectedItem, String), AllePipelines)
        Dim toestand As String = If(TryCast(_toestand.SelectedItem, String), Open)
        ' The year is read once so the grid and tiles use the same one. The base set that follows
        ' keeps a deal when its pipeline matches and, for the owner: Iedereen keeps all, Mijn
        ' deals matches EigenaarId to _mijnId, Niet toegewezen matches an empty EigenaarId, and
        ' any other choice matches the owner's name.
        Dim jaar As Integer = Date.Today.Year

        ' eerst pipeline en eigenaar: daarop rusten ook de tegels
        Dim basis As List(Of HubspotDeal) = _alle.Where(Function(d) pipeline = AllePipelines OrElse d.Pipeline = pipeline) _
                                                 .Where(Function(d) wie = Iedereen _
                                                                    OrElse (wie = MijnDeals AndAlso d.EigenaarId = _mijnId) _
                                                                    OrElse (wie = NietToegewezen AndAlso d.EigenaarId = "") _
                                                                    OrElse d.Eigenaar = wie).ToList

        ' Open means not closed, so it also contains the to-follow and forgotten deals. Won and
        ' lost need a close date in the current year, so closed deals without one only appear
        ' under Alles. The search text is then matched as a case-insensitive substring of any of
        ' seven text fields.
        Dim tonen As List(Of HubspotDeal) = basis.Where(Function(d)
                                                            Select Case toestand
                                                                Case Open : Return Not d.IsGesloten
                                                                Case OpTeVolgen : Return d.IsOpTeVolgen
                                                                Case Vergeten : Return d.IsVergeten
                                                                Case Gewonnen : Return d.IsGewonnen AndAlso d.Sluitdatum.HasValue AndAlso d.Sluitdatum.Value.Year = jaar
                                                                Case Verloren : Return d.IsGesloten AndAlso Not d.IsGewonnen AndAlso d.Sluitdatum.HasValue AndAlso d.Sluitdatum.Value.Year = jaar
                                                                Case Else : Return True
                                                            End Select
                                                        End Function) _
                                                 .Where(Function(d) zoekwoord = "" OrElse {d.Naam, d.Klant, d.Fase, d.Pipeline, d.Eigenaar, d.VolgendeStap, d.Omschrijving}.Any(Function(x) x.Contains(zoekwoord, StringComparison.CurrentCultureIgnoreCase))) _
                                                 .OrderBy(Function(d) If(d.IsGesloten, 3, If(d.IsOpTeVolgen, 0, If(d.IsVergeten, 2, 1)))) _
                                                 .ThenBy(Function(d)
                                                             ' Sort groups: to follow 0, other open 1, forgotten
                                                             ' 2, closed 3. Within a group the ticks are
                                                             ' multiplied by the direction. Open groups ascend,
                                                             ' nearest date first. Forgotten and closed descend,
                                                             ' so deals closing 1 March and 1 January list March
                                                             ' first. A missing date becomes Date.MaxValue: last
                                                             ' when ascending, first when negated.
                                                             Dim richting As Long = If(d.IsGesloten OrElse d.IsVergeten, -1, 1)
                                                             Return richting * If(d.Sluitdatum, Date.MaxValue).Ticks
                                                         End Function) _
                                                 .ToList

        _grid.ItemsSource = tonen
        ' Count and total cover only the shown rows, with a missing amount counted as 0; any
        ' service message is appended.
        _aantal.Text = $"{tonen.Count} deals  ·  {Fmt.Euro(tonen.Sum(Function(d) d.Bedrag.GetValueOrDefault))}" + If(_melding <> "", "  ·  " + Vt(_melding), "")

        ' Tiles use the base set, so the state and search filters never change their numbers.
        Tegels(basis, jaar)
    End Sub

    ''' <summary>De bovenstreep met de tegels.</summary>
    Private Sub Tegels(ByVal basis As List(Of HubspotDeal), jaar As Integer)
        ' Formats the summed amount of a list, with missing amounts as 0.
        Dim somTekst As New ValueProvider(Of List(Of HubspotDeal), String)(Function(l) Fmt.Euro(l.Sum(Function(d) d.Bedrag.GetValueOrDefault)))
        Dim openDeals = basis.Where(Function(d) Not d.IsGesloten).ToList
        Dim teVolgen = basis.Where(Function(d) d.IsOpTeVolgen).ToList
        Dim vergetenDeals = basis.Where(Function(d) d.IsVergeten).ToList
        ' These predicates repeat Filter's state cases, so a tile matches its grid list when the
        ' search is empty; a change in one belongs in the other.
        Dim gewonnenDeals = basis.Where(Function(d) d.IsGewonnen AndAlso d.Sluitdatum.HasValue AndAlso d.Sluitdatum.Value.Year = jaar).ToList
        Dim verlorenDeals = basis.Where(Function(d) d.IsGesloten AndAlso Not d.IsGewonnen AndAlso d.Sluitdatum.HasValue AndAlso d.Sluitdatum.Value.Year = jaar).ToList

        _kpis.Children.Clear()
        ' Weighted is amount × chance ÷ 100 per deal, for example €10,000 at 40 % adds €4,000. A
        ' missing chance gives 0.
        _kpis.Children.Add(Tegel(Open, Kaart.KpiCard(Open, somTekst(openDeals), VtF($"{openDeals.Count} deals · gewogen {Fmt.Euro(openDeals.Sum(Function(d) d.Bedrag.GetValueOrDefault * d.Kans.GetValueOrDefault / 100))}"), "Het bedrag van alle open deals; gewogen = elk bedrag maal de kans van zijn fase.", "#5F6773", "#0A72C2")))
        _kpis.Children.Add(Tegel(OpTeVolgen, Kaart.KpiCard(OpTeVolgen, teVolgen.Count.ToString("N0"), somTekst(teVolgen), "Open deals met een sluitdatum binnen 14 dagen of hoogstens 30 dagen voorbij.", "#5F6773", "#E3A21A")))
        _kpis.Children.Add(Tegel(Vergeten, Kaart.KpiCard("Vergeten?", vergetenDeals.Count.ToString("N0"), somTekst(vergetenDeals), "Open deals waarvan de sluitdatum al meer dan 30 dagen voorbij is: in HubSpot op gewonnen of verloren zetten, of de datum verzetten.", "#5F6773", "#B8C0CA")))
        _kpis.Children.Add(Tegel(Gewonnen, Kaart.KpiCard(VtF($"Gewonnen {jaar}"), somTekst(gewonnenDeals), $"{gewonnenDeals.Count} deals", "Deals gewonnen met een sluitdatum in dit jaar.", "#5F6773", "#81C019")))
        _kpis.Children.Add(Tegel(Verloren, Kaart.KpiCard(VtF($"Verloren {jaar}"), somTekst(verlorenDeals), $"{verlorenDeals.Count} deals", "Deals verloren met een sluitdatum in dit jaar.", "#5F6773", "#D64545")))
    End Sub

    ''' <summary>
    ''' Wraps a card in a flat button. A click sets the state combo box, whose SelectionChanged
    ''' handler runs Filter.
    ''' </summary>
    Private Function Tegel(ByVal toestand As String, ByVal k As Border) As Control
        Dim knop As Button = New Button With {.Content = k, .Padding = New Thickness(0), .Background = Brushes.Transparent, .BorderThickness = New Thickness(0), .HorizontalAlignment = HorizontalAlignment.Stretch,
                                              .HorizontalContentAlignment = HorizontalAlignment.Stretch, .Cursor = New Avalonia.Input.Cursor(Avalonia.Input.StandardCursorType.Hand)}
        ToolTip.SetTip(knop, "Klik om deze deals te tonen.")
        AddHandler knop.Click, Sub() _toestand.SelectedItem = toestand
        Return knop
    End Function

    ''' <summary>
    ''' A linked customer opens on the deals tab through GaMetTerug with this view passed along.
    ''' Without a linked customer the HubSpot page opens. With neither, nothing happens.
    ''' </summary>
    Private Sub OpenKlant()
        Dim d As HubspotDeal = TryCast(_grid.SelectedItem, HubspotDeal)
        If d Is Nothing Then Exit Sub
        If d.KlantRelatieId > 0 Then
            _diensten.GaMetTerug(Function() New RelatieFicheView(_diensten, d.KlantRelatieId, "", "TabDeals"), Me)
        ElseIf d.Url <> "" Then
            ContactLinks.Open(d.Url)
        End If
    End Sub

    Private Sub Herlaad()
        ' Posts again like the constructor; _bezig is not checked here.
        Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

    Private Async Function LaadAsync() As Task
        ' Set before any combo box is touched, so the SelectionChanged events below do not filter
        ' half-loaded data.
        _bezig = True
        Try
            ' het eigen eigenaar-id tegelijk met de deals ophalen
            Dim mijn = MijnEigenaarAsync(_diensten)
            Dim resultaat = Await _diensten.Hubspot.OpenDealsAsync()
            _mijnId = Await mijn

            _alle = resultaat.Deals
            _melding = resultaat.Melding

            ' de eigenaars met open deals, wie de meeste heeft eerst
            Dim vorigeEigenaar As String = TryCast(_eigenaar.SelectedItem, String)
            Dim owners As New List(Of String) From {Iedereen}
            If _mijnId <> "" Then owners.Add(MijnDeals)
            owners.Add(NietToegewezen)
            owners.AddRange(_alle.Where(Function(d) Not d.IsGesloten AndAlso d.Eigenaar <> "").GroupBy(Function(d) d.Eigenaar).OrderByDescending(Function(g) g.Count).ThenBy(Function(g) g.Key).Select(Function(g) g.Key))
            _eigenaar.ItemsSource = owners
            _eigenaar.SelectedItem = If(vorigeEigenaar IsNot Nothing AndAlso owners.Contains(vorigeEigenaar), vorigeEigenaar, Iedereen)

            ' de pipelines, de grootste eerst; de keuze enkel tonen als er meer dan één is
            Dim vorigePipeline As String = TryCast(_pipeline.SelectedItem, String)
            ' Closed deals count here too. More than two entries means at least two real pipelines
            ' besides "Alle pipelines"; otherwise both the picker and the column are hidden.
            Dim pipelines As New List(Of String) From {AllePipelines}
            pipelines.AddRange(_alle.Where(Function(d) d.Pipeline <> "").GroupBy(Function(d) d.Pipeline).OrderByDescending(Function(g) g.Count).Select(Function(g) g.Key))
            _pipeline.ItemsSource = pipelines
            _pipeline.SelectedItem = If(vorigePipeline IsNot Nothing AndAlso pipelines.Contains(vorigePipeline), vorigePipeline, AllePipelines)
            _pipeline.IsVisible = pipelines.Count > 2
            _pipelineKolom.IsVisible = pipelines.Count > 2

            ' With no deals, the service message is shown if there is one, else an empty-state
            ' card.
            If _alle.Count = 0 Then
                _inhoud.Content = If(_melding <> "", Kaart.CreateTextBlock(_melding, "Muted"), Kaart.Leeg("Geen deals in HubSpot.", "zoeken"))
            Else
                _inhoud.Content = Ouder.Los(_lijst)
            End If
        Catch ex As Exception
            ' The error text replaces the content; _alle keeps its earlier deals.
            _inhoud.Content = Kaart.CreateTextBlock(Vt("HubSpot lezen lukte niet: ") & ex.Message, "Muted")
        Finally
            ' _bezig is cleared before Filter so it actually runs, and Geladen completes even
            ' after a failure, so nothing waiting on it hangs.
            _bezig = False
            Filter()
            _klaar.TrySetResult(True)
        End Try
    End Function

    ''' <summary>Zoekt de HubSpot-eigenaar van de gebruiker op naam en e-mailadres; lukt het
    ''' e-mailadres niet, dan op naam alleen.</summary>
    Private Shared Async Function ZoekMijnEigenaarAsync(ByVal d As Diensten) As Task(Of String)
        ' A failed user lookup is ignored and the owner is then searched by name with an empty
        ' e-mail. A failure of EigenaarVanAsync faults the task, which MijnEigenaarAsync replaces
        ' on its next call.
        Dim email As String = ""
        Try
            Dim fiche As GebruikerFiche = Await d.Gebruikers.HaalAsync(d.Gebruiker.Id)
            Dim mail As String = fiche?.Email
            If mail Is Nothing Then mail = ""
            email = mail
        Catch
        End Try
        Return Await d.Hubspot.EigenaarVanAsync(d.Gebruiker.Naam, email)
    End Function
End Class
