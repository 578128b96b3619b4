' Checks the VAT settings on an invoice header against those on its lines, and releases follow-up
' costs, hours and kilometres whose invoice line no longer exists. The check reads the header, the
' lines, the VAT type descriptions and the VAT codes over one connection. It then passes them to
' BtwNazichtRegels, which builds the header description and the deviations. The release helper
' uses the caller's open connection and transaction, so its updates commit or roll back together
' with the caller's work.
Imports PrivoNix.Documenten
Imports PrivoNix.Lijsten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Documenten

Partial Public Class SqlFacturen
    Implements IFacturen, IWeergavebron


    ''' <summary>
    ''' Koppeling van kosten, uren en km aan de factuur wissen voor lijnen die niet meer op de factuur staan.
    ''' </summary>
    Private Shared Async Function RegieVrijgevenAsync(conn As SqlConnection, tx As SqlTransaction, nummer As String) As Task
        Const sql As String = "
UPDATE c SET transfer_invoice_id = N'', transfer_invoice_seq_nr = 0 FROM TALTENIX.followup_cost AS c
WHERE c.transfer_invoice_id = @nummer AND NOT EXISTS (SELECT 1 FROM TALTENIX.invoice_line AS il WHERE il.invoice_id = @nummer AND il.type = 1 AND il.seq_nr = c.transfer_invoice_seq_nr);
UPDATE l SET transfer_invoice_id = N'', transfer_invoice_seq_nr = 0 FROM TALTENIX.followup_labor_analytical AS l
WHERE l.transfer_invoice_id = @nummer AND NOT EXISTS (SELECT 1 FROM TALTENIX.invoice_line AS il WHERE il.invoice_id = @nummer AND il.type = 1 AND il.seq_nr = l.transfer_invoice_seq_nr);
UPDATE l SET transfer_km_invoice_id = N'', transfer_km_invoice_seq_nr = 0 FROM TALTENIX.followup_labor_analytical AS l
WHERE l.transfer_km_invoice_id = @nummer AND NOT EXISTS (SELECT 1 FROM TALTENIX.invoice_line AS il WHERE il.invoice_id = @nummer AND il.type = 1 AND il.seq_nr = l.transfer_km_invoice_seq_nr);"
        Await conn.ExecuteAsync(sql, New With {.nummer = nummer}, tx)
    End Function


    Public Async Function BtwControleAsync(nummer As String, soort As FactuurSoort) As Task(Of BtwControle) Implements IFacturen.BtwControleAsync
        ' The enum is passed as its integer value, because the type column of both invoice and
        ' invoice_line is filtered on that value.
        Dim s As Integer = soort
        Using conn = Await _db.OpenAsync()
            ' NetGemaakt is true only if the current user created the invoice in the last ten
            ' minutes by database server time. Peppol is true when the sent flag is set or any
            ' Peppol status text is present.
            Dim kop = Await conn.QuerySingleOrDefaultAsync(Of BtwKopRij)("
SELECT ISNULL(vat_type, 0) AS KopType, ISNULL(vat_code, 0) AS KopCode, ISNULL(name, N'') AS Klant,
       CAST(CASE WHEN ISNULL(fl_invoice_address, 0) <> 0 THEN 1 ELSE 0 END AS bit) AS MetFactuuradres,
       CAST(CASE WHEN ts_crea >= DATEADD(MINUTE, -10, GETDATE()) AND user_crea = @gebruiker THEN 1 ELSE 0 END AS bit) AS NetGemaakt,
       CAST(ISNULL(fl_booked_in_cubic, 0) AS bit) AS Geboekt,
       CAST(CASE WHEN ISNULL(fl_sent_to_peppol, 0) <> 0 OR ISNULL(peppol_status, N'') <> N'' THEN 1 ELSE 0 END AS bit) AS Peppol
FROM TALTENIX.invoice WHERE id = @nummer AND type = @s", New With {.nummer = nummer, .s = s, .gebruiker = _db.Gebruiker})
            ' If no header matches this number and kind, the result is Nothing instead of an empty
            ' check.
            If kop Is Nothing Then Return Nothing

            ' MetBedrag needs a non-zero quantity plus either a unit price or a non-zero levy
            ' total. For example, quantity 2 with unit price 0 and recupel 0.50 still counts as a
            ' line with an amount.
            Dim lijnen = Await conn.QueryAsync(Of BtwLijn)("
SELECT seq_nr AS Volgnr, LEFT(ISNULL(CAST(descr AS nvarchar(4000)), N''), 200) AS Omschrijving, ISNULL(vat_type, 0) AS BtwType, ISNULL(vat_code, 0) AS BtwCode,
       CAST(CASE WHEN ISNULL(quantity, 0) <> 0 AND (ISNULL(unit_price, 0) <> 0 OR ISNULL(recupel_excl, 0) + ISNULL(auvibel, 0) + ISNULL(bebat, 0) <> 0) THEN 1 ELSE 0 END AS bit) AS MetBedrag
FROM TALTENIX.invoice_line WHERE invoice_id = @nummer AND type = @s ORDER BY seq_nr", New With {.nummer = nummer, .s = s})
            Dim lijst = lijnen.ToList()
            ' ToDictionary throws if vat_type contains a duplicate id.
            Dim types = (Await conn.QueryAsync(Of (Integer, String))($"SELECT id, LTRIM(RTRIM(ISNULL(descr_l1, N''))) FROM {_db.Sys}vat_type")).ToDictionary(Function(x) x.Item1, Function(x) x.Item2)
            Dim tarieven = Await conn.QueryAsync(Of BtwTarief)($"SELECT id AS Code, ISNULL(country, 0) AS Land, ISNULL(percentage, 0) AS Percentage FROM {_db.Sys}vat_code")
            Dim huidige = tarieven.ToList()

            Dim controle As New BtwControle With {.Nummer = nummer, .Klant = kop.Klant, .KopType = kop.KopType, .KopCode = kop.KopCode,
                                                  .Kop = BtwNazichtRegels.BtwOmschrijving(kop.KopType, kop.KopCode, types, huidige),
                                                  .MetFactuuradres = kop.MetFactuuradres, .NetGemaakt = kop.NetGemaakt}

            ' Geboekte facturen, facturen verzonden via Peppol en facturen zonder BTW-gegevens op de kop worden niet verder nagekeken.
            If kop.Geboekt OrElse kop.Peppol OrElse kop.KopType = 0 OrElse kop.KopCode = 0 Then Return controle

            ' Afwijkingen is filled only for invoices that pass the skip conditions above. It is
            ' not set here for any other invoice.
            controle.Afwijkingen = BtwNazichtRegels.Afwijkingen(kop.KopType, kop.KopCode, lijst, types, huidige)
            Return controle
        End Using
    End Function


End Class

End Namespace
