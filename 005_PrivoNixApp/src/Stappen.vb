Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Threading
Imports System.Globalization
Imports System.Text.Json

''' <summary>Ongedaan maken (Ctrl+Z) en opnieuw doen (Ctrl+Y of Ctrl+Shift+Z) voor een
''' invoerscherm, tot de gebruiker bewaart of het scherm verlaat.
'''
''' Elke wijziging van de staat van het scherm en van de gevolgde velden wordt als
''' stap genoteerd (hoogstens <see cref="MaxStappen"/>). Het scherm geeft aan hoe
''' zijn staat gelezen en teruggezet wordt; de velden worden samen meegenomen
''' (<see cref="Velden"/>).</summary>
Public NotInheritable Class Stappen
    ''' <summary>
    ''' Once a new step makes the undo list longer than this, the oldest step is dropped, so at most
    ''' 40 steps can be undone.
    ''' </summary>
    Public Const MaxStappen As Integer = 40

    Private ReadOnly _stand As Func(Of String)
    Private ReadOnly _zet As Action(Of String)
    Private ReadOnly _ongedaan As New List(Of String)
    Private ReadOnly _opnieuw As New List(Of String)
    Private ReadOnly _velden As New List(Of Control)
    Private ReadOnly _tekstvakken As New List(Of TextBox)
    ''' <summary>
    ''' Nothing until Begin and again after Uit; while it is Nothing no step is recorded and undo
    ''' and redo do nothing.
    ''' </summary>
    Private _huidig As String
    ''' <summary>
    ''' A counter, not a flag, because every restore releases it only in a posted callback, so
    ''' restores can overlap.
    ''' </summary>
    Private _herstellen As Integer
    ''' <summary>
    ''' Counts open Houd results; recording waits until every one is released.
    ''' </summary>
    Private _houden As Integer
    ''' <summary>
    ''' Keeps at most one posted LegStraks pending, so a burst of change events costs one snapshot.
    ''' </summary>
    Private _gepland As Boolean
    Private _knopTerug, _knopVooruit As Button

    ''' <param name="stand">Geeft de staat van het scherm.</param>
    ''' <param name="zet">Zet een staat van het scherm terug.</param>
    Public Sub New(Optional stand As Func(Of String) = Nothing,
                   Optional zet As Action(Of String) = Nothing)
        _stand = stand
        _zet = zet
    End Sub

    ''' <summary>Of het scherm nu stappen mag zetten.</summary>
    Public Property Mag As Func(Of Boolean)

    ''' <summary>Wordt aangeroepen vooraleer er iets teruggezet wordt
    ''' (bv. een afhankelijke keuzelijst leegmaken).</summary>
    Public Property VoorHerstel As Action

    ''' <summary>Wordt daarna aangeroepen, met de omschrijving van wat hersteld werd.</summary>
    Public Property NaHerstel As Action(Of String)

    ''' <summary>Of er nu een stap teruggezet wordt.</summary>
    Public ReadOnly Property Herstelt As Boolean
        Get
            Return _herstellen > 0
        End Get
    End Property

    ''' <summary>
    ''' A missing Mag means always allowed.
    ''' </summary>
    Private Function MagNu() As Boolean
        Return _huidig IsNot Nothing AndAlso (Me.Mag Is Nothing OrElse Me.Mag.Invoke())
    End Function

    ''' <summary>Neem velden mee in de stappen: de hele opgegeven lijst vervangt de
    ''' vorige.</summary>
    Public Sub Velden(ParamArray vakken As Control())
        ' Only the text boxes of the previous list leave the focus check; text boxes added with
        ' Volg alone stay in it.
        For Each t In _velden.OfType(Of TextBox)().ToList()
            _tekstvakken.Remove(t)
        Next
        _velden.Clear()
        For Each v In vakken
            If v IsNot Nothing Then
                _velden.Add(v)
                Volg(v)
            End If
        Next
    End Sub

    ''' <summary>Beluister een veld: elke wijziging kan een stap worden.</summary>
    Public Sub Volg(c As Control)
        ' Een tekstvak legt pas een stap vast wanneer het de focus verliest.
        If TypeOf c Is TextBox Then
            Dim t = DirectCast(c, TextBox)
            _tekstvakken.Add(t)
            ' Typing only schedules a step; the posted check skips it while the box has focus, so
            ' a whole edit becomes one step recorded on LostFocus.
            AddHandler t.TextChanged, Sub(s, e) LegStraks()
            AddHandler t.LostFocus, Sub(s, e) Leg()
        ElseIf TypeOf c Is ComboBox Then
            AddHandler DirectCast(c, ComboBox).SelectionChanged, Sub(s, e) LegStraks()
        ElseIf TypeOf c Is ToggleButton Then
            AddHandler DirectCast(c, ToggleButton).IsCheckedChanged, Sub(s, e) LegStraks()
        ElseIf TypeOf c Is CalendarDatePicker Then
            AddHandler DirectCast(c, CalendarDatePicker).SelectedDateChanged,
                Sub(s, e) LegStraks()
        ElseIf TypeOf c Is NumericUpDown Then
            AddHandler DirectCast(c, NumericUpDown).ValueChanged,
                Sub(s, e) LegStraks()
        End If
    End Sub

    ''' <summary>De huidige staat: de staat van het scherm en de waarden van de velden.</summary>
    Private Function Huidig() As String
        ' The snapshot is a JSON string, so a change is found by comparing strings; values follow
        ' the order of the field list, which ZetVelden relies on.
        Return JsonSerializer.Serialize(New Opname With {
            .S = If(_stand Is Nothing, "", _stand()),
            .V = _velden.Select(AddressOf Waarde).ToList()})
    End Function

    ''' <summary>Begin een nieuwe historiek vanaf de huidige staat.</summary>
    Public Sub Begin()
        _ongedaan.Clear()
        _opnieuw.Clear()
        _huidig = Huidig()
        WerkKnoppenBij()
    End Sub

    ''' <summary>Wis de historiek, bij verlaten van het scherm.</summary>
    Public Sub Uit()
        _ongedaan.Clear()
        _opnieuw.Clear()
        _huidig = Nothing
        WerkKnoppenBij()
    End Sub

    ''' <summary>Leg de huidige staat vast: wisselt de staat, dan is er een stap.</summary>
    Public Sub Leg()
        If _herstellen > 0 OrElse _houden > 0 OrElse _huidig Is Nothing Then Return
        Dim duur = Huidig()
        ' Events that leave every value as it was add no step.
        If duur = _huidig Then Return
        _ongedaan.Add(_huidig)
        ' For example, a 41st entry pushes out the first one.
        If _ongedaan.Count > MaxStappen Then _ongedaan.RemoveAt(0)
        ' A new change makes the redo steps meaningless.
        _opnieuw.Clear()
        _huidig = duur
        WerkKnoppenBij()
    End Sub

    ''' <summary>Leg de staat later vast, met achtergrondprioriteit, zodat meerdere
    ''' wijzigingen in een golf samen een stap worden. Heeft een gevolgd tekstvak dan
    ''' de focus, dan wacht de stap tot het die verliest.</summary>
    Public Sub LegStraks()
        If _gepland OrElse _huidig Is Nothing Then Return
        _gepland = True
        ' Background priority runs after the events still queued, so several changes from one
        ' action end up in one step.
        Dispatcher.UIThread.Post(Sub()
                                     _gepland = False
                                     If Not _tekstvakken.Any(Function(t) t.IsFocused) Then Leg()
                                 End Sub, DispatcherPriority.Background)
    End Sub

    ''' <summary>Houd het vastleggen tegen tot het resultaat vrijgegeven wordt.</summary>
    Public Function Houd() As IDisposable
        _houden += 1
        ' The dispose sets its reference to Nothing, so disposing twice decrements only once.
        Return New Loslaten(Me)
    End Function

    Private NotInheritable Class Loslaten
        Implements IDisposable
        Private _stappen As Stappen

        Public Sub New(s As Stappen)
            _stappen = s
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _stappen IsNot Nothing Then
                _stappen._houden -= 1
                ' What changed while held is recorded as one step.
                _stappen.LegStraks()
                _stappen = Nothing
            End If
        End Sub
    End Class

    Public Sub Ongedaan()
        Herstel(terug:=True)
    End Sub

    Public Sub Opnieuw()
        Herstel(terug:=False)
    End Sub

    Private Sub Herstel(terug As Boolean)
        If Not MagNu() Then Return
        ' This runs even when there turns out to be nothing to restore.
        VoorHerstel?.Invoke()

        ' Een lopende wijziging wordt eerst een gewone stap.
        Leg()

        Dim bron = If(terug, _ongedaan, _opnieuw)
        Dim andere = If(terug, _opnieuw, _ongedaan)
        If bron.Count = 0 Then Return
        Dim staat = bron(bron.Count - 1)
        bron.RemoveAt(bron.Count - 1)
        ' The state being left goes on the other list, so the opposite command returns to it.
        andere.Add(_huidig)

        ' Raised before the values are set, so the change events they fire record no step.
        _herstellen += 1
        Try
            Dim o As Opname = JsonSerializer.Deserialize(Of Opname)(staat)
            ' A missing or shorter list leaves the remaining fields as they are.
            ZetVelden(If(o?.V, New List(Of String)))
            _zet?.Invoke(If(o?.S, ""))
        Finally
            ' In Finally so the current state stays in line with the screen even if the snapshot
            ' cannot be read. It is read back from the controls, so a value a control refused does
            ' not later count as a change.
            _huidig = Huidig()

            ' Pas nadat de uitgestelde afhandelingen gelopen hebben, mag er weer
            ' vastgelegd worden.
            Dispatcher.UIThread.Post(Sub()
                                         ' Posted at the same priority as the LegStraks calls
                                         ' fired by the restore, so those run first and are
                                         ' skipped.
                                         _herstellen -= 1
                                         ' Takes in changes made by handlers that ran after the
                                         ' restore, without making them a step.
                                         If _herstellen = 0 AndAlso _huidig IsNot Nothing Then _huidig = Huidig()
                                         WerkKnoppenBij()
                                     End Sub, DispatcherPriority.Background)
        End Try

        WerkKnoppenBij()
        Dim omschrijving = VT(If(terug, "Ongedaan gemaakt", "Opnieuw gedaan"))
        ' One step takes the singular text.
        NaHerstel?.Invoke(If(_ongedaan.Count = 1,
            VTF($"{omschrijving}. Nog {_ongedaan.Count} stap terug, {_opnieuw.Count} vooruit. Niet bewaard."),
            VTF($"{omschrijving}. Nog {_ongedaan.Count} stappen terug, {_opnieuw.Count} vooruit. Niet bewaard.")))
    End Sub

    Private Sub ZetVelden(waarden As List(Of String))
        ' When the field list changed since the snapshot, extra values or extra fields are
        ' ignored.
        For i = 0 To Math.Min(waarden.Count, _velden.Count) - 1
            ZetWaarde(_velden(i), waarden(i))
        Next
    End Sub

    ''' <summary>De waarde van een veld als string, getallen en datums in de invariante
    ''' cultuur.</summary>
    Public Shared Function Waarde(c As Control) As String
        If TypeOf c Is TextBox Then Return If(CType(c, TextBox).Text, "")
        ' A combo box is kept as its index, -1 when nothing is selected.
        If TypeOf c Is ComboBox Then Return CType(c, ComboBox).SelectedIndex.ToString(CultureInfo.InvariantCulture)
        If TypeOf c Is ToggleButton Then
            Dim aan = CType(c, ToggleButton).IsChecked
            ' An empty string stands for the undetermined state of a three-state toggle.
            Return If(aan Is Nothing, "", If(aan.Value, "1", "0"))
        End If
        If TypeOf c Is CalendarDatePicker Then
            Dim d = CType(c, CalendarDatePicker).SelectedDate
            Return If(d Is Nothing, "", d.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture))
        End If
        If TypeOf c Is NumericUpDown Then
            Dim n = CType(c, NumericUpDown).Value
            Return If(n Is Nothing, "", n.Value.ToString(CultureInfo.InvariantCulture))
        End If
        Return ""
    End Function

    ''' <summary>Zet een waarde terug op een veld, alleen als ze verschilt.</summary>
    Public Shared Sub ZetWaarde(c As Control, w As String)
        ' An unchanged field is not touched, so it raises no change event.
        If Waarde(c) = w Then Return
        If TypeOf c Is TextBox Then
            CType(c, TextBox).Text = w
        ElseIf TypeOf c Is ComboBox Then
            Dim i As Integer
            ' A value that is not a number leaves the selection as it is.
            If Integer.TryParse(w, NumberStyles.Integer, CultureInfo.InvariantCulture, i) Then CType(c, ComboBox).SelectedIndex = i
        ElseIf TypeOf c Is ToggleButton Then
            CType(c, ToggleButton).IsChecked = If(w = "", CType(Nothing, Boolean?), w = "1")
        ElseIf TypeOf c Is CalendarDatePicker Then
            Dim d As Date
            CType(c, CalendarDatePicker).SelectedDate = If(
                Date.TryParseExact(w, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, d), d, CType(Nothing, Date?))
        ElseIf TypeOf c Is NumericUpDown Then
            Dim n As Decimal
            CType(c, NumericUpDown).Value = If(
                Decimal.TryParse(w, NumberStyles.Number, CultureInfo.InvariantCulture, n), n, CType(Nothing, Decimal?))
        End If
    End Sub

    ''' <summary>De knoppen voor ongedaan maken en opnieuw doen.</summary>
    Public Function Knoppen() As StackPanel
        _knopTerug = New Button With {.Content = "↶", .FontSize = 17, .MinWidth = 40, .IsEnabled = False}
        _knopTerug.Classes.Add("Secondary")
        AddHandler _knopTerug.Click, Sub(s, e) Ongedaan()
        _knopVooruit = New Button With {.Content = "↷", .FontSize = 17, .MinWidth = 40, .IsEnabled = False}
        _knopVooruit.Classes.Add("Secondary")
        ToolTip.SetTip(_knopVooruit, "Opnieuw (Ctrl+Y)")
        AddHandler _knopVooruit.Click, Sub(s, e) Opnieuw()
        Dim paneel = New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 6,
                                          .VerticalAlignment = VerticalAlignment.Center}
        paneel.Children.Add(_knopTerug)
        paneel.Children.Add(_knopVooruit)
        ' Only the buttons from the most recent call are kept up to date.
        WerkKnoppenBij()
        Return paneel
    End Function

    Private Sub WerkKnoppenBij()
        Dim mag = MagNu()
        If _knopTerug IsNot Nothing Then
            _knopTerug.IsEnabled = mag AndAlso _ongedaan.Count > 0
            ToolTip.SetTip(_knopTerug, If(_ongedaan.Count = 0, VT("Ongedaan maken (Ctrl+Z). Tot je bewaart."),
                                            If(_ongedaan.Count = 1, VTF($"Ongedaan maken (Ctrl+Z): nog {_ongedaan.Count} stap. Tot je bewaart."),
                                               VTF($"Ongedaan maken (Ctrl+Z): nog {_ongedaan.Count} stappen. Tot je bewaart.")
                                               )))
        End If
        If _knopVooruit IsNot Nothing Then _knopVooruit.IsEnabled = mag AndAlso _opnieuw.Count > 0
    End Sub

    ''' <summary>Koppel de sneltoetsen aan het scherm.</summary>
    Public Sub KoppelToetsen(scherm As Control)
        VensterToetsen.Koppel(scherm, Sub(e) Toets(e))
    End Sub

    ''' <summary>Ctrl+Z maakt ongedaan, Ctrl+Y of Ctrl+Shift+Z doet opnieuw; in een
    ''' tekstvak gaat de toets naar het tekstvak.</summary>
    Public Function Toets(e As KeyEventArgs) As Boolean
        ' Inside a text box Ctrl+Z is left to the text box's own undo.
        If Not MagNu() OrElse VensterToetsen.InTekstvak(e) Then Return False
        If VensterToetsen.IsKeyWithModifiers(e, Key.Z, KeyModifiers.Control) Then
            e.Handled = True
            Ongedaan()
            Return True
        End If
        If VensterToetsen.IsKeyWithModifiers(e, Key.Y, KeyModifiers.Control) OrElse
           VensterToetsen.IsKeyWithModifiers(e, Key.Z, KeyModifiers.Control Or KeyModifiers.Shift) Then
            e.Handled = True
            Opnieuw()
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Snapshots exist only as JSON strings in the lists; S and V are their keys.
    ''' </summary>
    Private Class Opname
        Public Property S As String               ' De staat van het scherm.
        Public Property V As List(Of String)      ' De waarden van de velden, in volgorde.
    End Class

End Class
