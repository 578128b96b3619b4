' Handles keyboard shortcuts, per-column settings rows and window helpers for the Werkblad window,
' which works on the outer OfferteView held in _offerte. ToetsAsync tests keys in a fixed order.
' Window keys (F11, Ctrl+B, line shortcuts, Ctrl+S, Ctrl+F/K, F9) apply anywhere. The remaining
' keys only reach the sheet when focus is not in a TextBox. KolomRegel holds one column's
' visibility, width and colour, and builds a row that edits them and reorders a shared list.
' DetachAndClose unhooks the handlers this window placed on the outer view.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Presenters
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Contract
Imports PrivoNix.Data

Partial Public Class OfferteView
    Inherits UserControl
    Implements IHerkenbaar
    Implements ILaadbaar

    Partial Private Class Werkblad
        Inherits Window


        ''' <summary>
        ''' Removes the handlers stored in _buitenSelectie and _buitenMelding from the outer view's
        ''' grid and notification objects, so those objects stop calling into this window after it
        ''' closes. An open library window is closed too.
        ''' </summary>
        Private Sub DetachAndClose(s As Object, e As EventArgs)
            RemoveHandler _offerte._grid.SelectionChanged, _buitenSelectie
            RemoveHandler _offerte._melding.PropertyChanged, _buitenMelding
            _bibliotheek?.Close()


        End Sub

        Private Function FitsOnScreen(sc As Platform.Screen) _
            As Boolean

            ' VensterX and VensterY must have values. The point tested is the saved corner moved
            ' by Vensterverschuiving on both axes, so a window whose corner only just touches the screen
            ' does not count as fitting.
            Return sc.WorkingArea.Contains(New PixelPoint(_inst.VensterX.Value _
                                                        + OfferteView.Vensterverschuiving, _inst.VensterY.Value _
                                                        + OfferteView.Vensterverschuiving))

        End Function

        Private Sub ToggleWindowState()
            ' Minimized or full-screen states also go to Maximized, since only Maximized maps to
            ' Normal.
            WindowState = If(WindowState = WindowState.Maximized,
                             WindowState.Normal,
                             WindowState.Maximized)

        End Sub

        Private Function MatchesLetterSize(x As (String, Double)) _
            As Boolean

            ' Font sizes are doubles, so a 0.1 tolerance is used: 12.05 matches a Lettergrootte of
            ' 12, but 12.2 does not.
            Return Math.Abs(x.Item2 - _inst.Lettergrootte) < 0.1

        End Function

        Private Function IsColumnAllowed(x As KolomRegel) _
            As Boolean

            ' Non-cost columns always pass. Cost columns are dropped only when the offer has
            ' GeenKost set.
            Return Not x.Def.Kost OrElse Not _offerte.GeenKost

        End Function

        ''' <summary>
        ''' One column in the column chooser, wrapping its definition plus the user's editable
        ''' settings.
        ''' </summary>
        Private Class KolomRegel
            Public Property Def As WerkbladKolomDef
            Public Property Zichtbaar As Boolean
            Public Property Kleur As String = ""
            Public Property Breedte As Double

            ''' <summary>Een bewaarde kolom: zichtbaar, met haar breedte en kleur.</summary>
            Public Sub New(k As WerkbladKolomKeuze)
                ' Only the key, width and colour are stored, so the definition is looked up again
                ' by key.
                Def = Werkbladkolommen.Zoek(k.Sleutel) : Zichtbaar = True : Kleur = k.Kleur : Breedte = k.Breedte
            End Sub

            ''' <summary>Een kolom die (nog) niet gekozen is.</summary>
            Public Sub New(d As WerkbladKolomDef)
                ' Leaves Zichtbaar False, Kleur empty and Breedte 0.
                Def = d
            End Sub

            ''' <summary>De keuze zoals ze bewaard wordt.</summary>
            Public ReadOnly Property Keuze As WerkbladKolomKeuze
                Get
                    ' Zichtbaar is not part of the saved choice.
                    Return New WerkbladKolomKeuze With {.Sleutel = Def.Sleutel, .Breedte = Breedte, .Kleur = Kleur}
                End Get
            End Property

            ''' <summary>Eén regel: een vinkje met de kop (✎ = je kan erin typen), ▲ ▼ om de kolom in lijst te
            ''' verplaatsen (daarna bouwt vernieuw de lijst opnieuw) en de kleur.</summary>
            Public Function RegelDeel(vernieuw As Action, lijst As List(Of KolomRegel)) As Control
                Dim rij As New StackPanel With {.Orientation = Layout.Orientation.Horizontal, .Spacing = 4}
                Dim vink As New CheckBox With {.Content = Def.Kop & If(Def.Bewerkbaar, " ✎", ""), .IsChecked = Zichtbaar, .MinWidth = 220}
                If Def.Uitleg <> "" Then ToolTip.SetTip(vink, Def.Uitleg)
                ' An indeterminate checkbox (Nothing) counts as not visible.
                AddHandler vink.IsCheckedChanged, Sub(s, e) Zichtbaar = vink.IsChecked.GetValueOrDefault()
                rij.Children.Add(vink)
                ' -1 builds the up button and 1 the down button.
                For Each stap In {-1, 1}
                    Dim knop As New Button With {.Content = If(stap < 0, "▲", "▼"), .Padding = New Thickness(6, 0)}
                    knop.Classes.Add("Ghost")
                    AddHandler knop.Click, Sub(s, e)
                                               ' The index is looked up at click time because
                                               ' earlier moves may have changed the order since
                                               ' this row was built. At index 0, ▲ gives -1, and at
                                               ' the last index ▼ gives Count; both are ignored.
                                               Dim naar = lijst.IndexOf(Me) + stap
                                               If naar < 0 OrElse naar >= lijst.Count Then Return
                                               ' Removing first and then inserting at naar swaps
                                               ' with the neighbour: moving index 2 down puts the
                                               ' item after the one that slid into 2.
                                               lijst.Remove(Me)
                                               lijst.Insert(naar, Me)
                                               vernieuw()
                                           End Sub
                    rij.Children.Add(knop)
                Next
                ' The colour picker writes its choice straight back into Kleur.
                rij.Children.Add(Kleurkeuze(Kleur, Sub(w) Kleur = w))
                Return rij
            End Function
        End Class

        Private Async Function ToetsAsync(e As KeyEventArgs) _
            As Task

            ' HasFlag is also true for Ctrl+Shift and other combinations that include Ctrl.
            Dim metCtrl = e.KeyModifiers.HasFlag(KeyModifiers.Control)
            Dim inEditor = TypeOf e.Source Is TextBox

            ' While the dialog layer is shown, no key is handled here; a missing DialoogLaag
            ' counts as not visible.
            If Me.FindControl(Of Grid)("DialoogLaag")?.IsVisible Then

                Return

            ElseIf e.Key = Key.F11 Then

                e.Handled = True
                ' Leaving full screen returns to Maximized, not to the state before F11.
                WindowState = If(WindowState = WindowState.FullScreen,
                                 WindowState.Maximized,
                                 WindowState.FullScreen)

            ElseIf VensterToetsen.IsKeyWithModifiers(e, Key.B, KeyModifiers.Control) _
            AndAlso _offerte._magToevoegen Then

                e.Handled = True
                OpenBibliotheek()

            ElseIf _offerte.LijnSneltoets(e) Then
                e.Handled = True

            ElseIf VensterToetsen.IsKeyWithModifiers(e, Key.S, KeyModifiers.Control) Then

                e.Handled = True
                Await BewaarAsync()

            ElseIf metCtrl _
            AndAlso (e.Key = Key.F OrElse e.Key = Key.K) Then

                e.Handled = True
                _zoeker.Focus2()

            ElseIf e.Key = Key.F9 Then

                e.Handled = True
                _offerte.OpenAnalyse()

            ElseIf inEditor Then
            ElseIf _offerte.StapToets(e) Then
                e.Handled = True
            ElseIf metCtrl AndAlso e.Key = Key.C Then

                e.Handled = True
                Await _offerte.KopieerAsync

            ElseIf metCtrl AndAlso e.Key = Key.X Then

                e.Handled = True
                Await _offerte.KnipAsync

            ElseIf metCtrl AndAlso e.Key = Key.V Then

                e.Handled = True
                Await _offerte.PlakAsync

            ElseIf VensterToetsen.IsKeyWithModifiers(e, Key.D, KeyModifiers.Control) Then

                e.Handled = True
                Await _offerte.DupliceerAsync

            ElseIf VensterToetsen.IsKeyWithModifiers(e, Key.Q, KeyModifiers.Control) Then

                e.Handled = True
                Await _offerte.HoeveelheidDoorvoerenAsync

            ElseIf VensterToetsen.IsKeyWithModifiers(e, Key.H, KeyModifiers.Control) Then

                e.Handled = True
                Await _offerte.ZoekenEnVervangenAsync

            ElseIf e.Key = Key.Delete _
            AndAlso _offerte._magWeg Then

                e.Handled = True
                Await _offerte.VerwijderAsync

            End If

        End Function

        Private Async Function BewaarAsync() As Task

            ' Saving is skipped when the outer save button is absent or disabled, so Ctrl+S
            ' follows the same rule as that button.
            If _offerte._bewaar IsNot Nothing AndAlso
                _offerte._bewaar.IsEnabled Then

                Await _offerte.BewaarAsync

                ' Refreshes the window only after the save has finished.
                Vernieuw()

            End If

        End Function

    End Class

End Class
