Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.VisualTree
''' <summary>
''' Browser-achtige navigatiegeschiedenis voor het hoofdvenster: ieder scherm
''' dat in de content-host door een ander wordt vervangen, komt op de
''' terugstapel. Alt+← en de terugknop gaan één stap terug, Alt+→ gaat weer
''' vooruit; wie een nieuw scherm kiest, wist de vooruit-weg (net als in de browser).
''' </summary>
Public Class Navigatiegeschiedenis

    ''' <summary>
    ''' Keyed weakly on the window, so the history never keeps a closed window alive, and each
    ''' window gets exactly one history.
    ''' </summary>
    Private Shared ReadOnly PerVenster As New Runtime.CompilerServices.ConditionalWeakTable(Of TopLevel, Navigatiegeschiedenis)
    Private Shared _klassenKlaar As Boolean
    Private Const MaxTerug As Integer = 25
    Private ReadOnly _venster As Window
    Private ReadOnly _host As ContentControl
    Private ReadOnly _terug As New List(Of Control)
    Private ReadOnly _vooruit As New Stack(Of Control)
    Private _terugknopOp As Date = Date.MinValue
    Private _zelf As Boolean

    ''' <summary>De geschiedenis van dit venster.</summary>
    Public Shared Function Van(ByVal venster As TopLevel) As Navigatiegeschiedenis
        Dim g As Navigatiegeschiedenis = Nothing
        If venster IsNot Nothing AndAlso PerVenster.TryGetValue(venster, g) Then Return g
        Return Nothing
    End Function

    ''' <summary>Houdt een venster bij: het huidige scherm is het beginpunt van
    ''' de geschiedenis.</summary>
    Public Shared Sub Koppel(ByVal venster As Window, ByVal host As ContentControl)
        If host Is Nothing Then Return
        Dim bestaand As Navigatiegeschiedenis = Nothing
        If PerVenster.TryGetValue(venster, bestaand) Then Return
        Dim g As New Navigatiegeschiedenis(venster, host)
        PerVenster.AddOrUpdate(venster, g)
        ' The class handlers serve every window, so they are registered only once, on the first
        ' window that is linked.
        If Not _klassenKlaar Then
            _klassenKlaar = True
            ' Op klasse registreren: welke terugknop dan ook.
            Button.ClickEvent.AddClassHandler(Of Button)(AddressOf TerugknopGeklikt, RoutingStrategies.Direct Or RoutingStrategies.Bubble, True)
            ' Wie de "Terug"-knop aanwijst, leest over de weg vooruit.
            InputElement.PointerEnteredEvent.AddClassHandler(Of Button)(AddressOf TerugknopAangewezen, RoutingStrategies.Direct Or RoutingStrategies.Bubble, True)
        End If
    End Sub

    Private Shared Sub TerugknopAangewezen(ByVal knop As Button, ByVal e As Input.PointerEventArgs)
        If Not knop.Classes.Contains("Terug") Then Return
        Dim tip As String = TryCast(ToolTip.GetTip(knop), String)
        ' The tooltip already mentions the shortcut, so it is not extended a second time.
        If tip IsNot Nothing AndAlso tip.Contains("Alt+←") Then Return
        ToolTip.SetTip(knop, If(String.IsNullOrWhiteSpace(tip),
                                         "Terug (Alt+←). Met Alt+→ ga je weer vooruit naar dit scherm.",
                                         tip.TrimEnd & VertaalFuncties.Vt(" (Alt+←; Alt+→ weer vooruit)")))
    End Sub

    Private Shared Sub TerugknopGeklikt(ByVal knop As Button, ByVal e As Interactivity.RoutedEventArgs)
        If Not knop.Classes.Contains("Terug") Then Return
        Dim g As Navigatiegeschiedenis = Nothing
        Dim venster = TopLevel.GetTopLevel(knop)
        If venster IsNot Nothing AndAlso PerVenster.TryGetValue(venster, g) Then
            g._terugknopOp = Date.Now
        End If
    End Sub

    Private Sub New(ByVal venster As Window, ByVal host As ContentControl)
        _venster = venster
        _host = host
        AddHandler host.PropertyChanged, AddressOf InhoudGewijzigd
        ' Tunnel lets the window see Alt+arrow before the focused control can use the arrow keys
        ' itself.
        venster.AddHandler(Of Input.KeyEventArgs)(InputElement.KeyDownEvent, AddressOf Toets, RoutingStrategies.Tunnel, False)
    End Sub

    ''' <summary>Een nieuw scherm in de host: kwam de wissel binnen 15 s na een
    ''' klik op een terugknop, dan gaat het vorige scherm naar de vooruit-stapel;
    ''' anders komt het op de terugstapel.</summary>
    Private Sub InhoudGewijzigd(ByVal sender As Object, ByVal e As AvaloniaPropertyChangedEventArgs)
        ' While Wissel changes the content, it keeps the stacks itself, so that change is not
        ' recorded a second time.
        If Not ReferenceEquals(e.[Property], ContentControl.ContentProperty) OrElse _zelf Then Return
        Dim oud = TryCast(e.OldValue, Control)
        Dim nieuw = TryCast(e.NewValue, Control)
        If oud Is Nothing OrElse ReferenceEquals(oud, nieuw) Then Return
        ' A content change counts as a back step only within 15 s of a back-button click.
        ' Resetting to MinValue means one click marks at most one change.
        Dim doorTerugknop = (Date.Now - _terugknopOp).TotalSeconds < 15
        _terugknopOp = Date.MinValue
        If doorTerugknop Then
            ' Via een terugknop: de terugstapel wordt tot het nieuwe scherm ingekort.
            _vooruit.Push(oud)
            Dim t = _terug.LastIndexOf(nieuw)
            ' Drops the new screen and everything after it, so the back list ends at the screen
            ' before it.
            If t >= 0 Then _terug.RemoveRange(t, _terug.Count - t)
        Else
            _terug.Add(oud)
            ' At most 25 back steps are kept. The oldest is dropped first.
            If _terug.Count > MaxTerug Then _terug.RemoveAt(0)
            _vooruit.Clear()
        End If
        RaiseEvent Gewijzigd(Me, EventArgs.Empty)
    End Sub

    Private Sub Toets(ByVal sender As Object, ByVal e As Input.KeyEventArgs)
        ' Only Alt on its own counts, so Alt+Shift+arrow is ignored.
        If e.KeyModifiers <> KeyModifiers.Alt Then Return
        If e.Key <> Key.Left AndAlso e.Key <> Key.Right Then Return
        ' Achter een open dialoog niet heen-en-weer navigeren.
        Dim laag As Panel = _venster.FindControl(Of Panel)("DialoogLaag")
        If laag IsNot Nothing AndAlso laag.IsVisible Then Return
        e.Handled = True
        If e.Key = Key.Left Then Terug() Else Vooruit()
    End Sub

    ''' <summary>Gaat één scherm terug. Een "Terug"-knop in beeld neemt het
    ''' over; zo niet, dan wordt het vorige scherm geladen.</summary>
    Public Sub Terug()
        Dim vorige As Control = TryCast(_host.Content, Control)
        If vorige IsNot Nothing Then
            Dim knop = vorige.GetVisualDescendants.OfType(Of Button)().FirstOrDefault(
                Function(b) b.Classes.Contains("Terug") AndAlso b.IsEffectivelyVisible AndAlso b.IsEffectivelyEnabled)
            If knop IsNot Nothing Then
                ' The raised click also reaches TerugknopGeklikt, so the screen's own back
                ' handling is recorded as a back step.
                knop.RaiseEvent(New RoutedEventArgs(Button.ClickEvent))
                Return
            End If
            If _terug.Count = 0 Then Return
            Dim stap = _terug(_terug.Count - 1)
            _terug.RemoveAt(_terug.Count - 1)
            ' The current screen is pushed before the content changes, while _zelf is still set.
            Wissel(stap, Sub() _vooruit.Push(vorige))
        End If
    End Sub

    ''' <summary>Gaat één scherm vooruit (nadat er eerst terug is gegaan).</summary>
    Public Sub Vooruit()
        If _vooruit.Count = 0 Then Return
        Dim vorige As Control = TryCast(_host.Content, Control)
        Dim stap = _vooruit.Pop()
        Wissel(stap, Sub()
                         ' The 25-step cap is not applied here.
                         If vorige IsNot Nothing Then _terug.Add(vorige)
                     End Sub)
    End Sub

    Private Sub Wissel(ByVal naar As Control, ByVal boek As Action)
        _zelf = True
        Try
            boek.Invoke()
            _host.Content = naar
        Finally
            _zelf = False
        End Try
        RaiseEvent Gewijzigd(Me, EventArgs.Empty)
    End Sub

    ''' <summary>Er is naar een scherm gegaan of weer teruggekeerd.</summary>
    Public Event Gewijzigd As EventHandler

    Public ReadOnly Property KanVooruit As Boolean
        Get
            Return _vooruit.Count > 0
        End Get
    End Property

End Class
