' Reads purchase orders from the TALTENIX tables with Dapper in three ways: a preview of the lines
' still to deliver to a customer, a searched and filtered list, and counts per state and per
' status for a filter bar. ZoekAsync and FilterKeuzesAsync build their SQL from shared fragments
' (Basis, Kop, KeuzeSql, ZoekSql). The search text is bound as @zoek and @like in one
' DynamicParameters object, which is also passed to LijstfilterSql.Waar. Each method opens its own
' connection through _db and disposes it at the end.
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Aankoop
Imports PrivoNix.Lijsten
Imports BestelbonFilter = PrivoNix.Aankoop.BestelbonFilter
Imports PrivoNix.Data.Lijsten

Namespace Aankoop

    Partial Public Class SqlBestelbonnen
        Implements IBestelbonnen, IPrijsaanvragen, IWeergavebron

        Partial Private Class LijnRij
            Public Property Offerte As String
            Public Property OfferteLijn As Integer
            Public Property Recupel As String
            Public Property RecupelExcl As Double
            Public Property Auvibel As Double
            Public Property Bebat As Double

            Public Property Overschot As Double
            Public Property Locatie As Integer
            Public Property Positie As String
            Public Property Doorgeboekt As Integer
        End Class

        '''<summary>De van de bestelbon nog te leveren bestelbonlijnen naar de klant.</summary>
        Public Async Function NaarKlantVoorbeeldAsync(nummer As String) As Task(Of BestelbonNaarKlant) Implements IBestelbonnen.NaarKlantVoorbeeldAsync

            Using cnn = Await _db.OpenAsync
                ' De klant komt van het project of (van vóór de projecten) van de bestelbon zelf.
                Dim voorstel = Await cnn.QueryFirstOrDefaultAsync(Of BestelbonNaarKlant)("
SELECT CASE WHEN p.id IS NOT NULL THEN ISNULL(p.relation_id, 0) ELSE ISNULL(o.customer_id, 0) END AS KlantId,
       ISNULL(r.name, N'') AS Klant, LTRIM(RTRIM(ISNULL(o.project_id, N''))) AS ProjectId,
       N'Order ' + o.id + N' (' + CONVERT(nvarchar(10), o.[date], 103) + N')' AS Referentie,
       CASE WHEN p.id IS NOT NULL THEN ISNULL(p.ref_cust, N'') ELSE N'' END AS ReferentieKlant
FROM TALTENIX.[order] AS o
LEFT JOIN TALTENIX.project AS p ON p.id = o.project_id AND LTRIM(RTRIM(ISNULL(o.project_id, N''))) <> N''
LEFT JOIN TALTENIX.relation AS r ON r.id = CASE WHEN p.id IS NOT NULL THEN p.relation_id ELSE o.customer_id END
WHERE o.id = @nummer", New With {.nummer = nummer})
                ' No row means the order number is unknown, so only the error is returned, with no
                ' lines.
                If voorstel Is Nothing Then Return New BestelbonNaarKlant With {.Fout = "De bestelbon bestaat niet."}
                ' KlantId is 0 when neither the project nor the order has a customer. The error is
                ' set, but the lines are still loaded, so the preview shows them anyway.
                If voorstel.KlantId = 0 Then voorstel.Fout = "Voor welke klant? Vul op de bestelbon een project in (de klant komt mee) of maak hem vanuit een orderbevestiging."

                ' Per lijn: wat nog te leveren is aan de klant (nog niet ontvangen, niet geleverd en niet op backorder).
                voorstel.Lijnen = (Await cnn.QueryAsync(Of BestelbonKlantLijn)("
SELECT l.seq_nr AS SeqNr, ISNULL(l.art_id, 0) AS ArtId, ISNULL(l.art_type, 0) AS ArtType, ISNULL(l.call_id, N'') AS Code,
       ISNULL(CAST(l.descr AS nvarchar(max)), N'') AS Omschrijving, ISNULL(l.unit, N'') AS Eenheid,
       ISNULL(l.quantity, 0) - ISNULL(l.quantity_delivered, 0) - ISNULL(l.backorder, 0) AS Aantal,
       ISNULL(l.unit_price, 0) AS Verkoopprijs, ISNULL(l.costprice, 0) AS Kostprijs, ISNULL(l.vat_code, 0) AS BtwCode
FROM TALTENIX.order_line AS l
WHERE l.invoice_id = @nummer AND ISNULL(l.transfer_type, 0) = 0 AND ISNULL(l.quantity, 0) - ISNULL(l.quantity_delivered, 0) - ISNULL(l.backorder, 0) > 0
ORDER BY l.seq_nr", New With {.nummer = nummer})).ToList
                ' This message is only set when no earlier error exists, so the customer error
                ' takes precedence. For example, quantity 10 with 4 delivered and 6 on backorder
                ' gives 0, so that line is dropped by the query.
                If voorstel.Fout = "" AndAlso voorstel.Lijnen.Count = 0 Then voorstel.Fout = "Er is niets (meer) te leveren: alles is al ontvangen, geleverd of staat in backorder."
                Return voorstel
            End Using
        End Function

        '''<summary>De bestelbonnen naar de leveranciers op klant en afleveradres.</summary>
        Public Async Function ZoekAsync(zoek As String, filter As BestelbonFilter, max As Integer, Optional annuleer As Threading.CancellationToken = Nothing, Optional extra As Lijstfilter = Nothing) As Task(Of List(Of BestelbonKort)) Implements IBestelbonnen.ZoekAsync
            ' A null search becomes empty, so @like becomes "%%" and matches every non-null value.
            Dim zoektekst = If(zoek, "").Trim
            Dim param As New DynamicParameters(New With {.max = max, .zoek = zoektekst, .[like] = "%" & zoektekst & "%"})
            ' The to-deliver view sorts by delivery date with the earliest first; the other views
            ' sort newest first. Nummer breaks ties so the TOP cut is stable.
            Dim sortering = If(filter = BestelbonFilter.TeLeveren, "b.Leverdatum, b.Nummer", "b.Datum DESC, b.Nummer DESC")
            Dim sql As String
            ' When the extra filter needs line data, the TOP and filters run over the full Basis()
            ' query, including b.Waarde. Otherwise the TOP is taken on headers from Kop() first,
            ' and the line sums are added only for those rows.
            If NodigLijnen(extra) Then
                sql = $"
