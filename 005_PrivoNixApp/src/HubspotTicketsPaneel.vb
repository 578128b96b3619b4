' Loads a customer's HubSpot tickets in the background and swaps a loading card for a toolbar, a
' context line and a read-only ticket grid. The constructor posts LaadAsync to the UI dispatcher.
' LaadAsync reports the open count through the callback and then builds the view. Both the ticket
' view opened by double-click and the Outlook ticket view receive Herlaad. Herlaad clears the
' _geladen flag and posts a fresh load, so the panel rebuilds after work done there.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Relaties
''' <summary>
''' Tickets van deze klant in HubSpot, in de ficheweergave. Het aantal
''' open tickets gaat terug naar de fiche. Dubbelklik op een rij opent
''' de ticket-leesweergave.
''' </summary>
Public Class HubspotTicketsPaneel
    Inherits UserControl

    Private ReadOnly _diensten As Diensten
    Private ReadOnly _relatieId As Integer
    Private ReadOnly _btw As String
    Private ReadOnly _aantalOpen As Action(Of Integer)
    ''' <summary>
    ''' Guards against a second load. Only Herlaad resets it, so repeated posts of LaadAsync fetch
    ''' at most once per reset.
    ''' </summary>
    Private _geladen As Boolean

    Public Sub New(diensten As Diensten, relatieId As Integer, btw As String, aantalOpen As Action(Of Integer))
        _diensten = diensten
        _relatieId = relatieId
        _btw = btw
        _aantalOpen = aantalOpen
        Content = Kaart.Laden("Tickets ophalen bij HubSpot…")
        ' Posting defers the fetch until the constructor has returned and the loading card is
        ' shown. It also keeps the continuation, and its Content assignments, on the UI thread.
        Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

    Private Shared Sub OpenUrl(url As String)
        Try
            ' UseShellExecute lets the operating system open the URL with its default handler
            ' instead of treating it as an executable path.
            Process.Start(New ProcessStartInfo(url) With {.UseShellExecute = True})
        Catch
            ' geopend systeemstandaardprogramma voor deze URL-type is misschien niet geconfigureerd; er is
            ' niks meer te doen.
        End Try
    End Sub

    Private Async Function LaadAsync() As Task
        If _geladen Then Return
        ' Set before the first await, so a second call that arrives while the fetch is still
        ' pending returns at once.
        _geladen = True

        Dim hs As HubspotTickets
        Try
            hs = Await _diensten.Hubspot.TicketsAsync(_relatieId, _btw)
        Catch ex As Exception
            ' On failure the error text replaces the loading card and the callback is skipped, so
            ' the count on the fiche keeps its previous value.
            Content = Kaart.CreateTextBlock(VertaalFuncties.Vt("HubSpot lezen lukte niet: ") & ex.Message, "Muted")
            Return
        End Try
        ' Counts tickets whose IsGesloten is False. With 5 tickets of which 2 are closed, the
        ' fiche receives 3.
        _aantalOpen?.Invoke(hs.Tickets.Where(Function(t) Not t.IsGesloten).Count)

        Dim vst As New StackPanel() With {.Spacing = 10, .Margin = New Thickness(0, 0, 14, 14)}

        ' Balk boven het raster: het bedrijf openen in HubSpot en een nieuw
        ' ticket maken van een Outlook-mail.
        Dim balk As New DockPanel()
        If hs.BedrijfUrl <> "" Then
            Dim open = New Button() With {.Content = "Bedrijf openen in HubSpot ↗"}
            open.Classes.Add("Secondary")
            AddHandler open.Click, Sub() OpenUrl(hs.BedrijfUrl)
            DockPanel.SetDock(open, Dock.Right)
            balk.Children.Add(open)
        End If
        If Mailprogramma.KanDirectVersturen() Then
            Dim nieuw = New Button() With {.Content = "✉  Ticket van Outlook-mail…", .Margin = New Thickness(0, 0, 8, 0)}
            nieuw.Classes.Add("Primary")
            ToolTip.SetTip(nieuw, "Selecteer eerst de mail in Outlook (ontvangen of verzonden). Je antwoordt vanuit Outlook en de mail en je antwoord komen in een nieuw ticket.")
            AddHandler nieuw.Click, AddressOf OnOutlookTicketClick
            DockPanel.SetDock(nieuw, Dock.Right)
            balk.Children.Add(nieuw)
        End If
        ' When a company was found, the line shows name, match source and totals; for example, 4
        ' tickets with 1 closed gives "4 tickets, 3 open". Melding is appended after a separator
        ' only when it is non-empty. Without a company, Melding alone is shown.
        Dim context As String = If(hs.BedrijfId <> "",
            VertaalFuncties.VtF($"HubSpot-bedrijf {hs.BedrijfNaam}, gevonden op {VertaalFuncties.Vt(hs.GevondenOp)}  ·  {hs.Tickets.Count} tickets, {hs.Tickets.Where(Function(t) Not t.IsGesloten).Count} open") &
    If(hs.Melding <> "", "  ·  " & VertaalFuncties.Vt(hs.Melding), ""), hs.Melding)
        Dim contextTekst = Kaart.CreateTextBlock(context, "Muted")
        contextTekst.TextWrapping = TextWrapping.Wrap
        contextTekst.VerticalAlignment = VerticalAlignment.Center
        balk.Children.Add(contextTekst)
        vst.Children.Add(balk)

        ' The "no tickets" card appears only when a company was matched. Otherwise the context
        ' line's Melding is the only explanation.
        If hs.Tickets.Count = 0 Then
            If hs.BedrijfId <> "" Then vst.Children.Add(Kaart.Leeg("Geen tickets voor deze klant in HubSpot.", "zoeken"))
            Content = New ScrollViewer() With {.Content = vst}
            Return
        End If


        Dim grid = New DataGrid() With {.AutoGenerateColumns = False,
            .IsReadOnly = True,
            .SelectionMode = DataGridSelectionMode.Single,
            .CanUserSortColumns = True,
            .ItemsSource = hs.Tickets,
            .MaxHeight = 620}
        grid.Columns.Add(Kolom.Badge(Of HubspotTicket)("", Function(t) t.Toestand, 100))
        grid.Columns.Add(Kolom.Lang("Onderwerp", "Onderwerp", 260, Nothing, 3, True))
        grid.Columns.Add(Kolom.Lang("Toegewezen aan", "Eigenaar", 140, Nothing, 1, True))
        grid.Columns.Add(Kolom.Lang("Fase", "Fase", 160, Nothing, 2, True))
        grid.Columns.Add(Kolom.Tekst("Pipeline", "Pipeline", 150, 0, Nothing))
        ' The Prioriteit column is added only when at least one ticket carries a priority.
        If hs.Tickets.Any(Function(t) t.Prioriteit <> "") Then grid.Columns.Add(Kolom.Tekst("Prioriteit", "Prioriteit", 95, 0, Nothing))
        grid.Columns.Add(Kolom.Tekst("Aangemaakt", "Aangemaakt", 110, 0, "{0:dd/MM/yyyy}"))
        grid.Columns.Add(Kolom.Tekst("Gewijzigd", "Gewijzigd", 110, 0, "{0:dd/MM/yyyy}"))
        AddHandler grid.LoadingRow, Sub(o, e)
                                        Dim ticket As HubspotTicket = TryCast(e.Row.DataContext, HubspotTicket)
                                        ' Tickets with empty Inhoud get no tooltip rather than an
                                        ' empty one.
                                        ToolTip.SetTip(e.Row, If(ticket Is Nothing OrElse ticket.Inhoud = "", Nothing, ticket.Inhoud))
                                    End Sub
        EnterOpent.Aan(grid)
        AddHandler grid.DoubleTapped, Sub()
                                          ' Works from the grid's selection. Nothing opens when no
                                          ' row is selected.
                                          Dim ticket As HubspotTicket = TryCast(grid.SelectedItem, HubspotTicket)
                                          If ticket Is Nothing Then Return
                                          ' The enclosing fiche view, which may be Nothing, is
                                          ' handed to the ticket view together with Herlaad, so
                                          ' changes there refresh this panel.
                                          Dim w = Avalonia.VisualTree.VisualExtensions.FindAncestorOfType(Of RelatieFicheView)(Me, False)
                                          _diensten.Ga(New HubspotTicketView(_diensten, ticket.Id, w, AddressOf Herlaad))
                                      End Sub
        vst.Children.Add(grid)
        vst.Children.Add(Kaart.CreateTextBlock("Dubbelklik opent het ticket: alle mails en notities, antwoorden, fase en eigenaar. Ga met de muis over een ticket voor de inhoud.", "Muted"))


        Content = New ScrollViewer() With {.Content = vst}
    End Function

    Private Sub OnOutlookTicketClick(o As Object, e As RoutedEventArgs)
        Dim w = Avalonia.VisualTree.VisualExtensions.FindAncestorOfType(Of RelatieFicheView)(Me, False)
        _diensten.Ga(New OutlookTicketView(_diensten, _relatieId, _btw, w, AddressOf Herlaad))
    End Sub

    Private Sub Herlaad()
        ' Must be cleared before posting, or LaadAsync would return immediately. The old content
        ' stays visible until the new fetch finishes.
        _geladen = False
        Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub
End Class
