Imports System.Text.Json
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Uren

Namespace Uren

    ''' <summary>Verlof en afwezigheid (IVerlof) en de export naar het sociaal secretariaat (ILoonExport).</summary>
    Partial Public Class SqlUren
        Implements IVerlof, ILoonExport

        ''' <summary>
        ''' Two settings keys: VerlofSleutel holds the leave types as one JSON list and LoonSleutel
        ''' holds the payroll profile. Both are read through InstellingAsync and written through
        ''' BewaarInstellingAsync.
        ''' </summary>
        Private Const VerlofSleutel As String = "PrivoNix.Uren.Verlofsoorten", LoonSleutel As String = "PrivoNix.Uren.Loonprofiel"

#Region "Verlof"

        ''' <summary>
        ''' The payroll codes are loaded first, on the same connection, so that SoortenAsync can
        ''' give each leave type its name.
        ''' </summary>
        Public Async Function VerlofSoortenAsync() As Task(Of List(Of VerlofSoort)) Implements IVerlof.VerlofSoortenAsync
            Using c = Await OpenAsync()
                Return Await SoortenAsync(c, Await LooncodesAsync(c))
            End Using
        End Function

        ''' <summary>
        ''' Reads the stored leave types and sets every name from the payroll code list, replacing
        ''' whatever name was stored with the type.
        ''' </summary>
        Private Async Function SoortenAsync(c As SqlConnection, looncodes As List(Of Looncode)) As Task(Of List(Of VerlofSoort))
            Dim soorten = Await InstellingAsync(Of List(Of VerlofSoort))(c, VerlofSleutel)
            For Each s In soorten
                ' An unknown code gets a made-up label: a leave type with Looncode 42 and no
                ' matching payroll code is named "Looncode 42".
                s.Naam = If(looncodes.FirstOrDefault(Function(l) l.Id = s.Looncode)?.Naam, $"Looncode {s.Looncode}")
            Next
            Return soorten
        End Function

        ''' <summary>
        ''' The whole list is saved as one JSON value under VerlofSleutel and replaces the previous
        ''' list. The names are saved too, but SoortenAsync recomputes them on every read.
        ''' </summary>
        Public Async Function BewaarVerlofSoortenAsync(soorten As IEnumerable(Of VerlofSoort)) As Task Implements IVerlof.BewaarVerlofSoortenAsync
            Using c = Await OpenAsync()
                Await BewaarInstellingAsync(c, VerlofSleutel, JsonSerializer.Serialize(soorten.ToList()))
            End Using
        End Function

        ''' <summary>
        ''' Per medewerker en verlofsoort het recht (eigen of standaard), wat tot vandaag opgenomen en
        ''' wat erna gepland is, en de andere afwezigheden van het jaar (lijnen zonder project).
        ''' </summary>
        Public Async Function VerlofJaarAsync(jaar As Integer) As Task(Of VerlofJaar) Implements IVerlof.VerlofJaarAsync
            ' The year window is [1 January, 1 January of the next year), with the end excluded in
            ' the query below.
            Dim eerste = New Date(jaar, 1, 1)
            Using c = Await OpenAsync()
                ' The same processing rules are used for the working day here and for the absence
                ' rule further down.
                Dim regels = Await InstellingAsync(Of VerwerkRegels)(c, VerwerkSleutel)
                Dim j As New VerlofJaar With {.Jaar = jaar, .Looncodes = Await LooncodesAsync(c), .Medewerkers = Await MedewerkerLijstAsync(c),
                    .Dagtaak = Dagtaak.Uren(RoosterVan(regels, UrenRegels.Maandag(eerste)))}
                ' The leave types reuse the payroll codes already loaded into j, so no second
                ' lookup is needed.
                j.Soorten = Await SoortenAsync(c, j.Looncodes)
                ' Only lines without a project count (a NULL or empty project_id). The hours are
                ' summed per employee, labour type and whether the date lies after today. A line
                ' dated today counts as taken and one dated tomorrow as planned. A NULL labour
                ' type becomes 0 and NULL hours add nothing.
                Dim per = (Await c.QueryAsync(Of (Mw As Integer, Lc As Integer, Later As Boolean, Uren As Double))("
SELECT employee_id, ISNULL(labor_type, 0), CAST(CASE WHEN [date] > @vandaag THEN 1 ELSE 0 END AS bit), SUM(CAST(ISNULL(hours, 0) AS float))
FROM TALTENIX.followup_labor_analytical WHERE [date] >= @van AND [date] < @tot AND ISNULL(project_id, N'') = N''
GROUP BY employee_id, ISNULL(labor_type, 0), CASE WHEN [date] > @vandaag THEN 1 ELSE 0 END",
                    New With {.vandaag = Date.Today, .van = eerste, .tot = eerste.AddYears(1)})).ToList()
                ' These are the employees' own entitlements for the year, at most used once per
                ' employee and code below.
                Dim rechten = (Await c.QueryAsync(Of (Mw As Integer, Lc As Integer, Uren As Double))("SELECT employee_id, looncode, uren FROM TALTENIX.erp_verlofrecht WHERE jaar = @jaar", New With {jaar})).ToList()
                ' One balance is made for every employee and leave type pair, even with no hours.
                ' Five employees and three types give 15 balances.
                For Each m In j.Medewerkers
                    For Each s In j.Soorten
                        ' If own rows exist, the first one's hours win, even when they are 0.
                        ' Otherwise the type's JaarRecht applies. For example, JaarRecht 160 with
                        ' an own row of 120 gives Recht 120 and EigenRecht True.
                        Dim eigen = rechten.Where(Function(r) r.Mw = m.Id AndAlso r.Lc = s.Looncode).ToList()
                        j.Saldi.Add(New VerlofSaldo With {.MedewerkerId = m.Id, .Looncode = s.Looncode, .EigenRecht = eigen.Count > 0,
                            .Recht = If(eigen.Count > 0, eigen(0).Uren, s.JaarRecht),
                            .Opgenomen = per.Where(Function(p) p.Mw = m.Id AndAlso p.Lc = s.Looncode AndAlso Not p.Later).Sum(Function(p) p.Uren),
                            .Gepland = per.Where(Function(p) p.Mw = m.Id AndAlso p.Lc = s.Looncode AndAlso p.Later).Sum(Function(p) p.Uren)})
                    Next
                Next
                ' Which codes are an absence is the month overview's rule (MaandUren.SoortAfwezig).
                Dim maandOverzicht As New MaandUren With {.Regels = regels, .Looncodes = j.Looncodes, .VerlofCodes = j.Soorten.Select(Function(s) s.Looncode).ToHashSet()}
                ' Taken and planned rows are merged again here. For example, 8 hours taken plus 16
                ' planned of one absence code give 24 for that employee and code. Only codes for
                ' which SoortAfwezig returns non-empty text are kept.
                j.Afwezig = per.Where(Function(p) maandOverzicht.SoortAfwezig(p.Lc) <> "").GroupBy(Function(p) (p.Mw, p.Lc)).
                    Select(Function(g) (g.Key.Mw, g.Key.Lc, g.Sum(Function(p) p.Uren))).ToList()
                Return j
            End Using
        End Function

        Public Async Function BewaarRechtAsync(jaar As Integer, medewerkerId As Integer, looncode As Integer, uren As Double?) As Task Implements IVerlof.BewaarRechtAsync
            ' Nothing removes the employee's own entitlement, so the standard of the leave type applies again.
            Using c = Await OpenAsync()
                ' The DELETE always runs. The INSERT is appended to the same batch only when uren
                ' has a value, so a new value replaces the old row rather than adding a second
                ' one. Without a value the uren parameter is 0 but unused.
                Await c.ExecuteAsync("DELETE FROM TALTENIX.erp_verlofrecht WHERE jaar = @jaar AND employee_id = @mw AND looncode = @looncode" &
                    If(uren.HasValue, ";
INSERT INTO TALTENIX.erp_verlofrecht (jaar, employee_id, looncode, uren) VALUES (@jaar, @mw, @looncode, @uren);", ""),
                    New With {jaar, .mw = medewerkerId, looncode, .uren = uren.GetValueOrDefault()})
            End Using
        End Function

        ''' <summary>
        ''' Per medewerker en dag van de periode (of de opgegeven dagen) de eigen dagtaak van de
        ''' personeelsfiche, anders die uit het uurrooster, of de opgegeven uren; weekends, feestdagen,
        ''' dagen buiten de dienst, dagen met uren, afgesloten weken en vergrendelde maanden worden overgeslagen. Zonder proef worden de dagen geboekt.
        ''' </summary>
        Public Async Function AfwezigheidAsync(invoer As AfwezigheidInvoer, proef As Boolean) As Task(Of AfwezigheidResultaat) Implements IVerlof.AfwezigheidAsync
            Dim r As New AfwezigheidResultaat
            ' Duplicate employee ids are dropped, so each employee gets each day once.
            Dim mensen = invoer.Medewerkers.Distinct().ToList()
            ' The days are either the given list or every day from Van to Tot inclusive: Van 3
            ' March and Tot 5 March give 3 days. Max(0, …) makes the range empty when Tot lies
            ' before Van. Times are cut off, duplicates removed and the days sorted, so First and
            ' Last are the bounds of the period.
            Dim dagen = If(invoer.Dagen, Enumerable.Range(0, Math.Max(0, (invoer.Tot.Date - invoer.Van.Date).Days + 1)).Select(Function(i) invoer.Van.Date.AddDays(i))).
                Select(Function(d) d.Date).Distinct().OrderBy(Function(d) d).ToList()
            ' The checks run in this order, so an empty employee list is reported before a missing
            ' code or an empty period.
            If mensen.Count = 0 Then r.Fout = "Kies minstens één medewerker." : Return r
            If invoer.Looncode = 0 Then r.Fout = "Kies een looncode." : Return r
            If dagen.Count = 0 Then r.Fout = "De einddatum ligt voor de begindatum." : Return r
            Using c = Await OpenAsync()
                Dim regels = Await InstellingAsync(Of VerwerkRegels)(c, VerwerkSleutel)
                Dim feest = Feestdagen(dagen.First(), dagen.Last())
                ' The shared parameters widen the window to a week before the first day (in the
                ' bezet query) and a week after the last. This lets the closed-week test see
                ' approved lines elsewhere in the weeks that contain the first and last day.
                Dim p = New With {.ids = mensen, .van = dagen.First(), .tot = dagen.Last().AddDays(7)}
                ' Name and the days in service (in_dienst, uit_dienst) of the employee's file.
                Dim namen = (Await c.QueryAsync(Of (Integer, String, Date?, Date?))("SELECT id, LTRIM(RTRIM(ISNULL(name, N''))), CAST(in_dienst AS date), CAST(uit_dienst AS date) FROM TALTENIX.employee WHERE id IN @ids", p)).ToDictionary(Function(x) x.Item1)
                ' The employee's own hours (personnel file) win over the company's working day.
                Dim dagtaken = Await DagtakenAsync(c), eigen As Double
                ' One row per employee and day that already has any hours. The bit is 1 when at
                ' least one line that day is approved.
                Dim bezet = (Await c.QueryAsync(Of (Integer, Date, Boolean))("
SELECT employee_id, CAST([date] AS date), CAST(MAX(CASE WHEN ISNULL(fl_approved, 0) <> 0 THEN 1 ELSE 0 END) AS bit)
FROM TALTENIX.followup_labor_analytical WHERE employee_id IN @ids AND [date] >= DATEADD(day, -7, @van) AND [date] < @tot GROUP BY employee_id, CAST([date] AS date)", p)).ToList()
                ' A week counts as closed for an employee as soon as one approved line falls in
                ' it, keyed by the date UrenRegels.Maandag returns.
                Dim dicht = bezet.Where(Function(b) b.Item3).Select(Function(b) (b.Item1, UrenRegels.Maandag(b.Item2))).ToHashSet()
                ' The locked months are kept as (year, month) pairs, matched against each day's
                ' year and month.
                Dim vergrendeld = (Await c.QueryAsync(Of (Integer, Integer))("SELECT jaar, maand FROM TALTENIX.erp_loonmaand WHERE vergrendeld = 1")).ToHashSet()
                ' The description is the given text, else the payroll code's name, else empty.
                Dim omschrijving = If(invoer.Omschrijving <> "", invoer.Omschrijving,
                    If((Await LooncodesAsync(c)).FirstOrDefault(Function(l) l.Id = invoer.Looncode)?.Naam, ""))
                For Each mw In mensen
                    ' An employee missing from the employee table gets the default tuple: an empty
                    ' name and no service dates, so no service limit applies.
                    Dim fiche = namen.GetValueOrDefault(mw)
                    For Each d In dagen
                        Dim dag As New AfwezigheidDag With {.MedewerkerId = mw, .Naam = If(fiche.Item2, ""), .Datum = d,
                            .Uren = Math.Round(If(invoer.UrenPerDag, If(dagtaken.TryGetValue((mw, (d.DayOfWeek + 6) Mod 7), eigen), eigen, Dagtaak.Uren(RoosterVan(regels, d)))) / If(invoer.HalveDag, 2, 1), 2)}
                        ' The reasons are tested in this order and only the first that matches is
                        ' recorded.
                        If d.DayOfWeek = DayOfWeek.Saturday OrElse d.DayOfWeek = DayOfWeek.Sunday Then
                            dag.Reden = "weekend"
                        ElseIf feest.ContainsKey(d) AndAlso Not invoer.OokFeestdagen Then
                            dag.Reden = "feestdag"
                        ElseIf d < fiche.Item3.GetValueOrDefault(Date.MinValue) OrElse d > fiche.Item4.GetValueOrDefault(Date.MaxValue) Then
                            dag.Reden = "niet in dienst"
                        ElseIf bezet.Any(Function(b) b.Item1 = mw AndAlso b.Item2 = d) Then
                            dag.Reden = "er staan al uren"
                        ElseIf dicht.Contains((mw, UrenRegels.Maandag(d))) Then
                            dag.Reden = "week afgesloten"
                        ElseIf vergrendeld.Contains((d.Year, d.Month)) Then
                            dag.Reden = "maand vergrendeld"
                        End If
                        ' Every day is added, skipped or not, so a dry run shows why each day is
                        ' left out.
                        r.Dagen.Add(dag)
                    Next
                Next
                ' A dry run returns the planned days without writing anything.
                If proef Then Return r
                ' Only days whose Geboekt is set become lines, all with the same code, description
                ' and BronIngave. An error from BoekLijnenAsync is returned in Fout alongside the
                ' list of days.
                Dim geboekt = Await BoekLijnenAsync(c, r.Dagen.Where(Function(d) d.Geboekt).Select(Function(d) New UrenLijn With {
                    .Datum = d.Datum, .MedewerkerId = d.MedewerkerId, .Uren = d.Uren, .Looncode = invoer.Looncode, .Omschrijving = omschrijving, .Bron = BronIngave}))
                r.Fout = geboekt.Fout
                Return r
            End Using
        End Function

        Public Async Function WisAfwezigheidAsync(medewerkers As IEnumerable(Of Integer), van As Date, tot As Date, looncode As Integer) As Task(Of (aantal As Integer, Fout As String)) Implements IVerlof.WisAfwezigheidAsync
            Dim ids = medewerkers.Distinct().ToList()
            If ids.Count = 0 Then Return (0, "Kies minstens één medewerker.")
            If looncode = 0 Then Return (0, "Kies een looncode.")
            ' Only the date parts are compared, so the same day with different times passes.
            If tot.Date < van.Date Then Return (0, "De einddatum ligt voor de begindatum.")
            ' Work orders, invoiced lines, closed weeks and locked months stay.
            Using c = Await OpenAsync()
                ' Only project-less lines with the given code are deleted, and not when Vast holds
                ' or the month of the line is locked. One day is added to tot so the whole end
                ' date is included. The result is the number of deleted rows with an empty error.
                Return (Await c.ExecuteAsync($"
DELETE l FROM TALTENIX.followup_labor_analytical AS l
WHERE l.employee_id IN @ids AND l.[date] >= @van AND l.[date] < @tot AND ISNULL(l.labor_type, 0) = @looncode AND ISNULL(l.project_id, N'') = N'' AND NOT {Vast}
  AND NOT EXISTS (SELECT 1 FROM TALTENIX.erp_loonmaand AS m WHERE m.vergrendeld = 1 AND m.jaar = YEAR(l.[date]) AND m.maand = MONTH(l.[date]))",
                    New With {ids, .van = van.Date, .tot = tot.Date.AddDays(1), looncode}), "")
            End Using
        End Function

#End Region

#Region "Loonexport"

        Public Async Function LoonProfielAsync() As Task(Of LoonProfiel) Implements ILoonExport.LoonProfielAsync
            Using c = Await OpenAsync()
                ' The stored profile is returned as is. LoonMaandAsync replaces a Nothing profile
                ' with a new LoonProfiel.
                Return Await InstellingAsync(Of LoonProfiel)(c, LoonSleutel)
            End Using
        End Function

        Public Async Function BewaarLoonProfielAsync(p As LoonProfiel) As Task Implements ILoonExport.BewaarLoonProfielAsync
            Using c = Await OpenAsync()
                ' The profile is saved as one JSON value under LoonSleutel and replaces the
                ' previous one.
                Await BewaarInstellingAsync(c, LoonSleutel, JsonSerializer.Serialize(p))
            End Using
        End Function

        ''' <summary>
        ''' De uren van de maand per medewerker, dag en looncode, met het werknemernummer volgens het
        ''' profiel, de stand van de export en de controles: fouten (geen nummer, uren zonder
        ''' prestatiecode) en waarschuwingen (lege werkdagen, weken die niet afgesloten zijn).
        ''' </summary>
        Public Async Function LoonMaandAsync(jaar As Integer, maand As Integer, p As LoonProfiel) As Task(Of LoonMaand) Implements ILoonExport.LoonMaandAsync
            ' Without a profile, a default LoonProfiel is used.
            p = If(p, New LoonProfiel)
            Dim eerste = New Date(jaar, maand, 1)
            ' An unknown field falls back to the first known one, so only a name from
            ' WerknemerVelden reaches the SQL text built below.
            Dim veld = If(LoonProfiel.WerknemerVelden.Contains(p.WerknemerVeld), p.WerknemerVeld, LoonProfiel.WerknemerVelden(0))
            Using c = Await OpenAsync()
                Dim m As New LoonMaand With {.Jaar = jaar, .Maand = maand, .Looncodes = Await LooncodesAsync(c)}
                Dim regels = Await InstellingAsync(Of VerwerkRegels)(c, VerwerkSleutel)
                Dim dagtaken = Await DagtakenAsync(c)
                ' The number column is one of the profile's known fields; one this database lacks gives no number.
                Dim bestaat = veld = "id" OrElse (Await c.ExecuteScalarAsync(Of Integer?)("SELECT COL_LENGTH(N'TALTENIX.employee', @veld)", New With {veld})).HasValue
                ' This is the SQL expression for the number: the id as text, the chosen column
                ' trimmed, or an empty literal when the column is absent.
                Dim nummer = If(veld = "id", "CAST(e.id AS nvarchar(20))", If(bestaat, $"LTRIM(RTRIM(CAST(e.[{veld}] AS nvarchar(50))))", "N''"))
                Dim tijd = New With {.van = eerste, .tot = eerste.AddMonths(1)}
                ' The hours are grouped per employee, day and code. The LEFT JOIN keeps lines of
                ' unknown employees, with an empty name and number. MIN over the approval flag
                ' makes a group closed only when every line in it is approved.
                Dim lijnen = (Await c.QueryAsync(Of (Mw As Integer, Naam As String, Nummer As String, Datum As Date, Lc As Integer, Uren As Double, Afgesloten As Boolean))($"
SELECT l.employee_id, LTRIM(RTRIM(ISNULL(e.name, N''))), MAX(ISNULL({nummer}, N'')), CAST(l.[date] AS date), ISNULL(l.labor_type, 0),
       SUM(CAST(ISNULL(l.hours, 0) AS float)), CAST(MIN(CASE WHEN ISNULL(l.fl_approved, 0) <> 0 THEN 1 ELSE 0 END) AS bit)
FROM TALTENIX.followup_labor_analytical AS l LEFT JOIN TALTENIX.employee AS e ON e.id = l.employee_id
WHERE l.[date] >= @van AND l.[date] < @tot
GROUP BY l.employee_id, e.name, CAST(l.[date] AS date), ISNULL(l.labor_type, 0)", tijd)).ToList()
                For Each l In lijnen
                    Dim dt As Double
                    ' The employee's own hours for the weekday count only when above 0; otherwise
                    ' the roster's working day applies.
                    m.Regels.Add(New LoonRegel With {.MedewerkerId = l.Mw, .Naam = l.Naam, .Nummer = l.Nummer, .Datum = l.Datum, .Looncode = l.Lc, .Uren = l.Uren,
                        .Dagtaak = If(dagtaken.TryGetValue((l.Mw, (l.Datum.DayOfWeek + 6) Mod 7), dt) AndAlso dt > 0, dt, Dagtaak.Uren(RoosterVan(regels, l.Datum)))})
                Next

                ' One error is added per employee without a number, named after the first row.
                For Each g In m.Regels.Where(Function(r) r.Nummer = "").GroupBy(Function(r) r.MedewerkerId)
                    m.Controles.Add(New LoonControle With {.Waarschuwing = False, .MedewerkerId = g.Key, .Tekst = $"{g.First().Naam}: geen werknemernummer ({veld})."})
                Next
                ' One error is added per code the profile maps to no performance code, with the
                ' summed hours: 12.5 hours show as "12.5 u".
                For Each g In m.Regels.Where(Function(r) p.Code(r.Looncode) = "").GroupBy(Function(r) r.Looncode)
                    m.Controles.Add(New LoonControle With {.Waarschuwing = False, .Tekst = $"{g.Sum(Function(r) r.Uren):0.##} u met {m.LooncodeNaam(g.Key)} gaan niet mee: geen prestatiecode."})
                Next
                ' Empty working days are counted by the month overview's rule (MaandUren.Ontbrekend).
                Dim maandUren As New MaandUren With {.Jaar = jaar, .Maand = maand, .Feestdagen = Feestdagen(eerste, eerste.AddMonths(1).AddDays(-1)),
                    .Lijnen = lijnen.Select(Function(l) New UrenLijn With {.MedewerkerId = l.Mw, .Datum = l.Datum}).ToList()}
                ' The empty-day and open-week warnings are raised only for the employees in
                ' MedewerkerLijstAsync's list.
                For Each mw In Await MedewerkerLijstAsync(c)
                    Dim leeg = maandUren.Ontbrekend(mw.Id)
                    If leeg > 0 Then m.Controles.Add(New LoonControle With {.MedewerkerId = mw.Id, .Tekst = $"{mw.Naam}: {leeg} lege werkdag(en)."})
                    ' These are the ISO week numbers of days that have at least one group not
                    ' fully approved, each week listed once.
                    Dim open = lijnen.Where(Function(l) l.Mw = mw.Id AndAlso Not l.Afgesloten).Select(Function(l) Globalization.ISOWeek.GetWeekOfYear(l.Datum)).Distinct().ToList()
                    If open.Count > 0 Then m.Controles.Add(New LoonControle With {.MedewerkerId = mw.Id, .Tekst = $"{mw.Naam}: week {String.Join(", ", open)} niet afgesloten."})
                Next

                ' Without a row for the month, an empty LoonMaandStand is used, so ExportOp has no
                ' value.
                m.Stand = If(Await c.QueryFirstOrDefaultAsync(Of LoonMaandStand)("
SELECT CAST(vergrendeld AS bit) AS Vergrendeld, export_op AS ExportOp, ISNULL(export_door, N'') AS ExportDoor, ISNULL(bestand, N'') AS Bestand,
       ISNULL(uren, 0) AS Uren, ISNULL(lijnen, 0) AS Lijnen, ontgrendeld_op AS OntgrendeldOp, ISNULL(ontgrendeld_door, N'') AS OntgrendeldDoor, ISNULL(reden, N'') AS Reden
FROM TALTENIX.erp_loonmaand WHERE jaar = @jaar AND maand = @maand", New With {jaar, maand}), New LoonMaandStand)
                If m.Stand.ExportOp.HasValue Then
                    ' This counts the month's lines created or changed after the export. ts_crea
                    ' stands in when ts_modif is NULL.
                    m.GewijzigdNaExport = Await c.ExecuteScalarAsync(Of Integer)("
SELECT COUNT(*) FROM TALTENIX.followup_labor_analytical WHERE [date] >= @van AND [date] < @tot AND ISNULL(ts_modif, ts_crea) > @op",
                        New With {tijd.van, tijd.tot, .op = m.Stand.ExportOp.Value})
                End If
                Return m
            End Using
        End Function

        Public Async Function VergrendelAsync(jaar As Integer, maand As Integer, bestand As String, uren As Double, lijnen As Integer) As Task Implements ILoonExport.VergrendelAsync
            Using c = Await OpenAsync()
                ' The MERGE locks the month and records the export in one statement, either
                ' inserting the month's row or overwriting the previous export's details. Any
                ' earlier unlock fields stay as they were.
                Await c.ExecuteAsync("
MERGE TALTENIX.erp_loonmaand AS m USING (VALUES (@jaar, @maand)) AS v (jaar, maand) ON m.jaar = v.jaar AND m.maand = v.maand
WHEN MATCHED THEN UPDATE SET vergrendeld = 1, export_op = GETDATE(), export_door = @wie, bestand = @bestand, uren = @uren, lijnen = @lijnen
WHEN NOT MATCHED THEN INSERT (jaar, maand, vergrendeld, export_op, export_door, bestand, uren, lijnen) VALUES (@jaar, @maand, 1, GETDATE(), @wie, @bestand, @uren, @lijnen);",
                    New With {jaar, maand, .wie = Wie, .bestand = If(bestand, ""), uren, lijnen})
            End Using
        End Function

        Public Async Function OntgrendelAsync(jaar As Integer, maand As Integer, reden As String) As Task Implements ILoonExport.OntgrendelAsync
            Using c = Await OpenAsync()
                ' Only an existing row is changed, so a month that was never exported stays
                ' without a row. The export details are kept.
                Await c.ExecuteAsync("UPDATE TALTENIX.erp_loonmaand SET vergrendeld = 0, ontgrendeld_op = GETDATE(), ontgrendeld_door = @wie, reden = @reden WHERE jaar = @jaar AND maand = @maand",
                    New With {jaar, maand, .wie = Wie, .reden = If(reden, "").Trim()})
            End Using
        End Function

#End Region

    End Class

End Namespace
