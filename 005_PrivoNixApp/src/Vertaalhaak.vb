' Hooks class-level change handlers on the caption properties of Avalonia controls so that, while
' French is active, each new caption is swapped for its translation. A weak per-object table keeps
' the Dutch original per property. Koppel must run before the controls get their texts. Pas does
' the per-value work, and a thread-static flag stops its own SetCurrentValue from re-entering it.
' Nederlands reads the Dutch text back, and Herbouw walks a logical tree after a language switch
' to restore originals and translate again.
Imports System.Runtime.CompilerServices
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.LogicalTree

Public Module Vertaalhaak

    ' Koppelt eenmalig een handler aan elke eigenschap met een opschrift: tekst,
    ' inhoud, headers, watermarks, tips en venstertitels. Elke nieuwe waarde gaat
    ' door `Vertaling.Tekst`; een bekende vertaling komt terug, een onbekende
    ' blijft precies wat er stond.
    Public Sub Koppel()
        ' Later calls return at once, so each handler is attached only once.
        If _gekoppeld Then Exit Sub
        _gekoppeld = True


        AvaloniaObjectExtensions.AddClassHandler(Of TextBlock)(TextBlock.TextProperty.Changed,
            Sub(o As TextBlock, e As AvaloniaPropertyChangedEventArgs) Pas(o, TextBlock.TextProperty, e.NewValue))
        AvaloniaObjectExtensions.AddClassHandler(Of ContentControl)(ContentControl.ContentProperty.Changed,
            Sub(o As ContentControl, e As AvaloniaPropertyChangedEventArgs) Pas(o, ContentControl.ContentProperty, e.NewValue))
        AvaloniaObjectExtensions.AddClassHandler(Of HeaderedContentControl)(HeaderedContentControl.HeaderProperty.Changed,
            Sub(o As HeaderedContentControl, e As AvaloniaPropertyChangedEventArgs) Pas(o, HeaderedContentControl.HeaderProperty, e.NewValue))
        AvaloniaObjectExtensions.AddClassHandler(Of HeaderedSelectingItemsControl)(HeaderedSelectingItemsControl.HeaderProperty.Changed,
            Sub(o As HeaderedSelectingItemsControl, e As AvaloniaPropertyChangedEventArgs) Pas(o, HeaderedSelectingItemsControl.HeaderProperty, e.NewValue))
        AvaloniaObjectExtensions.AddClassHandler(Of TextBox)(TextBox.WatermarkProperty.Changed,
            Sub(o As TextBox, e As AvaloniaPropertyChangedEventArgs) Pas(o, TextBox.WatermarkProperty, e.NewValue))
        ' Tip is an attached property owned by ToolTip, so its handler is registered for every
        ' Control rather than for the owner type.
        AvaloniaObjectExtensions.AddClassHandler(Of Control)(ToolTip.TipProperty.Changed,
            Sub(o As Control, e As AvaloniaPropertyChangedEventArgs) Pas(o, ToolTip.TipProperty, e.NewValue))
        AvaloniaObjectExtensions.AddClassHandler(Of Window)(Window.TitleProperty.Changed,
            Sub(o As Window, e As AvaloniaPropertyChangedEventArgs) Pas(o, Window.TitleProperty, e.NewValue))
    End Sub

    ' Vertaalt een nieuwe waarde in het Frans en onthoudt het Nederlandse
    ' origineel, zodat het later teruggezet kan worden.
    Private Sub Pas(o As AvaloniaObject, p As AvaloniaProperty, waarde As Object)
        ' The flag is set while this module writes a value itself. The change event from that
        ' write lands here and is ignored, so the translated text is neither stored as an original
        ' nor translated again.
        If _bezig Then
            Exit Sub
        End If

        ' Any fresh value drops the stored original for this property, so Herbouw and Nederlands
        ' never bring back stale Dutch text over something code set later. The lookup is skipped
        ' until at least one translation has happened.
        If _ooitVertaald Then
            Vergeet(o, p)
        End If

        If Vertaling.IsFrans Then
            Dim tekst As String = TryCast(waarde, String)

            If Not String.IsNullOrEmpty(tekst) AndAlso Not IsGegeven(o) Then
                Dim vertaald As String = Vertaling.Tekst(tekst)

                ' When a string has no translation it comes back equal, so nothing is stored or
                ' set. The reference test is the cheap first check, and the value compare also
                ' catches an equal but distinct string.
                If Not Object.ReferenceEquals(vertaald, tekst) AndAlso vertaald <> tekst Then
                    Onthoud(o, p, tekst)
                    _bezig = True

                    Try
                        ' SetCurrentValue changes the shown value without replacing a binding or
                        ' style setter as the value source.
                        o.SetCurrentValue(p, vertaald)
                    Finally
                        _bezig = False
                    End Try
                End If
            End If
        End If
    End Sub

    ' Wat in een datagrid-cel staat (tot vijf niveaus hoger) is gegeven, geen
    ' opschrift: dat vertalen we niet.
    Private Function IsGegeven(o As AvaloniaObject) As Boolean
        Dim l = TryCast(o, ILogical)

        ' Checks the object itself plus at most four logical parents (depths 0 to 4). A
        ' DataGridCell higher up is not found.
        For diepte = 0 To 4
            If l Is Nothing Then Exit For
            If TypeOf l Is DataGridCell Then Return True
            l = l.LogicalParent
        Next

        Return False
    End Function

    Private Sub Vergeet(o As AvaloniaObject, p As AvaloniaProperty)
        Dim m As Dictionary(Of AvaloniaProperty, String) = Nothing

        If Origineel.TryGetValue(o, m) Then
            m.Remove(p)
        End If
    End Sub

    ' De Nederlandstalige tekst van een Avalonia-eigenschap op een specifieke Avalonia-node;
    ' het origineel als we die vertaald zagen, anders de huidige inhoud.
    Public Function Nederlands(o As AvaloniaObject, p As AvaloniaProperty) As Object
        ' Returns the stored Dutch text only while the property is still translated. Otherwise it
        ' returns the live value, which need not be a string.
        If o Is Nothing Then Return Nothing

        Dim m As Dictionary(Of AvaloniaProperty, String) = Nothing
        Dim tekst As String = Nothing

        If Origineel.TryGetValue(o, m) AndAlso m.TryGetValue(p, tekst) Then
            Return tekst
        End If

        Return o.GetValue(p)
    End Function

    Private Sub Onthoud(o As AvaloniaObject, p As AvaloniaProperty, nl As String)
        ' Once set, Pas starts clearing entries for every changed property. A property that is
        ' translated again overwrites its earlier original.
        _ooitVertaald = True
        Dim m As Dictionary(Of AvaloniaProperty, String) = Nothing

        If Not Origineel.TryGetValue(o, m) Then
            m = New Dictionary(Of AvaloniaProperty, String)()
            Origineel.Add(o, m)
        End If

        m(p) = nl
    End Sub

    ' Herbouw -- zet alles onder `wortel` opnieuw: het Nederlandse origineel
    ' terug, of in het Frans de vertaling van nu.
    Public Sub Herbouw(wortel As Control)
        If wortel Is Nothing Then Exit Sub

        ' The root is added by hand because GetLogicalDescendants yields only its descendants.
        Dim knopen = New List(Of AvaloniaObject) From {wortel}
        knopen.AddRange(wortel.GetLogicalDescendants().OfType(Of AvaloniaObject)())

        For Each o In knopen
            Dim m As Dictionary(Of AvaloniaProperty, String) = Nothing
            Origineel.TryGetValue(o, m)

            For Each p In Eigenschappen
                ' Only properties that the node's type can carry are touched. Tip is tested
                ' separately because its owner type is ToolTip, not the control.
                If p.OwnerType.IsAssignableFrom(o.GetType()) OrElse (Object.ReferenceEquals(p, ToolTip.TipProperty) AndAlso TypeOf o Is Control) Then
                    Dim tekst As String = Nothing

                    ' The Dutch text is written back under the guard, so Pas neither drops the
                    ' entry nor translates it during the write. In French, Pas is then run by
                    ' hand, which stores the original again and applies the current translation.
                    If m IsNot Nothing AndAlso m.TryGetValue(p, tekst) Then
                        _bezig = True

                        Try
                            o.SetCurrentValue(p, tekst)
                        Finally
                            _bezig = False
                        End Try

                        If Vertaling.IsFrans Then
                            Pas(o, p, tekst)
                        End If
                    ElseIf Vertaling.IsFrans Then
                        Pas(o, p, o.GetValue(p))
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' The table holds originals without keeping controls alive, and an entry disappears when its
    ''' control is collected.
    ''' </summary>
    Private ReadOnly Origineel As New ConditionalWeakTable(Of AvaloniaObject, Dictionary(Of AvaloniaProperty, String))()
    ''' <summary>
    ''' The guard is per thread, so a write on one thread does not hide changes on another.
    ''' </summary>
    <ThreadStatic> Private _bezig As Boolean
    Private _gekoppeld, _ooitVertaald As Boolean
    ''' <summary>
    ''' Must list the same seven properties that Koppel hooks, since Herbouw revisits only these.
    ''' </summary>
    Private ReadOnly Eigenschappen() As AvaloniaProperty = {TextBlock.TextProperty, ContentControl.ContentProperty, HeaderedContentControl.HeaderProperty, HeaderedSelectingItemsControl.HeaderProperty, TextBox.WatermarkProperty, ToolTip.TipProperty, Window.TitleProperty}
End Module
