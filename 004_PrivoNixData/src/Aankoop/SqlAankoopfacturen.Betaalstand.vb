' Reads the payment state of one purchase invoice and marks a set of purchase invoices as paid.
' BetaalstandAsync loads the header totals and status text, then combines them with the stored
' payment lines and the total from Aankoopbetalingen. FactuurBetaaldAsync runs a single UPDATE
' through InTransactieAsync. It returns the affected row count together with a problem text that
' is empty on success.
Imports PrivoNix.Aankoop
Imports PrivoNix.Lijsten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Aankoop
Partial Public Class SqlAankoopfacturen
    Implements IAankoopfacturen, IWeergavebron

    Public Async Function BetaalstandAsync(id As Integer) As Task(Of Betaalstand) Implements IAankoopfacturen.BetaalstandAsync
        Using verbinding = Await _db.OpenAsync()
            Dim overzicht = Await verbinding.QueryFirstOrDefaultAsync(Of Betaalstand)(
$"
SELECT p.id AS AankoopId, CAST(CASE WHEN ISNULL(p.type, 1) = 2 THEN 1 ELSE 0 END AS bit) AS IsCreditnota, ISNULL(p.order_price, 0) AS Betaaltotaal,
       ISNULL(p.order_price_paid, 0) AS Betaald, ISNULL(p.order_price_saldo, 0) AS Saldo, ISNULL(p.order_to_pay, 0) AS TeBetalen,
       CASE WHEN p.date_transcript > '19000101' THEN CAST(p.date_transcript AS date) END AS Betaaldatum, ISNULL(p.transcript_amount, 0) AS Uittrekselbedrag,
       ISNULL(p.payment_remark, N'') AS Opmerking, CAST(ISNULL(p.fl_paid, 0) AS bit) AS FactuurBetaald, ISNULL(p.status, 0) AS Status,
       ISNULL(c.descr_l1, N'') AS StatusTekst, CASE WHEN p.date_expiration > '19000101' THEN CAST(p.date_expiration AS date) END AS Vervaldatum
FROM TALTENIX.purchase AS p LEFT JOIN {_db.Sys}code AS c ON c.code = 67 AND c.value = p.status WHERE p.id = @id", New With {.id = id}
)
            ' If no purchase row has this id, Nothing is returned and no payment data is read.
            If overzicht Is Nothing Then
                Return Nothing
            Else
                Dim stand = Await Aankoopbetalingen.LeesAsync(verbinding, Nothing, id)
                overzicht.TeBetalenTotaal = stand.Totaal
                Dim betalingen As New List(Of AankoopBetaling)
                ' The payment-detail table may be absent; the list then stays empty, so the whole
                ' paid amount ends up as one summary line below.
                If Await Aankoopbetalingen.TabelBestaatAsync(verbinding, Nothing) Then
                    betalingen = (Await verbinding.QueryAsync(Of AankoopBetaling)(
"
SELECT id AS Id, CAST(datum AS datetime) AS Datum, CAST(bedrag AS float) AS Bedrag, ISNULL(opmerking, N'') AS Opmerking, ISNULL(bron, N'') AS Bron,
       ISNULL(door, N'') AS Door, gemaakt AS Gemaakt
FROM TALTENIX.erp_aankoop_betaling WHERE aankoop_id = @id ORDER BY datum, id", New With {.id = id}
)).ToList
                End If

                Dim verschil = Rond(overzicht.Betaald - betalingen.Sum(Function(x) x.Bedrag))
                If Math.Abs(verschil) >= 0.005 Then
                    ' Id 0 and source TALTENIX mark this as a line not stored in the detail table.
                    ' Its date is the header payment date, which may be empty.
                    betalingen.Insert(0, New AankoopBetaling With {.Id = 0, .Datum = overzicht.Betaaldatum, .Bedrag = verschil, .Opmerking = "Betaald in TALTENIX (zonder detail)", .Bron = "TALTENIX"})
                End If
                overzicht.Betalingen = betalingen
                Return overzicht
            End If
        End Using
    End Function

    Private Shared Sub Log(ex As Exception)
        Trace.TraceError(ex.ToString())
    End Sub

    Public Async Function FactuurBetaaldAsync(ids As IEnumerable(Of Integer), datum As Date) As Task(Of (Integer, String)) Implements IAankoopfacturen.FactuurBetaaldAsync
        Dim aantal As Integer = 0
        Dim probleem = Await InTransactieAsync(
            Async Function(verbinding, transactie)
                Dim controle As Func(Of Exception, String) =
                    Function(ex)
                        If TypeOf ex Is SqlException Then
                            Dim s As SqlException = DirectCast(ex, SqlException)
                            ' SQL Server error 2627 is a unique or primary key violation.
                            If s.Number = 2627 Then Return $"Netnummer of interne boeking dubbel"
                        End If
                        Return ex.Message
                    End Function

                ' Dapper expands @ids into an IN list. Invoices with order_price 0 keep their
                ' existing paid and transcript amounts. Rows with an empty added value are left
                ' untouched.
                Dim sql = $"UPDATE TALTENIX.{Tabel.AankoopMetDetail} SET fl_paid = 1, order_price_paid = CASE WHEN order_price = 0 THEN order_price_paid ELSE  order_price END,
order_price_saldo = 0, date_transcript = @datum, transcript_amount = CASE WHEN order_price = 0 THEN transcript_amount ELSE order_price END
WHERE id IN @ids AND added <> ''"
                Try
                    ' The date is written as yyyyMMdd text, the same form the read query compares
                    ' against '19000101'.
                    aantal = Await verbinding.ExecuteAsync(sql, New With {.ids = ids, .datum = datum.ToString("yyyyMMdd")}, transactie)
                Catch ex As Exception
                    Log(ex)
                    Return controle(ex)
                End Try
                Return ""
            End Function
            )
        ' The row count is reported only when the transaction returned no problem text; otherwise
        ' it is 0.
        Return (If(probleem = "", aantal, 0), probleem)

    End Function

End Class
End Namespace
