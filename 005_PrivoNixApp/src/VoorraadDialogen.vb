' Builds the stock dialogs for booking a quantity in or out of stock and for moving stock between
' locations, both driven by one VoorraadRij and the Diensten services. The two public dialogs
' share one location picker, which fills its place suggestions from the chosen location, and one
' number reader that accepts both culture and point-decimal input. Each dialog reopens the same
' panel in a loop until the user cancels or the service accepts the booking. A service error stays
' visible in the info line.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Voorraad

''' <summary>Dialogen voor de voorraad: erbij/eraf (met kostprijs) en verplaatsen.</summary>
Public Module VoorraadDialogen

    ''' <summary>
    ''' Stacks a styled label above the control, so every field in both dialogs has the same two-row
    ''' layout. An empty label still adds the label row.
    ''' </summary>
    Private Function Veld(label As String, c As Control) As Control
        Dim p As New StackPanel With {.Spacing = 3}
        p.Children.Add(Kaart.CreateTextBlock(label, "FieldLabel"))
        p.Children.Add(c)
        Return p
    End Function

    Friend Function LeesGetal(t As String, ByRef d As Double) As Boolean
        ' Spaces are removed first so digit grouping such as "1 250,5" still parses under the
        ' current culture.
        ' The current culture's reading is only taken when each digit group after a group separator
        ' has three digits, so "2.5" under a culture that groups with "." is read as 2.5.
        Dim s = (If(t, "")).Trim.Replace(" ", "")
        Dim nf = Globalization.CultureInfo.CurrentCulture.NumberFormat
        Dim groepen = s.Split({nf.NumberDecimalSeparator}, StringSplitOptions.None)(0).Split({nf.NumberGroupSeparator}, StringSplitOptions.None)
        If groepen.Skip(1).All(Function(g) g.Length = 3) AndAlso
           Double.TryParse(s, Globalization.NumberStyles.Number, Globalization.CultureInfo.CurrentCulture, d) Then Return True
        ' This is the fallback when the culture reading is refused or fails: commas become points
        ' and the text is parsed invariantly. For example, "12,5" under a culture with "." as
        ' decimal and "," as group separator gives groups "12" and "5", so the first test fails
        ' and this line returns 12.5. Nothing or empty text gives False.
        Return Double.TryParse((If(t, "")).Trim.Replace(",", "."), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, d)
    End Function

    ''' <summary>Bouwt de locatie-rij (Locatie + Plaats) voor de voorraad-dialogen, met
    ''' plaatssuggesties voor de gekozen locatie.</summary>
    Private Function LocatieKeuze(diensten As Diensten, locaties As List(Of Locatie),
                                  locatieId As Integer, plaats As String) _
            As (Locaties As ComboBox, Plaatsen As AutoCompleteBox, Rij As Control)
        ' The combo's items are built from the list in the same order, so its SelectedIndex
        ' indexes straight into locaties. An unknown locatieId makes FindIndex return -1, and
        ' Math.Max turns that into the first location.
        Dim locaties_CB As New ComboBox With {
            .ItemsSource = locaties.Select(Function(l) l.Naam).ToList, .HorizontalAlignment = HorizontalAlignment.Stretch,
            .SelectedIndex = Math.Max(0, locaties.FindIndex(Function(l) l.Id = locatieId))}
        ' A minimum prefix length of 0 lets suggestions show without typing. ContainsOrdinal
        ' matches case-sensitive substrings anywhere in a place name.
        Dim plaatsen_ACB As New AutoCompleteBox With {
            .Text = If(plaats, ""), .Watermark = Vt("(geen plaats)"), .HorizontalAlignment = HorizontalAlignment.Stretch,
            .FilterMode = AutoCompleteFilterMode.ContainsOrdinal, .MinimumPrefixLength = 0}
        ' Reloads the place suggestions for the selected location. A failing lookup is swallowed,
        ' so the previous suggestions simply remain.
        Dim vulPlaatsen = New NoArgAction(Async Sub()
                                        Try
                                            If locaties_CB.SelectedIndex >= 0 Then _
                                                plaatsen_ACB.ItemsSource = Await diensten.Voorraadbeheer.PlaatsenAsync(
                                                    locaties(locaties_CB.SelectedIndex).Id)
                                        Catch
                                        End Try
                                    End Sub)
        AddHandler locaties_CB.SelectionChanged, Sub(s, e) vulPlaatsen.Invoke()
        ' Filled once at once, so the preselected location already has suggestions before the user
        ' changes anything.
        vulPlaatsen.Invoke()

        ' The location column takes twice the width of the place column. Column 1 is a fixed
        ' 12-unit gap.
        Dim rij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("2*,12,*")}
        rij.Children.Add(Veld(Vt("Locatie", "voorraad"), locaties_CB))
        Dim plCel = Veld("Plaats", plaatsen_ACB) : Grid.SetColumn(plCel, 2) : rij.Children.Add(plCel)
        Return (locaties_CB, plaatsen_ACB, rij)
    End Function

    ''' <summary>De bij-of-af dialoog met aantal, richting (standaard "Erbij", tenzij af), kostprijs,
    ''' locatie, plaats en document. Geeft een samenvatting als de beweging geboekt is, of Nothing
    ''' bij annuleren; een foutmelding blijft in de dialoog staan.</summary>
    Public Async Function BijAfAsync(vanaf As Control, diensten As Diensten,
                                     rij As VoorraadRij, Optional af As Boolean = False) As Task(Of String)

        ' Loaded once per dialog. Later lookups by combo index rely on this exact list.
        Dim locaties = Await diensten.Voorraadbeheer.LocatiesAsync

        Dim sel = LocatieKeuze(diensten, locaties, rij.LocatieId, rij.Plaats)

        Dim aantal_TB As New TextBox With {.Watermark = "bv. 5", .HorizontalAlignment = HorizontalAlignment.Stretch}
        Dim erbij_CB As New ComboBox With {
            .ItemsSource = {"Erbij (in voorraad)", "Eraf (uit voorraad)"},
            .SelectedIndex = If(af, 1, 0), .HorizontalAlignment = HorizontalAlignment.Stretch}
        ' Defaults to the purchase price with two to four decimals, for example 3.5 shows as
        ' "3.50".
        Dim kostprijs_TB As New TextBox With {.Text = rij.Aankoopprijs.ToString("0.00##"), .HorizontalAlignment = HorizontalAlignment.Stretch}
        Dim doc_TB As New TextBox With {.Watermark = "bv. leveringsbon van de leverancier", .HorizontalAlignment = HorizontalAlignment.Stretch}
        Dim info As TextBlock = Kaart.CreateTextBlock(VtF($"Nu: {rij.Aantal:#,##0.##} {rij.Eenheid} op {rij.Locatie}{If(rij.Plaats <> "", " " & rij.Plaats, "")}. ") & Vt("Negatieve voorraad mag, zoals in TALTENIX."), "Muted") : info.TextWrapping = TextWrapping.Wrap

        Dim hoeveelheid As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,12,*,12,*")}
        hoeveelheid.Children.Add(Veld("Aantal", aantal_TB))
        Dim erbijCel = Veld("", erbij_CB) : Grid.SetColumn(erbijCel, 2) : hoeveelheid.Children.Add(erbijCel)
        ' When cost prices are hidden the field is left out, but its text box still holds the
        ' purchase price, and that value is booked.
        If Not diensten.KostprijzenVerborgen Then
            Dim kpCel = Veld("Kostprijs per stuk", kostprijs_TB) : Grid.SetColumn(kpCel, 4) : hoeveelheid.Children.Add(kpCel)
        End If

        Dim vak As New StackPanel With {.Spacing = 10, .Width = 520}
        vak.Children.Add(Kaart.CreateTextBlock($"{rij.Code} · {rij.Omschrijving}", "SectionTitle"))
        vak.Children.Add(sel.Rij)
        vak.Children.Add(hoeveelheid)
        vak.Children.Add(Veld("Document (optioneel)", doc_TB))
        vak.Children.Add(info)
        ' Focus is posted at background priority instead of being set now, because the box is not
        ' yet inside the shown dialog.
        Avalonia.Threading.Dispatcher.UIThread.Post(Sub() aantal_TB.Focus(),
                  Avalonia.Threading.DispatcherPriority.Background)

        ' The same panel is shown again on every pass, so the typed values survive a validation or
        ' booking error.
        Do
            Dim uitkomst = Await Dialoog.ToonAsync(vanaf, "Voorraad bij of af", vak, 560, "Annuleren", "Boeken")
            ' Only result 1, the "Boeken" button, goes on to book; any other result cancels with
            ' Nothing.
            If uitkomst <> 1 Then Return Nothing

            Dim aantal As Double
            ' Zero, negatives and unreadable text are refused here. The direction comes from the
            ' combo, not from a sign.
            If Not LeesGetal(aantal_TB.Text, aantal) OrElse aantal <= 0 Then
                info.Text = "Geef een aantal groter dan 0; kies erbij of eraf." : Continue Do
            End If
            Dim kostprijs As Double
            ' An unreadable cost silently falls back to the purchase price instead of blocking the
            ' booking.
            If Not LeesGetal(kostprijs_TB.Text, kostprijs) Then kostprijs = rij.Aankoopprijs
            Dim locatie = locaties(Math.Max(0, sel.Locaties.SelectedIndex))

            ' "Eraf" (index 1) negates the amount, so 5 out is booked as -5. Place and document
            ' are trimmed, and Nothing becomes "".
            Dim fout = Await diensten.Voorraadbeheer.BewegingAsync(New VoorraadMutatie With {
                .ArtId = rij.ArtId, .ArtType = rij.ArtType, .LocatieId = locatie.Id,
                .Plaats = If(sel.Plaatsen.Text, "").Trim, .Aantal = If(erbij_CB.SelectedIndex = 1, -aantal, aantal),
                .Document = If(doc_TB.Text, "").Trim, .Kostprijs = kostprijs})
            ' An empty string from the service means success. Any other text is shown and the loop
            ' reopens the dialog.
            Select Case fout
                Case "" : Return VtF($"{rij.Code}: {If(erbij_CB.SelectedIndex = 1, "−", "+")}{aantal:#,##0.##} op {locatie.Naam}{If(sel.Plaatsen.Text <> "", " " & sel.Plaatsen.Text, "")} geboekt.")
                Case Else : info.Text = Vt("Niet geboekt: ") & Vt(fout)
            End Select
        Loop
    End Function

    ''' <summary>De verplaats-dialoog. Het aantal staat standaard op de volle hoeveelheid en de
    ''' doellocatie op de eerste andere locatie. Geeft een samenvatting als er verplaatst is, of
    ''' Nothing bij annuleren; een foutmelding blijft in de dialoog staan.</summary>
    Public Async Function VerplaatsAsync(vanaf As Control, diensten As Diensten,
                                         rij As VoorraadRij) As Task(Of String)

        Dim locaties = Await diensten.Voorraadbeheer.LocatiesAsync
        ' Preselects the first location other than the current one. With only one location, andere
        ' is Nothing and the current location is used.
        Dim andere = locaties.FirstOrDefault(Function(l) l.Id <> rij.LocatieId)
        Dim sel = LocatieKeuze(diensten, locaties, If(andere?.Id, rij.LocatieId), "")

        ' Defaults to the full quantity, rounded to two decimals (12.345 shows as "12.35"). A zero
        ' or negative stock leaves the box empty, so the user must type an amount.
        Dim aantal_TB As New TextBox With {.Text = If(rij.Aantal > 0, rij.Aantal.ToString("0.##"), ""), .HorizontalAlignment = HorizontalAlignment.Stretch}
        Dim doc_TB As New TextBox With {.Watermark = "optioneel", .HorizontalAlignment = HorizontalAlignment.Stretch}
        Dim info As TextBlock = Kaart.CreateTextBlock(VtF($"Van {rij.Locatie}{If(rij.Plaats <> "", " " & rij.Plaats, "")}, waar nu {rij.Aantal:#,##0.##} {rij.Eenheid} ligt."), "Muted") : info.TextWrapping = TextWrapping.Wrap

        Dim vak As New StackPanel With {.Spacing = 10, .Width = 520}
        vak.Children.Add(Kaart.CreateTextBlock($"{rij.Code} · {rij.Omschrijving}", "SectionTitle"))
        vak.Children.Add(info)
        vak.Children.Add(Kaart.CreateTextBlock("Naar", "FieldLabel"))
        vak.Children.Add(sel.Rij)
        Dim details As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,12,2*")}
        details.Children.Add(Veld("Aantal", aantal_TB))
        Dim docCel = Veld("Document", doc_TB) : Grid.SetColumn(docCel, 2) : details.Children.Add(docCel)
        vak.Children.Add(details)

        Do
            Dim uitkomst = Await Dialoog.ToonAsync(vanaf, "Verplaatsen", vak, 560, "Annuleren", "Verplaatsen")
            If uitkomst <> 1 Then Return Nothing

            Dim aantal As Double
            If Not LeesGetal(aantal_TB.Text, aantal) OrElse aantal <= 0 Then
                info.Text = "Geef het aantal dat verplaatst wordt (groter dan 0)." : Continue Do
            End If
            ' The Math.Max guard maps an unselected combo (-1) to the first location.
            Dim nieuwe = locaties(Math.Max(0, sel.Locaties.SelectedIndex))
            Dim plaats = If(sel.Plaatsen.Text, "").Trim

            ' The source is always the row's own location and place, and only the target comes
            ' from the picker.
            Dim fout = Await diensten.Voorraadbeheer.VerplaatsAsync(
                rij.ArtId, rij.ArtType, rij.LocatieId, rij.Plaats, nieuwe.Id, plaats, aantal, If(doc_TB.Text, "").Trim)
            Select Case fout
                ' The summary repeats source and target, and adds a place only when one is set.
                Case "" : Return VtF($"{rij.Code}: {aantal:#,##0.##} verplaatst van {rij.Locatie}{If(rij.Plaats <> "", " " & rij.Plaats, "")} naar {nieuwe.Naam}{If(plaats <> "", " " & plaats, "")}.")
                Case Else : info.Text = Vt("Niet verplaatst: ") & Vt(fout)
            End Select
        Loop
    End Function

End Module
