' Converts a sales estimate into an invoice or a delivery note inside a caller-supplied
' transaction. It checks the estimate, reads system settings and builds the reference text. It
' then creates the target header and number, copies the unconverted estimate lines into the target
' line table and marks them as converted. Last, it optionally rounds prices and recalculates
' totals. Every statement runs on the same connection and transaction, so the caller decides
' whether the whole conversion is committed or rolled back.
Imports PrivoNix.Documenten
Imports PrivoNix.Lijsten
Imports Dapper

Namespace Documenten

    Partial Public Class SqlFacturen
        Implements IFacturen, IWeergavebron

        ''' <summary>
        ''' Returns a DocumentResultaat with Fout set when a check fails, or with Nummer set to the
        ''' new document number. It never commits or rolls back tx itself.
        ''' </summary>
        Private Async Function OmzettenInTransactieAsync(conn As Microsoft.Data.SqlClient.SqlConnection, tx As Microsoft.Data.SqlClient.SqlTransaction, offerte As String, naar As OfferteDoel, bedrijfGekozen As Integer) As Task(Of DocumentResultaat)
            ' Offerte ophalen, noteren van klant, datum
            ' Omzetting uitvoeren: eerste vrije lijn in dit document, eerste vrije lijnnummer hoger dan laatste gebruikt nummer
            Dim doc = Await conn.QuerySingleOrDefaultAsync(Of (Relatie As Integer, Datum As Date, Ref As String, Taal As Integer, Geblokkeerd As Boolean)) _
                ("SELECT ISNULL(s.relation_id, 0), CAST(s.[date] AS date), ISNULL(s.ref, N''), ISNULL(NULLIF(s.language, 0), 1), CAST(ISNULL(r.fl_blocked, 0) AS bit)
                 FROM TALTENIX.sales_estimate AS s WITH (UPDLOCK) LEFT JOIN TALTENIX.relation AS r ON r.id = s.relation_id WHERE s.id = @offerte",
                 New With {offerte}, tx)
            ' With no matching row, QuerySingleOrDefault yields a default tuple, so a
            ' Date.MinValue date means the estimate was not found. The UPDLOCK on the estimate row
            ' holds until the transaction ends, so two conversions of the same estimate run one
            ' after the other.
            If doc.Datum = Date.MinValue Then Return New DocumentResultaat With {.Fout = "de offerte bestaat niet"}
            If doc.Relatie = 0 Then Return New DocumentResultaat With {.Fout = "de offerte heeft geen klant"}
            If doc.Geblokkeerd Then Return New DocumentResultaat With {.Fout = "de klant is geblokkeerd"}
            ' Counts only unconverted lines with a non-zero quantity. The copy below also takes
            ' unconverted zero-quantity lines, but they alone do not allow a conversion.
            Dim overgebleven As Integer = Await conn.ExecuteScalarAsync(Of Integer)(
                "SELECT COUNT(*) FROM TALTENIX.sales_estimate_line WHERE invoice_id = @offerte AND ISNULL(transfer_type, 0) = 0 AND ISNULL(quantity, 0) <> 0",
                New With {offerte}, tx)
            If overgebleven = 0 Then Return New DocumentResultaat With {.Fout = "alle lijnen zijn al omgezet (of er zijn geen lijnen)"}

            ' Algemene toestellingen
            Dim gebruiker As String = _db.Gebruiker
            ' QuerySingleAsync throws if the system table has no row. The two date columns give
            ' the day from which two-decimal rounding applies.
            Dim instellingen = Await conn.QuerySingleAsync(Of (CustRefReq As Boolean, SoSameNumbers As Boolean, RoundTo2Decimals As Boolean, Invoice2Decimals As Date?, RoundTo2DecimalsDeliv As Boolean, Delivery2Decimals As Date?)) _
                ("SELECT TOP (1) CAST(ISNULL(fl_invoice_customerrefrequired, 0) AS bit), CAST(ISNULL(fl_salesestimate_transferinvoiceid, 0) AS bit),
                        CAST(ISNULL(fl_invoice_roundTo2Decimals, 0) AS bit), dt_invoice_roundTo2Decimals,
                        CAST(ISNULL(fl_delivery_roundTo2Decimals, 0) AS bit), dt_delivery_roundTo2Decimals
                 FROM TALTENIX.[system]", Nothing, tx)
            Dim talen = New String() {"Offerte", "Offre", "Offer", "Angebot"}
            ' Language is clamped to indexes 0 to 3. Language 2 gives "Offre", 7 gives "Angebot",
            ' and 0 was already turned into 1 by the query, giving "Offerte".
            Dim documenttitel = talen(Math.Max(0, Math.Min(3, doc.Taal - 1)))
            ' Without the same-numbers setting, the reference is the title, the estimate number
            ' and its date as d/MM/yyyy. With it, ref "ABC" and estimate "123" give "ABC/123", and
            ' an empty ref gives just "123".
            Dim referentie As String = If(Not instellingen.SoSameNumbers, $"{documenttitel} {offerte} ({doc.Datum:d/MM/yyyy})", If(doc.Ref <> "", doc.Ref & "/", "") & offerte)

            ' Numering en dependencies
            Dim isFactuur As Boolean = naar = OfferteDoel.Factuur
            Dim documentsoort As Integer = FactuurSoort.Factuur
            Dim bedrijf As Integer
            Dim nummer As String
            If isFactuur Then
                ' With at most one code-61 row the company is 0. Otherwise the chosen company is
                ' used, and 1 when none was chosen.
                Dim aantalBedrijven = Await conn.ExecuteScalarAsync(Of Integer)($"SELECT COUNT(*) FROM {_db.Sys}code WHERE code = 61", Nothing, tx)
                bedrijf = If(aantalBedrijven <= 1, 0, If(bedrijfGekozen <> 0, bedrijfGekozen, 1))
                nummer = Await VolgendNummerAsync(conn, tx, documentsoort, bedrijf)
                Await MaakKopAsync(conn, tx, "sales_estimate", offerte, nummer, documentsoort, bedrijf, doc.Relatie, referentie,
                                   instellingen.CustRefReq, False, False, gebruiker)
            Else
                ' The delivery note branch gets both its header and its number from
                ' MaakLeveringsbonKopAsync.
                nummer = Await MaakLeveringsbonKopAsync(conn, tx, offerte, doc.Relatie, referentie, gebruiker, "sales_estimate")
            End If

            ' Lijnen maken, uit offerte lijnen
            Dim tabel As String = If(isFactuur, "invoice_line", "delivery_line")
            ' Bron lijn: aan document gekoppelde lijnen
            Dim kolommen = Await GedeeldeKolommenAsync(conn, tx, tabel, "sales_estimate_line",
                "invoice_id", "type", "seq_nr", "catalog_price", "discount", "account", "transfer_type", "transfer_id", "delivery_date", "backorder", "stock", "quantity_delivered",
                "ts_crea", "user_crea", "ts_modif", "user_modif")
            ' Every column the INSERT sets explicitly is in the name list passed above. The shared
            ' columns found are appended after those explicit ones, both bracketed, and prefixed
            ' with l. for the SELECT.
            Dim kolomLijst As String = String.Join(", ", kolommen.Select(Function(k) $"[{k}]"))
            Dim selectieLijst As String = String.Join(", ", kolommen.Select(Function(k) $"l.[{k}]"))
            Dim volgendVrij = Await Nummering.MaxPlusEenAsync(conn, tx, $"TALTENIX.{tabel}", "seq_nr", 1, If(isFactuur, "invoice_id = @nummer AND type = @soort", "invoice_id = @nummer"), New With {nummer, .soort = documentsoort})
            ' ROW_NUMBER starts at 1, so subtracting one makes the first copied line take
            ' volgendVrij. If volgendVrij is 5, three lines get 5, 6 and 7 in estimate seq_nr
            ' order.
            Dim start = volgendVrij - 1
            ' Invoice lines are keyed by number and type, delivery lines by number only.
            Dim sleutelKolommen = If(isFactuur, "invoice_id, type", "invoice_id")
            Dim sleutelWaarden = If(isFactuur, "@nummer, @soort", "@nummer")
            Dim extraKolommen = If(isFactuur, "", ", delivery_date, backorder, stock, quantity_delivered")
            ' New delivery lines get tomorrow as delivery date and zero backorder, stock and
            ' delivered quantity.
            Dim extraWaarden = If(isFactuur, "", ", DATEADD(day, 1, CAST(GETDATE() AS date)), 0, 0, 0")
            ' The INSERT and the UPDATE use the same unconverted-line filter, so exactly the
            ' copied lines are marked with the target kind and number. An empty or '0' account on
            ' an article line takes the material's sales account, but only for art_type 1 or null.
            Await conn.ExecuteAsync($"
INSERT INTO TALTENIX.{tabel} ({sleutelKolommen}, seq_nr, account, transfer_type, transfer_id, ts_crea, user_crea, ts_modif, user_modif{extraKolommen}, {kolomLijst})
SELECT {sleutelWaarden}, @start + ROW_NUMBER() OVER (ORDER BY l.seq_nr),
       CASE WHEN ISNULL(l.account, N'') IN (N'', N'0') AND ISNULL(l.art_id, 0) <> 0 THEN ISNULL(m.account_sales, l.account) ELSE l.account END,
       0, N'', GETDATE(), @gebruiker, GETDATE(), @gebruiker{extraWaarden}, {selectieLijst}
FROM TALTENIX.sales_estimate_line AS l
LEFT JOIN TALTENIX.material AS m ON m.id = l.art_id AND ISNULL(l.art_type, 1) = 1
WHERE l.invoice_id = @offerte AND ISNULL(l.transfer_type, 0) = 0;

UPDATE TALTENIX.sales_estimate_line SET transfer_type = @naar, transfer_id = @nummer, ts_modif = GETDATE(), user_modif = @gebruiker
WHERE invoice_id = @offerte AND ISNULL(transfer_type, 0) = 0;",
                New With {nummer, .soort = documentsoort, start, offerte, .naar = CInt(naar), gebruiker}, tx)

            ' Totalen updaten
            If isFactuur Then
                ' Rounding needs the setting on and either no start date or today on or after it.
                Dim afronden = instellingen.RoundTo2Decimals AndAlso If(instellingen.Invoice2Decimals Is Nothing, True, Date.Today >= instellingen.Invoice2Decimals.Value.Date)
                ' Rounds every line of this invoice number and type, before the totals are
                ' computed.
                If afronden Then Await conn.ExecuteAsync("UPDATE TALTENIX.invoice_line SET unit_price = ROUND(unit_price, 2), st_sales_price = ROUND(st_sales_price, 2) WHERE invoice_id = @nummer AND type = @soort", New With {nummer, .soort = documentsoort}, tx)
                ' Item1 is the total excluding VAT and Item2 the total including it, both stored
                ' on the header next.
                Dim totaal = Await TotalenAsync(conn, tx, nummer, documentsoort, afronden)
                Await conn.ExecuteAsync("UPDATE TALTENIX.invoice SET total_price_vat_excl = @Excl, total_price = @Incl WHERE id = @nummer AND type = @soort", New With {.Excl = totaal.Item1, .Incl = totaal.Item2, nummer, .soort = documentsoort}, tx)
            Else
                Dim afronden = instellingen.RoundTo2DecimalsDeliv AndAlso If(instellingen.Delivery2Decimals Is Nothing, True, Date.Today >= instellingen.Delivery2Decimals.Value.Date)
                If afronden Then Await conn.ExecuteAsync("UPDATE TALTENIX.delivery_line SET unit_price = ROUND(unit_price, 2), st_sales_price = ROUND(st_sales_price, 2) WHERE invoice_id = @nummer", New With {nummer}, tx)
                ' Delivery note totals are handled by SqlLeveringsbonnen with the same rounding
                ' choice.
                Await SqlLeveringsbonnen.TotalenAsync(conn, tx, nummer, afronden)
            End If

            Return New DocumentResultaat With {.Nummer = nummer}
        End Function

    End Class

End Namespace
