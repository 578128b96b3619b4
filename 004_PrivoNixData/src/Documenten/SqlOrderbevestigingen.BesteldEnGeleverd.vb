' Records order-confirmation lines as ordered on a purchase order or as delivered on a delivery
' note, and lists the lines still to be delivered. The two marking methods each open a connection
' from _db, update each given line, then run document-level statements in one transaction that is
' committed only at the end. TeLeverenAsync only reads. Its filter (an article line, art_type not
' 2, more than 0.0001 left to deliver) is also what MarkeerGeleverdAsync uses to set the order as
' finished. Wie is stamped as the modifying user, _wv chooses the work-preparation source code,
' and DocType identifies the order's stock reservations.
Imports Dapper
Imports PrivoNix.Documenten
Imports PrivoNix.Lijsten
Namespace Documenten
Partial Public Class SqlOrderbevestigingen
    Implements IOrderbevestigingen, IWeergavebron

    ''' <summary> [aktie] – bevestigingslijnen als besteld markeren op een bestelbon:
    '''           transfer_type 7 = besteld, transfer_id = bestelbon, bestelde hoeveelheid ophogen. </summary>
    Public Async Function MarkeerBesteldAsync(nummer As String, bestelbon As String,
                                              lijnen As IEnumerable(Of (Volgnr As Integer, Aantal As Double))) As Task _
            Implements IOrderbevestigingen.MarkeerBesteldAsync

        ' The connection and transaction are disposed by the Using blocks even if a statement
        ' throws, so an exception before Commit leaves none of the updates stored.
        Using db = Await _db.OpenAsync()

            Using trans = db.BeginTransaction
                ' Quantities are added, not set: with qty_ordered_on_call NULL and Aantal 3 the
                ' result is 3, and a later call with Aantal 2 gives 5. A repeated Volgnr in lijnen
                ' is therefore counted twice. An empty lijnen still runs the header update below.
                For Each lijn In lijnen

                    ' The transaction is passed to every statement because SqlClient rejects
                    ' commands on a connection that has an open transaction unless they are
                    ' enlisted in it.
                    Await db.ExecuteAsync("
UPDATE TALTENIX.order_line_customer SET transfer_type = 7, transfer_id = @bestelbon, qty_ordered_on_call = ISNULL(qty_ordered_on_call, 0) + @Aantal, d_o_quantity = 0,
    ts_modif = GETDATE(), user_modif = @wie
WHERE invoice_id = @nummer AND seq_nr = @Volgnr",
    New With {bestelbon, lijn.Aantal, nummer, lijn.Volgnr, .wie = Wie}, trans)

                Next

                ' Bon bijwerken (klant) en bron-verwijzing van de oorspronkelijke lijnen.
                ' Voor een werkvoorbereiding (_wv) de bron-code 11 i.p.v. order (1).
                Await db.ExecuteAsync("
UPDATE b SET customer_id = o.relation_id, origin = LEFT(@soort + N': ' + o.id + N' - ' + ISNULL(o.name, N''), 80)
FROM TALTENIX.[order] AS b JOIN TALTENIX.order_customer AS o ON o.id = @nummer WHERE b.id = @bestelbon;
UPDATE TALTENIX.order_line SET source_type = @bron, source_id = @nummer WHERE invoice_id = @bestelbon;",
    New With {.nummer = nummer, bestelbon, .soort = If(_wv, "Werkvoorbereiding", "Order nr."), .bron = If(_wv, 11, 1)}, trans)

                ' Commit comes only after the purchase order has taken the customer and origin
                ' text, cut to 80 characters, and its lines point back to the order.
                trans.Commit()
            End Using
        End Using

    End Function

    ''' <summary> [aktie] – te leveren bevestigingslijnen ophalen voor een afleverbon. </summary>
    Public Async Function TeLeverenAsync(nummer As String) As Task(Of List(Of TeLeverenLijn)) Implements IOrderbevestigingen.TeLeverenAsync

        ' Returns an empty list when no line qualifies. With quantity 10 and qty_delivered 9.99995
        ' the remainder of 0.00005 falls under the 0.0001 tolerance, so that line is not listed.
        Using db = Await _db.OpenAsync()

            ' Te leveren lijnen: artikelregels met nog te leveren hoeveelheid > 0, artikeltype 2 uitgezonderd.
            ' Sortering: op volgnummer (document-volgorde).
            Return (Await db.QueryAsync(Of TeLeverenLijn)("
SELECT l.seq_nr AS Volgnr, ISNULL(l.art_type, 0) AS ArtType, ISNULL(l.art_id, 0) AS ArtId, ISNULL(l.call_id, N'') AS Code, ISNULL(CAST(l.descr AS nvarchar(max)), N'') AS Omschrijving,
       ISNULL(l.unit, N'') AS Eenheid, ISNULL(l.quantity, 0) AS Aantal, ISNULL(l.qty_delivered, 0) AS Geleverd, ISNULL(l.qty_reserved, 0) AS Gereserveerd,
       ISNULL(l.unit_price, 0) AS Eenheidsprijs, ISNULL(l.costprice, 0) AS Kostprijs, ISNULL(l.vat_code, 0) AS BtwCode
FROM TALTENIX.order_line_customer AS l
WHERE l.invoice_id = @nummer AND ISNULL(l.art_id, 0) <> 0 AND ISNULL(l.art_type, 0) <> 2 AND ISNULL(l.quantity, 0) - ISNULL(l.qty_delivered, 0) > 0.0001
ORDER BY l.seq_nr",
    New With {nummer})).ToList

        End Using

    End Function

    ''' <summary> [aktie] – afleverbon markeren: geleverde hoeveelheid ophogen, backorder bijwerken, en
    '''           voorraadreservering van volledig geleverde regels vrijgeven. </summary>
    Public Async Function MarkeerGeleverdAsync(nummer As String, bon As String,
                                               lijnen As IEnumerable(Of (Volgnr As Integer, Aantal As Double))) As Task _
            Implements IOrderbevestigingen.MarkeerGeleverdAsync

        Using db = Await _db.OpenAsync()

            Using trans = db.BeginTransaction
                ' In a T-SQL UPDATE every SET expression sees the old row values, so the CASE uses
                ' qty_delivered from before this delivery. With quantity 10, delivered 4 and
                ' Aantal 3, qty_delivered becomes 7 and qty_to_deliver and backorder become 3.
                ' With Aantal 8, qty_delivered becomes 12 and both become 0.
                For Each lijn In lijnen

                    ' Geleverde hoeveelheid ophogen en de rest als backorder bijhouden.
                    Await db.ExecuteAsync("
UPDATE TALTENIX.order_line_customer SET qty_delivered = ISNULL(qty_delivered, 0) + @Aantal, qty_last_delivery = @Aantal,
    qty_to_deliver = CASE WHEN ISNULL(quantity, 0) - ISNULL(qty_delivered, 0) - @Aantal > 0 THEN ISNULL(quantity, 0) - ISNULL(qty_delivered, 0) - @Aantal ELSE 0 END,
    backorder = CASE WHEN ISNULL(quantity, 0) - ISNULL(qty_delivered, 0) - @Aantal > 0 THEN ISNULL(quantity, 0) - ISNULL(qty_delivered, 0) - @Aantal ELSE 0 END,
    transfer_type = 2, transfer_id = @bon, ts_modif = GETDATE(), user_modif = @wie
WHERE invoice_id = @nummer AND seq_nr = @Volgnr",
    New With {lijn.Aantal, bon, nummer, lijn.Volgnr, .wie = Wie}, trans)

                Next

                ' Voorraadreservering gelijk trekken: eerst de stock_reservation verlagen met de reservering van
                ' volledig afgeleverde regels, dan lege reserveringen verwijderen en de regels vrijgeven.
                ' De reservering hoort bij de order, niet bij de afleverbon.
                Await db.ExecuteAsync("
UPDATE r SET qty_reserved = r.qty_reserved - x.q, ts_modif = GETDATE(), user_modif = @wie
FROM TALTENIX.stock_reservation AS r
JOIN (SELECT art_id, location_id, ISNULL(position, N'') AS position, SUM(ISNULL(qty_reserved, 0)) AS q FROM TALTENIX.order_line_customer
      WHERE invoice_id = @nummer AND ISNULL(reservation, 0) <> 0 AND ISNULL(qty_delivered, 0) >= ISNULL(quantity, 0) GROUP BY art_id, location_id, ISNULL(position, N'')) AS x
  ON x.art_id = r.art_id AND x.location_id = r.location_id AND x.position = ISNULL(r.position, N'')
WHERE r.doc_type = @doc AND r.doc_id = @nummer AND r.art_type = 1;
DELETE FROM TALTENIX.stock_reservation WHERE doc_type = @doc AND doc_id = @nummer AND ISNULL(qty_reserved, 0) <= 0.0001;
UPDATE TALTENIX.order_line_customer SET reservation = 0, qty_reserved = 0
WHERE invoice_id = @nummer AND ISNULL(reservation, 0) <> 0 AND ISNULL(qty_delivered, 0) >= ISNULL(quantity, 0);
-- De bon hoort bij het project en dossier van de order; de order is afgewerkt als alles geleverd is.
UPDATE d SET project_id = o.project_id, project_name = LEFT(ISNULL(o.project_name, N''), 100), dossier_id = o.dossier_id
FROM TALTENIX.delivery AS d JOIN TALTENIX.order_customer AS o ON o.id = @nummer WHERE d.id = @bon;
UPDATE TALTENIX.order_customer SET fl_finished = 1, ts_modif = GETDATE(), user_modif = @wie
WHERE id = @nummer AND NOT EXISTS (SELECT 1 FROM TALTENIX.order_line_customer WHERE invoice_id = @nummer AND ISNULL(art_id, 0) <> 0 AND ISNULL(art_type, 0) <> 2
                                   AND ISNULL(quantity, 0) - ISNULL(qty_delivered, 0) > 0.0001);",
    New With {.nummer = nummer, .bon = bon, .doc = DocType, .wie = Wie}, trans)

                ' The batch order matters. stock_reservation is reduced by the summed qty_reserved
                ' of fully delivered lines before those lines' reservation fields are zeroed; in
                ' the other order the sum would be 0. Reservations left at or below 0.0001 are
                ' deleted. The order is flagged finished only when no line matching
                ' TeLeverenAsync's filter remains.
                trans.Commit()

            End Using

        End Using

    End Function

End Class
End Namespace
