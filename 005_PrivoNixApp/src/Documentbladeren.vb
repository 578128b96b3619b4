' Moves between documents and keeps two "previous" and "next" buttons current, using delegates the
' host screen sets. Neighbours come from a browse list when Bladerlijsten.Zoek finds one for the
' current key; otherwise the OpNummer delegate is asked. Koppel or MetTerug attaches the buttons,
' WerkBijAsync refreshes their enabled state and tooltips, and BladerAsync (from a click or
' Ctrl+PageUp/PageDown) finds the neighbour, asks MagWeggaan and opens it.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Layout

''' <summary>Voor- en achteruit bladeren tussen documenten.
''' ⌃PageUp / ⌃PageDown gaan naar het vorige resp. volgende document.</summary>
Public Class Documentbladeren

    ''' <summary>Onderwerp in de tooltips en meldingen.</summary>
    Public Property Naam As Func(Of String) = Function() "document"

    ''' <summary>Welke schermen deze bladeren-logica gebruiken.</summary>
    Public Property Schermen As Func(Of String()) = Function() Array.Empty(Of String)()

    ''' <summary>
    ''' Passed, together with the key and Schermen, as the first argument to Bladerlijsten.Zoek when
    ''' looking for a browse list.
    ''' </summary>
    Public Property TerugNaar As Func(Of Control) = Function() Nothing

    ''' <summary>Sleutel van het huidige document op het scherm; "" als er geen is.</summary>
    Public Property Sleutel As Func(Of String) = Function() ""

    ''' <summary>Zoekt op nummer het vorige (False) of volgende (True) document; geeft (sleutel, tekst) in een Task.</summary>
    Public Property OpNummer As Func(Of Boolean, Task(Of (String, String)))

    ''' <summary>Opent het document voor een sleutel, buiten de lijst om.</summary>
    Public Property Openen As Action(Of String)

    ''' <summary>Tekst voor een rij en sleutel in de tooltip; standaard het deel van de sleutel vóór "|".</summary>
    Public Property Tekst As Func(Of Object, String, String)

    ''' <summary>Vraagt of het venster mag weggaan bij ongesaveerde velden van de gebruiker.</summary>
    Public Property MagWeggaan As Func(Of Task(Of Boolean))

    ''' <summary>Melding aan de gebruiker.</summary>
    Public Property Melding As Action(Of String)

    ''' <summary>
    ''' Set by Koppel; WerkBijAsync does nothing while either one is Nothing.
    ''' </summary>
    Private _vorige As Button, _volgende As Button
    ''' <summary>
    ''' Raised on each WerkBijAsync call so that only the newest call, after its awaits, writes the
    ''' buttons' state.
    ''' </summary>
    Private _versie As Integer

    ''' <summary>
    ''' Both fields are stored even when a button is Nothing, so WerkBijAsync then stays idle. The
    ''' buttons start disabled until WerkBijAsync has found neighbours.
    ''' </summary>
    Public Sub Koppel(vorigeKnop As Button, volgendeKnop As Button)
        _vorige = vorigeKnop : _volgende = volgendeKnop
        If vorigeKnop Is Nothing OrElse volgendeKnop Is Nothing Then Return
        vorigeKnop.IsEnabled = False
        volgendeKnop.IsEnabled = False
        AddHandler vorigeKnop.Click, Async Sub(s, e) Await BladerAsync(False)
        AddHandler volgendeKnop.Click, Async Sub(s, e) Await BladerAsync(True)
        ' Placeholder tooltips without neighbour text; WerkBijAsync replaces them.
        ToolTip.SetTip(vorigeKnop, VtF($"Vorige {Vt(Naam.Invoke(), "aantal")} (Ctrl+PageUp)"))
        ToolTip.SetTip(volgendeKnop, VtF($"Volgende {Vt(Naam.Invoke(), "aantal")} (Ctrl+PageDown)"))
    End Sub

    ''' <summary>Koppelt ⌃PageUp / ⌃PageDown voor het scherm.</summary>
    Public Sub KoppelToetsen(scherm As Control)
        VensterToetsen.Koppel(scherm, Sub(e) Toets(e))
    End Sub

    ''' <summary>
    ''' Returns True and marks the event handled only for Ctrl+PageUp or Ctrl+PageDown. BladerAsync
    ''' is started without being awaited, so the key handler returns at once.
    ''' </summary>
    Public Function Toets(e As KeyEventArgs) As Boolean
        If VensterToetsen.IsKeyWithModifiers(e, Key.PageUp, KeyModifiers.Control) _
            OrElse VensterToetsen.IsKeyWithModifiers(e, Key.PageDown, KeyModifiers.Control) Then
            ' PageDown gives vooruit = True (next), PageUp gives False (previous).
            e.Handled = True : BladerAsync(e.Key = Key.PageDown)
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Nothing here means no browse list applies, and callers fall back to OpNummer.
    ''' </summary>
    Private Function LijstVan(k As String) As Bladerlijsten.Lijst
        Return Bladerlijsten.Zoek(TerugNaar.Invoke(), k, Schermen.Invoke())
    End Function

    Private Function TekstVan(rij As Object, k As String) As String
        ' Appending "" turns a Nothing result into an empty string.
        If Tekst IsNot Nothing Then Return Tekst.Invoke(rij, k) & ""
        ' Without a Tekst delegate, the key "A12|x" gives "A12", and a Nothing key gives "".
        Return (k & "").Split("|"c)(0)
    End Function

    ''' <summary>Leest buren van de huidige sleutel; enkel de knoptooltips en inschakelingen wijzigen.</summary>
    Public Async Function WerkBijAsync() As Task
        If _vorige Is Nothing OrElse _volgende Is Nothing Then Return
        Dim vorige As Button = _vorige, volgende As Button = _volgende
        _versie += 1
        ' Local copy compared after the awaits: if another call raised _versie meanwhile, this
        ' result is dropped.
        Dim versie As Integer = _versie
        Dim m As String = Vt(Naam.Invoke(), "aantal")
        Dim s As String = Sleutel.Invoke() & ""
        ' No current document: both buttons are disabled and the tooltips are left unchanged.
        If s = "" Then
            vorige.IsEnabled = False
            volgende.IsEnabled = False
            Return
        End If
        Dim vorigeSleutel As String = "", volgendeSleutel As String = "", vorigeTekst As String = "", volgendeTekst As String = ""
        Dim inLijst As Boolean = False
        ' Any failure is swallowed, which leaves the keys empty, so both buttons end up disabled
        ' with "Geen …" tooltips.
        Try
            Dim l As Bladerlijsten.Lijst = LijstVan(s)
            If l IsNot Nothing Then
                inLijst = True
                Dim p = Bladerlijsten.Buur(l, s, False), v = Bladerlijsten.Buur(l, s, True)
                If p IsNot Nothing Then vorigeSleutel = p.Value.Item2 : vorigeTekst = TekstVan(p.Value.Item1, p.Value.Item2)
                If v IsNot Nothing Then volgendeSleutel = v.Value.Item2 : volgendeTekst = TekstVan(v.Value.Item1, v.Value.Item2)
            ElseIf OpNummer IsNot Nothing Then
                ' The previous and next lookups run one after the other, not in parallel.
                Dim pv As (String, String) = Await OpNummer.Invoke(False)
                Dim vv As (String, String) = Await OpNummer.Invoke(True)
                vorigeSleutel = pv.Item1 & "" : vorigeTekst = pv.Item2 & "" : volgendeSleutel = vv.Item1 & "" : volgendeTekst = vv.Item2 & ""
            End If
        Catch
        End Try
        ' Also skipped when Koppel has attached other buttons since this call began.
        If versie = _versie AndAlso vorige Is _vorige Then
            Dim nr As String = Vt(If(inLijst, "in de lijst", "op nummer"))
            ' A button is enabled exactly when a neighbour key was found; the text alone does not
            ' count.
            vorige.IsEnabled = vorigeSleutel <> ""
            volgende.IsEnabled = volgendeSleutel <> ""
            ' The ": text" part appears only when the neighbour text is non-empty.
            ToolTip.SetTip(vorige, If(vorigeSleutel <> "", VtF($"Vorige {m} {nr}{If(vorigeTekst <> "", ": " & vorigeTekst, "")} (Ctrl+PageUp)"), VtF($"Geen vorige {m} {nr} (Ctrl+PageUp)")))
            ToolTip.SetTip(volgende, If(volgendeSleutel <> "", VtF($"Volgende {m} {nr}{If(volgendeTekst <> "", ": " & volgendeTekst, "")} (Ctrl+PageDown)"), VtF($"Geen volgende {m} {nr} (Ctrl+PageDown)")))
        End If
    End Function

    ''' <summary>Zet de terugknop met ◀ vorige en ▶ volgende in één rij.</summary>
    Public Function MetTerug(terugKnop As Button) As Control
        Dim vorige As Button = New Button() With {.Content = "◀", .MinWidth = 36, .VerticalAlignment = VerticalAlignment.Top}
        Dim volgende As Button = New Button() With {.Content = "▶", .MinWidth = 36, .VerticalAlignment = VerticalAlignment.Top}
        vorige.Classes.Add("Secondary")
        volgende.Classes.Add("Secondary")
        Koppel(vorige, volgende)
        ' The back button's margin moves to the row, so the row takes the button's place and the
        ' button sits flush inside it.
        Dim marge As Thickness = terugKnop.Margin
        terugKnop.Margin = New Thickness(0)
        Dim rij As StackPanel = New StackPanel() With {.Orientation = Orientation.Horizontal,
                                                        .Spacing = 4, .VerticalAlignment = VerticalAlignment.Top, .Margin = marge}
        rij.Children.Add(terugKnop)
        rij.Children.Add(vorige)
        rij.Children.Add(volgende)
        ' Queued on the UI thread instead of awaited, so the caller gets the row back first and
        ' the buttons are filled in afterwards.
        Avalonia.Threading.Dispatcher.UIThread.Post(Async Sub() Await WerkBijAsync())
        Return rij
    End Function

    ''' <summary>
    ''' Finds the neighbour in the given direction, reports failure or absence through Melding, and
    ''' opens the neighbour only when MagWeggaan allows it.
    ''' </summary>
    Public Async Function BladerAsync(vooruit As Boolean) As Task
        Dim s As String = Sleutel.Invoke() & ""
        If s = "" Then Return
        Dim m As String = Vt(Naam.Invoke(), "aantal")
        Dim l As Bladerlijsten.Lijst = LijstVan(s)
        Dim doel As Object = Nothing, label As String = ""
        Try
            If l IsNot Nothing Then
                Dim b = Bladerlijsten.Buur(l, s, vooruit)
                If b IsNot Nothing Then doel = b.Value.Item1 : label = b.Value.Item2
            ElseIf OpNummer IsNot Nothing Then
                ' Only the key from OpNummer is used; its text part is ignored here.
                Dim k As (String, String) = Await OpNummer.Invoke(vooruit)
                label = k.Item1 & ""
            End If
        Catch ex As Exception
            ' Lookup errors end the call with the exception message after a direction-specific
            ' prefix.
            Melding?.Invoke(If(vooruit, VtF($"De volgende {m} zoeken lukte niet: "), VtF($"De vorige {m} zoeken lukte niet: ")) & ex.Message)
            Return
        End Try
        ' An empty key means no neighbour in that direction; the message adds " in de lijst" only
        ' on the list path.
        If label = "" Then
            Dim laatste As String = If(l IsNot Nothing, Vt(" in de lijst"), "")
            Melding?.Invoke(If(vooruit, VtF($"Er is geen volgende {m}{laatste}."), VtF($"Er is geen vorige {m}{laatste}.")))
            Return
        End If
        ' A False answer, for example when unsaved fields should be kept, cancels navigation
        ' without a message.
        If MagWeggaan IsNot Nothing AndAlso Not Await MagWeggaan.Invoke() Then Return
        If l IsNot Nothing Then
            ' The grid selection moves to the neighbour row before the list's own Open delegate
            ' receives its key.
            l.Grid.SelectedItem = doel
            l.Open.Invoke(label)
        Else
            ' Without a list the key goes to Openen; if that is Nothing, nothing opens.
            Openen?.Invoke(label)
        End If
    End Function

End Class
