' Handles taps and pointer gestures on the planning board. A tap on an empty cell or timeline
' builds a context menu whose entries depend on permission flags, and taps that land on a card are
' left alone. The small nested context classes each capture one row, day, card or bar, so their
' methods can be wired up as event handlers. Cards share press state with the view through _druk,
' _drukItem, _grijpX and _gesleept. A press records the item, then either a release opens it or a
' move of at least 6 pixels starts a drag and clears that state.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Media
Imports Avalonia.VisualTree
Imports PrivoNix.Uren

Partial Public Class PlanbordView
    Inherits UserControl

    ''' <summary>Een klik op een lege plek van het bord: een keuzemenu om daar een werkbon, project,
    ''' onderhoudsbeurt of afspraak in te plannen (vanaf het aangeklikte uur, of de hele dag).</summary>
    Private Sub KlikVak(vak As Control, e As TappedEventArgs, mw As Integer, datum As Date, uur As TimeSpan?)
        ' A tap on a card bubbles up to its cell; the card opens itself.
        Dim v = TryCast(e.Source, Visual)
        ' Walks up the visual tree from the tap source and stops at the cell itself or at the
        ' root. Any Border tagged "kaart" on the way means the tap belongs to a card.
        Do While v IsNot Nothing AndAlso v IsNot vak
            If TypeOf v Is Border AndAlso Equals(DirectCast(v, Border).Tag, "kaart") Then Return
            v = v.GetVisualParent()
        Loop
        ' Looks up the display name of worker mw, which is used in the menu texts.
        Dim naam = _bord.Medewerkers.FirstOrDefault(Function(m) m.Id = mw).Naam
        ' A weekday/date title, with " hh:mm" appended only when an hour was tapped. Whole-day
        ' taps have no time part.
        Dim plek = UrenTaal.DagTitel(datum.ToString("ddd d/MM", UrenTaal.Datumcultuur())) & If(uur.HasValue, $" {uur.Value:hh\:mm}", "")
        ' The end defaults to two hours after the start, so a 09:30 tap gives 11:30. Whole-day
        ' taps leave both Van and EindTijd empty.
        Dim klik As New ClickContext With {.View = Me, .MedewerkerId = mw, .Datum = datum, .Van = uur,
            .EindTijd = If(uur.HasValue, uur.Value + TimeSpan.FromHours(2), New TimeSpan?), .MedewerkerNaam = naam, .Plek = plek}
        Dim menu As New ContextMenu
        If _magWerkbon Then
            ' Starts from an empty context, then the initializer sets Omschrijving and Click
            ' before the handler can run.
            Dim werkbon As New ProjectMenuContext(Nothing) With {.Omschrijving = $"{naam}, {plek}", .Click = klik}
            Dim item As New MenuItem With {.Header = "Nieuwe werkbon hier…"}
            AddHandler item.Click, AddressOf werkbon.OnCreateWorkOrder
            menu.Items.Add(item)
        End If
        If _magProject Then
            Dim item As New MenuItem With {.Header = "Project hier inplannen…"}
            AddHandler item.Click, Sub()
                                       ' Stores the target worker, date and hour in _wachtPlek for
                                       ' a later action from the side panel.
                                       _wachtPlek = (mw, datum, uur)
                                       ZijModus(True)
                                       Melding(VtF($"Klik rechts op het project voor {naam}, {plek} (of sleep het naar het bord)."), False)
                                   End Sub
            menu.Items.Add(item)
        End If
        ' The maintenance entry follows the visibility of the side panel's maintenance button, not
        ' a separate permission flag.
        If _knopZijOnderhoud.IsVisible Then
            Dim item As New MenuItem With {.Header = "Onderhoudsbeurt hier inplannen…"}
            AddHandler item.Click, AddressOf klik.OnWorkOrderClick
            menu.Items.Add(item)
        End If
        If _metTaltenixMobile AndAlso MagAfspraak(Aanmelding.Toegang.Beheer) Then
            Dim item As New MenuItem With {.Header = "Afspraak in TaltenixMobile…"}
            AddHandler item.Click, AddressOf klik.OnAppointmentClick
            menu.Items.Add(item)
        End If
        ' With no permitted entry, the tap stays unhandled and no menu opens.
        If menu.Items.Count = 0 Then Return
        e.Handled = True
        menu.Open(vak)
    End Sub

    Partial Friend NotInheritable Class ClickContext
        Public View As PlanbordView
        Public MedewerkerId As Integer
        Public Datum As Date
        Public Van As TimeSpan?
        Public EindTijd As TimeSpan?
        ''' <summary>De naam van de medewerker.</summary>
        Public MedewerkerNaam As String
        ''' <summary>De dag (en het uur) in woorden.</summary>
        Public Plek As String

        ''' <summary>
        ''' Uses the same _wachtPlek pattern as the project entry, and waits for ZijOnderhoudAsync
        ''' before showing the instruction.
        ''' </summary>
        Friend Async Sub OnWorkOrderClick(o As Object, x As RoutedEventArgs)
            View._wachtPlek = (MedewerkerId, Datum, Van)
            Await View.ZijOnderhoudAsync()
            View.Melding(VertaalFuncties.VtF($"Klik rechts op de onderhoudsbeurt voor {MedewerkerNaam}, {Plek} (of sleep ze naar het bord): de werkbon wordt gemaakt."), False)
        End Sub

        Friend Async Sub OnAppointmentClick(o As Object, x As RoutedEventArgs)
            ' Passes Nothing as the appointment, whereas OnEditAppointmentAsync passes the card's
            ' own one.
            Await View.AfspraakAsync(Nothing, MedewerkerId, Datum, Van)
        End Sub
    End Class

    Friend NotInheritable Class ProjectMenuContext
        Public Omschrijving As String
        Public Click As ClickContext

        ''' <summary>
        ''' Only Omschrijving is copied, so Click must be set before OnCreateWorkOrder runs.
        ''' </summary>
        Public Sub New(other As ProjectMenuContext)
            If other IsNot Nothing Then
                Omschrijving = other.Omschrijving
            End If
        End Sub

        Friend Sub OnCreateWorkOrder(o As Object, x As RoutedEventArgs)
            ' Opens the new work order through GaMetTerug, using the click's date, start, end,
            ' worker and the "name, place" description.
            Click.View._diensten.GaMetTerug(Function() VerkoopdocumentView.NieuweWerkbon(Click.View._diensten, Click.Datum, Click.Van, Click.EindTijd, Click.MedewerkerId, Omschrijving), Click.View)
        End Sub
    End Class

    Friend NotInheritable Class ItemKeyFilter
        Public Item As (Integer, Integer, String)

        Friend Function MatchesItem(b As (Integer, String)) As Boolean
            ' Compares only b.Item1 with the middle field of Item; the string fields play no part.
            Return b.Item1 = Item.Item2
        End Function
    End Class

    Friend NotInheritable Class AfspraakControls
        Public Afspraak As TaltenixMobileAfspraak
        Public Schakelaar As CheckBox
        Public EenvoudigPaneel As Control
        Public UitgebreidPaneel As Control
        Public Bijwerken As NoArgAction

        Friend Function MatchesWorker(m As (Mw As Integer, MedewerkerId As Integer, Naam As String)) As Boolean
            ' Matches on the MedewerkerId field only; Mw and Naam are ignored.
            Return m.MedewerkerId = Afspraak.MedewerkerId
        End Function

        Friend Function MatchesLabel(l As (Integer, String, String)) As Boolean
            Return l.Item1 = Afspraak.LabelId
        End Function

        Friend Sub UpdatePanelVisibility()
            ' A null IsChecked counts as unchecked. Exactly one of the two panels is visible
            ' afterwards.
            Dim uitgebreid = Schakelaar.IsChecked.GetValueOrDefault()
            EenvoudigPaneel.IsVisible = Not uitgebreid
            UitgebreidPaneel.IsVisible = uitgebreid
        End Sub

        Friend Sub OnToggleClick(o As Object, e As RoutedEventArgs)
            ' The toggle does not switch panels itself; it delegates to Bijwerken.
            Bijwerken.Invoke()
        End Sub
    End Class

    Friend NotInheritable Class EndsBeforeFilter
        Public Item As PlanbordItem

        Public Sub New(other As EndsBeforeFilter)
            If other IsNot Nothing Then
                ' Copies Item only.
                Item = other.Item
            End If
        End Sub

        Friend Function EndsBeforeLimit(eind As TimeSpan) As Boolean
            ' Requires Item.Van to have a value. An end exactly equal to the start counts as
            ' before, so 10:00 against an item starting at 10:00 gives True.
            Return eind <= Item.Van.Value
        End Function
    End Class

    Friend NotInheritable Class EmployeeRowContext
        Public MedewerkerId As Integer
        Public Vak As Border
        Public Tijdlijn As Canvas
        Public BeginUur As Integer
        Public Dag As DayContext

        ''' <summary>
        ''' Copies everything except Dag, so Dag must be set before ComputeDragEnter or any tap or
        ''' drag handler runs.
        ''' </summary>
        Public Sub New(other As EmployeeRowContext)
            If other IsNot Nothing Then
                MedewerkerId = other.MedewerkerId
                Vak = other.Vak
                Tijdlijn = other.Tijdlijn
                BeginUur = other.BeginUur
            End If
        End Sub

        Friend Function ComputeDragEnter(e As DragEventArgs) As (Integer, Date, TimeSpan?, Boolean)
            ' Entering a row yields a whole-day target with no time and flag True. ComputeDragOver
            ' yields a quarter-hour time with flag False.
            Return (MedewerkerId, Dag.Datum, New TimeSpan?, True)
        End Function

        Friend Sub OnBorderTapped(o As Object, e As TappedEventArgs)
            Dag.View.KlikVak(Vak, e, MedewerkerId, Dag.Datum, New TimeSpan?)
        End Sub

        Friend Function ComputeDragOver(e As DragEventArgs) As (Integer, Date, TimeSpan?, Boolean)
            ' Subtracting _grijpX makes the card's left edge, not the pointer, decide the time.
            Dim x = e.GetPosition(Tijdlijn).X - Dag.View._grijpX
            ' Example: UurBreedte 60, BeginUur 7, x 90 gives (1.5 + 7) * 4 = 34 quarters, i.e.
            ' 08:30. Math.Round rounds halves to even, and negative values clamp to 0 with no
            ' upper limit.
            Dim kwartieren = Math.Max(0, Math.Round((x / Dag.View.UurBreedte + BeginUur) * 4))
            Return (MedewerkerId, Dag.Datum, New TimeSpan?(TimeSpan.FromHours(kwartieren / 4)), False)
        End Function

        Friend Sub OnCanvasTapped(o As Object, e As TappedEventArgs)
            ' Floors to the half hour. With UurBreedte 60, BeginUur 7 and x 100, (1.667 + 7) * 2 =
            ' 17.33 floors to 17, giving 8.5, i.e. 08:30. The result is then clamped to 0–23.
            Dim uur = Math.Floor((e.GetPosition(Tijdlijn).X / Dag.View.UurBreedte + BeginUur) * 2) / 2
            Dag.View.KlikVak(Tijdlijn, e, MedewerkerId, Dag.Datum, New TimeSpan?(TimeSpan.FromHours(Math.Max(0, Math.Min(23, uur)))))
        End Sub
    End Class

    Friend NotInheritable Class DayContext
        Public Datum As Date
        Public View As PlanbordView

        Public Sub New(other As DayContext)
            If other IsNot Nothing Then
                ' Only Datum is copied, so View must be set before EmployeeRowContext uses
                ' Dag.View.
                Datum = other.Datum
            End If
        End Sub
    End Class

    Friend NotInheritable Class KaartContext
        Public Item As PlanbordItem
        Public Kaart As Border
        Public OpTijdlijn As Boolean
        Public View As PlanbordView

        Friend Sub OnOpenClick(o As Object, e As RoutedEventArgs)
            View.Open(Item)
        End Sub

        Friend Sub OnProjectClick(o As Object, e As RoutedEventArgs)
            View._diensten.GaMetTerug(Function() New ProjectFicheView(View._diensten, Item.ProjectId, Nothing), View)
        End Sub

        Friend Sub OnPointerPressed(o As Object, e As PointerPressedEventArgs)
            ' Only the left button starts press tracking; other buttons fall through unhandled.
            If e.GetCurrentPoint(Kaart).Properties.IsLeftButtonPressed Then
                View._druk = e.GetPosition(View)
                View._drukItem = Item
                ' The grab offset is only kept for OpTijdlijn cards. Otherwise it is 0, so the drop
                ' time follows the pointer itself.
                View._grijpX = If(OpTijdlijn, e.GetPosition(Kaart).X, 0)

                ' Marks the press handled so the cell underneath does not also react to it.
                e.Handled = True
            End If
        End Sub

        Friend Sub OnPointerReleased(o As Object, e As PointerReleasedEventArgs)
            ' Opens the card only if the press on this same card did not turn into a drag.
            ' OnDragStartAsync clears _drukItem when dragging starts.
            If Object.ReferenceEquals(View._drukItem, Item) Then
                View._drukItem = Nothing
                View._druk = Nothing

                View.Open(Item)
            End If
        End Sub

        Friend Async Sub OnDragStartAsync(o As Object, e As PointerEventArgs)
            ' Needs this card to be the pressed one, a recorded press point, and MagSlepen to
            ' allow it.
            If Object.ReferenceEquals(View._drukItem, Item) AndAlso View._druk IsNot Nothing AndAlso View.MagSlepen(Item) Then
                Dim x = e.GetPosition(View)

                ' Uses Manhattan distance, so moving 3 right and 2 down (5) is still a click.
                If Math.Abs(x.X - View._druk.Value.X) + Math.Abs(x.Y - View._druk.Value.Y) < 6 Then Return
                ' Clearing the press state makes the later release skip Open and stops further
                ' moves from starting a second drag.
                View._druk = Nothing
                View._drukItem = Nothing

                ' The card is dimmed while dragging and restored when DoDragDrop returns.
                Kaart.Opacity = 0.45
                Dim data As New DataObject
                ' The view keeps the item itself in _gesleept, while the drag data carries only
                ' its Sleutel under Formaat.
                View._gesleept = Item
                data.Set(Formaat, Item.Sleutel)
                Await DragDrop.DoDragDrop(e, data, DragDropEffects.Move)
                Kaart.Opacity = 1
            End If
        End Sub

        Friend Async Sub OnEditAppointmentAsync(o As Object, e As RoutedEventArgs)
            ' A missing date falls back to today.
            Await View.AfspraakAsync(Item.Afspraak, Item.MedewerkerId, If(Item.Datum, Date.Today), Item.Van)
        End Sub

        Friend Async Sub OnShowMailAsync(o As Object, e As RoutedEventArgs)
            Dim melding = Await Afspraakmail.ToonAsync(View, View._diensten, Item.Sleutel)
            ' An empty result means there is nothing to report.
            If melding = "" Then Return
            ' The flag is True only when the message starts with one of the three translated
            ' prefixes.
            View.Melding(melding, melding.StartsWith(VertaalFuncties.Vt("Mail naar", "afspraakmail")) OrElse
                                  melding.StartsWith(VertaalFuncties.Vt("Niemand", "afspraakmail")) OrElse
                                  melding.StartsWith(VertaalFuncties.Vt("Geef", "afspraakmail")))
        End Sub
    End Class

    Partial Friend NotInheritable Class DragSession
        Public PressBorder As Border
        Public ItemDate As Date
        Public IsResizing As Boolean
        Public ResetAction As NoArgAction

        Public Sub New(other As DragSession)
            If other IsNot Nothing Then
                SavedBrushes = other.SavedBrushes
                PressBorder = other.PressBorder
                IsDragging = other.IsDragging
                StartX = other.StartX
                BaseLeft = other.BaseLeft
                Bar = other.Bar
                BaseWidth = other.BaseWidth
                StartTime = other.StartTime
                Item = other.Item
                EndTime = other.EndTime
                ItemDate = other.ItemDate
                IsMoveAllowed = other.IsMoveAllowed
                IsResizing = other.IsResizing
                ResetAction = other.ResetAction
            End If
        End Sub

        ''' <summary>
        ''' Puts each saved background back on its border, then empties the list so a repeat call
        ''' does nothing.
        ''' </summary>
        Friend Sub RestoreSavedBrushes()
            For Each saved In SavedBrushes
                saved.Item1.Background = saved.Item2
            Next
            SavedBrushes.Clear()
        End Sub

        Friend Sub OnBorderPressed(o As Object, e As PointerPressedEventArgs)
            ' Snapshots the bar's position, width and times at press time. A missing Van or Tot
            ' becomes zero, and Item.Datum must have a value.
            If e.GetCurrentPoint(PressBorder).Properties.IsLeftButtonPressed Then
                e.Handled = True
                IsDragging = True
                StartX = e.GetPosition(Owner).X
                BaseLeft = Canvas.GetLeft(Bar)
                BaseWidth = Bar.Bounds.Width
                StartTime = If(Item.Van, TimeSpan.Zero)
                EndTime = If(Item.Tot, TimeSpan.Zero)
                ItemDate = Item.Datum.Value
                ' Capturing the pointer keeps move and release events coming to PressBorder even
                ' after the pointer leaves it.
                e.Pointer.Capture(PressBorder)
            End If
        End Sub
    End Class

End Class
