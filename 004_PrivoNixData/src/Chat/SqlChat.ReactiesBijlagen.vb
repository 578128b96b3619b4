Imports PrivoNix.Chat
Imports Dapper

Namespace Chat
Partial Public Class SqlChat : Implements IChat

#Region "Reacties & Voorkeuren"

    ''' <summary>Zet een reactie aan of uit. Een nieuwe reactie komt er enkel op een niet-verwijderd bericht in een van je eigen gesprekken.</summary>
    Public Async Function ReageerAsync(ByVal berichtId As Integer, ByVal mijnId As Integer, ByVal emoji As String) As Task Implements IChat.ReageerAsync
        ' A Nothing emoji becomes empty and is passed through Kort with 16; if the result is
        ' empty, the method returns without opening a connection.
        emoji = Kort(If(emoji, ""), 16)
        If emoji = "" Then Exit Function
        Using conn = Await OpenAsync()
            ' This toggles the reaction in one batch. The DELETE removes the user's existing
            ' reaction with this emoji. Only when it removed nothing does @@ROWCOUNT stay 0, and
            ' only then can the INSERT run. The INSERT also needs the message to be not deleted
            ' and to belong to one of the user's conversations. Calling twice with the same emoji
            ' adds it and then removes it.
            Await conn.ExecuteAsync($"
DELETE FROM {SchemaPrefix}erp_chat_reactie WHERE bericht_id = @berichtId AND user_id = @mijnId AND emoji = @emoji;
IF @@ROWCOUNT = 0 AND EXISTS (SELECT 1 FROM {SchemaPrefix}erp_chat_bericht WHERE id = @berichtId AND verwijderd IS NULL AND gesprek_id IN ({MijnGesprekken}))
    INSERT INTO {SchemaPrefix}erp_chat_reactie (bericht_id, user_id, emoji) VALUES (@berichtId, @mijnId, @emoji);",
                New With {.berichtId = berichtId, .mijnId = mijnId, .emoji = emoji})
        End Using
    End Function

#End Region

#Region "Zoeken & Bijlage & Bibliotheek"

    ''' <summary>Haalt een bijlage op, voor het vertonen van chatbijlagen.</summary>
    Public Async Function BijlageAsync(ByVal id As Integer) As Task(Of ChatBijlage) Implements IChat.BijlageAsync
        Using conn = Await OpenAsync()
            ' Returns Nothing when no attachment has this id; the full data column comes back with
            ' name and type.
            Return Await conn.QueryFirstOrDefaultAsync(Of ChatBijlage)($"SELECT id AS Id, naam AS Naam, soort AS Soort, data AS Data FROM {SchemaPrefix}erp_chat_bijlage WHERE id = @id", New With {.id = id})
        End Using
    End Function

    ''' <summary>De recent gebruikte gif-bijlagen, voor de GIF-bibliotheek.</summary>
    Public Async Function GifBibliotheekAsync(Optional ByVal aantal As Integer = 48) As Task(Of List(Of (Integer, String))) Implements IChat.GifBibliotheekAsync
        Using conn = Await OpenAsync()
            ' CROSS APPLY finds the newest non-deleted message that uses each attachment.
            ' Attachments with no such message get a NULL laatst and drop out. Only image/gif rows
            ' count, ordered most recently used first, with at most @aantal rows.
            Dim rijen = Await conn.QueryAsync(Of (Id As Integer, Naam As String))($"
SELECT TOP (@aantal) j.id, j.naam FROM {SchemaPrefix}erp_chat_bijlage AS j
CROSS APPLY (SELECT MAX(b.id) AS laatst FROM {SchemaPrefix}erp_chat_bericht AS b WHERE b.bijlage_id = j.id AND b.verwijderd IS NULL) AS x
WHERE j.soort = 'image/gif' AND x.laatst IS NOT NULL
ORDER BY x.laatst DESC", New With {.aantal = aantal})
            Return rijen.Select(Function(x) (x.Id, x.Naam)).ToList()
        End Using
    End Function

    ''' <summary>Zoekt in de berichten van de eigen gesprekken, op inhoud tekst of bijlage naam.</summary>
    Public Async Function ZoekAsync(ByVal mijnId As Integer, ByVal tekst As String, Optional ByVal gesprekId As Integer = 0) As Task(Of List(Of ChatBericht)) Implements IChat.ZoekAsync
        tekst = If(tekst, "").Trim()
        If tekst = "" Then Return New List(Of ChatBericht)()
        Using conn = Await OpenAsync()
            ' Brackets make LIKE wildcards in the text match literally. '[' is escaped first so
            ' the brackets added later are not escaped again. Example: 50%_a becomes %50[%][_]a%.
            Dim patroon As String = "%" & tekst.Replace("[", "[[]").Replace("%", "[%]").Replace("_", "[_]") & "%"
            ' Matches the message text or j.naam and skips deleted messages. gesprekId 0 searches
            ' all the user's conversations, and at most 100 hits come back, newest first.
            Dim rijen = Await conn.QueryAsync(Of ChatBericht)($"
SELECT TOP (100) x.* FROM ({BerichtSelect}
WHERE b.gesprek_id IN ({MijnGesprekken}) AND (@gesprekId = 0 OR b.gesprek_id = @gesprekId) AND b.verwijderd IS NULL
  AND (b.tekst LIKE @patroon OR j.naam LIKE @patroon)) AS x ORDER BY x.Id DESC",
                New With {.mijnId = mijnId, .gesprekId = gesprekId, .patroon = patroon})
            Return rijen.ToList()
        End Using
    End Function


#End Region

#Region "Klaarzetten database"

    ''' <summary>Maakt eenmalig de chattabellen in de systeemdatabase van het bedrijf; geeft een lege tekst of een foutmelding terug.</summary>
    Public Async Function KlaarAsync() As Task(Of String) Implements IChat.KlaarAsync
        ' _klaar is set only after a successful run, so a failure lets the next call try again.
        If _klaar Then Return ""
        Try
            Using conn = Await _db.OpenAsync()
                ' The MaakTabellen script runs through the system database's sp_executesql, so its
                ' objects are created there. A ] in the name is doubled so it stays inside the
                ' bracketed identifier.
                Await conn.ExecuteAsync($"EXEC [{_db.SysteemDatabase.Replace("]", "]]")}].sys.sp_executesql @sql", New With {.sql = MaakTabellen})
            End Using
            _klaar = True
            Return ""
        Catch ex As Exception
            Return "De chattabellen konden niet gemaakt worden in " & _db.SysteemDatabase & ": " & ex.Message
        End Try
    End Function

#End Region

End Class
End Namespace
