' Gathers the work order dashboard figures by sending one SQL batch of five SELECTs over a single
' connection and reading the result sets back in the same order. The first set fills the scalar
' totals of WerkbonOverzicht, and the other four fill its lists. Cancelled work orders and those
' named 'xxx' are left out of every work order query.
Imports PrivoNix.Documenten
Imports Dapper

Namespace Documenten

    Partial Public Class SqlWerkbonnen
        Implements IWerkbonnen

        ''' <summary>Verzamelt de overzichtsgegevens van de werkbonnen.</summary>
        Public Async Function OverzichtAsync() As Task(Of WerkbonOverzicht) Implements IWerkbonnen.OverzichtAsync
            ' The Monday formula gives the days since Monday whatever @@DATEFIRST is: for a
            ' Wednesday with DATEFIRST 7, (4+7+5)%7 = 2, and with DATEFIRST 1, (3+1+5)%7 = 2.
            ' UrenVorigeMaand covers the same span of the previous month, up to the same day. The
            ' weekly set spans twelve weeks ending with the current one and has no ORDER BY. {0}
            ' takes _db.Sys as a prefix for the code table.
            Dim sql = String.Format("
DECLARE @vandaag date = CAST(GETDATE() AS date);
DECLARE @maand date = DATEFROMPARTS(YEAR(@vandaag), MONTH(@vandaag), 1);
DECLARE @maandag date = DATEADD(day, -((DATEPART(weekday, @vandaag) + @@DATEFIRST + 5) % 7), @vandaag);
WITH w AS (SELECT * FROM TALTENIX.workdoc WHERE ISNULL(fl_canceled, 0) = 0 AND ISNULL(name, N'') <> N'xxx')
SELECT SUM(CASE WHEN ISNULL(fl_finished, 0) = 0 AND ISNULL(fl_invoice, 0) = 0 AND ISNULL(fl_transfered, 0) = 0 THEN 1 ELSE 0 END) AS OpenAantal,
       SUM(CASE WHEN ISNULL(fl_finished, 0) <> 0 AND ISNULL(fl_invoice, 0) = 0 AND ISNULL(fl_transfered, 0) = 0 THEN 1 ELSE 0 END) AS TeFacturerenAantal,
       ISNULL(SUM(CASE WHEN ISNULL(fl_finished, 0) <> 0 AND ISNULL(fl_invoice, 0) = 0 AND ISNULL(fl_transfered, 0) = 0 THEN ISNULL(total_price, 0) END), 0) AS TeFacturerenWaarde,
       SUM(CASE WHEN ISNULL(fl_finished, 0) = 0 AND ISNULL(fl_transfered, 0) = 0 AND [date] >= @vandaag AND [date] < DATEADD(day, 7, @vandaag) THEN 1 ELSE 0 END) AS KomendeWeek,
       (SELECT ISNULL(SUM(hours), 0) FROM TALTENIX.workdoc_labor WHERE [date] >= @maand AND [date] < DATEADD(day, 1, @vandaag)) AS UrenDezeMaand,
       (SELECT ISNULL(SUM(hours), 0) FROM TALTENIX.workdoc_labor WHERE [date] >= DATEADD(month, -1, @maand) AND [date] < DATEADD(day, 1, DATEADD(month, -1, @vandaag))) AS UrenVorigeMaand
FROM w;

WITH w AS (SELECT * FROM TALTENIX.workdoc WHERE ISNULL(fl_canceled, 0) = 0 AND ISNULL(name, N'') <> N'xxx')
SELECT DATEADD(day, -((DATEPART(weekday, [date]) + @@DATEFIRST + 5) % 7), CAST([date] AS date)) AS Maandag,
       SUM(CASE WHEN ISNULL(fl_finished, 0) = 0 AND ISNULL(fl_invoice, 0) = 0 AND ISNULL(fl_transfered, 0) = 0 THEN 1 ELSE 0 END) AS [Open],
       SUM(CASE WHEN ISNULL(fl_finished, 0) <> 0 AND ISNULL(fl_invoice, 0) = 0 AND ISNULL(fl_transfered, 0) = 0 THEN 1 ELSE 0 END) AS Afgewerkt,
       SUM(CASE WHEN ISNULL(fl_invoice, 0) <> 0 OR ISNULL(fl_transfered, 0) <> 0 THEN 1 ELSE 0 END) AS Gefactureerd
FROM w WHERE [date] >= DATEADD(week, -11, @maandag) AND [date] < DATEADD(day, 7, @maandag)
GROUP BY DATEADD(day, -((DATEPART(weekday, [date]) + @@DATEFIRST + 5) % 7), CAST([date] AS date));

SELECT TOP (12) ISNULL(e.name, N'?') AS Naam, SUM(l.hours) AS Uren
FROM TALTENIX.workdoc_labor AS l LEFT JOIN TALTENIX.employee AS e ON e.id = l.employee_id
WHERE l.[date] >= @maand AND l.[date] < DATEADD(day, 1, @vandaag) AND ISNULL(l.hours, 0) <> 0
GROUP BY ISNULL(e.name, N'?') ORDER BY Uren DESC;

SELECT ISNULL(s.descr_l1, N'(geen status)') AS Status, COUNT(*) AS Aantal
FROM TALTENIX.workdoc AS w LEFT JOIN {0}code AS s ON s.code = 57 AND s.value = w.status
WHERE ISNULL(w.fl_canceled, 0) = 0 AND ISNULL(w.fl_finished, 0) = 0 AND ISNULL(w.fl_invoice, 0) = 0 AND ISNULL(w.fl_transfered, 0) = 0 AND ISNULL(w.name, N'') <> N'xxx'
GROUP BY ISNULL(s.descr_l1, N'(geen status)') ORDER BY Aantal DESC;

SELECT TOP (10) w.id AS Nummer, CAST(w.[date] AS date) AS Datum, ISNULL(w.name, N'') AS Klant, ISNULL(w.city, N'') AS Gemeente,
       ISNULL(w.total_price, 0) AS Totaal, CAST(1 AS bit) AS IsAfgewerkt
FROM TALTENIX.workdoc AS w
WHERE ISNULL(w.fl_canceled, 0) = 0 AND ISNULL(w.fl_finished, 0) <> 0 AND ISNULL(w.fl_invoice, 0) = 0 AND ISNULL(w.fl_transfered, 0) = 0 AND ISNULL(w.name, N'') <> N'xxx'
ORDER BY w.[date], w.id;", _db.Sys)

            Using Con = Await _db.OpenAsync(Nothing)
                ' Dapper's grid reader yields the result sets strictly in batch order, so each
                ' read below must match the position of its SELECT.
                Using gr = Await Con.QueryMultipleAsync(sql)
                    ' The first SELECT aggregates without GROUP BY, so it returns exactly one row,
                    ' which ReadSingleAsync requires.
                    Dim o = Await gr.ReadSingleAsync(Of WerkbonOverzicht)
                    ' Weeks without any work orders produce no row, so this list can have fewer
                    ' than twelve entries.
                    o.Weken = (Await gr.ReadAsync(Of WerkbonWeek)).ToList
                    ' Value tuples are filled by column position, so Naam and Uren rely on the
                    ' column order of the third SELECT.
                    o.UrenPerTechnieker = (Await gr.ReadAsync(Of (Naam As String, Uren As Double))).ToList
                    o.PerStatus = (Await gr.ReadAsync(Of (Status As String, Aantal As Integer))).ToList
                    ' These are at most ten finished, uninvoiced work orders, oldest date first,
                    ' with the id breaking ties.
                    o.OudsteTeFactureren = (Await gr.ReadAsync(Of WerkbonKort)).ToList
                    ' The nested Using blocks dispose the grid reader before the connection.
                    Return o
                End Using
            End Using
        End Function

    End Class

End Namespace
