' Reads maintenance-contract data for display. One method returns a single row of dashboard
' totals, and the other returns the option lists for pick fields. Each method opens its own
' connection from _db, runs its SQL through Dapper and closes the connection before returning, so
' the two share no state and may be called in any order. Neither passes a cancellation token, so a
' running query cannot be cancelled.
Imports System.Threading
Imports PrivoNix.Lijsten
Imports PrivoNix.Onderhoud
Imports PrivoNix.Relaties
Imports Dapper

Namespace Onderhoud

    Partial Public Class SqlOnderhoud
        Implements IWeergavebron, IOnderhoud

        Public Async Function OverzichtAsync() As Task(Of OnderhoudOverzicht) Implements IOnderhoud.OverzichtAsync

            Using connection = Await _db.OpenAsync(CancellationToken.None)
                ' All six figures come from scalar subqueries in one statement, so
                ' QuerySingleAsync gets exactly one row. The ISNULL wrappers treat a missing flag
                ' as inactive and turn an empty sum into 0. Jaarbedrag multiplies the invoice
                ' amount by the number of invoices, so a contract with 250 × 4 adds 1000. The
                ' invoice and service counts check only fl_active, not OpgezegdSql.
                Return Await connection.QuerySingleAsync(Of OnderhoudOverzicht)($"
SELECT
  (SELECT COUNT(*) FROM TALTENIX.maintenance AS m WHERE ISNULL(m.fl_active, 0) = 1 AND {OpgezegdSql} IS NULL) AS Actief,
  (SELECT ISNULL(SUM(ISNULL(m.invoice_amount, 0) * ISNULL(m.invoices, 0)), 0) FROM TALTENIX.maintenance AS m WHERE ISNULL(m.fl_active, 0) = 1 AND {OpgezegdSql} IS NULL) AS Jaarbedrag,
  (SELECT COUNT(*) FROM TALTENIX.maintenance_invoices AS i JOIN TALTENIX.maintenance AS m ON m.id = i.contract_id
   WHERE ISNULL(i.fl_transfered, 0) = 0 AND i.[date] <= CAST(GETDATE() AS date) AND ISNULL(m.fl_active, 0) = 1) AS TeFactureren,
  (SELECT ISNULL(SUM(ISNULL(i.total_price_vat_excl, 0)), 0) FROM TALTENIX.maintenance_invoices AS i JOIN TALTENIX.maintenance AS m ON m.id = i.contract_id
   WHERE ISNULL(i.fl_transfered, 0) = 0 AND i.[date] <= CAST(GETDATE() AS date) AND ISNULL(m.fl_active, 0) = 1) AS TeFacturerenBedrag,
  (SELECT COUNT(*) FROM TALTENIX.maintenance AS m WHERE ISNULL(m.fl_active, 0) = 1 AND {OpgezegdSql} IS NULL AND ISNULL(m.invoices, 0) > 0
     AND NOT EXISTS (SELECT 1 FROM TALTENIX.maintenance_invoices AS i WHERE i.contract_id = m.id AND ISNULL(i.fl_transfered, 0) = 0)) AS ZonderPlanning,
  (SELECT COUNT(*) FROM TALTENIX.maintenance_services AS s JOIN TALTENIX.maintenance AS m ON m.id = s.contract_id
   WHERE ISNULL(s.workdoc_id, N'') = N'' AND s.[date] < CAST(GETDATE() AS date) AND ISNULL(m.fl_active, 0) = 1) AS VervallenBeurten")
            End Using

        End Function

        Public Async Function KeuzesAsync() As Task(Of OnderhoudKeuzes) Implements IOnderhoud.KeuzesAsync

            ' VAT codes are grouped by id and take the highest percentage, formatted without
            ' trailing zeros, so id 2 at 21.00 becomes "2 – 21 %".
            Dim tekst = $"
SELECT value AS Waarde, descr_l1 AS Tekst FROM {_db.Sys}code WHERE code = 48 AND ISNULL(descr_l1, N'') <> N'' ORDER BY value;
SELECT value AS Waarde, descr_l1 AS Tekst FROM {_db.Sys}code WHERE code = 59 AND ISNULL(descr_l1, N'') <> N'' ORDER BY value;
SELECT value AS Waarde, descr_l1 AS Tekst FROM {_db.Sys}code WHERE code = 78 AND ISNULL(descr_l1, N'') <> N'' ORDER BY value;
SELECT id AS Waarde, CAST(id AS nvarchar(10)) + N' – ' + FORMAT(ISNULL(MAX(percentage), 0), N'0.##') + N' %' AS Tekst FROM {_db.Sys}vat_code GROUP BY id ORDER BY id;
SELECT id AS Waarde, descr_l1 AS Tekst FROM {_db.Sys}vat_type WHERE ISNULL(descr_l1, N'') <> N'' ORDER BY id;"

            Using connection = Await _db.OpenAsync(CancellationToken.None)
                ' The five result sets are read strictly in SELECT order, so adding or moving a
                ' query shifts every list after it.
                Using lezer = Await connection.QueryMultipleAsync(tekst)
                    Dim result As New OnderhoudKeuzes
                    result.Types = (Await lezer.ReadAsync(Of Keuze)).ToList
                    result.Statussen = (Await lezer.ReadAsync(Of Keuze)).ToList
                    result.Routes = (Await lezer.ReadAsync(Of Keuze)).ToList
                    result.BtwCodes = (Await lezer.ReadAsync(Of Keuze)).ToList
                    result.BtwTypes = (Await lezer.ReadAsync(Of Keuze)).ToList
                    Return result
                End Using
            End Using

        End Function

    End Class

End Namespace
