' Transfers the open lines of one delivery note into an invoice or credit note inside the caller's
' transaction, and returns the target number, the (customer, kind) key and an error text that is
' empty on success. The target is, in order of preference, an explicitly requested open document,
' an existing target in the doelen map for the same key, or a new header. After the header line
' and the copied lines are written, the note's lines are marked as transferred. Payments are
' copied on the first transfer only, then paid total, optional rounding and totals are refreshed
' in that order.
Imports Dapper
Imports Microsoft.Data.SqlClient

Imports PrivoNix.Documenten
Imports PrivoNix.Gedeeld
Imports PrivoNix.Lijsten

Namespace Documenten
Partial Public Class SqlFacturen
    Implements IFacturen, IWeergavebron

    Private Async Function BonDoorboekenAsync(conn As SqlConnection, tx As SqlTransaction, bon As String, bedrijfGekozen As Integer,
      meerdere As Boolean, doelen As Dictionary(Of (Integer, Integer), String), keuze As List(Of Integer), naarFactuur As String) As Task(Of (String, (Integer, Integer), String))

        ' UPDLOCK keeps the delivery row locked until the transaction ends, so two concurrent
        ' transfers of the same note run one after the other instead of both seeing the same open
        ' lines.
        Dim info = Await Dapper.SqlMapper.QuerySingleOrDefaultAsync(Of (Integer, Boolean, Boolean, Date, String, String))(
            conn, "SELECT ISNULL(relation_id, 0), CAST(ISNULL(fl_returnmentDoc, 0) AS bit), CAST(ISNULL(fl_cancelled, 0) AS bit), CAST([date] AS date),
                        ISNULL(ref_cust, N''), ISNULL(ref, N'')
                 FROM TALTENIX.delivery WITH (UPDLOCK) WHERE id = @bon", New With {.bon = bon}, tx)
        ' QuerySingleOrDefaultAsync yields the default tuple when no row matches, so a
        ' Date.MinValue date is what marks a missing note.
        If info.Item4 = Date.MinValue Then Return ("", (0, 0), "bestaat niet")
        If info.Item3 Then Return ("", (0, 0), "geannuleerd")
        If info.Item1 = 0 Then Return ("", (0, 0), "geen klant")

        ' A Nothing keuze means every line, and an empty list deliberately matches nothing. For
        ' example, {3, 5} adds " AND seq_nr IN (3,5)". The integers are joined straight into the
        ' SQL, and the same filter is reused for the insert and the update below.
        Dim lijnFilter = If(keuze Is Nothing, "", If(keuze.Count = 0, " AND 1 = 0", " AND seq_nr IN (" & String.Join(",", keuze) & ")"))
        Dim openLijnen As Integer = Await Dapper.SqlMapper.ExecuteScalarAsync(Of Integer)(conn,
            $"SELECT COUNT(*) FROM TALTENIX.delivery_line WHERE invoice_id = @bon AND ISNULL(transfer_type, 0) <> 3{lijnFilter}", New With {.bon = bon}, tx)
        If openLijnen = 0 Then Return ("", (0, 0), If(keuze Is Nothing, "al gefactureerd (of geen lijnen)", "de gekozen lijnen zijn al gefactureerd"))

        ' Counts only lines already transferred (type 3) before this run; later it decides whether
        ' the note's payments still need copying.
        Dim eerderGefactureerd As Integer = Await Dapper.SqlMapper.ExecuteScalarAsync(Of Integer)(conn,
            "SELECT COUNT(*) FROM TALTENIX.delivery_line WHERE invoice_id = @bon AND ISNULL(transfer_type, 0) = 3", New With {.bon = bon}, tx)

        ' A return document becomes kind 2 and anything else kind 1; (customer, kind) is the key
        ' looked up in doelen.
        Dim soort As Integer = If(info.Item2, 2, 1)
        Dim klantSoort As (Integer, Integer) = (info.Item1, soort)
        Dim gebruiker As String = _db.Gebruiker

        ' TOP (1) with QuerySingleAsync needs at least one system row, otherwise the call throws.
        Dim instellingen = Await Dapper.SqlMapper.QuerySingleAsync(Of (Boolean, Boolean, Boolean, Boolean, Boolean, Boolean, Date?))(
            conn, "SELECT TOP (1) CAST(ISNULL(fl_delivery_copyourref, 0) AS bit), CAST(ISNULL(fl_delivery_transferinvoiceid, 0) AS bit),
                        CAST(ISNULL(fl_invoice_customerrefrequired, 0) AS bit), CAST(ISNULL(fl_delivery_copystate, 0) AS bit),
                        CAST(ISNULL(fl_invoice_descrmax, 0) AS bit), CAST(ISNULL(fl_invoice_roundTo2Decimals, 0) AS bit), dt_invoice_roundTo2Decimals
                 FROM TALTENIX.[system]", Nothing, tx)
        Dim aantalBedrijven As Integer = Await Dapper.SqlMapper.ExecuteScalarAsync(Of Integer)(conn, $"SELECT COUNT(*) FROM {_db.Sys}code WHERE code = 61", Nothing, tx)
        ' With zero or one company code there is no company split (0); otherwise the caller's
        ' choice is used, falling back to 1.
        Dim bedrijf As Integer = If(aantalBedrijven <= 1, 0, If(bedrijfGekozen <> 0, bedrijfGekozen, 1))

        Dim doel As String = Nothing
        Dim doelOntbreekt As Boolean = Not doelen.TryGetValue(klantSoort, doel)

        ' An explicit target overrides the map entry, but only after OpenDoelFoutAsync returns no
        ' error for this note's customer and project; any error text ends the transfer before
        ' anything is written.
        If naarFactuur <> "" Then
            Dim klantProject = Await KlantEnProjectAsync(conn, tx, "delivery", bon)
            Dim fout = Await OpenDoelFoutAsync(conn, tx, If(soort = FactuurSoort.Creditnota, OpCreditnota, OpFactuur), naarFactuur, klantProject.Item1, klantProject.Item2)
            If fout <> "" Then Return ("", (0, 0), fout)
            doel = naarFactuur : doelOntbreekt = False
        End If

        If doelOntbreekt Then
            Dim nummer As String = Await VolgendNummerAsync(conn, tx, soort, bedrijf)
            doel = nummer

            ' The header text is either the note's own reference or a generated "Leveringsbon"
            ' label; the second setting then appends the note id with a slash, or uses the id
            ' alone when the text is empty.
            Dim kopregel As String = If(instellingen.Item1, info.Item6, $"Leveringsbon {bon} ({info.Item4:d/MM/yyyy})")
            If instellingen.Item2 Then kopregel = If(kopregel <> "", kopregel & "/" & bon, bon)

            Await MaakKopAsync(conn, tx, "delivery", bon, doel, soort, bedrijf, info.Item1, kopregel, instellingen.Item3, instellingen.Item4, meerdere, gebruiker)
        End If

        ' The separator line takes the next free sequence number, and the copied lines follow at
        ' regelNummer + 1, + 2, … via ROW_NUMBER, so existing lines of a reused invoice keep their
        ' numbers.
        Dim regelNummer As Integer = Await Nummering.MaxPlusEenAsync(conn, tx, "TALTENIX.invoice_line", "seq_nr", 1, "invoice_id = @nummer AND type = @soort", New With {.nummer = doel, .soort = soort})
        Dim kopregelBon As String = $"Leveringsbon {bon} : {info.Item4:d/MM/yyyy} - {info.Item5}"
        Dim btw = Await Dapper.SqlMapper.QuerySingleAsync(Of (Integer, Integer))(conn,
            "SELECT ISNULL(vat_type, 0), ISNULL(vat_code, 0) FROM TALTENIX.invoice WHERE id = @nummer AND type = @soort", New With {.nummer = doel, .soort = soort}, tx)
        Await Dapper.SqlMapper.ExecuteAsync(conn,
            "
INSERT INTO TALTENIX.invoice_line (invoice_id, type, seq_nr, art_id, art_type, descr, vat_type, vat_code, ts_crea, user_crea, ts_modif, user_modif)
VALUES (@nummer, @soort, @start, 0, 0, @kopregel, @VatType, @VatCode, GETDATE(), @gebruiker, GETDATE(), @gebruiker)",
            New With {.nummer = doel, .soort = soort, .start = regelNummer, .kopregel = kopregelBon, .VatType = btw.Item1, .VatCode = btw.Item2, .gebruiker = gebruiker}, tx)

        ' Columns both tables share, apart from those listed, are copied unchanged; the listed
        ' ones are left out because the insert below fills them explicitly.
        Dim kolommen As List(Of String) = Await GedeeldeKolommenAsync(conn, tx, "invoice_line", "delivery_line",
            New String() {"invoice_id", "type", "seq_nr", "quantity", "descr", "unit_price", "account", "transfer_type", "transfer_id", "ts_crea", "user_crea", "ts_modif", "user_modif"})
        Dim lijstVeld As String = String.Join(", ", kolommen.Select(Function(k) "[" & k & "]"))
        Dim lijstLijnVeld As String = String.Join(", ", kolommen.Select(Function(k) "l.[" & k & "]"))
        ' The insert must run before the update in this batch, because both select lines by
        ' transfer_type <> 3. Invoiced quantity is what remains, for example 10 − 2 backorder − 3
        ' delivered = 5, after which quantity_delivered becomes 8. With meerdere, a 10% customer
        ' discount turns a price of 50 into 45. An empty or "0" account falls back to the
        ' article's sales account, and the filter is qualified with l. for the join. fl_transfered
        ' becomes 1 only when no open line remains.
        Await Dapper.SqlMapper.ExecuteAsync(conn, $"
INSERT INTO TALTENIX.invoice_line (invoice_id, type, seq_nr, quantity, descr, unit_price, account, transfer_type, transfer_id, ts_crea, user_crea, ts_modif, user_modif, {lijstVeld})
SELECT @nummer, @soort, @start + ROW_NUMBER() OVER (ORDER BY l.seq_nr),
       ISNULL(l.quantity, 0) - ISNULL(l.backorder, 0) - ISNULL(l.quantity_delivered, 0),
       CASE WHEN @langeOmschr = 1 THEN l.descr ELSE LEFT(l.descr, 255) END,
       CASE WHEN @meerdere = 1 AND ISNULL(d.customer_discount, 0) <> 0 THEN l.unit_price * (1 - d.customer_discount / 100) ELSE l.unit_price END,
       CASE WHEN ISNULL(l.account, N'') IN (N'', N'0') AND ISNULL(l.art_id, 0) <> 0 THEN ISNULL(m.account_sales, l.account) ELSE l.account END,
       0, N'', GETDATE(), @gebruiker, GETDATE(), @gebruiker, {lijstLijnVeld}
FROM TALTENIX.delivery_line AS l
INNER JOIN TALTENIX.delivery AS d ON d.id = l.invoice_id
LEFT JOIN TALTENIX.material AS m ON m.id = l.art_id AND ISNULL(l.art_type, 1) = 1
WHERE l.invoice_id = @bon AND ISNULL(l.transfer_type, 0) <> 3{lijnFilter.Replace("seq_nr", "l.seq_nr")};

UPDATE TALTENIX.delivery_line SET transfer_type = 3, transfer_id = @nummer, quantity_delivered = ISNULL(quantity, 0) - ISNULL(backorder, 0),
    ts_modif = GETDATE(), user_modif = @gebruiker
WHERE invoice_id = @bon AND ISNULL(transfer_type, 0) <> 3{lijnFilter};
UPDATE TALTENIX.delivery SET fl_transfered = CASE WHEN EXISTS (SELECT 1 FROM TALTENIX.delivery_line WHERE invoice_id = @bon AND ISNULL(transfer_type, 0) <> 3) THEN 0 ELSE 1 END,
    ts_modif = GETDATE(), user_modif = @gebruiker WHERE id = @bon;",
            New With {.nummer = doel, .soort = soort, .start = regelNummer, .bon = bon, .langeOmschr = instellingen.Item5, .meerdere = meerdere, .gebruiker = gebruiker}, tx)

        ' Payments recorded on the note (document 1) are copied only when none of its lines were
        ' invoiced earlier, which prevents double copies on partial transfers. They are numbered
        ' after the invoice's highest existing payment.
        If eerderGefactureerd = 0 Then
            Await Dapper.SqlMapper.ExecuteAsync(conn, "
INSERT INTO TALTENIX.invoice_payment (invoice_id, type, document, seq_nr, amount, [date], remark, paymenttype, ts_crea, user_crea, ts_modif, user_modif)
SELECT @nummer, @soort, 0, ISNULL((SELECT MAX(seq_nr) FROM TALTENIX.invoice_payment WHERE invoice_id = @nummer AND type = @soort AND document = 0), 0)
       + ROW_NUMBER() OVER (ORDER BY p.seq_nr), p.amount, p.[date], p.remark, p.paymenttype, GETDATE(), @gebruiker, GETDATE(), @gebruiker
FROM TALTENIX.invoice_payment AS p WHERE p.invoice_id = @bon AND p.document = 1",
            New With {.nummer = doel, .soort = soort, .bon = bon, .gebruiker = gebruiker}, tx)
        End If

        ' The paid total is recomputed from every invoice payment, so payments from earlier notes
        ' on a reused invoice are kept in it.
        Await Dapper.SqlMapper.ExecuteAsync(conn, "
UPDATE TALTENIX.invoice SET total_paid = ISNULL((SELECT SUM(amount) FROM TALTENIX.invoice_payment WHERE invoice_id = @nummer AND type = @soort AND document = 0), 0)
WHERE id = @nummer AND type = @soort",
            New With {.nummer = doel, .soort = soort}, tx)

        Dim tsCrea As Date = Await Dapper.SqlMapper.ExecuteScalarAsync(Of Date)(conn, "SELECT ts_crea FROM TALTENIX.invoice WHERE id = @nummer AND type = @soort",
                                                                                    New With {.nummer = doel, .soort = soort}, tx)
        ' Rounding applies when the setting is on and either there is no cutoff date or the
        ' invoice was created on or after it. It rounds every line of the invoice, not only the
        ' new ones.
        Dim afronden As Boolean = instellingen.Item6 AndAlso If(instellingen.Item7 Is Nothing, True, tsCrea.Date >= instellingen.Item7.Value.Date)
        If afronden Then
            Await Dapper.SqlMapper.ExecuteAsync(conn, "UPDATE TALTENIX.invoice_line SET unit_price = ROUND(unit_price, 2), st_sales_price = ROUND(st_sales_price, 2) WHERE invoice_id = @nummer AND type = @soort",
            New With {.nummer = doel, .soort = soort}, tx)
        End If

        ' Totals are computed after rounding so that the stored excl/incl amounts match the
        ' rounded line prices.
        Dim totalen As (Double, Double) = Await TotalenAsync(conn, tx, doel, soort, afronden)
        Await Dapper.SqlMapper.ExecuteAsync(conn, "UPDATE TALTENIX.invoice SET total_price_vat_excl = @Excl, total_price = @Incl WHERE id = @nummer AND type = @soort",
        New With {.Excl = totalen.Item1, .Incl = totalen.Item2, .nummer = doel, .soort = soort}, tx)

        ' The returned key has the same shape as the doelen keys, so the caller can associate the
        ' target with this customer and kind.
        Return (doel, klantSoort, "")
    End Function

End Class
End Namespace
