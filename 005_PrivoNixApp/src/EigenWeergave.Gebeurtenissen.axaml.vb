' The code connects the view's toolbar buttons to its asynchronous operations, and holds small
' helper classes that carry captured state into event handlers, column templates and LINQ
' callbacks. Most helpers keep a reference back to the owning EigenWeergave, change its
' `_instelling`, and then call `NaFilter` to rebuild the rows or `Bewaar` to persist.
' `LoadResultContext` turns raw rows into table rows with formatted texts, and `FilterClosure`
' later tests those texts. The grouping and totals helpers share one `GroupFlyoutClosure` for the
' group name and the owner.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Templates
Imports Avalonia.Data
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Data
Imports PrivoNix.Lijsten
Imports Velopack

Partial Public Class EigenWeergave
    Inherits UserControl

    ''' <summary>
    ''' The handler is an Async Sub because it is an event handler and must return nothing. Control
    ''' goes back to the UI loop at the first Await, and the click handler never sees any exception
    ''' from the task.
    ''' </summary>
    Private Async Sub OnNieuweWeergaveClick(s As Object, e As RoutedEventArgs)
        Await NieuweWeergaveAsync(False)
    End Sub

    Private Async Sub OnHernoemClick(s As Object, e As RoutedEventArgs)
        Await HernoemAsync()
    End Sub

    ''' <summary>
    ''' This handler calls the same operation as the new-view button, but passes True for the copy
    ''' variant.
    ''' </summary>
    Private Async Sub OnNieuweWeergaveCopyClick(s As Object, e As RoutedEventArgs)
        Await NieuweWeergaveAsync(True)
    End Sub

    Private Async Sub OnVerwijderClick(s As Object, e As RoutedEventArgs)
        Await VerwijderAsync()
    End Sub

    Private Async Sub OnExportInstellenClick(s As Object, e As RoutedEventArgs)
        Await ExportInstellenAsync()
    End Sub

    Private Async Sub OnExcelClick(s As Object, e As RoutedEventArgs)
        Await ExcelAsync()
    End Sub

    ''' <summary>
    ''' The shared delegate fields start as Nothing. Instance is the one shared object whose
    ''' instance methods below match the signatures of several of these fields.
    ''' </summary>
    <Serializable>
    Friend NotInheritable Class DelegateCache
        Public Shared ReadOnly Instance As New DelegateCache()
        Public Shared KolomKeySelector As Func(Of WeergaveKolom, String)
        Public Shared TupleLabelSelector As Func(Of (String, String, Func(Of Date?)), String)
        Public Shared RowKeySelector As Func(Of Object, String)
        Public Shared KeuzeKeySelector As Func(Of WeergaveKolomKeuze, String)
        Public Shared TextWidthMeasure As SizeFunc(Of String, Typeface, Double, Double)
        Public Shared ColumnSetFilter As Func(Of (Integer, HashSet(Of String)), Boolean)
        Public Shared IndexPredicate As Func(Of Integer, Boolean)
        Public Shared RowTupleComparison As Comparison(Of (String, Object, Integer))
        Public Shared RowTupleLabelSelector As Func(Of (String, Object, Integer), String)
        Public Shared CheckedTupleFilter As Func(Of (String, CheckBox), Boolean)
        Public Shared CheckBoxTupleNameFilter As Func(Of (String, CheckBox), Boolean)
        Public Shared CheckBoxTupleActiveFilter As Func(Of (String, CheckBox), Boolean)
        Public Shared CheckBoxTupleLabel As Func(Of (String, CheckBox), String)
        Public Shared RowTupleTextSelector As Func(Of (String, Object, Integer), String)
        Public Shared KeuzeLabelSelector As Func(Of WeergaveKolomKeuze, String)
        Public Shared KeuzeHeaderSelector As Func(Of WeergaveKolomKeuze, String)
        Public Shared KeuzeWidthSelector As Func(Of WeergaveKolomKeuze, Double)
        Public Shared TaggedColumnFilter As Func(Of DataGridColumn, Boolean)
        Public Shared ColumnDisplayIndexSelector As Func(Of DataGridColumn, Integer)
        Public Shared ColumnChoiceSelector As Func(Of DataGridColumn, WeergaveKolomKeuze)
        Public Shared KolomVisibleFilter As Func(Of WeergaveKolom, Boolean)
        Public Shared KolomChoiceSelector As Func(Of WeergaveKolom, WeergaveKolomKeuze)
        Public Shared InstellingNameSelector As Func(Of WeergaveInstelling, String)
        Public Shared GeplandeExportLabelSelector As Func(Of GeplandeExport, String)
        Public Shared ColumnVisibleFilter As Func(Of DataGridColumn, Boolean)
        Public Shared ColumnOrderSelector As Func(Of DataGridColumn, Integer)
        Public Shared KolomWidthFilter As Func(Of (WeergaveKolom, Integer, Double), Boolean)
        Public Shared KolomValueSelector As Func(Of (WeergaveKolom, Integer, Double), Object)
        Public Shared KolomWidthSelector As Func(Of (WeergaveKolom, Integer, Double), Double)
        Public Shared CharPredicate As Func(Of Char, Boolean)
        Public Shared InstellingPredicate As Predicate(Of WeergaveInstelling)
        Public Shared GroupTagFilter As Func(Of Control, Boolean)
        Public Shared RowEventHandler As EventHandler(Of DataGridRowEventArgs)
        Public Shared KeuzeTooltipSelector As Func(Of WeergaveKolomKeuze, String)
        Public Shared SoortIndexFilter As Func(Of (Integer, WeergaveSoort), Boolean)
        Public Shared SoortIndexSelector As Func(Of (Integer, WeergaveSoort), Integer)
        Public Shared IndexFilter As Func(Of Integer, Boolean)

        Friend Function SelectKolomKey(k As WeergaveKolom) As String
            Return k.Sleutel
        End Function

        ''' <summary>
        ''' The second tuple item is the label; the date function in the third item is not read
        ''' here.
        ''' </summary>
        Friend Function SelectTupleLabel(p As (String, String, Func(Of Date?))) As String
            Return p.Item2
        End Function

        ''' <summary>
        ''' TryCast gives Nothing for any object that is not a WeergaveTabelRij, and ?. then returns
        ''' Nothing instead of throwing.
        ''' </summary>
        Friend Function SelectRowKey(r As Object) As String
            Return TryCast(r, WeergaveTabelRij)?.Sleutel
        End Function

        Friend Function SelectKeuzeKey(k As WeergaveKolomKeuze) As String
            Return k.Sleutel
        End Function

        ''' <summary>
        ''' Only the Width of the laid-out text is used, so the brush has no effect on the result;
        ''' culture and font size do affect it.
        ''' </summary>
        Friend Function MeasureTextWidth(t As String, tf As Typeface, grootte As Double) As Double
            Return New FormattedText(t, EigenWeergave.BelgianCulture, FlowDirection.LeftToRight, tf, grootte, Brushes.Black).Width
        End Function

        ''' <summary>
        ''' IsChecked is a nullable Boolean, so an indeterminate box (Nothing) counts as unchecked.
        ''' </summary>
        Friend Function IsTupleChecked(v As (String, CheckBox)) As Boolean
            Return v.Item2.IsChecked.GetValueOrDefault()
        End Function

        Friend Function SelectCheckBoxLabel(v As (String, CheckBox)) As String
            Return v.Item1
        End Function

        Friend Function SelectTupleFirst(x As (String, Object, Integer)) As String
            Return x.Item1
        End Function

        ''' <summary>
        ''' This returns the key, just as SelectKeuzeKey and SelectKeuzeHeader do.
        ''' </summary>
        Friend Function SelectKeuzeLabel(k As WeergaveKolomKeuze) As String
            Return k.Sleutel
        End Function

        Friend Function SelectKeuzeHeader(k As WeergaveKolomKeuze) As String
            Return k.Sleutel
        End Function

        Friend Function SelectKeuzeWidth(k As WeergaveKolomKeuze) As Double
            Return k.Breedte
        End Function

        ''' <summary>
        ''' A column with a Nothing tag, or with a tag of any other type, gives False.
        ''' </summary>
        Friend Function IsTaggedColumn(c As DataGridColumn) As Boolean
            Return TypeOf c.Tag Is String
        End Function

        Friend Function SelectColumnDisplayIndex(c As DataGridColumn) As Integer
            Return c.DisplayIndex
        End Function

        ''' <summary>
        ''' An index of -1 fails this test, while 0 and above pass.
        ''' </summary>
        Friend Function IsTupleIndexNonNegative(k As (WeergaveKolom, Integer, Double)) As Boolean
            Return k.Item2 >= 0
        End Function

        ''' <summary>
        ''' The shared Object.Equals is used, so a control with a Nothing tag gives False instead of
        ''' throwing.
        ''' </summary>
        Friend Function IsGroupTagged(c As Control) As Boolean
            Return Equals(c.Tag, GroepMerk)
        End Function

    End Class

    ''' <summary>
    ''' One instance belongs to one group choice in the flyout. The totals and collapse helpers
    ''' reach the owner and the group name through it.
    ''' </summary>
    Friend NotInheritable Class GroupFlyoutClosure
        Public Flyout As Flyout
        Public ClearGroup As Boolean
        Public GroupName As String
        Public Owner As EigenWeergave
        Public GroupNameMatcher As Predicate(Of String)

        Friend Sub ApplyGroupSelection(s As Object, e As RoutedEventArgs)
            Flyout.Hide()
            ' When ClearGroup is set, an empty string is stored instead of GroupName, which
            ' removes the grouping.
            Owner._instelling.Groeperen = If(ClearGroup, "", GroupName)
            ' The collapse state is reset before NaFilter runs, so the regrouped rows start from
            ' the saved GroepenDicht default and not from groups that were closed under the old
            ' grouping.
            Owner._dicht.Clear()
            Owner._startDicht = Owner._instelling.GroepenDicht
            Owner.NaFilter()
        End Sub

        ''' <summary>
        ''' The comparison ignores case, so "Klant" matches a GroupName of "klant".
        ''' </summary>
        Friend Function MatchesGroupName(k As String) As Boolean
            Return String.Equals(k, GroupName, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    Friend NotInheritable Class ExpandToggleContext
        Public CollapseCheckBox As CheckBox
        Public GroupContext As GroupFlyoutClosure

        ''' <summary>
        ''' This only stores the setting and saves it; it does not call NaFilter, so the rows shown
        ''' are not rebuilt here.
        ''' </summary>
        Friend Sub OnCollapseChecked(s As Object, e As RoutedEventArgs)
            GroupContext.Owner._instelling.GroepenDicht = CollapseCheckBox.IsChecked.GetValueOrDefault()
            GroupContext.Owner.Bewaar()
        End Sub
    End Class

    Friend NotInheritable Class TotalenClosure
        Public TotalenCheckBox As CheckBox
        Public GroupContext As GroupFlyoutClosure

        Friend Sub ToggleTotal(s As Object, e As RoutedEventArgs)
            Dim totalen As List(Of String) = GroupContext.Owner._instelling.Totalen
            ' The predicate is created on the first toggle and reused on later ones.
            If GroupContext.GroupNameMatcher Is Nothing Then
                GroupContext.GroupNameMatcher = AddressOf GroupContext.MatchesGroupName
            End If
            ' Every entry equal to the group name, ignoring case, is removed first. The name is
            ' then added once if the box is checked. For example, ["Klant","klant","Regio"] with
            ' the box checked becomes ["Regio","Klant"], and with it unchecked becomes ["Regio"].
            totalen.RemoveAll(GroupContext.GroupNameMatcher)
            If TotalenCheckBox.IsChecked.GetValueOrDefault() Then
                GroupContext.Owner._instelling.Totalen.Add(GroupContext.GroupName)
            End If
            GroupContext.Owner.NaFilter()
        End Sub
    End Class

    Friend NotInheritable Class ColumnPlacementClosure
        Public ColumnGrid As Grid

        ''' <summary>
        ''' The grid column is set as an attached property before the control joins the grid's
        ''' children.
        ''' </summary>
        Friend Sub PlaceColumn(c As Control, i As Integer)
            Grid.SetColumn(c, i)
            ColumnGrid.Children.Add(c)
        End Sub
    End Class

    Friend NotInheritable Class LoadResultContext
        Public SoortTypes As WeergaveSoort()
        Public FormatCellSelector As Func(Of Object, Integer, String)

        ''' <summary>
        ''' Teksten runs parallel to Waarden. The text at index i is formatted with SoortTypes(i),
        ''' so SoortTypes needs at least as many entries as the row has values.
        ''' </summary>
        Friend Function CreateTableRow(r As WeergaveRij) As WeergaveTabelRij
            Dim rij As New WeergaveTabelRij With {.Sleutel = r.Sleutel, .Waarden = r.Waarden}
            Dim waarden As Object() = r.Waarden
            If FormatCellSelector Is Nothing Then
                ' This uses the Select overload that passes the index, so each value is formatted
                ' by the type of its own column. The lambda is built once per context.
                FormatCellSelector = Function(v As Object, i As Integer) EigenWeergave.Opmaak(v, SoortTypes(i))
            End If
            rij.Teksten = waarden.Select(FormatCellSelector).ToArray()
            Return rij
        End Function
    End Class

    Friend NotInheritable Class KeyMatchClosure
        Public KeyName As String

        Friend Function MatchesKey(k As String) As Boolean
            Return String.Equals(k, KeyName, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    Friend NotInheritable Class ColumnContext
        Public ControlKey As String
        Public AlignRight As Boolean
        Public BindingPath As String
        Public Owner As EigenWeergave

        ''' <summary>
        ''' The copy constructor takes the key, the alignment and the path; Owner is not copied and
        ''' stays Nothing until it is set.
        ''' </summary>
        Public Sub New(other As ColumnContext)
            If other IsNot Nothing Then
                ControlKey = other.ControlKey
                AlignRight = other.AlignRight
                BindingPath = other.BindingPath
            End If
        End Sub

        ''' <summary>
        ''' The header template ignores its data and name scope and always builds the header for
        ''' ControlKey through Owner.Kop.
        ''' </summary>
        Friend Function BuildControl(h As Object, ns As INameScope) As Control
            Return Owner.Kop(ControlKey)
        End Function

        ''' <summary>
        ''' Each cell builds a fresh TextBlock. Its text is bound to BindingPath on the row's data
        ''' context, and long text is cut with an ellipsis inside a 10-unit margin on each side.
        ''' </summary>
        Friend Function BuildCell(r As Object, ns As INameScope) As Control
            Dim tekst As New TextBlock()
            tekst.VerticalAlignment = VerticalAlignment.Center
            tekst.TextTrimming = TextTrimming.CharacterEllipsis
            tekst.Margin = New Thickness(10, 0, 10, 0)
            tekst.HorizontalAlignment = If(AlignRight, HorizontalAlignment.Right, HorizontalAlignment.Left)
            tekst.Bind(TextBlock.TextProperty, New Binding(BindingPath, BindingMode.Default))
            Return tekst
        End Function
    End Class

    Friend NotInheritable Class FilterMenuClosure
        Public FilterButton As Button
        Public FilterValue As String
        Public Owner As EigenWeergave

        Friend Sub OnFilterClick(s As Object, e As RoutedEventArgs)
            Owner.FilterMenu(FilterButton, FilterValue)
        End Sub
    End Class

    Friend NotInheritable Class FilterClosure
        Public SkipKey As String
        Public ActiveFilters As List(Of (Integer, HashSet(Of String)))
        Public SearchText As String
        Public SearchColumns As Integer()

        ''' <summary>
        ''' Only references are copied, so the new instance shares the same ActiveFilters list and
        ''' SearchColumns array with the other one.
        ''' </summary>
        Public Sub New(other As FilterClosure)
            If other IsNot Nothing Then
                SkipKey = other.SkipKey
                ActiveFilters = other.ActiveFilters
                SearchText = other.SearchText
                SearchColumns = other.SearchColumns
            End If
        End Sub

        ''' <summary>
        ''' The key given by SkipKey is left out, ignoring case; every other key passes.
        ''' </summary>
        Friend Function IsKeyNotSkipped(f As KeyValuePair(Of String, List(Of String))) As Boolean
            Return Not String.Equals(f.Key, SkipKey, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' A row must pass every column filter, and then at least one search column must contain
        ''' the search text. For example, with a filter {"Gent"} on column 2 and search "an" over
        ''' columns 0 and 1, a row ["Jan","X","Gent"] passes, but ["Piet","X","Gent"] fails.
        ''' </summary>
        Friend Function MatchesRow(r As WeergaveTabelRij) As Boolean
            For Each filter As (Integer, HashSet(Of String)) In ActiveFilters
                Dim tekst As String = r.Teksten(filter.Item1)
                ' Empty cell text is looked up as Leeg, so a filter set can select blank cells
                ' through that value.
                If Not filter.Item2.Contains(If(tekst = "", EigenWeergave.Leeg, tekst)) Then
                    Return False
                End If
            Next
            ' In VB a Nothing string equals "", so both an empty and a missing search text let the
            ' row pass.
            If SearchText = "" Then
                Return True
            End If
            For Each kolom As Integer In SearchColumns
                ' The match is a substring search that ignores case, so "an" matches "Jan" and
                ' "ANTWERPEN".
                If r.Teksten(kolom).IndexOf(SearchText, StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Return True
                End If
            Next
            Return False
        End Function
    End Class
End Class
