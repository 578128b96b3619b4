Imports PrivoNix.Chat
Imports Microsoft.Data.SqlClient
Imports Dapper

Namespace Chat

Partial Public Class SqlChat
  Implements IChat

  ' Vult alle reacties + gebruikersnamen voor de rij-set in één query — vermijdt per-bericht round-trips.
  Private Async Function MetReactiesAsync(conn As SqlConnection, berichten As List(Of ChatBericht), mijnId As Integer) As Task(Of List(Of ChatBericht))
    ' Skip the query when there are no ids.
    If berichten.Count = 0 Then Return berichten
    Dim ids = berichten.Select(Function(b) b.Id).ToList()
    Dim rijen = Await conn.QueryAsync(Of (Integer, String, Integer, String))(
     $"
SELECT r.bericht_id, r.emoji, r.user_id, LTRIM(RTRIM(ISNULL(NULLIF(u.name, N''), u.login)))
FROM {SchemaPrefix}erp_chat_reactie AS r LEFT JOIN {SchemaPrefix}[user] AS u ON u.id = r.user_id WHERE r.bericht_id IN @ids ORDER BY r.op", New With {.ids = ids})

    Dim l = rijen.ToList()
    For Each b In berichten
      ' Groups keep the ORDER BY r.op order, so emoji and names appear in reaction order. A name
      ' is Nothing when no user row matches.
      For Each groep In l.Where(Function(x) x.Item1 = b.Id).GroupBy(Function(x) x.Item2)
        b.Reacties.Add(New ChatReactie With {
         .Emoji = groep.Key,
         .Namen = groep.Select(Function(x) x.Item4).ToList(),
         .DoorMij = groep.Any(Function(x) x.Item3 = mijnId)})
      Next
    Next
    Return berichten
  End Function

  Public Async Function BerichtenAsync(gesprekId As Integer, mijnId As Integer, Optional voorId As Integer = 0, Optional aantal As Integer = 80) As Task(Of List(Of ChatBericht)) Implements IChat.BerichtenAsync
    Using conn = Await OpenAsync()
      ' Inner TOP with ORDER BY Id DESC takes the newest @aantal messages older than @voorId, and
      ' the outer ORDER BY puts them back oldest-first. voorId 0 means no upper bound, so the
      ' newest page.
      Dim rijen = Await conn.QueryAsync(Of ChatBericht)(
       $"
SELECT * FROM (SELECT TOP (@aantal) x.* FROM ({BerichtSelect}
WHERE b.gesprek_id = @gesprekId AND b.gesprek_id IN ({MijnGesprekken}) AND (@voorId = 0 OR b.id < @voorId)) AS x ORDER BY x.Id DESC) AS y ORDER BY y.Id", New With {.gesprekId = gesprekId, .mijnId = mijnId, .voorId = voorId, .aantal = aantal})

      Return Await MetReactiesAsync(conn, rijen.ToList(), mijnId)
    End Using
  End Function

  Public Async Function NieuwAsync(mijnId As Integer, naId As Integer) As Task(Of List(Of ChatBericht)) Implements IChat.NieuwAsync
    Using conn = Await OpenAsync()
      ' At most 200 rows, oldest first. If 200 come back, the caller must call again with the last
      ' Id as naId.
      Dim rijen = Await conn.QueryAsync(Of ChatBericht)(
       $"
SELECT TOP (200) x.* FROM ({BerichtSelect} WHERE b.id > @naId AND b.gesprek_id IN ({MijnGesprekken})) AS x ORDER BY x.Id", New With {.mijnId = mijnId, .naId = naId})

      Return Await MetReactiesAsync(conn, rijen.ToList(), mijnId)
    End Using
  End Function

  Public Async Function HartslagAsync(mijnId As Integer) As Task(Of Integer) Implements IChat.HartslagAsync
    Using conn = Await OpenAsync()
      ' Marks the user present now (GebruikersAsync reads it as LaatstActief) and counts the
      ' unread, not deleted messages of others in the user's active conversations that are not
      ' muted.
      Return Await conn.ExecuteScalarAsync(Of Integer)(
       $"
UPDATE {SchemaPrefix}erp_chat_aanwezig SET laatst = GETDATE() WHERE user_id = @mijnId;
IF @@ROWCOUNT = 0 INSERT INTO {SchemaPrefix}erp_chat_aanwezig (user_id, laatst) VALUES (@mijnId, GETDATE());
SELECT COUNT(*) FROM {SchemaPrefix}erp_chat_bericht AS b
JOIN {SchemaPrefix}erp_chat_lid AS l ON l.gesprek_id = b.gesprek_id AND l.user_id = @mijnId AND l.actief = 1 AND l.stil = 0
WHERE b.id > l.gelezen_tot AND b.van_id <> @mijnId AND b.verwijderd IS NULL;", New With {.mijnId = mijnId})
    End Using
  End Function

  Public Async Function GesprekkenAsync(mijnId As Integer) As Task(Of List(Of ChatGesprek)) Implements IChat.GesprekkenAsync
    Using conn = Await OpenAsync()
      Return Await GesprekkenLezenAsync(conn, mijnId, 0)
    End Using
  End Function

  Public Async Function GesprekAsync(id As Integer, mijnId As Integer) As Task(Of ChatGesprek) Implements IChat.GesprekAsync
    Using conn = Await OpenAsync()
      ' Nothing when the user is not an active member of the conversation.
      Return (Await GesprekkenLezenAsync(conn, mijnId, id)).FirstOrDefault()
    End Using
  End Function

  ' De actieve gesprekken van een gebruiker (id 0: alle), met laatste bericht, ongelezen, leden en beheerders; recentste eerst.
  Private Async Function GesprekkenLezenAsync(conn As SqlConnection, mijnId As Integer, id As Integer) As Task(Of List(Of ChatGesprek))
    Dim rijen = (Await conn.QueryAsync(Of GesprekRij)(
     $"
SELECT g.id AS Id, g.soort AS Soort, ISNULL(g.naam, N'') AS Naam, g.door_id AS DoorId, g.aangemaakt AS Aangemaakt, l.stil AS Stil,
       (SELECT COUNT(*) FROM {SchemaPrefix}erp_chat_bericht AS o WHERE o.gesprek_id = g.id AND o.id > l.gelezen_tot AND o.van_id <> @mijnId AND o.verwijderd IS NULL) AS Ongelezen,
       ISNULL(b.tekst, N'') AS Tekst, b.verstuurd AS Verstuurd, b.verwijderd AS Verwijderd, b.bijlage_id AS BijlageId,
       ISNULL(j.soort, '') AS BijlageSoort, ISNULL(j.naam, N'') AS BijlageNaam, ISNULL(LTRIM(RTRIM(ISNULL(NULLIF(u.name, N''), u.login))), N'') AS Van
FROM {SchemaPrefix}erp_chat_lid AS l
JOIN {SchemaPrefix}erp_chat_gesprek AS g ON g.id = l.gesprek_id
LEFT JOIN {SchemaPrefix}erp_chat_bericht AS b ON b.id = g.laatste_id
LEFT JOIN {SchemaPrefix}erp_chat_bijlage AS j ON j.id = b.bijlage_id
LEFT JOIN {SchemaPrefix}[user] AS u ON u.id = b.van_id
WHERE l.user_id = @mijnId AND l.actief = 1 AND (@id = 0 OR g.id = @id)
ORDER BY ISNULL(b.verstuurd, g.aangemaakt) DESC, g.id DESC", New With {.mijnId = mijnId, .id = id})).ToList()
    If rijen.Count = 0 Then Return New List(Of ChatGesprek)()

    ' The members of all these conversations in one query.
    Dim leden = (Await conn.QueryAsync(Of (GesprekId As Integer, Actief As Boolean, Beheerder As Boolean, Id As Integer, Login As String, Naam As String, LaatstActief As Date?))(
     $"
SELECT l.gesprek_id, l.actief, l.beheerder, u.id, LTRIM(RTRIM(u.login)), LTRIM(RTRIM(ISNULL(NULLIF(u.name, N''), u.login))), a.laatst
FROM {SchemaPrefix}erp_chat_lid AS l JOIN {SchemaPrefix}[user] AS u ON u.id = l.user_id
LEFT JOIN {SchemaPrefix}erp_chat_aanwezig AS a ON a.user_id = u.id
WHERE l.gesprek_id IN @ids ORDER BY 6", New With {.ids = rijen.Select(Function(r) r.Id).ToList()})).ToList()

    Dim gesprekken As New List(Of ChatGesprek)
    For Each r In rijen
      ' A private conversation keeps both people, also when one of them left it.
      Dim eigen = leden.Where(Function(x) x.GesprekId = r.Id AndAlso (x.Actief OrElse r.Soort = Gesprekssoort.Prive)).ToList()
      Dim laatste As New ChatBericht With {.Tekst = r.Tekst, .Verwijderd = r.Verwijderd, .BijlageId = r.BijlageId, .BijlageSoort = r.BijlageSoort, .BijlageNaam = r.BijlageNaam}
      Dim g As New ChatGesprek With {
       .Id = r.Id, .Soort = CType(r.Soort, Gesprekssoort), .Naam = r.Naam, .DoorId = r.DoorId, .Aangemaakt = r.Aangemaakt, .Stil = r.Stil,
       .Ongelezen = r.Ongelezen, .LaatsteTekst = If(r.Verstuurd.HasValue, laatste.Voorbeeld, ""), .LaatsteVan = r.Van, .LaatsteOp = r.Verstuurd,
       .Leden = eigen.Select(Function(x) New ChatGebruiker With {.Id = x.Id, .Login = If(x.Login, ""), .Naam = If(x.Naam, ""), .LaatstActief = x.LaatstActief}).ToList(),
       .BeheerderIds = eigen.Where(Function(x) x.Beheerder).Select(Function(x) x.Id).ToList()}
      If g.Soort = Gesprekssoort.Prive Then
        ' A private conversation carries the other person's id and name.
        Dim ander = g.Leden.FirstOrDefault(Function(x) x.Id <> mijnId)
        If ander IsNot Nothing Then g.AnderId = ander.Id : g.Naam = ander.Naam
      End If
      gesprekken.Add(g)
    Next
    Return gesprekken
  End Function

  Public Async Function LaatsteIdAsync() As Task(Of Integer) Implements IChat.LaatsteIdAsync
    Using conn = Await OpenAsync()
      ' Returns 0 when the table is empty. This counts all conversations.
      Return Await conn.ExecuteScalarAsync(Of Integer)($"SELECT ISNULL(MAX(id), 0) FROM {SchemaPrefix}erp_chat_bericht")
    End Using

  End Function


End Class

End Namespace
