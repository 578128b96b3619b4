' Builds and drives the worksheet window's grid: it turns column definitions into grid columns,
' colors rows by line kind, writes column order and widths back to the settings, and handles
' drag-drop and Alt+arrow moves of rows. It also moves blocks of rows in the offer's shared row
' collection `_offerte._rijen` and mirrors the grid selection into the offer's own grid.
' Programmatic selection changes set the `_sync` flag around them. `Vernieuw` rebuilds everything
' derived from the rows: the totals panel, the colors of the realized rows and the selection
' summary. It also opens the library window and builds color picker buttons.
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Controls.Templates
Imports Avalonia.Data.Converters
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Platform
Imports Avalonia.Styling
Imports Avalonia.Threading
Imports Avalonia.VisualTree
Imports PrivoNix.Offertes
Imports PrivoNix.Progress.Fragmenten

Partial Public Class OfferteView
    Inherits UserControl

    Partial Private Class Werkblad
        Inherits Window

        ''' <summary>
        ''' Picks the column kind from `def.Soort`: "oms" reuses the offer's description column with
        ''' its own editor template, "vink" gives a check column, "marge" gives a read-only template
        ''' column, and any other value gives a text column.
        ''' </summary>
        Private Function MaakKolom(def As WerkbladKolomDef) As DataGridColumn
            Select Case def.Soort
                Case "oms"
                    Dim editor As New DescriptionColumnState()
                    Dim omsKolom As DataGridTemplateColumn = _offerte.OmschrijvingKolom()
                    omsKolom.IsReadOnly = Not _wijzigen
                    editor.MaxLength = If(OfferteOpties.Lees("DescrMax255"), 255, 0)
                    omsKolom.CellEditingTemplate = New FuncDataTemplate(Of OfferteRij)(AddressOf editor.CreateOmschrijvingEditor, False)
                    Return omsKolom
                Case "vink"
                    Return Kolom.Vink(def.Kop, def.Pad, Sub()
                                                        End Sub, def.Breedte)
                Case "marge"
                    Dim margeCel As New MargeCellFactory()
                    ' Uses the same `MargeDrempel` setting that `Vernieuw` uses to color the
                    ' profit block, so cells and totals apply one threshold.
                    margeCel.RedThreshold = _inst.MargeDrempel
                    margeCel.BrushConverter = New FuncValueConverter(Of Double?, IBrush)(AddressOf margeCel.PickBrush)
                    Dim margeKolom As New DataGridTemplateColumn() With {
                        .Header = def.Kop,
                        .Width = New DataGridLength(def.Breedte),
                        .IsReadOnly = True,
                        .CellTemplate = New FuncDataTemplate(Of OfferteRij)(AddressOf margeCel.CreateMargeCell, False)
                    }
                    Return margeKolom
                Case Else
                    Dim tekstKolom As DataGridTextColumn = Kolom.Bewerkbaar(def.Kop, def.Pad, def.Breedte, def.Rechts, 0.0)
                    ' A text column is editable only when both the definition marks it editable
                    ' and the sheet allows changes.
                    tekstKolom.IsReadOnly = Not def.Bewerkbaar OrElse Not _wijzigen
                    Return tekstKolom
            End Select
        End Function

        ''' <summary>
        ''' The background is taken from the first matching kind, in this order: title, subtitle
        ''' (`Titel` = "S"), element, post, plain text. An empty color setting gives a transparent
        ''' background.
        ''' </summary>
        Private Sub KleurRij(rij As DataGridRow)
            Dim r As OfferteRij = TryCast(rij.DataContext, OfferteRij)
            If r IsNot Nothing Then
                Dim lijn As OfferteLijn = r.Lijn
                Dim kleur As String = If(lijn.IsTitel, _inst.KleurTitel, If(lijn.Titel = "S", _inst.KleurSubtitel, If(lijn.IsElement, _inst.KleurElement, If(lijn.IsPost, _inst.KleurPost, _inst.KleurTekst))))
                rij.Background = If(String.IsNullOrEmpty(kleur), Brushes.Transparent, Thema.Borstel(kleur))
                ' `AndAlso` binds tighter than `OrElse`, so titles and subtitles are always
                ' semibold, while elements are semibold only when ShowElementsBold is on. An
                ' element row with the option off stays Normal.
                rij.FontWeight = If(lijn.IsTitel OrElse lijn.Titel = "S" OrElse lijn.IsElement AndAlso OfferteOpties.Lees("ShowElementsBold"), Media.FontWeight.SemiBold, Media.FontWeight.Normal)
                ' Rows flagged `TeltNiet` get a different fixed foreground from counted rows.
                rij.Foreground = Thema.Borstel(If(r.TeltNiet, "#9AA3AE", "#1F2933"))
            End If
        End Sub

        ''' <summary>
        ''' Stopping and restarting the timer means that repeated calls within its interval collapse
        ''' into a single tick.
        ''' </summary>
        Private Sub BewaarKolommenLater()
            _bewaarLater.Stop()
            _bewaarLater.Start()
        End Sub

        ''' <summary>
        ''' Rebuilds `_inst.Kolommen` from the grid columns in display order. Only columns whose
        ''' `Tag` is a string key take part. Colors are carried over from the previous setting by
        ''' key.
        ''' </summary>
        Private Sub LeesKolommenUitTabel()
            Dim kleuren As Dictionary(Of String, String) = _inst.Kolommen.ToDictionary(Function(k) k.Sleutel, Function(k) k.Kleur)
            Dim kolommen As New List(Of WerkbladKolomKeuze)()
            For Each kolom As DataGridColumn In _tabel.Columns.Where(Function(c) TypeOf c.Tag Is String).OrderBy(Function(c) c.DisplayIndex)
                Dim sleutel As String = CStr(kolom.Tag)
                Dim kleur As String = Nothing
                kleuren.TryGetValue(sleutel, kleur)
                ' The width is saved as 0 for star-sized or unmeasured columns. Otherwise it is
                ' the rounded actual width, so 87.6 is stored as 88.
                kolommen.Add(New WerkbladKolomKeuze() With {
                    .Sleutel = sleutel,
                    .Kleur = If(kleur, ""),
                    .Breedte = If(kolom.Width.IsStar OrElse kolom.ActualWidth <= 0, 0.0, Math.Round(kolom.ActualWidth))
                })
            Next
            ' When `GeenKost` is set, the cost-key entries of the previous setting are appended
            ' after the grid columns so they stay in the setting.
            If _offerte.GeenKost Then
                kolommen.AddRange(_inst.Kolommen.Where(Function(k) Werkbladkolommen.KostSleutels.Contains(k.Sleutel)))
            End If
            ' An empty result leaves the existing setting untouched instead of clearing it.
            If kolommen.Count > 0 Then
                _inst.Kolommen = kolommen
            End If
        End Sub

        ''' <summary>
        ''' Enables dropping on the grid, lets the offer register its library drop target, and
        ''' routes DragOver and Drop to a `DragDropState` that finds the target row through
        ''' `ResolveDropTarget`.
        ''' </summary>
        Private Sub MaakSleepdoel()
            Dim sleep As New DragDropState()
            sleep.Sheet = Me
            DragDrop.SetAllowDrop(_tabel, True)
            _offerte.MaakBibliotheekDoel(_tabel)
            sleep.RowSelector = AddressOf ColumnLambdaCache.Instance.ResolveDropTarget
            _tabel.[AddHandler](DragDrop.DragOverEvent, New EventHandler(Of DragEventArgs)(AddressOf sleep.OnDragOver), RoutingStrategies.Direct Or RoutingStrategies.Bubble, False)
            _tabel.[AddHandler](DragDrop.DropEvent, New EventHandler(Of DragEventArgs)(AddressOf sleep.OnDrop), RoutingStrategies.Direct Or RoutingStrategies.Bubble, False)
            ' Tunnel routing sees Alt+Up/Down before the grid's own key handling. Marking the
            ' event handled keeps the grid from also acting on it. Up moves by -1 and Down by +1,
            ' and only when changes are allowed.
            _tabel.[AddHandler](InputElement.KeyDownEvent, New EventHandler(Of KeyEventArgs)(
                Sub(s, e)
                    If e.KeyModifiers.HasFlag(KeyModifiers.Alt) Then
                        If e.Key = Key.Up OrElse e.Key = Key.Down Then
                            If _wijzigen Then
                                e.Handled = True
                                _offerte.Verplaats(If(e.Key = Key.Up, -1, 1))
                            End If
                        End If
                    End If
                End Sub), RoutingStrategies.Tunnel, False)
        End Sub

        ''' <summary>
        ''' All rows of the block are removed first, then the insert index is computed against the
        ''' shortened list. With rows A,B,C,D, block [B], target D and `onder` True, removal leaves
        ''' A,C,D, D's index 2 plus 1 gives 3, and the result is A,C,D,B. `blok` must hold at least
        ''' one row, since `blok(0)` is read below.
        ''' </summary>
        Private Sub VerplaatsBlok(blok As List(Of OfferteRij), doel As OfferteRij, onder As Boolean)
            Dim rijen As ObservableCollection(Of OfferteRij) = _offerte._rijen
            ' The numbering state is read before the move and handed to `NaWijziging` afterwards.
            Dim volgt As Boolean = _offerte.VolgtNummering()
            Dim positie As Integer
            For Each r As OfferteRij In blok
                rijen.Remove(r)
            Next
            ' A missing target appends at the end. If the target was itself in the block,
            ' `IndexOf` returns -1, and the clamp below turns that into position 0.
            positie = If(doel Is Nothing, rijen.Count, rijen.IndexOf(doel) + If(onder, 1, 0))
            positie = Math.Max(0, Math.Min(positie, rijen.Count))
            For i As Integer = 0 To blok.Count - 1
                rijen.Insert(positie + i, blok(i))
            Next
            _offerte.NaWijziging(volgt)
            ' The moved rows become the selection. `_sync` is reset in `Finally` even if adding
            ' fails.
            _sync = True
            Try
                _tabel.SelectedItems.Clear()
                For Each r As OfferteRij In blok
                    _tabel.SelectedItems.Add(r)
                Next
            Finally
                _sync = False
            End Try
            ' The new selection is copied to the offer grid, and the first moved row is scrolled
            ' into view.
            Spiegel(_tabel, _offerte._grid)
            _tabel.ScrollIntoView(blok(0), Nothing)
            _offerte._melding.Text = VertaalFuncties.VtF($"{blok.Count} lijn{VerkoopTaal.PluralSuffix(blok.Count, "en")} verplaatst. Niet bewaard.")
        End Sub

        ''' <summary>
        ''' Copies the `OfferteRij` items selected in `van` into `naar`. Items of other types are
        ''' dropped by `OfType`.
        ''' </summary>
        Private Sub Spiegel(van As DataGrid, naar As DataGrid)
            Dim sel As New SelectedRowPredicate(Nothing)
            sel.Grid = naar
            _sync = True
            Try
                Dim gekozen As List(Of OfferteRij) = van.SelectedItems.OfType(Of OfferteRij)().ToList()
                ' Returns early when `naar` already holds exactly the same rows, which avoids a
                ' needless clear and re-add. The `Finally` still resets `_sync`.
                If gekozen.Count = sel.Grid.SelectedItems.Count AndAlso gekozen.All(AddressOf sel.IsRowSelected) Then
                    Return
                End If
                sel.Grid.SelectedItems.Clear()
                For Each r As OfferteRij In gekozen
                    sel.Grid.SelectedItems.Add(r)
                Next
            Finally
                _sync = False
            End Try
        End Sub

        Public Sub Vernieuw()
            Dim lijnen As List(Of OfferteLijn) = _offerte._rijen.Select(Function(r) r.Lijn).ToList()
            Dim t As OfferteTotalen = Offerteberekening.Totalen(lijnen)
            Dim winst As Double = t.Verkoop - t.Kost
            ' The margin stays empty when sales are 0, which avoids a division by zero. For
            ' example, sales 1000 and cost 750 give profit 250 and margin 25.
            Dim marge As Double? = If(t.Verkoop = 0, CType(Nothing, Double?), winst / t.Verkoop * 100)
            ' The panel is cleared and rebuilt on every call.
            _totalen.Children.Clear()
            _totalen.Children.Add(OfferteView.Totaalblok("Verkoop", Fmt.Euro(t.Verkoop), "excl. btw", "#0A72C2"))
            Dim zonderKost As Boolean = _offerte.GeenKost
            ' The cost and profit blocks appear only when the offer shows costs.
            If Not zonderKost Then
                _totalen.Children.Add(OfferteView.Totaalblok("Kost", Fmt.Euro(t.Kost), VertaalFuncties.VtF($"mat. {Fmt.EuroKort(t.KostMateriaal)} · arb. {Fmt.EuroKort(t.KostArbeid)} · matl. {Fmt.EuroKort(t.KostMaterieel)} · oa {Fmt.EuroKort(t.KostOnderaanneming)}"), "#E3A21A"))
                ' The profit block gets the first color when profit is negative, or when a
                ' positive threshold is set and the margin is below it. With threshold 20 and
                ' margin 15, the first color is used.
                _totalen.Children.Add(OfferteView.Totaalblok("Winst", Fmt.Euro(winst), If(marge.HasValue, Fmt.Pct(marge, 1) & VertaalFuncties.Vt(" marge"), ""), If(winst < 0 OrElse marge.HasValue AndAlso _inst.MargeDrempel > 0 AndAlso marge.Value < _inst.MargeDrempel, "#D64545", "#81C019")))
            End If
            ' Hourly rates are shown only when hours are above 0, so dividing by `t.Uren` is never
            ' done with zero.
            _totalen.Children.Add(OfferteView.Totaalblok("Uren", t.Uren.ToString("#,##0.#", CultureInfo.CurrentCulture), If(t.Uren > 0, VertaalFuncties.VtF($"{Fmt.Prijs(t.VerkoopArbeid / t.Uren)}/u verkocht") & If(zonderKost, "", VertaalFuncties.VtF($" · {Fmt.Prijs(t.KostArbeid / t.Uren)}/u kost")), ""), "#B8C0CA"))
            _totalen.Children.Add(OfferteView.Totaalblok("Verkoop per soort", Fmt.EuroKort(t.VerkoopMateriaal) & VertaalFuncties.Vt(" mat."), VertaalFuncties.VtF($"arb. {Fmt.EuroKort(t.VerkoopArbeid)} · matl. {Fmt.EuroKort(t.VerkoopMaterieel)} · oa {Fmt.EuroKort(t.VerkoopOnderaanneming)}"), "#B8C0CA"))
            ' Variant posts are summed separately, and the block appears only when that sum is
            ' nonzero.
            Dim varianten As Double = lijnen.Where(Function(l) l.IsPost AndAlso l.IsVariant).Sum(Function(l) l.Totaal)
            If varianten <> 0 Then
                _totalen.Children.Add(OfferteView.Totaalblok("Varianten", Fmt.Euro(varianten), "niet in het totaal", "#B8C0CA"))
            End If
            ' Only rows currently present in the visual tree are recolored.
            For Each rij As DataGridRow In _tabel.GetVisualDescendants().OfType(Of DataGridRow)()
                KleurRij(rij)
            Next
            ToonSelectie()
        End Sub

        Private Sub ToonSelectie()
            ' Only posts that count (`TeltMee`) within the chosen block are summed. A chosen title
            ' brings in the rows under it.
            Dim posten As List(Of OfferteRij) = _offerte.GekozenBlok().Where(Function(r) r.Lijn.IsPost AndAlso r.Lijn.TeltMee).ToList()
            If posten.Count = 0 Then
                _selectie.Text = "Kies lijnen (Ctrl+klik, Shift+klik; een titel telt alles eronder) om hun totaal te zien."
                Return
            End If
            Dim verkoop As Double = posten.Sum(Function(r) r.Lijn.Totaal * r.Titelfactor)
            Dim kost As Double = posten.Sum(Function(r) r.Lijn.TotaalKost * r.Titelfactor)
            ' Each amount is weighted by `Titelfactor`. For example, quantity 4, norm 1.5 and
            ' factor 2 give 12 hours.
            Dim uren As Double = posten.Sum(Function(r) r.Lijn.Aantal * r.Lijn.Norm * r.Titelfactor)
            ' The margin text is left empty when selected sales are 0.
            Dim marge As String = If(verkoop <> 0, Fmt.Pct((verkoop - kost) / verkoop * 100, 1) & VertaalFuncties.Vt(" marge"), "")
            ' With costs hidden, only sales and hours are shown.
            If _offerte.GeenKost Then
                _selectie.Text = VertaalFuncties.VtF($"Gekozen: {posten.Count} post{VerkoopTaal.PluralSuffix(posten.Count, "en")} · verkoop {Fmt.Euro(verkoop)} · {uren.ToString("#,##0.#", CultureInfo.CurrentCulture)} u")
                Return
            End If
            _selectie.Text = VertaalFuncties.VtF($"Gekozen:{posten.Count} post{VerkoopTaal.PluralSuffix(posten.Count, "en")} · verkoop {Fmt.Euro(verkoop)} · kost {Fmt.Euro(kost)} · winst {Fmt.Euro(verkoop - kost)}{If(marge <> "", " (" & marge & ")", "")} · {uren.ToString("#,##0.#", CultureInfo.CurrentCulture)} u")
        End Sub

        ''' <summary>
        ''' Keeps a single library window. If one is open, it is activated instead of creating
        ''' another.
        ''' </summary>
        Private Sub OpenBibliotheek()
            Dim staat As New BibliotheekState()
            staat.Sheet = Me
            If _bibliotheek IsNot Nothing Then
                _bibliotheek.Activate()
                Return
            End If
            staat.Window = _offerte.NieuweBibliotheek()
            staat.InitialScreen = Screens.ScreenFromWindow(Me)
            ' Any screen other than the one hosting the sheet serves as the fallback placement.
            Dim ander As Screen = Screens.All.FirstOrDefault(AddressOf staat.IsDifferentScreen)
            ' A saved position is used only if the point offset by Vensterverschuiving from its
            ' top-left corner lies in some screen's working area. Otherwise the library could
            ' open off-screen after a monitor change.
            If _inst.BibX.HasValue AndAlso _inst.BibY.HasValue AndAlso Screens.All.Any(Function(sc) sc.WorkingArea.Contains(New PixelPoint(_inst.BibX.Value + OfferteView.Vensterverschuiving, _inst.BibY.Value + OfferteView.Vensterverschuiving))) Then
                staat.Window.WindowStartupLocation = WindowStartupLocation.Manual
                staat.Window.Position = New PixelPoint(_inst.BibX.Value, _inst.BibY.Value)
                ' A saved size is applied only together with a valid saved position.
                If _inst.BibBreedte.HasValue Then
                    staat.Window.Width = _inst.BibBreedte.Value
                End If
                If _inst.BibHoogte.HasValue Then
                    staat.Window.Height = _inst.BibHoogte.Value
                End If
            ElseIf ander IsNot Nothing Then
                staat.Window.WindowStartupLocation = WindowStartupLocation.Manual
                ' Places the library 30 pixels inside the other screen's working area. If neither
                ' branch applies, the window keeps its own startup location.
                staat.Window.Position = New PixelPoint(ander.WorkingArea.X + 30, ander.WorkingArea.Y + 30)
            End If
            AddHandler staat.Window.Closing, AddressOf staat.OnWindowClosing
            ' Clearing the field on close lets the next call create a fresh window.
            AddHandler staat.Window.Closed, Sub(s, e) _bibliotheek = Nothing
            _bibliotheek = staat.Window
            staat.Window.Show(Me)
        End Sub

        ''' <summary>
        ''' Returns a button showing a swatch of the current color, with a flyout holding one button
        ''' per entry of `Werkbladkolommen.Kleuren`. An empty entry means no color.
        ''' </summary>
        Private Shared Function Kleurkeuze(huidig As String, gekozen As Action(Of String)) As Button
            Dim keuze As New KleurSelectClosure(Nothing)
            keuze.Callback = gekozen
            keuze.Swatch = New Border() With {
                .Width = 34,
                .Height = 18,
                .CornerRadius = New CornerRadius(3),
                .BorderThickness = New Thickness(1),
                .BorderBrush = Thema.Borstel("#C4CCD6")
            }
            keuze.ColorSelected = New ClassAction(Of String)(AddressOf keuze.ApplyKleur)
            ' Applies `huidig` once so the swatch shows the current color before any choice is
            ' made.
            keuze.ColorSelected.Invoke(huidig)
            Dim knop As New Button() With {
                .Content = keuze.Swatch,
                .Padding = New Thickness(6, 4)
            }
            knop.Classes.Add("Ghost")
            Dim paneel As New WrapPanel() With {
                .Width = 190,
                .Margin = New Thickness(4)
            }
            keuze.Flyout = New Flyout() With {.Content = paneel}
            Dim item As KleurItemClosure = Nothing
            For Each kleur As String In Werkbladkolommen.Kleuren
                ' A new closure per color gives each click handler its own color value.
                item = New KleurItemClosure(item)
                item.Parent = keuze
                item.Kleur2 = kleur
                ' An empty color entry is drawn transparent with the "∅" mark, and its tooltip
                ' reads "Geen kleur".
                Dim vak As New Button() With {
                    .Width = 32,
                    .Height = 26,
                    .Margin = New Thickness(3),
                    .Padding = New Thickness(0),
                    .Background = If(item.Kleur2 = "", Brushes.Transparent, Thema.Borstel(item.Kleur2)),
                    .BorderThickness = New Thickness(1),
                    .BorderBrush = Thema.Borstel("#C4CCD6"),
                    .Content = If(item.Kleur2 = "", "∅", Nothing)
                }
                ToolTip.SetTip(vak, If(item.Kleur2 = "", "Geen kleur", item.Kleur2))
                AddHandler vak.Click, AddressOf item.OnKleurClick
                paneel.Children.Add(vak)
            Next
            knop.Flyout = keuze.Flyout
            Return knop
        End Function

    End Class

End Class
