' Links a purchase order (bestelbon) to a purchase invoice in one transaction and returns an empty
' string on success or a Dutch message for the first check that fails. It reads the invoice and
' order headers, then rejects unknown orders, orders from another supplier, orders already linked
' to this invoice, and orders whose project is locked. Surviving orders have their lines copied
' into purchase_order_line, and their project, customer and work document are copied onto the
' invoice. Every early return skips Commit, so disposing the transaction rolls back the
' uncommitted work.
Imports PrivoNix.OrderBeheer
Imports Dapper

Namespace Aankoop
Partial Public Class SqlAankoopfacturen

    Public Async Function KoppelBestelbonAsync(id As Integer, bestelbon As String, aantallenInvullen As Boolean) As Threading.Tasks.Task(Of String) Implements Erp.Aankoop.IAankoopfacturen.KoppelBestelbonAsync
        ' A null order number becomes an empty string, and the trimmed value is used both as query
        ' parameter and in every message.
        Dim TrimmedOrderNumber = If(bestelbon, "").Trim

        Using Connection = Await _db.OpenAsync
            Using Transaction = Connection.BeginTransaction

                'Bepaal leverancier en type van factuur
                Dim PurchaseHeader = Await Connection.QueryFirstOrDefaultAsync(Of (Leverancier As Integer, Type As Integer)) _
         ("SELECT ISNULL(supplier_id, 0), ISNULL(type, 1) FROM TALTENIX.purchase WITH (UPDLOCK) WHERE id = @id",
         New With {.id = id}, Transaction)

                'Bepaal alle gegevens van de bestelbon 
                Dim OrderHeader = Await Connection.QueryFirstOrDefaultAsync(Of (Leverancier As Integer, Project As String, Klant As Integer, Werkbon As String)) _
         ("SELECT ISNULL(relation_id, 0), ISNULL(project_id, N''), ISNULL(customer_id, 0), ISNULL(workdoc_id, N'') FROM TALTENIX.[order] WHERE id = @bon",
         New With {.bon = TrimmedOrderNumber}, Transaction)

                ' When no order row exists, QueryFirstOrDefaultAsync yields a default tuple with
                ' Project Nothing; a found row always has a non-null Project because of ISNULL.
                If OrderHeader.Project Is Nothing Then
                    Return $"Bestelbon {TrimmedOrderNumber} bestaat niet."
                End If

                'Als factuur gekoppeld is aan specifieke leverancier, moet de bestelbon hiervan zijn.
                If PurchaseHeader.Leverancier <> 0 AndAlso OrderHeader.Leverancier <> PurchaseHeader.Leverancier Then
                    Return $"Bestelbon {TrimmedOrderNumber} is van een andere leverancier."
                End If

                ' purchase_order_line.invoice_id holds the order number, so any existing line for
                ' this invoice and order means the order is already linked.
                If Await Connection.ExecuteScalarAsync(Of Integer) _
        ("SELECT COUNT(*) FROM TALTENIX.purchase_order_line WHERE purchase_id = @id AND invoice_id = @bon",
         New With {.id = id, .bon = TrimmedOrderNumber}, Transaction) > 0 Then
                    Return $"Bestelbon {TrimmedOrderNumber} is al gekoppeld aan deze factuur."
                End If

                ' An order without a project skips the lock check entirely.
                If OrderHeader.Project <> "" AndAlso
           Await Connection.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM TALTENIX.project WHERE id = @p AND ISNULL(fl_locked, 0) <> 0", New With {.p = OrderHeader.Project}, Transaction) > 0 Then
                    Return $"Project {OrderHeader.Project} van de bestelbon is vergrendeld."
                End If

                'Voeg de order_line gegevens toe die in purchase_order_line staan, voorzover ze nog niet op de factuur staan
                Dim columns = Await Connection.QueryAsync(Of String) _
    ("
SELECT c.name FROM sys.columns AS c
WHERE c.object_id = OBJECT_ID(N'TALTENIX.order_line') AND c.is_computed = 0
  AND c.name IN (SELECT name FROM sys.columns WHERE object_id = OBJECT_ID(N'TALTENIX.purchase_order_line') AND is_computed = 0 AND is_identity = 0)",
     transaction:=Transaction)

                ' Only columns that exist in both tables, are not computed and are not identity in
                ' the target are candidates; names in NietKopieren are removed case-insensitively.
                Dim CopiedColumns As List(Of String) = columns.Where(Function(k) Not NietKopieren.Contains(k, StringComparer.OrdinalIgnoreCase)).ToList

                ' For type 2 invoices, columns whose names start with "decimal" are filled from
                ' the order line's orderprice column instead of their own value.
                Dim UseAbsoluteQuantities = PurchaseHeader.Type = 2
                Dim Formatter = Function(k As String) ", " & If(UseAbsoluteQuantities AndAlso k.StartsWithI("decimal"), "orderprice", $"ol.[{k}]")

                ' Booked quantity is delivered minus net invoiced, floored at 0. Credit notes
                ' (type 2) count negative: invoiced 5 and credited 2 gives 3, so delivered 10
                ' books 7; invoiced 12 books 0.
                Dim teBoekenAantalSql = If(aantallenInvullen,
                    "CASE WHEN ISNULL(ol.quantity_delivered, 0) - ISNULL(x.Gefactureerd, 0) > 0 THEN ISNULL(ol.quantity_delivered, 0) - ISNULL(x.Gefactureerd, 0) ELSE 0 END",
                    "0")

                'Geef regels nieuwe volgnummers
                Dim seq = Await Connection.ExecuteScalarAsync(Of Integer) _
        ("SELECT ISNULL(MAX(seq_nr), 0) FROM TALTENIX.purchase_order_line WITH (UPDLOCK, HOLDLOCK) WHERE purchase_id = @id",
         New With {.id = id}, Transaction)

                ' New seq_nr values continue after the invoice's current maximum in order-line
                ' order: maximum 7 and three order lines give 8, 9 and 10. Zero inserted rows
                ' means the order has no lines.
                If Await Connection.ExecuteAsync _
        ($"
INSERT INTO TALTENIX.purchase_order_line (purchase_id, seq_nr, invoice_id, order_seq_nr, quantity_to_book, orderprice, [type]{String.Concat(CopiedColumns.Select(Function(k) $", [{k}]"))})
SELECT @id, @seq + ROW_NUMBER() OVER (ORDER BY ol.seq_nr), ol.invoice_id, ol.seq_nr, {teBoekenAantalSql}, ISNULL(ol.costprice, 0), @soort{String.Concat(CopiedColumns.Select(Formatter))}
FROM TALTENIX.order_line AS ol
OUTER APPLY (SELECT SUM(CASE WHEN ISNULL(p.type, 1) = 2 THEN -1 ELSE 1 END * ISNULL(pol.quantity_to_book, 0)) AS Gefactureerd
             FROM TALTENIX.purchase_order_line AS pol INNER JOIN TALTENIX.purchase AS p ON p.id = pol.purchase_id
             WHERE pol.invoice_id = ol.invoice_id AND pol.order_seq_nr = ol.seq_nr) AS x
WHERE ol.invoice_id = @bon
ORDER BY ol.seq_nr",
        New With {.id = id, .seq = seq, .bon = TrimmedOrderNumber, .soort = PurchaseHeader.Type}, transaction:=Transaction) = 0 Then
                    Return $"Bestelbon {TrimmedOrderNumber} heeft geen regels."
                End If

                'Koppel bestelbon met factuur
                Await Connection.ExecuteAsync _
        ("
UPDATE p SET project_id = CASE WHEN @project <> N'' THEN @project ELSE p.project_id END,
             project_name = CASE WHEN @project <> N'' THEN ISNULL((SELECT descr FROM TALTENIX.project WHERE id = @project), p.project_name) ELSE p.project_name END,
             customer_id = CASE WHEN @klant <> 0 THEN @klant ELSE p.customer_id END,
             workdoc_id = CASE WHEN @werkbon <> N'' THEN @werkbon ELSE p.workdoc_id END,
             ts_modif = GETDATE(), user_modif = @wie
FROM TALTENIX.purchase AS p WHERE p.id = @id",
         New With {.id = id, .project = OrderHeader.Project, .klant = OrderHeader.Klant, .werkbon = OrderHeader.Werkbon, .wie = Login}, transaction:=Transaction)

                ' The update above overwrites project, customer and work document only with
                ' non-empty order values and otherwise keeps the invoice's own; project_name falls
                ' back to the current name when the project id is not found.
                Transaction.Commit()
            End Using
        End Using

        ' An empty string signals success to the caller.
        Return ""
    End Function

End Class
End Namespace
