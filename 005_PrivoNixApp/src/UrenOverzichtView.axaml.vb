' Shows one month of hours for all employees and exports it. The constructor builds the header and
' the month bar, then posts LaadAsync. LaadAsync fetches a MaandUren into _data, refills the group
' filter and calls Toon. Toon shows either the month grid (ToonMaand) or one employee's detail
' (ToonMedewerker), depending on _medewerker. Getoond applies the group filter and the name
' search, and the grid, the PDF cards and the Excel workbook all use it, so they all follow what
' is on screen. The counters _laadNummer and _geladenNummer make sure only the newest load is
' applied, even when several are running at once.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Platform.Storage
Imports Avalonia.Threading
Imports PrivoNix.Uren
Imports PrivoNix.Afdrukken

''' <summary>
''' Urenoverzicht: één maand, alle medewerkers in de rijen, per dag hun
''' uren en per looncode de som. Een medewerker openen of op een project
''' klikken geeft meer detail; Excel en PDF gelden voor de getoonde medewerkers.
''' </summary>
Public Class UrenOverzichtView
    Inherits UserControl

    ''' <summary>
    ''' Supplies navigation (Ga, GaMetTerug, NeemTerug), the month data source and the price
    ''' visibility switches.
    ''' </summary>
    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' The control returned by NeemTerug when this view was built. If it is Nothing, the back
    ''' button opens a new UrenView instead.
    ''' </summary>
    Private ReadOnly _terugNaar As Control
    ''' <summary>
    ''' The year and month last requested. During a load they can run ahead of _data, and LaadAsync
    ''' sets them back to _data's month if the load fails.
    ''' </summary>
    Private _jaar As Integer
    Private _maand As Integer
    ''' <summary>
    ''' The last month that was loaded and applied. It stays Nothing until the first load succeeds,
    ''' so the display and export methods return early or depend on it being set.
    ''' </summary>
    Private _data As MaandUren
    ''' <summary>
    ''' Zero means the month grid is shown; any other value is the id of the employee whose detail
    ''' is shown.
    ''' </summary>
    Private _medewerker As Integer
    ''' <summary>
    ''' Goes up by one on every load. A response is only applied if its number still equals this
    ''' value, so a slow earlier request cannot overwrite a month requested later.
    ''' </summary>
    Private _laadNummer As Integer
    ''' <summary>
    ''' The number of the last load that was applied. ExportNaarAsync compares it with _laadNummer
    ''' to detect a load that failed or was overtaken.
    ''' </summary>
    Private _geladenNummer As Integer
    Private ReadOnly _maandTekst As TextBlock = Kaart.CreateTextBlock("", "SectionTitle")
    Private ReadOnly _filter As New ComboBox With {.MinWidth = 220}
    Private ReadOnly _zoek As New TextBox With {.Watermark = "naam zoeken…", .Width = 180}
    Private ReadOnly _inhoud As New ContentControl
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")

    ''' <summary>
    ''' Culture used for numbers and file dates, giving a decimal comma and dot thousands: 1234.56
    ''' with "#,##0.#" becomes "1.234,6".
    ''' </summary>
    Private Shared ReadOnly Be As System.Globalization.CultureInfo = System.Globalization.CultureInfo.GetCultureInfo("nl-BE")

    ''' <summary>
    ''' True when cost prices are hidden or personnel prices are not to be shown. It removes the
    ''' cost tooltip, the Kost column, the cost summary and the Excel cost cells; sales figures stay
    ''' visible.
    ''' </summary>
    Private ReadOnly Property GeenLoon As Boolean
        Get
            Return _diensten.KostprijzenVerborgen OrElse Not _diensten.PersoneelsprijzenTonen
        End Get
    End Property

    ''' <summary>
    ''' A year of 0 means the current month. A nonzero year needs a month from 1 to 12, because New
    ''' Date throws for any other value.
    ''' </summary>
    Public Sub New(ByVal diensten As Diensten, Optional ByVal jaar As Integer = 0,
                   Optional ByVal maand As Integer = 0)
        _diensten = diensten
        _terugNaar = diensten.NeemTerug()

        ' Subtracting Day − 1 days gives the first of the month: on the 17th, AddDays(−16) lands
        ' on the 1st.
        Dim startpunt = If(jaar <> 0, New Date(jaar, maand, 1),
                           Date.Today.AddDays(-Date.Today.Day + 1))
        _jaar = startpunt.Year
        _maand = startpunt.Month

        ' The label shows whether Back returns to the saved control or to the general hours view.
        Dim terug As New Button With {.Content = If(_terugNaar IsNot Nothing, "← Terug", "← Uren"),
            .VerticalAlignment = VerticalAlignment.Top, .Margin = New Thickness(0, 0, 12, 0)}
        terug.Classes.Add("Terug")
        AddHandler terug.Click, Sub() _diensten.Ga(If(_terugNaar, New UrenView(_diensten, Nothing)))

        Dim titel As New StackPanel With {.Spacing = 4}
        titel.Children.Add(Kaart.CreateTextBlock("Urenoverzicht", "PageTitle"))
        Dim ondertitel As TextBlock = Kaart.CreateTextBlock("Per maand alle medewerkers met hun uren per dag en de totalen per looncode. " &
            "Klik op een naam voor de details, op een project voor wie er werkte.", "PageSubtitle")
        ondertitel.TextWrapping = TextWrapping.Wrap
        titel.Children.Add(ondertitel)

        Dim excel As New Button With {.Content = "Excel…"}
        excel.Classes.Add("Secondary")
        ToolTip.SetTip(excel, "De maand naar Excel: raster, alle lijnen en per project.")
        ' Async Sub handlers have no caller to report to. ExcelAsync and PdfAsync catch their own
        ' errors after the save dialog and show them in _melding.
        AddHandler excel.Click, Async Sub(s, e) Await ExcelAsync()
        Dim pdf As New Button With {.Content = "Maandkaarten (PDF)…"}
        pdf.Classes.Add("Primary")
        ToolTip.SetTip(pdf, "Per medewerker een maandkaart om af te tekenen (de getoonde medewerkers, één pagina elk).")
        AddHandler pdf.Click, Async Sub(s, e) Await PdfAsync()
        Dim knoppen As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8, .VerticalAlignment = VerticalAlignment.Top}
        knoppen.Children.Add(excel)
        knoppen.Children.Add(pdf)

        Dim kopGrid As New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,*,Auto"), .Margin = New Thickness(0, 0, 0, 10)}
        kopGrid.Children.Add(terug)
        Grid.SetColumn(titel, 1)
        kopGrid.Children.Add(titel)
        Grid.SetColumn(knoppen, 2)
        kopGrid.Children.Add(knoppen)

        Dim vorige As New Button With {.Content = "◀"}
        vorige.Classes.Add("Secondary")
        AddHandler vorige.Click, Async Sub(s, e) Await NaarAsync(-1)
        Dim volgende As New Button With {.Content = "▶"}
        volgende.Classes.Add("Secondary")
        AddHandler volgende.Click, Async Sub(s, e) Await NaarAsync(1)
        Dim maandbalk As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8, .Margin = New Thickness(0, 0, 0, 10)}
        _maandTekst.MinWidth = 170
        For Each onderdeel As Control In New Control() {vorige, _maandTekst, volgende, _filter, _zoek}
            onderdeel.VerticalAlignment = VerticalAlignment.Center
            maandbalk.Children.Add(onderdeel)
        Next
        _melding.VerticalAlignment = VerticalAlignment.Center
        maandbalk.Children.Add(_melding)
        ' Changing the group or the search text only redraws from _data, without a reload. Toon
        ' does nothing while no month is loaded.
        AddHandler _filter.SelectionChanged, Sub() Toon()
        AddHandler _zoek.TextChanged, Sub() Toon()

        ' Three rows: the header, the month bar, and the content, which takes all remaining
        ' height.
        Dim raam As New Grid With {.RowDefinitions = New RowDefinitions("Auto,Auto,*")}
        raam.Children.Add(kopGrid)
        Grid.SetRow(maandbalk, 1)
        raam.Children.Add(maandbalk)
        Grid.SetRow(_inhoud, 2)
        raam.Children.Add(_inhoud)
        Me.Content = raam

        ' The first load is queued on the UI thread rather than awaited in the constructor, so it
        ' runs after construction and can update the controls directly.
        Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

    ''' <summary>De medewerkers die nu in beeld zijn na groep en zoekterm.</summary>
    Private Function Getoond() As List(Of (Id As Integer, Naam As String))
        ' Before the first load there is nobody to show, so the exports and the PDF find an empty
        ' list.
        If _data Is Nothing Then Return New List(Of (Id As Integer, Naam As String))
        Dim rijen As IEnumerable(Of (Id As Integer, Naam As String)) = _data.Medewerkers
        ' Index 0 is "Alle medewerkers", and index n maps to Ploegen(n − 1), in the same order
        ' LaadAsync builds the list. The bound check ignores an index that does not fit the
        ' current Ploegen.
        If _filter.SelectedIndex > 0 AndAlso _filter.SelectedIndex - 1 < _data.Ploegen.Count Then
            Dim ploeg = _data.Ploegen(_filter.SelectedIndex - 1).Medewerkers
            rijen = rijen.Where(Function(m) ploeg.Contains(m.Id))
        End If
        ' Text can be Nothing, so it is replaced by an empty string before trimming.
        Dim term As String = If(_zoek.Text, "").Trim()
        ' Case-insensitive substring match anywhere in the name: "jan" matches both "Jansen" and
        ' "Van Jan".
        If term <> "" Then rijen = rijen.Where(Function(m) m.Naam.IndexOf(term, StringComparison.OrdinalIgnoreCase) >= 0)
        ' The result is turned into a list so callers can count and loop over it several times; it
        ' keeps the order of _data.Medewerkers.
        Return rijen.Select(Function(m) (m.Id, m.Naam)).ToList()
    End Function

    ''' <summary>
    ''' The single redraw entry point, called by the filter, the search, the name buttons, the back
    ''' button and LaadAsync.
    ''' </summary>
    Private Sub Toon()
        If _data Is Nothing Then Return
        If _medewerker <> 0 Then
            ToonMedewerker(_medewerker)
        Else
            ToonMaand()
        End If
    End Sub

    ''' <summary>Eén cel van het rooster; de marge laat een smalle rand open.</summary>
    Private Shared Function Vak(ByVal tekst As String, ByVal achter As String, ByVal voor As String,
                                 Optional ByVal vet As Boolean = False,
                                 Optional ByVal rechts As Boolean = False) As Border
        ' The 1-pixel margin leaves a thin gap around each cell, which shows as grid lines between
        ' the coloured backgrounds.
        Return New Border With {.Background = Thema.Borstel(achter), .Margin = New Thickness(1),
            .Padding = New Thickness(3, 4), .MinHeight = 26,
            .Child = New TextBlock With {.Text = tekst, .FontSize = 12,
                .Foreground = Thema.Borstel(voor),
                .FontWeight = If(vet, FontWeight.SemiBold, FontWeight.Normal),
                .VerticalAlignment = VerticalAlignment.Center,
                .HorizontalAlignment = If(rechts, HorizontalAlignment.Right, HorizontalAlignment.Center)}}
    End Function

