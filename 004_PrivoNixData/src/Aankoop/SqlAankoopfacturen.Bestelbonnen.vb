' Ranks candidate purchase orders for one purchase invoice. A first query reads the invoice's
' supplier, type, net amount and project, plus one upper-cased string built from its reference and
' remark texts. A second query fetches that supplier's orders with their ordered, delivered and
' already-invoiced totals. Each order is then scored in memory, and at most twelve are returned.
' Both queries run on one connection, which is disposed when the function ends.
Imports Microsoft.Data.SqlClient


Imports System.Text.Json.Serialization

Imports Dapper

Imports UglyToad.PdfPig
Imports UglyToad.PdfPig.Content

Imports PrivoNix.Aankoop
Imports PrivoNix.Verkoop
Imports PrivoNix.Lijsten

Namespace Aankoop
Partial Public Class SqlAankoopfacturen
    Implements IAankoopfacturen, IWeergavebron

#Region "Bonnen van een factuur"

    Public Async Function BestelbonnenVoorAsync(id As Integer) As Task(Of List(Of BestelbonMatch)) Implements IAankoopfacturen.BestelbonnenVoorAsync
        ' Zoek bij deze factuur de gekoppelde en openstaande bestelbonnen van dezelfde leverancier en rangschik ze
        ' volgens bonnummer of referentie op de factuur, overeenstemmend bedrag en project.
        Using db = Await _db.OpenAsync()
            Dim parameters = New With {.id = id}

            ' When no invoice row exists, the default tuple comes back with LeverancierId 0 and
            ' Tekst Nothing. The check below returns an empty list before Tekst is ever used.
            Dim info = Await db.QueryFirstOrDefaultAsync(Of (LeverancierId As Integer, Type As Integer, Bedrag As Double, Project As String, Tekst As String))(
                "
SELECT ISNULL(p.supplier_id, 0), ISNULL(p.type, 1), ISNULL(p.total_price_excl, 0), ISNULL(p.project_id, N''),
       UPPER(CONCAT(ISNULL(p.ref, N''), N' ', ISNULL(p.remark1, N''), N' ', ISNULL(p.remark2, N''), N' ', ISNULL(p.workdoc_remark, N''), N' ',
                    ISNULL(CAST(t.txt AS nvarchar(2000)), N'')))
FROM TALTENIX.purchase AS p LEFT JOIN TALTENIX.txt AS t ON t.txt_id = p.remark AND p.remark > 0 WHERE p.id = @id", parameters)

            If info.LeverancierId = 0 Then Return New List(Of BestelbonMatch)

            ' Type 2 invoices get a negative amount, which matches the -1 factor the second query
            ' applies to type-2 invoice lines. For example, 150 becomes -150.
            Dim bedrag = If(info.Type = 2, -Math.Abs(info.Bedrag), info.Bedrag)

            ' An order is kept when it is already linked to this invoice, or when it is active and
            ' its ordered value minus the value booked on other invoices still exceeds 0.5.
            Dim resultaat = (Await db.QueryAsync(Of BestelbonMatch)(
                $"
SELECT o.id AS Bestelbon, CAST(o.[date] AS date) AS Datum, ISNULL(o.project_id, N'') AS ProjectId, ISNULL(o.project_name, N'') AS ProjectNaam,
       ISNULL(o.ref, N'') AS Referentie, ISNULL(c.descr_l1, N'') AS Status,
       ISNULL(l.Besteld, 0) AS Besteld, ISNULL(l.Geleverd, 0) AS Geleverd, ISNULL(a.Anders, 0) AS AlGefactureerd, ISNULL(a.Deze, 0) AS OpDezeFactuur,
       CAST(CASE WHEN a.Gekoppeld > 0 THEN 1 ELSE 0 END AS bit) AS Gekoppeld
FROM TALTENIX.[order] AS o
OUTER APPLY (SELECT SUM(ISNULL(ol.quantity, 0) * ISNULL(ol.costprice, 0)) AS Besteld,
                    SUM(ISNULL(ol.quantity_delivered, 0) * ISNULL(ol.costprice, 0)) AS Geleverd
             FROM TALTENIX.order_line AS ol WHERE ol.invoice_id = o.id) AS l
OUTER APPLY (SELECT SUM(CASE WHEN pol.purchase_id <> @id THEN CASE WHEN ISNULL(p.type, 1) = 2 THEN -1 ELSE 1 END * ISNULL(pol.quantity_to_book, 0) * ISNULL(pol.costprice, 0) END) AS Anders,
                    SUM(CASE WHEN pol.purchase_id = @id THEN CASE WHEN ISNULL(p.type, 1) = 2 THEN -1 ELSE 1 END * ISNULL(pol.quantity_to_book, 0) * ISNULL(pol.costprice, 0) END) AS Deze,
                    SUM(CASE WHEN pol.purchase_id = @id THEN 1 ELSE 0 END) AS Gekoppeld
             FROM TALTENIX.purchase_order_line AS pol INNER JOIN TALTENIX.purchase AS p ON p.id = pol.purchase_id
             WHERE pol.invoice_id = o.id) AS a
LEFT JOIN {_db.Sys}code AS c ON c.code = 22 AND c.value = o.status
WHERE o.relation_id = @lev
  AND (a.Gekoppeld > 0 OR (ISNULL(o.fl_active, 0) <> 0 AND ISNULL(l.Besteld, 0) - ISNULL(a.Anders, 0) > 0.5))
ORDER BY o.[date] DESC",
                New With {.id = id, .lev = info.LeverancierId})).ToList

            For Each m In resultaat
                m.FactuurExcl = bedrag

                If m.Gekoppeld Then
                    ' Unlinked orders can reach at most 60+40+40+15 = 155 points, so a score of
                    ' 1000 keeps linked orders on top.
                    m.Score = 1000 : m.Reden = "Gekoppeld"
                Else
                    Dim redenen As New List(Of String)

                    ' The three-character minimum stops very short numbers from matching by
                    ' chance. Contains is case-sensitive, so the trimmed value is upper-cased to
                    ' match the text that SQL already upper-cased.
                    If m.Bestelbon.Trim.Length >= 3 AndAlso info.Tekst.Contains(m.Bestelbon.Trim.ToUpperInvariant) Then m.Score += 60 : redenen.Add("bonnummer op de factuur")
                    If m.Referentie.Trim.Length >= 3 AndAlso info.Tekst.Contains(m.Referentie.Trim.ToUpperInvariant) Then m.Score += 40 : redenen.Add("referentie op de factuur")

                    ' The tolerance is 2% of the amount, but never below 1. An amount of 200 gives
                    ' 4, and an amount of 30 gives 1.
                    Dim margeOnbekend = Math.Max(1.0, Math.Abs(bedrag) * 0.02)

                    ' Only the first matching branch scores. The last branch applies only to
                    ' positive amounts within the open remainder, and it adds 5 points without a
                    ' reason.
                    If Math.Abs(m.OpenGeleverd - bedrag) <= margeOnbekend AndAlso m.Geleverd > 0.005 Then
                        m.Score += 40 : redenen.Add("bedrag = geleverd, nog niet gefactureerd")
                    ElseIf Math.Abs(m.Besteld - m.AlGefactureerd - bedrag) <= margeOnbekend Then
                        m.Score += 30 : redenen.Add("bedrag = nog te factureren")
                    ElseIf bedrag > 0 AndAlso bedrag <= m.Besteld - m.AlGefactureerd + margeOnbekend Then
                        m.Score += 5
                    End If

                    ' An empty invoice project is skipped, so orders with an empty ProjectId never
                    ' count as the same project.
                    If info.Project <> "" AndAlso m.ProjectId = info.Project Then m.Score += 15 : redenen.Add("zelfde project")

                    m.Reden = String.Join(", ", redenen)
                End If
            Next

            ' Orders with equal scores are ordered newest first.
            Return resultaat.OrderByDescending(Function(m) m.Score).ThenByDescending(Function(m) m.Datum).Take(12).ToList
        End Using
    End Function

#End Region

End Class
End Namespace
