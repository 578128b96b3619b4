Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Data
Imports Avalonia.Interactivity
Imports Avalonia.Media

''' <summary>
''' Past de kolombreedtes van een <see cref="DataGrid"/> aan op de koptekst
''' en de inhoud, en laat de zichtbare kolommen samen binnen de gridbreedte
''' passen. Grids met de klasse <c>EigenBreedte</c> blijven onaangeroerd.
''' </summary>
Public Module KolomBreedte

    '''<summary>Ruimte naast de koptekst, voor marges.</summary>
    Private Const Extra As Double = 58

    '''<summary>Ruimte die rechts in de grid vrij blijft, op de plek van de rolbalk.</summary>
    Private Const Rand As Double = 20

    '''<summary>Extra speling naast de breedste celtekst van een gebonden tekstkolom.</summary>
    Private Const CelExtra As Double = 56

    '''<summary>Extra speling voor kolommen met de tag "vast" of "rek".</summary>
    Private Const LangExtra As Double = 48

    '''<summary>Aantal rijen dat wordt geraadpleegd om de breedste waarde per kolom te bepalen.</summary>
    Private Const Steekproef As Integer = 200

    '''<summary>Per <see cref="DataGrid"/> de benodigde breedte van elke kolom na de laatste meting.</summary>
    Private ReadOnly Nodig As New ConditionalWeakTable(Of DataGrid, Dictionary(Of DataGridColumn, Double))

    '''<summary>Per <see cref="DataGrid"/> de minimale breedte van elke kolom op basis van de koptekst.</summary>
    Private ReadOnly Kop As New ConditionalWeakTable(Of DataGrid, Dictionary(Of DataGridColumn, Double))

    '''<summary>Per <see cref="DataGrid"/> de oorspronkelijk ontworpen breedte van elke kolom.</summary>
    Private ReadOnly Ontwerp As New ConditionalWeakTable(Of DataGrid, Dictionary(Of DataGridColumn, Double))

    '''<summary>
    ''' Koppelt de aanpassing aan alle <see cref="DataGrid"/>s: bij het laden
    ''' en bij een nieuwe inhoud.
    ''' </summary>
    Public Sub Registreer()
        Control.LoadedEvent.AddClassHandler(Of DataGrid)(
            Sub(ByVal grid As DataGrid, ByVal e As RoutedEventArgs)
                BijLaden(grid)
            End Sub)

        ' Een nieuwe ItemsSource herberekent de breedtes van een grid dat al geladen is.
        AvaloniaObjectExtensions.AddClassHandler(Of DataGrid)(
            DataGrid.ItemsSourceProperty.Changed,
            Sub(ByVal grid As DataGrid, ByVal e As AvaloniaPropertyChangedEventArgs)
                Dim ontwerpBreedte As Dictionary(Of DataGridColumn, Double) = Nothing
                ' Ontwerp only has an entry once BijLaden has run, so a source set before
                ' loading is left to BijLaden and is not measured twice.
                If Ontwerp.TryGetValue(grid, ontwerpBreedte) Then Herbereken(grid)
            End Sub)
    End Sub

    '''<summary>
    ''' Berekent de kolombreedtes opnieuw, bijvoorbeeld nadat de kolommen
    ''' zijn herbouwd.
    ''' </summary>
    ''' <param name="grid">De herbouwde <see cref="DataGrid"/>.</param>
    Public Sub Opnieuw(ByVal grid As DataGrid)
        BijLaden(grid)
    End Sub

    '''<summary>
    ''' Meet de kopteksten, legt de ontwerpbreedtes vast, verbreedt kolommen
    ''' die smaller zijn dan hun kop en berekent daarna de breedtes.
    ''' </summary>
    ''' <param name="grid">Te herberekenen <see cref="DataGrid"/>.</param>
    Private Sub BijLaden(ByVal grid As DataGrid)
        If Not grid.Classes.Contains("EigenBreedte") Then
            Dim lettertype As FontFamily = grid.FontFamily
            Dim vet As New Typeface(lettertype, FontStyle.Normal, FontWeight.SemiBold, FontStretch.Normal)
            Dim laatste As DataGridColumn = grid.Columns.LastOrDefault()
            Dim kopMinimum As New Dictionary(Of DataGridColumn, Double)()
            Dim ontwerpBreedte As New Dictionary(Of DataGridColumn, Double)()
            For Each rasterKolom In grid.Columns
                Dim koptekst As String = TryCast(rasterKolom.Header, String)
                ' Header width is measured at 11pt SemiBold, plus 5% and Extra, with 14 more
                ' for the last column. A header text 100 wide gives ceil(105 + 58) = 163, or
                ' 177 for the last column. A header that is not a string counts as 0 and gets
                ' only the margins.
                Dim kopBreedte As Double = Math.Ceiling(If(String.IsNullOrEmpty(koptekst), 0,
                                                    New FormattedText(koptekst, CultureInfo.CurrentCulture,
                                                          FlowDirection.LeftToRight, vet, 11,
                                                         Brushes.Black).Width * 1.05) + Extra + If(rasterKolom Is laatste, 14, 0))
                If rasterKolom.Width.IsAbsolute Then
                    ' The designed width is stored before the header widening below, so the
                    ' 0.75 floor and the 1.4 cap both refer to the designed width.
                    ontwerpBreedte(rasterKolom) = rasterKolom.Width.Value
                    ' Lowest width Passen may shrink to: the header width, or 75% of the
                    ' design if that is wider. A design of 200 with a header of 120 gives 150.
                    kopMinimum(rasterKolom) = Math.Max(kopBreedte, Math.Floor(rasterKolom.Width.Value * 0.75))

                    If rasterKolom.Width.Value < kopBreedte Then
                        rasterKolom.Width = New DataGridLength(kopBreedte)
                    End If
                Else
                    ' For a column without an absolute width the MinWidth serves as its design
                    ' width. With a MinWidth of 0 the 1.4 cap is 0 and content measurement
                    ' cannot widen the column.
                    ontwerpBreedte(rasterKolom) = rasterKolom.MinWidth
                    ' "vast" columns keep their full MinWidth as floor, others may shrink to
                    ' 60%. A MinWidth of 100 gives 60.
                    kopMinimum(rasterKolom) =
                        Math.Max(kopBreedte, Math.Floor(rasterKolom.MinWidth * If(TypeOf rasterKolom.Tag Is String AndAlso CStr(rasterKolom.Tag) = "vast", 1, 0.6)))

                    If rasterKolom.MinWidth < kopBreedte Then
                        rasterKolom.MinWidth = kopBreedte
                    End If
                End If
            Next

            ' Both tables are replaced as a whole and keyed by column instance, so columns
            ' rebuilt before Opnieuw get fresh entries and old ones are not kept.
            Kop.AddOrUpdate(grid, kopMinimum)
            Ontwerp.AddOrUpdate(grid, ontwerpBreedte)
            Herbereken(grid)
            ' Removing first keeps a single SizeChanged handler when BijLaden runs again for
            ' the same grid through Loaded or Opnieuw.
            RemoveHandler grid.SizeChanged, AddressOf BijNieuweBreedte
            AddHandler grid.SizeChanged, AddressOf BijNieuweBreedte
        End If
    End Sub

    '''<summary>
    ''' Verbreedt kolommen tot de gemeten inhoud, begrensd op 1,4 maal de
    ''' ontwerpbreedte, legt de benodigde breedtes vast en past daarna de grid.
    ''' </summary>
    ''' <param name="grid">Te herberekenen <see cref="DataGrid"/>.</param>
    Private Sub Herbereken(ByVal grid As DataGrid)
        ' A grid may get the EigenBreedte class after loading, so it is checked on every
        ' recalculation.
        If Not grid.Classes.Contains("EigenBreedte") Then
            Dim kopMinimum As Dictionary(Of DataGridColumn, Double) = Nothing
            Dim ontwerpBreedte As Dictionary(Of DataGridColumn, Double) = Nothing
            If Kop.TryGetValue(grid, kopMinimum) AndAlso Ontwerp.TryGetValue(grid, ontwerpBreedte) Then
                Dim gemetenBreedtes = MeetInhoud(grid)
                ' Starts as a copy of the header floors, so a required width is never below
                ' its floor.
                Dim benodigd As New Dictionary(Of DataGridColumn, Double)(kopMinimum)
                Dim aangepast As Boolean = False

                For Each gemeten In gemetenBreedtes
                    Dim rasterKolom As DataGridColumn = gemeten.Key

                    If benodigd.ContainsKey(rasterKolom) Then
                        ' Content may widen a column to at most 1.4 times its design width. A
                        ' design of 150 caps content at 210.
                        Dim begrenzing As Double = ontwerpBreedte.GetValueOrDefault(rasterKolom) * 1.4
                        benodigd(rasterKolom) = Math.Max(benodigd(rasterKolom), Math.Min(gemeten.Value, begrenzing))

                        If rasterKolom.Width.IsAbsolute Then
                            If rasterKolom.Width.Value < benodigd(rasterKolom) Then
                                rasterKolom.Width = New DataGridLength(benodigd(rasterKolom))
                                aangepast = True
                            End If
                        Else
                            If rasterKolom.MinWidth < benodigd(rasterKolom) Then
                                rasterKolom.MinWidth = benodigd(rasterKolom)
                                aangepast = True
                            End If
                        End If
                    End If
                Next

                For Each opgave In benodigd
                    ' Sets the minimum of fixed-width columns to their required width as
                    ' well, matching the lower bound Passen keeps.
                    If opgave.Key.Width.IsAbsolute AndAlso opgave.Key.MinWidth <> opgave.Value Then
                        opgave.Key.MinWidth = opgave.Value
                    End If
                Next

                ' Passen reads Nodig, so the required widths must be stored before it runs.
                Nodig.AddOrUpdate(grid, benodigd)
                Passen(grid)

                ' Star columns get a new length with the same star value, and only when a
                ' width or minimum was raised above.
                If aangepast Then
                    For Each rasterKolom In grid.Columns
                        If rasterKolom.Width.IsStar Then rasterKolom.Width = New DataGridLength(rasterKolom.Width.Value, DataGridLengthUnitType.Star)
                    Next
                End If
            End If
        End If
    End Sub

    '''<summary>
    ''' Meet per kolom de breedste waarde in de eerste rijen van de inhoud:
    ''' gebonden tekstkolommen met hun opmaak, kolommen met een
    ''' <see cref="Kolom.Meting"/> via hun tekst, en kolommen met de tag
    ''' "vast" of "rek" via hun sorteereigenschap.
    ''' </summary>
    ''' <param name="grid">Te meten <see cref="DataGrid"/>.</param>
    ''' <returns>
    ''' De gemeten breedte per kolom, of leeg zonder rijen.
    ''' </returns>
    Private Function MeetInhoud(ByVal grid As DataGrid) As Dictionary(Of DataGridColumn, Double)
        Dim breedte As New Dictionary(Of DataGridColumn, Double)()
        Dim inhoud As IEnumerable = grid.ItemsSource
        If inhoud Is Nothing Then Return breedte
        ' Null rows are dropped before Take, so the sample is the first 200 non-null rows.
        ' With no rows at all the result is empty and only the header floors apply.
        Dim rijen As List(Of Object) = inhoud.Cast(Of Object).Where(Function(ByVal r As Object) r IsNot Nothing).
            Take(Steekproef).ToList()
        If rijen.Count = 0 Then Return breedte
        Dim lettertype As New Typeface(grid.FontFamily, FontStyle.Normal, FontWeight.Normal, FontStretch.Normal)
        Dim tekstBreedte As New Func(Of String, Double)(Function(ByVal s As String) If(String.IsNullOrEmpty(s), 0,
                                                    New FormattedText(s,
                                                           CultureInfo.CurrentCulture, FlowDirection.LeftToRight, lettertype,
                                                         grid.FontSize, Brushes.Black).Width))
        Dim eigenschappen As Dictionary(Of ValueTuple(Of Type, String), Reflection.PropertyInfo) = New Dictionary(Of ValueTuple(Of Type, String), Reflection.PropertyInfo)()
        Dim waardeOphalen As New Func(Of Object, String, String, String)(Function(ByVal r As Object, ByVal pad As String, ByVal formaat As String) As String
                                                                             ' Properties are looked up once per row type and
                                                                             ' path, so mixed row types each get their own. A
                                                                             ' missing property is cached as Nothing and measures
                                                                             ' as an empty string.
                                                                             Dim sleutel As ValueTuple(Of Type, String) = (r.GetType(), pad)
                                                                             Dim eigenschap As Reflection.PropertyInfo = Nothing
                                                                             If Not eigenschappen.TryGetValue(sleutel, eigenschap) Then
                                                                                 eigenschap = r.GetType().GetProperty(pad)
                                                                                 eigenschappen(sleutel) = eigenschap
                                                                             End If
                                                                             Dim waarde As Object = eigenschap?.GetValue(r)
                                                                             If waarde Is Nothing Then Return ""
                                                                             Return If(String.IsNullOrEmpty(formaat), Convert.ToString(waarde, CultureInfo.CurrentCulture),
                                                                                 String.Format(CultureInfo.CurrentCulture, formaat, waarde))
                                                                         End Function)

        For Each rasterKolom In grid.Columns
            Dim kolomBinding As Binding = TryCast(TryCast(rasterKolom, DataGridTextColumn)?.
                                               Binding, Binding)
            ' Only simple paths are measured, as GetProperty takes a single property name;
            ' dotted paths get no content width.
            If kolomBinding IsNot Nothing AndAlso
                Not String.IsNullOrEmpty(kolomBinding.Path) AndAlso Not kolomBinding.Path.Contains("."c) Then
                breedte(rasterKolom) = Math.Ceiling(rijen.Max(Function(ByVal r As Object) tekstBreedte(waardeOphalen(r, kolomBinding.Path, kolomBinding.StringFormat))) + CelExtra)
            ElseIf TypeOf rasterKolom.Tag Is Kolom.Meting Then
                Dim kolomMeting As Kolom.Meting = CType(rasterKolom.Tag, Kolom.Meting)
                Dim kopAttributen As New Typeface(grid.FontFamily, FontStyle.Normal, FontWeight.SemiBold,
                                                  FontStretch.Normal)
                ' Badges are measured at 11pt SemiBold with 50 padding, other measured texts
                ' at the grid's font size with 30.
                Dim lettergrootte As Double = If(kolomMeting.IsBadge, 11, grid.FontSize)
                Dim kopmeetwaarde As Double = rijen.Max(Function(ByVal r As Object) As Double
                                                            Dim tekst As String = kolomMeting.Tekst.Invoke(r)

                                                            If Not String.IsNullOrEmpty(tekst) Then
                                                                Return New FormattedText(tekst, CultureInfo.CurrentCulture,
                                                                    FlowDirection.LeftToRight, kopAttributen, lettergrootte, Brushes.Black).Width
                                                            Else
                                                                Return 0
                                                            End If
                                                        End Function)
                breedte(rasterKolom) = Math.Ceiling(kopmeetwaarde + If(kolomMeting.IsBadge, 50, 30))
            ElseIf TypeOf rasterKolom.Tag Is String AndAlso Not String.IsNullOrEmpty(rasterKolom.SortMemberPath) Then
                Dim sorteerPad As String = rasterKolom.SortMemberPath

                If CStr(rasterKolom.Tag) = "vast" Then
                    breedte(rasterKolom) = Math.Ceiling(rijen.Max(Function(ByVal r As Object) tekstBreedte(
                                                            waardeOphalen(r, sorteerPad, Nothing))) + LangExtra)
                ElseIf CStr(rasterKolom.Tag) = "rek" Then
                    ' For "rek" only the widest single word counts, so such a column can be
                    ' narrower than its longest value; "vast" below measures the whole value.
                    breedte(rasterKolom) = Math.Ceiling(rijen.Max(Function(ByVal r As Object) waardeOphalen(r, sorteerPad, Nothing).
                                                            Split(" "c, StringSplitOptions.None).
                                                            Select(Function(ByVal w As String)
                                                                       Return tekstBreedte(w)
                                                                   End Function).
                                                            DefaultIfEmpty(0).Max()) + LangExtra)
                End If
            End If
        Next

        Return breedte
    End Function

    ''' <summary>
    ''' Past de kolommen opnieuw in wanneer de breedte van de grid wijzigt.
    ''' </summary>
    ''' <param name="sender">De <see cref="DataGrid"/> met de nieuwe breedte.</param>
    ''' <param name="e">Informatie over de nieuwe breedte.</param>
    Private Sub BijNieuweBreedte(ByVal sender As Object, ByVal e As SizeChangedEventArgs)
        ' Only width changes refit the grid; height changes are ignored. The class is checked
        ' again because it can be set after loading.
        If CType(sender, DataGrid).Classes.Contains("EigenBreedte") OrElse Not e.WidthChanged Then
            Return
        End If
        Passen(CType(sender, DataGrid))
    End Sub

    ''' <summary>
    ''' Maakt kolommen smaller tot de zichtbare kolommen samen binnen de
    ''' gridbreedte passen: eerst "rek"-kolommen, dan kolommen met een vaste
    ''' breedte, telkens de kolom met de meeste ruimte boven haar benodigde
    ''' breedte eerst. Geen kolom wordt smaller dan haar benodigde breedte.
    ''' </summary>
    ''' <param name="grid">Te passen <see cref="DataGrid"/>.</param>
    Private Sub Passen(ByVal grid As DataGrid)
        Dim benodigd As Dictionary(Of DataGridColumn, Double) = Nothing
        If Nodig.TryGetValue(grid, benodigd) Then
            ' Before the first layout the width is still 0; the SizeChanged handler calls this
            ' again once a width is known.
            If grid.Bounds.Width <= 0 Then Return

            Dim zichtbaar As List(Of DataGridColumn) =
                grid.Columns.Where(Function(ByVal c As DataGridColumn) c.IsVisible).ToList()
            ' Huidige breedte per kolom: de vaste breedte of anders de minimumbreedte.
            Dim breedtes As Func(Of DataGridColumn, Double) = Function(ByVal c As DataGridColumn) If(
                c.Width.IsAbsolute, c.Width.Value, c.MinWidth)

            ' Excess width, for example columns 300 + 250 + 200 = 750 in a grid 700 wide leave
            ' 700 - 20 = 680, so 70 must be given back.
            Dim teruggeven As Double = zichtbaar.Sum(breedtes) -
                                          (grid.Bounds.Width - Rand)
            If teruggeven <= 0 Then Return

            ' Order of shrinking: "rek" columns first (-1), then fixed-width columns (0), then
            ' the rest (1), and within each group the column with the most slack first.
            ' OrderBy computes these keys once, when the loop starts, so the changes below do
            ' not reorder it.
            For Each rasterKolom In zichtbaar.OrderBy(Function(ByVal c As DataGridColumn) If(TypeOf c.Tag Is String AndAlso CStr(c.Tag) = "rek", -1, If(c.Width.IsAbsolute, 0, 1))).
                                     ThenByDescending(Function(ByVal c As DataGridColumn) breedtes(c) - benodigd.GetValueOrDefault(c))
                If teruggeven <= 0 Then Exit For

                Dim verschil As Double = breedtes(rasterKolom) - benodigd.GetValueOrDefault(rasterKolom)
                ' Columns already at or below their required width have nothing to give back.
                If verschil <= 0 Then Continue For

                ' A column gives up at most its slack, so it never drops below its required
                ' width. If all slack together is less than the excess, the columns stop at
                ' their required widths and the grid stays wider than its space.
                Dim aftrekking As Double = Math.Min(verschil, teruggeven)
                If rasterKolom.Width.IsAbsolute Then
                    rasterKolom.Width = New DataGridLength(rasterKolom.Width.Value - aftrekking)
                Else
                    rasterKolom.MinWidth -= aftrekking
                End If

                teruggeven -= aftrekking
            Next
        End If
    End Sub
End Module
