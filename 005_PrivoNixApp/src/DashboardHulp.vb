' Shared helpers for the dashboard screens. They decide what the logged-in user may see (datasets,
' measures, cost prices, forced "only mine"), format numbers by a measure's format code, and
' derive tile titles and subtitles. Inhoud builds the control for a tile result: it dispatches on
' the tile's shape to the chart builders or to the private Kerncijfer and Tabel helpers, which all
' take colours from Kleurenreeks and text from Opmaak or OpmaakKort. OpenLijst runs the other way:
' from a tile click it opens the dataset's list screen and turns the tile filters and the clicked
' bar or row into prefilled filter-bar values and a date range. The only shared state is the fixed
' palette and the nl-BE culture; everything else comes from the Diensten, dataset, tile settings
' and result passed in.
Imports Avalonia
Imports Avalonia.Controls
Imports PrivoNix.Dashboards

''' <summary>Gedeelde helpers voor de dashboard-schermen.</summary>
Public NotInheritable Class DashboardHulp
    ''' <summary>Vaste kleuren voor tegels (rij zonder ‘eigen’ kleur).</summary>
    Public Shared ReadOnly Kleuren As String() = {"#0A72C2", "#81C019", "#E3A21A", "#D64545", "#7E57C2", "#26A69A", "#B8C0CA"}

    ''' <summary>
    ''' Private constructor, so the class is never instantiated and only serves as a holder for
    ''' shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>De gekozen kleur eerst, daarna de vaste rij (zonder dubbels).</summary>
    Public Shared Function Kleurenreeks(hoofd As String) As List(Of String)
        ' Example: with hoofd "#81c019" the list starts with that colour, followed by the six
        ' other fixed colours, because the case-insensitive compare drops the matching entry. A
        ' null or empty hoofd yields just the seven fixed colours.
        Dim r As New List(Of String)
        If Not String.IsNullOrEmpty(hoofd) Then r.Add(hoofd)
        r.AddRange(Kleuren.Where(Function(k) Not String.Equals(k, hoofd, StringComparison.OrdinalIgnoreCase)))
        Return r
    End Function

    ''' <summary>Mag deze aanmelding kostprijzen zien? Vereist leesrecht op module 73 en kostprijzen die niet verborgen zijn.</summary>
    Public Shared Function MagKost(d As Diensten) As Boolean
        ' Both conditions must hold, so hidden cost prices block even a user who has read right on
        ' the module.
        Return d.Mag(73, Aanmelding.Toegang.Lezen) AndAlso Not d.KostprijzenVerborgen
    End Function

    ''' <summary>De maat mag getoond/gekozen worden voor deze gebruiker (rechten + ‘verbergen’).</summary>
    Public Shared Function MagMaat(d As Diensten, m As DatasetMaat) As Boolean
        ' Passes both the combined cost right and the raw hide flag on, so the rule in
        ' DashboardRechten.MagMaat gets both pieces of information.
        Return DashboardRechten.MagMaat(m, MagKost(d), d.KostprijzenVerborgen)
    End Function

    ''' <summary>Is de aangemelde gebruiker administrator?</summary>
    Public Shared Function IsBeheerder(d As Diensten) As Boolean
        ' When no user is logged in, the result is False rather than a null.
        Return If(d.Gebruiker?.IsAdministrator, False)
    End Function

    ''' <summary>Moet ‘enkel mijn’ afgedwongen worden? Zo wanneer de gebruiker (geen administrator) voor alle modules van het dataset
    ''' waarop hij leesrecht heeft enkel eigen gegevens mag zien.</summary>
    Public Shared Function ForceerMijn(d As Diensten, ds As DashboardDataset) As Boolean
        Dim g = d.Gebruiker
        ' Without a user, for an administrator, or for a dataset without modules, "only mine" is
        ' never forced.
        If g Is Nothing OrElse g.IsAdministrator OrElse ds Is Nothing OrElse ds.MenuIds.Count = 0 Then Return False
        ' Only the dataset's modules the user can read count. If none are readable the result is
        ' False. Example: MenuIds {10, 20} with only 10 readable and 10 in EnkelEigen gives True;
        ' if 20 is also readable but not in EnkelEigen, it gives False.
        Dim ingezeten = ds.MenuIds.Where(Function(m) d.Mag(m, Aanmelding.Toegang.Lezen)).ToList()
        Return ingezeten.Count > 0 AndAlso ingezeten.All(Function(m) g.EnkelEigen.Contains(m))
    End Function

    ''' <summary>Mag deze aanmelding het dataset zien?</summary>
    Public Shared Function MagDataset(d As Diensten, ds As DashboardDataset) As Boolean
        ' The checks run in order and the first failing one decides: dataset and user present, BI
        ' source only for administrators, a readable module, and "only mine" support.
        If ds Is Nothing OrElse d.Gebruiker Is Nothing Then Return False
        ' BI-datasets (bron ‘bi’) enkel voor beheerders.
        If ds.Bron = "bi" AndAlso Not IsBeheerder(d) Then Return False
        ' A dataset with an empty MenuIds list passes this check; otherwise at least one listed
        ' module must be readable.
        If ds.MenuIds.Count > 0 AndAlso Not ds.MenuIds.Any(Function(m) d.Mag(m, Aanmelding.Toegang.Lezen)) Then Return False
        ' Gebruiker met enkel eigen toegang: alleen datasets die ‘enkel mijn’ ondersteunen.
        If ForceerMijn(d, ds) AndAlso Not ds.MijnMogelijk Then Return False
        Return True
    End Function

    ''' <summary>De context voor het berekenen van een tegel: gebruiker, kostrechten, beheerder en ‘enkel mijn’.</summary>
    Public Shared Function Context(d As Diensten, ds As DashboardDataset) As TegelContext
        ' A missing user gives an empty name and login. Each flag is computed through the helpers
        ' above, so the context matches MagKost, IsBeheerder and ForceerMijn at the moment of the
        ' call.
        Return New TegelContext With {
.GebruikerNaam = If(d.Gebruiker?.Naam, ""),
.GebruikerLogin = If(d.Gebruiker?.Login, ""),
.MagKost = MagKost(d),
.KostVerborgen = d.KostprijzenVerborgen,
.IsBeheerder = IsBeheerder(d),
.ForceerMijn = ForceerMijn(d, ds)}
    End Function

    ''' <summary>
    ''' Every number in this class is formatted with this fixed culture, so separators do not depend
    ''' on the machine culture; for example, decimals use a comma.
    ''' </summary>
    Private Shared ReadOnly Nl As Globalization.CultureInfo = Globalization.CultureInfo.GetCultureInfo("nl-BE")

    ''' <summary>Een getal opmaken volgens de formaat-aanduiding van de maat.</summary>
    Public Shared Function Opmaak(formaat As String, v As Double) As String
        ' Unknown or empty format codes fall to Case Else. Hours get one decimal below 100 and
        ' none from 100 on: 12.34 becomes "12,3 u" and 123.4 becomes "123 u". A French interface
        ' swaps the unit letters.
        Select Case formaat
            Case "euro" : Return Fmt.Euro(v)
            Case "uren" : Return v.ToString(If(Math.Abs(v) >= 100, "N0", "N1"), Nl) & If(Vertaling.IsFrans, " h", " u")
            Case "procent" : Return v.ToString("N1", Nl) & " %"
            Case "dagen" : Return v.ToString("N0", Nl) & If(Vertaling.IsFrans, " j", " d")
            Case Else
                ' Whole numbers (within 0.005) and values of 1000 or more get no decimals: 3.004
                ' becomes "3", 2.5 becomes "2,5" and 1234.4 becomes "1.234".
                Return v.ToString(If(Math.Abs(v - Math.Round(v)) < 0.005 OrElse Math.Abs(v) >= 1000, "N0", "N1"), Nl)
        End Select
    End Function

    ''' <summary>Korte notatie van een getal voor kleine staven en assen: vanaf 10 000 in duizendtallen (‘k’), behalve bij procenten;
    ''' euro via Fmt.EuroKort.</summary>
    Public Shared Function OpmaakKort(formaat As String, v As Double) As String
        ' Euro values are fully handled by Fmt.EuroKort, so none of the rules below apply to them.
        If formaat = "euro" Then Return Fmt.EuroKort(v)
        Dim a = Math.Abs(v)
        ' Only the uren, procent and dagen codes get a unit suffix; any other code gets none.
        Dim suf = If(formaat = "uren", If(Vertaling.IsFrans, " h", " u"), If(formaat = "procent", " %", If(formaat = "dagen", If(Vertaling.IsFrans, " j", " d"), "")))
        ' For values of 10 000 or more (except percentages) the value is divided by 1000, shown
        ' without decimals, and gets " k" before the unit: 12 345 hours becomes "12 k u".
        If formaat <> "procent" AndAlso a >= 10000 Then Return (v / 1000).ToString("0", Nl) & " k" & suf
        ' Below that, decimals are dropped from 100 on or when the value is within 1/20 of a whole
        ' number: 7.96 becomes "8" and 7.5 becomes "7,5".
        Return v.ToString(If(a >= 100 OrElse Math.Abs(v - Math.Round(v)) < 1 / 20, "N0", "N1"), Nl) & suf
    End Function

    ''' <summary>Voor welke maten geldt ‘minder is beter’ (kleur omgekeerd)?</summary>
    Public Shared Function MeerIsSlecht(maat As String) As Boolean
        ' A Nothing key becomes an empty string and matches no word.
        Dim m = If(maat, "").ToLowerInvariant()
        ' This is a substring test on the lowercased key, so any key that contains one of these
        ' words counts, for example "kostprijs" through "kost".
        Return {"vervallen", "openstaand", "kost", "tebetalen", "achterstand", "onderhanden", "eindkost", "onderminimum", "creditnotas", "tefactureren"}.Any(Function(w) m.Contains(w))
    End Function

    ''' <summary>De titel van een tegel: eigen titel, anders afleiding uit datasetnaam, maat en tijdsdeel (“Omzet per maand”).</summary>
    Public Shared Function Titel(ds As DashboardDataset, i As TegelInstelling) As String
        ' An explicitly set title wins, trimmed.
        If Not String.IsNullOrWhiteSpace(i.Titel) Then Return Vt(i.Titel.Trim())
        If ds Is Nothing Then Return Vt("Tegel")
        ' Falls back to the dataset's default measure when the tile's measure is not found; if
        ' neither exists, the dataset name is the base.
        Dim m = If(ds.Maat(i.Maat), ds.Maat(ds.StandaardMaat))
        Dim t = Vt(If(m?.Naam, ds.Naam))
        ' KPI tiles keep only the measure name; every other shape gets a grouping part, using the
        ' dataset's default grouping when the tile has none.
        If i.Vorm <> "kpi" Then
            Dim doel = If(String.IsNullOrEmpty(i.Groep), ds.StandaardGroep, i.Groep)
            Dim deel As String
            If Tijdgroep.IsTijd(doel) Then
                ' For a time grouping the part is the lowercased label paired with that key in
                ' Tijdgroep.Alle.
                deel = Tijdgroep.Alle.Where(Function(x) x.Item1 = doel).Select(Function(x) Vt(x.Item2).ToLowerInvariant()).FirstOrDefault()
            Else
                ' For a field grouping the part is "per" plus the lowercased field name; an
                ' unknown field adds nothing.
                deel = If(ds.Veld(doel) Is Nothing, "", Vt("per ") & Vt(ds.Veld(doel).Naam).ToLowerInvariant())
            End If
            ' A time key that is missing from Tijdgroep.Alle leaves deel as Nothing, which VB
            ' compares equal to "", so nothing is appended.
            If deel <> "" Then t &= " " & deel
        End If
        Return t
    End Function

    ''' <summary>De “over-wat-gaat-dit-cijfer”-regel onder de titel: periode + filters + mijn.</summary>
    Public Shared Function Ondertitel(ds As DashboardDataset, i As TegelInstelling, r As TegelResultaat) As String
        Dim delen As New List(Of String)
        ' The period appears only when the dataset has a date field or the tile sets its own.
        ' "altijd" adds nothing, and "eigen" uses the result's period text, or an empty string
        ' when there is no result.
        If ds IsNot Nothing AndAlso (ds.Datum <> "" OrElse Not String.IsNullOrEmpty(i.DatumVeld)) Then
            If i.Periode <> "altijd" Then delen.Add(If(i.Periode = "eigen", If(r?.PeriodeTekst, ""), Vt(Periodes.Label(i.Periode)).ToLowerInvariant()))
        End If
        ' Filters without values are skipped. Each other filter shows the field name (or the raw
        ' key), an optional "niet", a colon (spaced for French), and its values separated by
        ' commas, with empty values shown as "(leeg)".
        For Each f In i.Filters.Where(Function(x) x.Waarden.Count > 0)
            delen.Add(Vt(If(ds?.Veld(f.Veld)?.Naam, f.Veld)) & If(f.Niet, Vt(" niet"), "") & If(Vertaling.IsFrans, " : ", ": ") & String.Join(", ", f.Waarden.Select(Function(w) If(w = "", Vt("(leeg)"), Vt(w)))))
        Next
        If i.Mijn Then delen.Add(Vt("enkel mijn"))
        ' When nothing else applies, the dataset name is used so the subtitle is not blank;
        ' without a dataset the result is an empty string.
        If delen.Count = 0 AndAlso ds IsNot Nothing Then delen.Add(Vt(ds.Naam))
        Return String.Join(" · ", delen)
    End Function

    ''' <summary>Opent het lijstscherm van het dataset en past de filters van de tegel, en eventueel de aangeklikte staaf of rij,
    ''' toe op de filterbalk van dat scherm.</summary>
    Public Shared Sub OpenLijst(d As Diensten, ds As DashboardDataset, i As TegelInstelling, r As TegelResultaat, index As Integer)
        ' Without an Openen target that has a module key, a click does nothing.
        If ds?.Openen Is Nothing OrElse ds.Openen.ModuleSleutel = "" Then Return
        ' ToonModule is an optional callback; when it is missing or returns no screen, processing
        ' stops.
        Dim doel = d.ToonModule?.Invoke(ds.Openen.ModuleSleutel)
        If doel Is Nothing Then Return
        Dim lijst = TryCast(doel, ILijstScherm)
        If lijst IsNot Nothing Then
            ' A negative LijstKeuze selects the screen's default list tab instead of a specific
            ' list.
            If ds.Openen.LijstKeuze >= 0 Then lijst.ToonLijst(ds.Openen.LijstKeuze, "") Else lijst.ToonLijstTab()
        End If
        ' Without a filter-bar name or a list screen, the screen is only shown and no filters are
        ' applied.
        If ds.Openen.Balk = "" OrElse lijst Is Nothing Then Return
        ' De filters van de tegel met één ingevulde waarde voorinvullen:
        Dim voorVelden As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' Only positive filters with one non-empty value can be prefilled. Negated, multi-value
        ' and empty filters are dropped, as are fields without a LijstVeld. A later filter on the
        ' same list field overwrites an earlier one.
        For Each f In i.Filters.Where(Function(x) Not x.Niet AndAlso x.Waarden.Count = 1 AndAlso x.Waarden(0) <> "")
            Dim lv = ds.Veld(f.Veld)?.LijstVeld
            If Not String.IsNullOrEmpty(lv) Then voorVelden(lv) = f.Waarden(0)
        Next
        ' The chart's Van/Tot carry over only when the tile uses the dataset's own date field (or
        ' none of its own).
        Dim zelfdeDatum = String.IsNullOrEmpty(i.DatumVeld) OrElse i.DatumVeld = ds.Datum
        Dim van As Date?, tot As Date?
        If zelfdeDatum Then van = r?.Van : tot = r?.Tot
        ' Doorklikken op een staaf of rij (niet op ‘overige’):
        If r IsNot Nothing AndAlso index >= 0 AndAlso index < r.Sleutels.Count AndAlso index <> r.OverigeIndex Then
            Dim s = r.Sleutels(index)
            Dim gVeld = If(String.IsNullOrEmpty(i.Groep), ds.StandaardGroep, i.Groep)
            If r.IsTijd Then
                ' Periode-kader: de klik-periode (begrensd tot de periode van de grafiek).
                Dim datum As Date
                ' A time key is parsed as yyyy-MM-dd. The range runs from that date to the day
                ' before the date Tijdgroep.Volgende returns, then both ends are clipped to the
                ' chart's Van/Tot. An unparsable key keeps the chart range.
                If zelfdeDatum AndAlso Date.TryParseExact(s, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, datum) Then
                    Dim volg = Tijdgroep.Volgende(gVeld, datum).AddDays(-1)
                    van = If(r.Van.HasValue AndAlso r.Van.Value > datum, r.Van, datum)
                    tot = If(r.Tot.HasValue AndAlso r.Tot.Value < volg, r.Tot, volg)
                End If
            Else
                ' Categorie: de klik-categorie is als filter uitgedrukt.
                Dim lv = ds.Veld(gVeld)?.LijstVeld
                ' The clicked category becomes the value for the grouping field's list field,
                ' overriding any tile filter on that same field.
                If Not String.IsNullOrEmpty(lv) AndAlso s <> "" Then voorVelden(lv) = s
            End If
        End If
        ' With nothing to prefill and no dates, the screen stays as it was shown.
        If voorVelden.Count = 0 AndAlso Not van.HasValue AndAlso Not tot.HasValue Then Return
        Dim balk = ds.Openen.Balk
        ' Posted at Background priority, so it runs after the current work on the UI thread. An
        ' Async Sub has no caller to observe errors, so exceptions are caught and logged here.
        ' Period mode "eigen" is passed only when at least one date bound exists.
        Avalonia.Threading.Dispatcher.UIThread.Post(
            Async Sub()
                Try
                    Await Lijstfilterbalk.VraagToepassenAsync(doel, balk, voorVelden, If(van.HasValue OrElse tot.HasValue, "eigen", ""), van, tot, Nothing, Nothing)
                Catch ex As Exception
                    Foutvanger.Schrijf(ex, "Dashboard: lijst openen")
                End Try
            End Sub, Avalonia.Threading.DispatcherPriority.Background)
    End Sub


    ''' <summary>Bouwt de grafiek-weergave op basis van het resultaat.</summary>
    Public Shared Function Inhoud(ds As DashboardDataset, i As TegelInstelling, r As TegelResultaat, hoogte As Double, klik As Action(Of Integer)) As Control
        ' Series n uses kleuren(n Mod count), so the palette wraps once there are more series than
        ' colours; index 0 is the tile's own colour when one is set.
        Dim kleuren = Kleurenreeks(i.Kleur)
        Dim kort = Function(v As Double) OpmaakKort(r.Formaat, v)

        Select Case i.Vorm
            Case "kpi" : Return Kerncijfer(i, r, hoogte, kleuren(0))

            Case "lijn"
                ' With no labels, an empty card is returned instead of an axis with no points.
                If r.Labels.Count = 0 Then Return Kaart.Leeg("Niets in deze periode.", "kalender")
                Dim reeksen = r.Reeksen.Select(Function(x, n) (x.Naam, kleuren(n Mod kleuren.Count), CType(x.Waarden, IList(Of Double)))).ToList()
                Dim legenda As New List(Of (String, String, Double))
                ' A target line is added only when Doel is set and not zero.
                If i.Doel.HasValue AndAlso i.Doel.Value <> 0 Then legenda.Add(("Doel", "#D64545", i.Doel.Value))
                Dim metLegenda = r.Reeksen.Count > 1 OrElse legenda.Count > 0
                ' Room is kept for the legend (26, or 4 without one), with a minimum chart height
                ' of 60.
                Dim grafiek = Lijngrafiek.Maak(r.Labels, reeksen, legenda, kort, Math.Max(60, hoogte - If(metLegenda, 26, 4)))
                ' A single series without a target needs no legend, so that child of the returned
                ' panel is hidden.
                If Not metLegenda Then DirectCast(grafiek, StackPanel).Children(1).IsVisible = False
                Return grafiek

            Case "staaf"
                If r.Labels.Count = 0 Then Return Kaart.Leeg("Niets in deze periode.", "kalender")
                Dim reeksen = r.Reeksen.Select(Function(x, n) (x.Naam, kleuren(n Mod kleuren.Count), CType(x.Waarden, IList(Of Double)))).ToList()
                ' Bars are stacked only when no series split is configured and the result still
                ' holds several series.
                Dim gestapeld = String.IsNullOrEmpty(i.Reeks) AndAlso r.Reeksen.Count > 1
                Dim metLegenda = r.Reeksen.Count > 1
                ' Subtracts 22 plus 30 for a legend (or 4 without one), with a minimum height of
                ' 50.
                Dim grafiek = Staafgrafiek.Maak(r.Labels, reeksen, kort, Math.Max(50, hoogte - 22 - If(metLegenda, 30, 4)), klik, gestapeld, r.Voluit)
                If Not metLegenda Then DirectCast(grafiek, StackPanel).Children(3).IsVisible = False
                Return grafiek

            Case "balk"
                ' Horizontal bars use only the first series; a label without a matching value
                ' shows 0.
                Dim waarden = If(r.Reeksen.Count > 0, r.Reeksen(0).Waarden, New List(Of Double))
                Dim balken = Balkenlijst.Maak(r.Labels.Select(Function(l, n) (l, If(n < waarden.Count, waarden(n), 0.0), "")).ToList(), kleuren(0), Function(v) Opmaak(r.Formaat, v), klik)
                Return New ScrollViewer With {.Content = balken, .MaxHeight = hoogte, .HorizontalScrollBarVisibility = Avalonia.Controls.Primitives.ScrollBarVisibility.Disabled, .Padding = New Thickness(0, 0, 12, 0)}

            Case "ring"
                Dim waarden = If(r.Reeksen.Count > 0, r.Reeksen(0).Waarden, New List(Of Double))
                ' The "other" slice gets the last, fixed palette colour. The diameter is clamped
                ' to 80–150: a height of 200 gives 150, and 60 gives 80. The Viewbox can shrink
                ' the ring but never enlarges it.
                Dim ring = Ringgrafiek.Maak(r.Labels.Select(Function(l, n) (l, If(n = r.OverigeIndex, "#B8C0CA", kleuren(n Mod kleuren.Count)), If(n < waarden.Count, waarden(n), 0.0))).ToList(), Function(v) OpmaakKort(r.Formaat, v), "samen", klik, Math.Max(80, Math.Min(150, hoogte - 10)))
                Return New Viewbox With {.Child = ring, .Stretch = Avalonia.Media.Stretch.Uniform, .StretchDirection = Avalonia.Media.StretchDirection.DownOnly, .HorizontalAlignment = Avalonia.Layout.HorizontalAlignment.Left, .MaxHeight = hoogte}

            Case Else
                ' Every other shape, including an unknown one, falls back to the table.
                Return Tabel(ds, i, r, hoogte, klik)
        End Select
    End Function

    ''' <summary>
    ''' Shows the total, or 0 when Totaal is null, with a smaller font below a height of 90, then an
    ''' optional comparison line and a sparkline.
    ''' </summary>
    Private Shared Function Kerncijfer(i As TegelInstelling, r As TegelResultaat, hoogte As Double, kleur As String) As Control
        Dim stapel As New StackPanel With {.Spacing = 2}
        Dim waarde = r.Totaal.GetValueOrDefault()
        stapel.Children.Add(New TextBlock With {.Text = Opmaak(r.Formaat, waarde), .FontSize = If(hoogte < 90, 22, 28), .FontWeight = Avalonia.Media.FontWeight.SemiBold, .Foreground = Thema.Borstel("#1F2933"), .FontFeatures = Kolom.Tabulair})
        If r.Vergelijking IsNot Nothing Then
            Dim v = r.Vergelijking.Value
            Dim tekst As String, kl As String
            If i.Vergelijk = "doel" Then
                ' In target mode the value is a percentage of the target, and a target of 0 gives
                ' 0. Example: 45 of 60 is 75 %, below the 80 % tier, so it gets the third colour.
                ' For "less is better" measures there are only two outcomes, with at most 100 %
                ' counting as good.
                Dim procent = If(v = 0, 0.0, waarde / v * 100)
                tekst = VtF($"{procent.ToString("N0", Nl)} % van het doel ({Opmaak(r.Formaat, v)})")
                kl = If(procent >= 100, "#2F855A", If(procent >= 80, "#B7791F", "#C53030"))
                If MeerIsSlecht(i.Maat) Then kl = If(procent <= 100, "#2F855A", "#C53030")
            Else
                ' The percentage is left empty when the comparison value is about zero; the text
                ' then shows the absolute difference in the measure's format. Example: 120 against
                ' 100 gives a difference of 20 and "▲ 20 %".
                Dim versch = waarde - v, procent = If(Math.Abs(v) < 0.005, CType(Nothing, Double?), versch / Math.Abs(v) * 100)
                Dim pijl = If(Math.Abs(versch) < 0.005, "＝", If(versch > 0, "▲", "▼"))
                ' The comparison name is cut at its first " (" for the label, and the full name
                ' goes into the tooltip.
                tekst = VtF($"{pijl} {If(procent.HasValue, Math.Abs(procent.Value).ToString("N0", Nl) & " %", Opmaak(r.Formaat, Math.Abs(versch)))} t.o.v. {Vt(r.VergelijkNaam.Split(New String() {" ("}, StringSplitOptions.None)(0))} ({Opmaak(r.Formaat, v)})")
                ' Good means growth for a "more is better" measure, or a decline for a "less is
                ' better" one; a difference near zero gets the neutral colour.
                Dim goed = (versch >= 0) = Not MeerIsSlecht(i.Maat)
                kl = If(Math.Abs(versch) < 0.005, "#5F6773", If(goed, "#2F855A", "#C53030"))
            End If
            Dim lb As New TextBlock With {.Text = tekst, .FontSize = 12, .Foreground = Thema.Borstel(kl), .TextWrapping = Avalonia.Media.TextWrapping.Wrap}
            ToolTip.SetTip(lb, VtF($"Vergeleken met {r.VergelijkNaam}."))
            stapel.Children.Add(lb)
        ElseIf r.PeriodeTekst <> "" Then
            stapel.Children.Add(New TextBlock With {.Text = r.PeriodeTekst, .FontSize = 12, .Foreground = Thema.Borstel("#5F6773")})
        End If
        ' Het verloop enkel als er waarden zijn en de hoogte het toelaat.
        Dim beschikbaar = hoogte - If(hoogte < 90, 30, 38) - 20
        If r.Verloop.Count > 1 AndAlso r.Verloop.Any(Function(x) Math.Abs(x) > 0.000001) AndAlso beschikbaar >= 18 Then
            stapel.Children.Add(New Verlooplijn With {.Waarden = r.Verloop, .Kleur = kleur, .Height = Math.Min(60, beschikbaar), .Margin = New Thickness(0, 6, 0, 0)})
        End If
        Return stapel
    End Function

    Private Shared Function Tabel(ds As DashboardDataset, i As TegelInstelling, r As TegelResultaat, hoogte As Double, klik As Action(Of Integer)) As Control
        If r.Labels.Count = 0 Then Return Kaart.Leeg("Niets om te tonen.", "zoeken")
        ' One star column for labels, one Auto column per series, and an extra share column when
        ' Totaal is not zero: two series with a total give "*,Auto,Auto,Auto".
        Dim rooster As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*" & String.Concat(r.Reeksen.Select(Function(x) ",Auto")) & If(r.Totaal.GetValueOrDefault() <> 0, ",Auto", ""))}
        Dim metAandeel = r.Totaal.GetValueOrDefault() <> 0
        Dim hoofd = Function(tekst As String, kolomNr As Integer, rechts As Boolean)
                        Dim h As New TextBlock With {.Text = tekst, .FontSize = 11, .FontWeight = Avalonia.Media.FontWeight.SemiBold, .Foreground = Thema.Borstel("#5F6773"), .Margin = New Thickness(If(kolomNr = 0, 0, 14), 0, 0, 4), .TextAlignment = If(rechts, Avalonia.Media.TextAlignment.Right, Avalonia.Media.TextAlignment.Left), .HorizontalAlignment = If(rechts, Avalonia.Layout.HorizontalAlignment.Right, Avalonia.Layout.HorizontalAlignment.Left)}
                        Grid.SetColumn(h, kolomNr) : rooster.Children.Add(h)
                        Return h
                    End Function
        ' Row 0 holds the headers, so each data row k sits in grid row k + 1.
        rooster.RowDefinitions.Add(New RowDefinition(GridLength.Auto))
        Dim groep = If(String.IsNullOrEmpty(i.Groep), ds?.StandaardGroep, i.Groep)
        hoofd(If(Tijdgroep.IsTijd(groep), "Periode", If(ds?.Veld(groep)?.Naam, "")), 0, False)
        For k = 0 To r.Reeksen.Count - 1 : hoofd(r.Reeksen(k).Naam, k + 1, True) : Next
        If metAandeel Then hoofd("Aandeel", r.Reeksen.Count + 1, True)

        For k = 0 To r.Labels.Count - 1
            rooster.RowDefinitions.Add(New RowDefinition(GridLength.Auto))
            ' A per-iteration copy, captured by the click handler so that each band reports its
            ' own row index.
            Dim rij = k
            ' The alternating band spans all columns and is the click target; the text cells below
            ' set IsHitTestVisible to False so presses reach the band.
            Dim band As New Border With {.Background = Thema.Borstel(If(rij Mod 2 = 0, "#F7F9FB", "#FFFFFF")), .Margin = New Thickness(-4, 0)}
            Grid.SetRow(band, rij + 1) : Grid.SetColumnSpan(band, rooster.ColumnDefinitions.Count) : rooster.Children.Add(band)
            If klik IsNot Nothing Then
                band.Cursor = New Avalonia.Input.Cursor(Avalonia.Input.StandardCursorType.Hand)
                AddHandler band.PointerPressed, Sub(s, e) klik.Invoke(rij)
            End If

            Dim lb As New TextBlock With {.Text = r.Labels(rij), .FontSize = 12, .TextTrimming = Avalonia.Media.TextTrimming.CharacterEllipsis, .Margin = New Thickness(0, 3), .IsHitTestVisible = False}
            Grid.SetRow(lb, rij + 1) : rooster.Children.Add(lb)

            For n = 0 To r.Reeksen.Count - 1
                ' The first series uses Formaat; every later series uses Formaat2.
                Dim formaat = If(n = 0, r.Formaat, r.Formaat2)
                Dim cel As New TextBlock With {.Text = Opmaak(formaat, r.Reeksen(n).Waarden(rij)), .FontSize = 12, .Margin = New Thickness(14, 3, 0, 3), .HorizontalAlignment = Avalonia.Layout.HorizontalAlignment.Right, .FontFeatures = Kolom.Tabulair, .IsHitTestVisible = False}
                Grid.SetRow(cel, rij + 1) : Grid.SetColumn(cel, n + 1) : rooster.Children.Add(cel)
            Next

            If metAandeel Then
                ' The share is the first series' value divided by Totaal: 30 of 200 gives "15 %".
                ' Totaal is known to be non-zero here because metAandeel checks it.
                Dim aandeel = r.Reeksen(0).Waarden(rij) / r.Totaal.Value * 100
                Dim cel As New TextBlock With {.Text = aandeel.ToString("N0", Nl) & " %", .FontSize = 12, .Margin = New Thickness(14, 3, 0, 3), .HorizontalAlignment = Avalonia.Layout.HorizontalAlignment.Right, .Foreground = Thema.Borstel("#5F6773"), .IsHitTestVisible = False}
                Grid.SetRow(cel, rij + 1) : Grid.SetColumn(cel, r.Reeksen.Count + 1) : rooster.Children.Add(cel)
            End If
        Next
        ' The table scrolls vertically within the given height; horizontal scrolling is disabled,
        ' so long labels are cut off with an ellipsis instead.
        Return New ScrollViewer With {.Content = rooster, .MaxHeight = hoogte, .HorizontalScrollBarVisibility = Avalonia.Controls.Primitives.ScrollBarVisibility.Disabled, .Padding = New Thickness(4, 0, 12, 0)}
    End Function
End Class
