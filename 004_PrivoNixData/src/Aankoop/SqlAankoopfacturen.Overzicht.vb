' Builds the purchase-invoice dashboard figures with one SQL batch on one connection. The batch
' copies invoices from the last three years into a temp table with a sign column, then returns
' four result sets: one row of totals, a monthly series, the top suppliers and the per-supplier
' price differences. The reads must follow that same order.
Imports PrivoNix.Aankoop
Imports PrivoNix.Lijsten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Aankoop
Partial Public Class SqlAankoopfacturen
    Implements IAankoopfacturen, IWeergavebron

    ''' <summary>Voert alle dashboard-aggregaties in één batch uit (KPI's, maandreeks, top-leveranciers en prijsverschillen).</summary>
    Public Async Function OverzichtAsync() As Task(Of AankoopOverzicht) Implements IAankoopfacturen.OverzichtAsync
        ' Teken is -1 for Soort 2, so those amounts subtract from every sum. VorigeMaand covers
        ' the same part of the previous month: on 15 March it takes 1 to 15 February. Price lines
        ' count only when costprice/orderprice is between 0.2 and 5, and suppliers are ranked by
        ' the absolute total difference.
        Const kpiSql = "
DECLARE @vandaag date = CAST(GETDATE() AS date);
DECLARE @maand date = DATEFROMPARTS(YEAR(@vandaag), MONTH(@vandaag), 1);
SELECT *, CASE WHEN Soort = 2 THEN -1 ELSE 1 END AS Teken INTO #f FROM ({0}) AS f WHERE f.Datum >= DATEADD(year, -3, @vandaag);
SELECT CAST(ISNULL(MAX(CAST(BetalingBijgehouden AS int)), 0) AS bit) AS BetalingBijgehouden, ISNULL(SUM(CASE WHEN Betaald = 0 THEN Teken * Incl END), 0) AS TeBetalen, SUM(CASE WHEN Betaald = 0 AND Soort = 1 THEN 1 ELSE 0 END) AS TeBetalenAantal,
       ISNULL(SUM(CASE WHEN Betaald = 0 AND Vervaldatum < @vandaag THEN Teken * Incl END), 0) AS Vervallen,
       SUM(CASE WHEN Betaald = 0 AND Vervaldatum < @vandaag AND Soort = 1 THEN 1 ELSE 0 END) AS VervallenAantal,
       ISNULL(SUM(CASE WHEN Datum >= @maand THEN Teken * Excl END), 0) AS DezeMaand,
       ISNULL(SUM(CASE WHEN Datum >= DATEADD(month, -1, @maand) AND Datum < DATEADD(day, 1, DATEADD(month, -1, @vandaag)) THEN Teken * Excl END), 0) AS VorigeMaand,
       SUM(CASE WHEN NogNaarProject > 0 THEN 1 ELSE 0 END) AS NogNaarProjectAantal,
       ISNULL((SELECT SUM(a.debet - a.credit) FROM TALTENIX.purchase_account_line AS a JOIN #f AS x ON x.Id = a.purchase_id
               WHERE x.NogNaarProject > 0 AND ISNULL(a.project_id, N'') <> N'' AND ISNULL(a.transfer_type, 0) = 0), 0) AS NogNaarProjectBedrag
FROM #f;
SELECT DATEFROMPARTS(YEAR(Datum), MONTH(Datum), 1) AS Maand, SUM(Teken * Excl) AS Bedrag FROM #f
WHERE Datum >= DATEADD(month, -11, @maand) AND Datum <= @vandaag GROUP BY DATEFROMPARTS(YEAR(Datum), MONTH(Datum), 1) ORDER BY 1;
SELECT TOP (10) Leverancier, COUNT(*) AS Aantal, SUM(Teken * Excl) AS Bedrag FROM #f WHERE Datum >= DATEADD(month, -12, @vandaag)
GROUP BY Leverancier ORDER BY SUM(Teken * Excl) DESC;
SELECT TOP (10) x.Leverancier, COUNT(*) AS Lijnen, SUM((ISNULL(l.costprice, 0) - ISNULL(l.orderprice, 0)) * ISNULL(l.quantity, 0)) AS Verschil
FROM TALTENIX.purchase_order_line AS l JOIN #f AS x ON x.Id = l.purchase_id
WHERE x.Datum >= DATEADD(month, -12, @vandaag) AND l.orderprice > 0 AND l.costprice > 0 AND l.costprice / l.orderprice BETWEEN 0.2 AND 5
  AND ABS(l.costprice - l.orderprice) > 0.005
GROUP BY x.Leverancier ORDER BY ABS(SUM((ISNULL(l.costprice, 0) - ISNULL(l.orderprice, 0)) * ISNULL(l.quantity, 0))) DESC;
DROP TABLE #f;"

        ' The Basis(True) query text is placed at {0} as a subquery, so any literal brace added to
        ' the SQL must be doubled for String.Format.
        Dim sql = String.Format(kpiSql, Basis(True))
        Using db = Await _db.OpenAsync
            ' The 120 is the command timeout in seconds.
            Using grid = Await db.QueryMultipleAsync(New CommandDefinition(sql, Nothing, Nothing, 120))
                ' The first result set is always a single row, because it aggregates all of #f
                ' without grouping.
                Dim r = Await grid.ReadFirstAsync(Of AankoopOverzicht)
                ' The months series has at most 12 rows, from the current month back eleven, and
                ' skips months with no invoices.
                r.Maanden = Enumerable.Select(Await grid.ReadAsync(Of (Date, Double)), Function(x) (x.Item1, x.Item2)).ToList
                ' The supplier top 10 covers the last 12 months, read as (supplier, count, signed
                ' amount excl).
                r.PerLeverancier = Enumerable.Select(Await grid.ReadAsync(Of (String, Integer, Double)), Function(x) (x.Item1, x.Item2, x.Item3)).ToList
                ' The price-difference rows are read as (supplier, number of lines, difference).
                r.Prijsverschillen = Enumerable.Select(Await grid.ReadAsync(Of (String, Integer, Double)), Function(x) (x.Item1, x.Item2, x.Item3)).ToList
                Return r
            End Using
        End Using
    End Function

End Class
End Namespace
