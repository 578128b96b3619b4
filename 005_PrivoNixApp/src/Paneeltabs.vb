' Keeps a row of tab buttons, each of which opens or closes one detail panel inside a shared
' container. Voeg wraps each piece of content in a hidden Panel, adds it to the panel holder and
' creates a button whose click calls Kies. Kies toggles Open, calls Toon to refresh the buttons,
' panels and titles, and then stores the choice per _soort. Onthouden reads that stored key back,
' so a caller can set Open to it and call Toon.
Imports Avalonia.Controls
Imports Avalonia.Interactivity

Public Class Paneeltabs

    Private ReadOnly _soort As String 'Onthouden welk paneel open is (zie Instellingen.BewaarOpenPaneel())
    Private ReadOnly _knoppen As Panel 'Paneel welke de tab-knoppen bevat
    Private ReadOnly _vak As Control 'Houder die altijd het detailvak bevat
    Private ReadOnly _houders As Panel 'Houder die alle detail-panelen bevat
    Private ReadOnly _panelen As New List(Of (Sleutel As String,
                                              Knop As Button,
                                              Paneel As Panel,
                                              Titel As Func(Of String),
                                              BijOpenen As Action)) 'Bij te houden panelen

    Public Sub New(soort As String, knoppen As Panel, vak As Control, houders As Panel)
        _soort = soort
        _knoppen = knoppen
        _vak = vak
        _houders = houders

        ' The container stays hidden until Toon finds a registered panel whose key matches Open.
        _vak.IsVisible = False
    End Sub

    Public Sub New(soort As String)
        Me.New(soort, New StackPanel With {.Orientation = Avalonia.Layout.Orientation.Horizontal, .Spacing = 2}, MaakVak(), New Panel)
        ' This works because MaakVak returns a Border; the child can only be set after Me.New,
        ' which must be the first statement.
        DirectCast(_vak, Border).Child = _houders
    End Sub

    Private Shared Function MaakVak() As Border
        Dim vak As New Border
        vak.Classes.Add("Card")
        vak.Classes.Add("Compact")
        Return vak
    End Function

    Public ReadOnly Property Knoppen As Control
        Get
            Return _knoppen
        End Get
    End Property

    Public ReadOnly Property Vak As Control
        Get
            Return _vak
        End Get
    End Property

    ''' <summary>
    ''' An empty string means no panel is open.
    ''' </summary>
    Public Property Open As String = ""

    Public ReadOnly Property Aantal As Integer
        Get
            Return _panelen.Count
        End Get
    End Property

    Public Function Heeft(sleutel As String) As Boolean
        ' Voeg does not reject duplicate keys, so panels that share a key would open and close
        ' together.
        Return _panelen.Any(Function(p) p.Sleutel = sleutel)
    End Function

    Public Function Onthouden() As String
        Dim sleutel As String = Nothing
        ' Returns Nothing when no settings map exists or when it has no entry for this _soort.
        Instellingen.Huidig.OpenPaneel?.TryGetValue(_soort, sleutel)
        Return sleutel
    End Function

    Public Sub Voeg(sleutel As String, inhoud As Control, titel As Func(Of String), Optional bijOpenen As Action = Nothing)

        Dim paneel As Panel = New Panel With {.IsVisible = False}
        paneel.Children.Add(inhoud)
        _houders.Children.Add(paneel)

        Dim knop As New Button
        knop.Classes.Add("Paneeltab")
        ToolTip.SetTip(knop, "Klik om open of dicht te klappen")
        AddHandler knop.Click, Sub(s, e)
                                   Kies(sleutel)
                               End Sub
        _knoppen.Children.Add(knop)

        _panelen.Add((sleutel, knop, paneel, titel, bijOpenen))

    End Sub

    Public Sub Kies(sleutel As String)
        'Kies het visualiseren paneel
        Open = If(Open = sleutel, "", sleutel)
        Toon()

        ' The choice is saved only when Program.Schermafdruk is empty.
        If Program.Schermafdruk = "" Then
            'Stil de ingestelde waarden bij naar de Config bestanden
            Instellingen.BewaarOpenPaneel(_soort, Open)
        End If
    End Sub

    Public Sub Toon()
        ' With no panels registered, the container's visibility and the button titles are left
        ' unchanged.
        If _panelen.Count = 0 Then Exit Sub

        For Each p In _panelen
            Dim isOpen = (p.Sleutel = Me.Open)
            p.Knop.Classes.Set("Actief", isOpen)
            ' BijOpenen runs on every Toon call for the open panel, not only the first time it
            ' opens.
            p.Paneel.IsVisible = isOpen

            'Change detail pane
            If isOpen Then p.BijOpenen?.Invoke()
        Next

        ' If Open names a key that was never registered, the whole container stays hidden.
        _vak.IsVisible = _panelen.Any(Function(p) p.Sleutel = Me.Open)

        WerkTitelsBij()
    End Sub

    Public Sub WerkTitelsBij()
        For Each p In _panelen
            ' Titel is called again on each refresh, so the text follows VertaalFuncties.Vt; an
            ' open tab gets an up arrow and a closed tab a down arrow.
            p.Knop.Content = VertaalFuncties.Vt(p.Titel.Invoke) & If(p.Sleutel = Me.Open, "  ▴", "  ▾")
        Next
    End Sub
End Class
