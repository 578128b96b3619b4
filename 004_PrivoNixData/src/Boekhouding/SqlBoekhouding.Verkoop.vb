' Lists a company's sales invoices for a date range along with their latest posting-log entry, and
' posts selected invoices to bookkeeping. Posting goes through a connector obtained per company.
' Every result is logged under the same "type:id" key that the listing reads back. Only a
' successful non-trial posting sets the invoice's fl_booked_in_cubic flag, and
' NietDoorgeboektAsync clears that flag again.
Imports System.IO.Compression
Imports System.Text.Json
Imports System.Threading
Imports PrivoNix.Boekhouding
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports UglyToad.PdfPig
Imports UglyToad.PdfPig.Content

Namespace Boekhouding
    Partial Public Class SqlBoekhouding
        Implements IBoekhouding

        ''' <summary>
        ''' Returns active invoices of type 1 or 2, with a null type counted as 1, newest first. The
        ''' end date is inclusive because the query compares against the day after it: for van 1
        ''' March and tot 31 March, an invoice dated 31 March 23:59 still passes "date &lt; 1
        ''' April".
        ''' </summary>
        Public Async Function VerkoopAsync(bedrijf As Integer, van As Date, tot As Date, ookDoorgeboekt As Boolean,
                                           Optional annuleer As CancellationToken = Nothing) As Task(Of List(Of VerkoopRij)) Implements IBoekhouding.VerkoopAsync
            Using db = Await Me._db.OpenAsync()
                ' When the log table exists, this takes the newest log row by highest id for the
                ' key "type:id", such as "1:4711". Otherwise a stand-alone OUTER APPLY yields
                ' typed NULLs, so the lg columns in the SELECT still resolve.
                Dim laatsteLog = If(Await LogBestaatAsync(db), "
OUTER APPLY (SELECT TOP (1) l.status, l.melding, l.tijd FROM TALTENIX.erp_boekhouding_log AS l
             WHERE l.soort = N'Verkoop' AND l.sleutel = CONCAT(ISNULL(i.type, 1), N':', i.id) AND l.bedrijf = @bedrijf ORDER BY l.id DESC) AS lg",
                    "OUTER APPLY (SELECT CAST(NULL AS nvarchar(10)) AS status, CAST(NULL AS nvarchar(2000)) AS melding, CAST(NULL AS datetime) AS tijd) AS lg")
                ' Invoices without an invoice company (null or 0) are included only when this
                ' company is the standard one.
                Dim standaard = Await IsStandaardAsync(db, bedrijf)
                Dim lijst = Await db.QueryAsync(Of VerkoopRij)(New CommandDefinition(
$"
SELECT i.id AS Id, ISNULL(i.type, 1) AS Soort, CAST(i.[date] AS date) AS Datum,
       CASE WHEN i.date_expiration > '19000101' THEN CAST(i.date_expiration AS date) END AS Vervaldatum,
       ISNULL(i.relation_id, 0) AS RelatieId, LTRIM(RTRIM(ISNULL(NULLIF(i.name, N''), r.name))) AS Klant, ISNULL(r.ref, N'') AS Klantnummer,
       ISNULL(r.vat, N'') AS Btw, ISNULL(i.total_price, 0) AS Bedrag, ISNULL(i.total_price_vat_excl, 0) AS Excl, ISNULL(i.invoice_company, 0) AS Bedrijf,
       CAST(ISNULL(i.fl_booked_in_cubic, 0) AS bit) AS Doorgeboekt,
       CASE WHEN r.id IS NULL THEN N'Geen klant' WHEN LTRIM(ISNULL(i.name, N'')) = N'' THEN N'Geen naam op de factuur'
            WHEN ISNULL(i.vat_type, 0) = 0 THEN N'Geen btw-type' WHEN ISNULL(i.vat_code, 0) = 0 THEN N'Geen btw-code' ELSE N'' END AS Probleem,
       ISNULL(lg.status, N'') AS LaatsteStatus, ISNULL(lg.melding, N'') AS LaatsteMelding, lg.tijd AS LaatsteTijd
FROM TALTENIX.invoice AS i
LEFT JOIN TALTENIX.relation AS r ON r.id = i.relation_id
{laatsteLog}
WHERE ISNULL(i.fl_active, 0) <> 0 AND ISNULL(i.type, 1) IN (1, 2)
  AND i.[date] >= @van AND i.[date] < DATEADD(day, 1, @tot)
  AND (ISNULL(i.invoice_company, 0) = @bedrijf OR (ISNULL(i.invoice_company, 0) = 0 AND @standaard = 1))
  AND (@ook = 1 OR ISNULL(i.fl_booked_in_cubic, 0) = 0)
ORDER BY i.[date] DESC, i.id DESC",
                    New With {.bedrijf = bedrijf, .van = van.Date, .tot = tot.Date, .standaard = If(standaard, 1, 0), .ook = If(ookDoorgeboekt, 1, 0)},
                    cancellationToken:=annuleer))
                Return lijst.ToList()
            End Using
        End Function

        Public Async Function DoorboekenAsync(bedrijf As Integer, documenten As IList(Of Documentsleutel), voortgang As IProgress(Of String),
                                              Optional annuleer As CancellationToken = Nothing) As Task(Of List(Of BoekhoudResultaat)) Implements IBoekhouding.DoorboekenAsync
            ' Item1 performs the posting and Item2 supplies the Proef flag that is passed on to
            ' it; Item2 is also used for logging.
            Dim stekker = Await Me.StekkerAsync(bedrijf)
            Dim resultaten = Await stekker.Item1.VerkoopAsync(documenten, stekker.Item2.Proef, voortgang, annuleer)
            For Each resultaat In resultaten
                ' Failures and trial runs are logged too, so the listing's LaatsteStatus shows the
                ' outcome of every attempt.
                Await Me.LogAsync(stekker.Item2, "Verkoop", $"{resultaat.Soort}:{resultaat.Sleutel}", resultaat)
                ' A trial or failed result leaves the flag at 0, so the invoice keeps appearing
                ' when posted documents are excluded.
                If resultaat.Ok AndAlso Not resultaat.Proef Then
                    Using db = Await Me._db.OpenAsync()
                        Await db.ExecuteAsync("UPDATE TALTENIX.invoice SET fl_booked_in_cubic = 1 WHERE id = @id AND ISNULL(type, 1) = @soort",
                                              New With {.id = resultaat.Sleutel, .soort = resultaat.Soort})
                    End Using
                End If
            Next
            Return resultaten
        End Function

        Public Async Function NietDoorgeboektAsync(documenten As IList(Of Documentsleutel)) As Task Implements IBoekhouding.NietDoorgeboektAsync
            ' Markeert documenten (weer) als niet-doorgeboekt.
            Using db = Await Me._db.OpenAsync()
                ' Dapper runs the UPDATE once for each element of the list, so an empty list
                ' changes nothing.
                Await db.ExecuteAsync("UPDATE TALTENIX.invoice SET fl_booked_in_cubic = 0 WHERE id = @Id AND ISNULL(type, 1) = @Soort",
                                      documenten.Select(Function(d) New With {.id = d.Id, .soort = d.Soort}).ToList())
            End Using
        End Function

    End Class

End Namespace
