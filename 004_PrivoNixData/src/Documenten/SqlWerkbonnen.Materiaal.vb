' Synchronises the material (non-hour) lines of a work order with the workdoc_material table,
' using the caller's connection and transaction. It loads the stored lines keyed by sequence
' number. It then deletes stored lines that are missing from the work order, undoing their stock
' effects through SqlVoorraad. Next it inserts new lines and updates existing ones, and finally
' stores the line order through Lijnvolgorde. A non-empty returned string is an error message that
' stops processing partway, and the transaction is not rolled back here.
Imports PrivoNix.Data.Relaties
Imports PrivoNix.Documenten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Documenten
Partial Public Class SqlWerkbonnen
    Implements IWerkbonnen

    ''' <summary>
    ''' Returns "" on success, or a message naming the first line that blocked a deletion. vatType
    ''' and vatCode are the defaults for lines whose own VAT values are zero.
    ''' </summary>
    Private Async Function BewaarMateriaalAsync(conn As SqlConnection, tx As SqlTransaction, nummer As String, identiteit As Integer, w As Werkbon, vatType As Integer, vatCode As Integer) As Task(Of String)
        ' Werkt de materiaallijnen van een bestaande werkbon bij:
        ' - Verwijdert lijnen die niet meer aanwezig zijn
        ' - Past geleverde hoeveelheid aan voor getelde voorraad (gekoppelde artikelen)
        ' - Voegt nieuwe lijnen toe
        '
        ' Doorgeboekte lijnen (transfer_type <> 0) worden overgeslagen
        ' Verwijderen van doorgeboekte regels wordt geblokkeerd met een foutmelding

        Dim materiaalLijnen = (From l In w.Lijnen Where Not l.IsUren).ToList()
        ' ISNULL defaults mean no column comes back null. ToDictionary on seq_nr would throw if
        ' two stored rows for this work order shared a sequence number.
        Dim bestaandeLijnen = (Await conn.QueryAsync(Of BestaandeLijn)(
                                   "SELECT seq_nr, ISNULL(transfer_type, 0) AS transfer_type, ISNULL(CAST(stock AS int), 0) AS stock, CAST(ISNULL(fl_reserved, 0) AS bit) AS gereserveerd,
                        ISNULL(art_id, 0) AS art_id, ISNULL(art_type, 0) AS art_type, ISNULL(quantity, 0) AS quantity, ISNULL(location_id, 0) AS location_id,
                        ISNULL(position, N'') AS position, ISNULL(costprice, 0) AS costprice
                 FROM TALTENIX.workdoc_material WHERE workdoc_id = @nummer",
                                   New With {.nummer = nummer},
                                   tx
                               )).ToDictionary(Function(l) l.seq_nr)

        ' Volgnr 0 marks a new line, so only nonzero numbers count as still present.
        Dim aanwezigeVolgnrs = New HashSet(Of Integer)(From l In materiaalLijnen Where l.Volgnr <> 0 Select l.Volgnr)

        ' Deletions run before any insert or update. An early Return leaves the lines already
        ' deleted in this loop removed within tx.
        For Each b In (From l In bestaandeLijnen.Values Where Not aanwezigeVolgnrs.Contains(l.seq_nr))
            If b.transfer_type <> 0 Then
                Return $"Materiaallijn {b.seq_nr} is al doorgeboekt en kan niet verwijderd worden."
            End If

            ' Stock 2 lines are refused. Stock 1 lines first release their reservation or return
            ' their quantity to stock. Any other stock value is deleted with no stock action.
            If b.stock = 2 Then
                Return $"Materiaallijn {b.seq_nr} komt uit gereserveerde voorraad; verwijder ze in TALTENIX."
            ElseIf b.stock = 1 AndAlso b.gereserveerd Then
                Await SqlVoorraad.ReservatieWegAsync(conn, tx, nummer, b.seq_nr, _db.Gebruiker)
            ElseIf b.stock = 1 Then
                Await SqlVoorraad.TerugInVoorraadAsync(conn, tx, "workdoc_material", "workdoc_id", "workdoc", nummer, b.seq_nr, VoorraadDocument.Werkbon, _db.Gebruiker)
            End If

            Await conn.ExecuteAsync("DELETE FROM TALTENIX.workdoc_material WHERE workdoc_id = @nummer AND seq_nr = @seq",
                               New With {.nummer = nummer, .seq = b.seq_nr},
                               tx)

        Next

        Dim parameters As DynamicParameters
        Dim bestaand As BestaandeLijn   ' Bestaande lijn, indien lijn bestaat
        Dim volgorde As New List(Of Integer) ' Volgnummers op te slaan als volgorde

        For Each lijn In materiaalLijnen
            ' art_type is 0 without an article, and an article with ArtikelType 0 becomes type 1,
            ' so ArtikelId 5 with type 0 gives 1. A zero Standaardprijs falls back to the unit
            ' price, zero VAT values fall back to the defaults, and description and unit are cut
            ' to 255 and 10 characters.
            parameters = New DynamicParameters(New With {
                .nummer = nummer,
                .werkbon = identiteit,
                .art_id = lijn.ArtikelId,
                .art_type = If(lijn.ArtikelId = 0, 0, If(lijn.ArtikelType = 0, 1, lijn.ArtikelType)),
                .descr = RelatieHulp.Kort(If(lijn.Omschrijving, ""), 255),
                .quantity = lijn.Aantal,
                .unit = RelatieHulp.Kort(lijn.Eenheid, 10),
                .unit_price = lijn.Eenheidsprijs,
                .pt = lijn.Prijstype,
                .rg = lijn.Kortingsgroep,
                .red = lijn.Korting,
                .st = If(lijn.Standaardprijs <> 0, lijn.Standaardprijs, lijn.Eenheidsprijs),
                .catalog_price = lijn.Catalogusprijs,
                .costprice = lijn.Kostprijs,
                .vat_code = If(lijn.BtwCode <> 0, lijn.BtwCode, vatCode),
                .vat_type = If(lijn.BtwType <> 0, lijn.BtwType, vatType),
                .datum = w.Datum.Date,
                .gebruiker = _db.Gebruiker
            })

            ' Both statements below also use @detail, @account, @fase, @recupel, @auvibel and
            ' @bebat, which are not added anywhere else here.
            Lijndetail.Voeg(parameters, lijn)

            If lijn.Volgnr = 0 Then
                ' Materiaallijn is nieuw
                parameters.Add(
                             "seq",
                             Await Nummering.MaxPlusEenAsync(conn, tx,
                                    "TALTENIX.workdoc_material", "seq_nr", 1,
                                    "workdoc_id = @nummer",
                                    New With {.nummer = nummer}))
                ' Recording the new sequence number keeps the new line in the stored order.
                volgorde.Add(parameters.Get(Of Integer)("seq"))

                parameters.Add("identiteit",
                             Await VolgendeIdentiteitAsync(conn, tx,
                                    "workdoc_material", "TALTENIX.workdoc_material"))

                ' Selecting from a one-row derived table with a LEFT JOIN to material always
                ' inserts exactly one row. The join matches only a nonzero article of type 1;
                ' otherwise the ISNULL defaults fill call_id, ref, account, discount and the levy
                ' fields.
                Await conn.ExecuteAsync("
INSERT INTO TALTENIX.workdoc_material (
    workdoc_id, id_workdoc, id_identity, seq_nr, art_type, art_id, call_id, ref, descr, quantity, unit, unit_price, st_sales_price,
    vat_code, vat_type, account, catalog_price, discount, discount2, costprice, invoice, validation_type, price_type, reduction_group, reduction,
    quantity_delivered, quantity_to_order, quantity_picked, quantity_to_reserve, backorder, stock, fl_reserved, pickup, [order], comment, delivery_date,
    ref_supplier, estimate_id, estimate_seq_nr, location_id, position, project_stage,
    recupel, recupel_excl, auvibel, bebat, transfer_type, transfer_id, ts_crea, user_crea, ts_modif, user_modif)
SELECT
    @nummer, @werkbon, @identiteit, @seq, @art_type, @art_id, ISNULL(m.call_id, N''), LEFT(ISNULL(m.ref, N''), 25), @descr, @quantity, @unit, @unit_price, @st,
    @vat_code, @vat_type, CASE WHEN @detail = 1 AND @account <> N'' THEN @account ELSE LEFT(ISNULL(m.account_sales, N''), 50) END, @catalog_price, ISNULL(m.discount, 0), 0, @costprice, 1, 0, @pt, @rg, @red,
    0, 0, 0, 0, 0, 0, 0, 0, 0, N'', @datum,
    N'', N'', 0, 0, N'', CASE WHEN @detail = 1 AND @fase <> 0 THEN @fase ELSE ISNULL(m.project_stage, 0) END,
    ISNULL(m.recupel, N''), CASE WHEN @detail = 1 THEN @recupel ELSE ISNULL(m.recupel_excl, 0) END, CASE WHEN @detail = 1 THEN @auvibel ELSE ISNULL(m.auvibel, 0) END, CASE WHEN @detail = 1 THEN @bebat ELSE ISNULL(m.bebat, 0) END, 0, N'', GETDATE(), @gebruiker, GETDATE(), @gebruiker
FROM (SELECT 1 AS x) AS een LEFT JOIN TALTENIX.material AS m ON m.id = @art_id AND @art_id <> 0 AND @art_type = 1", parameters, tx)

                ' De rest is wijzigen
            Else

                bestaand = Nothing
                ' A nonzero Volgnr with no stored line is skipped entirely and left out of the
                ' line order.
                If Not bestaandeLijnen.TryGetValue(lijn.Volgnr, bestaand) Then Continue For

                volgorde.Add(lijn.Volgnr)

                ' Transferred lines keep their place in the order but are never updated.
                If bestaand.transfer_type <> 0 Then Continue For

                parameters.Add("seq", lijn.Volgnr)

                ' Only an unreserved stock 1 line for a type 1 article with a location books stock
                ' directly. Its quantity must also differ from the stored one by more than
                ' 0.000001.
                Dim vrijAantal = (bestaand.stock = 1 AndAlso Not bestaand.gereserveerd AndAlso bestaand.art_id <> 0 AndAlso bestaand.art_type = 1 AndAlso bestaand.location_id <> 0 AndAlso Math.Abs(lijn.Aantal - bestaand.quantity) > 0.000001)

                If vrijAantal Then
                    Dim relatie As Integer = Await conn.ExecuteScalarAsync(Of Integer)("SELECT ISNULL(relation_id, 0) FROM TALTENIX.workdoc WHERE id = @nummer",
                                                                 New With {.nummer = nummer},
                                                                 tx)
                    ' The booked quantity is the negated difference. A stored quantity of 3 raised
                    ' to 5 books -2, taking two more from stock at the stored location and
                    ' position.
                    Await SqlVoorraad.BoekAsync(conn, tx, bestaand.art_id, 1, bestaand.location_id, bestaand.position, VoorraadDocument.Werkbon, nummer, relatie, bestaand.costprice, -(lijn.Aantal - bestaand.quantity), _db.Gebruiker, 0, False, Nothing, Nothing, "", "")
                End If

                ' The UPDATE keeps the stored quantity for stock 1 or 2 lines unless this flag is
                ' 1, so a stocked quantity changes only after the booking above.
                parameters.Add("vrijAantal", If(vrijAantal, 1, 0))

                Await conn.ExecuteAsync("
UPDATE TALTENIX.workdoc_material SET
    descr = @descr, quantity = CASE WHEN ISNULL(stock, 0) IN (1, 2) AND @vrijAantal = 0 THEN quantity ELSE @quantity END,
    unit = @unit, unit_price = @unit_price, st_sales_price = @st, price_type = @pt, reduction_group = @rg, reduction = @red, vat_code = @vat_code,
    vat_type = @vat_type, account = CASE WHEN @detail = 1 THEN @account ELSE account END, project_stage = CASE WHEN @detail = 1 THEN @fase ELSE project_stage END, recupel_excl = CASE WHEN @detail = 1 THEN @recupel ELSE recupel_excl END, auvibel = CASE WHEN @detail = 1 THEN @auvibel ELSE auvibel END, bebat = CASE WHEN @detail = 1 THEN @bebat ELSE bebat END,
    ts_modif = GETDATE(), user_modif = @gebruiker
WHERE workdoc_id = @nummer AND seq_nr = @seq", parameters, tx)

            End If

        Next

        ' volgorde holds the sequence numbers of new and kept lines in the work order's line
        ' order. Skipped lines are absent from it.
        Await Lijnvolgorde.ZetAsync(conn, tx, "TALTENIX.workdoc_material", "workdoc_id = @nummer", New With {.nummer = nummer}, volgorde, Nothing, Lijnvolgorde.WerkbonMateriaal)

        Return ""

    End Function

End Class
End Namespace
