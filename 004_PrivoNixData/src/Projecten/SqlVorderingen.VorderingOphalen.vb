' Loads a stored Vordering for a project from state_project, or builds a new one that follows on
' from the project's most recent stored Vordering. Both paths read lines through LijnenAsync and
' map them with NaarLijn. They then call VorigeAsync and VulVorigeHerzieningAsync on the same open
' connection, passing the project's revision_formule code. Only an existing Vordering whose header
' has the revision flag set gets a Herziening through LeesHerzieningAsync.
Imports PrivoNix.Projecten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Projecten
Partial Public Class SqlVorderingen
	Implements IVorderingen


	Public Async Function VorderingAsync(projectId As String, nr As Int32) As Task(Of Vordering) Implements IVorderingen.VorderingAsync
		Using conn As SqlConnection = Await _db.OpenAsync()
			' ISNULL turns missing counts into 0, missing flags into a false bit and a missing
			' remark into an empty string, but the three dates can still come back null.
			Dim kop As KopRij = Await conn.QueryFirstOrDefaultAsync(Of KopRij)(
				"
SELECT startdate AS Van, enddate AS Tot, [date] AS Datum, ISNULL(work_days, 0) AS Werkdagen, ISNULL(feastdays, 0) AS Feestdagen,
       ISNULL(bad_weather, 0) AS Weerverlet, ISNULL(suspension, 0) AS Schorsing, ISNULL(holidays, 0) AS Verlof, ISNULL(divers, 0) AS Divers,
       CAST(ISNULL(ok, 0) AS bit) AS Goedgekeurd, CAST(ISNULL(final_state, 0) AS bit) AS Eindstaat, CAST(ISNULL(fl_invoiced, 0) AS bit) AS Gefactureerd,
       CAST(ISNULL(closed, 0) AS bit) AS Afgesloten, ISNULL(status, 0) AS Status, ISNULL(remark, N'') AS Opmerking, CAST(ISNULL(revision, 0) AS bit) AS Herzien
FROM TALTENIX.state_project WHERE project_id = @projectId AND state_id = @nr",
				New With {.projectId = projectId, .nr = nr})

			' An unknown project or number gives Nothing instead of an empty Vordering, so callers
			' must check for it.
			If kop Is Nothing Then Return Nothing
			' Missing dates fall back to today's date.
			Dim resultaat As New Vordering With {
				.ProjectId = projectId,
				.Nr = nr,
				.Van = If(kop.Van, DateTime.Today),
				.Tot = If(kop.Tot, DateTime.Today),
				.Datum = If(kop.Datum, DateTime.Today),
				.Werkdagen = kop.Werkdagen,
				.Feestdagen = kop.Feestdagen,
				.Weerverlet = kop.Weerverlet,
				.Schorsing = kop.Schorsing,
				.Verlof = kop.Verlof,
				.Divers = kop.Divers,
				.Goedgekeurd = kop.Goedgekeurd,
				.Eindstaat = kop.Eindstaat,
				.Gefactureerd = kop.Gefactureerd,
				.Afgesloten = kop.Afgesloten,
				.Status = kop.Status,
				.Opmerking = kop.Opmerking
			}

			Dim r As List(Of LijnRij) = Await LijnenAsync(conn, projectId, nr)
			resultaat.Lijnen = r.Select(AddressOf NaarLijn).ToList()
			Await VorigeAsync(conn, resultaat)

			' ISNULL makes a null formula read as 0, and Dapper returns 0 as the Int32 default
			' when no project row matches.
			Dim formuleCode As Int32 = Await conn.ExecuteScalarAsync(Of Int32)(
				"SELECT ISNULL(revision_formule, 0) FROM TALTENIX.project WHERE id = @projectId",
				New With {.projectId = projectId})
			Await VulVorigeHerzieningAsync(conn, Nothing, resultaat, formuleCode)

			If kop.Herzien Then
				resultaat.Herziening = Await LeesHerzieningAsync(conn, Nothing, projectId, nr, formuleCode)
			End If

			Return resultaat
		End Using
	End Function

	Public Async Function NieuweVorderingAsync(projectId As String) As Task(Of Vordering) Implements IVorderingen.NieuweVorderingAsync
		Using conn As SqlConnection = Await _db.OpenAsync()
			' When the project has no rows, QueryFirstOrDefaultAsync returns the default tuple, so
			' nr is 0 and einde is Nothing.
			Dim laatste As (nr As Int32, einde As DateTime?) = Await conn.QueryFirstOrDefaultAsync(Of (Int32, DateTime?))(
				"SELECT TOP 1 state_id, enddate FROM TALTENIX.state_project WHERE project_id = @projectId ORDER BY state_id DESC",
				New With {.projectId = projectId})

			Dim resultaat As New Vordering With {
				.ProjectId = projectId,
				.Datum = DateTime.Today
			}
			' With no earlier Vordering, the lines of number 1 are used as a template, with every
			' previous and current quantity and percentage reset to zero.
			If laatste.nr = 0 Then
				Dim r As List(Of LijnRij) = Await LijnenAsync(conn, projectId, 1)
				resultaat.Lijnen = r.Select(AddressOf NaarLijn).ToList()
				For Each l As VorderingLijn In resultaat.Lijnen
					l.Vorig = 0
					l.Nu = 0
					l.PercLeveringVorig = 0
					l.PercLeveringNu = 0
				Next
				resultaat.Van = New Date(DateTime.Today.Year, DateTime.Today.Month, 1)
			Else
				Dim r As List(Of LijnRij) = Await LijnenAsync(conn, projectId, laatste.nr)
				' The new Vordering starts where the last one ended. The last Uitgevoerd becomes
				' Vorig, the last PercLevNu becomes PercLeveringVorig, and the current values
				' start at zero.
				resultaat.Lijnen = r.Select(Function(l As LijnRij)
										   Dim vl As VorderingLijn = NaarLijn(l)
										   vl.Vorig = l.Uitgevoerd
										   vl.Nu = 0
										   vl.PercLeveringVorig = l.PercLevNu
										   vl.PercLeveringNu = 0
										   Return vl
									   End Function).ToList()
				' An end date of 31 March gives Van 1 April; a missing end date falls back to the
				' first day of the current month.
				resultaat.Van = If(laatste.einde Is Nothing,
					New Date(DateTime.Today.Year, DateTime.Today.Month, 1),
					laatste.einde.Value.Date.AddDays(1))
			End If
			' The period always ends on the last day of Van's month. For example, Van 15 April
			' gives 1 April, then 1 May, then 30 April.
			resultaat.Tot = New Date(resultaat.Van.Year, resultaat.Van.Month, 1).AddMonths(1).AddDays(-1)
			resultaat.Werkdagen = Vordering.TelWerkdagen(resultaat.Van, resultaat.Tot)
			Await VorigeAsync(conn, resultaat)

			Dim formuleCode As Int32 = Await conn.ExecuteScalarAsync(Of Int32)(
				"SELECT ISNULL(revision_formule, 0) FROM TALTENIX.project WHERE id = @projectId",
				New With {.projectId = projectId})
			Await VulVorigeHerzieningAsync(conn, Nothing, resultaat, formuleCode)

			Return resultaat
		End Using
	End Function

End Class
End Namespace
