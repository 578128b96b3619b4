' Deletes purchase orders and reads order line history and price-request suppliers from the
' TALTENIX tables, using Dapper over connections opened by _db. Deletion runs as one transaction.
' It locks the order row, refuses blocked or partly received orders, releases stock reservations,
' then deletes child rows before the order itself. It reports the outcome as a message string, not
' an exception. The history query is built from filter-driven WHERE fragments joined with AND, and
' the price-request query lists each supplier row of one order with contact and status details.
Imports PrivoNix.Aankoop
Imports PrivoNix.Basis
Imports PrivoNix.Lijsten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Aankoop

    Partial Public Class SqlBestelbonnen
        Implements IBestelbonnen, IPrijsaanvragen, IWeergavebron

        ''' <summary>
        ''' Returns an empty string on success, or a Dutch message saying why nothing was deleted.
        ''' Each early Return leaves the transaction uncommitted, so disposing it rolls back and
        ''' releases the lock.
        ''' </summary>
        Public Async Function VerwijderAsync(nummer As String) As Task(Of String) Implements IBestelbonnen.VerwijderAsync
            Using connection As SqlConnection = Await _db.OpenAsync()
                Using transaction = connection.BeginTransaction()

                    ' UPDLOCK holds the order row until the transaction ends, so no other
                    ' transaction can take an update lock on it between these checks and the
                    ' delete. The constant 1 in the third column marks that a row was found: with
                    ' no row, QueryFirstOrDefaultAsync yields the default tuple, whose Item3 is 0.
                    Dim row = Await connection.QueryFirstOrDefaultAsync(Of (String, Boolean, Integer))("SELECT ISNULL(project_id, N''), CAST(ISNULL(fl_locked, 0) AS bit), 1 FROM TALTENIX.[order] WITH (UPDLOCK) WHERE id = @nummer",
                                                                                                          New With {.nummer = nummer}, transaction)

                    If row.Item3 = 0 Then
                        Return "deze bestelbon bestaat niet meer"
                    ElseIf row.Item2 Then
                        Return "deze bestelbon is in TALTENIX geblokkeerd"
                    End If

                    ' A line counts as received once it has a transfer type, a delivered quantity
                    ' or a backorder, and a single such line blocks the whole delete.
                    Dim ontvangen = Await connection.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM TALTENIX.order_line WHERE invoice_id = @nummer AND (ISNULL(transfer_type, 0) <> 0 OR ISNULL(quantity_delivered, 0) <> 0 OR ISNULL(backorder, 0) <> 0)",
                                                                                    New With {.nummer = nummer}, transaction)

                    If ontvangen > 0 Then
                        Return "er is al iets van ontvangen; die kan niet meer weg"
                    End If

                    ' Stock reservations are released only for orders whose project id is empty
                    ' after ISNULL; orders with a project skip this step.
                    If row.Item1 = "" Then
                        ' Only stock rows reserved by this order, whose article and type (1 or 3)
                        ' appear on a line of this order, are reset.
                        Await connection.ExecuteAsync("
UPDATE s SET ordered = 0, ordered_doc = N''
FROM TALTENIX.stock AS s
WHERE s.ordered_doc = @nummer
  AND EXISTS (SELECT 1 FROM TALTENIX.order_line AS l WHERE l.invoice_id = @nummer AND l.art_type IN (1, 3) AND l.art_id = s.art_id AND l.art_type = s.art_type)",
                            New With {.nummer = nummer}, transaction)

                    End If

                    ' Child rows go first (lines, suppliers, invoice links) and the order row
                    ' last, all keyed on the same number inside the transaction.
                    Await connection.ExecuteAsync("
DELETE FROM TALTENIX.order_line WHERE invoice_id = @nummer;
DELETE FROM TALTENIX.order_suppliers WHERE invoice_id = @nummer;
DELETE FROM TALTENIX.order_invoice WHERE order_id = @nummer;
DELETE FROM TALTENIX.[order] WHERE id = @nummer;",
                        New With {.nummer = nummer}, transaction)

                    ' Reached only after every check passes, so the stock reset and the deletes
                    ' take effect together.
                    transaction.Commit()
                End Using
            End Using

            ' The empty string is the success signal for the caller.
            Return ""
        End Function

        ''' <summary>
        ''' Returns at most max lines, newest order first and by line number within an order. A null
        ''' filter behaves as a default BestelHistoriekFilter.
        ''' </summary>
        Public Async Function HistoriekAsync(filter As BestelHistoriekFilter, max As Integer, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of BestelHistoriekLijn)) Implements IBestelbonnen.HistoriekAsync
            Dim f = If(filter, New BestelHistoriekFilter())

            ' WHERE-voorwaarden opbouwen als filtervoorwaarden; de datumparameters worden vergeleken
            ' met begin inclusief en eind exclusief
            Dim voorwaarden As New List(Of String) From {"1 = 1"}

            If f.EnkelActief Then
                voorwaarden.Add("ISNULL(o.fl_active, 1) <> 0")
            End If

            ' A zero or negative id leaves the supplier or status condition off; the parameter is
            ' still sent but unused.
            If f.LeverancierId > 0 Then
                voorwaarden.Add("o.relation_id = @leverancier")
            End If

            If f.StatusCode > 0 Then
                voorwaarden.Add("o.status = @status")
            End If

            ' The article text matches codes that start with it or descriptions that contain it,
            ' so "AB" finds code "AB12" and any description holding "AB".
            If f.Artikel.Trim() <> "" Then
                voorwaarden.Add("(ol.call_id LIKE @artikelBegin OR ol.descr LIKE @artikelIn)")
            End If

            If f.ProjectId.Trim() <> "" Then
                voorwaarden.Add("ol.project_id = @project")
            End If

            ' Any other Soort value adds no quantity condition. Openstaande keeps lines where
            ' current plus earlier delivered differs from ordered; for example, 10 ordered with 4
            ' delivered and 0 current stays open.
            Select Case f.Soort
                Case BestelHistoriekSoort.Openstaande
                    voorwaarden.Add("ISNULL(ol.quantity_current_delivery, 0) + ISNULL(ol.quantity_delivered, 0) <> ISNULL(ol.quantity, 0)")
                Case BestelHistoriekSoort.Bestelbonlijnen
                    voorwaarden.Add("ISNULL(ol.quantity, 0) <> 0")
                Case BestelHistoriekSoort.Ontvangsten
                    voorwaarden.Add("(ISNULL(ol.quantity_current_delivery, 0) <> 0 OR ISNULL(ol.quantity_delivered, 0) <> 0)")
            End Select

            ' Only LeverDatum selects the line delivery date; every other choice filters on the
            ' order date.
            Dim datumKolom As String = If(f.Datum = BestelHistoriekDatum.LeverDatum, "ol.delivery_date", "o.[date]")

            ' With Geen both date bounds are ignored, and a missing Van or Tot leaves that side
            ' open.
            If f.Datum <> BestelHistoriekDatum.Geen Then
                If f.Van IsNot Nothing Then
                    voorwaarden.Add(datumKolom & " >= @van")
                End If
                If f.Tot IsNot Nothing Then
                    voorwaarden.Add(datumKolom & " < @totNa")
                End If
            End If

            ' Delivery dates not after the base value come back as NULL. Gefactureerd sums
            ' quantity_to_book over purchase lines with the same order and line number. Bestemming
            ' follows the target code: 1 gives project id plus description or name, 2 the customer
            ' name, 4 the work document id, otherwise the location. Doorgeboekt takes text from
            ' code table 43 only when a transfer type is set.
            Dim sql As String = $"
SELECT TOP (@max) o.id AS Bestelbon, ol.seq_nr AS Volgnr, CAST(o.[date] AS date) AS Besteldatum,
       CASE WHEN ol.delivery_date > '19000101' THEN CAST(ol.delivery_date AS date) END AS Leverdatum,
       ISNULL(o.name, N'') AS Leverancier, ISNULL(ol.call_id, N'') AS Code, LEFT(ISNULL(ol.descr, N''), 300) AS Omschrijving,
       ISNULL(ol.quantity, 0) AS Besteld,
       ISNULL((SELECT SUM(ISNULL(pol.quantity_to_book, 0)) FROM TALTENIX.purchase_order_line AS pol
               WHERE pol.invoice_id = ol.invoice_id AND pol.order_seq_nr = ol.seq_nr), 0) AS Gefactureerd,
       ISNULL(ol.quantity_current_delivery, 0) + ISNULL(ol.quantity_delivered, 0) AS Geleverd,
       ISNULL(ol.unit, N'') AS Eenheid, ISNULL(ol.costprice, 0) AS Kostprijs, ISNULL(ol.unit_price, 0) AS Verkoopprijs,
       ISNULL(ol.reduction, 0) AS Korting, CAST(ISNULL(ol.target, 0) AS int) AS DoelCode,
       CASE ISNULL(ol.target, 0)
            WHEN 1 THEN LTRIM(ISNULL(ol.project_id, N'') + N' ' + ISNULL(NULLIF(p.descr, N''), ISNULL(p.name, N'')))
            WHEN 2 THEN ISNULL(r.name, N'')
            WHEN 4 THEN ISNULL(ol.workdoc_id, N'')
            ELSE ISNULL(l.location, N'') END AS Bestemming,
       ISNULL(ol.project_id, N'') AS ProjectId, ISNULL(ol.account, N'') AS Rekening,
       CASE WHEN ISNULL(ol.transfer_type, 0) = 0 THEN N'' ELSE LTRIM(RTRIM(ISNULL(c.descr_l1, N''))) END AS Doorgeboekt,
       ISNULL(ol.transfer_id, N'') AS DoorgeboektNaar
FROM TALTENIX.order_line AS ol
INNER JOIN TALTENIX.[order] AS o ON o.id = ol.invoice_id
LEFT JOIN TALTENIX.relation AS r ON r.id = ol.customer_id
LEFT JOIN TALTENIX.project AS p ON p.id = ol.project_id
LEFT JOIN TALTENIX.location AS l ON l.id = ol.location_id
LEFT JOIN {_db.Sys}code AS c ON c.code = 43 AND c.value = ol.transfer_type
WHERE {String.Join(" AND ", voorwaarden)}
ORDER BY o.[date] DESC, o.id DESC, ol.seq_nr"

            ' totNa is midnight of the day after Tot, so a Tot of the 10th at 14:00 becomes "< the
            ' 11th 00:00" and includes the whole 10th. van is likewise cut to its date. Missing
            ' dates fall back to Date.MinValue, but their conditions are then absent from the SQL.
            Dim args = New With {.max = max, .leverancier = f.LeverancierId, .status = f.StatusCode,
                                  .artikelBegin = f.Artikel.Trim() & "%", .artikelIn = "%" & f.Artikel.Trim() & "%",
                                  .project = f.ProjectId.Trim(),
                                  .van = If(f.Van, Date.MinValue).Date, .totNa = If(f.Tot, Date.MinValue).Date.AddDays(1)}

            Using connection = Await _db.OpenAsync()
                ' Buffered reads all rows before returning. The command may run up to 60 seconds,
                ' and annuleer cancels it.
                Dim rows = Await connection.QueryAsync(Of BestelHistoriekLijn)(New CommandDefinition(sql, args, commandTimeout:=60, flags:=CommandFlags.Buffered, cancellationToken:=annuleer))

                Return rows.ToList()
            End Using
        End Function

        ''' <summary>
        ''' Lists every supplier row of the given order, sorted by the name stored on that supplier
        ''' row.
        ''' </summary>
        Public Async Function PrijsaanvragenAsync(bestelbon As String) As Task(Of List(Of Prijsaanvraag)) Implements IPrijsaanvragen.PrijsaanvragenAsync

            Using connection = Await _db.OpenAsync()
                ' The contact join applies only when a nonzero contact sequence number is set.
                ' Email prefers the contact's address, then the relation's, with empty strings
                ' treated as missing. Status text comes trimmed from code table 22, and
                ' IsLeverancierVanBon marks the supplier that is the order's own relation.
                Dim rows = Await connection.QueryAsync(Of Prijsaanvraag)($"
SELECT s.supplier_id AS LeverancierId, ISNULL(COALESCE(r.name, s.name), N'') AS Leverancier, ISNULL(r.city, N'') AS Gemeente,
       ISNULL(s.supplier_contact_seq_nr, 0) AS ContactVolgnr, ISNULL(s.supplier_contact, N'') AS Contact,
       COALESCE(NULLIF(c.email, N''), NULLIF(r.email, N''), N'') AS Email,
       ISNULL(s.status, 0) AS Status, ISNULL(LTRIM(RTRIM(st.descr_l1)), N'') AS StatusTekst,
       s.date_sent AS Verstuurd, s.date_received AS Ontvangen, ISNULL(s.remark, N'') AS Opmerking,
       CAST(CASE WHEN o.relation_id = s.supplier_id THEN 1 ELSE 0 END AS bit) AS IsLeverancierVanBon
FROM TALTENIX.order_suppliers AS s
JOIN TALTENIX.[order] AS o ON o.id = s.invoice_id
LEFT JOIN TALTENIX.relation AS r ON r.id = s.supplier_id
LEFT JOIN TALTENIX.relation_contact AS c ON c.relation_id = s.supplier_id AND c.seq_nr = s.supplier_contact_seq_nr AND ISNULL(s.supplier_contact_seq_nr, 0) <> 0
LEFT JOIN {_db.Sys}code AS st ON st.code = 22 AND st.value = s.status
WHERE s.invoice_id = @bestelbon
ORDER BY s.name",
                                                                                    New With {.bestelbon = bestelbon})

                Return rows.ToList()
            End Using
        End Function

    End Class

End Namespace
