' Reserves stock for an order's undelivered article lines inside one transaction. The order header
' is read under an update lock. One query then gives, per line, the outstanding quantity, what the
' line already holds, a chosen stock spot and the free stock there, excluding this document's own
' reservations. A first pass totals what the order holds per article, location and position. A
' second pass tops each line up, adding into one reservation row per document and spot and writing
' the reserved total back to the line. Skipped lines only produce messages, and the commit comes
' after every line is handled.
Imports System.Threading
Imports Dapper
Imports PrivoNix.Data.Algemeen
Imports PrivoNix.Documenten

Namespace Documenten

''' <summary>
''' Orderbevestigingen — Sql source.
''' </summary>
Partial Public Class SqlOrderbevestigingen
    Implements IOrderbevestigingen, PrivoNix.Lijsten.IWeergavebron

#Region "Transacties"

    ''' <summary>
    ''' Reserveert de besteld-maar-nog-niet-geleverde artikelregels van order <paramref name="nummer"/> op de
    ''' voorraad tegen het ordernummer. Met <paramref name="enkelVrij"/> wordt enkel de vrije voorraad gereserveerd.
    ''' Geeft (aantal gereserveerde regels, meldingen, foutmelding).
    ''' </summary>
    Public Async Function ReserverenAsync(nummer As String, Optional enkelVrij As Boolean = False) As Task(Of (Integer, List(Of String), String)) Implements IOrderbevestigingen.ReserverenAsync

        Dim meldingen As New List(Of String)
        Using cn = Await _db.OpenAsync(CancellationToken.None)
            Using tr = cn.BeginTransaction()
                ' UPDLOCK keeps the header locked until the transaction ends, so concurrent
                ' reservations for the same order wait. The ISNULL wrappers make Item1 non-null
                ' whenever the row exists, so Nothing means no row.
                Dim kop = Await cn.QuerySingleOrDefaultAsync(Of (String, Integer))("SELECT LTRIM(RTRIM(ISNULL(project_id, N''))), ISNULL(relation_id, 0) FROM TALTENIX.order_customer WITH (UPDLOCK) WHERE id = @nummer", New With {nummer}, tr)
                If kop.Item1 Is Nothing Then
                    ' Returning here skips Commit, so nothing done in the transaction is
                    ' committed.
                    Return (0, meldingen, "De order bestaat niet meer.")
                End If

                ' Only lines with article type 1, a non-zero article and more than 0.0001
                ' outstanding are returned. The spot is the line's own location and position if
                ' stocked there, else a default location, else any stock row; with no stock row
                ' Locatie is Null and Vrij is 0. Al counts only when the line's reservation flag
                ' is set.
                Dim rijen = (Await cn.QueryAsync(Of ReserveerRij)("
SELECT l.seq_nr AS Volgnr, l.art_id AS ArtId, ISNULL(NULLIF(l.call_id, N''), LEFT(CAST(l.descr AS nvarchar(200)), 40)) AS Code,
       ISNULL(l.quantity, 0) - ISNULL(l.qty_delivered, 0) AS Te, CASE WHEN ISNULL(l.reservation, 0) <> 0 THEN ISNULL(l.qty_reserved, 0) ELSE 0 END AS Al,
       p.location_id AS Locatie, ISNULL(p.position, N'') AS Positie,
       ISNULL(p.qty_on_stock, 0) - ISNULL((SELECT SUM(ISNULL(r.qty_reserved, 0)) FROM TALTENIX.stock_reservation AS r
                                           WHERE r.art_id = l.art_id AND r.art_type = 1 AND r.location_id = p.location_id AND ISNULL(r.position, N'') = ISNULL(p.position, N'')
                                             AND NOT (r.doc_type = @doc AND r.doc_id = @nummer)), 0) AS Vrij
FROM TALTENIX.order_line_customer AS l
OUTER APPLY (SELECT TOP (1) s.location_id, ISNULL(s.position, N'') AS position, ISNULL(s.qty_on_stock, 0) AS qty_on_stock FROM TALTENIX.stock_location AS s
             WHERE s.art_id = l.art_id AND s.art_type = 1
             ORDER BY CASE WHEN s.location_id = l.location_id AND ISNULL(s.position, N'') = ISNULL(l.position, N'') THEN 0 WHEN ISNULL(s.fl_default, 0) <> 0 THEN 1 ELSE 2 END) AS p
WHERE l.invoice_id = @nummer AND ISNULL(l.art_type, 0) = 1 AND ISNULL(l.art_id, 0) <> 0 AND ISNULL(l.quantity, 0) - ISNULL(l.qty_delivered, 0) > 0.0001", New With {nummer, .doc = DocType}, tr)).ToList()

                Dim aantal As Integer = 0
                ' Per article, location and position: the total this order holds across its lines.
                Dim gebruikt As New Dictionary(Of String, Double)
                For Each r In rijen
                    Dim sleutel = String.Format("{0}|{1}|{2}", r.ArtId, r.Locatie, r.Positie)
                    Dim som As Double = 0
                    gebruikt.TryGetValue(sleutel, som)
                    gebruikt(sleutel) = som + r.Al
                Next
                For Each r In rijen
                    ' Vrij leaves out this order's own reservations. Example: Te 10, Vrij 4, Al 1
                    ' gives doel 4 and bij 3. A negative Vrij counts as 0. What other lines of
                    ' this order hold on the same spot is taken off Vrij.
                    Dim sleutel = String.Format("{0}|{1}|{2}", r.ArtId, r.Locatie, r.Positie)
                    Dim vrij As Double = r.Vrij - (gebruikt(sleutel) - r.Al)
                    ' Without enkelVrij the target is the full outstanding quantity, whatever is
                    ' free.
                    Dim doel As Double = If(enkelVrij, Math.Min(r.Te, Math.Max(0.0, vrij)), r.Te)
                    Dim bij As Double = doel - r.Al
                    If bij <= 0.0001 Then
                        ' The message is added only for lines that have a spot and hold nothing
                        ' yet, so already-reserved lines are skipped silently.
                        If enkelVrij AndAlso r.Locatie.HasValue AndAlso r.Al = 0.0 Then
                            meldingen.Add(String.Format("{0}: niets vrij op voorraad", r.Code))
                        End If
                        Continue For
                    End If
                    ' Without a spot Vrij is 0, so in enkelVrij mode such lines were already
                    ' skipped above; this message arises in full mode.
                    If Not r.Locatie.HasValue Then
                        meldingen.Add(String.Format("{0}: geen voorraadlocatie", r.Code))
                        Continue For
                    End If

                    ' Raising the spot's total by bij lowers vrij for later lines on that spot.
                    ' Example: Vrij 5, line A with Al 2 and Te 6, and line B with Al 0 and Te 4. A
                    ' gets vrij 5, doel 5 and bij 3, and the total becomes 5; B then gets vrij 0
                    ' and is skipped.
                    gebruikt(sleutel) += doel - r.Al
                    r.Te = doel
                    ' The relation is stored only when the order has no project. The reservation
                    ' runs for 14 days, and the position is cut to 20 characters.
                    Dim p = New With {
                        .art = r.ArtId,
                        .loc = r.Locatie.Value,
                        .pos = Left(If(r.Positie, ""), 20),
                        .proj = kop.Item1,
                        .rel = If(kop.Item1 = "", kop.Item2, 0),
                        .doc = DocType,
                        nummer,
                        bij,
                        .tot = Date.Today.AddDays(14),
                        .wie = Wie,
                        .seq = r.Volgnr,
                        .totaal = r.Te}

                    ' Reservation rows are keyed per document and spot, not per line, so lines
                    ' sharing a spot add into one row.
                    Dim geraakt = Await cn.ExecuteAsync("
UPDATE TALTENIX.stock_reservation SET qty_reserved = ISNULL(qty_reserved, 0) + @bij, date_to = @tot, ts_modif = GETDATE(), user_modif = @wie
WHERE art_id = @art AND art_type = 1 AND location_id = @loc AND ISNULL(position, N'') = @pos AND ISNULL(projectnr, N'') = @proj AND relation_id = @rel
  AND doc_type = @doc AND doc_id = @nummer", p, tr)
                    ' An update that touched no row means this document has no reservation on that
                    ' spot yet, so one is inserted.
                    If geraakt = 0 Then
                        Await cn.ExecuteAsync("
INSERT INTO TALTENIX.stock_reservation (art_id, art_type, location_id, position, projectnr, relation_id, qty_reserved, date_from, date_to, doc_type, doc_id, ts_crea, user_crea, ts_modif, user_modif)
VALUES (@art, 1, @loc, @pos, @proj, @rel, @bij, CAST(GETDATE() AS date), @tot, @doc, @nummer, GETDATE(), @wie, GETDATE(), @wie)", p, tr)
                    End If

                    ' The line's qty_reserved is set to the new total doel, not incremented, and
                    ' the line takes the chosen spot.
                    Await cn.ExecuteAsync("
UPDATE TALTENIX.order_line_customer SET reservation = 1, qty_reserved = @totaal, location_id = @loc, position = @pos, ts_modif = GETDATE(), user_modif = @wie
WHERE invoice_id = @nummer AND seq_nr = @seq", p, tr)
                    aantal += 1
                Next

                ' An exception before this point leaves every reservation and line update
                ' uncommitted.
                tr.Commit()
                ' aantal counts only lines actually topped up.
                Return (aantal, meldingen, "")
            End Using
        End Using

    End Function

#End Region


End Class
End Namespace
