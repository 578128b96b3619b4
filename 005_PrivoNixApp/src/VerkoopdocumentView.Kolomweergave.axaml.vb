' Manages the column layout of the document-lines grid. The layout is either a fixed standard view
' or a personal view ("Mijn weergave") whose column order and widths are kept in '_weergave'.
' Header presses, drags and resizes update that list, and BewaarWeergaveStraks stores it; Schrijf
' turns it into a single line of text. Changes are recorded only in the personal view, never while
' '_weergaveBouwen' is set, and widths only after '_kopVast' was set by a left press on a header.
' The rest of the class part forwards control events to other members and builds VAT combo cells,
' card rows and VAT grouping and check tuples.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Styling
Imports Avalonia.VisualTree
Imports PrivoNix.Afdrukken
Imports PrivoNix.Data
Imports PrivoNix.Data.Routes
Imports PrivoNix.Documenten
Imports PrivoNix.Relaties

Partial Public Class VerkoopdocumentView
    Inherits UserControl
    Implements IHerkenbaar

    ''' <summary>
    ''' Builds "flag|codes": "1" or "0" for AltijdMijn, then each column's code, with ":width" only
    ''' when the width is above zero. For example, with AltijdMijn true and columns (a,0),(b,120)
    ''' where Codes maps a to "A" and b to "B", the result is "1|A,B:120". Columns whose key has no
    ''' entry in Codes are dropped, and the invariant culture keeps the number independent of the
    ''' user's locale.
    ''' </summary>
    Private Shared Function Schrijf(w As Lijnweergave) As String
        Dim altijd As String = If(w.AltijdMijn, "1", "0")
        Return altijd & "|" & String.Join(",",
            w.Kolommen.Where(Function(k) Codes.ContainsKey(k.Item1)).
            Select(Function(k) Codes(k.Item1) & If(k.Item2 > 0, ":" & k.Item2.ToString(Globalization.CultureInfo.InvariantCulture), "")))
    End Function

    ''' <summary>Neemt de kolomvolgorde van het raster over in '_weergave'; de gekende breedtes blijven.</summary>
    Private Sub NeemKolommenOver(g As DataGrid)
        ' Known widths are kept by key before the list is cleared; a key that appears twice in
        ' '_weergave.Kolommen' would make ToDictionary throw.
        Dim breedtes = _weergave.Kolommen.ToDictionary(Function(k) k.Item1, Function(k) k.Item2)
        _weergave.Kolommen.Clear()
        ' DisplayIndex order is the order the user sees, which can differ from the Columns
        ' collection. Grid columns without a key in '_kolomSleutel' are skipped, and a key without
        ' a known width gets the default of 0.
        For Each kolom In g.Columns.OrderBy(Function(c) c.DisplayIndex)
            Dim sleutel As String = Nothing
            If _kolomSleutel.TryGetValue(kolom, sleutel) Then
                _weergave.Kolommen.Add((sleutel, breedtes.GetValueOrDefault(sleutel)))
            End If
        Next
    End Sub

    ''' <summary>Houdt de eerste en de laatste kolom op hun plaats en neemt de nieuwe volgorde over
    ''' in '_weergave'.</summary>
    Private Sub VolgordeGewijzigd(g As DataGrid)
        ' In the standard view, or while the columns are being built, a reorder must not overwrite
        ' the stored layout.
        If Not _mijnWeergave OrElse _weergaveBouwen Then Return
        Dim eerste = g.Columns.FirstOrDefault
        Dim laatste = g.Columns.LastOrDefault
        ' If a column is dragged before the first one, the first column is put back at index 0;
        ' the last column is pinned to Count - 1 the same way.
        If eerste IsNot Nothing AndAlso eerste.DisplayIndex <> 0 Then eerste.DisplayIndex = 0
        If laatste IsNot Nothing AndAlso laatste.DisplayIndex <> g.Columns.Count - 1 Then laatste.DisplayIndex = g.Columns.Count - 1
        NeemKolommenOver(g)
        BewaarWeergaveStraks()
    End Sub

    ''' <summary>Slaat de breedte van een kolom op in de gekozen weergave (zodra hij is gewijzigd).</summary>
    Private Sub KolomGewijzigd(sender As Object, e As AvaloniaPropertyChangedEventArgs)
        If e.Property IsNot DataGridColumn.WidthProperty Then Return
        ' '_kopVast' is set only by a left press on a header in the personal view. Width changes
        ' caused by the initial layout therefore do not count as user choices.
        If Not _mijnWeergave OrElse _weergaveBouwen OrElse Not _kopVast Then Return
        Dim kolom = TryCast(sender, DataGridColumn)
        Dim sleutel As String = Nothing
        If kolom Is Nothing OrElse Not _kolomSleutel.TryGetValue(kolom, sleutel) Then Return
        ' Star or auto widths fall back to the measured ActualWidth. CInt rounds, so an absolute
        ' width of 120.6 is stored as 121.
        Dim breedte = CInt(If(kolom.Width.IsAbsolute, kolom.Width.Value, kolom.ActualWidth))
        ' A width of 0, for example from a column that has not been measured yet, is not stored.
        If breedte <= 0 Then Return
        Dim g = Me.FindControl(Of DataGrid)("GridLijnen")
        ' If no layout has been recorded yet, the list is first filled from the grid so the
        ' resized column can be found.
        If _weergave.Kolommen.Count = 0 Then NeemKolommenOver(g)
        Dim i = _weergave.Kolommen.FindIndex(Function(k) k.Item1 = sleutel)
        ' A key missing from the list means the column is not part of the recorded layout, so the
        ' change is ignored.
        If i < 0 Then Return
        _weergave.Kolommen(i) = (sleutel, breedte)
        BewaarWeergaveStraks()
    End Sub

    Private Sub ZetKopTip(g As DataGrid)
        ' The previous header style is removed first so only one tooltip style applies, with the
        ' text that fits the current mode.
        If _kopStijl IsNot Nothing Then g.Styles.Remove(_kopStijl)
        _kopStijl = New Style(Function(x) x.OfType(Of DataGridColumnHeader)())
        _kopStijl.Setters.Add(New Setter(ToolTip.TipProperty,
            If(_mijnWeergave,
               VertaalFuncties.Vt("Mijn weergave: sleep een kolom om ze te verplaatsen, trek aan de rand om ze breder of smaller te maken. Rechtsklik of ☰ (rechts) voor de kolommen."),
               VertaalFuncties.Vt("Standaardweergave: ligt vast. Zelf kolommen kiezen, verslepen of breder maken kan in Mijn weergave (☰ rechts)."))))
        g.Styles.Add(_kopStijl)
    End Sub

    Private Sub KopGedrukt(sender As Object, e As PointerPressedEventArgs)
        Dim bron = TryCast(e.Source, Visual)
        ' Presses on a button inside the header, such as the ☰ button, are left to that button.
        If bron IsNot Nothing AndAlso Not bron.GetSelfAndVisualAncestors().OfType(Of Button)().Any() Then
            Dim kop = bron.GetSelfAndVisualAncestors().OfType(Of DataGridColumnHeader)().FirstOrDefault()
            If kop IsNot Nothing Then
                Dim rechts = e.GetCurrentPoint(kop).Properties.IsRightButtonPressed
                ' In the personal view, a right press opens the view menu. A left press only sets
                ' '_kopVast' and leaves the event unhandled, so the grid still sorts, drags and
                ' resizes.
                If _mijnWeergave Then
                    If rechts Then
                        e.Handled = True
                        WeergaveMenu(kop)
                        Return
                    End If
                    _kopVast = True
                    Return
                End If
                ' In the standard view every header press is handled, so the grid does nothing and
                ' an explanation is shown instead.
                e.Handled = True
                ToonStandaardUitleg(kop)
            End If
        End If
    End Sub

    Private Sub ToonStandaardUitleg(kop As Control)
        Dim tekst = Kaart.CreateTextBlock(VertaalFuncties.Vt("De standaardweergave van de lijnen ligt vast, voor iedereen gelijk.") & " " & VertaalFuncties.Vt("Zelf kolommen kiezen (bv. kostprijs, marge, leverancier), ze verslepen of breder maken kan in Mijn weergave: de ERP onthoudt ze voor jou, per soort document."), New String() {"Muted"})
        tekst.TextWrapping = TextWrapping.Wrap
        tekst.MaxWidth = 360
        Dim knop As New Button With {.Content = "Mijn weergave openen"}
        knop.Classes.Add("Primary")
        Dim paneel As New StackPanel With {.Spacing = 10, .Margin = New Thickness(4)}
        paneel.Children.Add(tekst)
        paneel.Children.Add(knop)
        Dim uitleg As New Flyout With {.Content = paneel, .Placement = PlacementMode.Bottom}
        ' The flyout is hidden before the switch, because switching rebuilds the columns under it.
        AddHandler knop.Click, Sub(s, ev)
                                   uitleg.Hide()
                                   ZetMijnWeergave(True)
                               End Sub
        uitleg.ShowAt(kop)
    End Sub

    Private Sub ZetMijnWeergave(mijn As Boolean)
        ' The columns are rebuilt only when the mode actually changes; setting the same mode again
        ' does nothing.
        If _mijnWeergave <> mijn Then
            _mijnWeergave = mijn
            BouwKolommen()
        End If
    End Sub

    Private Sub HeaderSizeChanged(s As Object, e As SizeChangedEventArgs)
        ZetKopBreedte()
    End Sub

    Private Function GeselecteerdeRouteadres() As Routeadres
        ' Returns Nothing when the address box has no Afleveradres selected.
        Dim adres = TryCast(Me.FindControl(Of ComboBox)("CmbAdres").SelectedItem, Afleveradres)
        If adres IsNot Nothing Then
            Return Routeadres.Van(adres.Straat, adres.Postcode, adres.Gemeente, "")
        End If
        Return Nothing
    End Function

    Private Sub ClearInvoegpunt(s As Object, e As RoutedEventArgs)
        ZetInvoegpunt(Nothing)
    End Sub

    Private Sub KiesKlantClicked(s As Object, e As RoutedEventArgs)
        KiesKlant()
    End Sub

    Private Sub OpenRelatie(s As Object, e As RoutedEventArgs)
        ' Without a loaded document, or with a RelatieId of 0, nothing is opened.
        Dim relatieId = If(_bon?.RelatieId, 0)
        If relatieId <> 0 Then
            _diensten.NieuwVenster(Sub() _diensten.OpenRelatie(relatieId))
        End If
    End Sub

    Private Sub FocusArtikelZoeker(s As Object, e As RoutedEventArgs)
        Me.FindControl(Of ZoekVak)("ArtikelZoeker").Focus2()
    End Sub

    Private Sub TekstlijnToevoegenClicked(s As Object, e As RoutedEventArgs)
        TekstlijnToevoegen()
    End Sub

    Private Sub ToonKeuzeChanged(s As Object, e As SelectionChangedEventArgs)
        ToonKeuze()
    End Sub

    Private Sub PlakLijnenClicked(s As Object, e As RoutedEventArgs)
        PlakLijnen()
    End Sub

    Private Sub DupliceerGekozenClicked(s As Object, e As RoutedEventArgs)
        DupliceerGekozen()
    End Sub

    Private Sub PasHoogteAanChanged(s As Object, e As SizeChangedEventArgs)
        PasHoogteAan()
    End Sub

    Private Function BronactieStarten(actie As Bronactie) As Task
        Return BronactieAsync(actie)
    End Function

    Private Sub TekstGewijzigd(s As Object, e As TextChangedEventArgs)
        Gewijzigd()
    End Sub

    Private Sub KeuzeGewijzigd(s As Object, e As SelectionChangedEventArgs)
        Gewijzigd()
    End Sub

    Private Sub ContactGewijzigd(s As Object, e As SelectionChangedEventArgs)
        ' '_vullen' keeps the form from reacting while it is being filled in code.
        If Not _vullen Then
            Dim naam = TryCast(Me.FindControl(Of ComboBox)("CmbContact").SelectedItem, String)
            ' The contact is matched by name and the first match wins. An empty email leaves
            ' TxtEmail unchanged.
            Dim contact = _contacten.FirstOrDefault(Function(c) c.Naam = naam)
            If contact IsNot Nothing AndAlso contact.Email <> "" Then
                Velden.Zet(Me, "TxtEmail", contact.Email)
            End If
        End If
    End Sub

    Private Sub DatumSelectieGewijzigd(s As Object, e As SelectionChangedEventArgs)
        ' The date is passed to '_bron' before the form is marked as changed; a cleared date still
        ' marks it as changed.
        If Not _vullen Then
            Dim datum = Me.FindControl(Of CalendarDatePicker)("DatDatum").SelectedDate
            If datum.HasValue Then
                _bron.DatumGewijzigd(datum.Value)
            End If
            Gewijzigd()
        End If
    End Sub

    Private Function IsNulBtwLijn(x As DocumentLijn) As Boolean
        ' Text lines and doorgeboekte lines never count as zero-VAT lines.
        If Not x.IsTekstlijn AndAlso Not x.IsDoorgeboekt Then
            ' An unknown code gives -1.0, so only a matched code with a percentage of exactly 0.0
            ' returns True.
            Return If(_bron.BtwCodes.FirstOrDefault(Function(b) b.Code = x.BtwCode)?.Percentage, -1.0) = 0.0
        End If
        Return False
    End Function

    Private Sub ResetNietBewaard()
        ' Clears both flags and hides the unsaved notice, so later edits count as changes again.
        _vullen = False
        _gewijzigd = False
        Me.FindControl(Of TextBlock)("TxtNietBewaard").IsVisible = False
    End Sub

    Private Sub VoegArtikelToeGevraagd(artikel As Artikel, aantal As Double)
        VoegArtikelToe(artikel, aantal)
    End Sub

    Private Function MaakBtwCelControl(r As LijnRij, ns As INameScope) As Control
        Dim cel As Control
        ' A plain empty TextBlock is used for text lines, for a missing row or source, and when
        ' there are no VAT codes to choose from.
        If r Is Nothing OrElse r.IsTekstlijn OrElse _bron Is Nothing OrElse _bron.BtwCodes.Count = 0 Then
            cel = New TextBlock()
        Else
            Dim btwCodes = _bron.BtwCodes
            Dim keuze As New ComboBox With {
                .ItemsSource = btwCodes,
                .MinWidth = 80,
                .Padding = New Thickness(6, 2),
                .VerticalAlignment = VerticalAlignment.Center}
            ' The box is read-only for doorgeboekte lines or when the user may not save.
            keuze.IsEnabled = Not r.Lijn.IsDoorgeboekt AndAlso _magBewaren
            ' A line code with no matching VAT code leaves the box without a selection.
            keuze.SelectedItem = btwCodes.FirstOrDefault(Function(b) b.Code = r.BtwCode)
            ToolTip.SetTip(keuze, "Btw van deze lijn")
            AddHandler keuze.SelectionChanged, Sub(s, ev)
                                                   Dim code = TryCast(keuze.SelectedItem, BtwCode)
                                                   ' A cleared selection leaves the line's VAT code
                                                   ' unchanged.
                                                   If code IsNot Nothing Then r.BtwCode = code.Code
                                               End Sub
            ' Keeps the box in step when BtwCode is changed elsewhere, for example by a bulk
            ' change.
            AddHandler r.PropertyChanged, Sub(s, ev)
                                              If ev.PropertyName = "BtwCode" Then
                                                  keuze.SelectedItem = btwCodes.FirstOrDefault(Function(b) b.Code = r.BtwCode)
                                              End If
                                          End Sub
            cel = keuze
        End If
        Return cel
    End Function

    Private Function MaakKaartRegel(label As String, waarde As String) As Control
        Dim regel As Control
        ' The compact header puts the label and the value side by side, with the value in
        ' semibold; otherwise Kaart.Regel builds the row.
        If Not _bron.CompacteKop Then
            regel = Kaart.Regel(label, waarde, Nothing)
        Else
            Dim paneel As New StackPanel With {
                .Orientation = Orientation.Horizontal,
                .Spacing = 8,
                .VerticalAlignment = VerticalAlignment.Center}
            paneel.Children.Add(Kaart.CreateTextBlock(label, New String() {"Muted"}))
            paneel.Children.Add(New TextBlock With {
                .Text = waarde,
                .FontWeight = FontWeight.SemiBold,
                .VerticalAlignment = VerticalAlignment.Center})
            regel = paneel
        End If
        Return regel
    End Function

    Private Function EffectieveBtwSleutel(x As LijnRij) As Integer
        ' The effective VAT type is used as the grouping key for the lines.
        Return EffectiefBtwType(x)
    End Function

    Private Function MaakBtwGroepKop(g As IGrouping(Of Integer, LijnRij)) As String
        ' Produces the type name followed by the line count, so a group of 3 lines reads as "name
        ' (3)".
        Return String.Format("{0} ({1})", BtwTypeNaam(g.Key), g.Count())
    End Function

    Private Function HaalBtwPercentage(x As LijnRij) As (LijnRij, Double?)
        ' The percentage is Nothing when no VAT code matches the line's code.
        Return (x, _bron.BtwCodes.FirstOrDefault(Function(b) b.Code = x.BtwCode)?.Percentage)
    End Function

    Private Function ControleerBtwCombinatie(x As (LijnRij, Double?)) As (LijnRij, String)
        ' The effective VAT type, its name and the percentage, which may be Nothing, go to
        ' RelatieRegels.BtwCombinatieFout; its text is returned paired with the row.
        Return (x.Item1, RelatieRegels.BtwCombinatieFout(EffectiefBtwType(x.Item1), BtwTypeNaam(EffectiefBtwType(x.Item1)), x.Item2))
    End Function
End Class
