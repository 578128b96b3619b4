' Finds the origin documents of one document, identified by a type code and a number, by querying
' a database for lines that point at it. Each call opens its own connection, runs one union query
' through Dapper and returns the matches as a list.
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Documenten

Namespace Documenten

Public Class SqlDocumentspoor
    Implements IDocumentspoor

    ''' <summary>
    ''' Only used to open a fresh connection per call.
    ''' </summary>
    Private ReadOnly _db As TaltenixDatabase

    Sub New(db As TaltenixDatabase)
        _db = db
    End Sub

    ' Unioneert directe TALTENIX-herkomstvelden van Soort/Nummer:
    '  - leverbonregels: invoice_id op delivery_line (2) · 9 = werkbonnen: workdoc_material/workdoc_labor.workdoc_id
    '  - bestelregel klant: invoice_id (1)
    '  - offerteregel: estimate_id (4)
    '  - factuurlijnen: invoice_id (type => 21/3/4)
    '  - transfer_line_history: transfer_from_id waar de regel naar Soort/Nummer verwijst
    '    (transfer_from_type 19 of 20, niet verwijderd).
    Public Async Function HerkomstAsync(soort As Integer, nummer As String) As Task(Of List(Of Herkomst)) Implements IDocumentspoor.HerkomstAsync
        ' A null number counts as empty; with type 0 or a blank number the database is not
        ' queried.
        Dim nr As String = If(nummer, "").Trim()
        If soort = 0 OrElse nr = "" Then Return New List(Of Herkomst)()
        ' The call cannot be cancelled; the connection is released at End Using.
        Using conn = Await _db.OpenAsync(Threading.CancellationToken.None)
            ' UNION drops duplicate pairs, blank numbers are filtered after trimming, and TOP
            ' keeps the first 50 in Soort, Nummer order. An invoice_line with NULL type counts as
            ' type 1 and yields Soort 3.
            Dim sql As String = "
SELECT TOP (50) Soort, Nummer FROM (
    SELECT 2 AS Soort, LTRIM(RTRIM(invoice_id)) AS Nummer FROM TALTENIX.delivery_line WHERE transfer_type = @soort AND transfer_id = @nr
    UNION SELECT 9, LTRIM(RTRIM(workdoc_id)) FROM TALTENIX.workdoc_material WHERE transfer_type = @soort AND transfer_id = @nr
    UNION SELECT 9, LTRIM(RTRIM(workdoc_id)) FROM TALTENIX.workdoc_labor WHERE transfer_type = @soort AND transfer_id = @nr
    UNION SELECT 1, LTRIM(RTRIM(invoice_id)) FROM TALTENIX.order_line_customer WHERE transfer_type = @soort AND transfer_id = @nr
    UNION SELECT 4, LTRIM(RTRIM(estimate_id)) FROM TALTENIX.estimate_item WHERE transfer_type = @soort AND transfer_id = @nr
    UNION SELECT CASE ISNULL(type, 1) WHEN 2 THEN 21 WHEN 1 THEN 3 ELSE 4 END, LTRIM(RTRIM(invoice_id)) FROM TALTENIX.invoice_line WHERE transfer_type = @soort AND transfer_id = @nr
    UNION SELECT 9, LTRIM(RTRIM(transfer_from_id)) FROM TALTENIX.transfer_line_history
          WHERE transfer_to_type = @soort AND transfer_to_id = @nr AND transfer_from_type IN (19, 20) AND ISNULL(fl_removed, 0) = 0
) AS x WHERE Nummer <> N'' ORDER BY Soort, Nummer"
            ' Dapper maps the Soort and Nummer columns onto Herkomst by name.
            Dim result = Await conn.QueryAsync(Of Herkomst)(sql, New With {.soort = soort, .nr = nr})
            Return result.ToList()
        End Using
    End Function

End Class

End Namespace
