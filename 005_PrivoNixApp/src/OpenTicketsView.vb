' Loads every open ticket from HubSpot when the view is built and again on each refresh, then
' shows them in a sortable read-only grid narrowed by a search box and two drop-downs. LaadAsync
' fills the shared fields _alle, _melding and _mijnId and rebuilds the owner and pipeline choices.
' Filter then recomputes the visible rows and the count line from those fields alone, so it can
' run on every keystroke without a network call. Opening a ticket navigates to a detail view that
' receives a callback to reload this list. The Geladen task completes after the first load
' attempt, whether it succeeded or failed.
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Threading
Imports PrivoNix.Relaties

''' <summary>Toont elk open ticket in HubSpot over alle klanten heen, live uit
''' HubSpot.</summary>
Public Class OpenTicketsView
    Inherits UserControl
    Implements ILaadbaar

    ''' <summary>
    ''' These texts are both the visible drop-down entries and the sentinel values Filter compares
    ''' against, so the display text and the filter logic change together.
    ''' </summary>
    Private Const Iedereen As String = "Iedereen"
    Private Const MijnTickets As String = "Mijn tickets"
    Private Const NietToegewezen As String = "Niet toegewezen"
    Private Const AllePipelines As String = "Alle pipelines"

    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Completed in LaadAsync's Finally block; TrySetResult makes every later reload a no-op for
    ''' this task.
    ''' </summary>
    Private ReadOnly _klaar As New TaskCompletionSource(Of Boolean)()
    Private ReadOnly _zoek As New TextBox() With {.Watermark = "Zoek op onderwerp, klant, fase of inhoud…", .MinHeight = 36, .FontSize = 14}
    Private ReadOnly _eigenaar As New ComboBox() With {.MinWidth = 200, .Margin = New Avalonia.Thickness(10, 0, 0, 0), .VerticalAlignment = Avalonia.Layout.VerticalAlignment.Center}
    Private ReadOnly _pipeline As New ComboBox() With {.MinWidth = 200, .Margin = New Avalonia.Thickness(10, 0, 0, 0), .VerticalAlignment = Avalonia.Layout.VerticalAlignment.Center}
    Private ReadOnly _prioriteit As DataGridTextColumn = Kolom.Tekst("Prioriteit", "Prioriteit", 90, 0, Nothing)
    Private ReadOnly _aantal As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _grid As New DataGrid() With {.AutoGenerateColumns = False, .IsReadOnly = True, .SelectionMode = DataGridSelectionMode.Single, .CanUserSortColumns = True}
    Private ReadOnly _inhoud As New ContentControl()
    ''' <summary>
    ''' The unfiltered result of the last load; Filter only reads it, and before the first load it
    ''' is empty, so the count line reads 0 of 0.
    ''' </summary>
    Private _alle As New List(Of HubspotTicket)()
    Private _melding As String = ""
    ''' <summary>
    ''' The current user's HubSpot owner id; while it is empty, LaadAsync leaves the "Mijn tickets"
    ''' choice out of the owner list.
    ''' </summary>
    Private _mijnId As String = ""
    ''' <summary>
    ''' Built once in the constructor but only placed into _inhoud when a load returns tickets.
    ''' </summary>
    Private ReadOnly _lijst As Grid

    ''' <param name="alleenMijn">True als het scherm opent met de eigenaar-keuze
    ''' "Mijn tickets" voorgeselecteerd; False toont standaard iedereen.</param>
    Public Sub New(diensten As Diensten, Optional alleenMijn As Boolean = False)
        _diensten = diensten
        ' The one-item list lets LaadAsync, which reads the current selection before rebuilding
        ' the choices, keep "Mijn tickets" selected; if no owner id is found, that choice is
        ' absent and the selection falls back to Iedereen.
        If alleenMijn Then
            _eigenaar.ItemsSource = New List(Of String) From {MijnTickets}
            _eigenaar.SelectedIndex = 0
        End If
        Dim kop = New StackPanel With {.Spacing = 4}
        kop.Children.Add(Kaart.CreateTextBlock("Open tickets", "PageTitle"))
        Dim ondertitel = Kaart.CreateTextBlock("Alle tickets in HubSpot die nog niet afgewerkt zijn, van alle klanten. Dubbelklik of Enter opent een ticket: mails, notities, antwoorden, fase en eigenaar.", "PageSubtitle")
        ondertitel.TextWrapping = Avalonia.Media.TextWrapping.Wrap
        kop.Children.Add(ondertitel)
        Dim vernieuwen = New Button() With {.Content = "Vernieuwen", .VerticalAlignment = Avalonia.Layout.VerticalAlignment.Top}
        vernieuwen.Classes.Add("Secondary")
        AddHandler vernieuwen.Click, Sub(s, e) Herlaad()
        Dim koprij = New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto"), .Margin = New Avalonia.Thickness(0, 0, 0, 12)}
        koprij.Children.Add(kop)
        Grid.SetColumn(vernieuwen, 1)
        koprij.Children.Add(vernieuwen)

        _grid.Columns.Add(Kolom.Lang("Onderwerp", "Onderwerp", 240, Nothing, 3, True))
        _grid.Columns.Add(Kolom.Lang("Klant", "Klant", 160, Nothing, 2, False))
        _grid.Columns.Add(Kolom.Lang("Toegewezen aan", "Eigenaar", 130, Nothing, 1, False))
        _grid.Columns.Add(Kolom.Lang("Fase", "Fase", 170, Nothing, 2, False))
        _grid.Columns.Add(Kolom.Tekst("Pipeline", "Pipeline", 160, 0, Nothing))
        _grid.Columns.Add(_prioriteit)
        _grid.Columns.Add(Kolom.Tekst("Aangemaakt", "Aangemaakt", 105, 0, "{0:dd/MM/yyyy}"))
        _grid.Columns.Add(Kolom.Tekst("Gewijzigd", "Gewijzigd", 105, 0, "{0:dd/MM/yyyy}"))
        AddHandler _grid.LoadingRow, Sub(o, e)
                                         Dim ticket = TryCast(e.Row.DataContext, HubspotTicket)
                                         ' Tickets with empty content get no tooltip instead of an
                                         ' empty one.
                                         ToolTip.SetTip(e.Row, If(ticket Is Nothing OrElse ticket.Inhoud = "", Nothing, ticket.Inhoud))
                                     End Sub
        EnterOpent.Aan(_grid)
        AddHandler _grid.DoubleTapped, Sub(s, e) OpenGekozen()
        ' Rechter muisklik: "Ticket openen", en daaronder waar men naartoe
        ' kan — "Klant openen" (CRM-fiche) en "Openen in HubSpot" (de ticket zelf).
        Dim menu = New ContextMenu()
        Dim openen As New MenuItem With {.Header = "Ticket openen"}
        AddHandler openen.Click, Sub(s, e) OpenGekozen()
        Dim klant As New MenuItem With {.Header = "Klant openen"}
        AddHandler klant.Click, Sub(s, e)
                                    Dim kies = TryCast(_grid.SelectedItem, HubspotTicket)
                                    ' A KlantRelatieId of zero or below means no linked client;
                                    ' this guard matches the enabling rule in the Opening handler.
                                    If kies Is Nothing OrElse kies.KlantRelatieId <= 0 Then Return
                                    _diensten.GaMetTerug(Function() _
                                        New RelatieFicheView(_diensten, kies.KlantRelatieId, "", ""), Me)
                                End Sub
        Dim inHubSpot As New MenuItem With {.Header = "Openen in HubSpot ↗"}
        AddHandler inHubSpot.Click, Sub(s, e)
                                        Dim kies = TryCast(_grid.SelectedItem, HubspotTicket)
                                        If kies Is Nothing OrElse kies.Url = "" Then Return
                                        OpenUrl(kies.Url)
                                    End Sub
        menu.Items.Add(openen)
        menu.Items.Add(klant)
        menu.Items.Add(inHubSpot)
        ' Enabling is recomputed each time the menu opens, so it always reflects the row selected
        ' at that moment.
        AddHandler menu.Opening, Sub(s, e)
                                     Dim kies = TryCast(_grid.SelectedItem, HubspotTicket)
                                     klant.IsEnabled = kies IsNot Nothing AndAlso kies.KlantRelatieId > 0
                                     inHubSpot.IsEnabled = kies IsNot Nothing AndAlso kies.Url <> ""
                                 End Sub
        _grid.ContextMenu = menu

        Dim zoekrij = New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto,Auto"), .Margin = New Avalonia.Thickness(0, 0, 0, 8)}
        zoekrij.Children.Add(_zoek)
        Grid.SetColumn(_pipeline, 1)
        zoekrij.Children.Add(_pipeline)
        Grid.SetColumn(_eigenaar, 2)
        zoekrij.Children.Add(_eigenaar)

        _aantal.Margin = New Avalonia.Thickness(0, 0, 0, 6)
        _aantal.TextWrapping = Avalonia.Media.TextWrapping.Wrap

        Dim lijst = New Grid With {.RowDefinitions = New RowDefinitions("Auto,Auto,*")}
        lijst.Children.Add(zoekrij)
        Grid.SetRow(_aantal, 1)
        lijst.Children.Add(_aantal)
        Grid.SetRow(_grid, 2)
        lijst.Children.Add(_grid)

        _inhoud.Content = Kaart.Laden("Open tickets ophalen bij HubSpot…")
        Dim totaal As New Grid With {.RowDefinitions = New RowDefinitions("Auto,*")}
        totaal.Children.Add(koprij)
        Grid.SetRow(_inhoud, 1)
        totaal.Children.Add(_inhoud)
        Content = totaal
        _lijst = lijst

        ' LaadAsync itself sets ItemsSource and SelectedItem on both drop-downs, which can raise
        ' these events and run Filter on half-updated choices; the explicit Filter call at the end
        ' of LaadAsync produces the final state.
        AddHandler _zoek.TextChanged, Sub(s, e) Filter()
        AddHandler _eigenaar.SelectionChanged, Sub(s, e) Filter()
        AddHandler _pipeline.SelectionChanged, Sub(s, e) Filter()
        ' Posting lets the constructor return first so the loading placeholder is shown; the
        ' awaits resume on the UI thread, where the fields and controls are updated.
        Dispatcher.UIThread.Post(Async Sub()
                                     Await LaadAsync()
                                 End Sub)
    End Sub

    Public ReadOnly Property Geladen As Task Implements ILaadbaar.Geladen
        Get
            Return _klaar.Task
        End Get
    End Property

    ''' <summary>
    ''' Applies the pipeline, owner and search conditions together; a missing selection counts as
    ''' the "all" choice.
    ''' </summary>
    Private Sub Filter()
        Dim vraag = If(_zoek.Text, "").Trim()
        Dim eigenaar = TryCast(_eigenaar.SelectedItem, String)
        If eigenaar Is Nothing Then eigenaar = Iedereen
        Dim pipeline = TryCast(_pipeline.SelectedItem, String)
        If pipeline Is Nothing Then pipeline = AllePipelines
        ' Owner matching: Iedereen passes every ticket, "Mijn tickets" compares EigenaarId with
        ' _mijnId, "Niet toegewezen" takes an empty owner name, and any other entry must equal the
        ' owner name exactly. The search matches a case-insensitive substring in any of six
        ' fields, so "print" finds a client named "Printhuis".
        Dim gefilterd = _alle _
            .Where(Function(t) pipeline = AllePipelines OrElse t.Pipeline = pipeline) _
            .Where(Function(t) eigenaar = Iedereen OrElse
                               (eigenaar = MijnTickets AndAlso t.EigenaarId = _mijnId) OrElse
                               (eigenaar = NietToegewezen AndAlso t.Eigenaar = "") OrElse
                               t.Eigenaar = eigenaar) _
            .Where(Function(t) vraag = "" OrElse
                          {t.Onderwerp, t.Klant, t.Fase, t.Pipeline, t.Eigenaar, t.Inhoud}.
                              Any(Function(x) x.Contains(vraag, StringComparison.CurrentCultureIgnoreCase))).ToList()
        _grid.ItemsSource = gefilterd
        ' Example: with 40 tickets loaded, 12 shown and 3 of those without a client, the line
        ' reads "12 van 40 open tickets  ·  3 zonder bedrijf", followed by the load message if
        ' there is one.
        Dim zonderKlant = gefilterd.Where(Function(t) t.Klant = "").Count
        _aantal.Text = VtF($"{gefilterd.Count} van {_alle.Count} open tickets") +
                       If(zonderKlant > 0, VtF($"  ·  {zonderKlant} zonder bedrijf"), "") +
                       If(_melding <> "", "  ·  " & Vt(_melding), "")
    End Sub

    Private Sub OpenGekozen()
        Dim gekozen = TryCast(_grid.SelectedItem, HubspotTicket)
        If gekozen Is Nothing Then Return
        ' Herlaad is handed to the detail view so that it can refresh this list.
        _diensten.Ga(New HubspotTicketView(_diensten, gekozen.Id, Me, Sub() Herlaad()))
    End Sub

    Private Shared Sub OpenUrl(url As String)
        Try
            ' The URL is passed to the shell so the system's default handler opens it; any failure
            ' is swallowed and the menu click then does nothing.
            Global.System.Diagnostics.Process.Start(New Global.System.Diagnostics.ProcessStartInfo(url) With {.UseShellExecute = True})
        Catch
        End Try
    End Sub

    Private Sub Herlaad()
        ' Posted rather than awaited so that button and callback handlers can trigger a reload
        ' without being async themselves.
        Dispatcher.UIThread.Post(Async Sub()
                                     Await LaadAsync()
                                 End Sub)
    End Sub

    Private Async Function LaadAsync() As Task
        Try
            ' The owner lookup is started before the ticket request is awaited, so the two run
            ' concurrently; its result is awaited only afterwards.
            Dim mijnIdTaak = OpenDealsView.MijnEigenaarAsync(_diensten)
            Dim resultaat = Await _diensten.Hubspot.OpenTicketsAsync()
            _mijnId = Await mijnIdTaak
            _alle = resultaat.Tickets
            _melding = resultaat.Melding
            ' The previous choice is captured before ItemsSource is replaced, because replacing
            ' the list can clear the selection.
            Dim gekozen = TryCast(_eigenaar.SelectedItem, String)

            ' De eigenaar-lijst bouwt mee op met de inhoud: wie nu geen tickets
            ' meer draagt vervalt; wie de meeste tickets heeft staat vooraan.
            Dim eigenaren = _alle.Where(Function(t) t.Eigenaar <> "").GroupBy(Function(t) t.Eigenaar) _
                .OrderByDescending(Function(g) g.Count()).ThenBy(Function(g) g.Key).Select(Function(g) g.Key).ToList()
            ' Example: owners A with 5 tickets, B with 5 and C with 2 give Iedereen, Mijn tickets
            ' (only if the id is known), Niet toegewezen, A, B, C. Ties are ordered by name.
            Dim keuzes = New List(Of String) From {Iedereen}
            If _mijnId <> "" Then keuzes.Add(MijnTickets)
            keuzes.Add(NietToegewezen)
            keuzes.AddRange(eigenaren)
            _eigenaar.ItemsSource = keuzes
            _eigenaar.SelectedItem = If(gekozen IsNot Nothing AndAlso keuzes.Contains(gekozen), gekozen, Iedereen)

            ' De pipeline-lijst bouwt mee op met de inhoud: de pipelines met de
            ' meeste tickets staan vooraan.
            Dim gekozenPipeline = TryCast(_pipeline.SelectedItem, String)
            Dim pipelines = New List(Of String) From {AllePipelines}
            ' There is no tie-break here: LINQ's stable sort leaves pipelines with equal counts in
            ' the order they first appear in _alle.
            pipelines.AddRange(_alle.Where(Function(t) t.Pipeline <> "").GroupBy(Function(t) t.Pipeline) _
                .OrderByDescending(Function(g) g.Count()).Select(Function(g) g.Key))
            _pipeline.ItemsSource = pipelines
            ' The previous pipeline stays selected if it still occurs; otherwise the selection
            ' falls back to all pipelines.
            _pipeline.SelectedItem = If(gekozenPipeline IsNot Nothing AndAlso pipelines.Contains(gekozenPipeline), gekozenPipeline, AllePipelines)

            ' De prioriteit-kolom is enkel zichtbaar als HubSpot ze draagt.
            _prioriteit.IsVisible = _alle.Any(Function(t) t.Prioriteit <> "")

            ' With no tickets, the list panel (including search and filters) is not shown; a load
            ' message, if present, takes the place of the empty-state card.
            If _alle.Count = 0 Then
                _inhoud.Content = If(_melding <> "", Kaart.CreateTextBlock(_melding, "Muted"), Kaart.Leeg("Geen open tickets in HubSpot.", "ticket"))
            Else
                _inhoud.Content = Ouder.Los(_lijst)
            End If
            ' Runs even with an empty result, so the grid and count line never keep rows from an
            ' earlier load.
            Filter()
        Catch ex As Exception
            ' The error text replaces whatever was displayed, including a list from an earlier
            ' successful load.
            _inhoud.Content = Kaart.CreateTextBlock(Vt("HubSpot lezen lukte niet: ") & ex.Message, "Muted")
        Finally
            ' In Finally so that Geladen completes even when loading throws.
            _klaar.TrySetResult(True)
        End Try
    End Function
End Class
