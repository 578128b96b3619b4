' Rearranges a sales-document editor into a compact layout. It hides the large header cards and
' moves existing named controls into a header strip grid and a set of panel tabs, then lets the
' data source refresh the tab titles. Around that, it marks the form as changed, copies the form
' values back into the document being edited, and shows a selection bar when several rows of the
' lines grid are checked. BouwCompacteKop creates _tabs, which Gewijzigd reaches only through a
' null-conditional call. A small parser reads percentages and tells empty input apart from
' unreadable input.
Imports System.Collections.ObjectModel
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Aanmelding
Imports PrivoNix.Documenten
Imports PrivoNix.Relaties

Partial Public Class VerkoopdocumentView
    Inherits UserControl
    Implements IHerkenbaar

    ''' <summary>
    ''' Builds the compact header in a fixed order. _tabs must exist before panels are added with
    ''' Voeg and before _bron.TitelsBijwerken points at it, and Toon runs only after every tab is
    ''' registered. Controls are taken out of their XAML places, so a second call would find them
    ''' already moved.
    ''' </summary>
    Private Sub BouwCompacteKop()

        ' --- Grote kaarten weg, compacte rij aan ---
        Me.FindControl(Of Grid)("KopKaarten").IsVisible = False
        Me.FindControl(Of StackPanel)("KopCompact").IsVisible = True

        ' Row 1 of the Inhoud grid becomes a fixed 8-pixel gap now that the header cards are
        ' hidden.
        Me.FindControl(Of Grid)("Inhoud").RowDefinitions(1).Height = New GridLength(8)

        ' --- Tabstrip in het paneelvak ---
        _tabs = New Paneeltabs(_bron.Naam,
            Me.FindControl(Of StackPanel)("Paneeltabs"),
            Me.FindControl(Of Border)("PaneelVak"),
            Me.FindControl(Of Panel)("Panelen"))

        ' --- Bij een andere grootte de hoogte aanpassen ---
        AddHandler Me.FindControl(Of StackPanel)("KopCompact").SizeChanged, Sub(s, e) PasHoogteAan()

        ' --- Klant, datum, status en referentie op de kopstrook ---
        Dim kop = Me.FindControl(Of Grid)("KopStrook")
        ' Controls already in the XAML are passed through Losmaken, and its result is what gets
        ' added to the new containers.
        Dim klant = New StackPanel With {.Spacing = 4, .VerticalAlignment = VerticalAlignment.Center}
        klant.Children.Add(Losmaken(Me.FindControl(Of Control)("KlantZoeker")))
        klant.Children.Add(Losmaken(Me.FindControl(Of Control)("KlantGekozen")))
        Dim klantAdres = Me.FindControl(Of TextBlock)("TxtKlantAdres")
        klantAdres.TextWrapping = TextWrapping.NoWrap
        klantAdres.TextTrimming = TextTrimming.CharacterEllipsis
        ' Whenever the address text changes, its tooltip gets the trimmed new text, so the whole
        ' address stays readable after the ellipsis cuts it. Changes to other properties are
        ' ignored.
        AddHandler klantAdres.PropertyChanged,
            Sub(s, e)
                If e.Property IsNot TextBlock.TextProperty Then Return
                ToolTip.SetTip(klantAdres, CType(e.NewValue, String)?.Trim())
            End Sub
        ' The scope holds the address text block, and later the extra text boxes, so the title of
        ' the teksten tab can be built from them.
        Dim kopScope As New CompactHeaderScope(Nothing) With {.Owner = Me, .TextBlock = klantAdres}

        Plaats(kop, klant, 0, 0, 1)

        ' For date and status, the parent container of the named control is moved rather than the
        ' control itself, so whatever shares that parent moves with it.
        Plaats(kop, Losmaken(CType(Me.FindControl(Of Control)("DatDatum").Parent, Control)), 0, 2, 1)
        Plaats(kop, Losmaken(CType(Me.FindControl(Of Control)("CmbStatus").Parent, Control)), 0, 4, 1)

        Dim referentie As New StackPanel With {.Spacing = 6}
        referentie.Children.Add(Losmaken(Me.FindControl(Of Control)("LblReferentie")))
        referentie.Children.Add(Losmaken(Me.FindControl(Of Control)("TxtReferentie")))
        Plaats(kop, referentie, 0, 6, 1)

        ' Each source-specific field adds a 12-pixel spacer column plus a star column and lands in
        ' the last one. Two fields, for example, add four columns and fill the two star columns.
        For Each veld In _bron.KopVelden()
            kop.ColumnDefinitions.Add(New ColumnDefinition(12, GridUnitType.Pixel))
            kop.ColumnDefinitions.Add(New ColumnDefinition(1, GridUnitType.Star))
            Plaats(kop, Losmaken(veld), 0, kop.ColumnDefinitions.Count - 1, 1)
        Next

        ' --- Tweede rij: vinkjes en actieknoppen ---
        Dim tweedeRij = New DockPanel With {.Margin = New Thickness(0, 8, 0, 0)}
        ' KopVinkjes may return Nothing. When present, it is docked right, so the action bar added
        ' later as the DockPanel's last child fills the remaining width.
        Dim vinkjes = _bron.KopVinkjes()
        If vinkjes IsNot Nothing Then
            Losmaken(vinkjes)
            vinkjes.VerticalAlignment = VerticalAlignment.Center
            vinkjes.Margin = New Thickness(12, 0, 0, 0)
            DockPanel.SetDock(vinkjes, Dock.Right)
            tweedeRij.Children.Add(vinkjes)
        End If

        Dim actiebalk = New WrapPanel With {.VerticalAlignment = VerticalAlignment.Center}
        ' Both buttons swap the Secondary class for FilterLabel. The cast assumes each named
        ' control is a Button.
        For Each naam In {"BtnProject", "BtnPrijzen"}
            Dim b = CType(Losmaken(Me.FindControl(Of Control)(naam)), Button)
            b.Margin = New Thickness(0, 0, 8, 0)
            b.Classes.Remove("Secondary")
            b.Classes.Add("FilterLabel")
            actiebalk.Children.Add(b)
        Next
        actiebalk.Children.Add(MaakTaalknop())

        tweedeRij.Children.Add(actiebalk)

        ' The span is the column count at this moment, so the second row covers the fixed columns
        ' and every field column added above.
        Plaats(kop, tweedeRij, 1, 0, kop.ColumnDefinitions.Count)

        _minimumHoogte = 560

        ' An optional extra control is appended to Toevoegbalk in two new columns: a 12-pixel gap
        ' and an auto-sized column that holds it.
        Dim toevoeg = _bron.ToevoegbalkExtra()
        If toevoeg IsNot Nothing Then
            Dim toevoegbalk = Me.FindControl(Of Grid)("Toevoegbalk")
            toevoegbalk.ColumnDefinitions.Add(New ColumnDefinition(12, GridUnitType.Pixel))
            toevoegbalk.ColumnDefinitions.Add(New ColumnDefinition(GridLength.Auto))
            Losmaken(toevoeg)
            toevoeg.VerticalAlignment = VerticalAlignment.Center
            toevoeg.Margin = New Thickness(0)
            Plaats(toevoegbalk, toevoeg, 0, toevoegbalk.ColumnDefinitions.Count - 1, 1)
        End If

        ' --- De titels van de tabbladen bijwerken ---
        _bron.TitelsBijwerken = AddressOf _tabs.WerkTitelsBij

        ' --- Opmerkingen op een tabblad ---
        Dim teksten As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,16,*")}
        Dim opm1 As New StackPanel With {.Spacing = 6}
        opm1.Children.Add(Losmaken(Me.FindControl(Of Control)("LblOpmerking1")))
        opm1.Children.Add(Losmaken(Me.FindControl(Of Control)("TxtOpmerking1")))
        teksten.Children.Add(opm1)

        Dim txtOpm = Me.FindControl(Of TextBox)("TxtOpmerking2")
        ' When the second remark has a label, it gets its own column 2 after the 16-pixel gap. A
        ' positive Opmerking1Hoogte then makes that box multi-line at that height. Without a
        ' label, the second label is removed and the second box stacks under the first in column
        ' 0.
        If _bron.Opmerking2Label <> "" Then
            Dim opm2 As New StackPanel With {.Spacing = 6}
            opm2.Children.Add(Losmaken(Me.FindControl(Of Control)("LblOpmerking2")))
            opm2.Children.Add(Losmaken(txtOpm))
            If _bron.Opmerking1Hoogte > 0 Then
                txtOpm.AcceptsReturn = True
                txtOpm.TextWrapping = TextWrapping.Wrap
                txtOpm.Height = _bron.Opmerking1Hoogte
                txtOpm.VerticalContentAlignment = VerticalAlignment.Top
            End If
            Grid.SetColumn(opm2, 2)
            teksten.Children.Add(opm2)
        Else
            Losmaken(Me.FindControl(Of Control)("LblOpmerking2"))
            opm1.Children.Add(Losmaken(txtOpm))
        End If

        ' Extra tekstvelden, naast elkaar
        Dim extraVelden = _bron.ExtraTekstvelden()
        ' The extra text boxes go to the scope for the tab title. Each then adds a 16-pixel gap
        ' and a star column to the right of the remark columns.
        kopScope.NamedTextBoxes = extraVelden
        For Each t As (String, TextBox) In extraVelden
            teksten.ColumnDefinitions.Add(New ColumnDefinition(16, GridUnitType.Pixel))
            teksten.ColumnDefinitions.Add(New ColumnDefinition(1, GridUnitType.Star))
            Dim tekstveld As New StackPanel With {.Spacing = 6}
            tekstveld.Children.Add(Kaart.CreateTextBlock(t.Item1, New String() {"FieldLabel"}))
            tekstveld.Children.Add(Losmaken(t.Item2))
            Grid.SetColumn(tekstveld, teksten.ColumnDefinitions.Count - 1)
            teksten.Children.Add(tekstveld)
        Next

        ' The title is given as a function, so it is recomputed on every title refresh instead of
        ' being fixed at build time.
        _tabs.Voeg("teksten", teksten, Function() kopScope.BuildTekstenHeader(), Nothing)

        ' --- Extra: als tabblad, anders weg ---
        If _bron.ExtraAlsTabblad Then
            _tabs.Voeg("extra", Losmaken(Me.FindControl(Of Control)("Extra")),
                Function()
                    ' The summary part, with its separator, is appended only when
                    ' ExtraSamenvatting is not empty.
                    Dim s = _bron.ExtraSamenvatting()
                    Return Vt(_bron.ExtraTitel) & If(s <> "", "  ·  " & s, "")
                End Function, Nothing)
        Else
            Losmaken(Me.FindControl(Of Control)("Extra"))
        End If

        ' --- Werf & contact in twee kolommen ---
        Dim adresPaneel = Me.FindControl(Of StackPanel)("PanelAdres")
        ' The children are copied to a list before Clear so they can be placed into the new grid.
        ' This needs at least three children: the first two stack in the left column and the third
        ' goes in the right column.
        Dim kinderen = adresPaneel.Children.ToList()
        adresPaneel.Children.Clear()

        Dim werfEnContact As New Grid With {.ColumnDefinitions = New ColumnDefinitions("5*,16,6*")}
        Dim namen As New StackPanel With {.Spacing = 6}
        namen.Children.Add(kinderen(0))
        namen.Children.Add(kinderen(1))
        werfEnContact.Children.Add(namen)
        Grid.SetColumn(kinderen(2), 2)
        werfEnContact.Children.Add(kinderen(2))

        adresPaneel.Children.Add(werfEnContact)
        _tabs.Voeg("werf", Losmaken(adresPaneel), Function()
                                                      ' The plain title is used when there is no address,
                                                      ' the sequence number is 0, or the text is blank.
                                                      ' Longer texts are capped: over 45 characters keeps
                                                      ' 44 plus an ellipsis, so a 60-character address
                                                      ' shows 45 characters.
                                                      Dim a = TryCast(Me.FindControl(Of ComboBox)("CmbAdres").SelectedItem, Afleveradres)
                                                      If a Is Nothing OrElse a.Volgnr = 0 OrElse a.Tekst.Trim() = "" Then Return "Werf & contact"
                                                      Dim s = a.Tekst.Trim() : If s.Length > 45 Then s = s.Substring(0, 44) & "…"
                                                      Return Vt("Werf & contact  ·  ") & s
                                                  End Function, Nothing)

        ' Each source-specific panel becomes a tab with its own key, title function and open
        ' action.
        For Each p In _bron.ExtraPanelen()
            _tabs.Voeg(p.Sleutel, Losmaken(p.Inhoud), p.Titel, p.BijOpenen)
        Next

        Dim totalen = Me.FindControl(Of StackPanel)("PanelTotalen")
        ' The totals and their parent both turn horizontal with 28 spacing, and the parent's
        ' second child is hidden.
        With totalen
            .Orientation = Orientation.Horizontal
            .Spacing = 28
        End With
        Dim totalenOuder = CType(totalen.Parent, StackPanel)
        With totalenOuder
            .Orientation = Orientation.Horizontal
            .Spacing = 28
            .Children(1).IsVisible = False
        End With
        Me.FindControl(Of TextBlock)("TxtIncl").Margin = New Thickness(10, 0, 0, 0)

        Dim totalenRij = CType(totalenOuder.Parent, Grid)
        ' The totals row's second column becomes auto-sized so it fits the now horizontal totals.
        totalenRij.ColumnDefinitions(1).Width = GridLength.Auto
        totalenRij.Margin = New Thickness(0, 8, 0, 0)

        ' --- De uitleg ook in een tooltip ---
        Dim uitleg = Me.FindControl(Of TextBlock)("TxtUitleg")
        With uitleg
            .TextWrapping = TextWrapping.NoWrap
            .TextTrimming = TextTrimming.CharacterEllipsis
            .VerticalAlignment = VerticalAlignment.Center
        End With
        ' The explanation stays on one trimmed line, and its full text goes into a wrapping
        ' tooltip at most 420 wide.
        Dim tip As New TextBlock With {.Text = _bron.Uitleg, .TextWrapping = TextWrapping.Wrap, .MaxWidth = 420}
        ToolTip.SetTip(uitleg, tip)

        _tabs.Toon()

    End Sub

    Private Sub Gewijzigd()

        ' Nothing happens while the form is being filled or when there is no document, so loading
        ' values does not count as an edit.
        If _vullen OrElse _bon Is Nothing Then Return
        _gewijzigd = True

        Me.FindControl(Of TextBlock)("TxtNietBewaard").IsVisible = True
        ' Tab titles show field values, so they are refreshed after every edit.
        _tabs?.WerkTitelsBij()

        ' Vanuit de planning en nog zonder nummer: begeleiding tonen
        If VanuitPlanning <> "" AndAlso _bon.Nummer = "" Then ToonBegeleiding()

        ' LegStapVast runs last, after the flag, indicator, titles and guidance are updated.
        LegStapVast()

    End Sub

    ''' <summary>
    ''' Writes the form values into the same _bon object that is returned. A missing date becomes
    ''' today, a missing address or status becomes 0, and the lines are rebuilt from _lijnen in
    ''' their current order.
    ''' </summary>
    Private Function Ingevuld() As Verkoopdocument

        Dim bon As Verkoopdocument = _bon

        bon.Datum =
            If(Me.FindControl(Of CalendarDatePicker)("DatDatum").SelectedDate, DateTime.Today)

        Dim adres = TryCast(Me.FindControl(Of ComboBox)("CmbAdres").SelectedItem, Afleveradres)
        bon.LeveringsadresVolgnr = If(adres Is Nothing, 0, adres.Volgnr)

        ' Concatenating with "" turns a missing contact selection into an empty string.
        bon.Contactpersoon = TryCast(Me.FindControl(Of ComboBox)("CmbContact").SelectedItem, String) & ""
        bon.Email = Velden.Lees(Me, "TxtEmail")
        bon.ReferentieKlant = Velden.Lees(Me, "TxtReferentie")
        bon.Opmerking1 = Velden.Lees(Me, "TxtOpmerking1")
        bon.Opmerking2 = Velden.Lees(Me, "TxtOpmerking2")

        Dim status = TryCast(Me.FindControl(Of ComboBox)("CmbStatus").SelectedItem, Keuze)
        bon.Status = If(status Is Nothing, 0, status.Waarde)

        ' The source reads its own extra fields into the document before the lines are set.
        _bron.LeesExtra(bon)

        bon.Lijnen = _lijnen.Select(Function(r) r.Lijn).ToList()

        Return bon

    End Function

    Private Function ZonderKlant() As Boolean

        ' True only while the customer search box is visible and the document is absent or still
        ' has no number.
        Return Me.FindControl(Of ZoekVak)("KlantZoeker").IsVisible AndAlso
            (_bon Is Nothing OrElse _bon.Nummer = "")

    End Function

    ' De lijnen die de gebruiker afvinkte
    Private Function GekozenLijnen() As List(Of DocumentLijn)

        ' Only checked rows whose line has a positive Volgnr and is not posted count, so new and
        ' posted lines are left out.
        Return Me.FindControl(Of DataGrid)("GridLijnen").SelectedItems _
            .OfType(Of LijnRij)().Select(Function(r) r.Lijn) _
            .Where(Function(l) l.Volgnr > 0 AndAlso Not l.IsDoorgeboekt).ToList()

    End Function

    Private Function KeuzeMogelijk() As Boolean
        ' Enkel de lijnen afzonderen heeft pas zin op een document dat nog open staat
        Return _bron IsNot Nothing AndAlso _bon IsNot Nothing AndAlso _bon.Nummer <> "" AndAlso
               _bron.SelectieTekst <> "" AndAlso _bron.ActieZichtbaar(_bon)
    End Function

    Private Sub ToonKeuze()

        Dim balk = Me.FindControl(Of Border)("Keuzebalk")
        Dim gekozen = GekozenLijnen()
        Dim aangevinkt = Me.FindControl(Of DataGrid)("GridLijnen").SelectedItems _
            .OfType(Of LijnRij)().Count()
        Dim open = _lijnen.Where(Function(r) r.Lijn.Volgnr > 0 AndAlso Not r.Lijn.IsDoorgeboekt).Count()
        ' A partial choice needs at least two eligible lines and fewer than all open ones. With 5
        ' open lines, checking 2 to 4 qualifies, but checking 1 or all 5 does not.
        Dim deelkeuze = KeuzeMogelijk() AndAlso gekozen.Count >= 2 AndAlso gekozen.Count < open
        ' Editing the selection needs write access and at least two checked rows of any kind,
        ' including new or posted lines.
        Dim aanpasbaar = _bon IsNot Nothing AndAlso MagLijn(Toegang.Schrijven) AndAlso aangevinkt >= 2

        balk.IsVisible = deelkeuze OrElse aanpasbaar

        ' While hidden, the bar's button and text are left as they were.
        If Not balk.IsVisible Then Return

        Me.FindControl(Of Button)("BtnSelectieAanpassen").IsVisible = aanpasbaar
        Me.FindControl(Of TextBlock)("TxtKeuze").Text =
            If(deelkeuze, VtF($"{gekozen.Count} van de {open} open lijnen gekozen"),
                           VtF($"{aangevinkt} lijnen gekozen"))

        Dim knop = Me.FindControl(Of Button)("BtnKeuzeActie")
        knop.IsVisible = deelkeuze
        If Not deelkeuze Then Return

        ' The button shows the selection text followed by the count, for example "(3)".
        knop.Content = $"{Vt(_bron.SelectieTekst)} ({gekozen.Count})"
        ToolTip.SetTip(knop, VtF($"Enkel deze lijnen; de rest blijft staan en kan later. {VertaalFuncties.Vt(_bron.ActieTekst)} (bovenaan) neemt alles in één keer."))

    End Sub

    ''' <summary>Leest een percentage. Leeg is geen waarde en geen fout; onleesbaar is een fout.</summary>
    Private Shared Function LeesProcent(tekst As String) As ValueTuple(Of Double?, Boolean)

        ' Nothing is treated as empty, and every percent sign is removed before trimming, so "
        ' 12,5 % " becomes "12,5".
        Dim schoon = If(tekst, "").Replace("%", "").Trim()

        Dim waarde As Double

        If schoon = "" Then Return (Nothing, False)

        ' The second item is True only for unreadable text, and then no value is returned.
        If Not LijnRij.LeesGetal(schoon, waarde) Then Return (Nothing, True)

        Return (waarde, False)

    End Function

End Class
