Imports Microsoft.Data.SqlClient
Imports System.Net.Http
Imports System.Net.Mail
Imports PrivoNix.Boekhouding
Imports Dapper

Namespace Boekhouding
Partial Public Class SqlBoekhouding
    Implements IBoekhouding

    ''' <summary>
    ''' Haalt alle openstaande facturen van de verstrekker op, en controleert meteen of deze nog gebruikt worden of al betaald zijn
    ''' </summary>
    Public Async Function OpenstaandAsync(bedrijf As Integer, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of PakketOpenPost)) Implements IBoekhouding.OpenstaandAsync
        Dim stekkerKoppeling = Await StekkerAsync(bedrijf)
        Dim openPost = Await stekkerKoppeling.Item1.OpenstaandAsync(annuleer)

        ' Nothing to look up, so the database is never opened.
        If openPost.Count = 0 Then
            Return openPost
        End If

        Using verbinding = Await _db.OpenAsync
            ' get all Invoice IDs
            Dim factuurIds = openPost.Select(Function(p) p.Factuurnummer.Trim).Where(Function(x) x <> "").Distinct.ToList

            Dim betalingen As List(Of (String, Integer, Boolean)) = New List(Of (String, Integer, Boolean))
            Dim batchSize = 1000 ' Sensible limit
            ' Dapper expands @blok into one parameter per id, so chunks of 1000 stay under SQL
            ' Server's 2100-parameter limit per command. A NULL fl_paid counts as unpaid.
            For Each batch In factuurIds.Chunk(batchSize)
                ' Retrieve invoice type and payment status for 1 chunk
                betalingen.AddRange(Await verbinding.QueryAsync(Of (String, Integer, Boolean))(
                                "SELECT id, ISNULL(type, 1), CAST(ISNULL(fl_paid, 0) AS bit) FROM TALTENIX.invoice " &
                                "WHERE id IN @blok",
                                New With {.blok = batch}))
            Next

            ' Update openPost
            For Each post In openPost

                ' Find the payment records for this invoice
                Dim paymentRecord = betalingen.FirstOrDefault(Function(p) p.Item1 = post.Factuurnummer.Trim())

                ' Update properties
                post.GevondenInTaltenix = (paymentRecord.Item1 IsNot Nothing)
                ' With no matching row FirstOrDefault yields an empty tuple, so Item1 is Nothing
                ' and Item3 False. Blank or unknown invoice numbers end up not found and unpaid.
                post.BetaaldInTaltenix = paymentRecord.Item3 ' fl_paid

            Next
        End Using

        Return openPost

    End Function
End Class
End Namespace
