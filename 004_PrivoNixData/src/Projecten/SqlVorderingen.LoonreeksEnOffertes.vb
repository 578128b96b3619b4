' Stores a settings value and reads and writes offers and state rows for project claims through
' Dapper on SQL Server. Settings live as key/value rows in TALTENIX.settings and are written with
' an insert-or-update that records the user from Wie. ZetInstellingAsync, DoelVorderingAsync and
' ZorgVoorDossierAsync take the caller's open connection and transaction, so their work commits or
' rolls back with the caller's other statements.
Imports PrivoNix.Projecten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Projecten
Partial Public Class SqlVorderingen
    Implements IVorderingen

    ''' <summary>
    ''' UPDLOCK with HOLDLOCK keeps the key range locked from the existence check to the write, so
    ''' two concurrent callers cannot both take the INSERT branch for the same key.
    ''' </summary>
    Private Async Function ZetInstellingAsync(conn As SqlConnection, tx As SqlTransaction, sleutel As String, waarde As String) As Task
        Await conn.ExecuteAsync("
IF EXISTS (SELECT 1 FROM TALTENIX.settings WITH (UPDLOCK, HOLDLOCK) WHERE setting_key = @k)
    UPDATE TALTENIX.settings SET setting_value = @v, ts_modif = GETDATE(), user_modif = @wie WHERE setting_key = @k
ELSE
    INSERT INTO TALTENIX.settings (setting_key, setting_value, ts_crea, user_crea, ts_modif, user_modif) VALUES (@k, @v, GETDATE(), @wie, GETDATE(), @wie)",
            New With {.k = sleutel, .v = waarde, .wie = Wie}, tx)
    End Function

    Public Async Function LoonreeksAsync() As Task(Of Loonreeks) Implements IVorderingen.LoonreeksAsync
        Using conn = Await _db.OpenAsync
            ' When no row has this key, the scalar comes back as Nothing, and that is what
            ' Loonreeks.Lees receives.
            Dim waarde = Await conn.ExecuteScalarAsync(Of String)("SELECT setting_value FROM TALTENIX.settings WHERE setting_key = @k", New With {.k = LoonSleutel})
            Return Loonreeks.Lees(waarde)
        End Using
    End Function

    Public Async Function BewaarLoonreeksAsync(loon As Loonreeks) As Task Implements IVorderingen.BewaarLoonreeksAsync
        Using conn = Await _db.OpenAsync
            ' This is the same upsert as ZetInstellingAsync, but it runs on its own connection
            ' without a transaction, so the lock lasts only for this statement.
            Await conn.ExecuteAsync("
IF EXISTS (SELECT 1 FROM TALTENIX.settings WITH (UPDLOCK, HOLDLOCK) WHERE setting_key = @k)
    UPDATE TALTENIX.settings SET setting_value = @v, ts_modif = GETDATE(), user_modif = @wie WHERE setting_key = @k
ELSE
    INSERT INTO TALTENIX.settings (setting_key, setting_value, ts_crea, user_crea, ts_modif, user_modif) VALUES (@k, @v, GETDATE(), @wie, GETDATE(), @wie)",
                New With {.k = LoonSleutel, .v = loon.ToString, .wie = Wie})
        End Using
    End Function

    Public Async Function BeschikbareOffertesAsync(projectId As String) As Task(Of List(Of ProjectOfferte)) Implements IVorderingen.BeschikbareOffertesAsync
        Using conn = Await _db.OpenAsync
            ' An offer qualifies if it belongs to the project, shares the project's relation, or
            ' is linked through project_estimates. InVordering is set when a state_estimate row
            ' exists for it. An unknown project id matches no project row, which gives an empty
            ' list.
            Dim query = <![CDATA[
SELECT TOP 300 e.id AS Id, ISNULL(NULLIF(e.descr, N''), ISNULL(e.subject, N'')) AS Omschrijving, e.[date] AS Datum,
       ISNULL(e.total_price, 0) AS Bedrag, CAST(ISNULL(e.fl_approved, 0) AS bit) AS Goedgekeurd,
       pe.type AS Soort, CAST(CASE WHEN se.estimate_id IS NULL THEN 0 ELSE 1 END AS bit) AS InVordering
FROM TALTENIX.estimate AS e
JOIN TALTENIX.project AS p ON p.id = @projectId
LEFT JOIN TALTENIX.project_estimates AS pe ON pe.project_id = p.id AND pe.estimate_id = e.id
LEFT JOIN TALTENIX.state_estimate AS se ON se.project_id = p.id AND se.estimate_id = e.id
WHERE (e.project_id = p.id OR (p.relation_id IS NOT NULL AND e.relation_id = p.relation_id) OR pe.estimate_id IS NOT NULL)
ORDER BY CASE WHEN e.project_id = p.id THEN 0 ELSE 1 END, e.[date] DESC]]>.Value

            Dim rows = Await conn.QueryAsync(Of ProjectOfferte)(query, New With {.projectId = projectId})
            Return rows.ToList
        End Using
    End Function

    Private Shared Async Function DoelVorderingAsync(conn As SqlConnection, tx As SqlTransaction, projectId As String) As Task(Of Integer)
        ' This returns the highest state number of the project. For example, states 1, 2 and 3
        ' give 3, and no states give 1.
        Return Await conn.ExecuteScalarAsync(Of Integer)(<![CDATA[SELECT ISNULL(MAX(state_id), 1) FROM TALTENIX.state_project WHERE project_id = @projectId]]>.Value,
            New With {.projectId = projectId}, tx)
    End Function

    Private Async Function ZorgVoorDossierAsync(conn As SqlConnection, tx As SqlTransaction, projectId As String) As Task
        ' The row is created only when the project has none. dossier_id is truncated to 50
        ' characters, and it becomes NULL when the project row is absent.
        Await conn.ExecuteAsync(<![CDATA[
IF NOT EXISTS (SELECT 1 FROM TALTENIX.state WHERE project_id = @projectId)
    INSERT INTO TALTENIX.state (project_id, b_reduction, m_reduction, e_reduction, dossier_id, fl_active, fl_upgraded, ts_crea, user_crea, ts_modif, user_modif)
    SELECT @projectId, 0, 0, 0, (SELECT LEFT(ISNULL(dossier, N''), 50) FROM TALTENIX.project WHERE id = @projectId), 1, 1, GETDATE(), @wie, GETDATE(), @wie]]>.Value,
            New With {.projectId = projectId, .wie = Wie}, tx)
    End Function

End Class

End Namespace
