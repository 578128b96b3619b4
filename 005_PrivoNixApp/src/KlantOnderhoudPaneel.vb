' Shows a relation's maintenance contracts in a read-only grid, with a button for a new contract
' above it and a summary line below. The constructor builds the columns and layout, then posts
' LaadAsync to the UI thread so loading runs after construction. LaadAsync fills the grid, passes
' the number of active contracts to the caller's callback and writes the summary. A double-click
' on a row and the button both go through Open, which passes the control given as terug to
' GaMetTerug.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Threading
Imports PrivoNix
Imports PrivoNix.Aanmelding
Imports PrivoNix.Contract
Imports PrivoNix.Onderhoud

''' <summary>
''' De onderhoudscontracten van een relatie in zijn fiche. Een dubbelklik
''' opent het onderhoudscontract.
''' </summary>
Public Class KlantOnderhoudPaneel
    Inherits UserControl

    Private ReadOnly _diensten As Diensten
    Private ReadOnly _relatieId As Integer
    Private ReadOnly _terug As Control
    Private ReadOnly _aantal As Action(Of Integer)

    Private ReadOnly _grid As New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True,
        .SelectionMode = DataGridSelectionMode.Single, .MaxHeight = 560}
    Private ReadOnly _som As TextBlock = Kaart.CreateTextBlock("", New String() {"Muted"})

    Public Sub New(diensten As Diensten, relatieId As Integer, terug As Control, aantal As Action(Of Integer))
        _diensten = diensten
        _relatieId = relatieId
        _terug = terug
        _aantal = aantal

        _grid.Columns.Add(Kolom.Tekst("Contract", "Id", 105, 0, Nothing))
        _grid.Columns.Add(Kolom.Lang("Type", "Type", 100, Nothing, 1, True))
        _grid.Columns.Add(Kolom.Lang("Omschrijving", "Omschrijving", 180, Nothing, 2, True))
        ' The format has three sections: positive amounts, negative amounts with a minus sign, and
        ' zero shown as "€ 0".
        _grid.Columns.Add(Kolom.Rechts("Bedrag", "Bedrag", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 112, False))
        _grid.Columns.Add(Kolom.Tekst("Per jaar", "FacturenPerJaar", 80, 0, Nothing))
        _grid.Columns.Add(Kolom.Tekst("Factuur", "VolgendeFactuur", 100, 0, "{0:dd/MM/yyyy}"))
        _grid.Columns.Add(Kolom.Tekst("Beurt", "VolgendeBeurt", 100, 0, "{0:dd/MM/yyyy}"))
        _grid.Columns.Add(Kolom.Badge(Of OnderhoudKort)("Toestand", Function(k) k.Toestand, 130))
        EnterOpent.Aan(_grid)
        ' The double-click acts on the selected row; with nothing selected it does nothing.
        AddHandler _grid.DoubleTapped, Sub(s, e)
                                           Dim contract = TryCast(_grid.SelectedItem, OnderhoudKort)
                                           If contract IsNot Nothing Then Open(contract.Id)
                                       End Sub

        ' The button only shows when the rights check in Mag allows changes.
        Dim nieuw As New Button With {.Content = "+  Onderhoudscontract", .IsVisible = diensten.Mag(74, Toegang.Wijzigen), .Margin = New Thickness(0, 0, 0, 10)}
        nieuw.Classes.Add("Secondary")
        ToolTip.SetTip(nieuw, "Een nieuw onderhoudscontract voor deze klant.")
        ' An empty id is passed here, which the tooltip describes as a new contract for this
        ' customer.
        AddHandler nieuw.Click, Sub(s, e) Open("")
        _som.Margin = New Thickness(0, 6, 0, 0)

        Dim paneel As New StackPanel()
        paneel.Children.Add(nieuw)
        paneel.Children.Add(_grid)
        paneel.Children.Add(_som)
        Content = paneel

        ' LaadAsync catches every exception itself, so this Async Sub lets no exception escape
        ' onto the dispatcher.
        Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

    Private Sub Open(id As String)
        _diensten.GaMetTerug(Function() New OnderhoudFicheView(_diensten, id, _relatieId), _terug)
    End Sub

    Private Async Function LaadAsync() As Task
        Try
            Dim contracten = Await _diensten.Onderhoud.ZoekAsync("", True, _relatieId, Nothing, 3000)
            _grid.ItemsSource = contracten
            ' Active means Actief with no Opgezegd value. With 5 contracts of which 3 are active,
            ' the summary reads "3 actief, samen … per jaar · 2 passief of opgezegd. Dubbelklik
            ' opent een contract."
            Dim actief = contracten.Where(Function(k) k.Actief AndAlso k.Opgezegd Is Nothing).ToList()
            _aantal?.Invoke(actief.Count)
            ' The yearly total sums Jaarbedrag over the active contracts only. The passive part is
            ' left out when every contract is active.
            _som.Text = If(contracten.Count <> 0, VtF($"{actief.Count} actief, samen {Fmt.Euro(actief.Sum(Function(k) k.Jaarbedrag))} per jaar") _
                & If(contracten.Count > actief.Count, VtF($" · {contracten.Count - actief.Count} passief of opgezegd"), "") _
                & Vt(". Dubbelklik opent een contract."),
                "Deze klant heeft nog geen onderhoudscontracten.")
        Catch uitzondering As Exception
            ' On failure the grid keeps its earlier contents and the count callback is not called.
            _som.Text = Vt("Laden lukte niet: ") & uitzondering.Message
        End Try
    End Function

End Class
