' Builds the list of customer order lines that still have to be ordered, each with its candidate
' suppliers and prices. The open lines are read first. Then the suppliers stored on each line are
' read. Only lines without line-level suppliers fall back to the article's own supplier list,
' where the article's main supplier is flagged for ordering. Both supplier sets are indexed by
' lookups and attached to each line with one entry per supplier.
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Documenten
Imports PrivoNix.Lijsten
Imports System.Threading

Namespace Documenten
Partial Public Class SqlOrderbevestigingen
    Implements IOrderbevestigingen, IWeergavebron

    Public Async Function TeBestellenAsync(nummer As String) As Task(Of List(Of TeBestellenLijn)) Implements IOrderbevestigingen.TeBestellenAsync
        Using conn = Await _db.OpenAsync(CancellationToken.None)
            ' The open amount is quantity minus the AlBesteldSql expression. Lines without an
            ' article, art_type 2 lines and fully delivered lines are dropped, and so are lines
            ' whose open amount is at most 0.0001, which absorbs rounding. Example: quantity 5
            ' with 3 already ordered gives Aantal 2, while 5 with 5 ordered is excluded.
            Dim lines = Await conn.QueryAsync(Of TeBestellenLijn)($"
SELECT l.seq_nr AS Volgnr, ISNULL(l.art_type, 0) AS ArtType, ISNULL(l.art_id, 0) AS ArtId, ISNULL(l.call_id, N'') AS Code, ISNULL(CAST(l.descr AS nvarchar(max)), N'') AS Omschrijving,
       ISNULL(l.unit, N'') AS Eenheid, ISNULL(l.quantity, 0) - ({AlBesteldSql}) AS Aantal, {AlBesteldSql} AS AlBesteld, ISNULL(l.costprice, 0) AS Kostprijs,
       ISNULL(l.qty_reserved, 0) AS Gereserveerd
FROM TALTENIX.order_line_customer AS l
WHERE l.invoice_id = @nummer AND ISNULL(l.art_id, 0) <> 0 AND ISNULL(l.art_type, 0) <> 2
  AND ISNULL(l.quantity, 0) - ({AlBesteldSql}) > 0.0001 AND ISNULL(l.qty_delivered, 0) < ISNULL(l.quantity, 0)
ORDER BY l.seq_nr", New With {.nummer = nummer})

            Dim result = lines.ToList
            ' With no open lines, return the empty list before running either supplier query.
            If result.Count = 0 Then Return result

            ' The sort puts the supplier flagged fl_ToOrder first for each line, then follows
            ' supplier sequence. The first row per supplier is the one kept later, so this order
            ' matters.
            Dim suppliersPerLine = Await conn.QueryAsync(Of (Volgnr As Integer, LeverancierId As Integer, Naam As String, Kostprijs As Double, Catalogusprijs As Double, Korting As Double, Ref As String, TeBestellen As Boolean))("
SELECT s.seq_nr, s.supplier_id, ISNULL(r.name, N''), ISNULL(s.costprice, 0), ISNULL(s.catalogprice, 0), ISNULL(s.discount, 0), ISNULL(s.supplier_ref, N''), CAST(ISNULL(s.fl_ToOrder, 0) AS bit)
FROM TALTENIX.order_line_customer_supplier AS s LEFT JOIN TALTENIX.relation AS r ON r.id = s.supplier_id
WHERE s.invoice_id = @nummer AND ISNULL(s.supplier_id, 0) <> 0 ORDER BY s.seq_nr, s.fl_ToOrder DESC, s.supplier_seq_nr", New With {.nummer = nummer})

            Dim suppliersPerLineGroup = suppliersPerLine.ToLookup(Function(x) x.Volgnr)

            ' Only lines with no line-level suppliers need the article fallback. Distinct keeps
            ' repeated articles out of the IN list.
            Dim artIds = result.Where(Function(l) Not suppliersPerLineGroup.Contains(l.Volgnr)).Select(Function(l) l.ArtId).Distinct.ToList()
            ' The query is skipped when no line needs a fallback. The CASE flags and sorts the
            ' article's main supplier first.
            Dim suppliers = If(artIds.Count > 0,
                               Await conn.QueryAsync(Of (ArtId As Integer, LeverancierId As Integer, Naam As String, Kostprijs As Double, Catalogusprijs As Double, Korting As Double, Ref As String, TeBestellen As Boolean))("
SELECT s.mat_id, s.supplier_id, ISNULL(r.name, N''), ISNULL(s.cost_price, 0), ISNULL(s.catalog_price, 0), ISNULL(s.discount, 0), ISNULL(s.supp_ref, N''), CAST(CASE WHEN s.supplier_id = m.supplier_id THEN 1 ELSE 0 END AS bit)
FROM TALTENIX.mat_supplier AS s JOIN TALTENIX.material AS m ON m.id = s.mat_id LEFT JOIN TALTENIX.relation AS r ON r.id = s.supplier_id
WHERE s.mat_id IN @artikels AND ISNULL(s.supplier_id, 0) <> 0
ORDER BY s.mat_id, CASE WHEN s.supplier_id = m.supplier_id THEN 0 ELSE 1 END, s.seq_nr", New With {.artikels = artIds}),
                               Enumerable.Empty(Of (ArtId As Integer, LeverancierId As Integer, Naam As String, Kostprijs As Double, Catalogusprijs As Double, Korting As Double, Ref As String, TeBestellen As Boolean))()
                              ).ToLookup(Function(x) x.ArtId)

            For Each l In result
                If suppliersPerLineGroup.Contains(l.Volgnr) Then
                    ' Grouping and then taking First keeps one entry per supplier, in query order,
                    ' so the flagged row wins.
                    l.Leveranciers = suppliersPerLineGroup(l.Volgnr).GroupBy(Function(x) x.LeverancierId).Select(
                        Function(g) g.First()) _
                        .Select(Function(x) New LeverancierPrijs With {.Id = x.LeverancierId, .Naam = x.Naam, .Kostprijs = x.Kostprijs, .Catalogusprijs = x.Catalogusprijs, .Korting = x.Korting, .Ref = x.Ref, .TeBestellen = x.TeBestellen}).ToList
                Else
                    ' A lookup returns an empty sequence for an article with no supplier rows, so
                    ' such a line gets an empty list.
                    l.Leveranciers = suppliers(l.ArtId).GroupBy(Function(x) x.LeverancierId).Select(
                        Function(g) g.First()) _
                        .Select(Function(x) New LeverancierPrijs With {.Id = x.LeverancierId, .Naam = x.Naam, .Kostprijs = x.Kostprijs, .Catalogusprijs = x.Catalogusprijs, .Korting = x.Korting, .Ref = x.Ref, .TeBestellen = x.TeBestellen}).ToList
                End If
            Next

            Return result
        End Using
    End Function
End Class
End Namespace
