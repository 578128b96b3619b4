' Builds the data grid's columns from the saved view settings in _instelling, draws each header
' with a sort arrow and a filter button, and decides which rows are shown and in what order. Rows
' pass through Gefilterd (column filters and the search box), then Toon sorts them by their typed
' values and hands them to the grid. Sorting and filtering both go through SorteerOp or NaFilter,
' which save, copy the grid's current column order and widths back into the settings, rebuild the
' columns and redisplay. LeesKolommenUitTabel has to run before BouwKolommen, because BouwKolommen
' clears the grid's columns and the layout the user dragged into place would be lost.
Imports System.Globalization
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Templates
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading

Partial Public Class EigenWeergave
    Inherits UserControl

    ''' <summary>
    ''' Row cap that appears in the info text, but only when _afgekapt is set.
    ''' </summary>
    Private Const Maximum As Integer = 20000

    ''' <summary>
    ''' Settings entries with no row index or no definition are skipped and get no grid column. Each
    ''' column binds by position to Teksten(i), and its Tag holds the key that LeesKolommenUitTabel
    ''' reads back later.
    ''' </summary>
    Private Sub BouwKolommen()
        _grid.Columns.Clear()
        For Each kol In _instelling.Kolommen
            Dim i = Index(kol.Sleutel)
            Dim def As Lijsten.WeergaveKolom = Nothing
            If i < 0 OrElse Not _perSleutel.TryGetValue(kol.Sleutel, def) Then Continue For
            ' Money and number columns are right-aligned in both the cells and the header.
            Dim rechts = def.Soort = Lijsten.WeergaveSoort.Geldbedrag OrElse def.Soort = Lijsten.WeergaveSoort.Getal
            ' The grid's own sort path points at the display texts, whereas Toon sorts on the
            ' typed Waarden.
            Dim expr = $"Teksten[{i}]"
            Dim sleutel = def.Sleutel
            ' A saved width is used only when it is above 20; otherwise Passend measures one.
            Dim kolom = New DataGridTemplateColumn With {
                    .Header = def.Titel,
                    .Tag = sleutel,
                    .SortMemberPath = expr,
                    .CanUserSort = True,
                    .CanUserResize = True,
                    .CanUserReorder = True,
                    .Width = New DataGridLength(If(kol.Breedte > 20, kol.Breedte, Passend(def, i))),
                    .MinWidth = 50
                    }
            ' Kop reads the sort and filter state at build time, which is why every sort or filter
            ' change rebuilds all columns.
            kolom.HeaderTemplate = New FuncDataTemplate(Of Object)(Function(x, s) Kop(sleutel), False)
            kolom.CellTemplate = New FuncDataTemplate(Of Object)(Function(x, s) (New ColumnContext(Nothing) With {.BindingPath = expr, .AlignRight = rechts}).BuildCell(x, s), False)
            ' Each width change restarts the save timer, so dragging a column edge leads to one
            ' delayed save rather than one save per step.
            AddHandler kolom.PropertyChanged, Sub(s, e)
                                                  If e.Property Is DataGridColumn.WidthProperty Then BewaarKolommenLater()
                                              End Sub
            _grid.Columns.Add(kolom)
        Next
    End Sub

    ''' <summary>
    ''' Estimates a column width from the header text and the widest non-empty cell among the first
    ''' 300 rows. Example: a 60-wide title gives 60+22+36+30 = 148, and a 200-wide cell gives 256,
    ''' so the result is 256. A 400-wide cell gives 456, which is capped at 420, and the result is
    ''' never below 70.
    ''' </summary>
    Private Function Passend(def As Lijsten.WeergaveKolom, i As Integer) As Double
        Dim vet = New Typeface(_grid.FontFamily, weight:=FontWeight.SemiBold)
        Dim normaal = New Typeface(_grid.FontFamily)
        Dim tekstBreedte = Function(t As String, lettertype As Typeface, punten As Double) New FormattedText(t, CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, lettertype, punten, Nothing).Width
        Dim kop = tekstBreedte(def.Titel & " ▲", vet, 11) + 22 + 36 + 30
        Dim inhoud = 0.0
        For Each rij In _rijen.Take(300)
            Dim t = rij.Teksten(i)
            ' Cell text is measured at no less than 15 points, even when the grid font is smaller.
            If t.Length > 0 Then inhoud = Math.Max(inhoud, tekstBreedte(t, normaal, Math.Max(_grid.FontSize, 15)))
        Next
        Return Math.Ceiling(Math.Min(420, Math.Max(Math.Max(kop, inhoud + 56), 70)))
    End Function

    ''' <summary>
    ''' Header for the column with this key. Looking the key up in _perSleutel throws if it is
    ''' missing, but BouwKolommen only calls this for keys it found there.
    ''' </summary>
    Private Function Kop(sleutel As String) As Control
        Dim def = _perSleutel(sleutel)
        Dim rechts = def.Soort = Lijsten.WeergaveSoort.Geldbedrag OrElse def.Soort = Lijsten.WeergaveSoort.Getal
        ' The arrow appears only when this key is the sort key, matched without regard to case.
        Dim pijl = If(String.Equals(_instelling.Sorteer, sleutel, StringComparison.OrdinalIgnoreCase), If(_instelling.Aflopend, " ▼", " ▲"), "")
        ' A filled button with white text marks a column that currently has a filter.
        Dim filters = _instelling.Filters.ContainsKey(sleutel)
        Dim raster = New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto")}
        Dim label = New TextBlock With {.Text = VertaalFuncties.Vt(def.Titel) & pijl, .VerticalAlignment = VerticalAlignment.Center, .TextTrimming = TextTrimming.CharacterEllipsis, .HorizontalAlignment = If(rechts, HorizontalAlignment.Right, HorizontalAlignment.Left)}
        If def.Uitleg <> "" Then ToolTip.SetTip(label, def.Uitleg)
        raster.Children.Add(label)
        Dim knop = New Button With {
                .Content = If(filters, "▼", "▾"),
                .Padding = New Thickness(6, 0),
                .MinHeight = 22,
                .Margin = New Thickness(4, 0, 0, 0),
                .Background = If(filters, Thema.Borstel("#2B6CB0"), Brushes.Transparent),
                .BorderThickness = New Thickness(0),
                .VerticalAlignment = VerticalAlignment.Center
                }
        If filters Then knop.Foreground = Brushes.White
        ToolTip.SetTip(knop, If(filters, "Gefilterd: klik om aan te passen", "Filteren en sorteren"))
        AddHandler knop.Click, Sub() FilterMenu(knop, sleutel)
        Grid.SetColumn(knop, 1)
        raster.Children.Add(knop)
        Return raster
    End Function

    ''' <summary>
    ''' Passing a key in zonder leaves that column's own filter out. FilterMenu uses this so it can
    ''' offer every value the other filters still allow. The filter list is built now, but the rows
    ''' are only filtered when the caller enumerates the result.
    ''' </summary>
    Private Function Gefilterd(Optional zonder As String = Nothing) As IEnumerable(Of WeergaveTabelRij)
        Dim filters = (From kv In _instelling.Filters
                       Where Not String.Equals(kv.Key, zonder, StringComparison.OrdinalIgnoreCase)
                       Select ValueTuple.Create(Index(kv.Key), New HashSet(Of String)(kv.Value, StringComparer.OrdinalIgnoreCase))).Where(Function(f) f.Item1 >= 0).ToList
        Dim zoek = If(_zoek.Text, "").Trim
        ' The search only looks in columns that are currently chosen and known.
        Dim uiGekozen = _instelling.Kolommen.Select(Function(k) Index(k.Sleutel)).Where(Function(i) i >= 0).ToArray
        Return _rijen.Where(Function(rij)
                                ' A row must match every filter; each comparison is on the display
                                ' text and ignores case.
                                For Each filter As (Integer, HashSet(Of String)) In filters
                                    Dim t = rij.Teksten(filter.Item1)
                                    If Not filter.Item2.Contains(t) Then Return False
                                Next
                                ' When the search box is empty, any row that got past the filters
                                ' is kept.
                                If zoek = "" Then Return True
                                For Each i In uiGekozen
                                    If rij.Teksten(i).Contains(zoek, StringComparison.OrdinalIgnoreCase) Then Return True
                                Next
                                Return False
                            End Function)
    End Function

    ''' <summary>
    ''' Recomputes the shown rows, sorts them, passes them through MetGroepen to the grid and
    ''' rewrites the status line.
    ''' </summary>
    Private Sub Toon()
        Dim lijst = Gefilterd().ToList
        ' A sort key that is empty or unknown leaves the rows in filter order.
        Dim sorteerIndex As Integer = If(String.IsNullOrEmpty(_instelling.Sorteer), -1, Index(_instelling.Sorteer))
        If sorteerIndex >= 0 Then
            Dim oplopend As Comparison(Of WeergaveTabelRij) = Function(a, b) Vergelijk(a.Waarden(sorteerIndex), b.Waarden(sorteerIndex))
            If _instelling.Aflopend Then
                ' Swapping the arguments reverses the comparison, so nulls come last in descending
                ' order.
                lijst.Sort(Function(a, b) oplopend(b, a))
            Else
                lijst.Sort(oplopend)
            End If
        End If
        ' _getoond keeps the flat sorted list, while the grid receives the grouped form.
        _getoond = lijst
        _grid.ItemsSource = MetGroepen(lijst)
        ' Only filters on keys with a definition are named, and their titles are translated.
        Dim werkzaamFilters = (From k In _instelling.Filters.Keys Where _perSleutel.ContainsKey(k) Select VertaalFuncties.Vt(_perSleutel(k).Titel)).ToList
        ' The clear button shows when a named filter is active or the search box has text.
        _wis.IsVisible = werkzaamFilters.Count > 0 OrElse If(_zoek.Text, "") <> ""
        Dim periode = VertaalFuncties.Vt(Periodes(PeriodeIndex(_instelling.Periode)).Item2).ToLower(BelgianCulture)
        ' Example: 1,234 shown out of 5,000 gives "1,234 … van 5,000 (period)". The "van" part is
        ' left out when nothing is hidden.
        _info.Text = $"{lijst.Count:#,##0} {Meervoud}" _
            & If(lijst.Count <> _rijen.Count, VertaalFuncties.VtF($" van {_rijen.Count:#,##0}"), "") _
            & $" ({periode})" _
            & If(werkzaamFilters.Count > 0, VertaalFuncties.VtF($" · gefilterd op {String.Join(", ", werkzaamFilters)}"), "") _
            & GroepInfo() _
            & If(_afgekapt, VertaalFuncties.VtF($" · enkel de nieuwste {Maximum:#,##0}: kies een kortere periode"), "")
    End Sub

    ''' <summary>
    ''' Ordering that Toon and FilterMenu use for typed cell values. Nothing sorts before anything,
    ''' and two nothings are equal.
    ''' </summary>
    Friend Shared Function Vergelijk(a As Object, b As Object) As Integer
        If a Is Nothing AndAlso b Is Nothing Then Return 0
        If a Is Nothing Then Return -1
        If b Is Nothing Then Return 1
        ' When either side is a string, both sides are compared as culture-aware text that ignores
        ' case.
        If TypeOf a Is String OrElse TypeOf b Is String Then Return String.Compare(Convert.ToString(a, BelgianCulture), Convert.ToString(b, BelgianCulture), BelgianCulture, CompareOptions.IgnoreCase)
        Dim c As IComparable = TryCast(a, IComparable)
        ' IComparable is used directly only when both sides have exactly the same type.
        If c IsNot Nothing AndAlso a.GetType Is b.GetType Then Return c.CompareTo(b)
        Try
            ' Mixed numeric types are compared as Double. Example: Integer 5 against Decimal 5.5
            ' gives 5 < 5.5, so the result is -1.
            Return Convert.ToDouble(a, BelgianCulture).CompareTo(Convert.ToDouble(b, BelgianCulture))
        Catch
            ' When a value cannot become a number, the fallback is an ordinal, case-insensitive
            ' text comparison.
            Return String.Compare(Convert.ToString(a, BelgianCulture), Convert.ToString(b, BelgianCulture), StringComparison.OrdinalIgnoreCase)
        End Try
    End Function

    Private Sub SorteerOp(sleutel As String, aflopend As Boolean)
        _instelling.Sorteer = sleutel
        _instelling.Aflopend = aflopend
        Bewaar()
        ' Captures the user's current column order and widths before the rebuild clears them.
        LeesKolommenUitTabel()
        ' Rebuilding refreshes every header so the arrow moves to the new sort column.
        BouwKolommen()
        Toon()
    End Sub

    Private Sub OpenGekozen()
        Dim r = TryCast(_grid.SelectedItem, WeergaveTabelRij)
        ' Rows with no key cannot be opened and are ignored.
        If r Is Nothing OrElse r.Sleutel = "" Then Exit Sub
        _open(r.Sleutel)
    End Sub

    Private Sub FilterMenu(knop As Control, sleutel As String)
        Dim i = Index(sleutel)
        If i < 0 Then Exit Sub
        Dim def = _perSleutel(sleutel)
        ' Each choice is a distinct display text among the rows that pass every other filter and
        ' the search. It carries the first row's typed value for ordering and the number of rows
        ' that have that text.
        Dim keuzes = Gefilterd(sleutel).GroupBy(Function(r) r.Teksten(i), StringComparer.OrdinalIgnoreCase).Select(Function(g) (w:=g.Key, x:=g.First.Waarden(i), n:=g.Count)).ToList
        ' Leeg entries go last; the rest are ordered by their typed values through Vergelijk.
        keuzes.Sort(Function(a, b) If(a.w = Leeg, If(b.w = Leeg, 0, 1), If(b.w = Leeg, -1, Vergelijk(a.x, b.x))))
        Dim bestaand As List(Of String) = Nothing
        Dim heeftFilter = _instelling.Filters.TryGetValue(sleutel, bestaand)
        ' With no filter yet, every value starts ticked. An existing filter is copied as it
        ' stands, including values that no longer appear among the choices.
        Dim gekozen As New HashSet(Of String)(If(heeftFilter, bestaand, keuzes.Select(Function(x) x.w)), StringComparer.OrdinalIgnoreCase)
        Dim fly As New Flyout With {.Placement = PlacementMode.BottomEdgeAlignedLeft}
        Dim paneel = New StackPanel With {.Spacing = 6, .Width = 300}
        Dim knopOplopend = New Button With {.Content = If(def.Soort = Lijsten.WeergaveSoort.Tekst, "Sorteren A → Z", "Sorteren van klein naar groot"), .HorizontalAlignment = HorizontalAlignment.Stretch}
        Dim knopAflopend = New Button With {.Content = If(def.Soort = Lijsten.WeergaveSoort.Tekst, "Sorteren Z → A", "Sorteren van groot naar klein"), .HorizontalAlignment = HorizontalAlignment.Stretch}
        AddHandler knopOplopend.Click, Sub()
                                    SorteerOp(sleutel, False)
                                    fly.Hide()
                                End Sub
        AddHandler knopAflopend.Click, Sub()
                                   SorteerOp(sleutel, True)
                                   fly.Hide()
                               End Sub
        For Each knopje In {knopOplopend, knopAflopend}
            knopje.Classes.Add("Secondary")
            knopje.HorizontalContentAlignment = HorizontalAlignment.Left
        Next
        GroepKeuzes(paneel, sleutel, fly)
        paneel.Children.Add(knopOplopend)
        paneel.Children.Add(knopAflopend)
        paneel.Children.Add(New Separator)
        Dim zoek = New TextBox With {.Watermark = "Zoeken"}
        paneel.Children.Add(zoek)
        Dim allesBox = New CheckBox With {.Content = "(Alles selecteren)", .FontWeight = FontWeight.SemiBold}
        paneel.Children.Add(allesBox)
        Dim lijst = New StackPanel With {.Spacing = 0}
        Dim teller = Kaart.CreateTextBlock("", "Muted")
        Dim blokken = New List(Of (t As String, b As CheckBox))
        ' bezig is set while checkboxes are changed from code, so their change handlers do not
        ' write back into gekozen or the select-all box.
        Dim bezig = False
        ' Rebuilds at most 200 checkboxes for the choices that contain the filter-box text,
        ' keeping their ticks from gekozen.
        Dim bouwLijst = Sub()
                            Dim filterTekst = If(zoek.Text, "").Trim
                            Dim passend = keuzes.Where(Function(k) filterTekst = "" OrElse k.w.Contains(filterTekst, StringComparison.OrdinalIgnoreCase)).ToList
                            bezig = True
                            lijst.Children.Clear()
                            blokken.Clear()
                            For Each keuze In passend.Take(200)
                                Dim waarde = keuze.w
                                Dim vak = New CheckBox With {.Content = $"{waarde} ({keuze.n:#,##0})", .IsChecked = gekozen.Contains(waarde)}
                                AddHandler vak.IsCheckedChanged, Sub()
                                                                     If bezig Then Exit Sub
                                                                     If vak.IsChecked = True Then gekozen.Add(waarde) Else gekozen.Remove(waarde)
                                                                     Dim aan = blokken.Where(Function(blok) gekozen.Contains(blok.t)).Count
                                                                     bezig = True
                                                                     ' The select-all box becomes three-state. Example: 3
                                                                     ' of 5 visible values ticked gives an indeterminate
                                                                     ' box, 5 gives ticked and 0 gives cleared.
                                                                     allesBox.IsChecked = If(aan = blokken.Count, True, If(aan = 0, False, New Boolean?))
                                                                     bezig = False
                                                                 End Sub
                                blokken.Add((waarde, vak))
                                lijst.Children.Add(vak)
                            Next
                            Dim aantalAan = blokken.Where(Function(blok) gekozen.Contains(blok.t)).Count
                            allesBox.IsChecked = If(aantalAan = blokken.Count, True, If(aantalAan = 0, False, New Boolean?))
                            bezig = False
                            ' The hint appears only when more than 200 values match.
                            teller.Text = If(passend.Count > 200, $"Toont de eerste 200 van {passend.Count} waarden: zoek om kleinere aantallen weer te geven", "")
                        End Sub
        ' Select-all only changes the values listed at the moment. Values hidden by the filter
        ' text keep their state in gekozen. An indeterminate box counts as cleared.
        AddHandler allesBox.IsCheckedChanged, Sub()
                                                  If bezig Then Exit Sub
                                                  bezig = True
                                                  Dim alles = allesBox.IsChecked.GetValueOrDefault
                                                  For Each blok In blokken
                                                      blok.b.IsChecked = alles
                                                      If alles Then gekozen.Add(blok.t) Else gekozen.Remove(blok.t)
                                                  Next
                                                  bezig = False
                                              End Sub
        AddHandler zoek.TextChanged, Sub() bouwLijst()
        bouwLijst()
        paneel.Children.Add(New Border With {.BorderThickness = New Thickness(1), .BorderBrush = Thema.Borstel("#D0D5DD"), .CornerRadius = New CornerRadius(4), .Padding = New Thickness(6, 2), .Child = New ScrollViewer With {.Content = lijst, .MaxHeight = 300}})
        paneel.Children.Add(teller)
        Dim onderaan = New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8, .HorizontalAlignment = HorizontalAlignment.Right}
        Dim wisknop = New Button With {.Content = "Filter wissen", .IsEnabled = heeftFilter}
        wisknop.Classes.Add("Secondary")
        Dim ok = New Button With {.Content = "OK"}
        ok.Classes.Add("Primary")
        AddHandler wisknop.Click, Sub()
                                      _instelling.Filters.Remove(sleutel)
                                      fly.Hide()
                                      NaFilter()
                                  End Sub
        AddHandler ok.Click, Sub()
                                 ' When every value is ticked, the filter is removed instead of
                                 ' being stored. With no filter stored, values that appear later
                                 ' are not hidden.
                                 If keuzes.All(Function(x) gekozen.Contains(x.w)) Then
                                     _instelling.Filters.Remove(sleutel)
                                 Else
                                     ' The stored list may still include ticked values that no row
                                     ' has any more.
                                     _instelling.Filters(sleutel) = gekozen.ToList
                                 End If
                                 fly.Hide()
                                 NaFilter()
                             End Sub
        AddHandler zoek.KeyDown, Sub(s, e)
                                     If e.Key = Key.Enter Then
                                         ' Pressing Enter in the search box acts like clicking OK.
                                         ok.RaiseEvent(New RoutedEventArgs(Button.ClickEvent))
                                         e.Handled = True
                                     End If
                                 End Sub
        onderaan.Children.Add(wisknop)
        onderaan.Children.Add(ok)
        paneel.Children.Add(onderaan)
        fly.Content = paneel
        fly.ShowAt(knop)
        OpenFlyout = paneel
        zoek.Focus()
    End Sub

    ''' <summary>
    ''' Runs the same save, read-back, rebuild and redisplay sequence as SorteerOp, after a filter
    ''' is changed or cleared.
    ''' </summary>
    Private Sub NaFilter()
        Bewaar()
        LeesKolommenUitTabel()
        BouwKolommen()
        Toon()
    End Sub

    Private Sub LeesKolommenUitTabel()
        ' Before the first build the grid has no columns to read, so the saved settings are kept
        ' as they are.
        If _grid.Columns.Count = 0 Then Exit Sub
        ' Reads the grid's columns in the order the user sees them. Each width is the laid-out
        ' width when there is one, otherwise the set width, rounded to a whole number.
        Dim nuZichtbaar = (From c In _grid.Columns Where TypeOf c.Tag Is String Order By c.DisplayIndex Select New WeergaveKolomKeuze() With {.Sleutel = CStr(c.Tag), .Breedte = Math.Round(If(c.ActualWidth > 0, c.ActualWidth, c.Width.Value))}).ToList
        ' Settings entries with no grid column are appended after the visible ones so they are not
        ' lost.
        Dim niet = _instelling.Kolommen.Where(Function(k) nuZichtbaar.FirstOrDefault(Function(z) z.Sleutel = k.Sleutel) Is Nothing).ToList
        _instelling.Kolommen = nuZichtbaar.Concat(niet).ToList
    End Sub

    ''' <summary>
    ''' Restarting the timer moves its tick later, so a burst of width changes ends in a single
    ''' save.
    ''' </summary>
    Private Sub BewaarKolommenLater()
        _bewaarTimer.Stop()
        _bewaarTimer.Start()
    End Sub
End Class
