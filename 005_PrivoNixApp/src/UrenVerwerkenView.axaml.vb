Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Aanmelding
Imports PrivoNix.Uren
Imports System.Globalization
Imports System.Threading

''' <summary>
''' Het overzicht 'alle uren verwerken': per week, per medewerker en per dag een ruit
''' in één oogopslag (groen = klaar om te boeken, oranje = nakijken, grijs = staat al
''' in TALTENIX, blauw = afwezig/feestdag, rood = werkdag zonder uren). Een klik op de dag
''' opent het overzicht en laat eventueel aanpassen; 'Alle groene boeken' boekt de
''' propere dagen in één keer. Wat al in TALTENIX staat (Bestaand) wordt NOOIT gewist of
''' overschreven, tenzij via de uitdrukkelijke vervangstap.
''' </summary>
Public Class UrenVerwerkenView
    Inherits UserControl

    ''' <summary>
    ''' Services handle used for navigation, data loading, booking and the permission check.
    ''' </summary>
    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Control handed back by NeemTerug when the view is built; when present, the back button
    ''' returns to it, otherwise to a new UrenView for the week shown at that moment.
    ''' </summary>
    Private ReadOnly _terugNaar As Control
    ''' <summary>
    ''' Normalised by UrenRegels.Maandag in the constructor and afterwards only moved by whole weeks
    ''' in NaarAsync, so the weekday never changes.
    ''' </summary>
    Private _maandag As Date

    ''' <summary>
    ''' Result of the last successful LaadAsync; Toon, BoekGroenAsync and DagAsync all read from it,
    ''' and a failed load leaves the previous value in place.
    ''' </summary>
    Private _week As Weekverwerking
    ''' <summary>
    ''' Clock events fetched for the week shown; stays empty until OphalenAsync runs and is cleared
    ''' on every week change, so WeekAsync never mixes in another week's events.
    ''' </summary>
    Private _tikkingen As New List(Of Tikking)
    ''' <summary>
    ''' Starts as an empty instance so the wage-code combo boxes always have a source; the
    ''' constructor's posted callback replaces it once with the loaded choices.
    ''' </summary>
    Private _keuzes As New UrenKeuzes

    Private ReadOnly _weekTekst As TextBlock = Kaart.CreateTextBlock("", "SectionTitle")
    ''' <summary>
    ''' Status line. Toon overwrites it with the colour recap, so callers that want to add their own
    ''' message run LaadAsync first and then prefix their text to what Toon wrote.
    ''' </summary>
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    ''' <summary>
    ''' Filled by Toon with a one-line summary of the active processing rules.
    ''' </summary>
    Private ReadOnly _regelsTekst As TextBlock = Kaart.CreateTextBlock("", "Muted")
    ''' <summary>
    ''' Hidden until Toon finds that no default project is set for clock events at the company.
    ''' </summary>
    Private ReadOnly _banner As New Border With {.IsVisible = False, .Padding = New Thickness(12, 8),
        .CornerRadius = New CornerRadius(6), .Margin = New Thickness(0, 0, 0, 10),
        .Background = Thema.Borstel("#FBE9C8")}
    ''' <summary>
    ''' Grid rebuilt from scratch on every Toon call: row 0 holds the day headers and each later row
    ''' holds one employee.
    ''' </summary>
    Private ReadOnly _raster As New Grid
    ''' <summary>
    ''' Visibility is set once from the permission; Toon only changes its label and IsEnabled.
    ''' </summary>
    Private ReadOnly _boekGroen As New Button With {.Content = "Alle groene boeken"}
    Private ReadOnly _ophalen As New Button With {.Content = "Tikkingen ophalen"}
    ''' <summary>
    ''' Edit permission captured once at construction; without it the bulk button stays hidden and
    ''' the day dialog offers only a close button.
    ''' </summary>
    Private ReadOnly _mag As Boolean

    ''' <summary>
    ''' Maps each day colour to a background colour, a text colour and a legend label; the entry
    ''' with an empty label is left out of the legend.
    ''' </summary>
    Public Shared ReadOnly Kleuren As New Dictionary(Of DagKleur, (fond As String, tekst As String, uitleg As String)) From {
        {DagKleur.VoorstelKlaar, ("#D9F2D0", "#2F6B12", "voorstel klaar")},
        {DagKleur.NakijkenNodig, ("#FBE2B4", "#8A5300", "nakijken")},
        {DagKleur.StaatInTaltenix, ("#E6E9EE", "#4B5563", "staat in TALTENIX")},
        {DagKleur.Afwezig, ("#DCE9FB", "#1E4F99", "afwezig / feestdag")},
        {DagKleur.WerkdagZonderUren, ("#FCE3E3", "#9B2C2C", "werkdag zonder uren")},
        {DagKleur.OngekendeDag, ("#FFFFFF", "#9CA3AF", "")}}

    ''' <summary>
    ''' Builds the whole layout synchronously and then posts the data loading to the UI thread, so
    ''' the view appears before any data is in. With no week given, it starts from the Monday that
    ''' UrenRegels.Maandag derives from the date one week before today.
    ''' </summary>
    Public Sub New(diensten As Diensten, Optional maandag As Date? = Nothing)
        _diensten = diensten
        ' NeemTerug is called only here; its result decides both the label and the target of the
        ' back button.
        _terugNaar = diensten.NeemTerug()
        _maandag = UrenRegels.Maandag(If(maandag, Date.Today.AddDays(-7)))
        ' Read once; changing rights later has no effect on an open view.
        _mag = _diensten.Mag(46, Toegang.Wijzigen)

        _melding.TextWrapping = TextWrapping.Wrap

        Dim terug As New Button With {.Content = If(_terugNaar IsNot Nothing, "← Terug", "← Uren"),
            .VerticalAlignment = VerticalAlignment.Top, .Margin = New Thickness(0, 0, 12, 0)}
        terug.Classes.Add("Terug")
        ' The lambda reads the _maandag field when clicked, so the fallback UrenView opens on the
        ' week currently shown rather than the starting week.
        AddHandler terug.Click, Sub(s, e) _diensten.Ga(If(_terugNaar, New UrenView(_diensten, _maandag)))

        Dim titels As New StackPanel With {.Spacing = 4}
        titels.Children.Add(Kaart.CreateTextBlock("Uren verwerken", "PageTitle"))
        Dim ondertitel = Kaart.CreateTextBlock("Per week alle medewerkers: het ERP stelt per dag de uren " &
                                 "voor uit de tikkingen. Klik op een dag om na te kijken of aan " &
                                 "te passen; 'Alle groene boeken' boekt de propere dagen in één " &
                                 "keer. Wat al in TALTENIX staat, wordt nooit dubbel geboekt.",
                                 "PageSubtitle")
        ondertitel.TextWrapping = TextWrapping.Wrap
        titels.Children.Add(ondertitel)

        Dim regels As New Button With {.Content = "Regels…",
            .VerticalAlignment = VerticalAlignment.Top}
        regels.Classes.Add("Secondary")
        AddHandler regels.Click, Async Sub(s, e) Await RegelsAsync()

        ' Three columns: back button, titles taking the remaining width, and the rules button on
        ' the right.
        Dim koptekst As New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,*,Auto"),
            .Margin = New Thickness(0, 0, 0, 10)}
        koptekst.Children.Add(terug)
        Grid.SetColumn(titels, 1)
        koptekst.Children.Add(titels)
        Grid.SetColumn(regels, 2)
        koptekst.Children.Add(regels)

        Dim vorige As New Button With {.Content = "◀"}
        vorige.Classes.Add("Secondary")
        ' Moves exactly one week back; the next button moves one week forward.
        AddHandler vorige.Click, Async Sub(s, e) Await NaarAsync(-7)
        Dim volgende As New Button With {.Content = "▶"}
        volgende.Classes.Add("Secondary")
        AddHandler volgende.Click, Async Sub(s, e) Await NaarAsync(7)

        _ophalen.Classes.Add("Primary")
        ToolTip.SetTip(_ophalen, "De tikkingen van deze week uit TaltenixMobile (enkel lezen) " &
                       "en de voorstellen opnieuw maken.")
        AddHandler _ophalen.Click, Async Sub(s, e) Await OphalenAsync()

        Dim week As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8,
            .Margin = New Thickness(0, 0, 0, 8)}
        _weekTekst.VerticalAlignment = VerticalAlignment.Center
        _weekTekst.MinWidth = 250
        ' Order in the week bar: previous, week label, next, fetch button; the rules summary is
        ' appended after them.
        For Each c As Control In New Control() {vorige, _weekTekst, volgende, _ophalen}
            c.VerticalAlignment = VerticalAlignment.Center
            week.Children.Add(c)
        Next
        _regelsTekst.VerticalAlignment = VerticalAlignment.Center
        _regelsTekst.Margin = New Thickness(12, 0, 0, 0)
        week.Children.Add(_regelsTekst)

        Dim legende As New WrapPanel With {.Margin = New Thickness(0, 0, 0, 8)}
        ' Entries with an empty label are skipped, so the unknown-day colour gets no legend
        ' swatch.
        For Each k In Kleuren.Where(Function(x) x.Value.Item3 <> "")
            Dim vak As New Border With {.Background = Thema.Borstel(k.Value.Item1),
                .CornerRadius = New CornerRadius(4), .Padding = New Thickness(8, 2),
                .Margin = New Thickness(0, 0, 8, 0),
                .Child = New TextBlock With {.Text = k.Value.Item3, .FontSize = 12,
                    .Foreground = Thema.Borstel(k.Value.Item2)}}
            legende.Children.Add(vak)
        Next

        _boekGroen.Classes.Add("Primary")
        ' Hidden rather than disabled, because Toon sets IsEnabled on every redraw and would
        ' otherwise switch it back on.
        _boekGroen.IsVisible = _mag
        AddHandler _boekGroen.Click, Async Sub(s, e) Await BoekGroenAsync()
        Dim knoppen As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 10,
            .Margin = New Thickness(0, 10, 0, 0)}
        knoppen.Children.Add(_boekGroen)
        _melding.VerticalAlignment = VerticalAlignment.Center
        knoppen.Children.Add(_melding)

        ' Six rows: header, week bar, banner, legend, the grid card taking all remaining height,
        ' and the button row.
        Dim top As New Grid With {
            .RowDefinitions = New RowDefinitions("Auto,Auto,Auto,Auto,*,Auto")}
        top.Children.Add(koptekst)
        Grid.SetRow(week, 1)
        top.Children.Add(week)
        Grid.SetRow(_banner, 2)
        top.Children.Add(_banner)
        Grid.SetRow(legende, 3)
        top.Children.Add(legende)
        Dim scroll As New ScrollViewer With {.Content = _raster}
        Dim kader As New Border With {.Child = scroll, .Padding = New Thickness(8)}
        kader.Classes.Add("Card")
        Grid.SetRow(kader, 4)
        top.Children.Add(kader)
        Grid.SetRow(knoppen, 5)
        top.Children.Add(knoppen)
        Content = top

        ' Posting defers loading until after construction. Wage codes load first so the day and
        ' rules dialogs have them; if that fails the week still loads, and the error is prefixed
        ' afterwards because Toon replaces the status text.
        Dispatcher.UIThread.Post(
            Async Sub()
                Dim keuzesFout = ""
                Try
                    _keuzes = Await _diensten.Uren.KeuzesAsync()
                Catch ex As Exception
                    keuzesFout = Vt("Looncodes laden lukte niet: ") & ex.Message & " "
                End Try
                Await LaadAsync()
                ' Keeps the recap that Toon just wrote and puts any wage-code error in front of
                ' it.
                _melding.Text = keuzesFout & _melding.Text
            End Sub)
    End Sub

    ''' <summary>Wat er in één oogopslag aan een dagvoorstel vast zit, als tooltip.</summary>
    Private Shared Function DagUitleg(d As DagVoorstel) As String
        ' Builds the tooltip line by line: a header with name, weekday, date and holiday, then one
        ' line per non-empty section, joined with newlines.
        Dim delen As New List(Of String) From {
            $"{d.Naam} · {d.Datum.ToString("dddd dd/MM", UrenTaal.Datumcultuur)}" &
            If(d.Feestdag <> "", $" · {Vt(d.Feestdag)}", "")}
        ' Each clock event shows its time plus its project, or otherwise a home or company marker;
        ' an event at 07:30 with no project and Thuis set becomes "07:30 thuis".
        If d.Tikkingen.Count > 0 Then _
            delen.Add(Vt("Tikkingen: ") &
                    String.Join(", ", d.Tikkingen.Select(Function(t) $"{t.Moment:HH\:mm}{If(t.ProjectId <> "", " " & t.ProjectId, Vt(If(t.Thuis, " thuis", If(t.OpFirma, " firma", ""))))}")))
        ' Lists what is already booked in the external system with time text, hours and project.
        If d.Bestaand.Count > 0 Then _
            delen.Add(Vt("In TALTENIX: ") &
                    String.Join(", ", d.Bestaand.Select(Function(l) VtF($"{l.TijdTekst} {l.Uren:0.##}u {l.ProjectId}"))))
        ' Lists proposal lines and closes with the proposed total, for example "= 7.5 u".
        If d.Voorstel.Count > 0 Then _
            delen.Add(Vt("Voorstel: ") &
                    String.Join(", ", d.Voorstel.Select(Function(l) $"{l.TijdTekst} {l.ProjectId}".Trim())) &
                    VtF($" = {d.UrenVoorstel:0.##} u"))
        If d.Meldingen.Count > 0 Then _
            delen.Add(Vt("Nakijken: ") & String.Join("; ", d.Meldingen))
        Return String.Join(Environment.NewLine, delen)
    End Function

    ''' <summary>
    ''' Totals the lines shown in the day dialog; an empty list returns a fixed "nothing to book"
    ''' text.
    ''' </summary>
    Private Shared Function Samenvatting(lijnen As List(Of UrenLijn)) As String
        If lijnen.Count = 0 Then Return "Niets om te boeken."
        ' Lines with times count their computed hours minus their Pauze; lines without times, such
        ' as full absences, count Uren. A line computing 8.5 with Pauze 0.5 plus an absence line
        ' of 7.6 gives 15.6.
        Dim uren = lijnen.Sum(Function(l) If(l.UrenUitTijden().HasValue, l.UrenUitTijden().Value - l.Pauze, l.Uren))
        Return VtF($"Samen {uren:0.##} u.")
    End Function

    Private Async Function NaarAsync(dagen As Integer) As Task
        ' Any whole number of days is accepted; the buttons only pass -7 and 7, which keeps the
        ' date on the same weekday.
        _maandag = _maandag.AddDays(dagen)
        ' Events from the previous week are dropped, so the new week shows without clock events
        ' until they are fetched again.
        _tikkingen.Clear()
        Await LaadAsync()
    End Function

    Private Async Function LaadAsync() As Task
        ' Set before the await so the label matches the new week even when loading fails; the
        ' range runs from Monday to Monday plus six days.
        _weekTekst.Text = VtF($"Week {ISOWeek.GetWeekOfYear(_maandag)} · {_maandag:dd/MM} – {_maandag.AddDays(6):dd/MM/yyyy}")
        Try
            ' On success the grid is redrawn; on failure only the status line changes and the old
            ' grid stays.
            _week = Await _diensten.UrenVerwerking.WeekAsync(_maandag, _tikkingen)
            Toon()
        Catch ex As Exception
            _melding.Text = Vt("Laden lukte niet: ") & ex.Message
        End Try
    End Function

    Private Sub Toon()
        Dim r = _week.Regels
        ' Picks the pause description by PauzeModus, clamped to 0..3, so 5 shows the pause-events
        ' text and -1 shows "no pause".
        Dim pauze = (New String() {Vt("geen pauze"), VtF($"{r.PauzeMinuten} min pauze vanaf {r.PauzeVanafUren:0.#} u"),
            VtF($"pauze {r.PauzeVan:hh\:mm}–{r.PauzeTot:hh\:mm}"), Vt("pauzetikkingen")})(
            Math.Max(0, Math.Min(3, r.PauzeModus)))
        ' The working-day range in the summary comes from the first roster day only.
        _regelsTekst.Text = VtF($"{Vt(If(r.Kwartier, "kwartier afronden", "niet afronden"))} · {pauze} · werkdag {r.RoosterBegin(0):hh\:mm}–{r.RoosterEinde(0):hh\:mm}") &
                            If(r.StandaardProject <> "", VtF($" · firma → {r.StandaardProject}"), "")
        ' Banner shows only when StandaardProject is empty; its content is rebuilt each time,
        ' replacing the previous button and its handler.
        _banner.IsVisible = r.StandaardProject = ""
        If _banner.IsVisible Then
            Dim bannerPanel As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 12}
            Dim uitleg = Kaart.CreateTextBlock("Nog geen standaardproject voor tikkingen op de firma " &
                                               "(atelier, magazijn, kantoor): die dagen blijven oranje.")
            uitleg.VerticalAlignment = VerticalAlignment.Center
            Dim instellen As New Button With {.Content = "Standaardproject instellen…"}
            instellen.Classes.Add("Secondary")
            AddHandler instellen.Click, Async Sub(s, e) Await RegelsAsync()
            bannerPanel.Children.Add(uitleg)
            bannerPanel.Children.Add(instellen)
            _banner.Child = bannerPanel
        End If
        ' De ruit: rijen = medewerkers, kolommen = dagen.
        _raster.Children.Clear()
        _raster.RowDefinitions.Clear()
        ' Nine columns: 220 for the name, seven equal day columns and 70 for the week total.
        _raster.ColumnDefinitions = New ColumnDefinitions("220," & String.Join(",", Enumerable.Repeat("*", 7)) & ",70")
        Dim cultuur = UrenTaal.Datumcultuur
        ' Header row 0 gets one weekday label per day column, with column 0 left for names.
        _raster.RowDefinitions.Add(New RowDefinition(GridLength.Auto))
        For d = 0 To 6
            Dim hoofd = Kaart.CreateTextBlock(_maandag.AddDays(d).ToString("ddd dd/MM", cultuur), "FieldLabel")
            hoofd.HorizontalAlignment = HorizontalAlignment.Center
            Grid.SetColumn(hoofd, d + 1)
            _raster.Children.Add(hoofd)
        Next
        Dim totDag = Kaart.CreateTextBlock("Totaal", "FieldLabel")
        totDag.HorizontalAlignment = HorizontalAlignment.Right
        Grid.SetColumn(totDag, 8)
        _raster.Children.Add(totDag)

        ' Employee rows start at 1 because row 0 holds the headers; the counter only rises for
        ' rows that are actually shown.
        Dim rij = 1
        For Each m In _week.Medewerkers
            ' The days of one employee in date order; the loop below reads indexes 0 to 6, so
            ' WeekAsync must supply at least seven days per employee.
            Dim rijDagen = _week.Dagen.Where(Function(x) x.MedewerkerId = m.Item1) _
                .OrderBy(Function(x) x.Datum).ToList()
            ' After events have been fetched, an employee whose days are all unknown or red and
            ' who has nothing booked is skipped. Before any fetch every employee stays visible.
            If rijDagen.All(Function(x) x.Kleur = DagKleur.OngekendeDag OrElse x.Kleur = DagKleur.WerkdagZonderUren) _
                AndAlso _tikkingen.Count > 0 AndAlso Not rijDagen.Any(Function(x) x.Bestaand.Count > 0) _
                Then Continue For
            _raster.RowDefinitions.Add(New RowDefinition(GridLength.Auto))
            Dim naam = Kaart.CreateTextBlock(m.Item2)
            naam.VerticalAlignment = VerticalAlignment.Center
            naam.TextTrimming = TextTrimming.CharacterEllipsis
            Grid.SetRow(naam, rij)
            _raster.Children.Add(naam)
            For d = 0 To 6
                ' Declared inside the loop, so each cell's click handler captures its own day.
                Dim dag = rijDagen(d)
                Dim k = Kleuren(dag.Kleur)
                Dim cel As New Border With {
                    .Background = Thema.Borstel(k.fond), .CornerRadius = New CornerRadius(4),
                    .Margin = New Thickness(2), .MinHeight = 30, .Cursor = New Cursor(StandardCursorType.Hand),
                    .Child = New TextBlock With {.Text = dag.CelTekst, .HorizontalAlignment = HorizontalAlignment.Center,
                        .VerticalAlignment = VerticalAlignment.Center, .Foreground = Thema.Borstel(k.tekst),
                        .FontWeight = FontWeight.SemiBold}}
                ToolTip.SetTip(cel, DagUitleg(dag))
                ' Clicking anywhere on the cell opens the day dialog for that day.
                AddHandler cel.PointerPressed, Async Sub(s, e) Await DagAsync(dag)
                Grid.SetRow(cel, rij)
                Grid.SetColumn(cel, d + 1)
                _raster.Children.Add(cel)
            Next
            ' A day with existing bookings counts the booked hours, otherwise the proposed hours,
            ' so a day with 8 booked and 7.5 proposed adds 8, never 15.5.
            Dim totaal = rijDagen.Sum(Function(x) If(x.Bestaand.Count > 0, x.UrenBestaand, x.UrenVoorstel))
            Dim totT = Kaart.CreateTextBlock($"{totaal:0.##}")
            totT.HorizontalAlignment = HorizontalAlignment.Right
            totT.VerticalAlignment = VerticalAlignment.Center
            Grid.SetRow(totT, rij)
            Grid.SetColumn(totT, 8)
            _raster.Children.Add(totT)
            rij += 1
        Next

        ' Green days are taken from every day of the week, not only from the rows drawn above.
        Dim groen = _week.Dagen.Where(Function(x) x.IsKlaar).ToList()
        ' With three green days of 8, 8 and 7.5 hours the label reads "(3 dagen, 23.5 u)"; with
        ' none it falls back to the plain text and the button is disabled.
        _boekGroen.Content = If(groen.Count = 0, "Alle groene boeken",
            VtF($"Alle groene boeken ({groen.Count} dagen, {groen.Sum(Function(x) x.UrenVoorstel):0.##} u)"))
        _boekGroen.IsEnabled = groen.Count > 0

        ' Counts days per colour using the legend labels and skips unknown days, e.g. "12 voorstel
        ' klaar · 3 nakijken".
        Dim recap = _week.Dagen.GroupBy(Function(x) x.Kleur).Where(Function(x) x.Key <> DagKleur.OngekendeDag) _
            .Select(Function(x) $"{x.Count} {Vt(Kleuren(x.Key).Item3)}")
        _melding.Text = String.Join(" · ", recap) &
            If(_tikkingen.Count = 0, Vt(" · nog geen tikkingen opgehaald voor deze week"), "")
    End Sub

    ''' <summary>De tikkingen van de week ophalen: rechtstreeks uit de clouddatabase
    ''' (Instellingen.CloudRechtstreeks, enkel lezen) of via het Http-pad van
    ''' ErpExport.ashx; daarna de voorstellen opnieuw maken.</summary>
    Friend Async Function OphalenAsync() As Task
        ' Disabled for the whole fetch so it cannot run twice at once; Finally turns it back on
        ' even after an error.
        _ophalen.IsEnabled = False
        _melding.Text = "Tikkingen ophalen…"
        Try
            ' A non-empty direct cloud connection setting selects direct database reading;
            ' otherwise the HTTP export path is used.
            Dim cloudVerbinding = Instellingen.Huidig.CloudRechtstreeks()
            ' Sync is done in both cases because the company and connection data feed either path.
            Dim verbinding = Await _diensten.TaltenixMobile.SyncAanmeldingAsync()
            Dim import As TikkingImport
            If cloudVerbinding <> "" Then
                ' Reads the events from Monday to Monday plus six days, passing the fixed
                ' "MAPPING" argument as given.
                import = Await _diensten.Uren.LeesCloudAsync(cloudVerbinding,
                    verbinding.Bedrijf, _maandag, _maandag.AddDays(6), "MAPPING")
            Else
                ' Uses the configured export address when set, otherwise a built-in default, with
                ' the same Monday-to-Sunday range.
                import = Await _diensten.Uren.LeesExportAsync(
                    If(Instellingen.Huidig.TaltenixMobileExportUrl <> "", Instellingen.Huidig.TaltenixMobileExportUrl, "https://www.tikkingen.example/Util/ErpExport.ashx"), verbinding,
                    _maandag, _maandag.AddDays(6))
            End If
            ' Replaces any earlier list; LaadAsync then rebuilds the proposals from these events.
            _tikkingen = import.Tikkingen
            Await LaadAsync()
            ' Events with MedewerkerId 0 could not be linked to an employee; names are
            ' deduplicated and at most five are listed.
            Dim nietGekoppeld = _tikkingen.Where(Function(t) t.MedewerkerId = 0) _
                .Select(Function(t) t.Werknemer).Distinct().ToList()
            ' Count and source go in front of the recap that Toon wrote during LaadAsync.
            _melding.Text = $"{_tikkingen.Count} tikkingen van {verbinding.Bedrijf} " &
                $"({If(cloudVerbinding <> "", "rechtstreeks uit de clouddatabase",
                           "via ErpExport.ashx, zoals bij klanten")}). " &
                _melding.Text &
                If(nietGekoppeld.Count > 0, $" Niet gekoppeld in TaltenixMobile: {String.Join(", ", nietGekoppeld.Take(5))}.", "")
        Catch ex As Exception
            _melding.Text = Vt("Ophalen lukte niet: ") & ex.Message
        Finally
            _ophalen.IsEnabled = True
        End Try
    End Function

    ''' <summary>
    ''' Adapter for the AutoCompleteBox populator: returns at most 25 project matches for the typed
    ''' text, cast to Object as that control expects.
    ''' </summary>
    Private Async Function ProjectenAsync(tekst As String) As Task(Of IEnumerable(Of Object))
        Return (Await _diensten.Uren.ProjectenAsync(tekst, 25)).Cast(Of Object)()
    End Function

    ''' <summary>De verwerkingsregels bewerken: afronden, pauze, ritten, de looncodes,
    ''' het standaardproject voor firmadagen en de werkdag.</summary>
    Friend Async Function RegelsAsync() As Task
        ' Fetches the current rules object, edits it in place through a form, validates in a loop,
        ' saves it and reloads the week so proposals follow the new rules.
        Dim r = Await _diensten.UrenVerwerking.VerwerkRegelsAsync()
        ' Time box helper showing the value as hh:mm.
        Dim tijdBox = Function(t As TimeSpan) New TextBox With {.Text = t.ToString("hh\:mm"), .Width = 70,
                .HorizontalContentAlignment = HorizontalAlignment.Center}
        ' Wage-code picker preselecting the code with the given Id; with no match nothing is
        ' selected, and saving then keeps the old code.
        Dim looncodes = Function(id As Integer) New ComboBox With {.ItemsSource = _keuzes.Looncodes,
                .SelectedItem = _keuzes.Looncodes.FirstOrDefault(Function(x) x.Id = id),
                .MinWidth = 220}
        Dim kwartier As New CheckBox With {.Content = "Afronden op een kwartier " &
            "(begin naar boven, einde naar beneden)", .IsChecked = r.Kwartier}
        ' The item order matches the PauzeModus values 0 to 3, so the clamped mode is used
        ' directly as the index.
        Dim pauzeModus As New ComboBox With {.ItemsSource = {"Geen pauze",
            "Minuten aftrekken vanaf X uur", "Vast blok (dag in twee tijdsblokken)",
            "Pauzetikkingen (anders vast blok)"}, .SelectedIndex = Math.Max(0, Math.Min(3, r.PauzeModus)),
            .MinWidth = 280}
        Dim pauzeMin As New TextBox With {.Text = r.PauzeMinuten.ToString(), .Width = 60}
        Dim pauzeVanaf As New TextBox With {.Text = r.PauzeVanafUren.ToString("0.#"), .Width = 60}
        Dim pauzeVan = tijdBox(r.PauzeVan)
        Dim pauzeTot = tijdBox(r.PauzeTot)
        ' Ritten values 0 and 1 map to these two items by index.
        Dim ritten As New ComboBox With {.ItemsSource = {"Ritten niet tellen",
            "Rit tussen werven bij het volgende project"},
            .SelectedIndex = Math.Max(0, Math.Min(1, r.Ritten)), .MinWidth = 280}
        Dim werk = looncodes(r.WerkLooncode)
        Dim verlof = looncodes(r.LooncodeVerlof)
        Dim ziek = looncodes(r.LooncodeZiek)
        Dim feestdag = looncodes(r.LooncodeFeestdag)
        ' Enkel de actieve projecten; het huidige standaardproject staat er altijd bij,
        ' ook als het vergrendeld is, anders verandert het bij bewaren.
        Dim alleProjecten = Await _diensten.Uren.ProjectenAsync("", 3000)
        ' Keeps active, unlocked projects plus the current default project even when inactive or
        ' locked, matched on trimmed Id without regard to case, sorted by Id.
        Dim projecten = alleProjecten.Where(
            Function(x) (x.Actief AndAlso Not x.Vergrendeld) OrElse
                        String.Equals(x.Id.Trim(), r.StandaardProject, StringComparison.OrdinalIgnoreCase)) _
            .OrderBy(Function(x) x.Id).ToList()
        ' The blank entry at index 0 stands for "no default project" and is the fallback
        ' selection.
        projecten.Insert(0, New ProjectKeuze With {.Id = "", .Naam = Vt("(geen standaardproject)")})
        ' Selects the entry matching the current default project, skipping the blank entry,
        ' otherwise the blank entry; text search lets the user type to jump through the long list.
        Dim standaardProject As New ComboBox With {.ItemsSource = projecten,
            .Width = 520, .IsTextSearchEnabled = True, .MaxDropDownHeight = 400,
            .SelectedItem = If(projecten.FirstOrDefault(
                Function(x) x.Id <> "" AndAlso String.Equals(x.Id.Trim(), r.StandaardProject, StringComparison.OrdinalIgnoreCase)),
                projecten(0))}
        Dim nakijken As New TextBox With {.Text = r.MaxUren.ToString("0.#"), .Width = 60}

        ' One begin and one end box per weekday, indexes 0 to 4 for Monday to Friday.
        Dim beginVakken = Enumerable.Range(0, 5).Select(Function(i) tijdBox(r.RoosterBegin(i))).ToList()
        Dim eindeVakken = Enumerable.Range(0, 5).Select(Function(i) tijdBox(r.RoosterEinde(i))).ToList()
        ' Row helper: a 190-wide label followed by the given controls, all vertically centred.
        Dim rij = Function(label As String, c As IEnumerable(Of Control)) As Control
                      Dim doos As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
                      Dim l = Kaart.CreateTextBlock(label, "FieldLabel")
                      l.Width = 190
                      l.VerticalAlignment = VerticalAlignment.Center
                      doos.Children.Add(l)
                      For Each item As Control In c
                          item.VerticalAlignment = VerticalAlignment.Center
                          doos.Children.Add(item)
                      Next
                      Return doos
                  End Function

        Dim formulier As New StackPanel With {.Spacing = 8}
        formulier.Children.Add(kwartier)
        formulier.Children.Add(rij("Pauze", New Control() {pauzeModus}))
        formulier.Children.Add(rij("   aftrekken", New Control() {pauzeMin, Kaart.CreateTextBlock("min vanaf", "Muted"), pauzeVanaf, Kaart.CreateTextBlock("u per dag", "Muted")}))
        formulier.Children.Add(rij("   vast blok", New Control() {pauzeVan, Kaart.CreateTextBlock("tot", "Muted"), pauzeTot}))
        formulier.Children.Add(rij("Ritten", New Control() {ritten}))
        formulier.Children.Add(rij("Standaardproject (firma)", New Control() {standaardProject}))
        formulier.Children.Add(rij("Looncode werk", New Control() {werk}))
        formulier.Children.Add(rij("Looncode verlof", New Control() {verlof}))
        formulier.Children.Add(rij("Looncode ziek", New Control() {ziek}))
        formulier.Children.Add(rij("Looncode feestdag", New Control() {feestdag}))
        Dim dagen = {"maandag", "dinsdag", "woensdag", "donderdag", "vrijdag"}
        ' Roster grid: column 0 holds the begin/end labels and columns 1 to 5 the weekdays; row 0
        ' has day names, row 1 begin times and row 2 end times.
        Dim uurrooster As New Grid With {
            .ColumnDefinitions = New ColumnDefinitions("60,80,80,80,80,80"),
            .RowDefinitions = New RowDefinitions("Auto,Auto,Auto")}
        For i = 0 To 4
            Dim dag = Kaart.CreateTextBlock(dagen(i), "Muted")
            Grid.SetColumn(dag, i + 1)
            uurrooster.Children.Add(dag)
            beginVakken(i).Margin = New Thickness(0, 2, 8, 2)
            eindeVakken(i).Margin = New Thickness(0, 2, 8, 2)
            Grid.SetRow(beginVakken(i), 1)
            Grid.SetColumn(beginVakken(i), i + 1)
            uurrooster.Children.Add(beginVakken(i))
            Grid.SetRow(eindeVakken(i), 2)
            Grid.SetColumn(eindeVakken(i), i + 1)
            uurrooster.Children.Add(eindeVakken(i))
        Next
        For Each rs In {(1, "begin"), (2, "einde")}
            Dim lab = Kaart.CreateTextBlock(rs.Item2, "Muted")
            lab.VerticalAlignment = VerticalAlignment.Center
            Grid.SetRow(lab, rs.Item1)
            uurrooster.Children.Add(lab)
        Next
        formulier.Children.Add(rij("Werkdag (uurrooster)", New Control() {uurrooster}))
        Dim toelichting = Kaart.CreateTextBlock("Eigen uren van een medewerker in TALTENIX (personeelsfiche) gaan " &
                    "voor. De werkdag vult één tikking aan en bepaalt de uren bij " &
                    "verlof, ziek en feestdag.", "Muted")
        toelichting.TextWrapping = TextWrapping.Wrap
        formulier.Children.Add(toelichting)
        formulier.Children.Add(rij("Nakijken boven", New Control() {nakijken, Kaart.CreateTextBlock("u per dag", "Muted")}))
        ' Shows the validation error; it stays filled on the next loop pass until the input
        ' passes.
        Dim fout = Kaart.CreateTextBlock("", "Muted")
        formulier.Children.Add(fout)

        Dim scroll As New ScrollViewer With {.Content = formulier, .MaxHeight = 640}
        ' The dialog is shown again with the same controls after a validation error, so the user's
        ' edits stay; any answer other than save leaves without saving or reloading.
        Do
            If Await Dialoog.ToonAsync(Me, "Regels om uren te verwerken",
                scroll, 820,
                "Annuleren", "Bewaren") <> 1 Then Return
            ' Text that does not parse as a time keeps the value currently in the rules.
            Dim leesTijd = Function(tb As TextBox, standaard As TimeSpan) UrenWeekView.LeesTijd(tb.Text).GetValueOrDefault(standaard)
            Dim getal As Double
            r.Kwartier = kwartier.IsChecked.GetValueOrDefault()
            ' An empty selection (-1) becomes mode 0.
            r.PauzeModus = Math.Max(0, pauzeModus.SelectedIndex)
            ' Falls back to 30 when the text is not a whole number: "45" gives 45, "abc" gives 30.
            r.PauzeMinuten = If(Integer.TryParse(pauzeMin.Text, Nothing), CInt(pauzeMin.Text), 30)
            ' Accepts a comma or a point as the decimal sign: "5,5" gives 5.5; unparseable text
            ' gives 6.
            r.PauzeVanafUren = If(Double.TryParse(If(pauzeVanaf.Text, "").Replace(",", "."),
                NumberStyles.Float, CultureInfo.InvariantCulture, getal), getal, 6)
            r.PauzeVan = leesTijd(pauzeVan, r.PauzeVan)
            r.PauzeTot = leesTijd(pauzeTot, r.PauzeTot)
            r.Ritten = Math.Max(0, ritten.SelectedIndex)
            ' Each wage code keeps its old value when the picker has no selection.
            r.WerkLooncode = If(TryCast(werk.SelectedItem, Looncode)?.Id, r.WerkLooncode)
            r.LooncodeVerlof = If(TryCast(verlof.SelectedItem, Looncode)?.Id, r.LooncodeVerlof)
            r.LooncodeZiek = If(TryCast(ziek.SelectedItem, Looncode)?.Id, r.LooncodeZiek)
            r.LooncodeFeestdag = If(TryCast(feestdag.SelectedItem, Looncode)?.Id, r.LooncodeFeestdag)
            ' The blank entry yields "", meaning no default project; other Ids are trimmed.
            r.StandaardProject = If(TryCast(standaardProject.SelectedItem, ProjectKeuze)?.Id, "").Trim()
            ' Same comma or point parsing; unparseable text gives 11 hours.
            r.MaxUren = If(Double.TryParse(If(nakijken.Text, "").Replace(",", "."),
                NumberStyles.Float, CultureInfo.InvariantCulture, getal), getal, 11)
            For i = 0 To 4
                r.RoosterBegin(i) = leesTijd(beginVakken(i), r.RoosterBegin(i))
                r.RoosterEinde(i) = leesTijd(eindeVakken(i), r.RoosterEinde(i))
            Next
            ' Checked in every pause mode: an end at or before the start shows the error and
            ' reopens the dialog.
            If r.PauzeTot <= r.PauzeVan Then
                fout.Text = "De pauze moet eindigen na het begin."
                Continue Do
            End If
            ' A default project only passes if a search of up to five matches returns one with the
            ' same trimmed Id, compared without regard to case.
            If r.StandaardProject <> "" AndAlso
                (Await _diensten.Uren.ProjectenAsync(r.StandaardProject, 5)).All(
                    Function(x) Not String.Equals(x.Id.Trim(), r.StandaardProject, StringComparison.OrdinalIgnoreCase)) Then
                fout.Text = VtF($"Project {r.StandaardProject} bestaat niet.")
                Continue Do
            End If
            Exit Do
        Loop
        ' Only reached after both checks pass; the reload recomputes the week's proposals with the
        ' saved rules.
        Await _diensten.UrenVerwerking.BewaarVerwerkRegelsAsync(r)
        Await LaadAsync()
    End Function

    ''' <summary>Alle dagen die klaar zijn in één keer volgens het voorstel in TALTENIX boeken.</summary>
    Private Async Function BoekGroenAsync() As Task
        ' Books every green day of the loaded week, asks for confirmation first and reports how
        ' many succeeded.
        Dim klaar = _week.Dagen.Where(Function(x) x.IsKlaar).ToList()
        If klaar.Count = 0 Then Return
        If Await Dialoog.VraagAsync(Me, "Alle groene boeken",
            VtF($"{klaar.Count} dagen ({klaar.Sum(Function(x) x.UrenVoorstel):0.##} u) boeken volgens het voorstel? Dagen waar al iets in TALTENIX staat, worden overgeslagen."),
            "Annuleren", "Boeken") <> 1 Then Return
        ' Stays disabled while booking; Toon, via the reload, sets the enabled state again from
        ' the remaining green days.
        _boekGroen.IsEnabled = False
        Dim niet As New List(Of String)
        Dim geboekt = 0
        For Each d In klaar
            ' False means existing bookings are not replaced; an empty return string counts as
            ' success, anything else is collected as the reason.
            Dim fout = Await _diensten.UrenVerwerking.BoekDagAsync(d, False)
            If fout = "" Then geboekt += 1 Else niet.Add($"{d.Naam} {d.Datum:dd/MM}: {fout}")
        Next
        ' Reload first so the recap reflects the new bookings, then the result is put in front of
        ' it with at most five failures listed.
        Await LaadAsync()
        _melding.Text = VtF($"{geboekt} dagen geboekt.") &
            If(niet.Count > 0, Vt(" Niet geboekt: ") & String.Join(" | ", niet.Take(5)), "") &
            " " & _melding.Text
    End Function

    ''' <summary>Eén dag openen: de tikkingen, wat al in TALTENIX staat en wat het ERP wil
    ''' boeken. Wat al in TALTENIX staat, wordt enkel na een uitdrukkelijke bevestiging
    ''' vervangen.</summary>
    Private Async Function DagAsync(d As DagVoorstel) As Task
        ' Shows the day's events and bookings next to an editable copy of the proposal, and books
        ' or replaces only when the user confirms.
        Dim r = _week.Regels
        ' Works on copies, so edits made in a dialog that is then closed never change the proposal
        ' held in _week.
        Dim lijnen = d.Voorstel.Select(Function(l) l.Kopie()).ToList()
        Dim cultuur = UrenTaal.Datumcultuur
        Dim voorstelPanel As New StackPanel With {.Spacing = 6}
        Dim samenvattingTekst = Kaart.CreateTextBlock("", "Muted")
        samenvattingTekst.TextWrapping = TextWrapping.Wrap
        ' Fits ProjectenAsync to the populator signature of the AutoCompleteBox.
        Dim zoek = Function(tekst As String, annuleer As CancellationToken) ProjectenAsync(tekst)
        ' Declared before assignment so the lambda can call itself from the remove buttons it
        ' creates.
        Dim vernieuw As Action = Nothing
        ' Rebuilds every row from lijnen and refreshes the total; each button that changes the
        ' list calls it afterwards.
        vernieuw = Sub()
                       voorstelPanel.Children.Clear()
                       ' Loops over a snapshot of the list, so removing a line from a handler
                       ' never alters the collection being walked.
                       For Each l In lijnen.ToList()
                           ' Columns: four time boxes, project, wage code and the remove button.
                           Dim rij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("62,62,62,62,*,150,32")}
                           ' Pairs each time with its column; even columns get a "van" watermark
                           ' and odd ones "tot".
                           Dim tijden = {(l.Van1, 0), (l.Tot1, 1), (l.Van2, 2), (l.Tot2, 3)}
                           Dim tijdVelden As New List(Of TextBox)
                           For Each vt As (TimeSpan?, Integer) In tijden
                               Dim t As New TextBox With {.Text = If(vt.Item1.HasValue, vt.Item1.Value.ToString("hh\:mm"), ""),
                                   .Watermark = If(vt.Item2 Mod 2 = 0, "van", "tot"), .Margin = New Thickness(0, 0, 4, 0)}
                               tijdVelden.Add(t)
                               Grid.SetColumn(t, vt.Item2)
                               rij.Children.Add(t)
                           Next
                           ' Re-reads all four boxes into the line on leaving any of them and
                           ' refreshes the total.
                           Dim bijwerk = Sub()
                                             l.Van1 = UrenWeekView.LeesTijd(tijdVelden(0).Text)
                                             l.Tot1 = UrenWeekView.LeesTijd(tijdVelden(1).Text)
                                             l.Van2 = UrenWeekView.LeesTijd(tijdVelden(2).Text)
                                             l.Tot2 = UrenWeekView.LeesTijd(tijdVelden(3).Text)
                                             samenvattingTekst.Text = Samenvatting(lijnen)
                                         End Sub
                           For Each tb In tijdVelden
                               AddHandler tb.LostFocus, Sub(s, e) bijwerk()
                           Next
                           ' Project Ids starting with "?" are shown empty so the user has to pick
                           ' a real project.
                           Dim projectVeld As New AutoCompleteBox With {.Text =
                               If(l.ProjectId.StartsWith("?"), "", l.ProjectId),
                               .Watermark = If(l.Van1.HasValue, "project", "(afwezig: geen project)"),
                               .MinimumPrefixLength = 1, .FilterMode = AutoCompleteFilterMode.None,
                               .AsyncPopulator = zoek, .Margin = New Thickness(0, 0, 4, 0)}
                           ' Keeps only the part before " · ", so "P123 · Name" stores "P123";
                           ' empty text clears the project.
                           AddHandler projectVeld.LostFocus, Sub(s, e)
                                                                 Dim p As String = If(projectVeld.Text, "").Trim()
                                                                 l.ProjectId =
                                                                   If(p = "", "", p.Split({" · "}, StringSplitOptions.None)(0).Trim())
                                                                 samenvattingTekst.Text = Samenvatting(lijnen)
                                                             End Sub
                           Grid.SetColumn(projectVeld, 4)
                           rij.Children.Add(projectVeld)
                           Dim looncodeKeuze As New ComboBox With {
                               .ItemsSource = _keuzes.Looncodes,
                               .SelectedItem = _keuzes.Looncodes.FirstOrDefault(Function(x) x.Id = l.Looncode),
                               .HorizontalAlignment = HorizontalAlignment.Stretch}
                           ' Clearing the selection stores wage code 0.
                           AddHandler looncodeKeuze.SelectionChanged, Sub(s, e) _
                               l.Looncode = If(TryCast(looncodeKeuze.SelectedItem, Looncode)?.Id, 0)
                           Grid.SetColumn(looncodeKeuze, 5)
                           rij.Children.Add(looncodeKeuze)
                           Dim weg As New Button With {.Content = "×", .Margin = New Thickness(4, 0, 0, 0)}
                           weg.Classes.Add("Secondary")
                           AddHandler weg.Click, Sub(s, e)
                                                     lijnen.Remove(l)
                                                     vernieuw()
                                                 End Sub
                           Grid.SetColumn(weg, 6)
                           rij.Children.Add(weg)
                           ' A line without a first start time is a full-day absence: the time
                           ' boxes are locked and the first shows the duration, e.g. "7.6 u".
                           If Not l.Van1.HasValue Then
                               ' Volledige afwezigheid: geen 'van – tot', wel de dagduur.
                               For Each tb In tijdVelden
                                   tb.IsEnabled = False
                               Next
                               tijdVelden(0).Text = ""
                               tijdVelden(0).Watermark = VtF($"{l.Uren:0.##} u")
                           End If
                           voorstelPanel.Children.Add(rij)
                       Next
                       ' An empty list gets an explicit placeholder rather than a blank area.
                       If lijnen.Count = 0 Then voorstelPanel.Children.Add(Kaart.CreateTextBlock("Geen uren voorgesteld.", "Muted"))
                       samenvattingTekst.Text = Samenvatting(lijnen)
                   End Sub
        vernieuw()

        ' Default project for new lines: the first real project in the proposal, else the first in
        ' the events, else the rules' default. It is fixed when the dialog opens.
        Dim project = If(lijnen.Select(Function(l) l.ProjectId).FirstOrDefault(Function(p) p <> "" AndAlso Not p.StartsWith("?")),
                         If(d.Tikkingen.Select(Function(t) t.ProjectId).FirstOrDefault(Function(p) p <> "" AndAlso Not p.StartsWith("?")),
                            r.StandaardProject))
        Dim knoppenPanel As New WrapPanel
        ' Button helper: runs the action and then rebuilds the rows, so every button below only
        ' has to change lijnen.
        Dim voegKnopToe = Sub(tekst As String, actie As Action)
                              Dim knop As New Button With {.Content = tekst, .Margin = New Thickness(0, 0, 6, 6)}
                              knop.Classes.Add("Secondary")
                              AddHandler knop.Click, Sub(s, e)
                                                         actie()
                                                         vernieuw()
                                                     End Sub
                              knoppenPanel.Children.Add(knop)
                          End Sub
        ' A new line covers the day's roster begin to end with the work wage code and the default
        ' project.
        voegKnopToe("+ lijn", Sub() lijnen.Add(New UrenLijn With {.Datum = d.Datum, .MedewerkerId = d.MedewerkerId,
            .ProjectId = If(project, ""), .Van1 = d.Rooster.Begin, .Tot1 = d.Rooster.Einde, .Looncode = r.WerkLooncode}))
        ' Replaces all lines with a standard day built from the roster.
        voegKnopToe("Standaarddag", Sub()
                                        lijnen.Clear()
                                        lijnen.AddRange(VoorstelBouwer.Standaarddag(d, If(project, ""), r))
                                    End Sub)
        ' Replaces all lines with one absence line using the leave wage code; the sick and holiday
        ' buttons below work the same way.
        voegKnopToe("Verlof", Sub()
                                  lijnen.Clear()
                                  lijnen.Add(VoorstelBouwer.Afwezig(d, r.LooncodeVerlof, "verlof"))
                              End Sub)
        voegKnopToe("Ziek", Sub()
                                lijnen.Clear()
                                lijnen.Add(VoorstelBouwer.Afwezig(d, r.LooncodeZiek, "ziek"))
                            End Sub)
        ' Uses the day's own holiday name when it has one, otherwise a generic label.
        voegKnopToe("Feestdag", Sub()
                                    lijnen.Clear()
                                    lijnen.Add(VoorstelBouwer.Afwezig(d, r.LooncodeFeestdag, If(d.Feestdag <> "", d.Feestdag, "feestdag")))
                                End Sub)
        ' Rebuilds the proposal from the clock events with the current rules, discarding manual
        ' edits.
        voegKnopToe("Voorstel uit tikkingen", Sub()
                                                  lijnen.Clear()
                                                  lijnen.AddRange(VoorstelBouwer.Maak(d, r))
                                              End Sub)
        voegKnopToe("Leegmaken", Sub() lijnen.Clear())

        ' Left column: the day's clock events, what is already booked and any points to check.
        Dim tikkingenPanel As New StackPanel With {.Spacing = 4}
        tikkingenPanel.Children.Add(Kaart.CreateTextBlock("Tikkingen", "FieldLabel"))
        If d.Tikkingen.Count = 0 Then tikkingenPanel.Children.Add(Kaart.CreateTextBlock("geen", "Muted"))
        For Each t As Tikking In d.Tikkingen
            tikkingenPanel.Children.Add(Kaart.CreateTextBlock(
                $"{t.Moment:HH\:mm}  {If(t.ProjectId <> "", t.ProjectId, Vt(If(t.Thuis, "thuis", If(t.OpFirma, "firma", "elders"))))}{If(t.IsPauze, Vt(" (pauze)"), "")}  {Left(t.Adres, 28)}"))
        Next
        tikkingenPanel.Children.Add(New Border With {.Height = 8})
        tikkingenPanel.Children.Add(Kaart.CreateTextBlock("In TALTENIX", "FieldLabel"))
        If d.Bestaand.Count = 0 Then tikkingenPanel.Children.Add(Kaart.CreateTextBlock("niets", "Muted"))
        For Each b In d.Bestaand
            ' Each booking shows time or a dash, hours, project and its source: work order with
            ' document, or the tracking source.
            tikkingenPanel.Children.Add(Kaart.CreateTextBlock(
                VtF($"{If(b.TijdTekst <> "", b.TijdTekst, "—")}  {b.Uren:0.##} u  {b.ProjectId}  {If(b.IsVanWerkbon, Vt("werkbon ") & b.Document, If(b.Bron = UrenBron.TaltenixTrack, "TaltenixTrack", ""))}")))
        Next
        If d.Meldingen.Count > 0 Then
            tikkingenPanel.Children.Add(New Border With {.Height = 8})
            Dim nakijken = Kaart.CreateTextBlock(Vt("Nakijken: ") & String.Join("; ", d.Meldingen), "Muted")
            nakijken.TextWrapping = TextWrapping.Wrap
            nakijken.Foreground = Thema.Borstel("#8A5300")
            tikkingenPanel.Children.Add(nakijken)
        End If

        Dim voorstelKolom As New StackPanel With {.Spacing = 8}
        voorstelKolom.Children.Add(Kaart.CreateTextBlock("Voorstel (van – tot, tweede blok na de pauze)", "FieldLabel"))
        voorstelKolom.Children.Add(voorstelPanel)
        voorstelKolom.Children.Add(knoppenPanel)
        voorstelKolom.Children.Add(samenvattingTekst)
        ' Two columns, events on the left and the proposal on the right, with a 16-wide gap.
        Dim raster As New Grid With {.ColumnDefinitions = New ColumnDefinitions("260,16,*")}
        raster.Children.Add(tikkingenPanel)
        Grid.SetColumn(voorstelKolom, 2)
        raster.Children.Add(voorstelKolom)

        Dim titel = $"{d.Naam} · {d.Datum.ToString("dddd dd/MM/yyyy", cultuur)}" &
            If(d.Feestdag <> "", $" · {Vt(d.Feestdag)}", "")
        ' Without edit rights only a close button is offered; with existing bookings the second
        ' button replaces them, otherwise it books. Index 1 is always that second button.
        Dim knoppen = If(Not _mag, New String() {"Sluiten"},
            If(d.Bestaand.Count > 0, New String() {"Sluiten", "Vervang door voorstel"}, New String() {"Sluiten", "Boeken"}))

        ' Shows the dialog again after a booking error, keeping the edited lines and showing the
        ' error under the proposal.
        Do
            If Await Dialoog.ToonAsync(Me, titel, raster, 980, knoppen) <> 1 Then Return
            ' Replacing needs a second confirmation stating the booked hours and the new total;
            ' cancelling it returns to the day dialog.
            If d.Bestaand.Count > 0 AndAlso Await Dialoog.VraagAsync(Me, "Vervangen",
                VtF($"De {d.UrenBestaand:0.##} u die nu in TALTENIX staan voor {d.Naam} op {d.Datum:dd/MM} worden vervangen door het voorstel ({Samenvatting(lijnen)})."),
                "Annuleren", "Vervangen") <> 1 Then Continue Do
            ' A new day object carrying the edited lines, so the original in _week stays
            ' unchanged.
            Dim teBoeken As New DagVoorstel With {.MedewerkerId = d.MedewerkerId, .Naam = d.Naam,
                .Datum = d.Datum, .Tikkingen = d.Tikkingen, .Rooster = d.Rooster, .Voorstel = lijnen}
            ' The replace flag is set exactly when the day already has bookings.
            Dim fout = Await _diensten.UrenVerwerking.BoekDagAsync(teBoeken, d.Bestaand.Count > 0)
            ' On success the week reloads and the confirmation goes in front of the recap before
            ' the dialog closes.
            If fout = "" Then
                Await LaadAsync()
                _melding.Text = VtF($"{d.Naam} {d.Datum:dd/MM} geboekt. ") & _melding.Text
                Return
            End If
            samenvattingTekst.Text = Vt("Niet geboekt: ") & fout
        Loop
    End Function

End Class
