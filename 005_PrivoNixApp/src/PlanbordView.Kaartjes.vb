' Builds the planning board's cards, their edge grips, drop targets and the side list. Kaartje
' turns a PlanbordItem into a coloured Border with two text lines, a tooltip and a context menu.
' Its click, menu and drag handlers all go to one KaartContext, and a draggable item can also get
' two grips from Greep. Each grip drives its own DragSession, which changes hours on the timeline
' and spans days elsewhere. MaakDoel makes a Border a drop target through a DoelContext, and
' CelOnder finds the tagged cell under a point. TekenZijlijst rebuilds the side list from
' projects, visits or unassigned work orders, depending on the _zijProjecten and _zijOnderhoud
' flags that ZijOnderhoudAsync sets.
Imports Avalonia
Imports Avalonia.Collections
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.VisualTree
Imports PrivoNix.Aanmelding
Imports PrivoNix.Uren

Partial Public Class PlanbordView
    Inherits UserControl

    ''' <summary>
    ''' Opened through the system shell by OpenTaltenixMobile, which is reached from the card
    ''' context menu.
    ''' </summary>
    Private Const PlanningUrl As String = "https://www.planner.example/Plannings/Planning.aspx"

    ' --- kaartje (werkbon / beurt / project / TaltenixMobile-afspraak) ---------------------------------
    Private Function Kaartje(i As PlanbordItem, opTijdlijn As Boolean) As Border
        ' A Beurt also counts as a werkbon, so visits share the werkbon bottom row, tooltip client
        ' line, mail item and grip rule. The colour choices test beurt before werkbon, which keeps
        ' visits apart there.
        Dim beurt = (i.Soort = "Beurt")
        Dim werkbon = (i.Soort = "Werkbon") OrElse beurt
        Dim cm = (i.Soort = "TaltenixMobile")
        ' Appointments from TaltenixMobile keep their own colour and fall back to purple only when
        ' Kleur is empty.
        Dim accent As String = If(cm, (If(i.Kleur <> "", i.Kleur, "#6B46C1")),
                                  If(beurt, (If(i.Toestand = "Vervallen", "#C53030", "#C05621")),
                                  If(Not werkbon, "#81C019",
                                     If(i.Toestand = "Afgewerkt", "#2F855A",
                                        If(i.Toestand = "Gefactureerd", "#9AA3AE", "#0A72C2")))))
        ' Chosen in the same order as the accent: external appointment, visit, non-werkbon, then
        ' Toestand. The swapped Gefactureerd/Afgewerkt tests give the same result because one
        ' Toestand can match only one of them.
        Dim achtergrond As String = If(cm, "#F3EFFC",
                                If(beurt, "#FDF0E6",
                                If(Not werkbon, "#F0F8E4",
                                   If(i.Toestand = "Gefactureerd", "#F3F4F6",
                                      If(i.Toestand = "Afgewerkt", "#EAF6EF", "#E8F2FA")))))
        Dim inhoud As New StackPanel With {.Spacing = 0}
        ' Van and Tot are read with .Value, so an item that is not HeleDag must carry both. For
        ' example, Van 08:00 and Tot 12:30 give "08:00–12:30", and a whole-day item gets an empty
        ' slot.
        Dim tijdvak As String = If(i.HeleDag, "", String.Format("{0:hh\:mm}–{1:hh\:mm}", i.Van.Value, i.Tot.Value))
        ' On the timeline the time slot opens the header and is left out of the bottom row.
        ' Elsewhere it goes to the bottom row instead. Visits show their date and contract key,
        ' and other items show only the key.
        Dim kop As String = (If(opTijdlijn AndAlso tijdvak <> "", tijdvak & "  ", "")) &
            (If(beurt, VtF($"Beurt {i.Beurt:dd/MM/yy} · {i.Sleutel}"), i.Sleutel))
        inhoud.Children.Add(New TextBlock With {.Text = kop, .FontSize = 11.5, .FontWeight = FontWeight.SemiBold, .TextTrimming = TextTrimming.CharacterEllipsis, .Foreground = Thema.Borstel("#1F2933")})
        ' Empty parts are dropped before joining, so no stray separators appear. For example, a
        ' project off the timeline with slot "08:00–12:00" and an empty Omschrijving shows just
        ' "08:00–12:00".
        Dim onderRij = String.Join(" · ", {If(opTijdlijn, "", tijdvak)}.Concat(If(werkbon, {i.Klant, i.Gemeente}, If(cm, {i.Klant, i.Status}, {i.Omschrijving}))).Where(Function(x) x <> ""))
        inhoud.Children.Add(New TextBlock With {.Text = onderRij, .FontSize = 11, .TextTrimming = TextTrimming.CharacterEllipsis, .Foreground = Thema.Borstel("#5B6570")})
        Dim kader As New Border With {.Child = inhoud, .Background = Thema.Borstel(achtergrond), .CornerRadius = New CornerRadius(6), .BorderBrush = Thema.Borstel(accent), .BorderThickness = New Thickness(3, 0, 0, 0), .Padding = New Thickness(7, 4, 6, 4)}
        ' The cursor follows MagSlepen, so the card already shows on hover whether it can be
        ' moved.
        kader.Cursor = New Cursor(If(MagSlepen(i), StandardCursorType.SizeAll, StandardCursorType.Hand))
        kader.ClipToBounds = True
        ' Each part becomes one tooltip line: kind and key with state and status, client,
        ' description, time, Ook, then a usage hint. Blank parts are removed by the final Where,
        ' so missing data leaves no empty lines.
        ToolTip.SetTip(kader, String.Join(Environment.NewLine, {
                      $"{SoortTekst(i.Soort)} {i.Sleutel}" &
                      (If(i.Toestand <> "", $" · {Vt(i.Toestand)}", "")) &
                      (If(i.Status <> "", $" · {i.Status}", "")),
                      If(werkbon, String.Join(", ", {i.Klant, i.Gemeente}.Where(Function(x) x <> "")), i.Klant),
                      i.Omschrijving,
                      If(i.HeleDag, Vt("Hele dag"), VtF($"{i.Van.Value:hh\:mm} – {i.Tot.Value:hh\:mm} ({i.Uren:0.#} u)")),
                      If(i.Ook <> "", Vt("Ook: ") & i.Ook, ""),
                      If(beurt, VtF($"Onderhoudsbeurt van {i.Beurt:dd/MM/yyyy}, contract {i.Sleutel}. Sleep naar een technieker en dag: de werkbon wordt gemaakt. Klik opent het contract."),
                         If(cm, Vt("Uit de planning van TaltenixMobile: ") & If(i.Afspraak IsNot Nothing AndAlso i.Afspraak.Bewerkbaar AndAlso MagAfspraak(Toegang.Zien), Vt("klik om te wijzigen"), If(i.ProjectId <> "", VtF($"klik voor project {i.ProjectId}"), Vt("klik om TaltenixMobile te openen"))),
                            Vt(If(MagSlepen(i), "Klik om te openen · sleep om te verplaatsen", "Klik om te openen"))))
                      }.Where(Function(x) Not String.IsNullOrWhiteSpace(x))))
        ' Marks the Border as a card, which sets it apart from cells whose Tag is an (Integer,
        ' Date) tuple, as tested in CelOnder.
        kader.Tag = "kaart"
        ' Every card handler below is a method of this one KaartContext, so menu, click and drag
        ' all see the same item, border and timeline flag.
        Dim kaartContext As New KaartContext With {.Item = i, .Kaart = kader, .OpTijdlijn = opTijdlijn, .View = Me}
        Dim menu As New ContextMenu()
        Dim openen As New MenuItem With {.Header = "Openen"}
        AddHandler openen.Click, AddressOf kaartContext.OnOpenClick
        menu.Items.Add(openen)
        If cm Then
            ' This is the same condition that picks "klik om te wijzigen" in the tooltip, so the
            ' hint and the menu item appear together.
            If i.Afspraak IsNot Nothing AndAlso i.Afspraak.Bewerkbaar AndAlso MagAfspraak(Toegang.Zien) Then
                Dim wijzigen As New MenuItem With {.Header = "Afspraak wijzigen…"}
                AddHandler wijzigen.Click, AddressOf kaartContext.OnEditAppointmentAsync
                menu.Items.Add(wijzigen)
            End If
            If i.ProjectId <> "" Then
                Dim proj As New MenuItem With {.Header = VtF($"Project {i.ProjectId} openen")}
                AddHandler proj.Click, AddressOf kaartContext.OnProjectClick
                menu.Items.Add(proj)
            End If
            Dim webplanner As New MenuItem With {.Header = "Planning in TaltenixMobile openen"}
            AddHandler webplanner.Click, Sub() OpenTaltenixMobile()
            menu.Items.Add(webplanner)
        End If
        ' Mailing is offered only for work orders and visits that already have a date.
        If werkbon AndAlso i.Datum IsNot Nothing Then
            Dim mail As New MenuItem With {.Header = "✉  Afspraak mailen…"}
            AddHandler mail.Click, AddressOf kaartContext.OnShowMailAsync
            menu.Items.Add(mail)
        End If
        kader.ContextMenu = menu
        ' Grips need an assigned MedewerkerId, a date and MagSlepen. They are always added on the
        ' timeline, but off it only for non-werkbon items and only when not in day mode.
        If i.MedewerkerId <> 0 AndAlso i.Datum IsNot Nothing AndAlso MagSlepen(i) Then
            If opTijdlijn OrElse (Not werkbon AndAlso Not _dagModus) Then
                Dim rand As New Grid()
                ' The content is detached before being added to the Grid, because an Avalonia
                ' control can have only one visual parent.
                kader.Child = Nothing
                rand.Children.Add(inhoud)
                rand.Children.Add(Greep(i, kader, True, opTijdlijn))   ' greep links, in de rand
                rand.Children.Add(Greep(i, kader, False, opTijdlijn))  ' greep rechts, in de rand
                kader.Child = rand
            End If
        End If
        ' These handlers cover the whole card, and the grips wire their own pointer events in
        ' Greep.
        AddHandler kader.PointerPressed, AddressOf kaartContext.OnPointerPressed
        AddHandler kader.PointerMoved, AddressOf kaartContext.OnDragStartAsync
        AddHandler kader.PointerReleased, AddressOf kaartContext.OnPointerReleased
        Return kader
    End Function

    ''' <summary>
    ''' Returns a 9-pixel transparent strip on the left or right edge, pushed outward by negative
    ''' margins. Its pointer events are handled by its own DragSession.
    ''' </summary>
    Private Function Greep(i As PlanbordItem, kader As Border, links As Boolean, opTijdlijn As Boolean) As Control
        Dim drukRand As New Border With {
            .Width = 9,
            .Background = Brushes.Transparent,
            .Cursor = New Cursor(StandardCursorType.SizeWestEast),
            .HorizontalAlignment = If(links, HorizontalAlignment.Left, HorizontalAlignment.Right),
            .Margin = If(links, New Thickness(-8, -4, 0, -4), New Thickness(0, -4, -7, -4))}
        ToolTip.SetTip(drukRand, If(opTijdlijn,
                                       If(links, "Sleep om het beginuur te wijzigen", "Sleep om het einduur te wijzigen"),
                                       If(links, "Sleep naar links om dagen ervoor in te plannen (terug = schrappen)", "Sleep naar rechts om meer dagen in te plannen (terug = schrappen)")))
        ' Missing times become zero and a missing date becomes the default Date. Kaartje only
        ' calls this when Datum is set.
        Dim beginTijd = If(i.Van, TimeSpan.Zero)
        Dim eindTijd = If(i.Tot, TimeSpan.Zero)
        Dim beginDatum = i.Datum.GetValueOrDefault()
        ' The same list is handed to the session, so the brushes it replaces while highlighting
        ' are recorded here and can be put back later.
        Dim bewaardeBorstels As New List(Of (Border, IBrush))
        ' On the timeline a grip changes the hours; off it, it extends the project over days.
        Dim sessie As New DragSession(Nothing) With {.SavedBrushes = bewaardeBorstels, .PressBorder = drukRand, .Bar = kader, .Item = i,
            .StartTime = beginTijd, .EndTime = eindTijd, .ItemDate = beginDatum, .TargetDate = beginDatum,
            .IsMoveAllowed = opTijdlijn, .IsStartEdge = links, .Owner = Me}
        ' ResetHighlights is bound to the session's own RestoreSavedBrushes, so a reset restores
        ' exactly the brushes recorded in bewaardeBorstels.
        Dim herstel As NoArgAction = AddressOf sessie.RestoreSavedBrushes
        sessie.ResetHighlights = herstel
        AddHandler drukRand.PointerPressed, AddressOf sessie.OnBorderPressed
        AddHandler drukRand.PointerMoved, AddressOf sessie.OnPointerMoved
        AddHandler drukRand.PointerReleased, AddressOf sessie.OnPointerReleased
        ' Handling capture loss lets the session finish even when a grip drag ends without a
        ' normal release.
        AddHandler drukRand.PointerCaptureLost, AddressOf sessie.OnPointerCaptureLost
        Return drukRand
    End Function

    ''' <summary>
    ''' Hit-tests p in this view's coordinates, then walks up the visual parents to the first Border
    ''' tagged with an (Integer, Date) tuple. Cards, tagged "kaart", are passed over on the way up.
    ''' It returns Nothing when no such cell encloses the point.
    ''' </summary>
    Private Function CelOnder(p As Point) As (Integer, Date)?
        Dim v = TryCast(Me.InputHitTest(p), Visual)
        Do While v IsNot Nothing
            Dim cel = TryCast(v, Border)
            If cel IsNot Nothing AndAlso TypeOf cel.Tag Is ValueTuple(Of Integer, Date) Then
                Dim t = DirectCast(cel.Tag, ValueTuple(Of Integer, Date))
                Return (t.Item1, t.Item2)
            End If
            v = v.GetVisualParent()
        Loop
        Return Nothing
    End Function

    Private Sub OpenTaltenixMobile()
        Try
            Process.Start(New ProcessStartInfo(PlanningUrl) With {.UseShellExecute = True})
        Catch ex As Exception
            ' A failed shell start is shown to the user through Melding with the error flag
            ' instead of being thrown.
            Melding(Vt("TaltenixMobile openen lukte niet: ") & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' waar turns a drop event into its target as (Integer, Date, TimeSpan?, Boolean). The
    ''' background is read here, before any drag starts, and passed as OriginalBrush.
    ''' </summary>
    Private Sub MaakDoel(vak As Border, waar As Func(Of DragEventArgs, (Integer, Date, TimeSpan?, Boolean)))
        DragDrop.SetAllowDrop(vak, True)
        Dim oorspronkelijk = vak.Background
        Dim doel As New DoelContext With {.Cell = vak, .OriginalBrush = oorspronkelijk, .ReadDrop = waar, .Owner = Me}
        ' Direct and Bubble routing with handledEventsToo False lets drag events that start over
        ' child controls, such as cards inside the cell, reach this cell.
        vak.AddHandler(DragDrop.DragOverEvent, New EventHandler(Of DragEventArgs)(AddressOf doel.OnDragOver), RoutingStrategies.Direct Or RoutingStrategies.Bubble, False)
        vak.AddHandler(DragDrop.DragLeaveEvent, New EventHandler(Of DragEventArgs)(AddressOf doel.OnDragLeave), RoutingStrategies.Direct Or RoutingStrategies.Bubble, False)
        vak.AddHandler(DragDrop.DropEvent, New EventHandler(Of DragEventArgs)(AddressOf doel.OnDrop), RoutingStrategies.Direct Or RoutingStrategies.Bubble, False)
    End Sub

    Private Sub TekenZijlijst()
        _zijlijst.Children.Clear()
        Dim filter = If(_zoekZij.Text, "").Trim()
        If _zijProjecten Then
            ' Projects are added as held in _projecten. The filter text only chooses which empty
            ' message appears.
            If _projecten.Count = 0 Then
                _zijlijst.Children.Add(Kaart.Leeg(If(filter = "", "Geen actieve projecten.", "Niets gevonden."), "project")) : Return
            End If
            For Each i In _projecten
                _zijlijst.Children.Add(Kaartje(i, False))
            Next
        ElseIf _zijOnderhoud Then
            ' Visits match case-insensitively on contract key, client or municipality, and an
            ' empty filter keeps them all.
            Dim beurten = _beurten.Where(Function(b) filter = "" OrElse b.Sleutel.Contains(filter, StringComparison.OrdinalIgnoreCase) OrElse
                     b.Klant.Contains(filter, StringComparison.OrdinalIgnoreCase) OrElse b.Gemeente.Contains(filter, StringComparison.OrdinalIgnoreCase)).ToList()
            If beurten.Count = 0 Then
                _zijlijst.Children.Add(Kaart.Leeg(If(filter = "", "Geen open onderhoudsbeurten tot over een maand.", "Niets gevonden."), "werkbon")) : Return
            End If
            ' At most 60 cards are drawn. For example, 75 matches give 60 cards plus a muted note
            ' "en nog 15".
            For Each b In beurten.Take(60)
                _zijlijst.Children.Add(Kaartje(b, False))
            Next
            If beurten.Count > 60 Then
                _zijlijst.Children.Add(Kaart.CreateTextBlock(VtF($"en nog {beurten.Count - 60}: zoek om te verfijnen, of maak ze in reeks bij Onderhoudscontracten › Beurten"), {"Muted"}))
                Return
            End If
        Else
            ' Unassigned work orders also match on Omschrijving, unlike visits.
            Dim inlijst = _inTePlannen.Where(Function(i) filter = "" OrElse i.Sleutel.Contains(filter, StringComparison.OrdinalIgnoreCase) OrElse
                     i.Klant.Contains(filter, StringComparison.OrdinalIgnoreCase) OrElse i.Gemeente.Contains(filter, StringComparison.OrdinalIgnoreCase) OrElse
                     i.Omschrijving.Contains(filter, StringComparison.OrdinalIgnoreCase)).ToList()
            If inlijst.Count = 0 Then
                _zijlijst.Children.Add(Kaart.Leeg(If(filter = "", "Alles heeft een technieker.", "Niets gevonden."), "werkbon")) : Return
            End If
            For Each i In inlijst.Take(60)
                Dim kader = Kaartje(i, False)
                ' Adds the werkbon date as an extra line under the tooltip that Kaartje built, but
                ' only in this list.
                If i.Datum IsNot Nothing Then ToolTip.SetTip(kader, $"{ToolTip.GetTip(kader)}{Environment.NewLine}" & VtF($"Datum op de werkbon: {i.Datum.Value:dd/MM/yyyy}"))
                _zijlijst.Children.Add(kader)
            Next
            If inlijst.Count > 60 Then _zijlijst.Children.Add(Kaart.CreateTextBlock(VtF($"en nog {inlijst.Count - 60}: zoek om te verfijnen"), {"Muted"}))
        End If
    End Sub

    ''' <summary>
    ''' Switches the side list to maintenance visits. Clearing _zijProjecten keeps the two flags
    ''' exclusive, so TekenZijlijst takes the visit branch. The Actief class marks only the visit
    ''' button, and the hint and watermark change before LaadBeurtenAsync runs.
    ''' </summary>
    Private Async Function ZijOnderhoudAsync() As Task
        _zijOnderhoud = True
        _zijProjecten = False
        _knopZijWerkbon.Classes.Set("Actief", False)
        _knopZijProject.Classes.Set("Actief", False)
        _knopZijOnderhoud.Classes.Set("Actief", True)
        _zijUitleg.Text = "Open onderhoudsbeurten (vervallen en de komende maand). Sleep er een naar een technieker en dag (of uur): de werkbon wordt gemaakt."
        _zoekZij.Watermark = "klant, gemeente, contract…"
        Await LaadBeurtenAsync()
    End Function

End Class
