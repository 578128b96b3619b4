' Creates or reuses chat conversations and their member rows through Dapper, using soort 1 for
' private, 2 for group and 3 for the single everyone conversation. Each method opens its own
' connection via OpenAsync and returns the conversation id. Multi-step inserts run inside a
' transaction. If that transaction is disposed without Commit, the conversation row and its member
' rows are rolled back together.
Imports Dapper

Namespace Chat

Partial Public Class SqlChat

  ''' <summary>Privegesprek tussen twee gebruikers; geeft het gesprek-id (nieuw, of bestaand).</summary>
  Public Async Function PriveAsync(mijnId As Integer, anderId As Integer) As Task(Of Integer) Implements Erp.Chat.IChat.PriveAsync
    Using db = Await OpenAsync()
      ' Picks the lowest-id soort-1 conversation that has both users as members and nobody else.
      ' If both ids are equal, this matches a conversation whose only member is that user.
      Dim bestaand = Await db.ExecuteScalarAsync(Of Integer?)(
        $"
SELECT TOP (1) g.id FROM {SchemaPrefix}erp_chat_gesprek AS g
WHERE g.soort = 1 AND EXISTS (SELECT 1 FROM {SchemaPrefix}erp_chat_lid WHERE gesprek_id = g.id AND user_id = @mijnId)
  AND EXISTS (SELECT 1 FROM {SchemaPrefix}erp_chat_lid WHERE gesprek_id = g.id AND user_id = @anderId)
  AND NOT EXISTS (SELECT 1 FROM {SchemaPrefix}erp_chat_lid WHERE gesprek_id = g.id AND user_id NOT IN (@mijnId, @anderId))
ORDER BY g.id", New With {.mijnId = mijnId, .anderId = anderId})
      If bestaand.HasValue Then
        ' Sets actief back to 1 for every member row of the reused conversation. This runs outside
        ' any transaction.
        Await db.ExecuteAsync($"UPDATE {SchemaPrefix}erp_chat_lid SET actief = 1 WHERE gesprek_id = @id", New With {.id = bestaand.Value})
        Return bestaand.Value
      End If
      Using tx = db.BeginTransaction()
        Dim nieuw = Await db.ExecuteScalarAsync(Of Integer)(
          $"INSERT INTO {SchemaPrefix}erp_chat_gesprek (soort, naam, door_id) OUTPUT INSERTED.id VALUES (1, NULL, @mijnId)", New With {.mijnId = mijnId}, tx)
        ' Both participants become beheerder. UNION drops duplicate rows, so equal ids produce a
        ' single member row.
        Await db.ExecuteAsync(
          $"INSERT INTO {SchemaPrefix}erp_chat_lid (gesprek_id, user_id, beheerder) SELECT @nieuw, @mijnId, 1 UNION SELECT @nieuw, @anderId, 1", New With {.nieuw = nieuw, .mijnId = mijnId, .anderId = anderId}, tx)
        tx.Commit()
        Return nieuw
      End Using
    End Using
  End Function

  ''' <summary>Iedereen-gesprek (één per installatie); eenmalig aanmaken en alle actieve gebruikers toevoegen; geeft het gesprek-id.</summary>
  Public Async Function IedereenAsync(mijnId As Integer) As Task(Of Integer) Implements Erp.Chat.IChat.IedereenAsync
    Using db = Await OpenAsync()
      ' One batch reuses the lowest soort-3 conversation or creates it. It then adds each
      ' ActieveGebruikers row that is not yet a member, with gelezen_tot set to that
      ' conversation's current laatste_id, so repeated calls add only newcomers.
      Return Await db.ExecuteScalarAsync(Of Integer)(
        $"
DECLARE @id int = (SELECT MIN(id) FROM {SchemaPrefix}erp_chat_gesprek WHERE soort = 3);
IF @id IS NULL
BEGIN
    INSERT INTO {SchemaPrefix}erp_chat_gesprek (soort, naam, door_id) VALUES (3, N'Iedereen', @mijnId);
    SET @id = SCOPE_IDENTITY();
END
INSERT INTO {SchemaPrefix}erp_chat_lid (gesprek_id, user_id, gelezen_tot)
SELECT @id, u.id, (SELECT laatste_id FROM {SchemaPrefix}erp_chat_gesprek WHERE id = @id)
FROM ({ActieveGebruikers}) AS u
WHERE NOT EXISTS (SELECT 1 FROM {SchemaPrefix}erp_chat_lid WHERE gesprek_id = @id AND user_id = u.id);
SELECT @id;", New With {.mijnId = mijnId})
    End Using
  End Function

  ''' <summary>Groepsgesprek met de genoemde naam en leden; de maker wordt ook lid en beheerder; geeft het gesprek-id.</summary>
  Public Async Function GroepMakenAsync(mijnId As Integer, naam As String, leden As IEnumerable(Of Integer)) As Task(Of Integer) Implements Erp.Chat.IChat.GroepMakenAsync
    ' A null name becomes empty, is trimmed and passed through Kort with 100 before the empty
    ' check, so a blank name ends up as Groep.
    naam = Kort(If(naam, "").Trim(), 100)
    If naam = "" Then naam = "Groep"
    Using db = Await OpenAsync()
      Using tx = db.BeginTransaction()
        Dim id = Await db.ExecuteScalarAsync(Of Integer)(
          $"INSERT INTO {SchemaPrefix}erp_chat_gesprek (soort, naam, door_id) OUTPUT INSERTED.id VALUES (2, @naam, @mijnId)", New With {.naam = naam, .mijnId = mijnId}, tx)
        ' The creator is appended and duplicates are removed, and only the creator gets beheerder.
        ' For example, leden {5, 7, 5} with mijnId 7 inserts 5 as non-beheerder and 7 as
        ' beheerder.
        For Each uid In leden.Append(mijnId).Distinct()
          Await db.ExecuteAsync(
            $"INSERT INTO {SchemaPrefix}erp_chat_lid (gesprek_id, user_id, beheerder) VALUES (@id, @u, @b)", New With {.id = id, .u = uid, .b = (uid = mijnId)}, tx)
        Next
        tx.Commit()
        Return id
      End Using
    End Using
  End Function

End Class

End Namespace
