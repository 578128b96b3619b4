' Builds a panel for reading in order confirmations: a drop zone with a button on top, and below
' it a read-only grid of confirmations already processed. Picking a file with the button or
' dropping one goes through Bevestigingen, which returns a summary string. Na shows that summary
' in the shared _melding label and reloads the grid through LaadAsync, which is also queued once
' when the panel is built. Double-clicking a row hands the selected history item to
' Bevestigingen.OpenAsync.
Imports System.ComponentModel
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Aankoop
Imports PrivoNix.Aanmelding

''' <summary>
''' Het paneel «Bevestigingen»: bovenaan een zone waar men een
''' orderbevestiging op sleept of kiest, daaronder de lijst van de
''' ingelezen bevestigingen. Het opzoeken van de bestelbon doet het ERP,
''' niet de gebruiker. Dubbelklikken op een rij opent de bevestiging
''' zelf (het bestand zit in de databank bewaard).
''' </summary>
Public Class BevestigingenPaneel : Inherits UserControl

    Private ReadOnly _diensten As Diensten
    Private ReadOnly _grid As New DataGrid() With {
        .AutoGenerateColumns = False, .IsReadOnly = True, .SelectionMode = DataGridSelectionMode.Single
    }
    ''' <summary>
    ''' A single status label shared by three things: the processing summary, load errors and the
    ''' layout next to the button.
    ''' </summary>
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")

    ''' <summary>
    ''' Bevestigen is een aankoop-handeling: zonder schrijfrecht is de
    ''' knop uitgeschakeld en wordt er geen sleepdoel aangemaakt.
    ''' </summary>
    Public Sub New(diensten As Diensten)
        _diensten = diensten
        ' One write-permission check controls both the button's enabled state and whether a drop
        ' target is registered at all.
        Dim schrijven = diensten.Mag(35, Toegang.Schrijven)
        Dim inlezen As New Button() With {.Content = "Orderbevestiging inlezen…", .IsEnabled = schrijven}
        inlezen.Classes.Add("Primary")
        ' The summary from the chooser goes to Na, so the list is reloaded after every pick.
        AddHandler inlezen.Click, Async Sub(s, e) Await Na(Await Bevestigingen.KiesAsync(Me, _diensten, ""))

        Dim sleepZone As New Border() With {
            .BorderBrush = Thema.Borstel("#9AA3AE"), .BorderThickness = New Thickness(1),
            .CornerRadius = New CornerRadius(8), .Padding = New Thickness(16, 12),
            .Margin = New Thickness(0, 0, 0, 12)}
        Dim doenKaart As New StackPanel() With {.Spacing = 8}
        Dim doenSub = Kaart.CreateTextBlock("Sleep een orderbevestiging (PDF of UBL/XML) hierheen, of kies ze. Het ERP zoekt zelf de bestelbon (ons nummer in de bevestiging), toont per lijn wat de leverancier bevestigt, en jij vinkt aan wat overgenomen wordt. Een bijlage uit Outlook sleep je eerst naar het bureaublad.", "Muted")
        doenSub.TextWrapping = TextWrapping.Wrap
        doenKaart.Children.Add(doenSub)
        Dim doenRij As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 10}
        doenRij.Children.Add(inlezen)
        doenRij.Children.Add(_melding)
        _melding.VerticalAlignment = VerticalAlignment.Center
        doenKaart.Children.Add(doenRij)
        sleepZone.Child = doenKaart
        ' The drop target is registered on the panel itself (Me), not on sleepZone, which only
        ' draws the bordered area.
        If schrijven Then
            Bevestigingen.MaakDoel(Me,
                Async Function(bestand As Byte(), naam As String)
                    Await Na(Await Bevestigingen.VerwerkAsync(Me, _diensten, bestand, naam, ""))
                End Function)
        End If

        ' Except for the badge column, columns bind by property name on BevestigingHistoriek, so
        ' renaming a property there silently empties its column.
        _grid.Columns.Add(Kolom.Tekst("Ontvangen", "Ontvangen", 130, 0, "{0:dd/MM/yyyy HH:mm}"))
        _grid.Columns.Add(Kolom.Tekst(Vt("Bestelbon", "kort"), "Bestelbon", 100, 0, Nothing))
        _grid.Columns.Add(Kolom.Lang("Leverancier", "Leverancier", 160, Nothing, 1, True))
        _grid.Columns.Add(Kolom.Badge(Of BevestigingHistoriek)(
            "Antwoord",
            Function(h) h.AntwoordTekst, 130))
        _grid.Columns.Add(Kolom.Tekst("Order leverancier", "NummerLeverancier", 120, 0, Nothing))
        _grid.Columns.Add(Kolom.Tekst("Levering", "Leverdatum", 95, 0, "{0:dd/MM/yyyy}"))
        _grid.Columns.Add(Kolom.Lang("Wat er gebeurde", "Samenvatting", 260, Nothing, 3, True))
        _grid.Columns.Add(Kolom.Tekst("Door", "Door", 80, 0, Nothing))
        EnterOpent.Aan(_grid)
        AddHandler _grid.DoubleTapped, Async Sub(s, e)
                                           ' If nothing is selected, or the item is not a
                                           ' BevestigingHistoriek, the double-click does nothing.
                                           Dim h = TryCast(_grid.SelectedItem, BevestigingHistoriek)
                                           If h IsNot Nothing Then Await Bevestigingen.OpenAsync(Me, _diensten, h)
                                       End Sub

        Dim lijstUitleg = Kaart.CreateTextBlock("Dubbelklik opent de bevestiging zelf (het bestand wordt in de databank bewaard).", "Muted")
        lijstUitleg.Margin = New Thickness(0, 0, 0, 6)

        ' Rows are Auto, Auto, *: the drop zone and the explanation take their natural height and
        ' the grid fills the rest. The drop zone stays in row 0 by default.
        Dim inhoud As New Grid() With {
            .RowDefinitions = New RowDefinitions("Auto,Auto,*")}
        inhoud.Children.Add(sleepZone)
        Grid.SetRow(lijstUitleg, 1)
        inhoud.Children.Add(lijstUitleg)
        Grid.SetRow(_grid, 2)
        inhoud.Children.Add(_grid)
        Content = inhoud

        ' Posting the load lets the constructor return at once; the first fill happens on a later
        ' UI-thread turn.
        Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

    Private Async Function Na(samenvatting As String) As Task
        ' An empty summary keeps the previous message, but the list is reloaded anyway.
        If samenvatting <> "" Then _melding.Text = samenvatting
        Await LaadAsync()
    End Function

    Public Async Function LaadAsync() As Task
        Try
            Dim lijst = Await _diensten.Orderkoppeling.HistoriekAsync("", 200)
            _grid.ItemsSource = lijst
        Catch ex As Exception
            _melding.Text = Vt("Laden lukte niet: ") & ex.Message
        End Try
    End Function

End Class
