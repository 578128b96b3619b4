Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Media
Imports Avalonia.Layout
Imports PrivoNix.Beheer
Imports PrivoNix.Relaties

Partial Public Class BeheerPaneel
    Inherits UserControl

    ''' <summary>Bouwt het invoer-control voor één veld in de editorkaart. Een
    ''' Verwijzing wordt ingevuld uit de passende keuzelijst. Geeft het hele
    ''' veldblok (label + invoer) en de invoer (voor het vullen en uitlezen) terug.</summary>
    Private Async Function MaakVeldAsync(v As BeheerVeld, f As BeheerFiche) As Task(Of (Control, Control))
        ' Elk veld krijgt boven zijn invoer een label (Kaart.CreateTextBlock), zodat
        ' labels en invoerregels netjes uitgelijnd onder elkaar komen.
        Dim rij As New StackPanel With {.Spacing = 5}
        Dim label = VertaalFuncties.Vt(v.Label) & If(v.Verplicht, " *", "")

        Dim invoer As Control
        ' With composition on, costprice columns are shown but cannot be edited.
        Dim onbewerkbaar = v.AlleenLezen _
                        OrElse (_metSamenstelling AndAlso v.Kolom.StartsWith("costprice", StringComparison.OrdinalIgnoreCase))
        Select Case v.Soort
            Case VeldSoort.Lang, VeldSoort.Getal, VeldSoort.Valuta
                Dim t As New TextBox With {.Text = Formatteer(v, f.Getal(v.Kolom)),
                                           .TextAlignment = TextAlignment.Right}   ' getallen rechts
                Dim g As Double
                AddHandler t.TextChanged, Sub(s, e) If LeesGetal(t.Text, g) Then Gewijzigd(v, g)
                ' bij verlaten het getal normaliseren
                AddHandler t.LostFocus, Sub(s, e)
                                            If t.Text = "" Then Return
                                            Dim gelezen = LeesGetal(t.Text, g)
                                            ' Unreadable input is rewritten from the card's value.
                                            ' Valid input is formatted with the field's decimals,
                                            ' and that text change is stored again through
                                            ' TextChanged.
                                            If Not gelezen Then t.Text = Formatteer(v, f.Getal(v.Kolom)) _
                                            Else t.Text = Formatteer(v, g)
                                        End Sub
                invoer = t
            Case VeldSoort.Ja
                Dim k As New CheckBox With {.Content = label, _
                                            .IsChecked = (f.Getal(v.Kolom) <> 0),
                                            .Margin = New Thickness(0, 18, 0, 0)}   ' uitgelijnd op invoervelden, niet op hun labels
                AddHandler k.IsCheckedChanged,
                    Sub(s, e)
                        Gewijzigd(v, CDec(If(k.IsChecked = True, 1, 0)))
                        If v.Kolom = "active" Then ToonGewijzigd()   ' verbergt/toont de andere actieknoppen
                    End Sub
                invoer = k
            Case VeldSoort.Datum
                Dim d As Object = f.Waarden.GetValueOrDefault(v.Kolom)
                Dim t As New CalendarDatePicker _
                    With {.SelectedDateFormat = CalendarDatePickerFormat.Custom, _
                          .CustomDateFormatString = "dd/MM/yyyy",
                          .HorizontalAlignment = HorizontalAlignment.Stretch}
                ' Anything that is not a Date, including a missing value, shows as no date.
                t.SelectedDate = If(TypeOf d Is Date, CType(d, Date?), CType(Nothing, Date?))
                AddHandler t.SelectedDateChanged,
                    Sub(s, e)
                        If t.SelectedDate Is Nothing Then Gewijzigd(v, Nothing) _
                                    Else Gewijzigd(v, t.SelectedDate.Value)
                    End Sub
                invoer = t
            Case VeldSoort.Verwijzing
                Dim cmb As New ComboBox With {.HorizontalAlignment = HorizontalAlignment.Stretch}
                Await VulKeuzeAsync(cmb, v, f)
                AddHandler cmb.SelectionChanged,
                    Async Sub(s, e)
                        If _vullen Then Return
                        Dim k = TryCast(cmb.SelectedItem, Keuze)
                        If k Is Nothing Then Return
                        Gewijzigd(v, k.Waarde)
                        ' Another catalogue offers its own groups.
                        Dim groep As Control = Nothing
                        If v.Kolom = "catalog_id" AndAlso _velden.TryGetValue("group_id", groep) Then Await VulKeuzeAsync(DirectCast(groep, ComboBox), _definitie.Veld("group_id"), _fiche)
                    End Sub
                invoer = cmb
            Case VeldSoort.Relatie
                ' vrije tekst met voorstellen uit de lijst van het veld
                Dim t As New AutoCompleteBox With {.Text = f.Tekst(v.Kolom),
                                                  .FilterMode = AutoCompleteFilterMode.Contains,
                                                  .MinimumPrefixLength = 0,
                                                  .ItemsSource = _lijsten.Van(v.Lijst).Select(Function(k) k.Tekst).Distinct().ToList(),
                                                  .HorizontalAlignment = HorizontalAlignment.Stretch}
                AddHandler t.TextChanged, Sub(s, e)
                                              Dim tekst = If(t.Text, "").Trim()
                                              ' A unit is kept as its text (documents read and translate
                                              ' material.unit as text). Otherwise empty text stores 0 and any
                                              ' other text the value the list gives for that text.
                                              If v.Lijst = "eenheid" Then Gewijzigd(v, tekst) _
                                              Else If tekst = "" Then Gewijzigd(v, 0) _
                                              Else Gewijzigd(v, If(_lijsten.Van(v.Lijst).FirstOrDefault(Function(k) k.Tekst = tekst)?.Waarde, 0))
                                          End Sub
                ' bij het openen alles selecteren, wegvegen is één toets
                AddHandler t.GotFocus, Sub(s, e)
                                           Dim tb = Avalonia.VisualTree.VisualExtensions.FindDescendantOfType(Of TextBox)(t)
                                           If tb Is Nothing = False Then tb.SelectAll()
                                       End Sub
                invoer = t
            Case Else
                Dim t As New TextBox With {.Text = f.Tekst(v.Kolom)}
                If v.Soort = VeldSoort.Memo Then
                    t.AcceptsReturn = True : t.TextWrapping = TextWrapping.Wrap : t.MinHeight = 64
                End If
                AddHandler t.TextChanged, Sub(s, e) Gewijzigd(v, t.Text)
                If v.Hoofdletters Then AddHandler t.LostFocus,
                    Sub(s, e)
                        If t.Text = "" Then Return
                        Dim reeks = t.Text.Split(Chr(10))
                        ' Only the first two lines are capitalised, e.g. "abc\ndef\nghi" becomes
                        ' "Abc\nDef\nghi".
                        For i = 0 To Math.Min(1, reeks.Length - 1)
                            Dim w = reeks(i)
                            reeks(i) = If(w = "", "", w.Substring(0, 1).ToUpper() & w.Substring(1))
                        Next
                        t.Text = String.Join(Chr(10), reeks)
                    End Sub
                invoer = t
        End Select

        invoer.IsEnabled = Not onbewerkbaar

        ' The checkbox carries its own label as content, so it gets no separate label.
        If v.Soort <> VeldSoort.Ja Then rij.Children.Add(Kaart.CreateTextBlock(label, "FieldLabel"))
        rij.Children.Add(invoer)
        If v.Uitleg <> "" Then
            Dim uitleg = Kaart.CreateTextBlock(v.Uitleg, "Muted")
            uitleg.TextWrapping = TextWrapping.Wrap : uitleg.FontSize = 11
            rij.Children.Add(uitleg)
        End If
        Return (rij, invoer)
    End Function

    ''' <summary>Vult een keuzelijst met de keuzes van het veld en selecteert de huidige waarde.</summary>
    Private Async Function VulKeuzeAsync(cmb As ComboBox, v As BeheerVeld, f As BeheerFiche) As Task
        Dim keuzes As List(Of Keuze)
        If v.Lijst = "groep" Then
            ' A group definition asks for kind 0; any other definition passes its own kind number
            ' along with the card's catalog_id.
            Dim soort = If(_definitie.Soort = BeheerSoort.Groep, 0, CInt(_definitie.Soort))
            keuzes = Await _diensten.Beheer.GroepenAsync(soort, f.Geheel("catalog_id"))
        Else
            keuzes = _lijsten.Van(v.Lijst)
        End If

        Dim waarde = f.Geheel(v.Kolom)
        Dim lijst As New List(Of Keuze)
        ' The empty choice is offered only when the field is optional or still has no value. A
        ' required field that has a value cannot be set back to 0.
        If Not v.Verplicht OrElse waarde = 0 Then
            lijst.Add(New Keuze With {.Waarde = 0, .Tekst = If(v.Verplicht, "— kies —", "(geen)")})
        End If
        lijst.AddRange(keuzes)
        ' een waarde die niet (meer) in de lijst staat toch tonen
        If waarde <> 0 AndAlso Not lijst.Any(Function(k) k.Waarde = waarde) Then
            lijst.Insert(0, New Keuze With {.Waarde = waarde, .Tekst = VertaalFuncties.VtF($"(nummer {waarde})")})
        End If

        ' Remember the previous flag and restore it instead of clearing it, so a fill nested
        ' inside another fill keeps the outer one guarded. While the flag is set, the selection
        ' handler ignores programmatic selection, so filling neither writes to the card nor marks
        ' it changed.
        Dim vorige = _vullen
        _vullen = True
        cmb.ItemsSource = lijst
        cmb.SelectedItem = lijst.FirstOrDefault(Function(k) k.Waarde = waarde)
        _vullen = vorige
    End Function

    ''' <summary>Bewaart de open fiche; herlaadt ze daarna als dat gevraagd is.</summary>
    Private Async Function BewaarAsync(Optional herlaad As Boolean = True) As Task(Of Boolean)
        If _fiche Is Nothing Then Return False
        ' Moving focus to the button first makes the focused input's LostFocus handler run,
        ' normalising a number or capitalising text, before the card is saved.
        _btnBewaar.Focus()
        ' Disabled for the duration of the save so a second click cannot start another one.
        _btnBewaar.IsEnabled = False
        Try
            Dim resultaat = Await _diensten.Beheer.BewaarAsync(_definitie.Soort, _fiche)
            If resultaat.Fout <> "" Then
                Melding(resultaat.Fout)
                ToonGewijzigd()
                Return False
            End If
            If herlaad Then
                ' Open the saved record by the returned id first, then search so the list contains
                ' it: the grid selects its row later, and that row is then already the open one.
                Await OpenAsync(resultaat.Id)
                Await ZoekAsync(resultaat.Id)
                Melding("Bewaard.")
            Else
                ' Without a reload, a fresh snapshot makes the card count as unchanged.
                _bewaard = Momentopname()
            End If
            Return True
        Catch ex As Exception
            Melding(VertaalFuncties.Vt("Bewaren lukte niet: ") & ex.Message)
            ToonGewijzigd()
            Return False
        End Try
    End Function

End Class
