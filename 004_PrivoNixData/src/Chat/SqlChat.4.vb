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
      Dim rij = Await conn.QueryAsync(Of ChatBericht)(
       $"
SELECT * FROM (SELECT TOP (@aantal) x.* FROM ({BerichtSelect}
WHERE b.gesprek_id = @gesprekId AND b.gesprek_id IN ({MijnGesprekken}) AND (@voorId = 0 OR b.id < @voorId)) AS x ORDER BY x.Id DESC) AS y ORDER BY y.Id", New With {.gesprekId = gesprekId, .mijnId = mijnId, .voorId = voorId, .aantal = aantal})

      Dim l = rij.ToList()
      Return Await MetReactiesAsync(conn, l, mijnId)
    End Using
  End Function

  Public Async Function NieuwAsync(mijnId As Integer, naId As Integer) As Task(Of List(Of ChatBericht)) Implements IChat.NieuwAsync
    Using conn = Await OpenAsync()
      ' At most 200 rows, oldest first. If 200 come back, the caller must call again with the last
      ' Id as naId.
      Dim rij = Await conn.QueryAsync(Of ChatBericht)(
       $"
SELECT TOP (200) x.* FROM ({BerichtSelect} WHERE b.id > @naId AND b.gesprek_id IN ({MijnGesprekken})) AS x ORDER BY x.Id", New With {.mijnId = mijnId, .naId = naId})

      Dim l = rij.ToList()
      Return Await MetReactiesAsync(conn, l, mijnId)
    End Using
  End Function

  Public Async Function LaatsteIdAsync() As Task(Of Integer) Implements IChat.LaatsteIdAsync
    Using conn = Await OpenAsync()
      ' Returns 0 when the table is empty. This counts all conversations.
      Return Await conn.ExecuteScalarAsync(Of Integer)($"SELECT ISNULL(MAX(id), 0) FROM {SchemaPrefix}erp_chat_bericht")
    End Using

  End Function


End Class

End Namespace
