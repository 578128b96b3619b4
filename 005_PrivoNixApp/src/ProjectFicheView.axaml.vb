' Small helper classes nested in ProjectFicheView, each holding the fields and handlers that one
' part of the project sheet needs, so they can be wired up as event handlers or delegates.
' Handlers reach back into the view through an Owner or View field for its _diensten services and
' _id, so those fields must be set before any handler runs. Lazy tabs build their content on first
' selection. A chain of filter classes narrows grid rows by search words. The cost handlers change
' the project's cost lines and then refill the list through VulKostenAsync.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports PrivoNix.Projecten

Partial Public Class ProjectFicheView
    Inherits UserControl

    Partial Friend NotInheritable Class AddProjectTabHandler
        Public Owner As ProjectFicheView
        Public Tabs As TabControl
        Public Project As ProjectKort

        Friend Async Sub AddProjectTab()
            ' Adds a "project" tab for this view's _id, with Owner.AsControl passed as the
            ' delegate that builds its content.
            Await EigenTabbladen.VoegToeAsync(Owner._diensten, Tabs, "project", Nothing, Owner._id, AddressOf Owner.AsControl)
        End Sub

        Friend Async Sub OpenMaintenanceContract(s As Object, e As RoutedEventArgs)
            Dim errorMessage As String = ""
            Try
                ' The result pair carries a navigation target in Item2 or, when that is Nothing, a
                ' message in Item1.
                Dim resultaat = Await NaarOnderhoudscontract.DoeAsync(Owner, Owner._diensten, "project", Project.Id)
                If resultaat.Item2 IsNot Nothing Then
                    Owner._diensten.Ga(resultaat.Item2)
                Else
                    errorMessage = resultaat.Item1
                End If
            Catch ex As Exception
                ' Failures are only recorded here, so that a single dialog is awaited after the
                ' Try block for both error paths.
                errorMessage = VertaalFuncties.Vt("Lukte niet: ") & ex.Message
            End Try
            ' An empty message means navigation went ahead; if Item2 is Nothing and Item1 is
            ' empty, no dialog appears either.
            If errorMessage <> "" Then
                Await Dialoog.VraagAsync(Owner, "Naar het onderhoudscontract", errorMessage, {"OK"})
            End If
        End Sub

    End Class

    Friend NotInheritable Class LazyTabState
        Public TabItem As TabItem
        Public IsLoaded As Boolean
        Public Host As ContentControl
        Public ContentFactory As Func(Of Task(Of Control))

        Friend Async Sub OnTabSelectionChanged(s As Object, e As AvaloniaPropertyChangedEventArgs)
            ' The handler sees every property change, so it filters for IsSelected turning true,
            ' and it does nothing once content has been loaded.
            If e.Property IsNot Avalonia.Controls.TabItem.IsSelectedProperty OrElse Not Me.TabItem.IsSelected OrElse IsLoaded Then Return
            ' The flag is set before the await, so reselecting the tab while the factory is still
            ' running does not start a second load.
            IsLoaded = True
            Try
                Host.Content = Await ContentFactory.Invoke()
            Catch ex As Exception
                ' On failure the host shows a muted error text instead of the content; IsLoaded
                ' stays True, so later selections do not retry.
                Host.Content = Kaart.CreateTextBlock(VertaalFuncties.Vt("Laden mislukt: ") & ex.Message, {"Muted"})
            End Try
        End Sub
    End Class

    Friend NotInheritable Class MedewerkerMapper
        Public HideCost As Boolean

        Friend Function FormatRow(m As (String, Double, Double)) As (String, Double, String)
            ' The first number passes through unchanged; the second becomes a short euro string,
            ' or an empty string when HideCost is set.
            Return (m.Item1, m.Item2, If(HideCost, "", Fmt.EuroKort(m.Item3)))
        End Function
    End Class

    Friend NotInheritable Class MonthFilterClosure
        Public Month As Date
        Public MonthPredicate As Func(Of ProjectMaand, Boolean)

        ''' <summary>
        ''' Copies only Month; MonthPredicate stays Nothing, and a Nothing source leaves Month at
        ''' its default.
        ''' </summary>
        Public Sub New(other As MonthFilterClosure)
            If other IsNot Nothing Then
                Month = other.Month
            End If
        End Sub

        Friend Function MatchesMonth(x As ProjectMaand) As Boolean
            ' Full Date equality, so the time part must match as well as the month.
            Return x.Maand = Month
        End Function
    End Class

    Friend NotInheritable Class DetailsLayout
        Public Project As ProjectKort
        Public DetailGrid As Grid
        Public IsEditable As Boolean

        Friend Function MatchesStatus(x As (Integer, String)) As Boolean
            ' Compares the integer half of an (id, text) pair with the project's status code; the
            ' text half is ignored.
            Return x.Item1 = Project.StatusCode
        End Function

        Friend Function MatchesProjectLeader(x As (Integer, String)) As Boolean
            Return x.Item1 = Project.ProjectleiderId
        End Function

        ''' <summary>
        ''' Each field takes two grid rows in column kol: the label in rij and the control in rij +
        ''' 1, so the next field starts at rij + 2.
        ''' </summary>
        Friend Sub AddField(label As String, uitleg As String, c As Control, kol As Integer, rij As Integer)
            Dim lbl = Kaart.CreateTextBlock(label, {"FieldLabel"})
            ToolTip.SetTip(lbl, uitleg)
            Grid.SetColumn(lbl, kol)
            Grid.SetRow(lbl, rij)
            DetailGrid.Children.Add(lbl)
            c.Margin = New Thickness(0, 2, 0, 8)
            ' Edit rights are applied per control here, so a control added to DetailGrid without
            ' this method does not follow IsEditable.
            c.IsEnabled = IsEditable
            Grid.SetColumn(c, kol)
            Grid.SetRow(c, rij + 1)
            DetailGrid.Children.Add(c)
        End Sub
    End Class

    Friend NotInheritable Class ColorAssignment
        Public Colors As String()

        Friend Function AssignColor(v As (String, Double, Double), i As Integer) As (String, String, Double)
            ' The index wraps around the palette, so with three colours, item 4 gets Colors(1);
            ' Colors must hold at least one entry.
            Return (v.Item1, Colors(i Mod Colors.Length), v.Item2)
        End Function
    End Class

    Friend NotInheritable Class FilteredGrid(Of T)
        Public SearchBox As TextBox
        Public Items As List(Of T)
        Public TextSelector As Func(Of T, String)
        Public Grid As DataGrid
        Public SummaryText As TextBlock
        Public Summarizer As Func(Of List(Of T), String)
        Public Refresh As NoArgAction

        Friend Sub ApplyFilter()
            Dim filter As New WordFilter(Of T)
            filter.Owner = Me
            ' Null text counts as empty, and repeated spaces give no empty words; with no words,
            ' All is true and every row is shown.
            filter.Words = If(SearchBox.Text, "").Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim gefilterd = Items.Where(AddressOf filter.MatchesAllWords).ToList()
            Me.Grid.ItemsSource = gefilterd
            SummaryText.Text = Summarizer.Invoke(gefilterd)
        End Sub

        Friend Sub OnSearchTextChanged(s As Object, e As TextChangedEventArgs)
            ' Goes through the Refresh delegate rather than calling ApplyFilter directly, so the
            ' owner decides what a refresh does.
            Refresh.Invoke()
        End Sub
    End Class

    Friend NotInheritable Class WordFilter(Of T)
        Public Words As String()
        Public Owner As FilteredGrid(Of T)

        Friend Function MatchesAllWords(r As T) As Boolean
            Dim rijFilter As New RowWordFilter(Of T)
            rijFilter.Filter = Me
            rijFilter.Row = r
            ' A row is kept only when its text holds each word, in any order and ignoring case;
            ' for example, "kabel jan" needs both "kabel" and "jan".
            Return Words.All(AddressOf rijFilter.ContainsWord)
        End Function
    End Class

    Friend NotInheritable Class RowWordFilter(Of T)
        Public Row As T
        Public Filter As WordFilter(Of T)

        Friend Function ContainsWord(w As String) As Boolean
            Return Filter.Owner.TextSelector.Invoke(Row).Contains(w, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    Friend NotInheritable Class CostsTab
        Public StatusText As TextBlock
        Public CostGrid As DataGrid
        Public View As ProjectFicheView

        Friend Async Sub OnShowCostsClicked(s As Object, e As RoutedEventArgs)
            Dim resultaat = Await KostenIngeven.ToonAsync(View, View._diensten, View._id)
            ' A non-empty Item2 is an error and wins over the count; a count of zero changes
            ' nothing.
            If resultaat.Item2 <> "" Then
                StatusText.Text = resultaat.Item2
            ElseIf resultaat.Item1 > 0 Then
                Await View.VulKostenAsync(VertaalFuncties.VtF($"{resultaat.Item1} kostlijn(en) op het project gezet."))
            End If
        End Sub

        Friend Async Sub OnRemoveCostClicked(s As Object, e As RoutedEventArgs)
            Dim selectedLine = TryCast(CostGrid.SelectedItem, ProjectKostLijn)
            If selectedLine Is Nothing Then
                StatusText.Text = "Kies eerst een kostlijn."
                Return
            End If
            ' Lines that are not handmatig are not removed from here; the message names their
            ' Vt-translated source instead.
            If Not selectedLine.Handmatig Then
                StatusText.Text = VertaalFuncties.VtF($"Deze kostlijn komt van {VertaalFuncties.Vt(selectedLine.Bron).ToLower()} of is al gefactureerd: verwijderen kan enkel daar of in TALTENIX.")
                Return
            End If
            Dim keuze = Await Dialoog.VraagAsync(View, "Kostlijn verwijderen", VertaalFuncties.VtF($"{selectedLine.Omschrijving} ({Fmt.Euro(selectedLine.Kost)}) van het project verwijderen?"), {"Annuleren", "Verwijderen"})
            ' Index 1 is "Verwijderen"; "Annuleren" or any other result stops here.
            If keuze <> 1 Then Return
            Dim fout = Await View._diensten.Projecten.KostVerwijderenAsync(View._id, selectedLine.Id)
            ' An empty string from the service means the removal succeeded, and the list is then
            ' refilled with a status message.
            If fout <> "" Then
                StatusText.Text = VertaalFuncties.Vt(fout)
                Return
            End If
            Await View.VulKostenAsync("Kostlijn verwijderd.")
        End Sub
    End Class

    Friend NotInheritable Class HoursSummarizer
        Public HideCosts As Boolean

        Friend Function Summarize(l As List(Of ProjectUurLijn)) As String
            ' Produces, for example, "3 lijnen · 7.5 uren · kost …" with the hours at one decimal;
            ' the cost part is left out when HideCosts is set.
            Return VertaalFuncties.VtF($"{l.Count} lijnen · {l.Sum(Function(r) r.Uren):N1} uren") &
                If(Not HideCosts, VertaalFuncties.VtF($" · kost {Fmt.Euro(l.Sum(Function(r) r.Kost))}"), "")
        End Function
    End Class

    Partial Friend NotInheritable Class DocumentsClosure
        Public DocumentGrid As DataGrid
        Public Refresh As NoArgAction
        Public Owner As ProjectFicheView
    End Class

End Class