#Region "Maandoverzicht"

    ''' <summary>
    ''' Rebuilds the whole month view on every call. The KPIs, day totals, wage-code totals and
    ''' project list use only lines of employees in Getoond.
    ''' </summary>
    Private Sub ToonMaand()
        Dim m = _data
        Dim getoond = Me.Getoond()
        Dim looncodes = m.GebruikteLooncodes()

        Dim inhoud As New StackPanel With {.Spacing = 10}

        ' Bovenaan een paar kpi's voor de hele maand.
        Dim lijnen = m.Lijnen.Where(Function(l) getoond.Any(Function(w) w.Id = l.MedewerkerId)).ToList()
        ' Absence hours are lines whose wage code has a non-empty SoortAfwezig. "Gewerkt" is the
        ' total minus these.
        Dim afwezig = lijnen.Where(Function(l) m.SoortAfwezig(l.Looncode) <> "").Sum(Function(l) l.Uren)
        Dim kpis As New Primitives.UniformGrid With {.Columns = 4, .Margin = New Thickness(0, 0, -12, 0)}
        kpis.Children.Add(Kaart.KpiCard("Uren", lijnen.Sum(Function(l) l.Uren).ToString("#,##0.#", Be),
            VertaalFuncties.VtF($"{getoond.Count} medewerkers"),
            "Alle uren van de maand, ook afwezigheden.", "#5F6773", "#0A72C2"))
        ' Lines without a ProjectId are left out of the project count.
        kpis.Children.Add(Kaart.KpiCard("Gewerkt", (lijnen.Sum(Function(l) l.Uren) - afwezig).ToString("#,##0.#", Be),
            VertaalFuncties.VtF($"{lijnen.Select(Function(l) l.ProjectId).Where(Function(x) x <> "").Distinct().Count()} projecten"),
            "Uren zonder verlof, ziekte en feestdagen.", "#5F6773", "#81C019"))
        kpis.Children.Add(Kaart.KpiCard("Afwezig", afwezig.ToString("#,##0.#", Be),
            "verlof, ziek, feestdag", "Uren met een afwezigheidslooncode.", "#5F6773", "#B8C0CA"))
        ' The sum of Ontbrekend for the shown employees; the card turns red when it is above zero.
        Dim ontbrekend = getoond.Sum(Function(m2) m.Ontbrekend(m2.Id))
        kpis.Children.Add(Kaart.KpiCard("Werkdagen zonder uren", ontbrekend.ToString(),
            "tot vandaag", "Werkdagen (geen weekend of feestdag) zonder enige urenlijn.",
            If(ontbrekend > 0, "#C53030", "#5F6773"), "#D64545"))
        inhoud.Children.Add(kpis)

        Dim g As New Grid()
        ' Column widths are 190 for the name, 34 per day, 70 per wage code, 70 for the total and
        ' 50 for "Leeg". A 30-day month with 3 codes gives 36 columns, with the total at index 34
        ' (Dagen+1+3) and Leeg at 35.
        Dim kolommen As New List(Of String) From {"190"}
        For d = 1 To m.Dagen : kolommen.Add("34") : Next
        For Each lc In looncodes : kolommen.Add("70") : Next
        kolommen.Add("70") : kolommen.Add("50")
        g.ColumnDefinitions = New ColumnDefinitions(String.Join(",", kolommen))
        ' Row 0 is the header; employee rows start at 1.
        g.RowDefinitions.Add(New RowDefinition(GridLength.Auto))

        For d = 0 To m.Dagen - 1
            Dim dag = m.Eerste.AddDays(d)
            ' A two-letter weekday above the day number. Substring(0, 2) needs DagKort to return
            ' at least two characters.
            Dim kopCel = Vak($"{UrenTaal.DagKort(dag).Substring(0, 2)}{Environment.NewLine}{dag.Day}",
                If(m.IsWerkdag(dag), "#F3F5F8", "#E6E9EE"), "#4B5563", True)
            ' On a holiday the header cell shows the holiday name as its tooltip.
            If m.Feestdagen.ContainsKey(dag) Then ToolTip.SetTip(kopCel, m.Feestdagen(dag))
            Grid.SetColumn(kopCel, d + 1)
            g.Children.Add(kopCel)
        Next
        For c = 0 To looncodes.Count - 1
            Dim lcCel = Vak(Kort(LcNaam(looncodes(c))), "#F3F5F8", "#4B5563", True)
            ToolTip.SetTip(lcCel, LcNaam(looncodes(c)))
            Grid.SetColumn(lcCel, m.Dagen + 1 + c)
            g.Children.Add(lcCel)
        Next
        Dim totaal = Vak("Totaal", "#F3F5F8", "#1F2937", True)
        Grid.SetColumn(totaal, m.Dagen + 1 + looncodes.Count)
        g.Children.Add(totaal)
        Dim leeg = Vak("Leeg", "#F3F5F8", "#9B2C2C", True)
        ToolTip.SetTip(leeg, "Werkdagen tot vandaag zonder uren")
        Grid.SetColumn(leeg, m.Dagen + 2 + looncodes.Count)
        g.Children.Add(leeg)

        ' Eén rij per medewerker; een klik opent de detailweergave.
        Dim rij = 1
        ' One grid row per shown employee, in Getoond order, starting below the header.
        For Each mw In getoond
            g.RowDefinitions.Add(New RowDefinition(GridLength.Auto))
            ' Copied into a local that the name and day-cell handlers capture, so each click opens
            ' this row's employee.
            Dim mwId = mw.Id
            Dim naam As New Button With {.Content = mw.Naam, .HorizontalAlignment = HorizontalAlignment.Stretch,
                .HorizontalContentAlignment = HorizontalAlignment.Left, .Padding = New Thickness(6, 1),
                .MinHeight = 0, .Margin = New Thickness(0, 1, 4, 1)}
            naam.Classes.Add("Secondary")
            AddHandler naam.Click, Sub()
                                       Me._medewerker = mwId
                                       Toon()
                                   End Sub
            Grid.SetRow(naam, rij)
            g.Children.Add(naam)

            For d = 0 To m.Dagen - 1
                Dim dag = m.Eerste.AddDays(d)
                ' Cel gives the text for one employee and day; the single letters V, Z, F and A
                ' mark absences.
                Dim tekst = m.Cel(mw.Id, dag)
                Dim achter = If(m.IsWerkdag(dag), "#FFFFFF", "#EEF0F3")
                Dim voorzijde = "#1F2937"
                ' Absence letters get blue. An empty cell on a working day up to today gets red.
                ' Empty future days and non-working days keep their plain background.
                If tekst = "V" OrElse tekst = "Z" OrElse tekst = "F" OrElse tekst = "A" Then
                    achter = "#DCE9FB" : voorzijde = "#1E4F99" ' verlof, ziek, feestdag, andere afwezigheid
                ElseIf tekst = "" AndAlso m.IsWerkdag(dag) AndAlso dag <= Date.Today Then
                    achter = "#FCE3E3"
                End If
                ' Single-character texts (the absence letters) go through VertaalFuncties.Vt with
                ' context "urencel"; longer texts are shown unchanged.
                Dim blok = Vak(If(tekst.Length = 1, VertaalFuncties.Vt(tekst, "urencel"), tekst), achter, voorzijde)
                Dim datum = dag
                ToolTip.SetTip(blok, DagTip(mw.Id, mw.Naam, datum))
                blok.Cursor = New Cursor(StandardCursorType.Hand)
                ' Clicking a day cell opens that employee's week at that date, with this view as
                ' the return target.
                AddHandler blok.PointerPressed, Sub() _diensten.GaMetTerug(Function() New UrenWeekView(_diensten, mwId, datum), Me)
                Grid.SetRow(blok, rij)
                Grid.SetColumn(blok, d + 1)
                g.Children.Add(blok)
            Next

            ' Hours per wage code for this employee. A missing or zero value gives a blank cell,
            ' and the row total adds up all codes, absences included.
            Dim regel = m.PerLooncode(mw.Id)
            For c = 0 To looncodes.Count - 1
                Dim waarde As Double
                Dim blok = Vak(If(regel.TryGetValue(looncodes(c), waarde) AndAlso waarde <> 0,
                    waarde.ToString("0.##", Be), ""), "#FAFBFC", "#1F2937", False, True)
                Grid.SetRow(blok, rij)
                Grid.SetColumn(blok, m.Dagen + 1 + c)
                g.Children.Add(blok)
            Next
            Dim uren = regel.Values.Sum()
            Dim totaalBlok = Vak(uren.ToString("0.##", Be), "#F3F5F8", "#1F2937", True, True)
            Grid.SetRow(totaalBlok, rij)
            Grid.SetColumn(totaalBlok, m.Dagen + 1 + looncodes.Count)
            g.Children.Add(totaalBlok)
            ' A count of zero is shown as an empty, uncoloured cell.
            Dim tekort = m.Ontbrekend(mw.Id)
            Dim lege = Vak(If(tekort = 0, "", tekort.ToString()), If(tekort = 0, "#FAFBFC", "#FCE3E3"), "#9B2C2C", True, True)
            Grid.SetRow(lege, rij)
            Grid.SetColumn(lege, m.Dagen + 2 + looncodes.Count)
            g.Children.Add(lege)
            rij += 1
        Next

        ' Totaalrij onderaan: een vak per dag, per looncode en een totaal.
        g.RowDefinitions.Add(New RowDefinition(GridLength.Auto))
        ' The last row totals the filtered lines per day and per wage code, so it matches the rows
        ' above it.
        Dim totaalVak = Vak("Totaal", "#F3F5F8", "#1F2937", True)
        Grid.SetRow(totaalVak, rij)
        g.Children.Add(totaalVak)
        For d = 0 To m.Dagen - 1
            Dim dag = m.Eerste.AddDays(d)
            ' A day with no hours shows an empty cell rather than 0.
            Dim uren = lijnen.Where(Function(l) l.Datum = dag).Sum(Function(l) l.Uren)
            Dim dagCel = Vak(If(uren = 0, "", uren.ToString("0.#", Be)), "#F3F5F8", "#1F2937", True)
            Grid.SetRow(dagCel, rij)
            Grid.SetColumn(dagCel, d + 1)
            g.Children.Add(dagCel)
        Next
        For c = 0 To looncodes.Count - 1
            Dim code = looncodes(c)
            Dim uren = lijnen.Where(Function(l) l.Looncode = code).Sum(Function(l) l.Uren)
            Dim lcCel = Vak(uren.ToString("0.##", Be), "#F3F5F8", "#1F2937", True, True)
            Grid.SetRow(lcCel, rij)
            Grid.SetColumn(lcCel, m.Dagen + 1 + c)
            g.Children.Add(lcCel)
        Next
        ' The grand total over all filtered lines, in the total column.
        Dim totaalAlles = Vak(lijnen.Sum(Function(l) l.Uren).ToString("0.##", Be), "#E6E9EE", "#1F2937", True, True)
        Grid.SetRow(totaalAlles, rij)
        Grid.SetColumn(totaalAlles, m.Dagen + 1 + looncodes.Count)
        g.Children.Add(totaalAlles)

        ' Scrolls horizontally because days plus wage codes can be wider than the window.
        Dim scrol As New ScrollViewer With {.Content = g, .HorizontalScrollBarVisibility = Primitives.ScrollBarVisibility.Auto}
        Dim kaartje As New Border With {.Child = scrol, .Padding = New Thickness(8)}
        kaartje.Classes.Add("Card")
        inhoud.Children.Add(kaartje)
        Dim legende As TextBlock = Kaart.CreateTextBlock("V verlof · Z ziek · F feestdag · A andere afwezigheid · " &
            "rood = werkdag zonder uren · klik op een dag om de week te openen", "Muted")
        inhoud.Children.Add(legende)

        Dim perProject As List(Of (ProjectId As String, Naam As String, Uren As Double, Kost As Double, Verkoop As Double)) =
            m.PerProject(0).Where(Function(p) getoond.Count = m.Medewerkers.Count OrElse True).ToList()
        ' The project list is rebuilt from the filtered lines. Lines are grouped by ProjectId, the
        ' first non-empty project name is used, cost includes km cost, and projects are sorted by
        ' hours, highest first.
        perProject = lijnen.GroupBy(Function(l) l.ProjectId).
            Select(Function(gp) (gp.Key, If(gp.Select(Function(z) z.ProjectNaam).FirstOrDefault(Function(z) z <> ""), ""),
                               gp.Sum(Function(z) z.Uren), gp.Sum(Function(z) z.TotaalKost + z.TotaalKmKost),
                               gp.Sum(Function(z) z.TotaalVerkoop))).
            Select(Function(z) (ProjectId:=z.Item1, Naam:=z.Item2, Uren:=z.Item3, Kost:=z.Item4, Verkoop:=z.Item5)).
            OrderByDescending(Function(z) z.Uren).
            ToList()
        If perProject.Count > 0 Then
            ' Only the top 15 projects are shown. Take keeps the order, so index i in the bar list
            ' is the same as perProject(i) in the click callback.
            Dim tabel = perProject.Take(15).
                Select(Function(z) (Tekst:=If(z.ProjectId = "", VertaalFuncties.Vt("(geen project)"), $"{z.ProjectId} {z.Naam}"),
                                      Waarde:=z.Uren, Tip:=If(GeenLoon, "", VertaalFuncties.VtF($"kost {Fmt.Euro(z.Kost)}")))).ToList()
            inhoud.Children.Add(Projectoverzicht.Kaartje("Uren per project",
                "Klik op een project om te zien wie er deze maand werkte.",
                Balkenlijst.Maak(tabel, "#0A72C2", Function(u) u.ToString("0.#", Be) & VertaalFuncties.Vt(" u"),
                                 Async Sub(i As Integer) Await ProjectAsync(perProject(i).ProjectId))))
        End If
        _inhoud.Content = New ScrollViewer With {.Content = inhoud}
    End Sub

    ''' <summary>
    ''' Shortens to ten characters plus an ellipsis: "Overuren weekend" (16 characters) becomes
    ''' "Overuren w…".
    ''' </summary>
    Private Shared Function Kort(ByVal t As String) As String
        Return If(t.Length <= 10, t, t.Substring(0, 10) & "…")
    End Function

    Private Function LcNaam(ByVal id As Integer) As String
        ' Code 0 stands for lines without a wage code; every other id is looked up in _data.
        Return If(id = 0, VertaalFuncties.Vt("Zonder looncode"), _data.LooncodeNaam(id))
    End Function

    ''' <summary>
    ''' Tooltip text: the name, the weekday and date, the holiday if there is one, then one line per
    ''' hour line or "geen uren".
    ''' </summary>
    Private Function DagTip(ByVal mw As Integer, ByVal naam As String, ByVal d As Date) As String
        Dim lijnen = _data.Lijnen.Where(Function(x) x.MedewerkerId = mw AndAlso x.Datum = d).ToList()
        Dim kop = $"{naam} · {d.ToString("dddd dd/MM", UrenTaal.Datumcultuur())}" &
            If(_data.Feestdagen.ContainsKey(d), " · " & VertaalFuncties.Vt(_data.Feestdagen(d)), "")
        If lijnen.Count = 0 Then Return kop & Environment.NewLine & VertaalFuncties.Vt("geen uren")
        Return kop & Environment.NewLine & String.Join(Environment.NewLine,
            lijnen.Select(Function(x) VertaalFuncties.VtF($"{If(x.TijdTekst <> "", x.TijdTekst, "—")}  {x.Uren:0.##} u  {x.ProjectId}  {LcNaam(x.Looncode)}")))
    End Function

    ''' <summary>Leesbare bron van een urenlijn.</summary>
    Private Shared Function BronTekst(ByVal l As UrenLijn) As String
        ' Untranslated source text, used as is in the Excel sheet.
        Select Case l.Bron
            Case UrenBron.Werkbon : Return "werkbon " & l.Document
            Case UrenBron.TaltenixTrack : Return "TaltenixTrack"
            Case UrenBron.TaltenixMobile : Return "TaltenixMobile"
            Case UrenBron.Correctie : Return "correctie"
            ' Any other source is shown as "ERP" when Document is "ERP", and as "manueel"
            ' otherwise.
            Case Else : Return If(l.Document = "ERP", "ERP", "manueel")
        End Select
    End Function

    Private Shared Function BronScherm(ByVal l As UrenLijn) As String
        ' On screen, the "werkbon " prefix goes through Vt with context "bron" and the document
        ' number is appended; every other source text goes through Vt whole.
        Return If(l.Bron = UrenBron.Werkbon, VertaalFuncties.Vt("werkbon ", "bron") & l.Document, VertaalFuncties.Vt(BronTekst(l)))
    End Function

#End Region

#Region "Detail per medewerker"

    ''' <summary>
    ''' Detail for one employee: KPIs, the hour lines table, and side panels per project and per
    ''' week.
    ''' </summary>
    Private Sub ToonMedewerker(ByVal id As Integer)
        Dim data = _data
        ' If the id is not in Medewerkers, FirstOrDefault returns the default tuple, and its Naam
        ' is Nothing.
        Dim naam = data.Medewerkers.FirstOrDefault(Function(x) x.Id = id).Naam
        ' Sorted by date and then by first start time. Lines without Van1 count as midnight, so
        ' they come first within their day.
        Dim rijen = data.Van(id).OrderBy(Function(l) l.Datum).ThenBy(Function(l) If(l.Van1, TimeSpan.Zero)).ToList()

        Dim stapel As New StackPanel With {.Spacing = 10}
        Dim terug As New Button With {.Content = "← Alle medewerkers"}
        terug.Classes.Add("Terug")
        AddHandler terug.Click, Sub()
                                    _medewerker = 0
                                    Toon()
                                End Sub
        Dim kop As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 12}
        kop.Children.Add(terug)
        Dim koptitel = Kaart.CreateTextBlock($"{naam} · {data.Eerste.ToString("MMMM yyyy", UrenTaal.Datumcultuur())}", "SectionTitle")
        koptitel.VerticalAlignment = VerticalAlignment.Center
        kop.Children.Add(koptitel)
        stapel.Children.Add(kop)

        ' Kpi's per looncode: hoeveel gewerkt, hoeveel afwezig.
        Dim afwezig = rijen.Where(Function(l) data.SoortAfwezig(l.Looncode) <> "").Sum(Function(l) l.Uren)
        ' Same four KPIs as the month view, but for this employee only.
        Dim kpis As New Primitives.UniformGrid With {.Columns = 4, .Margin = New Thickness(0, 0, -12, 0)}
        ' The subtitle counts the distinct dates that have at least one line.
        kpis.Children.Add(Kaart.KpiCard("Uren", rijen.Sum(Function(l) l.Uren).ToString("0.##", Be),
            VertaalFuncties.VtF($"{rijen.Select(Function(l) l.Datum).Distinct().Count()} dagen"),
            "Alle uren van de maand.", "#5F6773", "#0A72C2"))
        ' Subtitles list each wage code with its hours, with working codes under "Gewerkt" and
        ' absence codes under "Afwezig", split by SoortAfwezig.
        kpis.Children.Add(Kaart.KpiCard("Gewerkt", (rijen.Sum(Function(l) l.Uren) - afwezig).ToString("0.##", Be),
            String.Join(" · ", data.PerLooncode(id).Where(Function(kv) data.SoortAfwezig(kv.Key) = "").Select(Function(kv) $"{Kort(LcNaam(kv.Key))} {kv.Value:0.##}")),
            "Per looncode, zonder afwezigheden.", "#5F6773", "#81C019"))
        kpis.Children.Add(Kaart.KpiCard("Afwezig", afwezig.ToString("0.##", Be),
            String.Join(" · ", data.PerLooncode(id).Where(Function(kv) data.SoortAfwezig(kv.Key) <> "").Select(Function(kv) $"{Kort(LcNaam(kv.Key))} {kv.Value:0.##}")),
            "Verlof, ziekte, feestdagen.", "#5F6773", "#B8C0CA"))
        Dim ontbrekend = data.Ontbrekend(id)
        kpis.Children.Add(Kaart.KpiCard("Werkdagen zonder uren", ontbrekend.ToString(),
            "tot vandaag", "Werkdagen zonder enige urenlijn.", If(ontbrekend > 0, "#C53030", "#5F6773"), "#D64545"))
        stapel.Children.Add(kpis)

        ' Read-only with single selection, so the double-tap handler always reads one
        ' SelectedItem.
        Dim tabel As New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True,
            .SelectionMode = DataGridSelectionMode.Single, .MaxHeight = 520}
        tabel.Columns.Add(Kolom.Tekst("Dag", "Dag", 100, 0, Nothing))
        tabel.Columns.Add(Kolom.Tekst("Tijd", "Lijn.TijdTekst", 215, 0, Nothing))
        tabel.Columns.Add(Kolom.Rechts(VertaalFuncties.Vt("Uren", "kolom"), "Lijn.Uren", "{0:0.##}", 70, False))
        tabel.Columns.Add(Kolom.Lang("Project", "Project", 160, Nothing, 2, False))
        tabel.Columns.Add(Kolom.Lang("Looncode", "Looncode", 130, Nothing, 1, False))
        tabel.Columns.Add(Kolom.Tekst("Bron", "Bron", 120, 0, Nothing))
        ' Each line is wrapped in a LijnRij, so columns can bind to Lijn.TijdTekst and Lijn.Uren
        ' and to strings prepared here. A line without a project shows its description instead.
        tabel.ItemsSource = rijen.Select(Function(l) New LijnRij With {.Lijn = l, .Dag = l.Datum.ToString("ddd d/M", UrenTaal.Datumcultuur()), .Looncode = LcNaam(l.Looncode), .Bron = BronScherm(l),
            .Project = If(l.ProjectId = "", If(l.Omschrijving <> "", l.Omschrijving, ""), $"{l.ProjectId} {l.ProjectNaam}")}).ToList()
        EnterOpent.Aan(tabel)
        ' A double tap opens the week of the selected line's date for this employee; nothing
        ' happens without a selection.
        AddHandler tabel.DoubleTapped, Sub()
                                           Dim sel = TryCast(tabel.SelectedItem, LijnRij)
                                           If sel IsNot Nothing Then _diensten.GaMetTerug(Function() New UrenWeekView(_diensten, id, sel.Lijn.Datum), Me)
                                       End Sub

        ' Tuples from PerProject: Item1 is the project id, Item2 its name, Item3 the hours and
        ' Item4 the cost, as used below.
        Dim perProject = data.PerProject(id)
        Dim perWeek = data.PerWeek(id)
        Dim kant As New StackPanel With {.Spacing = 10}
        kant.Children.Add(Projectoverzicht.Kaartje("Per project", "Klik voor wie er deze maand op dat project werkte.",
            Balkenlijst.Maak(perProject.Select(Function(z) (Tekst:=If(z.Item1 = "", VertaalFuncties.Vt("(geen project)"), $"{z.Item1} {z.Item2}"), Waarde:=z.Item3, Tip:=If(GeenLoon, "", VertaalFuncties.VtF($"kost {Fmt.Euro(z.Item4)}")))).ToList(),
            "#0A72C2", Function(u) u.ToString("0.#", Be) & VertaalFuncties.Vt(" u"),
            Async Sub(i As Integer) Await ProjectAsync(perProject(i).Item1))))
        kant.Children.Add(Projectoverzicht.Kaartje("Per week", "Uren per ISO-week.",
            Staafgrafiek.Maak(perWeek.Select(Function(w) VertaalFuncties.VtF($"wk {w.Item1}")).ToList(),
                New (String, String, IList(Of Double))() {(VertaalFuncties.Vt("Uren"), "#0A72C2", perWeek.Select(Function(w) w.Item2).ToList())},
                Function(u) u.ToString("0.#", Be), 170, Nothing, False, Nothing)))

        Dim kaartje = Projectoverzicht.Kaartje("Urenlijnen", "Dubbelklik om de week te openen en aan te passen.", tabel)
        ' The table gets 5/7 of the width and the side panels 2/7, with a fixed 16-pixel gap
        ' between them.
        Dim split As New Grid With {.ColumnDefinitions = New ColumnDefinitions("5*,16,2*")}
        split.Children.Add(kaartje)
        Grid.SetColumn(kant, 2)
        split.Children.Add(kant)
        stapel.Children.Add(split)
        _inhoud.Content = New ScrollViewer With {.Content = stapel}
    End Sub

#End Region

    ''' <summary>
    ''' Opens the file with its associated program. A failure is ignored, so the export is still
    ''' reported as saved.
    ''' </summary>
    Private Shared Sub Openen(ByVal pad As String)
        Try
            Process.Start(New ProcessStartInfo(pad) With {.UseShellExecute = True})
        Catch
        End Try
    End Sub

    ''' <summary>Een document met <i>n</i> maandkaarten, elk op een eigen
    ''' A4-pagina, klaar om uit te printen en af te tekenen.</summary>
    Friend Function MaandkaartHtml(ByVal medewerkers As IEnumerable(Of (Id As Integer, Naam As String))) As String
        ' Builds one HTML page of cards for the given employees, from the same _data as the
        ' screen.
        Dim m = _data
        ' Every piece of data inserted into the HTML passes through this encoder; Nothing becomes
        ' an empty string.
        Dim escape As Func(Of String, String) = Function(s) Net.WebUtility.HtmlEncode(If(s, ""))
        Dim html As New Text.StringBuilder()
        html.Append("<!doctype html><html><head><meta charset=""utf-8""><style>")
        html.Append("body{font-family:Segoe UI,Arial,sans-serif;font-size:8.5pt;color:#1f2937;margin:0;width:189mm}")
        ' Each card forces a page break after it except the last, so every employee gets their own
        ' page.
        html.Append(".kaart{page-break-after:always;padding:2mm 3mm}.kaart:last-of-type{page-break-after:auto}")
        html.Append("h1{font-size:13pt;margin:0 0 1mm}h2{font-size:9.5pt;margin:3mm 0 1mm;color:#374151}.sub{color:#6b7280;margin-bottom:4mm}")
        html.Append("table{border-collapse:collapse;width:100%}th,td{border-bottom:1px solid #e5e7eb;padding:0.9mm 1.5mm;text-align:left;vertical-align:top}")
        html.Append("th{background:#f3f5f8;font-weight:600}td.r,th.r{text-align:right}tr.we td{color:#9ca3af;background:#fafbfc}tr.leeg td{background:#fde8e8}")
        html.Append(".teken{display:flex;gap:16mm;margin-top:10mm;page-break-inside:avoid}.teken div{flex:1;border-top:1px solid #9ca3af;padding-top:2mm;color:#6b7280}")
        html.Append("</style></head><body>")

        For Each mw In medewerkers
            Dim rijen = m.Van(mw.Id).ToList()
            html.Append("<div class=""kaart"">")
            html.Append($"<h1>Maandkaart {escape(mw.Naam)}</h1><div class=""sub"">{escape(m.Eerste.ToString("MMMM yyyy", Be))} · {escape(Instellingen.Huidig.Database)}</div>")
            html.Append("<table><tr><th>Dag</th><th>Tijden</th><th>Project</th><th>Looncode</th><th class=""r"">Uren</th></tr>")
            For d = 0 To m.Dagen - 1
                Dim dag = m.Eerste.AddDays(d)
                Dim dagLijnen = rijen.Where(Function(l) l.Datum = dag).OrderBy(Function(l) If(l.Van1, TimeSpan.Zero)).ToList()
                ' Non-working days get the grey "we" class, even when empty. Only working days up
                ' to today with no lines get "leeg".
                Dim rowClass = If(Not m.IsWerkdag(dag), " class=""we""", If(dagLijnen.Count = 0 AndAlso dag <= Date.Today, " class=""leeg""", ""))
                ' A holiday adds its name after the date in the day column.
                Dim kol As String = dag.ToString("ddd dd/MM", Be) & If(m.Feestdagen.ContainsKey(dag), " (" & m.Feestdagen(dag) & ")", "")
                If dagLijnen.Count = 0 Then
                    html.Append($"<tr{rowClass}><td>{escape(kol)}</td><td></td><td></td><td></td><td class=""r""></td></tr>")
                Else
                    For Each l In dagLijnen
                        html.Append($"<tr{rowClass}><td>{escape(kol)}</td><td>{escape(l.TijdTekst)}</td>" &
                            $"<td>{escape(If(l.ProjectId = "", l.Omschrijving, l.ProjectId & " " & l.ProjectNaam))}</td>" &
                            $"<td>{escape(m.LooncodeNaam(l.Looncode))}</td><td class=""r"">{l.Uren.ToString("0.##", Be)}</td></tr>")
                        ' The date is printed only on the first line of a day; later lines of the
                        ' same day leave the cell empty.
                        kol = ""
                    Next
                End If
            Next
            ' The month total spans the first four columns, with the hours right-aligned under
            ' Uren.
            html.Append($"<tr><th colspan=""4"">Totaal</th><th class=""r"">{rijen.Sum(Function(l) l.Uren).ToString("0.##", Be)}</th></tr></table>")
            html.Append("<h2>Per looncode</h2><table>")
            ' The wage-code summary is sorted by code id.
            For Each c In m.PerLooncode(mw.Id).OrderBy(Function(x) x.Key)
                html.Append($"<tr><td>{escape(m.LooncodeNaam(c.Key))}</td><td class=""r"">{c.Value.ToString("0.##", Be)}</td></tr>")
            Next
            html.Append("</table>")
            html.Append("<div class=""teken""><div>Handtekening werknemer</div><div>Handtekening werkgever</div></div>")
            html.Append("</div>")
        Next

        ' Een kaart die voller staat dan één bladzijde krijgt een bescheiden verkleining.
        html.Append("<script>document.querySelectorAll('.kaart').forEach(function(k){var h=k.offsetHeight;if(h>930)k.style.zoom=(930/h).toFixed(3);});</script>")
        html.Append("</body></html>")
        Return html.ToString()
    End Function

    ''' <summary>
    ''' Lets other code open the detail of one employee directly.
    ''' </summary>
    Friend Sub KiesMedewerker(ByVal id As Integer)
        _medewerker = id
        Toon()
    End Sub

    ''' <summary>
    ''' A table row for ToonMedewerker: the raw line plus display strings prepared up front.
    ''' </summary>
    Public Class LijnRij
        Public Property Lijn As UrenLijn
        Public Property Dag As String = ""
        Public Property Looncode As String = ""
        Public Property Bron As String = ""
        Public Property Project As String = ""
    End Class

    ''' <summary>
    ''' A row in the project dialog: one employee's totals on one project.
    ''' </summary>
    Public Class ProjectRij
        Public Property Naam As String = ""
        Public Property Uren As Double
        Public Property Kost As Double
        Public Property Verkoop As Double
        Public Property Dagen As Integer
    End Class

