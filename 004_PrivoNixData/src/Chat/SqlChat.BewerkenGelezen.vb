Imports Microsoft.Data.SqlClient
Imports PrivoNix.Chat
Imports Dapper

Namespace Chat
Partial Public Class SqlChat
    Implements IChat

#Region "Meldingen en lezen"

    ''' <summary> Voegt een bericht toe in een gesprek: bewaart het, werkt het laatste bericht van het
    ''' gesprek bij, schrijft gelezen af voor de verzender en maakt in gesprekken van soort 1 alle
    ''' deelnemers weer actief. Geeft het id van het nieuwe bericht. </summary>
    Private Async Function NieuwBerichtAsync(conn As SqlConnection, tx As SqlTransaction, gesprekId As Integer,
                                            vanId As Integer, tekst As String, bijlageId As Integer?,
                                            antwoordOp As Integer?) As Task(Of Integer)

        ' Empty text is stored as NULL so a message can carry only an attachment; OUTPUT returns
        ' the new id.
        Dim sql As String = String.Format("
INSERT INTO {0}erp_chat_bericht (gesprek_id, van_id, tekst, bijlage_id, antwoord_op) OUTPUT INSERTED.id
VALUES (@gesprekId, @vanId, NULLIF(@tekst, N''), @bijlageId, @antwoordOp)", Me.SchemaPrefix)

        ' Runs on the caller's connection and transaction; the caller commits or rolls back both
        ' statements.
        Dim id As Integer = Await conn.ExecuteScalarAsync(Of Integer)(sql,
            New With {gesprekId, vanId, tekst, bijlageId, antwoordOp}, tx)

        ' Order matters: laatste_id must hold the new id first. The sender's gelezen_tot moves to
        ' their own message, so it never counts as unread for them. In soort 1 conversations every
        ' member becomes active again.
        sql = String.Format("
UPDATE {0}erp_chat_gesprek SET laatste_id = @id WHERE id = @gesprekId;
UPDATE {1}erp_chat_lid SET gelezen_tot = @id WHERE gesprek_id = @gesprekId AND user_id = @vanId;
UPDATE l SET actief = 1 FROM {2}erp_chat_lid AS l JOIN {3}erp_chat_gesprek AS g ON g.id = l.gesprek_id WHERE g.id = @gesprekId AND g.soort = 1;", Me.SchemaPrefix, Me.SchemaPrefix, Me.SchemaPrefix, Me.SchemaPrefix)

        Await conn.ExecuteAsync(sql, New With {id, gesprekId, vanId}, tx)

        Return id
    End Function

    ''' <summary> Wijzigt een eigen bericht. Geeft een lege string bij succes, een foutmelding anders. </summary>
    Public Async Function WijzigAsync(berichtId As Integer, mijnId As Integer, tekst As String) As Task(Of String) Implements IChat.WijzigAsync
        tekst = If(tekst, "").Trim

        If tekst = "" Then
            Return "Een bericht kan niet leeg zijn; verwijder het dan."
        End If

        Using conn As SqlConnection = Await Me.OpenAsync()
            ' Only the sender's own, non-deleted message matches.
            Dim sql As String = String.Format("UPDATE {0}erp_chat_bericht SET tekst = @tekst, gewijzigd = GETDATE() WHERE id = @berichtId AND van_id = @mijnId AND verwijderd IS NULL", Me.SchemaPrefix)
            Dim aantal As Integer = Await conn.ExecuteAsync(sql, New With {tekst, berichtId, mijnId})
            ' A missing, foreign or deleted message all give zero rows and the same error.
            Return If(aantal = 1, "", "Je kan enkel je eigen berichten wijzigen.")
        End Using
    End Function

    ''' <summary> Verwijdert een eigen bericht (gemarkeerd als verwijderd, niet gewist). Geeft een lege string bij succes. </summary>
    Public Async Function VerwijderAsync(berichtId As Integer, mijnId As Integer) As Task(Of String) Implements IChat.VerwijderAsync
        Using conn As SqlConnection = Await Me.OpenAsync()
            ' The IS NULL check keeps the first deletion time; deleting again returns the error.
            Dim sql As String = String.Format("UPDATE {0}erp_chat_bericht SET verwijderd = GETDATE() WHERE id = @berichtId AND van_id = @mijnId AND verwijderd IS NULL", Me.SchemaPrefix)
            Dim aantal As Integer = Await conn.ExecuteAsync(sql, New With {berichtId, mijnId})
            Return If(aantal = 1, "", "Je kan enkel je eigen berichten verwijderen.")
        End Using
    End Function

    ''' <summary> Schrijft vanaf het leesmerkpunt (gelezen_tot) alle nog niet gelezen berichten van
    ''' anderen af als gelezen voor deze gebruiker en zet het leesmerkpunt op het laatste bericht. </summary>
    Public Async Function GelezenAsync(gesprekId As Integer, mijnId As Integer) As Task Implements IChat.GelezenAsync
        Using conn As SqlConnection = Await Me.OpenAsync()

            ' Without an active member row, or with a NULL gelezen_tot, nothing changes. NOT
            ' EXISTS skips existing rows, so repeated calls add no duplicates. Example:
            ' gelezen_tot 40, laatste_id 45, messages 41–45 from others get read rows, and
            ' gelezen_tot becomes 45.
            Dim sql As String = String.Format("
DECLARE @tot int = (SELECT gelezen_tot FROM {0}erp_chat_lid WHERE gesprek_id = @gesprekId AND user_id = @mijnId AND actief = 1);
IF @tot IS NULL RETURN;
INSERT INTO {1}erp_chat_gelezen (bericht_id, user_id)
SELECT b.id, @mijnId FROM {2}erp_chat_bericht AS b
WHERE b.gesprek_id = @gesprekId AND b.id > @tot AND b.van_id <> @mijnId
  AND NOT EXISTS (SELECT 1 FROM {3}erp_chat_gelezen WHERE bericht_id = b.id AND user_id = @mijnId);
UPDATE {4}erp_chat_lid SET gelezen_tot = (SELECT laatste_id FROM {5}erp_chat_gesprek WHERE id = @gesprekId)
WHERE gesprek_id = @gesprekId AND user_id = @mijnId;", Me.SchemaPrefix, Me.SchemaPrefix, Me.SchemaPrefix, Me.SchemaPrefix, Me.SchemaPrefix, Me.SchemaPrefix)

            Await conn.ExecuteAsync(sql, New With {gesprekId, mijnId})
        End Using
    End Function

    ''' <summary> Geeft per actieve deelnemer (behalve de verzender) wanneer hij dit bericht gelezen heeft.
    ''' Een null-datum betekent nog niet gelezen. Gelezen eerst, oplopend op leestijdstip, dan op naam. </summary>
    Public Async Function GelezenDoorAsync(berichtId As Integer) As Task(Of List(Of (String, DateTime?))) Implements IChat.GelezenDoorAsync
        Using conn As SqlConnection = Await Me.OpenAsync()

            ' Falls back to login when name is NULL or empty. Unread rows sort last; the final "1"
            ' orders by the name column.
            Dim sql As String = String.Format("
SELECT LTRIM(RTRIM(ISNULL(NULLIF(u.name, N''), u.login))), r.op
FROM {0}erp_chat_bericht AS b
JOIN {1}erp_chat_lid AS l ON l.gesprek_id = b.gesprek_id AND l.actief = 1 AND l.user_id <> b.van_id
JOIN {2}[user] AS u ON u.id = l.user_id
LEFT JOIN {3}erp_chat_gelezen AS r ON r.bericht_id = b.id AND r.user_id = l.user_id
WHERE b.id = @berichtId
ORDER BY CASE WHEN r.op IS NULL THEN 1 ELSE 0 END, r.op, 1", Me.SchemaPrefix, Me.SchemaPrefix, Me.SchemaPrefix, Me.SchemaPrefix)

            Dim rijen As IEnumerable(Of (String, DateTime?)) = Await conn.QueryAsync(Of (String, DateTime?))(sql, New With {berichtId})
            Return rijen.Select(Function(x) (x.Item1, x.Item2)).ToList
        End Using
    End Function

#End Region

End Class
End Namespace
