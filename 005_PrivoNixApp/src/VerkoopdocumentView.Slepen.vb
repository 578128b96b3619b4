' Manages the order and totals of a sales document's lines, held in _lijnen and shown in the
' GridLijnen grid. New lines go above a chosen insertion line (_invoegVoor), and _laatsteNieuw
' records the newest row so NaToevoegen can scroll to it. A line can be reordered by dragging the
' handle column. A press records _sleepRij and _sleepStart, a move of at least six units starts
' DoDragDrop, and the LijnDropHandler wired in MaakSleepdoel receives the drop, using LijnOnder to
' find the target row. Herbereken rebuilds the totals panel and its warnings every time a row
' changes, but only once _lijstenGeladen is set.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Controls.Shapes
Imports Avalonia.Controls.Templates
Imports Avalonia.Data
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Styling
Imports Avalonia.VisualTree
Imports PrivoNix.Documenten

Partial Public Class VerkoopdocumentView
    Inherits UserControl

    Private ReadOnly _diensten As Diensten
    Private ReadOnly _bron As DocumentBron
    Private _bon As Verkoopdocument
    ''' <summary>
    ''' Gate for Herbereken: until this is True, recalculating totals is skipped entirely.
    ''' </summary>
    Private _lijstenGeladen As Boolean
    ''' <summary>
    ''' The collection order is the line order on screen, and it is the order passed to the totals
    ''' calculation.
    ''' </summary>
    Private ReadOnly _lijnen As ObjectModel.ObservableCollection(Of LijnRij)
    Private _magBewaren As Boolean
    ''' <summary>
    ''' Lower bound for the content height used by PasHoogteAan, before the compact-header
    ''' requirement is added.
    ''' </summary>
    Private _minimumHoogte As Double
    ' Een nieuwe lijn komt boven de lijn waar het invoegpunt op stond.
    Private _invoegVoor As LijnRij
    ''' <summary>
    ''' The row added most recently, used by NaToevoegen as the row to scroll into view.
    ''' </summary>
    Private _laatsteNieuw As LijnRij
    ' Slepen naar anders sorteren.
    Private _sleepRij As LijnRij
    ''' <summary>
    ''' Set when the handle is pressed and cleared once a drag starts or the button is released, so
    ''' Nothing during a move means no drag is pending.
    ''' </summary>
    Private _sleepStart As Point?
    ' Minimale hoogte die onder de compacte kop voor de lijnen overblijft.
    Private Const MinimumLijnen As Double = 380

    ''' <summary>
    ''' Every added row gets a handler so that any edit to it recalculates the totals first and then
    ''' marks the document changed.
    ''' </summary>
    Private Sub VoegRijToe(r As LijnRij)
        AddHandler r.Gewijzigd, Sub()
                                    Herbereken()
                                    Gewijzigd()
                                End Sub
        ' Boven de lijn waar het invoegpunt staat (onderaan als 't geen lijn
        ' meer is of als er geen invoegpunt is).
        Dim plaats = If(_invoegVoor Is Nothing, -1, _lijnen.IndexOf(_invoegVoor))
        ' Example: with five rows and the insertion point on index 2, the new row takes index 2
        ' and the marked row moves to 3. Successive additions therefore stack above it in the
        ' order they were added. IndexOf gives -1 when the marked row is no longer in the list, so
        ' the row is appended instead.
        If plaats >= 0 Then
            _lijnen.Insert(plaats, r)
        Else
            _lijnen.Add(r)
        End If
        ' Recorded after insertion so NaToevoegen scrolls to this row even when it was not
        ' appended at the bottom.
        _laatsteNieuw = r
    End Sub

    Private Sub ZetInvoegpunt(r As LijnRij)
        ' The field is set before the bar lookup, so insertion still works when the bar control is
        ' missing. Passing Nothing clears the point and hides the bar.
        _invoegVoor = r
        Dim balk = Me.FindControl(Of Border)("Invoegbalk")
        If balk Is Nothing Then Exit Sub
        balk.IsVisible = r IsNot Nothing
        If r Is Nothing Then Exit Sub
        ' Text lines show only their description; other lines prefix the article code and a space
        ' when the code is not empty.
        Dim tekst = If(r.IsTekstlijn, r.Omschrijving,
            If(r.Artikelcode <> "", r.Artikelcode & " ", "") & r.Omschrijving)
        ' The line number is one-based, and the label is cut to 60 characters plus an ellipsis.
        ' For example, a 75-character label shows its first 60 characters followed by the
        ' ellipsis.
        Me.FindControl(Of TextBlock)("TxtInvoeg").Text = VtF($"Nieuwe lijnen komen boven lijn {_lijnen.IndexOf(r) + 1}: {If(tekst.Length > 60, tekst.Substring(0, 60) & "…", tekst)}")
    End Sub

    ' Een gewone lijn naar een nieuwe plaats slepen.
    Private Sub Verschuif(r As LijnRij, naar As Integer)
        ' Nothing is moved without a loaded document and the right to change lines.
        If r Is Nothing OrElse _bon Is Nothing OrElse Not MagLijn(Aanmelding.Toegang.Wijzigen) Then Exit Sub
        Dim oud = _lijnen.IndexOf(r)
        ' The target is clamped into range. With 4 rows, naar 10 becomes 3 and naar -1 becomes 0.
        naar = Math.Max(0, Math.Min(_lijnen.Count - 1, naar))
        If oud < 0 OrElse oud = naar Then Exit Sub
        ' Remove then insert, so naar is the row's final index. For rows A,B,C,D, moving A to 2
        ' gives B,C,D and then B,C,A,D.
        _lijnen.RemoveAt(oud)
        _lijnen.Insert(naar, r)
        Dim grid = Me.FindControl(Of DataGrid)("GridLijnen")
        grid.SelectedItem = r
        grid.ScrollIntoView(r, Nothing)
        ' Refreshes the bar because the insertion line's number may have shifted with the move.
        If _invoegVoor IsNot Nothing Then ZetInvoegpunt(_invoegVoor)
        Gewijzigd()
    End Sub

    ' --------------------------------------------------------------------- 
    '  Slepen van een lijn.
    ' --------------------------------------------------------------------- 

    Private Function SleepKolom() As DataGridTemplateColumn
        ' A narrow read-only column whose cells are drag handles, one per row.
        Dim kol As New DataGridTemplateColumn
        kol.Header = ""
        kol.Width = New DataGridLength(30)
        kol.IsReadOnly = True
        ' Each cell's handlers capture that cell's row r, which is the row that becomes _sleepRij.
        kol.CellTemplate = New FuncDataTemplate(Of LijnRij)(Function(r, ns)
                                                                Dim handvat As New Border With {
                                                                    .Background = Brushes.Transparent,
                                                                    .Cursor = New Cursor(StandardCursorType.SizeNorthSouth),
                                                                    .Child = New TextBlock With {
                                                                        .Text = "⠿", .FontSize = 15,
                                                                        .Foreground = Thema.Borstel("#9AA3AE"),
                                                                        .HorizontalAlignment = HorizontalAlignment.Center,
                                                                        .VerticalAlignment = VerticalAlignment.Center}}
                                                                ToolTip.SetTip(handvat, "Slepen om de lijn te verplaatsen (of Alt+↑ en Alt+↓)")
                                                                AddHandler handvat.PointerPressed, Sub(o, pe)
                                                                                                       _sleepRij = r
                                                                                                       _sleepStart = pe.GetPosition(Me)
                                                                                                       ' Marking the press handled keeps it from routing on
                                                                                                       ' to the grid row beneath the handle.
                                                                                                       pe.Handled = True
                                                                                                   End Sub
                                                                AddHandler handvat.PointerMoved, Async Sub(o, pe)
                                                                                                     If _sleepStart Is Nothing Then Exit Sub
                                                                                                     ' If the button was released without a release event
                                                                                                     ' on the handle, the pending drag is dropped here.
                                                                                                     If pe.GetCurrentPoint(Me).Properties.IsLeftButtonPressed = False Then
                                                                                                         _sleepRij = Nothing
                                                                                                         _sleepStart = Nothing
                                                                                                         Exit Sub
                                                                                                     End If
                                                                                                     ' Pas slepen als men echt een slepende beweging doet.
                                                                                                     Dim p = pe.GetPosition(Me)
                                                                                                     Dim s = _sleepStart.GetValueOrDefault(p)
                                                                                                     ' The distance is summed over both axes. A move of 3
                                                                                                     ' down and 2 across (5) is ignored, while 4 and 3
                                                                                                     ' (7) starts the drag.
                                                                                                     If Math.Abs(p.Y - s.Y) + Math.Abs(p.X - s.X) < 6 Then Exit Sub
                                                                                                     ' Cleared before the drag so further move events
                                                                                                     ' during DoDragDrop leave at the first check.
                                                                                                     _sleepStart = Nothing
                                                                                                     Dim gegevens As New DataObject
                                                                                                     ' The payload carries only a marker in SleepFormaat,
                                                                                                     ' which the drop handler looks for; the dragged row
                                                                                                     ' itself is held in _sleepRij.
                                                                                                     gegevens.Set(SleepFormaat, "lijnindex")
                                                                                                     ' Awaits until the drag ends and yields the effect
                                                                                                     ' the drop target accepted.
                                                                                                     Dim gesleept = Await DragDrop.DoDragDrop(pe, gegevens, DragDropEffects.Move)
                                                                                                     ' Comparing the enum with Nothing tests for its zero
                                                                                                     ' value, None, which means no target took the drop.
                                                                                                     If gesleept = Nothing Then
                                                                                                         ' Het wegslepen mislukt: dan de aanklik herkennen.
                                                                                                         _sleepRij = Nothing
                                                                                                     End If
                                                                                                 End Sub
                                                                ' A plain click on the handle ends here and clears
                                                                ' both drag fields.
                                                                AddHandler handvat.PointerReleased, Sub()
                                                                                                        _sleepRij = Nothing
                                                                                                        _sleepStart = Nothing
                                                                                                    End Sub
                                                                Return handvat
                                                            End Function)
        Return kol
    End Function

    ' Maakt het raster tot een doel voor het slepen.
    Private Sub MaakSleepdoel(grid As DataGrid)
        DragDrop.SetAllowDrop(grid, True)
        ' One handler object serves both drag events and the keyboard, with LijnOnder supplying
        ' the row under the pointer.
        Dim slepen As New LijnDropHandler With {.Owner = Me, .DataGrid = grid, .LijnResolver = AddressOf LijnOnder}
        ' Direct and Bubble let the grid receive drag events raised on itself and on its cells.
        grid.AddHandler(DragDrop.DragOverEvent, AddressOf slepen.OnDragOverLijn, RoutingStrategies.Direct Or RoutingStrategies.Bubble)
        grid.AddHandler(DragDrop.DropEvent, AddressOf slepen.OnDropLijn, RoutingStrategies.Direct Or RoutingStrategies.Bubble)
        ' Alt+Pijl op/neer verplaatst de rij zonder de muis te gebruiken.
        grid.AddHandler(KeyDownEvent, AddressOf slepen.OnKeyDownMoveLijn, RoutingStrategies.Tunnel)
    End Sub

    ' De lijn onder de muis, en of de muis op haar onderste helft staat (dan komt de gesleepte lijn erna).
    Private Function LijnOnder(e As DragEventArgs) As (LijnRij, Boolean)
        ' The search includes the source visual itself and stops at the nearest enclosing grid
        ' row.
        Dim rij = TryCast(e.Source, Visual)?.FindAncestorOfType(Of DataGridRow)(True)
        If rij Is Nothing Then Return (Nothing, False)
        ' Example: with a row 30 high and the pointer at Y 20 within it, the flag is True, meaning
        ' the drop belongs after that row.
        Return (TryCast(rij.DataContext, LijnRij), e.GetPosition(rij).Y > rij.Bounds.Height / 2)
    End Function

    ' --------------------------------------------------------------------- 
    '  Lijnen toevoegen: na het kiezen van een artikel / het tikken van
    '  tekst: zet het aantal terug op 1 en leg de focus weer bij het
    '  artikelzoekvak, klaar voor de volgende.
    ' --------------------------------------------------------------------- 

    Private Sub NaToevoegen()
        ' Falls back to the last row when no new row has been recorded.
        Me.FindControl(Of DataGrid)("GridLijnen").ScrollIntoView(If(_laatsteNieuw, _lijnen.Last), Nothing)
        ' Houd het invoegpunt op dezelfde lijn staan.
        If _invoegVoor IsNot Nothing Then ZetInvoegpunt(_invoegVoor)
        Velden.Zet(Me, "TxtAantal", "1")
        Dim zoeker = Me.FindControl(Of ZoekVak)("ArtikelZoeker")
        zoeker.Leeg()
        zoeker.Focus2()
        ' Totals are recalculated before the document is flagged as changed, the same order the
        ' row handlers use.
        Herbereken()
        Gewijzigd()
    End Sub

    Private Function MagLijn(nodig As Aanmelding.Toegang) As Boolean
        ' Both conditions must hold: the document must be savable, and the user must have the
        ' requested detail right for this source's menu.
        Return _magBewaren AndAlso _diensten.MagDetail(_bron.MenuId, nodig)
    End Function

    Private Function BtwKolom() As DataGridTemplateColumn
        Dim kol As New DataGridTemplateColumn
        kol.Header = "Btw"
        kol.Width = New DataGridLength(92)
        kol.IsReadOnly = True
        kol.CellTemplate = New FuncDataTemplate(Of LijnRij)(AddressOf MaakBtwCelControl, False)
        Return kol
    End Function

    Private Sub MaakKolommen()
        BouwKolommen()
    End Sub

    ' --------------------------------------------------------------------- 
    '  Totalen van het document.
    ' --------------------------------------------------------------------- 

    Private Sub Herbereken()
        If Not _lijstenGeladen Then Exit Sub
        ' Totals come from each row's line model, the source's btw codes and the customer
        ' discount, which is 0 when there is no document.
        Dim totalen = Rekenen.Totalen(_lijnen.Select(Function(r) r.Lijn), _bron.BtwCodes, If(_bon?.KlantkortingPct, 0))
        Dim panelTotalen = Me.FindControl(Of StackPanel)("PanelTotalen")
        ' The panel is rebuilt from scratch on each call, so repeated recalculation never stacks
        ' duplicate entries.
        panelTotalen.Children.Clear()
        Dim kaartRegel As Func(Of String, String, Control) =
            Function(label, waarde) As Control
                ' Zonder compacte kop een nette twee-koloms tabel; anders een strakke
                ' rij van naam links en bedrag rechts.
                If Not _bron.CompacteKop Then Return Kaart.Regel(label, waarde)
                Dim rij As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8, .VerticalAlignment = VerticalAlignment.Center}
                rij.Children.Add(Kaart.CreateTextBlock(label, "Muted"))
                rij.Children.Add(New TextBlock With {.Text = waarde, .FontWeight = FontWeight.SemiBold, .VerticalAlignment = VerticalAlignment.Center})
                Return rij
            End Function
        ' Lijnen die onder de kostprijs verkocht worden: waarschuw ervoor.
        Dim onder = Margecontrole.OnderKostprijs(MargeRijen())
        If onder > 0 Then
            ' Met een klikbaar lintje: aantikken toont de marge per lijn.
            Dim onderLintje As New Button With {
                .Content = VtF($"⚠ {onder} lijn{VerkoopTaal.PluralSuffix(onder, "en")} onder kostprijs"),
                .Foreground = Thema.Borstel("#C62828"),
                .Padding = New Thickness(6, 2),
                .VerticalAlignment = VerticalAlignment.Center}
            onderLintje.Classes.Add("Ghost")
            ' When cost prices are hidden for this user, the warning only carries a tooltip and
            ' has no click action.
            If _diensten.KostprijzenVerborgen Then
                ToolTip.SetTip(onderLintje, Vt("Verkoopprijs lager dan de kostprijs: kijk de prijs na of vraag het na. ") &
                    Vt("Kostprijzen en marges zijn voor jou verborgen (instelling van je gebruiker in TALTENIX)."))
            Else
                ToolTip.SetTip(onderLintje, "Verkoopprijs lager dan de kostprijs. Klik voor de marge per lijn (ook via ⚙ › Marge en kostprijzen…). Enkel op het scherm, niet op het document.")
                AddHandler onderLintje.Click, Async Sub(s, e)
                                                  Await MargeAsync()
                                              End Sub
            End If
            panelTotalen.Children.Add(onderLintje)
        End If
        ' Verschillende btw-types is zelden de bedoeling: toon een waarschuwing.
        Dim typen = _lijnen.Where(Function(x) Not x.IsTekstlijn AndAlso x.Lijn.Aantal <> 0).
            GroupBy(Function(x) EffectiefBtwType(x)).ToList
        If typen.Count > 1 Then
            Dim btwLintje = Kaart.CreateTextBlock(VtF($"⚠ {typen.Count} btw-types: ") & String.Join(", ", typen.Select(Function(g) $"{BtwTypeNaam(g.Key)} ({g.Count})")), "Muted")
            btwLintje.Foreground = Thema.Borstel("#B7740A")
            btwLintje.TextWrapping = TextWrapping.Wrap
            ToolTip.SetTip(btwLintje, Vt("Lijnen met een ander btw-type dan de klant. Zie de kolom Btw-type (☰ › Kolommen kiezen): wat anders is, staat in het oranje."))
            panelTotalen.Children.Add(btwLintje)
        End If
        ' Panel order is the warnings first, then the amount excluding btw, then one row per btw
        ' rate. The amount including btw goes to its own text block.
        panelTotalen.Children.Add(kaartRegel("Totaal excl. btw", Fmt.Prijs(totalen.Excl)))
        For Each p In totalen.PerTarief
            ' The 0.## format shows up to two decimals and drops trailing zeros, so a rate of 21
            ' shows as 21.
            panelTotalen.Children.Add(kaartRegel(VtF($"Btw {p.Percentage:0.##} % op {Fmt.Prijs(p.Basis)}"), Fmt.Prijs(p.Btw)))
        Next
        Me.FindControl(Of TextBlock)("TxtIncl").Text = Fmt.Prijs(totalen.Incl)
        LegStapVast()
    End Sub

    ' Houdt de inhoud minstens zo hoog als het scherm, en hoog genoeg dat
    ' onder de compacte kop nog plaats is voor de lijnen.
    Private Sub PasHoogteAan()
        Dim doel = _minimumHoogte
        Dim kop = Me.FindControl(Of StackPanel)("KopCompact")
        If kop.IsVisible Then
            ' Example: with _minimumHoogte 600 and a visible header 250 high, the target is 250 +
            ' 8 + 380 = 638. If the scroll viewer is 700 high, the content gets 700.
            doel = Math.Max(doel, kop.Bounds.Height + 8 + MinimumLijnen)
        End If
        Me.FindControl(Of Grid)("Inhoud").Height = Math.Max(Me.FindControl(Of ScrollViewer)("InhoudScroll").Bounds.Height, doel)
    End Sub

    Private Shared Function Losmaken(c As Control) As Control
        ' Detaches the control only when its parent is a Panel, then returns it, so the call can
        ' feed straight into Plaats.
        TryCast(c.Parent, Panel)?.Children.Remove(c) : Return c
    End Function

    ''' <summary>
    ''' Sets the row, column and span before adding the control. The control must not still sit in
    ''' another panel, which is why it pairs with Losmaken.
    ''' </summary>
    Private Shared Sub Plaats(g As Grid, c As Control, rij As Integer, kolom As Integer, Optional breedte As Integer = 1)
        Grid.SetRow(c, rij) : Grid.SetColumn(c, kolom) : Grid.SetColumnSpan(c, breedte)
        g.Children.Add(c)
    End Sub
End Class
