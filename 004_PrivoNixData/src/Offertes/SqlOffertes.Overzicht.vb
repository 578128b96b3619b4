' Reads quote data from SQL Server for a dashboard summary and for the choice lists used by quote
' screens. The summary runs the base quote query once into a temporary table and then sends
' several aggregate selects in one batch. Dapper reads the result sets back in the same order they
' appear in the batch. The choice lists come from numbered code tables, the labor table and the
' system row.
Imports PrivoNix.Offertes
Imports PrivoNix.Documenten
Imports PrivoNix.Uzers
Imports Opdracht = PrivoNix.Projecten.Opdracht
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Offertes

    Partial Public Class SqlOffertes
        Implements IOffertes, Global.PrivoNix.Lijsten.IWeergavebron

        Public Async Function OverzichtAsync() As Threading.Tasks.Task(Of OffertesOverzicht) Implements IOffertes.OverzichtAsync
            Dim bron = Basis()
            ' The base query from Basis() is placed in {0} as a subquery and copied into #o, so
            ' every later aggregate reuses one evaluation. If you add, remove or reorder a SELECT
            ' here, you must change the matching read below.
            Dim sql = String.Format("
DECLARE @vandaag date = CAST(GETDATE() AS date);
DECLARE @maand date = DATEFROMPARTS(YEAR(@vandaag), MONTH(@vandaag), 1);
SELECT * INTO #o FROM ({0}) AS o;
SELECT COUNT(*) AS LopendAantal, ISNULL(SUM(Totaal), 0) AS LopendWaarde,
       (SELECT COUNT(*) FROM #o WHERE UitkomstSql = N'Lopend' AND Opvolgen IS NOT NULL AND Opvolgen <= DATEADD(day, 7, @vandaag)) AS OpvolgenAantal,
       (SELECT AVG(CASE WHEN Totaal > 0 THEN (Totaal - Kost) / Totaal * 100 END) FROM #o WHERE Datum >= DATEADD(month, -12, @vandaag) AND Totaal > 0 AND Kost > 0) AS GemiddeldeMarge
FROM #o WHERE UitkomstSql = N'Lopend' AND Datum >= DATEADD(month, -6, @vandaag);
SELECT SUM(CASE WHEN UitkomstSql = N'Gewonnen' THEN 1 ELSE 0 END) AS g, SUM(CASE WHEN UitkomstSql IN (N'Verloren', N'Geannuleerd') THEN 1 ELSE 0 END) AS v,
       ISNULL(SUM(CASE WHEN UitkomstSql = N'Gewonnen' THEN Totaal END), 0) AS gw, ISNULL(SUM(CASE WHEN UitkomstSql IN (N'Verloren', N'Geannuleerd') THEN Totaal END), 0) AS vw
FROM #o WHERE Datum >= DATEADD(month, -12, @vandaag);
SELECT DATEFROMPARTS(YEAR(Datum), MONTH(Datum), 1) AS Maand, SUM(Totaal) AS Gemaakt,
       SUM(CASE WHEN UitkomstSql = N'Gewonnen' THEN Totaal ELSE 0 END) AS Gewonnen,
       SUM(CASE WHEN UitkomstSql IN (N'Verloren', N'Geannuleerd') THEN Totaal ELSE 0 END) AS Verloren
FROM #o WHERE Datum >= DATEADD(month, -11, @maand) AND Datum <= @vandaag GROUP BY DATEFROMPARTS(YEAR(Datum), MONTH(Datum), 1) ORDER BY 1;
SELECT CASE WHEN Status = N'' THEN N'(geen status)' ELSE Status END AS Status, UitkomstSql AS Uitkomst, COUNT(*) AS Aantal, SUM(Totaal) AS Waarde
FROM #o WHERE Datum >= DATEADD(month, -12, @vandaag) GROUP BY Status, UitkomstSql ORDER BY COUNT(*) DESC;
SELECT TOP (10) * FROM #o WHERE UitkomstSql = N'Lopend' AND Datum >= DATEADD(month, -6, @vandaag) ORDER BY Totaal DESC;
DROP TABLE #o;", bron)

            Using db = Await _db.OpenAsync()
                Using meerdere = Await db.QueryMultipleAsync(sql, commandTimeout:=120)
                    ' The first set counts running quotes from the last six months and sums their
                    ' value. Its follow-up count covers every running quote due within seven days,
                    ' with no age limit. The average margin covers twelve months: for example,
                    ' Totaal 1000 and Kost 750 gives 25.
                    Dim overzicht = Await meerdere.ReadFirstAsync(Of OffertesOverzicht)()

                    Dim score = Await meerdere.ReadFirstAsync(Of (Integer, Integer, Double, Double))()
                    ' Verloren and Geannuleerd both count as lost. For example, 3 won and 1 lost
                    ' gives 0.75. If there is no outcome at all, the score keeps its default,
                    ' which avoids dividing by zero.
                    If score.Item1 + score.Item2 > 0 Then overzicht.ScoreAantal = CDbl(score.Item1) / (score.Item1 + score.Item2)
                    If score.Item3 + score.Item4 > 0 Then overzicht.ScoreWaarde = score.Item3 / (score.Item3 + score.Item4)

                    ' The range starts at the first of the month eleven months back, so there are
                    ' at most twelve buckets. A month with no quotes gets no row.
                    Dim maanden = Await meerdere.ReadAsync(Of (DateTime, Double, Double, Double))()
                    overzicht.Maanden = maanden.Select(Function(x) (x.Item1, x.Item2, x.Item3, x.Item4)).ToList()

                    ' Rows are grouped by the raw status and outcome, and an empty status is shown
                    ' as '(geen status)'. The rows come most frequent first.
                    Dim statussen = Await meerdere.ReadAsync(Of (String, String, Integer, Double))()
                    overzicht.PerStatus = statussen.Select(Function(x) (x.Item1, x.Item2, x.Item3, x.Item4)).ToList()

                    ' These are the ten largest running quotes from the last six months, by total.
                    Dim grootste = Await meerdere.ReadAsync(Of OfferteKort)()
                    overzicht.GrootsteLopend = grootste.ToList()

                    Return overzicht
                End Using
            End Using
        End Function

        Public Async Function KeuzesAsync() As Threading.Tasks.Task(Of OfferteKeuzes) Implements IOffertes.KeuzesAsync
            Using db = Await _db.OpenAsync()
                Dim keuzes As New OfferteKeuzes()
                ' Code 21 holds the statuses and code 20 the measure types. Entries with an empty
                ' description are skipped.
                keuzes.Statussen = (Await db.QueryAsync(Of (Integer, String))($"SELECT value, descr_l1 FROM {_db.Sys}code WHERE code = 21 AND ISNULL(descr_l1, N'') <> N'' ORDER BY value")).Select(Function(x) (x.Item1, x.Item2)).ToList()
                keuzes.Meettypes = (Await db.QueryAsync(Of (Integer, String))($"SELECT value, descr_l1 FROM {_db.Sys}code WHERE code = 20 AND ISNULL(descr_l1, N'') <> N'' ORDER BY value")).Select(Function(x) (x.Item1, x.Item2)).ToList()
                ' Each label is call_id and description joined with a space and trimmed. A missing
                ' price becomes 0.
                keuzes.Arbeid = (Await db.QueryAsync(Of (Integer, String, Double))("SELECT id, LTRIM(RTRIM(ISNULL(call_id, N'') + N' ' + ISNULL(descr_l1, N''))), ISNULL(labor_c_price, 0) FROM TALTENIX.labor ORDER BY call_id")).Select(Function(x) (x.Item1, x.Item2, x.Item3)).ToList()
                ' Only the first system row is read, and a null cost becomes 0.
                keuzes.Transportkost = Await db.ExecuteScalarAsync(Of Double)($"SELECT TOP (1) ISNULL(yearly_updatable_transportcost, 0) FROM {_db.Sys}[system]")
                Return keuzes
            End Using
        End Function

    End Class

End Namespace
