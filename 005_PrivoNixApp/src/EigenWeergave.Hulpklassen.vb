' Small helper classes nested in EigenWeergave carry state into lambdas and event handlers for
' exporting, searching, grouping and the group context menu. ExcelExport turns the view's column
' tuples and table rows into a worksheet, and RowContext picks each cell's value out of the row.
' GroupMenuBuilder rebuilds the grouping entries each time the context menu opens, and gives a
' GroupToggleHandler the group of the selected header row. GroupingState builds summary rows.
' GroupByState orders groups using the group column of the GroupingState held in its
' SummaryContext. Several copy constructors leave fields such as View, Builder and SummaryContext
' unset, so callers must set those in an object initializer.
Imports System.ComponentModel

Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Controls.Templates
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Markup.Xaml.Templates
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Data
Imports PrivoNix.Lijsten

Partial Public Class EigenWeergave
    Inherits UserControl

    Friend NotInheritable Class ExcelExport
        ''' <summary>
        ''' Each tuple holds a column, its index into a row's Waarden and Teksten, and a width. The
        ''' sheet width is that width divided by 7.5 and clamped to 8–60: 300 gives 40, 30 gives 8
        ''' and 600 gives 60.
        ''' </summary>
        Public Kolommen As List(Of (WeergaveKolom, Integer, Double))
        Public Tabel As List(Of WeergaveTabelRij)
        Public ExportName As String
        Public View As EigenWeergave

        ''' <summary>
        ''' Writes a header row and then one sheet row per table row, all in the same column order.
        ''' It then saves the file under the temp folder and returns the full path.
        ''' </summary>
        Friend Function ExportToExcel() As String
            Dim bestand As New ExcelBestand
            Dim b = bestand.NieuwBlad(View._instelling.Naam)
            b.Rijen.Add(Kolommen.Select(Function(k) CObj(Vt(k.Item1.Titel))).ToArray)
            For Each rij In Tabel
                ' A fresh RowContext is made for each row, so GetCellValue reads that row only.
                Dim context As New RowContext(Nothing) With {.Row = rij}
                b.Rijen.Add(Kolommen.Select(Function(k) context.GetCellValue(k)).ToArray)
            Next
            b.Breedtes.AddRange(Kolommen.Select(Function(k) Math.Min(60.0, Math.Max(8.0, k.Item3 / 7.5))))

            Dim uitvoerMap As String = IO.Path.Combine(IO.Path.GetTempPath, "PrivoNix export")
            ' CreateDirectory does nothing when the folder already exists, so repeated exports
            ' reuse it.
            IO.Directory.CreateDirectory(uitvoerMap)
            ' Characters not allowed in file names are dropped and the rest is trimmed. The
            ' timestamp suffix keeps exports of the same view apart unless they fall within the
            ' same second.
            Dim uitvoerNaam As String = New String(ExportName.Where(Function(c As Char) Not IO.Path.GetInvalidFileNameChars.Contains(c)).ToArray).Trim
            Dim p = IO.Path.Combine(uitvoerMap, $"{uitvoerNaam} {Now:yyyy-MM-dd HHmmss}.xlsx")
            bestand.Bewaar(p)
            Return p
        End Function
    End Class

    Friend NotInheritable Class RowContext
        Public Row As WeergaveTabelRij

        Public Sub New(other As RowContext)
            If other IsNot Nothing Then
                Row = other.Row
            End If
        End Sub

        ''' <summary>
        ''' A Nothing value gives an empty cell whatever the column kind. Booleans become "ja" or an
        ''' empty string. Text columns take the formatted text at the same index instead of the raw
        ''' value, and other kinds pass the raw value through.
        ''' </summary>
        Friend Function GetCellValue(k As (WeergaveKolom, Integer, Double)) As Object
            Dim t = Row.Waarden(k.Item2)
            If t Is Nothing Then
                Return Nothing
            ElseIf k.Item1.Soort = WeergaveSoort.Waarheid Then
                Return If(Convert.ToBoolean(t, BelgianCulture), "ja", "")
            ElseIf k.Item1.Soort = WeergaveSoort.Tekst Then
                Return Row.Teksten(k.Item2)
            Else
                Return t
            End If
        End Function
    End Class

    Friend NotInheritable Class PeriodeCodeMatch
        Public SearchText As String

        Public Sub New()
        End Sub

        Friend Function MatchesSearch(p As (String, String, Func(Of Date?))) As Boolean
            ' A null SearchText is treated as empty, so it matches only an empty first element.
            Return p.Item1 = If(SearchText, "")
        End Function
    End Class

    Friend NotInheritable Class ActiveNameMatch
        Public SettingName As String

        Public Sub New()
        End Sub

        Friend Function MatchesSettingName(w As WeergaveInstelling) As Boolean
            Return w.Naam = SettingName
        End Function
    End Class

    Friend NotInheritable Class GroupMenuBuilder
        Public TargetMenu As ContextMenu
        Public View As EigenWeergave

        ''' <summary>
        ''' Only TargetMenu is copied; View must be set before the menu opens.
        ''' </summary>
        Public Sub New(other As GroupMenuBuilder)
            If other IsNot Nothing Then
                TargetMenu = other.TargetMenu
            End If
        End Sub

        ''' <summary>
        ''' This runs on every opening. Items tagged GroepMerk from the previous opening are removed
        ''' first, so the group entries do not pile up.
        ''' </summary>
        Friend Sub OnContextMenuOpening(s As Object, e As CancelEventArgs)
            ' ToList takes a snapshot, so removing items from the menu does not disturb the
            ' enumeration.
            For Each i In TargetMenu.Items.OfType(Of Control)().Where(Function(c) Object.Equals(c.Tag, GroepMerk)).ToList()
                TargetMenu.Items.Remove(i)
            Next
            ' Group entries are added only when the view has a group column, that is, an index of
            ' 0 or more.
            If View.GroepKolomIndex() >= 0 Then
                Dim a As New List(Of Control)
                Dim b = TryCast(View._grid.SelectedItem, WeergaveTabelRij)
                ' Only a selected row with Soort GroepsKopRij gets the single-group item. Its handler keeps
                ' the group name as it was when the menu opened.
                If b IsNot Nothing AndAlso b.Soort = GroepsKopRij Then
                    Dim toggle As New GroupToggleHandler(Nothing) With {.Builder = Me, .GroupName = b.Groep}
                    Dim k = If(toggle.GroupName = Leeg, Vt(Leeg), toggle.GroupName)
                    ' The header depends on whether the group is currently listed in _dicht: a
                    ' closed group offers to open, an open one offers to close.
                    Dim l As New MenuItem With {
                        .Tag = GroepMerk,
                        .Header = If(View._dicht.Contains(toggle.GroupName),
                                     VtF($"Groep ‘{k}’ openklappen"),
                                     VtF($"Groep ‘{k}’ dichtklappen"))}
                    AddHandler l.Click, AddressOf toggle.OnGroupToggleClick
                    a.Add(l)
                End If
                Dim d As New MenuItem With {.Header = "Alle groepen dichtklappen", .Tag = GroepMerk}
                ToolTip.SetTip(d, "Ook: Ctrl+klik op een kopregel. De weergave opent voortaan dichtgeklapt.")
                AddHandler d.Click, Sub(x, y) View.AllesKlappen(True)
                Dim f As New MenuItem With {.Header = "Alle groepen openklappen", .Tag = GroepMerk}
                ToolTip.SetTip(f, "Ook: Ctrl+klik op een kopregel. De weergave opent voortaan opengeklapt.")
                AddHandler f.Click, Sub(x, y) View.AllesKlappen(False)
                Dim g As New MenuItem With {
                    .Header = "Weergave dichtgeklapt openen",
                    .Tag = GroepMerk,
                    .ToggleType = MenuItemToggleType.CheckBox,
                    .IsChecked = View._instelling.GroepenDicht}
                ToolTip.SetTip(g, "Bij het openen van deze weergave staan alle groepen dicht: meteen de totalen per groep in beeld.")
                ' Flips the stored choice to open the view collapsed, and saves the setting
                ' straight away.
                AddHandler g.Click, Sub(x, y)
                                        View._instelling.GroepenDicht = Not View._instelling.GroepenDicht
                                        View.Bewaar()
                                    End Sub
                a.Add(d)
                a.Add(f)
                a.Add(g)
                a.Add(New Separator With {.Tag = GroepMerk})
                ' Inserting at indices 0, 1, 2 and so on puts the new entries at the top of the
                ' menu in list order. They sit ahead of the existing items, with the separator
                ' last.
                For o = 0 To a.Count - 1
                    TargetMenu.Items.Insert(o, a(o))
                Next
            End If
        End Sub
    End Class

    Friend NotInheritable Class GroupToggleHandler
        Public GroupName As String
        Public Builder As GroupMenuBuilder

        Public Sub New(other As GroupToggleHandler)
            If other IsNot Nothing Then
                GroupName = other.GroupName
            End If
        End Sub

        ''' <summary>
        ''' Builder must be set, because the constructor copies only GroupName.
        ''' </summary>
        Friend Sub OnGroupToggleClick(x As Object, y As RoutedEventArgs)
            Builder.View.WisselGroep(GroupName)
        End Sub
    End Class

    Friend NotInheritable Class GroupIndexState
        Public ColumnIndex As Integer

        Public Sub New()
        End Sub

        Friend Function GetGroupValue(r As WeergaveTabelRij) As String
            Return GroepWaarde(r, ColumnIndex)
        End Function
    End Class

    Friend NotInheritable Class GroupRowFilter
        Public GroupName As String

        Public Sub New()
        End Sub

        Friend Function IsGroupRow(r As WeergaveTabelRij) As Boolean
            ' Matches only the header row of the named group, not the data rows inside it.
            Return r.Soort = GroepsKopRij AndAlso r.Groep = GroupName
        End Function
    End Class

    Friend NotInheritable Class GroupingState
        Public ColumnKeys As List(Of String)
        Public HiddenColumns As HashSet(Of Integer)
        Public GroupColumn As Integer
        Public ColumnCount As Integer
        ''' <summary>
        ''' Each pair holds the index of a column to sum and the WeergaveSoort used to format that
        ''' sum.
        ''' </summary>
        Public AggregateColumns As List(Of (Integer, WeergaveSoort))
        Public LabelColumn As Integer

        ''' <summary>
        ''' The lists and the set are assigned by reference, so both instances share the same
        ''' objects.
        ''' </summary>
        Public Sub New(other As GroupingState)
            If other IsNot Nothing Then
                ColumnKeys = other.ColumnKeys
                HiddenColumns = other.HiddenColumns
                GroupColumn = other.GroupColumn
                ColumnCount = other.ColumnCount
                AggregateColumns = other.AggregateColumns
                LabelColumn = other.LabelColumn
            End If
        End Sub

        Friend Function ContainsColumn(k As String) As Boolean
            Return ColumnKeys.Contains(k, StringComparer.OrdinalIgnoreCase)
        End Function

        Friend Function IsVisibleColumn(i As Integer) As Boolean
            ' Negative indices count as not visible.
            Return i >= 0 AndAlso Not HiddenColumns.Contains(i)
        End Function

        Friend Function IsNotGroupColumn(i As Integer) As Boolean
            Return Not (i = GroupColumn)
        End Function

        Friend Function BuildSummaryRow(soort As Integer, groep As String, label As String, rijen As IEnumerable(Of WeergaveTabelRij)) As WeergaveTabelRij
            Dim teksten = Enumerable.Repeat("", ColumnCount).ToArray
            Dim waarden(ColumnCount - 1) As Object
            For Each kolom In AggregateColumns
                Dim som = 0.0
                ' rijen is enumerated once per aggregate column.
                For Each rij In rijen
                    Dim w = rij.Waarden(kolom.Item1)
                    If w IsNot Nothing AndAlso TypeOf w IsNot DBNull Then
                        Try
                            som += Convert.ToDouble(w, BelgianCulture)
                        Catch ex As Exception
                        End Try
                    End If
                Next
                waarden(kolom.Item1) = som
                teksten(kolom.Item1) = Opmaak(som, kolom.Item2)
            Next
            ' A visible label column gets just the label. A hidden one keeps its existing text
            ' behind the label and two spaces, for example "Totaal" followed by the formatted sum
            ' when the label column is also summed.
            teksten(LabelColumn) = If(HiddenColumns.Contains(LabelColumn), label & "  " & teksten(LabelColumn), label)
            Return New WeergaveTabelRij With {.Sleutel = "", .Soort = soort, .Groep = groep, .Waarden = waarden, .Teksten = teksten}
        End Function

        Friend Function GetRowGroup(r As WeergaveTabelRij) As String
            Return GroepWaarde(r, GroupColumn)
        End Function
    End Class

    Friend NotInheritable Class GroupByState
        Public Descending As Boolean
        Public SummaryContext As GroupingState

        ''' <summary>
        ''' Only Descending is copied; SummaryContext must be set before CompareGroups runs.
        ''' </summary>
        Public Sub New(other As GroupByState)
            If other IsNot Nothing Then
                Descending = other.Descending
            End If
        End Sub

        ''' <summary>
        ''' Groups keyed Leeg sort after all other groups in both directions, and two Leeg groups
        ''' compare equal. Other groups compare by the group-column value of their first row, and
        ''' the result is negated when Descending is set.
        ''' </summary>
        Friend Function CompareGroups(a As IGrouping(Of String, WeergaveTabelRij), b As IGrouping(Of String, WeergaveTabelRij)) As Integer
            If a.Key = Leeg Then
                Return If(b.Key <> Leeg, 1, 0)
            ElseIf b.Key = Leeg Then
                Return -1
            Else
                Dim d = Vergelijk(a.First.Waarden(SummaryContext.GroupColumn), b.First.Waarden(SummaryContext.GroupColumn))
                Return If(Descending, -d, d)
            End If
        End Function
    End Class

End Class