#Region "Acties"

    ''' <summary>
    ''' AddMonths handles the year change (January −1 gives December of the year before). It starts
    ''' from _jaar and _maand, not from _data, so quick clicks add up before a load finishes.
    ''' </summary>
    Private Async Function NaarAsync(ByVal maanden As Integer) As Task
        Dim startpunt = New Date(_jaar, _maand, 1).AddMonths(maanden)
        _jaar = startpunt.Year
        _maand = startpunt.Month
        Await LaadAsync()
    End Function

    ''' <summary>
    ''' Loads the month in _jaar and _maand. A result or error from a load that has been overtaken
    ''' is dropped without touching the screen.
    ''' </summary>
    Private Async Function LaadAsync() As Task
        _laadNummer += 1
        Dim nummer = _laadNummer
        ' The month label and "Laden…" update at once, before the fetch.
        _maandTekst.Text = New Date(_jaar, _maand, 1).ToString("MMMM yyyy", UrenTaal.Datumcultuur())
        _melding.Text = "Laden…"
        Try
            Dim geladen = Await _diensten.UrenOverzicht.MaandAsync(_jaar, _maand)
            ' A later load has started meanwhile, so this result is thrown away.
            If nummer <> _laadNummer Then Return
            _data = geladen
            Dim groepen As New List(Of String) From {"Alle medewerkers"}
            groepen.AddRange(_data.Ploegen.Select(Function(p) VertaalFuncties.Vt("Ploeg ") + p.Naam))
            ' The chosen group index carries over to the new month if it still exists; otherwise
            ' it falls back to 0, all employees.
            Dim bewaard = _filter.SelectedIndex
            _filter.ItemsSource = groepen
            _filter.SelectedIndex = If(bewaard >= 0 AndAlso bewaard < groepen.Count, bewaard, 0)
            _melding.Text = ""
            _geladenNummer = nummer
            Toon()
        Catch uitz As Exception
            ' On failure, _jaar and _maand go back to the month still on screen, so the label
            ' matches and the next arrow click starts from there.
            If nummer <> _laadNummer Then Return
            If _data IsNot Nothing Then
                _jaar = _data.Eerste.Year
                _maand = _data.Eerste.Month
                _maandTekst.Text = _data.Eerste.ToString("MMMM yyyy", UrenTaal.Datumcultuur())
            End If
            _melding.Text = VertaalFuncties.Vt("Laden lukte niet: ") + uitz.Message
        End Try
    End Function

    ''' <summary>
    ''' Dialog listing who worked on one project this month, with hours, distinct days, cost and
    ''' sales per employee.
    ''' </summary>
    Private Async Function ProjectAsync(ByVal project As String) As Task
        Dim data = _data
        Dim lijnen = data.Lijnen.Where(Function(l) l.ProjectId = project).ToList()
        ' Lines are grouped by employee, and Dagen counts the distinct dates. The most hours come
        ' first.
        Dim resultaten As List(Of ProjectRij) = lijnen.GroupBy(Function(l) l.MedewerkerId).
            Select(Function(g) New ProjectRij With {
                .Naam = data.Medewerkers.FirstOrDefault(Function(w) w.Id = g.Key).Naam,
                .Uren = g.Sum(Function(l) l.Uren),
                .Kost = g.Sum(Function(l) l.TotaalKost + l.TotaalKmKost),
                .Verkoop = g.Sum(Function(l) l.TotaalVerkoop),
                .Dagen = g.Select(Function(l) l.Datum).Distinct().Count
            }).OrderByDescending(Function(r) r.Uren).ToList()

        Dim tabel As New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True, .MaxHeight = 420}
        tabel.ItemsSource = resultaten
        tabel.Columns.Add(Kolom.Lang("Medewerker", "Naam", 180, Nothing, 2, False))
        tabel.Columns.Add(Kolom.Rechts("Dagen", "Dagen", "{0}", 60, False))
        tabel.Columns.Add(Kolom.Rechts(VertaalFuncties.Vt("Uren", "kolom"), "Uren", "{0:0.##}", 70, False))
        ' Formats: a positive amount, a negative one with a minus sign, and zero as "€ 0". The
        ' cost column is left out when GeenLoon.
        If Not GeenLoon Then tabel.Columns.Add(Kolom.Rechts("Kost", "Kost", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 100, False))
        tabel.Columns.Add(Kolom.Rechts("Verkoop", "Verkoop", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 100, False))

        Dim inhoud As New StackPanel With {.Spacing = 8}
        inhoud.Children.Add(Kaart.CreateTextBlock(VertaalFuncties.VtF($"{lijnen.Sum(Function(l) l.Uren):0.##} u") & If(GeenLoon, "", VertaalFuncties.VtF($" · kost {Fmt.Euro(resultaten.Sum(Function(r) r.Kost))}")) & VertaalFuncties.VtF($" · verkoop {Fmt.Euro(resultaten.Sum(Function(r) r.Verkoop))}"), "Muted"))
        inhoud.Children.Add(tabel)
        Dim naam = lijnen.Select(Function(l) l.ProjectNaam).FirstOrDefault(Function(z) z <> "")
        Dim resultaat = Await Dialoog.ToonAsync(Me, $"{If(project = "", VertaalFuncties.Vt("Zonder project"), project & " " & naam)} · {data.Eerste.ToString("MMMM yyyy", UrenTaal.Datumcultuur())}", inhoud, 700, If(project = "", New String() {"Sluiten"}, New String() {"Sluiten", "Project openen"}))
        If resultaat = 1 AndAlso project <> "" Then _diensten.GaMetTerug(Function() New ProjectFicheView(_diensten, project, Nothing), Me)
    End Function

    ''' <summary>Vraagt een bestandsplaats (Opslaan-dialoog) en geeft het
    ''' gekozen pad terug, of Nothing bij afbreken.</summary>
    Private Async Function BewaarNaarAsync(ByVal titel As String, ByVal naam As String, ByVal extensie As String,
                                           ByVal soort As String) As Task(Of String)
        ' Without a top-level window there is no storage provider, so this counts as a cancel.
        Dim venster = TopLevel.GetTopLevel(Me)
        If venster Is Nothing Then Return Nothing
        Dim bestand = Await venster.StorageProvider.SaveFilePickerAsync(New FilePickerSaveOptions With {
            .Title = VertaalFuncties.Vt(titel), .SuggestedFileName = naam, .DefaultExtension = extensie,
            .FileTypeChoices = New FilePickerFileType() {New FilePickerFileType(soort) With {.Patterns = New String() {"*." & extensie}}}})
        ' A file without a local path also returns Nothing, which the callers treat the same as a
        ' cancel through IsNullOrEmpty.
        Return If(bestand IsNot Nothing, bestand.TryGetLocalPath(), Nothing)
    End Function

    ''' <summary>Naar Excel: een raster van de getoonde medewerkers, hun
    ''' urenlijnen en een overzicht per project. Ofwel naar het opgegeven pad,
    ''' ofwel via een Opslaan-dialoog.</summary>
    Private Async Function ExcelAsync(Optional ByVal vastPad As String = Nothing) As Task
        ' Writes three sheets for the employees in Getoond. With vastPad given, it skips both the
        ' dialog and the opening of the file afterwards.
        Dim data = _data
        If data Is Nothing Then Return
        Dim pad As String = vastPad
        ' The suggested name has the form "Uren yyyy-MM.xlsx", taken from the loaded month.
        If pad Is Nothing Then pad = Await BewaarNaarAsync("Uren naar Excel", $"Uren {data.Eerste:yyyy-MM}.xlsx", "xlsx", "Excel")
        If String.IsNullOrEmpty(pad) Then Return
        Try
            Dim getoond = Me.Getoond()
            Dim looncodes = data.GebruikteLooncodes()

            Dim bestand As New ExcelBestand()

            ' Raster per medewerker per dag, alle dagen van de maand.
            Dim raster = bestand.NieuwBlad("Maand")
            Dim kop As New List(Of Object) From {"Medewerker"}
            ' Day columns are headed by the day numbers 1 to Dagen.
            For d = 1 To data.Dagen : kop.Add(d.ToString()) : Next
            kop.AddRange(looncodes.Select(Function(c) CType(data.LooncodeNaam(c), Object)))
            kop.Add("Totaal")
            kop.Add("Werkdagen zonder uren")
            raster.Rijen.Add(kop.ToArray())
            ' Widths are set only for the name and day columns.
            raster.Breedtes.Add(28)
            For d = 1 To data.Dagen : raster.Breedtes.Add(5.5) : Next

            For Each mw In getoond
                Dim rij As New List(Of Object) From {mw.Naam}
                For d = 0 To data.Dagen - 1
                    Dim tekst = data.Cel(mw.Id, data.Eerste.AddDays(d))
                    Dim getal As Double
                    ' Cell texts are read as numbers with the nl-BE culture, so "7,5" becomes 7.5.
                    ' Absence letters stay text, and empty texts become blank cells.
                    rij.Add(If(Double.TryParse(tekst, Globalization.NumberStyles.Float, Be, getal), CType(getal, Object),
                               If(tekst <> "", CType(tekst, Object), Nothing)))
                Next
                Dim regel = data.PerLooncode(mw.Id)
                For Each lc In looncodes
                    Dim uren As Double
                    ' A wage code the employee did not use gives a blank cell rather than 0.
                    rij.Add(If(regel.TryGetValue(lc, uren), CType(uren, Object), Nothing))
                Next
                rij.Add(regel.Values.Sum())
                rij.Add(data.Ontbrekend(mw.Id))
                raster.Rijen.Add(rij.ToArray())
            Next

            ' De ruwe lijnen, gefilterd zoals op het scherm.
            Dim lijnen = bestand.NieuwBlad("Lijnen")
            lijnen.Rijen.Add(New Object() {"Datum", "Medewerker", "Van", "Tot", "Van 2", "Tot 2", "Uren", "Pauze",
                "Project", "Projectnaam", "Looncode", "Validatie", "Te factureren", "Km",
                "Kost", "Verkoop", "Bron", "Document"})
            ' Eighteen widths, one for each of the eighteen headers above.
            lijnen.Breedtes.AddRange(New Double() {11, 26, 7, 7, 7, 7, 7, 7, 12, 30, 22, 12, 8, 7, 11, 11, 14, 14})
            ' Times become "hh:mm" text; a missing time gives a blank cell.
            Dim tijd As Func(Of TimeSpan?, Object) = Function(v) If(v Is Nothing, CType(Nothing, Object), v.Value.ToString("hh\:mm"))
            For Each l In data.Lijnen.Where(Function(l1) getoond.Any(Function(w) w.Id = l1.MedewerkerId)).OrderBy(Function(l1) l1.Datum)
                lijnen.Rijen.Add(New Object() {l.Datum, data.Medewerkers.FirstOrDefault(Function(w) w.Id = l.MedewerkerId).Naam, tijd(l.Van1), tijd(l.Tot1), tijd(l.Van2), tijd(l.Tot2),
                    l.Uren, If(l.Pauze = 0, Nothing, CType(l.Pauze, Object)), l.ProjectId, l.ProjectNaam, data.LooncodeNaam(l.Looncode),
                    If(l.Validatie > 0 AndAlso l.Validatie < UrenRegels.Validaties.Length, UrenRegels.Validaties(l.Validatie), ""),
                    If(l.Factureren, "ja", ""), If(l.Km = 0, Nothing, CType(l.Km, Object)),
                    If(GeenLoon, CType(Nothing, Object), Math.Round(l.TotaalKost + l.TotaalKmKost, 2)), Math.Round(l.TotaalVerkoop, 2),
                    BronTekst(l), l.Document})
            Next

            ' Per project: waar besteedden de medewerkers hun tijd?
            Dim projecten = bestand.NieuwBlad("Per project")
            projecten.Rijen.Add(New Object() {"Project", "Projectnaam", "Medewerker", "Uren", "Kost", "Verkoop"})
            projecten.Breedtes.AddRange(New Double() {12, 34, 26, 8, 11, 11})
            ' One row per project and employee pair, sorted by project id.
            For Each groep In data.Lijnen.Where(Function(l) getoond.Any(Function(w) w.Id = l.MedewerkerId)).
                GroupBy(Function(l) (l.ProjectId, l.MedewerkerId)).OrderBy(Function(z) z.Key.ProjectId)
                projecten.Rijen.Add(New Object() {groep.Key.ProjectId, groep.Select(Function(l) l.ProjectNaam).FirstOrDefault(Function(z) z <> ""), data.Medewerkers.FirstOrDefault(Function(w) w.Id = groep.Key.MedewerkerId).Naam, groep.Sum(Function(l) l.Uren),
                    If(GeenLoon, CType(Nothing, Object), Math.Round(groep.Sum(Function(l) l.TotaalKost + l.TotaalKmKost), 2)), Math.Round(groep.Sum(Function(l) l.TotaalVerkoop), 2)})
            Next

            bestand.Bewaar(pad)
            _melding.Text = VertaalFuncties.VtF($"Bewaard: {pad}")
            ' Only an interactive export opens the file afterwards.
            If vastPad Is Nothing Then Openen(pad)
        Catch uitz As Exception
            _melding.Text = VertaalFuncties.Vt("Excel maken lukte niet: ") & uitz.Message
        End Try
    End Function

    ''' <summary>Naar PDF: een maandkaart per medewerker uit het overzicht
    ''' (al dan niet uitgediept), telkens op een eigen A4-pagina.</summary>
    Private Async Function PdfAsync() As Task
        If _data Is Nothing Then Return
        ' In the detail view only that employee is printed, but still subject to the filter and
        ' the search, so an employee outside them gives the "nothing to print" message.
        Dim getoond = If(_medewerker <> 0, Me.Getoond().Where(Function(m) m.Id = _medewerker).ToList(), Me.Getoond())
        If getoond.Count = 0 Then
            _melding.Text = "Geen medewerkers om af te drukken."
            Return
        End If
        ' One employee gives a name with that employee and the month; several give "Maandkaarten
        ' yyyy-MM.pdf".
        Dim naam = If(getoond.Count = 1, $"Maandkaart {getoond(0).Naam} {_data.Eerste:yyyy-MM}.pdf",
                      $"Maandkaarten {_data.Eerste:yyyy-MM}.pdf")
        Dim pad = Await BewaarNaarAsync("Maandkaarten (PDF)", naam, "pdf", "PDF")
        If String.IsNullOrEmpty(pad) Then Return
        _melding.Text = "PDF maken…"
        Try
            Await HtmlPdf.BewaarAsync(MaandkaartHtml(getoond), pad, False)
            _melding.Text = If(getoond.Count = 1, VertaalFuncties.VtF($"Bewaard: {pad} ({getoond.Count} maandkaart)"),
                                                   VertaalFuncties.VtF($"Bewaard: {pad} ({getoond.Count} maandkaarten)"))
            Openen(pad)
        Catch uitz As Exception
            _melding.Text = VertaalFuncties.Vt("PDF maken lukte niet: ") + uitz.Message
        End Try
    End Function

    ''' <summary>
    ''' Loads the current month, then writes an HTML file, a PDF and an Excel file next to each
    ''' other, all named after pdfPad, without dialogs.
    ''' </summary>
    Friend Async Function ExportNaarAsync(ByVal pdfPad As String) As Task
        Await LaadAsync()
        ' If the load failed or was overtaken, _geladenNummer lags behind and the status text
        ' becomes the exception message.
        If _geladenNummer <> _laadNummer Then Throw New InvalidOperationException(_melding.Text)
        ' The cards cover only the first three shown employees; the Excel file written after it
        ' covers all of them.
        Dim html = MaandkaartHtml(Me.Getoond().Take(3))
        IO.File.WriteAllText(IO.Path.ChangeExtension(pdfPad, ".html"), html)
        Await HtmlPdf.BewaarAsync(html, pdfPad, False)
        Await ExcelAsync(IO.Path.ChangeExtension(pdfPad, ".xlsx"))
    End Function

#End Region

End Class
