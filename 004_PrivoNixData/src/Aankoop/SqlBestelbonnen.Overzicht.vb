' Computes purchase-order dashboard figures in one database round trip. The rows from Basis()
' dated within the last three years are copied into a temp table, and five result sets are derived
' from it. The reads below must follow the same order as the SELECT statements in the batch.
Imports PrivoNix.Aankoop
Imports Dapper

Namespace Aankoop

    Partial Public Class SqlBestelbonnen

#Region "IBestelbonnen — dashboard en overzicht"

        ''' <summary>Openstaande waarde, besteld per maand, top-leveranciers, top-projecten en de oudste te late bestellingen, in één batch.</summary>
        Public Async Function OverzichtAsync() As Task(Of BestelbonOverzicht) Implements IBestelbonnen.OverzichtAsync
            ' A SUM over a CASE without ELSE yields NULL when no row matches, hence ISNULL to 0.
            ' VorigeMaand runs from the first of last month through the same day-of-month, so on
            ' the 15th it covers days 1 to 15. Any literal brace added to this text must be
            ' doubled for String.Format.
            Dim sql = String.Format("
DECLARE @vandaag date = CAST(GETDATE() AS date);
DECLARE @maand date = DATEFROMPARTS(YEAR(@vandaag), MONTH(@vandaag), 1);
SELECT * INTO #b FROM ({0}) AS b WHERE b.Datum >= DATEADD(year, -3, @vandaag);
SELECT SUM(CASE WHEN LijnenOpen > 0 THEN 1 ELSE 0 END) AS OpenAantal, ISNULL(SUM(CASE WHEN LijnenOpen > 0 THEN OpenWaarde END), 0) AS OpenWaarde,
       SUM(CASE WHEN LijnenOpen > 0 AND Leverdatum < @vandaag THEN 1 ELSE 0 END) AS TeLaatAantal,
       ISNULL(SUM(CASE WHEN LijnenOpen > 0 AND Leverdatum < @vandaag THEN OpenWaarde END), 0) AS TeLaatWaarde,
       ISNULL(SUM(CASE WHEN Datum >= @maand THEN Waarde END), 0) AS DezeMaand,
       ISNULL(SUM(CASE WHEN Datum >= DATEADD(month, -1, @maand) AND Datum < DATEADD(day, 1, DATEADD(month, -1, @vandaag)) THEN Waarde END), 0) AS VorigeMaand
FROM #b;
SELECT DATEFROMPARTS(YEAR(Datum), MONTH(Datum), 1) AS Maand, SUM(Waarde) AS Besteld, SUM(CASE WHEN LijnenOpen > 0 THEN OpenWaarde ELSE 0 END) AS NogOpen
FROM #b WHERE Datum >= DATEADD(month, -11, @maand) AND Datum <= @vandaag GROUP BY DATEFROMPARTS(YEAR(Datum), MONTH(Datum), 1) ORDER BY 1;
SELECT TOP (10) Leverancier, COUNT(*) AS Aantal, SUM(OpenWaarde) AS Waarde FROM #b WHERE LijnenOpen > 0 GROUP BY Leverancier ORDER BY SUM(OpenWaarde) DESC;
SELECT TOP (10) CASE WHEN ProjectId = N'' THEN N'(geen project)' ELSE ProjectId END AS Project, COUNT(*) AS Aantal, SUM(OpenWaarde) AS Waarde
FROM #b WHERE LijnenOpen > 0 GROUP BY ProjectId ORDER BY SUM(OpenWaarde) DESC;
SELECT TOP (10) * FROM #b WHERE LijnenOpen > 0 AND OpenWaarde > 0 AND Leverdatum < @vandaag ORDER BY Leverdatum, Nummer;
DROP TABLE #b;", Basis())
            Using db = Await _db.OpenAsync()
                ' The command timeout is given in seconds.
                Using h = Await db.QueryMultipleAsync(New CommandDefinition(sql, commandTimeout:=120))
                    ' The totals query returns one row, and its columns fill the overview's
                    ' properties by name.
                    Dim d = Await h.ReadFirstAsync(Of BestelbonOverzicht)()
                    ' Tuple rows are filled by column position, so the column order in each SELECT
                    ' matters.
                    d.Maanden = (Await h.ReadAsync(Of (Datum As Date, Besteld As Double, NogOpen As Double))()).Select(Function(x) (x.Datum, x.Besteld, x.NogOpen)).ToList()
                    d.PerLeverancier = (Await h.ReadAsync(Of (Leverancier As String, Aantal As Integer, Waarde As Double))()).Select(Function(x) (x.Leverancier, x.Aantal, x.Waarde)).ToList()
                    d.PerProject = (Await h.ReadAsync(Of (Project As String, Aantal As Integer, Waarde As Double))()).Select(Function(x) (x.Project, x.Aantal, x.Waarde)).ToList()
                    ' Whole temp-table rows are mapped to BestelbonKort by column name.
                    d.OudsteTeLaat = (Await h.ReadAsync(Of BestelbonKort)()).ToList()
                    Return d
                End Using
            End Using
        End Function
#End Region

    End Class

End Namespace
