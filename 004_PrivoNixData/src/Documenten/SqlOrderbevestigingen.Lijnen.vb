Imports PrivoNix.Data.Relaties
Imports PrivoNix.Documenten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Documenten

    Partial Public Class SqlOrderbevestigingen
        Implements Erp.Documenten.IOrderbevestigingen, Erp.Lijsten.IWeergavebron

        ''' <summary>
        ''' Brings the stored lines of order nummer in line with the passed list, inside the
        ''' caller's transaction. Stored lines missing from the list are deleted, lines numbered 0
        ''' are inserted and get a number, and known lines are updated. The rows are then renumbered
        ''' in list order. It returns an empty string on success, or a message when a line to delete
        ''' is already delivered or invoiced. That return leaves earlier deletes in the open
        ''' transaction, so what happens to them is up to the caller.
        ''' </summary>
        Private Async Function BewaarLijnenAsync(conn As SqlConnection, tx As SqlTransaction, nummer As String, lijnen As IEnumerable(Of DocumentLijn), vatType As Integer, vatCode As Integer, lever As Date?, Optional posities As Dictionary(Of DocumentLijn, String) = Nothing) As Task(Of String)

            ' Item2 is each stored line's transfer status, with null read as 0. A nonzero value
            ' blocks both deletion and update further down.
            Dim bestaand = Await conn.QueryAsync(Of (Integer, Integer))("SELECT seq_nr, ISNULL(transfer_type, 0) FROM TALTENIX.order_line_customer WHERE invoice_id = @nummer", New With {.nummer = nummer}, tx)
            ' ToDictionary throws if one order holds the same seq_nr twice.
            Dim bestaandMap = bestaand.ToDictionary(Function(l) l.Item1)
            ' The list is made once because it is walked twice and its items are changed when new
            ' numbers are written back.
            Dim lijst = lijnen.ToList()
            ' New lines have number 0. They are left out so they never count as an existing line.
            Dim inDocument = New HashSet(Of Integer)(lijst.Where(Function(l) l.Volgnr <> 0).Select(Function(l) l.Volgnr))
            For Each lijn In bestaandMap.Values.Where(Function(l) Not inDocument.Contains(l.Item1))
                ' The first blocked line met ends the method, so later stored lines in this loop
                ' are neither checked nor deleted.
                If lijn.Item2 <> 0 Then Return $"Lijn {lijn.Item1} is al geleverd of gefactureerd en kan niet verwijderd worden."
                ' The supplier rows go before their parent line.
                Await conn.ExecuteAsync("DELETE FROM TALTENIX.order_line_customer_supplier WHERE invoice_id = @nummer AND seq_nr = @seq;
DELETE FROM TALTENIX.order_line_customer WHERE invoice_id = @nummer AND seq_nr = @seq", New With {.nummer = nummer, .seq = lijn.Item1}, tx)
            Next
            ' Collects sequence numbers in document order for Lijnvolgorde.ZetAsync. Only inserted
            ' lines and stored lines that still exist are added.
            Dim volgorde As New List(Of Integer)

            For Each lijn In lijst
                Dim positie As String = Nothing
                ' Without a dictionary, or without an entry for this line, positie stays Nothing
                ' when it reaches Kort.
                If posities IsNot Nothing Then posities.TryGetValue(lijn, positie)
                ' art_type is 0 without an article, otherwise the line's type with 0 read as 1.
                ' For example, ArtikelId 5 with ArtikelType 0 gives 1. The standard price falls
                ' back to the unit price, and zero line VAT values fall back to the passed
                ' defaults.
                Dim p As New DynamicParameters(New With {
                                               .nummer = nummer,
                                               .art_id = lijn.ArtikelId,
                                               .art_type = If(lijn.ArtikelId = 0, 0, If(lijn.ArtikelType = 0, 1, lijn.ArtikelType)),
                                               .call_id = Kort(lijn.Artikelcode, 50),
                                               .descr = Kort(lijn.Omschrijving, 255),
                                               .quantity = lijn.Aantal,
                                               .unit = Kort(lijn.Eenheid, 10),
                                               .unit_price = lijn.Eenheidsprijs,
                                               .pt = lijn.Prijstype,
                                               .rg = lijn.Kortingsgroep,
                                               .red = lijn.Korting,
                                               .st = If(lijn.Standaardprijs <> 0, lijn.Standaardprijs, lijn.Eenheidsprijs),
                                               .catalog_price = lijn.Catalogusprijs,
                                               .costprice = lijn.Kostprijs,
                                               .vat_code = If(lijn.BtwCode <> 0, lijn.BtwCode, vatCode),
                                               .vat_type = If(lijn.BtwType <> 0, lijn.BtwType, vatType),
                                               .positie = Kort(positie, 20),
                                               .lever = lever,
                                               .gebruiker = Kort(_db.Gebruiker, 30)
                                           })
                ' The SQL below uses @detail, @account, @fase, @recupel, @auvibel and @bebat,
                ' which are not in the object above, so they are added here from the line.
                Lijndetail.Voeg(p, lijn)
                If lijn.Volgnr = 0 Then
                    ' The number comes from the same transaction, so lines inserted earlier in
                    ' this loop are seen and each new line gets a distinct number.
                    p.Add("seq", Await Nummering.MaxPlusEenAsync(conn, tx, "TALTENIX.order_line_customer", "seq_nr", 1, "invoice_id = @nummer", New With {.nummer = nummer}))
                    ' Selecting from a one-row table with a left join always inserts exactly one
                    ' row. Material data fills the code, account, stage, discount and levies only
                    ' for article type 1 with a nonzero id; otherwise the defaults apply.
                    ' qty_to_deliver starts at the full quantity.
                    Await conn.ExecuteAsync("
INSERT INTO TALTENIX.order_line_customer (
    invoice_id, seq_nr, art_type, art_id, call_id, descr, quantity, unit, vat_code, vat_type, account,
    catalog_price, discount, discount2, unit_price, st_sales_price, backorder, costprice,
    project_stage, validation_type, reduction_group, price_type, reduction, invoice, invoice_materials, invoice_hours,
    recupel, recupel_excl, auvibel, bebat, transfer_type, transfer_id, position, delivery_date, reservation, qty_reserved, qty_delivered, qty_to_deliver,
    qty_last_delivery, qty_ordered_on_call, d_o_quantity, d_o_supplier_id, directorder, location_id, fl_pallet_pricing, ts_crea, user_crea, ts_modif, user_modif)
SELECT
    @nummer, @seq, @art_type, @art_id, COALESCE(NULLIF(@call_id, N''), m.call_id, N''), @descr, @quantity, @unit, @vat_code, @vat_type, CASE WHEN @detail = 1 AND @account <> N'' THEN @account ELSE LEFT(ISNULL(m.account_sales, N''), 50) END,
    @catalog_price, ISNULL(m.discount, 0), 0, @unit_price, @st, 0, @costprice,
    CASE WHEN @detail = 1 AND @fase <> 0 THEN @fase ELSE ISNULL(m.project_stage, 0) END, 0, @rg, @pt, @red, 1, 0, 0,
    ISNULL(m.recupel, N''), CASE WHEN @detail = 1 THEN @recupel ELSE ISNULL(m.recupel_excl, 0) END, CASE WHEN @detail = 1 THEN @auvibel ELSE ISNULL(m.auvibel, 0) END, CASE WHEN @detail = 1 THEN @bebat ELSE ISNULL(m.bebat, 0) END, 0, N'', @positie, @lever, 0, 0, 0, @quantity,
    0, 0, 0, 0, 0, 0, 0, GETDATE(), @gebruiker, GETDATE(), @gebruiker
FROM (SELECT 1 AS x) AS een LEFT JOIN TALTENIX.material AS m ON m.id = @art_id AND @art_id <> 0 AND @art_type = 1", p, tx)
                    ' The new number is written back onto the passed line object.
                    lijn.Volgnr = p.Get(Of Integer)("seq")
                    volgorde.Add(lijn.Volgnr)
                    ' This uses the same type rule as art_type, so supplier rows are copied only
                    ' for material articles.
                    If lijn.ArtikelId <> 0 AndAlso (If(lijn.ArtikelType = 0, 1, lijn.ArtikelType)) = 1 Then
                        Await LeveranciersAsync(conn, tx, nummer, lijn.Volgnr, lijn.ArtikelId, lijn.Kostprijs, Wie)
                    End If
                Else
                    Dim status As (Integer, Integer) = Nothing
                    ' A line whose number is not stored is skipped and left out of the ordering. A
                    ' delivered line keeps its place but is not updated.
                    If bestaandMap.TryGetValue(lijn.Volgnr, status) Then
                        volgorde.Add(lijn.Volgnr)
                        ' A delivered or invoiced line keeps its place in the ordering but none of
                        ' its fields change.
                        If status.Item2 = 0 Then
                            p.Add("seq", lijn.Volgnr)
                            ' qty_to_deliver is the new quantity minus what was delivered, never
                            ' below 0. For example, quantity 10 with 4 delivered gives 6, and
                            ' quantity 3 gives 0. The detail fields change only when @detail is 1.
                            ' Article, catalog price, cost price, position and delivery date are
                            ' not updated.
                            Await conn.ExecuteAsync("
UPDATE TALTENIX.order_line_customer SET descr = @descr, quantity = @quantity, qty_to_deliver = CASE WHEN @quantity - ISNULL(qty_delivered, 0) > 0 THEN @quantity - ISNULL(qty_delivered, 0) ELSE 0 END, unit = @unit, unit_price = @unit_price, st_sales_price = @st,
    price_type = @pt, reduction_group = @rg, reduction = @red, vat_code = @vat_code, vat_type = @vat_type, account = CASE WHEN @detail = 1 THEN @account ELSE account END, project_stage = CASE WHEN @detail = 1 THEN @fase ELSE project_stage END, recupel_excl = CASE WHEN @detail = 1 THEN @recupel ELSE recupel_excl END, auvibel = CASE WHEN @detail = 1 THEN @auvibel ELSE auvibel END, bebat = CASE WHEN @detail = 1 THEN @bebat ELSE bebat END, ts_modif = GETDATE(), user_modif = @gebruiker
WHERE invoice_id = @nummer AND seq_nr = @seq", p, tx)
                        End If
                    End If
                End If
            Next
            ' This renumbers the lines in document order. The supplier table is passed so its rows
            ' follow their lines.
            Await Lijnvolgorde.ZetAsync(conn, tx, "TALTENIX.order_line_customer", "invoice_id = @nummer", New With {.nummer = nummer}, volgorde, New String() {"TALTENIX.order_line_customer_supplier"}, Nothing)

            Return ""

        End Function

        ''' <summary>
        ''' Replaces one line's supplier rows with at most three suppliers of the article. The
        ''' article's own supplier comes first, then the rest by supplier seq_nr, numbered 0 to 2.
        ''' Suppliers with a null or 0 id are skipped. costprice_perc compares each supplier cost
        ''' with the line cost: 110 against 100 gives 10.00, and a line cost of 0 gives 0.
        ''' </summary>
        Private Shared Async Function LeveranciersAsync(conn As SqlConnection, tx As SqlTransaction, nummer As String, seq As Integer, artikel As Integer, kost As Double, gebruiker As String) As Task
            ' Deleting first makes a repeated call for the same line replace its rows instead of
            ' adding more. Supplier references are cut to 50 characters.
            Await conn.ExecuteAsync("
DELETE FROM TALTENIX.order_line_customer_supplier WHERE invoice_id = @nummer AND seq_nr = @seq;
WITH lev AS (
    SELECT s.supplier_id, ISNULL(s.cost_price, 0) AS kost, ISNULL(s.catalog_price, 0) AS catalogus, ISNULL(s.discount, 0) AS korting, ISNULL(s.supp_ref, N'') AS ref,
           ROW_NUMBER() OVER (ORDER BY CASE WHEN s.supplier_id = m.supplier_id THEN 0 ELSE 1 END, s.seq_nr) - 1 AS volgorde
    FROM TALTENIX.material AS m JOIN TALTENIX.mat_supplier AS s ON s.mat_id = m.id
    WHERE m.id = @artikel AND ISNULL(s.supplier_id, 0) <> 0)
INSERT INTO TALTENIX.order_line_customer_supplier (invoice_id, seq_nr, supplier_seq_nr, supplier_id, costprice, costprice_perc, catalogprice, discount, fl_ToOrder,
                                                supplier_contact_seqnr, supplier_levdatum, supplier_stock, supplier_variant, supplier_ref, ts_crea, user_crea)
SELECT @nummer, @seq, volgorde, supplier_id, kost, CASE WHEN @kost <> 0 THEN ROUND((kost - @kost) / @kost * 100, 2) ELSE 0 END, catalogus, korting, 0,
       0, CAST(GETDATE() AS date), 0, N'', LEFT(ref, 50), GETDATE(), @g
FROM lev WHERE volgorde < 3;", New With {nummer, seq, artikel, kost, .g = gebruiker}, tx)
        End Function

    End Class

End Namespace
