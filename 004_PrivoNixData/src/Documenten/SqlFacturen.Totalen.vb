' Recomputes invoice totals from the invoice lines and VAT, compares them with the totals stored
' on the invoice, and records that invoice lines were carried over to an order or delivery note.
' TotalenAsync does the arithmetic on a caller's connection and transaction, and ProefTotalenAsync
' wraps it in a transaction that it always rolls back. FactuurDoorgeboektAsync does its updates in
' one transaction and commits them together.
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports DOC = PrivoNix.Documenten
Imports WBR = PrivoNix.Lijsten

Namespace Documenten

Partial Public Class SqlFacturen
    Implements DOC.IFacturen, WBR.IWeergavebron

    ''' <summary>
    ''' Verzamelt het deeltotaal (excl. BTW) en totaalbedrag (incl. BTW) van een factuur.
    ''' </summary>
    ''' <param name="conn">Lopende verbinding</param>
    ''' <param name="tx">Lopende (database) transactie</param>
    ''' <param name="nummer">Nummer van de factuur</param>
    ''' <param name="soort">Soort document</param>
    ''' <param name="rond">Of afzonderlijke factuurregels eerst op twee decimalen afgerond moeten worden</param>
    Friend Shared Async Function TotalenAsync(conn As Microsoft.Data.SqlClient.SqlConnection, tx As SqlTransaction, nummer As String, soort As Integer, rond As Boolean) As Task(Of (deeltotaal As Double, totaal As Double))
        ' QuerySingleAsync throws unless exactly one invoice matches. A country of 0 or NULL is
        ' read as 1, and a missing customer discount is read as 0.
        Dim fact = Await conn.QuerySingleAsync(Of (datum As Date, land As Integer, kortingklant As Double))(
        "SELECT CAST([date] AS date), ISNULL(NULLIF(country, 0), 1), ISNULL(customer_discount, 0)
                 FROM TALTENIX.invoice WHERE id = @nummer AND type = @soort", New With {nummer, soort}, tx)

        ' Selecteer deeltotaal (excl. BTW), vermenigvuldig dit met uitsluitend de klantkorting om tot het bedrag te komen waar BTW over
        ' moet worden berekend, en selecteer ingehouden bedragen ten laste van de klant.
        Dim totalen = Await conn.QuerySingleAsync(Of (deeltotaal As Double, inhoudingen As Double))(
        (If(rond, "SELECT ISNULL(SUM(ROUND(CAST(quantity AS DECIMAL(18,4)) * CAST(unit_price AS DECIMAL(18,4)), 2)), 0), " _
             , "SELECT ISNULL(SUM(quantity * unit_price), 0), ")) +
        "ISNULL(SUM(quantity * (ISNULL(auvibel, 0) + ISNULL(recupel_excl, 0) + ISNULL(bebat, 0))), 0)
                 FROM TALTENIX.invoice_line WHERE invoice_id = @nummer AND type = @soort", New With {nummer, soort}, tx)

        ' The discount is a percentage applied to the line sum. For example, a line sum of 200
        ' with a 10 discount gives 200 × 0.9 = 180.
        Dim deeltotaal As Double = Math.Round(totalen.deeltotaal * (1 - fact.kortingklant / 100), 2, MidpointRounding.AwayFromZero)

        ' Withheld amounts get no customer discount. They are added to the subtotal only after the
        ' discount has been applied.
        Dim inhoudingen As Double = Math.Round(totalen.inhoudingen, 2, MidpointRounding.AwayFromZero)

        ' VAT comes from BtwPerTarief using the invoice date and country. It is not derived from
        ' the discounted subtotal computed here.
        Dim btw = Await BtwPerTarief.BtwAsync(conn, tx, nummer, 0, fact.datum, fact.land, soort, rond)
        ' Both returned values include the withheld amounts, and the total also adds the VAT.
        Return (deeltotaal:=deeltotaal + inhoudingen, totaal:=deeltotaal + inhoudingen + btw)
    End Function

    Public Async Function ProefTotalenAsync(nummer As String, soort As Integer) As Task(Of (deeltotaal As Double, totaal As Double, bewaardDeeltotaal As Double, bewaardTotaal As Double, ogm As String, bewaardeOgm As String))
        Using conn = Await _db.OpenAsync()
            Using tx = conn.BeginTransaction()
                ' These are the stored totals and OGM, kept so they can be returned next to the
                ' recomputed values.
                Dim fact = Await conn.QuerySingleAsync(Of (deeltotaal As Double, totaal As Double, ogm As String, bedrijf As Integer, datum As Date, ts_crea As Date?)) _
                ("SELECT ISNULL(total_price_vat_excl, 0), ISNULL(total_price, 0), ISNULL(OGM, N''), ISNULL(invoice_company, 0), CAST([date] AS date), ts_crea
                         FROM TALTENIX.invoice WHERE id = @nummer AND type = @soort", New With {nummer, soort}, tx)

                ' If the system table has no rows, the default tuple leaves ok as Nothing, so no
                ' rounding is done.
                Dim rond As (ok As Boolean?, ts_ok As Date?) = Await conn.QuerySingleOrDefaultAsync(Of (ok As Boolean?, ts_ok As Date?)) _
                ("SELECT TOP (1) CAST(fl_invoice_roundTo2Decimals AS bit), dt_invoice_roundTo2Decimals FROM TALTENIX.[system]", , tx)

                ' Geen afgerond totaal berekenen voor een bestaande factuur die van voor de afrondingsinstelling dateert
                Dim afronden As Boolean =
                      rond.ok.GetValueOrDefault AndAlso fact.ts_crea.HasValue _
                  AndAlso (rond.ts_ok Is Nothing OrElse _
                           fact.ts_crea.Value.Date >= rond.ts_ok.Value.Date)

                ' Rounding applies only when the setting is on and the invoice has a creation
                ' timestamp. The invoice must also be created on or after the setting's date,
                ' unless that date is empty.
                Dim totalen = Await SqlFacturen.TotalenAsync(conn, tx, nummer, soort, afronden)

                ' The rollback keeps nothing done inside this transaction. That makes this call a
                ' trial calculation only.
                tx.Rollback()
                ' The OGM is rebuilt from the company, invoice number and date, and returned
                ' beside the stored one for comparison.
                Return (totalen.deeltotaal, totalen.totaal, fact.deeltotaal, fact.totaal, PrivoNix.Documenten.FactuurRegels.Ogm(fact.bedrijf, nummer, fact.datum), fact.ogm)
            End Using
        End Using
    End Function

    Public Async Function FactuurDoorgeboektAsync(nummer As String, soort As DOC.FactuurSoort, volgnummers As IEnumerable(Of Integer), naar As Integer, document As String) As Task Implements DOC.IFacturen.FactuurDoorgeboektAsync
        Dim nrs As List(Of Integer) = volgnummers.ToList
        ' Any target other than Order is treated as a delivery note. Only these two fixed table
        ' names reach the SQL below.
        Dim bron As String = If(naar = DOC.Doorboekspoor.Order, "order_customer", "delivery")

        Using conn = Await _db.OpenAsync
            Using tx = conn.BeginTransaction
                ' With no sequence numbers, no lines are marked. Lines that already have a
                ' transfer type are left unchanged.
                If nrs.Count > 0 Then
                    Await conn.ExecuteAsync(
                    "
UPDATE TALTENIX.invoice_line SET transfer_type = @naar, transfer_id = @document
WHERE invoice_id = @nummer AND type = @soort AND seq_nr IN @seqs AND ISNULL(transfer_type, 0) = 0",
                    New With {naar, document, nummer, .soort = CInt(soort), .seqs = nrs},
                    tx)
                End If

                ' This fills in the target document's project and dossier fields from the invoice,
                ' trimmed, only where they are empty. Values already present on the target are
                ' kept.
                Await conn.ExecuteAsync(
                $"
UPDATE d SET project_id = COALESCE(NULLIF(d.project_id, N''), NULLIF(LTRIM(RTRIM(ISNULL(f.project_id, N''))), N'')),
             project_name = COALESCE(NULLIF(d.project_name, N''), NULLIF(f.project_name, N'')),
             dossier_id = COALESCE(NULLIF(d.dossier_id, N''), NULLIF(LTRIM(RTRIM(ISNULL(f.dossier_id, N''))), N''))
FROM TALTENIX.{bron} AS d JOIN TALTENIX.invoice AS f ON f.id = @nummer AND f.type = @soort WHERE d.id = @document",
                New With {nummer, .soort = CInt(soort), document},
                tx)
                ' A delivery note made from an invoice is invoiced already: its lines are carried over to that invoice.
                If naar <> DOC.Doorboekspoor.Order Then Await conn.ExecuteAsync("UPDATE TALTENIX.delivery_line SET transfer_type = 3, transfer_id = @nummer WHERE invoice_id = @document; UPDATE TALTENIX.delivery SET fl_transfered = 1 WHERE id = @document", New With {nummer, document}, tx)

                ' If anything fails before this commit, disposing the transaction discards every
                ' update above.
                tx.Commit()
            End Using
        End Using
    End Function

End Class

End Namespace
