Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.VisualTree

''' <summary>
''' Rasterlayout voor de werkbalktegels. De layout bepaalt het aantal kolommen op
''' basis van de beschikbare breedte (4 breed, 2 bij een nauwere werkbalk), plaatst
''' elke tegel op de kolom x rij positie waarop hij past en laat elke tegel zijn eigen
''' rijhoogte als aantal sleuven innemen. Hierdoor vullen tegels van verschillende
''' breedte en hoogte de grid als een mozaiek, waarbij een tegel nooit breder wordt
''' dan het aantal kolommen.
''' </summary>
''' <remarks>
''' In bewerkmodus kan een gebruiker tegels slepen om de volgorde (en daarmee de
''' plaats) op het bord te wijzigen. Zodra het kolommenaantal verandert, hergroepeert
''' de layout op basis van die volgorde, waardoor het bord zich laat herschikken
''' onder de vaste kolommen.
''' </remarks>
Public Class BordRaster
    Inherits Panel

    Private _kolommen As Integer = 4
    ' Plaats per kind: rij, kol, breedte (tegels), hoogte (tegels).
    Private ReadOnly _plaats As New Dictionary(Of Control, (rij As Integer, kol As Integer, breedte As Integer, hoogte As Integer))

    Public Property Verplaatst As Action(Of TegelView, TegelView)

    ''' <summary>Geeft aan of de bewerkmodus actief is: alleen dan kunnen tegels gesleept worden.</summary>
    Public Property Bewerken As Boolean

    ''' <summary>De op het bord aanwezige tegels in opgebouwde volgorde.</summary>
    Public ReadOnly Property Tegels As IEnumerable(Of TegelView)
        Get
            Return Children.OfType(Of TegelView)()
        End Get
    End Property

    Private Sub Plaats(breedte As Double)
        ' Twee kolommen bij een nauwere werkbalk, vier bij de volledige breedte.
        _kolommen = If(breedte > 0 AndAlso breedte < 820.0, 2, 4)
        ' Rebuilt on every measure, so removed tiles drop out.
        _plaats.Clear()
        Dim bezet As New List(Of Boolean())
        Dim past As Func(Of Integer, Integer, Integer, Integer, Boolean) =
            Function(r, k, b, h)
                ' Voldoende rijen beschikbaar voor de gevraagde hoogte.
                For rr As Integer = r To r + h - 1
                    ' Rows are added only when they are needed, each one as wide as the current
                    ' column count.
                    Do While bezet.Count <= rr
                        bezet.Add(New Boolean(_kolommen - 1) {})
                    Loop
                    ' Controleer of alle kolommen binnen de gevraagde breedte vrij zijn.
                    For kc As Integer = k To k + b - 1
                        If bezet(rr)(kc) Then Return False
                    Next
                Next
                Return True
            End Function
        ' Geef elke tegel de eerste plaats waar hij past, in de volgorde zoals ze voorkomen.
        Dim lastRij As Integer = 0, lastKol As Integer = 0
        For Each kind In Children.OfType(Of TegelView)()
            ' A tile wider than the grid is narrowed. For example, a width of 4 in two-column mode
            ' becomes 2.
            Dim b = Math.Max(1, Math.Min(_kolommen, kind.Tegel.Breedte))
            ' Height is limited to 1 to 3 slots.
            Dim h = Math.Max(1, Math.Min(3, kind.Tegel.Hoogte))
            ' The search resumes after the previous tile and never goes back to earlier rows.
            ' Tiles keep their Children order, and gaps left before the previous tile stay empty.
            Dim r = lastRij, k = lastKol
            While True
                ' The width is clamped to the column count, so after a wrap the tile always fits
                ' the row width. New rows start empty, so this search always ends.
                If k + b > _kolommen Then
                    k = 0
                    r += 1
                End If
                If past(r, k, b, h) Then Exit While
                k += 1
            End While
            ' Markeer de ingenomen sleuven in de grid.
            For rr As Integer = r To r + h - 1
                For kc As Integer = k To k + b - 1
                    bezet(rr)(kc) = True
                Next
            Next
            _plaats(kind) = (r, k, b, h)
            ' De volgende tegel mag niet voor de huidige geplaatst worden.
            lastRij = r : lastKol = k + b
        Next
    End Sub

    Protected Overrides Function MeasureOverride(beschikbaar As Size) As Size
        ' An infinite width falls back to 1200, which gives four columns.
        Dim width = If(Double.IsInfinity(beschikbaar.Width), 1200.0, beschikbaar.Width)
        Plaats(width)
        Dim gap As Double = 12.0
        Dim rij As Double = 150.0
        ' For example, with width 1200 and 4 columns: (1200 - 3 * 12) / 4 = 291 per column.
        Dim kolomBreedte = (width - (_kolommen - 1) * gap) / _kolommen
        Dim rijen = 0
        For Each geplaatst In _plaats
            ' A tile spanning several slots also covers the gaps between them. Two columns give 2
            ' * 291 + 12 = 594.
            geplaatst.Key.Measure(New Size(geplaatst.Value.breedte * kolomBreedte + (geplaatst.Value.breedte - 1) * gap, geplaatst.Value.hoogte * rij + (geplaatst.Value.hoogte - 1) * gap))
            rijen = Math.Max(rijen, geplaatst.Value.rij + geplaatst.Value.hoogte)
        Next
        ' Three rows give 3 * 162 - 12 = 474. With no tiles, Max keeps the height at 0 instead of
        ' -12.
        Return New Size(width, Math.Max(0, rijen * (rij + gap) - gap))
    End Function

    Protected Overrides Function ArrangeOverride(eind As Size) As Size
        Dim gap As Double = 12.0
        Dim rij As Double = 150.0
        ' The column count comes from the last measure pass, not from this width.
        Dim kolomBreedte = (eind.Width - (_kolommen - 1) * gap) / _kolommen
        For Each geplaatst In _plaats
            With geplaatst.Value
                geplaatst.Key.Arrange(New Rect(.kol * (kolomBreedte + gap), .rij * (rij + gap), .breedte * kolomBreedte + (.breedte - 1) * gap, .hoogte * rij + (.hoogte - 1) * gap))
            End With
        Next
        Return eind
    End Function

    Private _sleep As TegelView
    Private _sleepStart As Point
    Private _doel As TegelView

    Protected Overrides Sub OnPointerPressed(e As PointerPressedEventArgs)
        MyBase.OnPointerPressed(e)
        If Not Bewerken Then Return
        If Not e.GetCurrentPoint(Me).Properties.IsLeftButtonPressed Then Return
        If TypeOf e.Source Is Visual Then
            If TryCast(e.Source, Visual)?.FindAncestorOfType(Of Button)(True) IsNot Nothing Then Return ' klik op actieknop: geen sleepactie
        End If
        _sleep = Tegels.FirstOrDefault(Function(t) t.Bounds.Contains(e.GetPosition(Me))) ' welke tegel is aangeklikt
        If _sleep IsNot Nothing Then
            _sleepStart = e.GetPosition(Me) ' houd positie bij van waar de klik gebeurd is
            e.Pointer.Capture(Me) ' event wordt verder naar het bord doorgegeven, ook al beweegt de pointer buiten de tegels
        End If
    End Sub
    Protected Overrides Sub OnPointerMoved(e As PointerEventArgs)
        MyBase.OnPointerMoved(e)
        If _sleep Is Nothing Then Return
        Dim punt = e.GetPosition(Me)
        ' The distance is horizontal plus vertical movement. For example, 5 right and 3 down
        ' reaches 8 and starts the drag.
        If (Math.Abs(punt.X - _sleepStart.X) + Math.Abs(punt.Y - _sleepStart.Y)) < 8 Then Return 'tegels verplaatst minstens 8 pixels: voorkomt accidentele sleepacties!
        _sleep.Opacity = 0.5 ' maak gesleepte tegel semi-transparant
        Dim eronder = Tegels.FirstOrDefault(Function(t) t IsNot _sleep AndAlso t.Bounds.Contains(punt))
        ' The target highlight changes only when the tile under the pointer changes.
        If eronder IsNot _doel Then
            Wis(_doel)
            _doel = eronder
            If _doel IsNot Nothing Then
                _doel.BorderBrush = Thema.Borstel("#0A72C2")
                _doel.BorderThickness = New Thickness(2)
            End If
        End If
    End Sub

    Protected Overrides Sub OnPointerReleased(e As PointerReleasedEventArgs)
        MyBase.OnPointerReleased(e)
        If _sleep Is Nothing Then Return
        ' The pair is kept aside so the drag state is reset before the callback runs.
        Dim gesleept = _sleep, doel = _doel
        _sleep.Opacity = 1.0
        Wis(_doel)
        _sleep = Nothing : _doel = Nothing
        e.Pointer.Capture(Nothing)
        ' The board does not reorder anything itself. A release on empty space, on the dragged
        ' tile itself, or before 8 pixels of movement reports nothing.
        If doel IsNot Nothing Then Verplaatst?.Invoke(gesleept, doel)
    End Sub

    Private Shared Sub Wis(t As TegelView)
        If t IsNot Nothing Then
            ' Clearing the value returns the border to its style or default value instead of
            ' setting a fixed one.
            t.ClearValue(Border.BorderBrushProperty)
            t.ClearValue(Border.BorderThicknessProperty)
        End If
    End Sub

End Class
