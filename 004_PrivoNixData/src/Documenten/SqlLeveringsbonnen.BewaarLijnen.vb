' Saves the lines of one delivery note inside the caller's connection and transaction. It compares
' the note's lines with the rows stored in TALTENIX.delivery_line: missing rows are deleted, lines
' without a sequence number are inserted and known rows are updated. Stock is returned or booked
' through SqlVoorraad as rows go or quantities change. The final line order is written last with
' Lijnvolgorde.
Imports PrivoNix.Data.Relaties
Imports PrivoNix.Data.Voorraad
Imports PrivoNix.Documenten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Documenten
    Partial Public Class SqlLeveringsbonnen
        Implements ILeveringsbonnen, PrivoNix.Lijsten.IWeergavebron

        ''' <summary>
        ''' Returns an empty string on success, or a Dutch message naming the first stored line that
        ''' may not be deleted. Rows deleted earlier in the same loop are not undone here, so that
        ''' is left to the caller's handling of tx. Null columns are read as 0 or N'' so the
        ''' BestaandeLijn values can be compared directly.
        ''' </summary>
        Private Async Function BewaarLijnenAsync(conn As SqlConnection, tx As SqlTransaction,
                nummer As String, bon As Leveringsbon, vatType As Integer, vatCode As Integer) As Task(Of String)
            ' Verwijder gewiste lijnen
            Dim bestaande = (
                Await conn.QueryAsync(Of BestaandeLijn)("SELECT seq_nr, ISNULL(transfer_type, 0) AS transfer_type, ISNULL(CAST(stock AS int), 0) AS stock, ISNULL(art_id, 0) AS art_id,
                        ISNULL(quantity, 0) AS quantity, ISNULL(location_id, 0) AS location_id, ISNULL(position, N'') AS position, ISNULL(costprice, 0) AS costprice
                 FROM TALTENIX.delivery_line WHERE invoice_id = @nummer", New With {.nummer = nummer}, transaction:=tx)
            ).ToDictionary(Function(l) l.seq_nr)

            ' Lees de relatie en of het om een retourbon gaat
            Dim bonKop = Await conn.QueryFirstOrDefaultAsync(Of (Integer, Boolean))(
                "SELECT ISNULL(relation_id, 0), CAST(ISNULL(fl_returnmentdoc, 0) AS bit) FROM TALTENIX.delivery WHERE id = @nummer",
                New With {.nummer = nummer}, transaction:=tx)
            ' The header tuple holds the relation id (Item1) and whether the note is a return note
            ' (Item2). If no header row exists, it reads as (0, False).
            With bon
                ' Volgnr 0 marks a new line, so only stored sequence numbers can keep a row alive.
                Dim resterend = New HashSet(Of Integer)(.Lijnen.Where(Function(l) l.Volgnr <> 0).Select(Function(l) l.Volgnr))
                For Each l In bestaande.Values.Where(Function(v) Not resterend.Contains(v.seq_nr))
                    ' A row that has been invoiced (transfer_type not 0) blocks the whole save.
                    If l.transfer_type <> 0 Then Return $"Lijn {l.seq_nr} is al gefactureerd en kan niet verwijderd worden."
                    If l.stock = 2 Then Return $"Lijn {l.seq_nr} komt uit gereserveerde voorraad; verwijder ze in TALTENIX."

                    ' Stock booked from free stock (stock = 1) is put back before the row is
                    ' removed.
                    If l.stock = 1 Then Await SqlVoorraad.TerugInVoorraadAsync(conn, tx, "delivery_line", "invoice_id", "delivery", nummer, l.seq_nr, VoorraadDocument.Leveringsbon, _db.Gebruiker)
                    Await conn.ExecuteAsync("DELETE FROM TALTENIX.delivery_line WHERE invoice_id = @nummer AND seq_nr = @seq",
                        New With {.nummer = nummer, .seq = l.seq_nr}, transaction:=tx)
                Next

                ' Bewaar de lijnen
                Dim volgorde As New List(Of Integer)
                ' Every line gets the same base parameters. The unit price stands in for a zero
                ' standard price, and the note's VAT code and type stand in for zero line values.
                For Each l In .Lijnen
                    Dim param As New DynamicParameters(New With {
                        .nummer = nummer, .art_id = l.ArtikelId, .art_type = If(l.ArtikelId = 0, 0, 1),
                        .descr = If(l.Omschrijving, ""), .quantity = l.Aantal, .unit = RelatieHulp.Kort(l.Eenheid, 10),
                        .unit_price = l.Eenheidsprijs, .pt = l.Prijstype, .rg = l.Kortingsgroep, .red = l.Korting,
                        .st = If(l.Standaardprijs <> 0, l.Standaardprijs, l.Eenheidsprijs), .catalog_price = l.Catalogusprijs,
                        .costprice = l.Kostprijs, .vat_code = If(l.BtwCode <> 0, l.BtwCode, vatCode), .vat_type = If(l.BtwType <> 0, l.BtwType, vatType), .datum = bon.Datum.Date,
                        .gebruiker = _db.Gebruiker})
                    ' The SQL below reads @detail, @account, @fase, @lot, @serie, @recupel,
                    ' @auvibel and @bebat. None of these are in the anonymous object, so
                    ' Lijndetail.Voeg must add them.
                    Lijndetail.Voeg(param, l)

                    If l.Volgnr = 0 Then
                        ' The new sequence number comes from Nummering.MaxPlusEenAsync, limited to
                        ' this note's rows.
                        Dim seq = Await Nummering.MaxPlusEenAsync(conn, tx, "TALTENIX.delivery_line", "seq_nr", 1,
                            "invoice_id = @nummer", New With {.nummer = nummer})
                        param.Add("seq", seq)
                        volgorde.Add(seq)
                        ' The one-row dummy LEFT JOINed to material inserts exactly one row even
                        ' when art_id is 0 or unknown. Material columns then fall back to N'' or
                        ' 0. When @detail = 1, the line's own values override the material
                        ' defaults. New rows get stock 0, so they book no stock here.
                        Await conn.ExecuteAsync("
INSERT INTO TALTENIX.delivery_line (
    invoice_id, seq_nr, art_type, art_id, call_id, ref, descr, quantity, unit, vat_code, vat_type, account,
    catalog_price, discount, discount2, unit_price, st_sales_price, backorder, quantity_delivered, comment, delivery_date, ref_supplier,
    stock, costprice, estimate_id, estimate_seq_nr, location_id, position, lotnumber, serialnumber, picture_id, fl_print_picture,
    project_stage, validation_type, reduction_group, price_type, reduction, invoice, invoice_materials, invoice_hours,
    recupel, recupel_excl, auvibel, bebat, transfer_type, transfer_id, ts_crea, user_crea, ts_modif, user_modif)
SELECT
    @nummer, @seq, @art_type, @art_id, ISNULL(m.call_id, N''), ISNULL(m.ref, N''), @descr, @quantity, @unit, @vat_code, @vat_type, CASE WHEN @detail = 1 AND @account <> N'' THEN @account ELSE LEFT(ISNULL(m.account_sales, N''), 50) END,
    @catalog_price, ISNULL(m.discount, 0), 0, @unit_price, @st, 0, 0, N'', @datum, N'',
    0, @costprice, N'', 0, 0, N'', @lot, @serie, ISNULL(m.picture_id, 0), 0,
    CASE WHEN @detail = 1 AND @fase <> 0 THEN @fase ELSE ISNULL(m.project_stage, 0) END, 0, @rg, @pt, @red, 0, 0, 0,
    ISNULL(m.recupel, N''), CASE WHEN @detail = 1 THEN @recupel ELSE ISNULL(m.recupel_excl, 0) END, CASE WHEN @detail = 1 THEN @auvibel ELSE ISNULL(m.auvibel, 0) END, CASE WHEN @detail = 1 THEN @bebat ELSE ISNULL(m.bebat, 0) END, 0, N'', GETDATE(), @gebruiker, GETDATE(), @gebruiker
FROM (SELECT 1 AS x) AS een LEFT JOIN TALTENIX.material AS m ON m.id = @art_id AND @art_id <> 0", param, transaction:=tx)
                        Continue For
                    End If

                    ' Controleer of de lijn nog bestaat
                    Dim oud As BestaandeLijn = Nothing
                    ' A nonzero Volgnr with no stored row is neither written nor given a place in
                    ' the order.
                    If bestaande.TryGetValue(l.Volgnr, oud) Then

                        ' Bewaar de lijn
                        volgorde.Add(l.Volgnr)
                        ' Invoiced rows keep their place in the order but are not changed.
                        If oud.transfer_type <> 0 Then Continue For
                        param.Add("seq", l.Volgnr)
                        ' The stock is re-booked only for a free-stock row with an article and a
                        ' location whose quantity really changed. For example, going from 5 to 8
                        ' on a normal note gives verschil 3 and books -3. On a return note, it
                        ' books +3.
                        Dim herberekeningVoorraad = oud.stock = 1 AndAlso oud.art_id <> 0 AndAlso oud.location_id <> 0 AndAlso Math.Abs(l.Aantal - oud.quantity) > 0.000001
                        If herberekeningVoorraad Then
                            Dim verschil As Double = l.Aantal - oud.quantity
                            Await SqlVoorraad.BoekAsync(conn, tx, oud.art_id, ArtikelSoort.iMat, oud.location_id, oud.position,
                                VoorraadDocument.Leveringsbon, nummer, bonKop.Item1, oud.costprice, If(bonKop.Item2, verschil, -verschil), _db.Gebruiker)
                        End If
                        ' The UPDATE changes the quantity of a row with stock 1 or 2 only when it
                        ' was just re-booked. For example, a stock 2 row keeps its old quantity.
                        param.Add("vrijAantal", If(herberekeningVoorraad, 1, 0))

                        Await conn.ExecuteAsync("
UPDATE TALTENIX.delivery_line SET
    descr = @descr, quantity = CASE WHEN ISNULL(stock, 0) IN (1, 2) AND @vrijAantal = 0 THEN quantity ELSE @quantity END,
    unit = @unit, unit_price = @unit_price, st_sales_price = @st, price_type = @pt, reduction_group = @rg, reduction = @red, vat_code = @vat_code, delivery_date = @datum,
    vat_type = @vat_type, account = CASE WHEN @detail = 1 THEN @account ELSE account END, project_stage = CASE WHEN @detail = 1 THEN @fase ELSE project_stage END, recupel_excl = CASE WHEN @detail = 1 THEN @recupel ELSE recupel_excl END, auvibel = CASE WHEN @detail = 1 THEN @auvibel ELSE auvibel END, bebat = CASE WHEN @detail = 1 THEN @bebat ELSE bebat END, lotnumber = CASE WHEN @detail = 1 THEN @lot ELSE lotnumber END, serialnumber = CASE WHEN @detail = 1 THEN @serie ELSE serialnumber END,
    ts_modif = GETDATE(), user_modif = @gebruiker
WHERE invoice_id = @nummer AND seq_nr = @seq", param, transaction:=tx)
                    End If
                Next
                ' volgorde follows the order of bon.Lijnen, covering both new rows and known
                ' stored rows.
                Await Lijnvolgorde.ZetAsync(conn, tx, "TALTENIX.delivery_line", "invoice_id = @nummer", New With {.nummer = nummer}, volgorde, Nothing, Lijnvolgorde.Leveringsbon)
                Return ""
            End With
        End Function

    End Class

End Namespace
