' Helper classes for the planning board, each holding the state of one pointer or drag-and-drop
' interaction plus a reference back to the owning PlanbordView. DragSession either resizes a bar's
' hours in quarter-hour steps or stretches a project across day cells. On release it commits
' through Owner.ZetUurAsync or Owner.TrekProjectAsync. DoelContext tints a cell during a drag and
' passes the target read by ReadDrop to Owner.VerplaatsAsync. The filter classes supply
' predicates, and two of them copy their settings from a previous instance through their
' constructors.
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Media
Imports PrivoNix.Uren

Partial Public Class PlanbordView
    Inherits UserControl

    Partial Friend NotInheritable Class DragSession
        ''' <summary>
        ''' Cells recoloured during a multi-day drag, each paired with the background it had before,
        ''' so the earlier brush can be put back.
        ''' </summary>
        Public SavedBrushes As List(Of (Border, IBrush))
        Public IsDragging As Boolean
        Public StartX As Double
        Public BaseLeft As Double
        Public Bar As Border
        Public BaseWidth As Double
        Public StartTime As TimeSpan
        Public Item As PlanbordItem
        Public EndTime As TimeSpan
        Public TargetDate As Date
        Public IsMoveAllowed As Boolean
        ''' <summary>
        ''' Tells which edge of the bar is dragged: in hour mode it decides whether StartTime or
        ''' EndTime changes, and on release its negation goes to TrekProjectAsync.
        ''' </summary>
        Public IsStartEdge As Boolean
        Public ResetHighlights As NoArgAction
        Public Owner As PlanbordView

        Friend Sub OnPointerMoved(o As Object, e As PointerEventArgs)
            If IsDragging Then
                e.Handled = True
                Dim positie = e.GetPosition(Owner)
                Dim dx = positie.X - StartX
                If IsMoveAllowed Then
                    ' Tijd verschuiven in stappen van een kwartier.
                    Dim delta = TimeSpan.FromMinutes(Math.Round(dx / Owner.UurBreedte * 4) * 15)
                    If IsStartEdge Then
                        StartTime = Item.Van.Value + delta
                        ' Requires Item.Van and Item.Tot to have values; the start is kept within
                        ' the day and at least one quarter hour before the unchanged end.
                        If StartTime < TimeSpan.Zero Then
                            StartTime = TimeSpan.Zero
                        End If
                        If StartTime > Item.Tot.Value - TimeSpan.FromMinutes(15) Then
                            StartTime = Item.Tot.Value - TimeSpan.FromMinutes(15)
                        End If
                        ' Turns the clamped shift back into pixels: the bar moves right and
                        ' shrinks by the same amount, so its right edge stays put, with a 20 px
                        ' minimum width.
                        Dim verschuiving = (StartTime - Item.Van.Value).TotalHours * Owner.UurBreedte
                        Canvas.SetLeft(Bar, BaseLeft + verschuiving)
                        Bar.Width = Math.Max(20, BaseWidth - verschuiving)
                    Else
                        EndTime = Item.Tot.Value + delta
                        ' The end is capped at 23:45 and kept at least 15 minutes after the
                        ' unchanged start.
                        If EndTime > TimeSpan.FromHours(23.75) Then
                            EndTime = TimeSpan.FromHours(23.75)
                        End If
                        If EndTime < Item.Van.Value + TimeSpan.FromMinutes(15) Then
                            EndTime = Item.Van.Value + TimeSpan.FromMinutes(15)
                        End If
                        Bar.Width = Math.Max(20, BaseWidth + (EndTime - Item.Tot.Value).TotalHours * Owner.UurBreedte)
                    End If
                    ToolTip.SetTip(Bar, VertaalFuncties.VtF($"{StartTime:hh\:mm} – {EndTime:hh\:mm} ({(EndTime - StartTime).TotalHours:0.##} u)"))
                    ToolTip.SetIsOpen(Bar, True)
                    Return
                End If

                ' Project over meerdere dagen trekken: de overspannen cellen oplichten.
                Dim cel = Owner.CelOnder(e.GetPosition(Owner))
                ' Over no cell, TargetDate keeps its last value, so releasing outside the grid
                ' uses the last cell reached.
                If cel.HasValue Then
                    TargetDate = cel.Value.Item2
                    ' Earlier highlights are cleared before the new range is painted.
                    ResetHighlights.Invoke()
                    ' Orders the two dates so both drag directions give an inclusive range: item
                    ' on the 10th and pointer on the 7th highlights the 7th through the 10th for
                    ' that employee only.
                    Dim rangeStart = If(TargetDate >= Item.Datum.Value, Item.Datum.Value, TargetDate)
                    Dim rangeEnd = If(TargetDate <= Item.Datum.Value, Item.Datum.Value, TargetDate)
                    For Each kv In Owner._weekCellen.Where(Function(x) x.Key.Item1 = Item.MedewerkerId AndAlso x.Key.Item2 >= rangeStart AndAlso Not (x.Key.Item2 > rangeEnd))
                        SavedBrushes.Add((kv.Value, kv.Value.Background))
                        kv.Value.Background = Thema.Borstel("#E3F2D0")
                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' Losing capture ends the drag without committing any change.
        ''' </summary>
        Friend Sub OnPointerCaptureLost(o As Object, e As PointerCaptureLostEventArgs)
            IsDragging = False
            ResetHighlights.Invoke()
        End Sub

        ''' <summary>
        ''' IsDragging is cleared before the await, so move events arriving while the owner saves
        ''' are ignored; capture, tooltip and highlights are reset first.
        ''' </summary>
        Friend Async Sub OnPointerReleased(o As Object, e As PointerReleasedEventArgs)
            If Not IsDragging Then Return
            IsDragging = False
            e.Handled = True
            e.Pointer.Capture(Nothing)
            ToolTip.SetIsOpen(Bar, False)
            ResetHighlights.Invoke()
            If IsMoveAllowed Then
                Await Owner.ZetUurAsync(Item, StartTime, EndTime)
            Else
                Await Owner.TrekProjectAsync(Item, Not IsStartEdge, TargetDate)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Builds the detail views offered for an item, each created with the owner's _diensten and a
    ''' key taken from Item.
    ''' </summary>
    Friend NotInheritable Class ItemMenuFactory
        Public Item As PlanbordItem
        Public Owner As PlanbordView

        Friend Function CreateOnderhoudFiche() As Control
            Return New OnderhoudFicheView(Owner._diensten, Item.Sleutel, 0)
        End Function

        Friend Function CreateWerkbon() As Control
            Return VerkoopdocumentView.Werkbon(Owner._diensten, Item.Sleutel)
        End Function

        Friend Function CreateProjectFiche() As Control
            Return New ProjectFicheView(Owner._diensten, Item.ProjectId, Nothing)
        End Function
    End Class

    ''' <summary>
    ''' Drop target for one cell: OriginalBrush is restored when a drag leaves or drops, and
    ''' ReadDrop turns the drop event into the target passed on.
    ''' </summary>
    Friend NotInheritable Class DoelContext
        Public Cell As Border
        Public OriginalBrush As IBrush
        Public ReadDrop As Func(Of DragEventArgs, (Integer, Date, TimeSpan?, Boolean))
        Public Owner As PlanbordView

        Friend Sub OnDragOver(s As Object, e As DragEventArgs)
            ' Only data carrying Formaat is accepted as a move, yet the cell is tinted for any
            ' drag over it.
            e.DragEffects = If(e.Data.Contains(Formaat), DragDropEffects.Move, DragDropEffects.None)
            Cell.Background = Thema.Borstel("#DCEBF7")
        End Sub

        Friend Sub OnDragLeave(s As Object, e As DragEventArgs)
            Cell.Background = OriginalBrush
        End Sub

        Friend Async Sub OnDrop(s As Object, e As DragEventArgs)
            Cell.Background = OriginalBrush
            ' The dragged item comes from Owner._gesleept; the event data is only checked for the
            ' format.
            Dim gesleept = If(e.Data.Contains(Formaat), Owner._gesleept, Nothing)
            If gesleept Is Nothing Then Return
            Dim doel = ReadDrop.Invoke(e)
            Await Owner.VerplaatsAsync(gesleept, doel.Item1, doel.Item2, doel.Item3, doel.Item4)
        End Sub
    End Class

    ''' <summary>
    ''' Predicate over pairs, keeping those whose first element equals EmployeeId.
    ''' </summary>
    Friend NotInheritable Class EmployeeIdFilter
        Public EmployeeId As Integer

        Friend Function MatchesEmployee(m As (Integer, String)) As Boolean
            Return m.Item1 = EmployeeId
        End Function
    End Class

    Friend NotInheritable Class DayAvailabilityFilter
        Public IsBlocked As ItemFunc(Of Date, Boolean)
        Public OriginalDate As Date
        Public Item As PlanbordItem
        Public Owner As PlanbordView

        ''' <summary>
        ''' Copies the settings of a previous instance; Owner is not copied and must be set before
        ''' HasSameProject is called.
        ''' </summary>
        Public Sub New(vorige As DayAvailabilityFilter)
            If vorige IsNot Nothing Then
                IsBlocked = vorige.IsBlocked
                OriginalDate = vorige.OriginalDate
                Item = vorige.Item
            End If
        End Sub

        Friend Function GetDays(van As Date, tot As Date) As List(Of Date)
            ' Lists every date from van through tot inclusive: Monday to Wednesday gives three;
            ' tot one day before van gives none, and further back Enumerable.Range throws.
            Dim dagen = Enumerable.Range(0, (tot - van).Days + 1).Select(Function(n) van.AddDays(n))
            ' Blocked days are dropped, except OriginalDate, which stays even if IsBlocked flags
            ' it.
            Return dagen.Where(Function(x) Not IsBlocked.Invoke(x) OrElse x = OriginalDate).ToList()
        End Function

        Friend Function HasSameProject(x As Date) As Boolean
            ' True when the employee already has a Project item of the same ProjectId on that
            ' date.
            Dim items = Owner._bord.Op(Item.MedewerkerId, x)
            Return items.Any(Function(p) p.Soort = "Project" AndAlso p.ProjectId = Item.ProjectId)
        End Function
    End Class

    Friend NotInheritable Class SearchFilter
        Public Zoekterm As String

        Public Sub New(vorige As SearchFilter)
            If vorige IsNot Nothing Then
                Zoekterm = vorige.Zoekterm
            End If
        End Sub

        ''' <summary>
        ''' An empty or Nothing term matches every item, since VB's = treats Nothing as equal to "";
        ''' otherwise the term is searched case-insensitively in Sleutel, Klant, Gemeente and
        ''' Omschrijving joined by spaces, so a term can run across two fields.
        ''' </summary>
        Friend Function MatchesSearch(i As PlanbordItem) As Boolean
            Return Zoekterm = "" OrElse String.Join(" ", {i.Sleutel, i.Klant, i.Gemeente, i.Omschrijving}).Contains(Zoekterm, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Applies exactly the same test as MatchesSearch.
        ''' </summary>
        Friend Function MatchesQuery(i As PlanbordItem) As Boolean
            Return Zoekterm = "" OrElse String.Join(" ", {i.Sleutel, i.Klant, i.Gemeente, i.Omschrijving}).Contains(Zoekterm, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

End Class
