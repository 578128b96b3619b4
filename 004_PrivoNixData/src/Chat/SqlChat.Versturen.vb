Imports System.Security.Cryptography
Imports PrivoNix.Chat
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Chat
Partial Public Class SqlChat
    Implements IChat

#Region "Berichten"

    ''' <summary>
    ''' Loads one message through BerichtSelect and fills in its reactions; returns Nothing when no
    ''' row matches. mijnId only decides which reactions are marked as the caller's.
    ''' </summary>
    Public Async Function BerichtAsync(
            id As Integer, mijnId As Integer) As Task(Of ChatBericht) _
            Implements IChat.BerichtAsync
        Using db = Await OpenAsync()
            Dim lijst = (
                Await db.QueryAsync(Of ChatBericht)($"{BerichtSelect} WHERE b.id = @id",
                                                    New With {.id = id})).ToList
            lijst = Await MetReactiesAsync(db, lijst, mijnId)
            Return lijst.FirstOrDefault
        End Using
    End Function

    Public Async Function VerstuurAsync(
            gesprekId As Integer, vanId As Integer, tekst As String,
            bijlage As ChatBijlage,
            Optional antwoordOp As Integer? = Nothing) As Task(Of ChatBericht) _
            Implements IChat.VerstuurAsync
        ' The text is trimmed first. A message needs text or an attachment, and an attachment
        ' needs non-empty data. These checks throw before any connection is opened.
        tekst = If(tekst, "").Trim
        If tekst = "" AndAlso bijlage Is Nothing Then _
            Throw New InvalidOperationException("Een leeg bericht.")
        If bijlage IsNot Nothing AndAlso
           (bijlage.Data Is Nothing OrElse bijlage.Data.Length = 0) Then _
            Throw New InvalidOperationException("De bijlage is leeg.")
        ' The previous check has already thrown when Data is Nothing or empty, so Data is never
        ' Nothing here; the limit is compared in bytes against MaxBijlage.
        If bijlage IsNot Nothing AndAlso bijlage.Data.Length > MaxBijlage Then _
            Throw New InvalidOperationException(
                $"De bijlage is te groot (max. {10} MB).")

        Dim berichtId As Integer
        Using db = Await OpenAsync()
            ' Membership is checked before the transaction: only an active member row lets the
            ' user post, and someone who left is refused.
            Dim lid = Await db.ExecuteScalarAsync(Of Integer)(
                $"SELECT COUNT(*) FROM {SchemaPrefix}erp_chat_lid WHERE gesprek_id = @gesprekId AND user_id = @vanId AND actief = 1",
                New With {.gesprekId = gesprekId, .vanId = vanId})
            If lid = 0 Then _
                Throw New InvalidOperationException("Je zit niet (meer) in dit gesprek.")

            Using tx = db.BeginTransaction
                ' Bijlage zelf één keer: bestaat ze hier al (zelfde grootte en
                ' hash uit een eerder bericht), dan hergebruikt dit bericht die rij.
                ' De data staat zo slechts één keer opgeslagen, ook als
                ' iemand een bestand opnieuw verstuurt.
                Dim bijlageId As Integer? = Nothing
                Dim hash As String = Nothing
                If bijlage IsNot Nothing Then
                    ' The hex SHA-256 of the data together with its byte length identify an
                    ' attachment for reuse. The lookup runs inside the transaction and takes the
                    ' oldest match.
                    hash = Convert.ToHexString(SHA256.HashData(bijlage.Data))
                    bijlageId = Await db.ExecuteScalarAsync(Of Integer?)(
                        $"SELECT TOP (1) id FROM {SchemaPrefix}erp_chat_bijlage WHERE hash = @hash AND grootte = @grootte ORDER BY id",
                        New With {.hash = hash, .grootte = bijlage.Data.Length},
                        tx)
                    If bijlageId Is Nothing Then
                        ' A missing name falls back to "bijlage" and a missing type to
                        ' "application/octet-stream"; they go through Kort with 260 and 100.
                        bijlageId = Await db.ExecuteScalarAsync(Of Integer)(
                            $"
INSERT INTO {SchemaPrefix}erp_chat_bijlage (naam, soort, grootte, hash, data, door_id) OUTPUT INSERTED.id VALUES (@naam, @soort, @grootte, @hash, @data, @vanId)",
                            New With {
                                .naam = Kort(If(bijlage.Naam, "bijlage"), 260),
                                .soort = Kort(If(bijlage.Soort, "application/octet-stream"),
                                    100),
                                .grootte = bijlage.Data.Length,
                                .hash = hash,
                                .data = bijlage.Data,
                                .vanId = vanId
                            }, tx)
                    End If
                End If

                ' The attachment row and the message commit together. If NieuwBerichtAsync throws,
                ' the transaction is disposed without Commit, so a newly inserted attachment is
                ' not kept.
                berichtId = Await NieuwBerichtAsync(db, tx, gesprekId, vanId, tekst,
                                                 bijlageId, antwoordOp)
                tx.Commit()
            End Using
        End Using

        ' The stored message is read back on a new connection after the first one has closed, so
        ' the caller gets it in the shape BerichtSelect builds.
        Return Await BerichtAsync(berichtId, vanId)
    End Function

    ''' <summary>
    ''' Posts an already stored attachment by id as a message with empty text, which
    ''' NieuwBerichtAsync stores as NULL. The attachment id itself is not looked up here.
    ''' </summary>
    Public Async Function VerstuurBijlageAsync(
            gesprekId As Integer, vanId As Integer,
            bijlageId As Integer) As Task(Of ChatBericht) _
            Implements IChat.VerstuurBijlageAsync
        Dim berichtId As Integer
        Using db = Await OpenAsync()
            Dim lid = Await db.ExecuteScalarAsync(Of Integer)(
                $"SELECT COUNT(*) FROM {SchemaPrefix}erp_chat_lid WHERE gesprek_id = @gesprekId AND user_id = @vanId AND actief = 1",
                New With {.gesprekId = gesprekId, .vanId = vanId})
            If lid = 0 Then _
                Throw New InvalidOperationException("Je zit niet (meer) in dit gesprek.")

            Using tx = db.BeginTransaction
                ' The message insert and the conversation and member updates in NieuwBerichtAsync
                ' commit as one unit.
                berichtId = Await NieuwBerichtAsync(db, tx, gesprekId, vanId, "",
                                                  bijlageId, Nothing)
                tx.Commit()
            End Using
        End Using

        Return Await BerichtAsync(berichtId, vanId)
    End Function

#End Region

End Class
End Namespace
