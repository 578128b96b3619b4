' Loads a purchase order with its lines, and records a delivery to the customer against that
' order's lines. HaalAsync sends two SELECTs in one batch and reads the header and then the lines
' from the same multi-result reader. GeleverdAanKlantAsync updates each delivered line, then the
' delivery's project and the order's transferred flag, all inside one transaction that is
' committed only at the end. Both methods open their connection through _db and use _db.Sys as the
' prefix for the code and system tables.
Imports PrivoNix.Aankoop
Imports Dapper

Namespace Aankoop

    Partial Public Class SqlBestelbonnen
        Implements IBestelbonnen, IPrijsaanvragen, Global.PrivoNix.Lijsten.IWeergavebron

        ''' <summary>
        ''' Returns Nothing when no order has this id; otherwise the order comes back with its lines
        ''' sorted by seq_nr.
        ''' </summary>
        Public Async Function HaalAsync(nummer As String) As Task(Of Bestelbon) Implements IBestelbonnen.HaalAsync
            ' {0} becomes _db.Sys, so only the code and system tables take that prefix. ISNULL
            ' turns missing values into empty strings or 0, and delivery dates not after 19000101
            ' come back as null. GewichtPerEenheid uses the material weight only when art_type is
            ' 1 or null and the material's useweight flag is nonzero; otherwise it is 0.
            Dim sql =
                String.Format(
                    "
SELECT o.id AS Nummer, CAST(o.[date] AS date) AS Datum, ISNULL(o.relation_id, 0) AS LeverancierId, " +
                    "ISNULL(COALESCE(r.name, o.name), N'') AS Leverancier,
       ISNULL(r.ref, N'') AS LeverancierNummer, ISNULL(o.project_id, N'') AS ProjectId, ISNULL(p.descr, N'') AS Project,
       ISNULL(o.customer_id, 0) AS KlantId, ISNULL(k.name, N'') AS Klant, ISNULL(o.ref, N'') AS Referentie, ISNULL(c22.descr_l1, N'') AS Status,
       CASE WHEN o.delivery_date > '19000101' THEN CAST(o.delivery_date AS date) END AS Leverdatum,
       LTRIM(RTRIM(CONCAT(ISNULL(o.remark1, N''), N' ', ISNULL(o.remark2, N'')))) AS Opmerking,
       CAST(ISNULL(o.surplus_to_stock, 0) AS bit) AS OverschotNaarVoorraad, ISNULL(o.customer_discount, 0) AS Klantkorting, ISNULL(o.user_crea, N'') AS AangemaaktDoor,
       ISNULL(o.status, 0) AS StatusCode, ISNULL(o.remark1, N'') AS Opmerking1, ISNULL(o.remark2, N'') AS Opmerking2, ISNULL(o.contact_name, N'') AS Contactpersoon,
       ISNULL(CAST(a.txt AS nvarchar(max)), N'') AS Leveradres, CAST(ISNULL(o.fl_locked, 0) AS bit) AS Vergrendeld, CAST(ISNULL(o.fl_approved, 0) AS bit) AS Goedgekeurd,
       CAST(ISNULL(o.fl_sent, 0) AS bit) AS Verstuurd, o.ts_modif AS GewijzigdOp
FROM TALTENIX.[order] AS o
LEFT JOIN TALTENIX.txt AS a ON a.txt_id = o.project_address AND o.project_address > 0
LEFT JOIN TALTENIX.relation AS r ON r.id = o.relation_id
LEFT JOIN TALTENIX.relation AS k ON k.id = o.customer_id AND o.customer_id > 0
LEFT JOIN TALTENIX.project AS p ON p.id = o.project_id
LEFT JOIN {0}code AS c22 ON c22.code = 22 AND c22.value = o.status
WHERE o.id = @nummer;
SELECT ol.seq_nr AS SeqNr, ISNULL(ol.art_type, 0) AS ArtType, ISNULL(ol.art_id, 0) AS ArtId, ISNULL(ol.call_id, N'') AS Code,
       ISNULL(CAST(ol.descr AS nvarchar(max)), N'') AS Omschrijving, ISNULL(ol.unit, N'') AS Eenheid, ISNULL(ol.quantity, 0) AS Besteld,
       ISNULL(ol.quantity_delivered, 0) AS Geleverd, ISNULL(ol.backorder, 0) AS Backorder, ISNULL(ol.costprice, 0) AS Aankoopprijs,
       ISNULL(ol.unit_price, 0) AS Verkoopprijs, ISNULL(ol.project_id, N'') AS ProjectId,
       CASE WHEN ol.delivery_date > '19000101' THEN CAST(ol.delivery_date AS date) END AS Leverdatum,
       CAST(ISNULL(ol.transfer_type, 0) AS int) AS Doorgeboekt, ISNULL(ol.transfer_id, N'') AS DoorgeboektNaar,
       ISNULL(ol.location_id, 0) AS Locatie, ISNULL(ol.position, N'') AS Positie,
       ISNULL(ol.catalog_price, 0) AS Catalogusprijs, ISNULL(ol.discount, 0) AS Korting, ISNULL(ol.ref_supplier, N'') AS RefLeverancier,
       ISNULL(ol.comment, N'') AS Opmerking, ISNULL(ol.target, 0) AS Doel,
       ISNULL((SELECT CASE WHEN ISNULL(m.fl_useweight, 0) <> 0 THEN ISNULL(m.weight, 0) ELSE 0 END FROM TALTENIX.material AS m
               WHERE m.id = ol.art_id AND ISNULL(ol.art_type, 1) = 1), 0) AS GewichtPerEenheid
FROM TALTENIX.order_line AS ol WHERE ol.invoice_id = @nummer ORDER BY ol.seq_nr;", _db.Sys)
            Using connectie = Await _db.OpenAsync
                ' The header must be read before the lines because the reader returns result sets
                ' in batch order.
                Using resultaat = Await connectie.QueryMultipleAsync(sql, New With {.nummer = nummer})
                    Dim bestelbon = Await resultaat.ReadFirstOrDefaultAsync(Of Bestelbon)
                    ' When there is no header, the lines result is never read and the reader is
                    ' disposed with it unread.
                    If bestelbon Is Nothing Then Return Nothing
                    bestelbon.Leveradres = Adres(bestelbon.Leveradres)
                    ' ToList reads the lines before the reader is disposed.
                    bestelbon.Lijnen = (Await resultaat.ReadAsync(Of BestelLijn)()).ToList
                    Return bestelbon
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Werkt in de database bij wat er bij de levering aan de klant is gebeurd: voor de geleverde lijnen (op
        ''' ordernummer/SeqNr) worden <c>order_line.quantity_delivered</c> en <c>transfer_*</c> gezet; de bon staat in
        ''' <c>transfer_id</c>. <c>[order].fl_transfered</c> wordt gezet zodra alle lijnen doorgeboekt zijn.
        ''' <paramref name="lijnen"/> is <c>(SeqNr, Leverfactor)</c>.
        ''' </summary>
        Public Async Function GeleverdAanKlantAsync(nummer As String,
                                                    bon As String,
                                                    lijnen As IEnumerable(Of (SeqNr As Integer, Leverfactor As Double))) As Task _
            Implements IBestelbonnen.GeleverdAanKlantAsync
            ' Login is read once, so every statement in this call stamps the same user.
            Dim wie = Login
            Using cn = Await _db.OpenAsync
                ' If any statement throws, Commit is never reached and disposing the transaction
                ' rolls back the earlier line updates.
                Using transactie = cn.BeginTransaction
                    ' When lijnen is empty, no lines change, but the order-flag statement below
                    ' still runs.
                    For Each l In lijnen
                        ' Leverfactor is stored only as quantity_last_delivery. quantity_delivered
                        ' is recomputed as quantity minus backorder, so with quantity 10 and
                        ' backorder 3 it becomes 7 whatever the factor is. When the line has a
                        ' source_id, @Aantal is added to the customer line with the same article
                        ' and the lowest seq_nr in that source. For example, if seq 2 and seq 5
                        ' both match, only seq 2 changes.
                        Await cn.ExecuteAsync("
UPDATE TALTENIX.order_line SET quantity_last_delivery = @Aantal, quantity_delivered = ISNULL(quantity, 0) - ISNULL(backorder, 0), quantity_current_delivery = 0,
    transfer_type = 2, transfer_id = @bon, ts_modif = GETDATE(), user_modif = @wie
WHERE invoice_id = @nummer AND seq_nr = @SeqNr;
-- Besteld voor een orderbevestiging: die lijn telt het als geleverd (zoals TALTENIX, op artikel).
UPDATE c SET qty_delivered = ISNULL(c.qty_delivered, 0) + @Aantal, ts_modif = GETDATE(), user_modif = @wie
FROM TALTENIX.order_line_customer AS c
JOIN TALTENIX.order_line AS l ON l.invoice_id = @nummer AND l.seq_nr = @SeqNr AND ISNULL(l.source_id, N'') <> N''
WHERE c.invoice_id = l.source_id AND c.art_id = l.art_id AND c.seq_nr = (SELECT MIN(x.seq_nr) FROM TALTENIX.order_line_customer AS x WHERE x.invoice_id = l.source_id AND x.art_id = l.art_id);",
                               New With {.nummer = nummer, .bon = bon, .SeqNr = l.SeqNr, .Aantal = l.Leverfactor, .wie = wie},
                               transactie)
                    Next
                    ' The license name is read from the first system row inside the same
                    ' transaction, and it chooses the value of @velroro below.
                    Dim installatie = Await cn.ExecuteScalarAsync(Of String)($"SELECT TOP (1) ISNULL(license_name, N'') FROM {_db.Sys}[system]", Nothing, transactie)
                    ' The delivery's project is filled only if it is still empty, and a blank
                    ' order project is written as NULL. fl_transfered is set only when @velroro is
                    ' 0 and no line is left with a backorder, or untransferred with a nonzero
                    ' quantity. When the license name matches the fixed value, the flag is never
                    ' set here.
                    Await cn.ExecuteAsync("
UPDATE d SET project_id = NULLIF(LTRIM(RTRIM(ISNULL(o.project_id, N''))), N'') FROM TALTENIX.delivery AS d JOIN TALTENIX.[order] AS o ON o.id = @nummer
WHERE d.id = @bon AND ISNULL(d.project_id, N'') = N'';
UPDATE TALTENIX.[order] SET fl_transfered = 1, ts_modif = GETDATE(), user_modif = @wie
WHERE id = @nummer AND @velroro = 0 AND NOT EXISTS (SELECT 1 FROM TALTENIX.order_line WHERE invoice_id = @nummer AND ((ISNULL(transfer_type, 0) = 0 AND ISNULL(quantity, 0) <> 0) OR ISNULL(backorder, 0) <> 0));",
                               New With {.nummer = nummer, .bon = bon, .wie = wie, .velroro = If(String.Equals(installatie, "VELRORO_TECHNICS", StringComparison.OrdinalIgnoreCase), 1, 0)},
                               transactie)
                    ' Commit runs only after the line updates and both order statements have
                    ' succeeded.
                    transactie.Commit()
                End Using
            End Using
        End Function

    End Class

End Namespace