SELECT TOP (@max) * FROM ({Basis()}) AS b
WHERE {KeuzeSql(filter)}{LijstfilterSql.Waar(extra, FilterVelden, "b.Datum", param, "f", "", "b.Waarde", "b.Actief", "b.Nummer", "zoek")}{ZoekSql}
ORDER BY {sortering}
OPTION (RECOMPILE);"
            Else
                ' The outer ORDER BY is repeated because the inner one only decides which rows TOP
                ' keeps, not the output order. OPTIMIZE FOR plans for the common case of an empty
                ' search with 200 rows.
                sql = $"
SELECT b.*, {LijnKolommen}
FROM (SELECT TOP (@max) * FROM ({Kop()}) AS b
      WHERE {KeuzeOpKopSql(filter)}{LijstfilterSql.Waar(extra, FilterVelden, "b.Datum", param, "f", "", "", "b.Actief", "b.Nummer", "zoek")}{ZoekSql}
      ORDER BY {sortering}) AS b
OUTER APPLY (SELECT {LijnSommen} FROM TALTENIX.order_line AS ol WHERE ol.invoice_id = b.Nummer) AS t
ORDER BY {sortering}
OPTION (OPTIMIZE FOR (@zoek = N'', @like = N'%%', @max = 200));"
            End If

            ' The same token cancels both opening the connection and running the query; the
            ' timeout is 120 seconds.
            Using cnn = Await _db.OpenAsync(annuleer)
                Return (Await cnn.QueryAsync(Of BestelbonKort)(New CommandDefinition(sql, param, commandTimeout:=120, cancellationToken:=annuleer))).ToList
            End Using
        End Function

        ''' <summary>De toestandsopdeling voor de Filters-balk.</summary>
        Public Async Function FilterKeuzesAsync(zoek As String, filter As BestelbonFilter, extra As Lijstfilter, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of FilterKeuze)) Implements IBestelbonnen.FilterKeuzesAsync
            ' Eén #b-tussentabel voor de telling per toestand en per status.
            Dim zoektekst = If(zoek, "").Trim
            ' There is no @max here because the counts cover every matching order.
            Dim param As New DynamicParameters(New With {.zoek = zoektekst, .[like] = "%" & zoektekst & "%"})
            ' veld names the field being counted. Each branch gets its own prefix ("ft", "fs"), so
            ' any parameters added for the two branches get distinct names.
            Dim deelfilters = Function(veld As String, prefix As String) As String
                                  Return "WHERE " & KeuzeSql(filter) & LijstfilterSql.Waar(extra, FilterVelden, "b.Datum", param, prefix, veld, "b.Waarde", "b.Actief", "b.Nummer", "zoek") & ZoekSql
                              End Function

            ' #b holds the result of Basis() once, so both counting branches read it without
            ' running it twice. It is dropped at the end of the batch.
            Dim sql = $"
SELECT * INTO #b FROM ({Basis()}) AS b;
SELECT N'Toestand' AS Veld, {ToestandSql} AS Waarde, COUNT(*) AS Aantal FROM #b AS b
{deelfilters("Toestand", "ft")}
GROUP BY {ToestandSql}
UNION ALL
SELECT N'Status', b.Status, COUNT(*) FROM #b AS b
{deelfilters("Status", "fs")}
GROUP BY b.Status
OPTION (OPTIMIZE FOR (@zoek = N'', @like = N'%%'));
DROP TABLE #b;"

            Using cnn = Await _db.OpenAsync(annuleer)
                ' The results are sorted here: by field, then highest count first, then by value.
                Return (Await cnn.QueryAsync(Of FilterKeuze)(New CommandDefinition(sql, param, commandTimeout:=120, cancellationToken:=annuleer))).
                    OrderBy(Function(k) k.Veld).ThenByDescending(Function(k) k.Aantal).ThenBy(Function(k) k.Waarde).ToList
            End Using
        End Function

    End Class

End Namespace
