' Builds Avalonia input controls for the fields of a BeheerFiche and writes every user edit back
' into the fiche's Waarden dictionary through Zet, which then raises Gewijzigd with the column
' name. Each control is wrapped in a StackPanel with an optional label and help text, and is
' registered by column so that Invoer and Toon can find it later; Toon therefore only works for
' columns that Maak has already built. While code itself sets a control's value, the _vullen flag
' makes Zet ignore the resulting change events. Raster places the panels from Maak in a grid, and
' LeesGetal and Formatteer convert between typed text and doubles using Belgian Dutch notation.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Beheer
Imports PrivoNix.Relaties

''' <summary>
''' Bouwt de invoer-besturingen op basis van de beheer-vocabulaire.
''' </summary>
Public Class Fichevelden
    Private Shared ReadOnly NL As System.Globalization.CultureInfo = System.Globalization.CultureInfo.GetCultureInfo("nl-BE")
    Private ReadOnly _fiche As BeheerFiche
    Private ReadOnly _lijsten As Dictionary(Of String, List(Of Keuze))
    ''' <summary>
    ''' Keys compare case-insensitively, so "Naam" and "naam" share one entry, and building the same
    ''' column again replaces the earlier control.
    ''' </summary>
    Private ReadOnly _invoer As New Dictionary(Of String, Control)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Stays True only while code sets a control's value, so that Zet can ignore the change events
    ''' this causes.
    ''' </summary>
    Private _vullen As Boolean

    Public Event Gewijzigd(kolom As String)

    Public Sub New(fiche As BeheerFiche, lijsten As Dictionary(Of String, List(Of Keuze)))
        _fiche = fiche
        _lijsten = lijsten
    End Sub

    ''' <summary>De invoerbesturing voor een kolom, of Nothing.</summary>
    Public Function Invoer(kolom As String) As Control
        Dim c As Control = Nothing
        If Not _invoer.TryGetValue(kolom, c) Then Return Nothing
        Return c
    End Function

    ''' <summary>
    ''' Returns a new empty list when there is no dictionary or the name is missing, so callers can
    ''' enumerate without a null check.
    ''' </summary>
    Private Function Lijst(naam As String) As List(Of Keuze)
        Dim l As List(Of Keuze) = Nothing
        If _lijsten Is Nothing OrElse Not _lijsten.TryGetValue(naam, l) Then Return New List(Of Keuze)
        Return l
    End Function

    ''' <summary>Geeft de invoerbesturing voor een veld.</summary>
    Public Function Maak(v As BeheerVeld, magWijzigen As Boolean) As Control
        Dim paneel As New StackPanel With {.Spacing = 5}
        Dim invoer As Control
        Select Case v.Soort
            Case VeldSoort.Vink
                ' Any nonzero stored number ticks the box, but a change is stored as a Boolean,
                ' not as a number.
                Dim ck As New CheckBox With {.Content = v.Label, .IsChecked = (_fiche.Getal(v.Kolom) <> 0),
                    .Margin = New Thickness(0, 18, 0, 0)}
                AddHandler ck.IsCheckedChanged, Sub() Zet(v.Kolom, ck.IsChecked.GetValueOrDefault())
                invoer = ck
            Case VeldSoort.Datum
                Dim gebruikt = _fiche.Waarden.GetValueOrDefault(v.Kolom)
                Dim dp As New CalendarDatePicker With {.SelectedDateFormat = CalendarDatePickerFormat.Custom,
                    .CustomDateFormatString = "dd/MM/yyyy", .HorizontalAlignment = HorizontalAlignment.Stretch}
                ' Only a stored Date preselects a day; a value of any other type leaves the picker
                ' empty.
                dp.SelectedDate = If(TypeOf gebruikt Is Date, CDate(gebruikt), CType(Nothing, Date?))
                ' Only the date part is stored, so no time of day is kept, and clearing the picker
                ' stores Nothing.
                AddHandler dp.SelectedDateChanged, Sub() Zet(v.Kolom, If(dp.SelectedDate.HasValue, dp.SelectedDate.Value.Date, CType(Nothing, Object)))
                invoer = dp
            Case VeldSoort.Lijst
                Dim gen As Integer = _fiche.Geheel(v.Kolom)
                Dim keuzes = Lijst(v.Lijst)
                Dim zichtbaar As New List(Of Keuze)
                ' Een lege keuze alleen wanneer het veld niet verplicht is — tenzij
                ' nu geen nummer gevuld is, zodat een eerste invoer kan toegekend worden.
                If Not keuzes.Any(Function(k) k.Waarde = 0) Then
                    If Not v.Verplicht OrElse gen = 0 Then
                        zichtbaar.Add(New Keuze With {.Waarde = 0, .Tekst = Vt(If(v.Verplicht, "— kies —", "(geen)"))})
                    End If
                End If
                zichtbaar.AddRange(keuzes)
                ' A stored number that is not in the list, such as 17, gets a "(nummer 17)" entry
                ' at the top so that the current value stays visible instead of showing blank.
                If gen <> 0 AndAlso Not zichtbaar.Any(Function(k) k.Waarde = gen) Then
                    zichtbaar.Insert(0, New Keuze With {.Waarde = gen, .Tekst = VtF($"(nummer {gen})")})
                End If
                Dim cb As New ComboBox With {.ItemsSource = zichtbaar, .HorizontalAlignment = HorizontalAlignment.Stretch}
                ' SelectedItem vóór de handler zetten.
                _vullen = True
                ' The steps above always leave an entry whose Waarde equals gen (the empty entry
                ' when gen is 0), so this finds an item to select.
                cb.SelectedItem = zichtbaar.FirstOrDefault(Function(k) k.Waarde = gen)
                _vullen = False
                AddHandler cb.SelectionChanged,
                    Sub()
                        Dim k = TryCast(cb.SelectedItem, Keuze)
                        ' A cleared selection gives Nothing and leaves the stored value unchanged.
                        If k IsNot Nothing Then Zet(v.Kolom, k.Waarde)
                    End Sub
                invoer = cb
            Case VeldSoort.Zoek
                Dim zb As New AutoCompleteBox With {.Text = _fiche.Tekst(v.Kolom), .FilterMode = AutoCompleteFilterMode.Contains,
                    .MinimumPrefixLength = 0, .ItemsSource = Lijst(v.Lijst).Select(Function(k) k.Tekst).Distinct().ToList(),
                    .HorizontalAlignment = HorizontalAlignment.Stretch}
                AddHandler zb.TextChanged, Sub() Zet(v.Kolom, If(zb.Text, ""))
                ' With MinimumPrefixLength 0, opening on focus shows the whole list before
                ' anything is typed, but only when editing is allowed.
                AddHandler zb.GotFocus, Sub() If magWijzigen Then zb.IsDropDownOpen = True
                invoer = zb
            Case VeldSoort.Geld, VeldSoort.Prijs, VeldSoort.Getal
                Dim tb As New TextBox With {.Text = Formatteer(v, _fiche.Getal(v.Kolom)), .TextAlignment = TextAlignment.Right}
                AddHandler tb.TextChanged,
                    Sub()
                        Dim g As Double
                        ' While typing, only text that parses is stored, so an unfinished entry
                        ' such as "-" keeps the last valid number.
                        If LeesGetal(tb.Text, g) Then Zet(v.Kolom, g)
                    End Sub
                AddHandler tb.LostFocus,
                    Sub()
                        Dim g As Double
                        ' On leaving the box, text that does not parse counts as 0. The reformat
                        ' runs under _vullen so that its TextChanged does not store anything, and
                        ' Zet then stores the number once.
                        If Not LeesGetal(tb.Text, g) Then g = 0
                        _vullen = True
                        tb.Text = Formatteer(v, g)
                        _vullen = False
                        Zet(v.Kolom, g)
                    End Sub
                invoer = tb
            Case Else
                Dim tb As New TextBox With {.Text = _fiche.Tekst(v.Kolom)}
                If v.Soort = VeldSoort.Memo Then
                    tb.AcceptsReturn = True
                    tb.TextWrapping = TextWrapping.Wrap
                    tb.MinHeight = 90
                End If
                ' Fields are masked by column name alone: any column containing "paswoord" in any
                ' letter case is masked.
                If v.Kolom.Contains("paswoord", StringComparison.OrdinalIgnoreCase) Then tb.PasswordChar = "●"c
                AddHandler tb.TextChanged, Sub() Zet(v.Kolom, If(tb.Text, ""))
                invoer = tb
        End Select
        ' A disabled control is still registered, so Toon can still refresh it.
        invoer.IsEnabled = magWijzigen AndAlso Not v.AlleenLezen
        _invoer(v.Kolom) = invoer
        ' A name that is already set is kept; otherwise a column "Iban" becomes "Veld_Iban".
        If String.IsNullOrEmpty(invoer.Name) Then invoer.Name = "Veld_" & v.Kolom
        ' A checkbox shows its label as its own content, so it gets no separate label; a required
        ' field's label gets " *".
        If v.Soort <> VeldSoort.Vink Then paneel.Children.Add(Kaart.CreateTextBlock(Vt(v.Label) & If(v.Verplicht, " *", ""), "FieldLabel"))
        paneel.Children.Add(invoer)
        If v.Uitleg <> "" Then
            Dim uitleg = Kaart.CreateTextBlock(v.Uitleg, "Muted")
            uitleg.TextWrapping = TextWrapping.Wrap
            uitleg.FontSize = 11
            paneel.Children.Add(uitleg)
        End If
        Return paneel
    End Function

    Private Sub Zet(kolom As String, waarde As Object)
        If _vullen Then Return
        _fiche.Waarden(kolom) = waarde
        RaiseEvent Gewijzigd(kolom)
    End Sub

    ''' <summary>Zet de invoerbesturing van een veld terug naar de fichewaarde.</summary>
    Public Sub Toon(v As BeheerVeld)
        Dim c = Invoer(v.Kolom)
        _vullen = True
        ' Only TextBox controls are refreshed here, and Geld and Prijs are shown as formatted
        ' numbers. A column without a control gives Nothing here, so no case matches and nothing
        ' changes.
        Select Case True
            Case TypeOf c Is TextBox AndAlso (v.Soort = VeldSoort.Geld OrElse v.Soort = VeldSoort.Prijs)
                CType(c, TextBox).Text = Formatteer(v, _fiche.Getal(v.Kolom))
            Case TypeOf c Is TextBox
                CType(c, TextBox).Text = _fiche.Tekst(v.Kolom)
        End Select
        _vullen = False
    End Sub

    ''' <summary>Geeft de Nederlandstalige opmaak van een veldwaarde.</summary>
    Public Shared Function Formatteer(v As BeheerVeld, g As Double) As String
        ' For 1234.5, Prijs gives "1.234,50" (two to four decimals, grouped thousands), and every
        ' other kind gives "1234,5" (up to four decimals, no grouping).
        Return If(v.Soort = VeldSoort.Prijs, g.ToString("#,##0.00##", NL), g.ToString("0.####", NL))
    End Function

    ''' <summary>Leest een ruwe waarde als getal. Staat er een komma in, dan geldt die als
    ''' decimaalteken en vallen de punten weg, tenzij er een punt na de laatste komma staat; meer
    ''' dan één punt geldt als duizendtallen.</summary>
    Public Shared Function LeesGetal(tekst As String, ByRef g As Double) As Boolean
        ' Euro signs and all spaces are removed first, and empty input counts as a valid 0.
        Dim s = If(tekst, "").Trim().Replace("€", "").Replace(" ", "")
        If s = "" Then
            g = 0
            Return True
        End If
        ' With a comma, "1.234,56" gives 1234.56, but a dot after the last comma makes the commas
        ' thousands: "1,234.5" gives 1234.5. Without one, several dots count as thousands, so
        ' "1.234.567" gives 1234567, while a single dot stays decimal: "1.5" gives 1.5.
        If s.Contains(","c) AndAlso s.LastIndexOf("."c) > s.LastIndexOf(","c) Then
            s = s.Replace(",", "")
        ElseIf s.Contains(","c) Then
            s = s.Replace(".", "").Replace(","c, "."c)
        ElseIf s.Count(Function(c) c = "."c) > 1 Then
            s = s.Replace(".", "")
        End If
        ' After normalising, the dot is the only decimal point and no grouping remains. For
        ' example, "1,234,567" becomes "1.234.567", which does not parse, so the function returns
        ' False.
        Return Double.TryParse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, g)
    End Function

    ''' <summary>Rangschikt de velden in een raster met het opgegeven aantal kolommen.</summary>
    Public Function Raster(velden As IEnumerable(Of BeheerVeld), magWijzigen As Boolean, Optional kolommen As Integer = 3) As Control
        ' Builds a definition such as "*,*,*", giving equal-width columns.
        Dim tabel As New Grid With {.ColumnDefinitions = New ColumnDefinitions(String.Join(",", Enumerable.Repeat("*", kolommen)))}
        Dim rij As Integer = 0
        Dim kol As Integer = 0
        For Each v In velden
            ' A wide field first ends a partly filled row, spans every column, and then ends its
            ' own row. With three columns, fields A, B, wide C and D land at row 0 col 0, row 0
            ' col 1, all of row 1, and row 2 col 0.
            If v.Breed AndAlso kol > 0 Then
                rij += 1
                kol = 0
            End If
            ' A row definition is added only when a row starts at column 0, so each row is added
            ' once.
            If kol = 0 Then tabel.RowDefinitions.Add(New RowDefinition(GridLength.Auto))
            Dim c = Maak(v, magWijzigen)
            ' Sets only the right and bottom spacing, which separates neighbouring panels.
            c.Margin = New Thickness(0, 0, 16, 12)
            Grid.SetRow(c, rij)
            Grid.SetColumn(c, kol)
            If v.Breed Then Grid.SetColumnSpan(c, kolommen)
            tabel.Children.Add(c)
            kol = If(v.Breed, kolommen, kol + 1)
            If kol >= kolommen Then
                rij += 1
                kol = 0
            End If
        Next
        Return tabel
    End Function

End Class
