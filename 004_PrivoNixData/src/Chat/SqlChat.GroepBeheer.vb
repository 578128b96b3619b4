' Manages chat groups, leaving conversations and muting them, with Dapper queries against the chat
' tables named under SchemaPrefix. GroepBewarenAsync returns an empty string on success and a
' Dutch message when a rule fails. It first checks the conversation type and the caller's rights,
' then renames the group and syncs its members inside one transaction. Members are never deleted;
' their rows are turned off through the actief flag.
Imports Dapper
Imports System.Data
Imports System.Threading.Tasks
Imports Microsoft.Data.SqlClient

Namespace Chat

    Partial Public Class SqlChat
        Implements Global.PrivoNix.Chat.IChat

        Public Async Function GroepBewarenAsync(gesprekId As Integer, mijnId As Integer, naam As String,
                leden As IEnumerable(Of Integer), beheerders As IEnumerable(Of Integer)) As Task(Of String) Implements Global.PrivoNix.Chat.IChat.GroepBewarenAsync
            naam = Kort((If(naam, "")).Trim(), 100)
            If naam = "" Then Return "Geef de groep een naam."
            ' Duplicates are dropped before the minimum-size check, so {5, 5, 7} becomes {5, 7}
            ' and passes with two members.
            Dim nieuweLeden = leden.Distinct().ToList()
            If nieuweLeden.Count < 2 Then Return "Een groep heeft minstens twee leden."

            Using db As SqlConnection = Await Me.OpenAsync()
                ' An unknown gesprekId gives the default tuple (soort 0), so it is rejected by the
                ' type check below.
                Dim rij = Await db.QueryFirstOrDefaultAsync(Of (soort As Byte, door As Integer, mijnBeheerder As Boolean))(
                    $"
SELECT g.soort, g.door_id, CAST(ISNULL(l.beheerder, 0) AS bit) FROM {Me.SchemaPrefix}erp_chat_gesprek AS g
LEFT JOIN {Me.SchemaPrefix}erp_chat_lid AS l ON l.gesprek_id = g.id AND l.user_id = @mijnId AND l.actief = 1 WHERE g.id = @gesprekId",
                    New With {gesprekId, mijnId})
                If rij.soort <> 2 Then Return "Enkel een groep heeft leden en een naam."
                ' Either an active admin of the group or the user in door_id may edit it.
                If Not rij.mijnBeheerder AndAlso rij.door <> mijnId Then Return "Enkel een beheerder van de groep kan ze wijzigen."

                ' Admins are kept only if they are also in the new member list. The caller then
                ' stays an admin if they are the creator or remain a member.
                Dim nieuweBeheerders = beheerders.Where(Function(b) nieuweLeden.Contains(b)).ToHashSet()
                If rij.door = mijnId OrElse nieuweLeden.Contains(mijnId) Then nieuweBeheerders.Add(mijnId)

                Using tran = db.BeginTransaction()
                    Await db.ExecuteAsync($"UPDATE {Me.SchemaPrefix}erp_chat_gesprek SET naam = @naam WHERE id = @gesprekId",
                        New With {naam, gesprekId}, transaction:=tran)
                    ' The earlier check of at least two members means the NOT IN list is never
                    ' empty.
                    Await db.ExecuteAsync(
                        $"UPDATE {Me.SchemaPrefix}erp_chat_lid SET actief = 0, beheerder = 0 WHERE gesprek_id = @gesprekId AND user_id NOT IN @lijst",
                        New With {gesprekId, .lijst = nieuweLeden}, transaction:=tran)
                    For Each l In nieuweLeden
                        ' An existing row is updated; if none matches, a new row is inserted with
                        ' gelezen_tot set to the conversation's current laatste_id.
                        Await db.ExecuteAsync($"
UPDATE {Me.SchemaPrefix}erp_chat_lid SET actief = 1, beheerder = @b WHERE gesprek_id = @gesprekId AND user_id = @u;
IF @@ROWCOUNT = 0 INSERT INTO {Me.SchemaPrefix}erp_chat_lid (gesprek_id, user_id, beheerder, gelezen_tot)
    VALUES (@gesprekId, @u, @b, (SELECT laatste_id FROM {Me.SchemaPrefix}erp_chat_gesprek WHERE id = @gesprekId));",
                            New With {gesprekId, .u = l, .b = nieuweBeheerders.Contains(l)}, transaction:=tran)
                    Next
                    ' If any statement throws before this point, disposing the uncommitted
                    ' transaction rolls all changes back.
                    tran.Commit()
                End Using
            End Using
            Return ""
        End Function

        Public Async Function VerlatenAsync(gesprekId As Integer, mijnId As Integer) As Task Implements Global.PrivoNix.Chat.IChat.VerlatenAsync
            Using db As SqlConnection = Await Me.OpenAsync()
                ' Conversations of soort 3 cannot be left, and the admin flag is not changed here.
                Await db.ExecuteAsync(
                    $"UPDATE {Me.SchemaPrefix}erp_chat_lid SET actief = 0 WHERE gesprek_id = @gesprekId AND user_id = @mijnId AND gesprek_id NOT IN (SELECT id FROM {Me.SchemaPrefix}erp_chat_gesprek WHERE soort = 3)",
                    New With {gesprekId, .mijnId = mijnId})
            End Using
        End Function

        Public Async Function StilAsync(gesprekId As Integer, mijnId As Integer, stil As Boolean) As Task Implements Global.PrivoNix.Chat.IChat.StilAsync
            Using db As SqlConnection = Await Me.OpenAsync()
                Await db.ExecuteAsync($"UPDATE {Me.SchemaPrefix}erp_chat_lid SET stil = @stil WHERE gesprek_id = @gesprekId AND user_id = @mijnId",
                    New With {gesprekId, .mijnId = mijnId, stil})
            End Using
        End Function

    End Class

End Namespace
