' Deletes a purchase invoice entry and loads the purchase invoice list for display. The delete
' runs inside the caller's connection and transaction: it first locks and reads the invoice
' header, then runs a chain of checks, and only then removes the lines, the header and the memo
' text. It returns an empty string on success, or a message giving the first reason the delete is
' refused. The list view opens its own connection and hands the column choice, date bound and
' maximum to the shared list loader.
Imports PrivoNix
Imports PrivoNix.Aankoop
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Aankoop
Partial Public Class SqlAankoopfacturen
    Implements IAankoopfacturen, Erp.Lijsten.IWeergavebron

#Region "Mutaties"

    ''' <summary> Verwijdert een ingave, als dat kan.
    ''' Een factuur die naar de boekhouding doorgeboekt is, kan niet meer verwijderd worden. </summary>
    Public Async Function VerwijderenAsync(conn As SqlConnection, tx As SqlTransaction, id As Integer, annuleer As Threading.CancellationToken) As Task(Of String)

        ' UPDLOCK keeps the header row locked until the caller's transaction ends, so no one can
        ' change or delete it between these checks and the deletes below.
        Dim f = Await conn.QueryFirstOrDefaultAsync(Of IngaveRij)(String.Format(KopSql, "WITH (UPDLOCK)"), New With {.id = id}, tx)
        If f Is Nothing Then Return "Deze aankoopfactuur bestaat niet meer."
        If f.NaarBoekhouding Then Return "Doorgeboekt naar de boekhouding: deze factuur kan niet meer weg."
        If f.GoedBoekhouding Then Return "Goedgekeurd voor boekhouding: zet dat vinkje eerst uit om de factuur te verwijderen."
        ' Math.Abs catches credit notes too. For example, Betaald = 0.004 counts as unpaid, while
        ' -0.01 counts as paid.
        If Math.Abs(f.Betaald) >= 0.005 OrElse f.FactuurBetaald Then Return "Deze factuur is (deels) betaald: verwijder eerst de betalingen."

        ' Wat in TALTENIX daarna gebeurd is (doorboeking naar een project, verdeling, … – enig spoor via transfer_type), kan hier niet teruggedraaid worden
        Dim doorgeboekt = Await conn.ExecuteScalarAsync(Of Integer)(
            "
SELECT (SELECT COUNT(*) FROM TALTENIX.purchase_account_line WHERE purchase_id = @id AND (ISNULL(transfer_type, 0) <> 0 OR ISNULL(fl_division, 0) <> 0))
     + (SELECT COUNT(*) FROM TALTENIX.purchase_order_line WHERE purchase_id = @id AND ISNULL(transfer_type, 0) <> 0)",
            New With {.id = id}, tx)
        ' Counts both account lines that were transferred or divided and order lines that were
        ' transferred; a single hit is enough to refuse.
        If doorgeboekt > 0 Then Return "Er is al iets van deze factuur doorgeboekt (naar een project of de voorraad) of verdeeld: verwijderen kan dan enkel in TALTENIX."

        ' Ook een factuur in een betaalbestand wordt niet zomaar weggegooid
        Dim inBetaalbestand = Await conn.ExecuteScalarAsync(Of Integer)(
            "
SELECT CASE WHEN OBJECT_ID(N'TALTENIX.erp_betaalbestand_lijn', N'U') IS NULL THEN 0 ELSE
       (SELECT COUNT(*) FROM TALTENIX.erp_betaalbestand_lijn AS l INNER JOIN TALTENIX.erp_betaalbestand AS b ON b.id = l.bestand_id
        WHERE l.aankoop_id = @id AND b.betaald IS NULL AND b.ingetrokken IS NULL) END",
            New With {.id = id}, tx)
        ' The OBJECT_ID guard yields 0 when the payment file table does not exist. Files that are
        ' paid or withdrawn do not count.
        If inBetaalbestand > 0 Then Return "Deze factuur staat in een betaalbestand: trek dat eerst in (Betalen…)."

        ' Lines go before the header that owns them; the memo text is only deleted when MemoId >
        ' 0.
        Await conn.ExecuteAsync(
            "
DELETE FROM TALTENIX.purchase_order_line WHERE purchase_id = @id;
DELETE FROM TALTENIX.purchase_account_line WHERE purchase_id = @id;
DELETE FROM TALTENIX.purchase WHERE id = @id;
DELETE FROM TALTENIX.txt WHERE txt_id = @MemoId AND @MemoId > 0;",
            New With {.id = id, f.MemoId}, tx)

        ' An empty string is the success signal to the caller.
        Return ""
    End Function

#End Region


#Region "Weergave"

    ''' <summary> De weergave van de aankoopfacturen. </summary>
    Public Async Function WeergaveAsync(kolommen As IList(Of String), vanaf As Date?, maximum As Integer, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of Erp.Lijsten.WeergaveData) Implements Erp.Lijsten.IWeergavebron.WeergaveAsync
        Using conn = Await _db.OpenAsync(annuleer)
            ' The id is passed as nvarchar and invoice_date is the column the vanaf bound applies
            ' to. The join on code 67 looks up the status label. Sorting falls back to id so that
            ' rows with the same date keep a fixed order.
            Return Await Lijsten.SqlWeergave.LaadAsync(conn, WeergaveCatalogus(), kolommen,
                "CAST(p.id AS nvarchar(20))",
                $"FROM TALTENIX.purchase AS p LEFT JOIN {_db.Sys}code AS c67 ON c67.code = 67 AND c67.value = p.status",
                "",
                "p.invoice_date",
                "p.invoice_date DESC, p.id DESC",
                vanaf, maximum,
                annuleer)
        End Using
    End Function

#End Region


End Class
End Namespace
