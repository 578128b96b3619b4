' Reads project figures from SQL Server through Dapper. AllesAsync loads all projects and computes
' each one twice. It keeps the coupling value, the resulting list and the time it was read in the
' shared fields _koppeling, _laatste and _laatsteOp. MaandenAsync adds up costs, hours and
' invoiced amounts per month. KeuzesAsync fetches the status and employee choice lists in one
' round trip.
Imports PrivoNix.Projecten
Imports PrivoNix.Projecten.Projectanalyse
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Language

Namespace Projecten
Partial Public Class SqlProjecten
    Implements IProjecten, Global.PrivoNix.Lijsten.IWeergavebron

    ''' <summary>Alle projecten, berekend met de koppeling over het geheel van de projecten.</summary>
    Public Async Function AllesAsync(Optional annuleer As System.Threading.CancellationToken = Nothing) As Task(Of List(Of ProjectKort)) Implements IProjecten.AllesAsync
        Using db = Await _db.OpenAsync(annuleer)
            Dim projecten = Await LeesAsync(db, Nothing, annuleer)
            For Each project In projecten
                ' The first pass uses a coupling factor of 1, so every project is already computed
                ' before Koppeling works on the list.
                Bereken(project, Instellingen, 1)
            Next
            ' Koppeling takes the whole list, so it can only run after the first loop; its Value
            ' then drives the second pass.
            _koppeling = Koppeling(projecten)
            For Each project In projecten
                Bereken(project, Instellingen, _koppeling.Value)
            Next
            ' Caches the latest list and the moment it was built.
            _laatste = projecten
            _laatsteOp = Date.Now
            Return projecten
        End Using
    End Function

    ''' <summary>Kosten en facturatiegegevens per maand de afgelopen 12 maanden (oplopend), inclusief huidige maand.</summary>
    Public Async Function MaandenAsync() As Task(Of List(Of ProjectMaand)) Implements IProjecten.MaandenAsync
        ' Vat Werkbon (Uren en kosten) en Fact. bon (facturatie) samen in één waarde per maand.

        Dim sql As String = String.Format("
DECLARE @van date = DATEADD(month, -11, DATEFROMPARTS(YEAR(GETDATE()), MONTH(GETDATE()), 1));
SELECT Maand, SUM(Kost) AS Kost, SUM(Gefactureerd) AS Gefactureerd, SUM(Uren) AS Uren
FROM (
    SELECT DATEFROMPARTS(YEAR([date]), MONTH([date]), 1) AS Maand, ISNULL(total_costprice, 0) AS Kost, 0.0 AS Gefactureerd, 0.0 AS Uren
    FROM TALTENIX.followup_cost WHERE [date] >= @van AND ISNULL(project_id, N'') <> N''
    UNION ALL
    SELECT DATEFROMPARTS(YEAR([date]), MONTH([date]), 1), ISNULL(total_costprice, 0) + ISNULL(total_transport_costprice, 0), 0.0, ISNULL(hours, 0)
    FROM TALTENIX.followup_labor_analytical WHERE [date] >= @van AND ISNULL(project_id, N'') <> N''
    UNION ALL
    SELECT DATEFROMPARTS(YEAR(i.[date]), MONTH(i.[date]), 1), 0.0, {0} * ISNULL(il.quantity, 0) * ISNULL(il.unit_price, 0), 0.0
    FROM TALTENIX.invoice AS i JOIN TALTENIX.invoice_line AS il ON il.invoice_id = i.id AND il.[type] = i.[type]
    WHERE i.[date] >= @van AND ISNULL(i.project_id, N'') <> N''
) AS x
WHERE Maand <= GETDATE()
GROUP BY Maand ORDER BY Maand;",
Teken)

        ' @van is the first day of the month eleven months back, so the range covers twelve months
        ' including the current one: in May it starts at the first of June a year earlier. Rows
        ' without a project id are skipped. A month with no rows is missing from the result rather
        ' than returned as zero. Invoice amounts are quantity times unit price, multiplied by the
        ' Teken value formatted into the query.
        Using db = Await _db.OpenAsync
            ' Dapper maps Maand, Kost, Gefactureerd and Uren onto ProjectMaand by column name; the
            ' command timeout is 120 seconds.
            Return (Await db.QueryAsync(Of ProjectMaand)(New CommandDefinition(sql, commandTimeout:=120))).ToList
        End Using
    End Function

    ''' <summary>
    ''' Statussen van projecten en medewerkers voor de keuzelijsten
    ''' </summary>
    Public Async Function KeuzesAsync() As Task(Of ProjectKeuzes) Implements IProjecten.KeuzesAsync
        ' Status codes come from the code table under the schema prefix _db.Sys. An archived
        ' employee is still listed while named as project or yard manager on any project.
        Dim sql As String = String.Format("
SELECT value AS Waarde, descr_l1 AS Tekst FROM {0}code WHERE code = 50 AND ISNULL(descr_l1, N'') <> N'' ORDER BY value;
SELECT id AS Id, name AS Naam FROM TALTENIX.employee
WHERE ISNULL(name, N'') <> N'' AND (ISNULL(fl_archive, 0) = 0 OR id IN (SELECT project_manager FROM TALTENIX.project UNION SELECT yard_manager FROM TALTENIX.project))
ORDER BY name;",
        _db.Sys)

        Using db = Await _db.OpenAsync
            ' Both SELECTs run as one command, so the reads below must follow the order of the
            ' statements in the SQL.
            Using keuzes = Await db.QueryMultipleAsync(sql)
                Dim resultaat As New ProjectKeuzes()
                resultaat.Statussen = (Await keuzes.ReadAsync(Of (Waarde As Integer, Tekst As String))).Select(
                    Function(x) (x.Waarde, x.Tekst)).ToList
                resultaat.Medewerkers = (Await keuzes.ReadAsync(Of (Id As Integer, Naam As String))).Select(
                    Function(x) (x.Id, x.Naam)).ToList
                Return resultaat
            End Using
        End Using
    End Function

End Class
End Namespace
