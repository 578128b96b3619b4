' Reads and writes a company's follow-up log and prospect status in SQL Server tables under the
' TALTENIX schema. Reading first checks that both tables exist and returns an empty list if they
' do not. Both writers run OpvolgingTabellen first, then the prospect statement from ProspectSql
' with values from ProspectWaarden. NoteerContactAsync also inserts a contact row in the same
' transaction, while ZetStatusAsync writes only the prospect.
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Kbo
Imports Dapper

Namespace Kbo
Partial Public Class SqlKbo
    Implements IKbo

#Region "Opvolging"

    '''   Helper: bestaan de opvolgtabellen (prospect en prospect_contact)?
    Private Shared Async Function OpvolgingBestaatAsync(conn As SqlConnection) As Task(Of Boolean)
        ' OBJECT_ID with type 'U' looks up user tables; the CASE yields 0 as soon as either table
        ' is missing, so the result is true only when both exist.
        Return (Await SqlMapper.ExecuteScalarAsync(Of Integer)(conn,
            "SELECT CASE WHEN OBJECT_ID(N'TALTENIX.erp_prospect', N'U') IS NULL OR OBJECT_ID(N'TALTENIX.erp_prospect_contact', N'U') IS NULL THEN 0 ELSE 1 END")) = 1
    End Function

#End Region

#Region "Contacten-logboek (prospect_contact)"

    '''   Contacten (opvolgbeurten) van een onderneming, nieuwste eerst.
    Async Function ContactenAsync(onderneming As Long) As Task(Of List(Of KboContact)) Implements IKbo.ContactenAsync
        Using conn = Await _db.OpenAsync
            ' On a database without these tables, callers get an empty list instead of a SQL
            ' error.
            If Not Await OpvolgingBestaatAsync(conn) Then Return New List(Of KboContact)
            ' A NULL note comes back as empty text, mirroring the NULLIF on insert; id DESC orders
            ' contacts that share the same datum with the newest row first.
            Dim rijen = Await conn.QueryAsync(Of KboContact)(
                "
SELECT id AS Id, onderneming AS Onderneming, datum AS Datum, wie AS Wie, kanaal AS Kanaal, uitkomst AS Uitkomst, ISNULL(notitie, N'') AS Notitie, terugbellen_op AS TerugbellenOp
FROM TALTENIX.erp_prospect_contact WHERE onderneming = @onderneming ORDER BY datum DESC, id DESC",
                New With {.onderneming = onderneming})
            Return rijen.ToList()
        End Using
    End Function

#End Region

#Region "Lead-pijplijn (prospect_status)"

    '''   Noteer een opvolgbeurt (INSERT naar prospect_contact) en werk de prospect-status bij.
    Async Function NoteerContactAsync(o As KboOnderneming, c As KboContact, status As String, opvolgenOp As Date?) As Task Implements IKbo.NoteerContactAsync
        Using conn = Await _db.OpenAsync
            Await conn.ExecuteAsync(OpvolgingTabellen)
            ' Both statements share tx, so if either throws, Commit is never reached and disposing
            ' the transaction rolls it back. A RelatieId of 0 or less is sent as NULL.
            Using tx = conn.BeginTransaction
                Await conn.ExecuteAsync(ProspectSql(True),
                    ProspectWaarden(o, status, opvolgenOp, If(o.RelatieId > 0, CType(o.RelatieId, Integer?), Nothing)), tx)
                ' An empty Wie falls back to the Wie member, an empty note is stored as NULL, and
                ' the callback keeps only its date, so 14:30 on a day becomes midnight of that
                ' day.
                Await conn.ExecuteAsync(
                    "
INSERT INTO TALTENIX.erp_prospect_contact (onderneming, datum, wie, kanaal, uitkomst, notitie, terugbellen_op, ts_crea)
VALUES (@id, @datum, @wie, @kanaal, @uitkomst, NULLIF(@notitie, N''), @terug, GETDATE());",
                    New With {.id = o.Id, .datum = c.Datum, .wie = Kort(If(c.Wie = "", Wie, c.Wie), 50), .kanaal = Kort(c.Kanaal, 20), .uitkomst = Kort(c.Uitkomst, 30),
                              .notitie = Kort(c.Notitie, 2000), .terug = If(c.TerugbellenOp.HasValue, CType(c.TerugbellenOp.Value.Date, Date?), Nothing)}, tx)
                tx.Commit()
            End Using
        End Using
    End Function

    '''   Alleen de status zetten (zonder contactregel), bv. bij kwalificeren/tracking.
    Async Function ZetStatusAsync(o As KboOnderneming, status As String, opvolgenOp As Date?) As Task Implements IKbo.ZetStatusAsync
        Using conn = Await _db.OpenAsync
            Await conn.ExecuteAsync(OpvolgingTabellen)
            ' This is a single statement, so no explicit transaction is used, and RelatieId is
            ' handled as in NoteerContactAsync.
            Await conn.ExecuteAsync(ProspectSql(True), ProspectWaarden(o, status, opvolgenOp, If(o.RelatieId > 0, CType(o.RelatieId, Integer?), Nothing)))
        End Using
    End Function

#End Region

End Class
End Namespace
