Imports Dapper
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Uren

Namespace Uren

    ''' <summary>
    ''' De weekplanning (IPlanning) en het planbord (IPlanbord). Projectplanning staat per
    ''' medewerker en dag in TALTENIX.erp_planning; werkbonnen komen met hun afspraak en
    ''' techniekers (workdoc_employee) op het bord.
    ''' </summary>
    Partial Public Class SqlUren
        Implements IPlanning, IPlanbord

        ''' <summary>
        ''' Shared SELECT for planned project days. The text ends in "WHERE ", so each caller
        ''' appends its own condition and ordering, as PlanWeekAsync and PlanbordAsync do with a
        ''' date range. The LEFT JOINs keep a planning row even when its project or relation is
        ''' missing, with empty names. Werfleider is 1 only when the planned employee is the
        ''' project's yard_manager. Klant takes the relation's name first and falls back to the
        ''' project's own name.
        ''' </summary>
        Private Const PlanSql As String = "
SELECT g.datum AS Datum, g.employee_id AS MedewerkerId, g.project_id AS ProjectId, ISNULL(p.descr, N'') AS ProjectNaam, ISNULL(g.omschrijving, N'') AS Omschrijving,
       CAST(CASE WHEN p.yard_manager = g.employee_id THEN 1 ELSE 0 END AS bit) AS Werfleider, g.van AS Van, g.tot AS Tot,
       ISNULL(COALESCE(r.name, p.name), N'') AS Klant, ISNULL(r.city, N'') AS Gemeente
FROM TALTENIX.erp_planning AS g LEFT JOIN TALTENIX.project AS p ON p.id = g.project_id LEFT JOIN TALTENIX.relation AS r ON r.id = p.relation_id
WHERE "

        ''' <summary>
        ''' One row per workdoc and assigned technician. A workdoc with three technicians yields
        ''' three rows, and one with no technician yields a single row with MedewerkerId 0, because
        ''' the SQL applies ISNULL to the joined employee.
        ''' </summary>
        Private Class WerkbonRij
            Public Property Sleutel As String = ""
            Public Property MedewerkerId As Integer
            Public Property Technieker As String = ""
            Public Property Aanvang As Date?
            Public Property Einde As Date?
            Public Property Klant As String = ""
            Public Property Gemeente As String = ""
            Public Property ProjectId As String = ""
            Public Property Omschrijving As String = ""
            Public Property Status As String = ""
            Public Property Toestand As String = ""
        End Class

        ''' <summary>
        ''' Reads workdocs that are not cancelled as planbord items. The text of waar is pasted
        ''' after the cancellation filter, so it may also carry an ORDER BY, as InTePlannenAsync
        ''' does. The parameters in param must match the names used in waar.
        ''' </summary>
        Private Async Function WerkbonnenAsync(c As SqlConnection, waar As String, param As Object) As Task(Of List(Of PlanbordItem))
            ' The work text has carriage returns turned into spaces and line feeds removed before
            ' it is cut to 120 characters. Toestand checks invoiced or transferred first, so a
            ' workdoc that is both finished and invoiced shows Gefactureerd.
            Dim rijen = (Await c.QueryAsync(Of WerkbonRij)($"
SELECT w.id AS Sleutel, ISNULL(we.employee_id, 0) AS MedewerkerId, LTRIM(RTRIM(ISNULL(e.name, N''))) AS Technieker,
       w.appointment_time AS Aanvang, w.appointment_time_to AS Einde, ISNULL(w.name, N'') AS Klant, ISNULL(w.city, N'') AS Gemeente,
       ISNULL(w.project_id, N'') AS ProjectId, ISNULL(s.descr_l1, N'') AS Status,
       LEFT(REPLACE(REPLACE(ISNULL(CAST(t.txt AS nvarchar(max)), N''), CHAR(13), N' '), CHAR(10), N''), 120) AS Omschrijving,
       CASE WHEN ISNULL(w.fl_invoice, 0) <> 0 OR ISNULL(w.fl_transfered, 0) <> 0 THEN N'Gefactureerd' WHEN ISNULL(w.fl_finished, 0) <> 0 THEN N'Afgewerkt' ELSE N'' END AS Toestand
FROM TALTENIX.workdoc AS w
LEFT JOIN TALTENIX.workdoc_employee AS we ON we.workdoc_id = w.id LEFT JOIN TALTENIX.employee AS e ON e.id = we.employee_id
LEFT JOIN TALTENIX.txt AS t ON t.txt_id = w.workdescr AND ISNULL(w.workdescr, 0) <> 0
LEFT JOIN {_db.SchemaPrefix}code AS s ON s.code = 57 AND s.value = w.status
WHERE ISNULL(w.fl_canceled, 0) = 0 AND {waar}", param)).ToList()
            ' The lookup groups rows by the untrimmed workdoc id. This lets each item list in Ook
            ' the other technicians on the same workdoc, leaving out itself and blank names. For
            ' example, technicians 1 and 2 on one workdoc give two items, with Ook holding the
            ' other one's name. For the times, a start at 08:00 with an end at 12:00 the same day
            ' gives Van 08:00 and Tot 12:00. A start at midnight with an end the next day gives
            ' Van 00:00 and no Tot.
            Dim perBon = rijen.ToLookup(Function(r) r.Sleutel)
            ' An appointment at midnight without an end is a whole day; an end on another day keeps only the start.
            Return rijen.Select(Function(r) New PlanbordItem With {
                .Soort = "Werkbon", .Sleutel = r.Sleutel.Trim(), .MedewerkerId = r.MedewerkerId, .Datum = r.Aanvang?.Date,
                .Van = If(r.Aanvang.HasValue AndAlso (r.Aanvang.Value.TimeOfDay <> TimeSpan.Zero OrElse r.Einde.HasValue), r.Aanvang?.TimeOfDay, Nothing),
                .Tot = If(r.Aanvang.HasValue AndAlso r.Einde.HasValue AndAlso r.Einde.Value.Date = r.Aanvang.Value.Date, r.Einde?.TimeOfDay, Nothing),
                .Klant = r.Klant.Trim(), .Gemeente = r.Gemeente.Trim(), .ProjectId = r.ProjectId.Trim(), .Omschrijving = r.Omschrijving, .Status = r.Status.Trim(),
                .Toestand = r.Toestand, .Ook = String.Join(", ", perBon(r.Sleutel).Where(Function(x) x.MedewerkerId <> r.MedewerkerId AndAlso x.Technieker <> "").Select(Function(x) x.Technieker))}).ToList()
        End Function

        ''' <summary>Afwezigheid (V, Z, F, A zoals in het maandoverzicht) en geboekte uren per medewerker en dag.</summary>
        Private Async Function BezettingAsync(c As SqlConnection, van As Date, dagen As Integer,
                                              afwezig As Dictionary(Of (Mw As Integer, Datum As Date), String), geboekt As Dictionary(Of (Mw As Integer, Datum As Date), Double)) As Task
            ' Collects what the month overview needs: the processing rules, the wage codes, the
            ' leave wage codes and every booked hour line in the half-open range from van to van
            ' plus dagen. The MaandUren object then judges each cell.
            Dim m As New MaandUren With {.Regels = Await InstellingAsync(Of VerwerkRegels)(c, VerwerkSleutel), .Looncodes = Await LooncodesAsync(c),
                .VerlofCodes = (Await InstellingAsync(Of List(Of VerlofSoort))(c, VerlofSleutel)).Select(Function(s) s.Looncode).ToHashSet(),
                .Lijnen = (Await c.QueryAsync(Of UrenLijn)("
SELECT employee_id AS MedewerkerId, CAST([date] AS date) AS Datum, CAST(ISNULL(hours, 0) AS float) AS Uren, ISNULL(labor_type, 0) AS Looncode
FROM TALTENIX.followup_labor_analytical WHERE [date] >= @van AND [date] < @tot", New With {van, .tot = van.AddDays(dagen)})).ToList()}
            ' Each employee and day with booked lines becomes one group. Days without any line are
            ' never visited, so they get no entry in either dictionary. Existing keys in the
            ' caller's dictionaries are overwritten.
            For Each g In m.Lijnen.GroupBy(Function(l) (l.MedewerkerId, l.Datum))
                Dim cel = m.Cel(g.Key.MedewerkerId, g.Key.Datum)
                ' Only the four absence codes are recorded. Any other cell value leaves afwezig
                ' untouched, but the hours below are stored anyway.
                If {"V", "Z", "F", "A"}.Contains(cel) Then afwezig((g.Key.MedewerkerId, g.Key.Datum)) = cel
                geboekt((g.Key.MedewerkerId, g.Key.Datum)) = g.Sum(Function(l) l.Uren)
            Next
        End Function

        ''' <summary>
        ''' Runs on the caller's transaction, so the check and the inserts that follow see the same
        ''' connection state.
        ''' </summary>
        Private Shared Async Function ProjectBestaatAsync(c As SqlConnection, tx As SqlTransaction, projectId As String) As Task(Of Boolean)
            Return Await c.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM TALTENIX.project WHERE id = @projectId", New With {projectId}, tx) > 0
        End Function

        ''' <summary>
        ''' Inserts one planning row only when the employee has no row for that project on that day.
        ''' It returns the affected count, 0 or 1, which PlanAsync adds up as new bookings. The time
        ''' part of d is dropped, and an omschrijving of Nothing is stored as an empty string.
        ''' </summary>
        Private Async Function PlanDagAsync(c As SqlConnection, tx As SqlTransaction, projectId As String, mw As Integer, d As Date, omschrijving As String, van As TimeSpan?, tot As TimeSpan?) As Task(Of Integer)
            Return Await c.ExecuteAsync("
INSERT INTO TALTENIX.erp_planning (datum, employee_id, project_id, omschrijving, van, tot, ts_crea, user_crea)
SELECT @d, @mw, @projectId, @omschrijving, @van, @tot, GETDATE(), @wie
WHERE NOT EXISTS (SELECT 1 FROM TALTENIX.erp_planning WHERE employee_id = @mw AND datum = @d AND project_id = @projectId)",
                New With {.d = d.Date, mw, projectId, .omschrijving = If(omschrijving, ""), van, tot, .wie = Wie}, tx)
        End Function

#Region "Weekplanning"

        Public Async Function PlanWeekAsync(maandag As Date) As Task(Of PlanWeek) Implements IPlanning.PlanWeekAsync
            ' Any date in the week is moved to its Monday, so the week always covers seven days
            ' from that Monday onward.
            maandag = UrenRegels.Maandag(maandag)
            Using c = Await OpenAsync()
                ' The holidays are asked for up to Sunday inclusive, while the items use the
                ' half-open range up to the next Monday.
                Dim w As New PlanWeek With {.Maandag = maandag, .Medewerkers = Await MedewerkerLijstAsync(c, True), .Feestdagen = Feestdagen(maandag, maandag.AddDays(6)),
                    .Dagtaken = Await DagtakenAsync(c), .Ploegen = Await PloegenAsync(c),
                    .Items = (Await c.QueryAsync(Of PlanItem)(PlanSql & "g.datum >= @van AND g.datum < @tot ORDER BY g.datum, g.id", New With {.van = maandag, .tot = maandag.AddDays(7)})).ToList()}
                ' Fills the week's Afwezig and Geboekt dictionaries in place.
                Await BezettingAsync(c, maandag, 7, w.Afwezig, w.Geboekt)
                Return w
            End Using
        End Function

        ''' <summary>Plant het project voor elke medewerker op elke dag; met vervang gaat wat daar anders gepland stond weg.</summary>
        Public Async Function PlanAsync(medewerkers As IEnumerable(Of Integer), dagen As IEnumerable(Of Date), projectId As String, omschrijving As String, vervang As Boolean) As Task(Of (boekingen As Integer, fout As String)) Implements IPlanning.PlanAsync
            ' An empty or Nothing project is refused before any connection is opened.
            projectId = If(projectId, "").Trim()
            If projectId = "" Then Return (0, "Kies een project.")
            Using c = Await OpenAsync(), tx = c.BeginTransaction()
                ' Returning here skips Commit, so the transaction is rolled back when it is
                ' disposed. Nothing has been written at this point.
                If Not Await ProjectBestaatAsync(c, tx, projectId) Then Return (0, $"Project {projectId} bestaat niet.")
                Dim n = 0
                ' Employees and days are deduplicated, and days are compared on their date part,
                ' so a cell is never handled twice.
                For Each mw In medewerkers.Distinct()
                    For Each d In dagen.Select(Function(x) x.Date).Distinct()
                        If vervang Then
                            ' With vervang, rows for other projects in the cell are removed. A row
                            ' for this same project is kept, so PlanDagAsync then skips that cell.
                            Await c.ExecuteAsync("DELETE FROM TALTENIX.erp_planning WHERE employee_id = @mw AND datum = @d AND project_id <> @projectId", New With {mw, d, projectId}, tx)
                        End If
                        ' Only new rows are counted. For example, 2 employees over 3 days, with
                        ' one cell already holding this project, give 5.
                        n += Await PlanDagAsync(c, tx, projectId, mw, d, omschrijving, Nothing, Nothing)
                    Next
                Next
                ' All deletes and inserts become visible together. Empty lists still commit and
                ' return (0, "").
                tx.Commit()
                Return (n, "")
            End Using
        End Function

        ''' <summary>Wist de planning in de cellen; met een project enkel dat project.</summary>
        Public Async Function WisPlanningAsync(medewerkers As IEnumerable(Of Integer), dagen As IEnumerable(Of Date), projectId As String) As Task(Of Integer) Implements IPlanning.WisPlanningAsync
            ' Days are reduced to their date part and deduplicated. If either list is empty, 0 is
            ' returned without touching the database.
            Dim mws = medewerkers.Distinct().ToList(), ds = dagen.Select(Function(x) x.Date).Distinct().ToList()
            If mws.Count = 0 OrElse ds.Count = 0 Then Return 0
            Using c = Await OpenAsync()
                ' Dapper expands the IN lists into parameters. A blank project removes every
                ' project in the chosen cells. The result is the number of rows deleted.
                Return Await c.ExecuteAsync("DELETE FROM TALTENIX.erp_planning WHERE employee_id IN @mws AND datum IN @ds AND (@projectId = N'' OR project_id = @projectId)",
                                            New With {mws, ds, .projectId = If(projectId, "").Trim()})
            End Using
        End Function

        ''' <summary>Zet de planning van een week ook in een andere week; wat daar al staat, blijft.</summary>
        Public Async Function KopieerPlanWeekAsync(vanMaandag As Date, naarMaandag As Date) As Task(Of Integer) Implements IPlanning.KopieerPlanWeekAsync
            ' Both weeks are reduced to their Monday. The offset in days between them shifts every
            ' copied row, so a target two weeks later gives a shift of 14.
            vanMaandag = UrenRegels.Maandag(vanMaandag)
            Using c = Await OpenAsync()
                ' A row whose employee, shifted day and project already exist at the target is
                ' skipped. Copying a week onto itself therefore inserts nothing. The times are
                ' copied, while the creation user and timestamp are new. The result is the number
                ' of rows inserted.
                Return Await c.ExecuteAsync("
INSERT INTO TALTENIX.erp_planning (datum, employee_id, project_id, omschrijving, van, tot, ts_crea, user_crea)
SELECT DATEADD(day, @verschil, g.datum), g.employee_id, g.project_id, g.omschrijving, g.van, g.tot, GETDATE(), @wie
FROM TALTENIX.erp_planning AS g
WHERE g.datum >= @van AND g.datum < @tot
  AND NOT EXISTS (SELECT 1 FROM TALTENIX.erp_planning AS x WHERE x.employee_id = g.employee_id AND x.datum = DATEADD(day, @verschil, g.datum) AND x.project_id = g.project_id)",
                    New With {.verschil = (UrenRegels.Maandag(naarMaandag) - vanMaandag).Days, .wie = Wie, .van = vanMaandag, .tot = vanMaandag.AddDays(7)})
            End Using
        End Function

        ''' <summary>
        ''' Per project dat rond deze week gepland is (en de extra projecten): het budget, de
        ''' gepresteerde uren, de uren die vanaf vandaag gepland staan en die van deze week. Een
        ''' geplande dag telt zijn tijden, of anders de dagtaak van de medewerker.
        ''' </summary>
        Public Async Function UrenBudgetAsync(maandag As Date, Optional extra As IEnumerable(Of String) = Nothing) As Task(Of List(Of ProjectUrenBudget)) Implements IPlanning.UrenBudgetAsync
            ' Normalised to Monday, because DezeWeek below counts seven days from this date.
            maandag = UrenRegels.Maandag(maandag)
            Using c = Await OpenAsync()
                ' Projects planned from one week before through the week after the chosen week,
                ' together with the extra ids. The ids are trimmed, blanks are dropped and
                ' duplicates are removed case-insensitively.
                Dim ids = (Await c.QueryAsync(Of String)("SELECT DISTINCT project_id FROM TALTENIX.erp_planning WHERE datum >= @van AND datum < @tot",
                                                         New With {.van = maandag.AddDays(-7), .tot = maandag.AddDays(14)})).
                    Concat(If(extra, Enumerable.Empty(Of String)())).Select(Function(x) If(x, "").Trim()).Where(Function(x) x <> "").Distinct(StringComparer.OrdinalIgnoreCase).ToList()
                If ids.Count = 0 Then Return New List(Of ProjectUrenBudget)
                ' GepresteerdeUren sums every booked hour ever recorded on the project, not only
                ' this week's. Ids missing from the project table get no row.
                Dim budget = (Await c.QueryAsync(Of ProjectUrenBudget)("
SELECT p.id AS ProjectId, ISNULL(p.descr, N'') AS Naam, ISNULL(COALESCE(r.name, p.name), N'') AS Klant,
       CAST(ISNULL(p.estimated_total_hours_to_execute, 0) AS float) AS BudgetUren,
       CAST(ISNULL((SELECT SUM(l.hours) FROM TALTENIX.followup_labor_analytical AS l WHERE l.project_id = p.id), 0) AS float) AS GepresteerdeUren
FROM TALTENIX.project AS p LEFT JOIN TALTENIX.relation AS r ON r.id = p.relation_id WHERE p.id IN @ids ORDER BY p.id", New With {ids})).ToList()
                ' This PlanWeek is built only for its Dagtaken, so that DagtaakVan can supply the
                ' hours of a planned day without times.
                Dim week As New PlanWeek With {.Dagtaken = Await DagtakenAsync(c)}
                ' The earlier of the Monday and today, so one query covers both the hours from
                ' today onward and the whole chosen week, even when that week lies in the past.
                Dim vanaf = If(maandag < Date.Today, maandag, Date.Today)
                Dim gepland = Await c.QueryAsync(Of (Project As String, Mw As Integer, Datum As Date, Van As TimeSpan?, Tot As TimeSpan?))(
                    "SELECT project_id, employee_id, datum, van, tot FROM TALTENIX.erp_planning WHERE project_id IN @ids AND datum >= @vanaf", New With {ids, vanaf})
                ' A day from 07:30 to 16:00 counts 8.5 hours. A day with a missing time, or an end
                ' not after its start, counts the employee's day task for that date instead.
                Dim uren = Function(g As (Project As String, Mw As Integer, Datum As Date, Van As TimeSpan?, Tot As TimeSpan?)) _
                    If(g.Van.HasValue AndAlso g.Tot.HasValue AndAlso g.Tot.Value > g.Van.Value, (g.Tot.Value - g.Van.Value).TotalHours, week.DagtaakVan(g.Mw, g.Datum))
                For Each b In budget
                    ' Project ids are compared trimmed and case-insensitively, because the ids in
                    ' the planning table may carry padding.
                    Dim eigen = gepland.Where(Function(g) String.Equals(g.Project.Trim(), b.ProjectId.Trim(), StringComparison.OrdinalIgnoreCase)).ToList()
                    b.ProjectId = b.ProjectId.Trim()
                    b.GeplandeUren = eigen.Where(Function(g) g.Datum >= Date.Today).Sum(uren)
                    b.DezeWeek = eigen.Where(Function(g) g.Datum >= maandag AndAlso g.Datum < maandag.AddDays(7)).Sum(uren)
                Next
                Return budget
            End Using
        End Function

#End Region

#Region "Planbord"

        ''' <summary>
        ''' Taking the date part and enforcing a minimum of one day means a call with zero or
        ''' negative days still shows a single day.
        ''' </summary>
        Public Async Function PlanbordAsync(van As Date, dagen As Integer) As Task(Of Planbord) Implements IPlanbord.PlanbordAsync
            van = van.Date
            dagen = Math.Max(1, dagen)
            Using c = Await OpenAsync()
                Dim b As New Planbord With {.Van = van, .Dagen = dagen, .Medewerkers = Await MedewerkerLijstAsync(c, True),
                    .Feestdagen = Feestdagen(van, van.AddDays(dagen - 1)), .Dagtaken = Await DagtakenAsync(c)}
                ' Only the absences are kept. The booked hours go into a dictionary that is thrown
                ' away.
                Await BezettingAsync(c, van, dagen, b.Afwezig, New Dictionary(Of (Mw As Integer, Datum As Date), Double))
                Dim p = New With {van, .tot = van.AddDays(dagen)}
                ' Workdocs whose appointment falls in the range are added, and those without a
                ' technician (MedewerkerId 0) are dropped. Workdocs without an appointment time
                ' never match the range.
                b.Items.AddRange((Await WerkbonnenAsync(c, "w.appointment_time >= @van AND w.appointment_time < @tot", p)).Where(Function(i) i.MedewerkerId <> 0))
                For Each i In Await c.QueryAsync(Of PlanbordItem)(PlanSql & "g.datum >= @van AND g.datum < @tot ORDER BY g.datum, g.id", p)
                    ' Project rows use the project id as their Sleutel, so VerplaatsAsync can tell
                    ' both kinds apart by Soort and find them by Sleutel.
                    i.Soort = "Project" : i.Sleutel = i.ProjectId
                    b.Items.Add(i)
                Next
                Return b
            End Using
        End Function

        ''' <summary>Open werkbonnen zonder technieker, eerst die met een afspraak.</summary>
        Public Async Function InTePlannenAsync(Optional max As Integer = 100) As Task(Of List(Of PlanbordItem)) Implements IPlanbord.InTePlannenAsync
            Using c = Await OpenAsync()
                ' A workdoc with no workdoc_employee row at all and not finished, invoiced or
                ' transferred. Those with an appointment come first, in time order, and then the
                ' rest by workdoc date, newest first. Take(max) cuts the list after every row has
                ' been read.
                Return (Await WerkbonnenAsync(c, "we.workdoc_id IS NULL AND ISNULL(w.fl_finished, 0) = 0 AND ISNULL(w.fl_invoice, 0) = 0 AND ISNULL(w.fl_transfered, 0) = 0
ORDER BY CASE WHEN w.appointment_time IS NULL THEN 1 ELSE 0 END, w.appointment_time, w.[date] DESC", Nothing)).Take(max).ToList()
            End Using
        End Function

        ''' <summary>
        ''' Een werkbon krijgt de nieuwe afspraak en technieker; een geplande projectdag verhuist
        ''' naar de nieuwe medewerker, dag en uren.
        ''' </summary>
        Public Async Function VerplaatsAsync(item As PlanbordItem, naarMedewerker As Integer, naarDatum As Date, van As TimeSpan?, tot As TimeSpan?) As Task(Of String) Implements IPlanbord.VerplaatsAsync
            ' Only the date of the target day is kept.
            naarDatum = naarDatum.Date
            Using c = Await OpenAsync(), tx = c.BeginTransaction()
                ' Without an item date, the old day falls back to the target day. The new
                ' appointment starts at the target date plus van, or at midnight when van is
                ' Nothing.
                Dim p = New With {.id = item.Sleutel, .mw = naarMedewerker, .oud = item.MedewerkerId, .d = naarDatum, .oudDatum = If(item.Datum, naarDatum).Date,
                                  .project = item.ProjectId, van, tot, .begin = naarDatum.Add(If(van, TimeSpan.Zero)), .einde = Tijd(naarDatum, tot), .wie = Wie}
                Select Case item.Soort
                    Case "Werkbon"
                        ' With no matching row, QueryFirstOrDefaultAsync returns the default
                        ' tuple, so Bestaat 0 means the workdoc is gone.
                        Dim werkbon = Await c.QueryFirstOrDefaultAsync(Of (Bestaat As Integer, Identiteit As Integer, Gefactureerd As Boolean))(
                            "SELECT 1, ISNULL(id_identity, 0), CAST(CASE WHEN ISNULL(fl_invoice, 0) <> 0 OR ISNULL(fl_transfered, 0) <> 0 THEN 1 ELSE 0 END AS bit) FROM TALTENIX.workdoc WHERE id = @id", p, tx)
                        ' The early returns leave the transaction uncommitted, so nothing is
                        ' changed.
                        If werkbon.Bestaat = 0 Then Return $"Werkbon {item.Sleutel} bestaat niet meer."
                        If werkbon.Gefactureerd Then Return $"Werkbon {item.Sleutel} is al gefactureerd."
                        Await c.ExecuteAsync("UPDATE TALTENIX.workdoc SET appointment_time = @begin, appointment_time_to = @einde, fl_planned = 1, ts_modif = GETDATE(), user_modif = @wie WHERE id = @id", p, tx)
                        If naarMedewerker <> item.MedewerkerId Then
                            ' Checks whether the target technician is already on this workdoc.
                            ' This decides whether the old link is dropped or moved.
                            Dim al = Await c.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM TALTENIX.workdoc_employee WHERE workdoc_id = @id AND employee_id = @mw", p, tx) > 0
                            ' With an old technician, the old row is deleted if the target is
                            ' already present, which avoids a duplicate link. Otherwise the old
                            ' row is handed over to the target.
                            If item.MedewerkerId <> 0 Then
                                Await c.ExecuteAsync(If(al, "DELETE FROM TALTENIX.workdoc_employee WHERE workdoc_id = @id AND employee_id = @oud",
                                    "UPDATE TALTENIX.workdoc_employee SET employee_id = @mw, ts_modif = GETDATE(), user_modif = @wie WHERE workdoc_id = @id AND employee_id = @oud"), p, tx)
                            ElseIf Not al Then
                                ' seq_nr is numbered within this workdoc, while id_identity is
                                ' numbered over the whole table. Both are read inside the
                                ' transaction.
                                Dim seq = Await Nummering.MaxPlusEenAsync(c, tx, "TALTENIX.workdoc_employee", "seq_nr", 1, "workdoc_id = @id", New With {.id = item.Sleutel})
                                Dim identiteit = Await Nummering.MaxPlusEenAsync(c, tx, "TALTENIX.workdoc_employee", "id_identity", 1)
                                ' id_workdoc takes the workdoc's id_identity read at the start.
                                Await c.ExecuteAsync("
INSERT INTO TALTENIX.workdoc_employee (employee_id, workdoc_id, id_identity, id_workdoc, seq_nr, ts_crea, user_crea, ts_modif, user_modif)
VALUES (@mw, @id, @identiteit, @werkbon, @seq, GETDATE(), @wie, GETDATE(), @wie)",
                                    New With {.mw = naarMedewerker, .id = item.Sleutel, identiteit, .werkbon = werkbon.Identiteit, seq, .wie = Wie}, tx)
                            End If
                        End If
                    Case "Project"
                        ' The same project already planned at the target merges with the moved day.
                        Await c.ExecuteAsync("DELETE FROM TALTENIX.erp_planning WHERE employee_id = @mw AND datum = @d AND project_id = @project AND NOT (employee_id = @oud AND datum = @oudDatum)", p, tx)
                        ' No updated row means the source day is gone. Returning here skips
                        ' Commit, so the delete just above is rolled back as well.
                        If Await c.ExecuteAsync("UPDATE TALTENIX.erp_planning SET employee_id = @mw, datum = @d, van = @van, tot = @tot WHERE employee_id = @oud AND datum = @oudDatum AND project_id = @project", p, tx) = 0 Then
                            Return "Deze planning bestaat niet meer."
                        End If
                    Case Else
                        ' Any other kind is refused, and nothing has been written yet.
                        Return "Dit item wordt niet op het planbord verplaatst."
                End Select
                ' Reached only by the two handled kinds. The appointment, the technician change or
                ' the moved planning day become visible together.
                tx.Commit()
                Return ""
            End Using
        End Function

        Public Async Function PlanProjectAsync(projectId As String, medewerker As Integer, dagen As IEnumerable(Of Date), van As TimeSpan?, tot As TimeSpan?) As Task(Of String) Implements IPlanbord.PlanProjectAsync
            projectId = If(projectId, "").Trim()
            If projectId = "" Then Return "Kies een project."
            ' Days are handled on their date part and deduplicated, all within one transaction.
            Using c = Await OpenAsync(), tx = c.BeginTransaction()
                If Not Await ProjectBestaatAsync(c, tx, projectId) Then Return $"Project {projectId} bestaat niet."
                For Each d In dagen.Select(Function(x) x.Date).Distinct()
                    ' A day already planned for this project takes the new hours.
                    If Await c.ExecuteAsync("UPDATE TALTENIX.erp_planning SET van = @van, tot = @tot WHERE employee_id = @medewerker AND datum = @d AND project_id = @projectId",
                                            New With {van, tot, medewerker, d, projectId}, tx) = 0 Then
                        ' Reached only when the update found no row, so the day is inserted with
                        ' the given hours.
                        Await PlanDagAsync(c, tx, projectId, medewerker, d, "", van, tot)
                    End If
                Next
                tx.Commit()
                Return ""
            End Using
        End Function

        Public Async Function WisProjectdagAsync(projectId As String, medewerker As Integer, dag As Date) As Task(Of String) Implements IPlanbord.WisProjectdagAsync
            Using c = Await OpenAsync()
                ' The project id is trimmed, and a Nothing project becomes an empty string.
                Await c.ExecuteAsync("DELETE FROM TALTENIX.erp_planning WHERE employee_id = @medewerker AND datum = @d AND project_id = @projectId",
                                     New With {medewerker, .d = dag.Date, .projectId = If(projectId, "").Trim()})
                ' Returns an empty string whether or not a row was deleted.
                Return ""
            End Using
        End Function

        ''' <summary>Actieve, niet vergrendelde projecten om in te plannen.</summary>
        Public Async Function PlanbareProjectenAsync(tekst As String, Optional max As Integer = 60) As Task(Of List(Of PlanbordItem)) Implements IPlanbord.PlanbareProjectenAsync
            tekst = If(tekst, "").Trim()
            Using c = Await OpenAsync()
                ' A blank text lists all active, unlocked projects up to max. Otherwise a project
                ' matches on an id starting with the text, or on the text anywhere in the
                ' description or customer name. Id-prefix matches come first, then ids from high
                ' to low.
                Dim lijst = (Await c.QueryAsync(Of PlanbordItem)("
SELECT TOP (@max) LTRIM(RTRIM(p.id)) AS ProjectId, ISNULL(p.descr, N'') AS Omschrijving, ISNULL(COALESCE(r.name, p.name), N'') AS Klant, ISNULL(r.city, N'') AS Gemeente
FROM TALTENIX.project AS p LEFT JOIN TALTENIX.relation AS r ON r.id = p.relation_id
WHERE ISNULL(p.fl_active, 0) <> 0 AND ISNULL(p.fl_locked, 0) = 0
  AND (@tekst = N'' OR p.id LIKE @begin OR p.descr LIKE @patroon OR COALESCE(r.name, p.name) LIKE @patroon)
ORDER BY CASE WHEN p.id LIKE @begin THEN 0 ELSE 1 END, p.id DESC", New With {max, tekst, .begin = tekst & "%", .patroon = "%" & tekst & "%"})).ToList()
                ' Sets the same Soort and Sleutel as the project rows in PlanbordAsync, so a
                ' chosen project behaves like one already on the board.
                For Each i In lijst
                    i.Soort = "Project" : i.Sleutel = i.ProjectId
                Next
                Return lijst
            End Using
        End Function

        Public Async Function MedewerkersAsync(ids As IEnumerable(Of Integer)) As Task(Of List(Of (id As Integer, naam As String))) Implements IPlanbord.MedewerkersAsync
            ' Duplicates are removed. An empty list returns an empty result without opening a
            ' connection.
            Dim lijst = ids.Distinct().ToList()
            If lijst.Count = 0 Then Return New List(Of (id As Integer, naam As String))
            Using c = Await OpenAsync()
                ' The result is sorted by name, and ids not found in the employee table are simply
                ' left out. The Select turns the unnamed tuples into the named ones of the return
                ' type.
                Return (Await c.QueryAsync(Of (Integer, String))("SELECT id, LTRIM(RTRIM(ISNULL(name, N''))) FROM TALTENIX.employee WHERE id IN @lijst ORDER BY name", New With {lijst})).
                    Select(Function(x) (x.Item1, x.Item2)).ToList()
            End Using
        End Function

#End Region

    End Class

End Namespace
