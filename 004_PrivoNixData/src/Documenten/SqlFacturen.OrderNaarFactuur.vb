' Turns the chosen, not yet transferred lines of a customer order into invoice lines, inside a
' connection and transaction that the caller passes in; this code never commits or rolls back. It
' locks and checks the order header, makes sure there is still something left to invoice, and
' reads the global invoice settings. Then it either starts a new invoice with a fresh number or
' adds to an existing open invoice. Next it copies the lines, marks them as transferred,
' optionally rounds prices and writes the totals back. Every failure returns a DocumentResultaat
' with Fout set before any row is written; success returns the invoice number in Nummer.
Imports PrivoNix.Documenten
Imports PrivoNix.Lijsten
Imports PrivoNix.Tabellen
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Documenten

Partial Public Class SqlFacturen
    Implements IFacturen, IWeergavebron

    ''' <summary>
    ''' keuzeSql is pasted straight into three WHERE clauses, so it must be empty or start with "
    ''' AND ". It should refer to the column as bare seq_nr, because the copy query rewrites that to
    ''' l.seq_nr. An empty naarFactuur means a new invoice is created.
    ''' </summary>
    Private Async Function OrderNaarFactuurInTransactieAsync(conn As SqlConnection, tx As SqlTransaction,
                                                             order As String, bedrijfGekozen As Integer,
                                                             keuzeSql As String, naarFactuur As String) As Task(Of DocumentResultaat)
        ' Kopgegevens van de order ophalen en vergrendelen.
        Dim kop = Await conn.QuerySingleOrDefaultAsync(Of (relatie As Integer, datum As Date, ref As String, werkVoorbereiding As Boolean, geblokkeerd As Boolean,
                                                            geannuleerd As Boolean)) _
                  ("SELECT ISNULL(o.relation_id, 0), CAST(o.[date] AS date), ISNULL(o.ref, N''), CAST(ISNULL(o.fl_jobpreparation, 0) AS bit), CAST(ISNULL(r.fl_blocked, 0) AS bit),
                        CAST(ISNULL(o.fl_cancelled, 0) AS bit)
                 FROM TALTENIX.order_customer AS o WITH (UPDLOCK) LEFT JOIN TALTENIX.relation AS r ON r.id = o.relation_id WHERE o.id = @order",
                   New With {order}, tx)
        ' When no order row matches, QuerySingleOrDefault returns the default tuple, so its date
        ' equals Nothing; that is how a missing order is detected.
        If kop.datum = Nothing Then Return New DocumentResultaat With {.Fout = "de orderbevestiging bestaat niet"}
        If kop.geannuleerd Then Return New DocumentResultaat With {.Fout = "de orderbevestiging is geannuleerd"}
        ' ISNULL maps a missing relation_id to 0. Because of the LEFT JOIN, an order whose
        ' relation row is absent counts as not blocked.
        If kop.relatie = 0 Then Return New DocumentResultaat With {.Fout = "de orderbevestiging heeft geen klant"}
        If kop.geblokkeerd Then Return New DocumentResultaat With {.Fout = "de klant is geblokkeerd"}
        ' Zijn er nog gekozen lijnen met een hoeveelheid die nog niet overgedragen zijn?
        Dim nogTeGaan = Await conn.ExecuteScalarAsync(Of Integer) _
                        ($"SELECT COUNT(*) FROM TALTENIX.order_line_customer WHERE invoice_id = @order AND ISNULL(transfer_type, 0) = 0 AND ISNULL(quantity, 0) <> 0{keuzeSql}",
                         New With {order}, tx)
        ' This count demands a non-zero quantity, but the copy and the transfer marking below do
        ' not. Once one such line exists, chosen zero-quantity lines are copied and marked as
        ' well.
        If nogTeGaan = 0 Then Return New DocumentResultaat With {.Fout = "er is niets meer te factureren: alle lijnen zijn al geleverd, besteld of gefactureerd"}
        Dim gebruiker As String = _db.Gebruiker
        ' Globale factuur-instellingen: komt de klant-ref op de factuur, hoe wordt de omschrijving opgebouwd en worden prijzen afgerond.
        Dim instelling = Await conn.QuerySingleAsync(Of (klantRef As Boolean, orderNummer As Boolean, afronden As Boolean,
                                                         afrondDatum As Date?)) _
                         ("SELECT TOP (1) CAST(ISNULL(fl_invoice_customerrefrequired, 0) AS bit), CAST(ISNULL(fl_ordercustomer_transferordercustomerid, 0) AS bit),
                        CAST(ISNULL(fl_invoice_roundTo2Decimals, 0) AS bit), dt_invoice_roundTo2Decimals
                 FROM TALTENIX.[system]",, tx)
        ' With the order-number setting on, ref "ABC" and order "123" give "ABC/123", and an empty
        ' ref gives just "123". With the setting off, the result is "Orderbevestiging 123
        ' (d/MM/yyyy)", or "Werkvoorbereiding …" for job preparation.
        Dim omschrijving As String = If(instelling.orderNummer, $"{If(kop.ref <> "", kop.ref & "/", "")}{order}",
                                                              $"{If(kop.werkVoorbereiding, "Werkvoorbereiding", "Orderbevestiging")} {order} ({kop.datum:d/MM/yyyy})")
        Dim soort As Integer = FactuurSoort.Factuur
        Dim aantalBedrijven As Integer = Await conn.ExecuteScalarAsync(Of Integer) _
                                 ($"SELECT COUNT(*) FROM {_db.Sys}code WHERE code = 61",
                                  Nothing, tx)
        ' One or no company code 61 rows force company 0. With, say, 3 companies, the chosen
        ' company is used, or 1 when none was chosen (0).
        Dim bedrijf As Integer = If(aantalBedrijven <= 1, 0, If(bedrijfGekozen <> 0, bedrijfGekozen, 1))
        Dim factuur As String
        ' When naarFactuur is given, the header is not created; the target must pass
        ' OpenDoelFoutAsync for this order's customer and project.
        If naarFactuur <> "" Then
            ' Overdracht naar een bestaand document: het bestaande factuur-nummer wordt behouden.
            Dim klantProject = Await KlantEnProjectAsync(conn, tx, "order_customer", order)
            Dim fout = Await OpenDoelFoutAsync(conn, tx, OpFactuur, naarFactuur, klantProject.Item1, klantProject.Item2)
            If fout <> "" Then Return New DocumentResultaat With {.Fout = fout}
            factuur = naarFactuur
            ' VAT type and code are read from the existing invoice header so that the reference
            ' line inserted next carries the same VAT.
            Dim btw = Await conn.QuerySingleAsync(Of (btwSoort As Integer, btwCode As Integer)) _
                      ("SELECT ISNULL(vat_type, 0), ISNULL(vat_code, 0) FROM TALTENIX.invoice WHERE id = @nummer AND type = @soort",
                       New With {.nummer = factuur, .soort = soort}, tx)
            ' Tekstlijn met de orderverwijzing achteraan het bestaande document
            Dim seqKop As Integer = Await Nummering.MaxPlusEenAsync(conn, tx, "TALTENIX.invoice_line", "seq_nr", 1,
                                                                    "invoice_id = @nummer AND type = @soort",
                                                                    New With {.nummer = factuur, .soort = soort})
            ' The reference text line takes the next seq_nr after the existing lines, so the
            ' copied order lines below come after it.
            Await conn.ExecuteAsync("
INSERT INTO TALTENIX.invoice_line (invoice_id, type, seq_nr, art_id, art_type, descr, vat_type, vat_code, ts_crea, user_crea, ts_modif, user_modif)
VALUES (@nummer, @soort, @seqKop, 0, 0, @tekst, @VatType, @VatCode, GETDATE(), @gebruiker, GETDATE(), @gebruiker)",
                 New With {.nummer = factuur, .soort = soort, .seqKop = seqKop,
                           .tekst = $"{If(kop.werkVoorbereiding, "Werkvoorbereiding", "Orderbevestiging")} {order} ({kop.datum:d/MM/yyyy})",
                           .VatType = btw.btwSoort, .VatCode = btw.btwCode, gebruiker}, tx)
        Else
            ' A new number is drawn per invoice type and company, then MaakKopAsync writes the
            ' header with the customer, the description and the customer-ref setting.
            factuur = Await VolgendNummerAsync(conn, tx, soort, bedrijf)
            Await MaakKopAsync(conn, tx, "order_customer", order, factuur, soort, bedrijf, kop.relatie, omschrijving,
                               instelling.klantRef, False, False, gebruiker)
        End If
        ' Enkel de gekozen lijnen doorgegeven naar factuur
        Dim gedeeldeKolommen = Await GedeeldeKolommenAsync(conn, tx, "invoice_line", "order_line_customer",
            New String() {"invoice_id", "type", "seq_nr", "account", "transfer_type", "transfer_id", "backorder", "stock", "quantity_delivered",
            "ts_crea", "user_crea", "ts_modif", "user_modif"})
        ' Only columns present in both tables are copied, minus the excluded ones; those are set
        ' explicitly in the INSERT or not copied. For example, art_id and quantity give "[art_id],
        ' [quantity]".
        Dim kolommen As String = String.Join(", ", gedeeldeKolommen.Select(Function(k) $"[{k}]"))
        ' Same column order as kolommen, prefixed with the source alias: "l.[art_id],
        ' l.[quantity]".
        Dim waarden As String = String.Join(", ", gedeeldeKolommen.Select(Function(k) $"l.[{k}]"))
        ' seqStart is the current highest seq_nr. ROW_NUMBER adds 1, 2, … in source order, so with
        ' lines up to 4 the copies become 5, 6, 7. An empty sales account is filled from the
        ' material's sales account for material articles.
        Dim seqStart As Integer = Await Nummering.MaxPlusEenAsync(conn, tx, "TALTENIX.invoice_line", "seq_nr", 1,
                                                                  "invoice_id = @nummer AND type = @soort",
                                                                  New With {.nummer = factuur, .soort = soort}) - 1
        ' De kopie- en de overdrachtsfilter moeten voor precies dezelfde rijen gelden,
        ' anders worden niet-gekopieerde lijnen als overgedragen gemarkeerd.
        Await conn.ExecuteAsync($"
INSERT INTO TALTENIX.invoice_line (invoice_id, type, seq_nr, account, transfer_type, transfer_id, ts_crea, user_crea, ts_modif, user_modif, {kolommen})
SELECT @nummer, @soort, @start + ROW_NUMBER() OVER (ORDER BY l.seq_nr),
       CASE WHEN ISNULL(l.account, N'') IN (N'', N'0') AND ISNULL(l.art_id, 0) <> 0 THEN ISNULL(m.account_sales, l.account) ELSE l.account END,
       0, N'', GETDATE(), @gebruiker, GETDATE(), @gebruiker, {waarden}
FROM TALTENIX.order_line_customer AS l
LEFT JOIN TALTENIX.material AS m ON m.id = l.art_id AND ISNULL(l.art_type, 1) = 1
WHERE l.invoice_id = @order AND ISNULL(l.transfer_type, 0) = 0{keuzeSql.Replace("seq_nr", "l.seq_nr")};
UPDATE TALTENIX.order_line_customer SET transfer_type = 3, transfer_id = @nummer, ts_modif = GETDATE(), user_modif = @gebruiker
WHERE invoice_id = @order AND ISNULL(transfer_type, 0) = 0{keuzeSql};",
                         New With {.nummer = factuur, .soort = soort, .start = seqStart, order, gebruiker},
                         tx)
        ' Rounding applies only when the setting is on and either no start date is set or today is
        ' on or after that date.
        Dim afrondPrijzen As Boolean = instelling.afronden AndAlso
            (Not instelling.afrondDatum.HasValue OrElse Date.Today >= instelling.afrondDatum.Value.Date)
        ' This covers every line of the invoice, including lines that were already on an existing
        ' target, and rounds to 2 decimals.
        If afrondPrijzen Then
            ' Rondt alle prijzen af
            Await conn.ExecuteAsync("UPDATE TALTENIX.invoice_line SET unit_price = ROUND(unit_price, 2), st_sales_price = ROUND(st_sales_price, 2) WHERE invoice_id = @nummer AND type = @soort",
                                    New With {.nummer = factuur, .soort = soort}, tx)
        End If
        ' Totale prijs terugschrijven
        Dim totalen = Await TotalenAsync(conn, tx, factuur, soort, afrondPrijzen)
        ' Item1 is stored as the total excluding VAT and Item2 as the total including VAT, both
        ' computed with the same rounding choice.
        Await conn.ExecuteAsync("UPDATE TALTENIX.invoice SET total_price_vat_excl = @Excl, total_price = @Incl WHERE id = @nummer AND type = @soort",
                                New With {.Excl = totalen.Item1, .Incl = totalen.Item2, .nummer = factuur, .soort = soort}, tx)
        ' Fout stays unset here, which is how the caller recognises success.
        Return New DocumentResultaat With {.Nummer = factuur}
    End Function

End Class

End Namespace
