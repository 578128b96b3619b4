' Searches projects and articles for purchase orders against the TALTENIX tables through Dapper.
' The project search runs one query on its own connection. Both article searches only build SQL
' that fills a temporary table #kandidaat with article ids, an order count and a sort key. They
' pass it to ArtikelsAsync, which wraps it with the CREATE, the priced select and the DROP, and
' runs it all as one command on one connection so the temporary table stays visible. Units are
' then translated on that same connection.
Imports PrivoNix.Documenten
Imports PrivoNix.Aankoop
Imports PrivoNix.Lijsten
Imports Dapper

Namespace Aankoop

    Partial Public Class SqlBestelbonnen
        Implements IBestelbonnen
        Implements IPrijsaanvragen
        Implements IWeergavebron

        ' Projecten zoeken: het nummer begint met <tekst>, of de omschrijving of
        ' de klant bevat <tekst>. Actieve projecten eerst.
        Public Async Function ZoekProjectenAsync(tekst As String,
                maximum As Integer, Optional annuleer As Threading.CancellationToken = Nothing) _
                As Task(Of List(Of BestelProject)) Implements IBestelbonnen.ZoekProjectenAsync

            ' An empty search makes @zoek = N'' true, so all projects match. Results are ranked
            ' active first, then id-prefix hits, then newest created. For "12", project 1203 ranks
            ' above one whose description merely contains "12".
            Dim zoek = If(tekst, "").Trim()
            Using conn = Await _db.OpenAsync(annuleer)
                Dim projecten = Await conn.QueryAsync(Of BestelProject)(New CommandDefinition("
SELECT TOP (@maximum) p.id AS Id, ISNULL(p.descr, N'') AS Omschrijving, ISNULL(r.name, N'') AS Klant,
       CAST(ISNULL(p.fl_active, 1) AS bit) AS Actief, CAST(ISNULL(p.fl_locked, 0) AS bit) AS Geblokkeerd
FROM TALTENIX.project AS p LEFT JOIN TALTENIX.relation AS r ON r.id = p.relation_id
WHERE @zoek = N'' OR p.id LIKE @begin OR p.descr LIKE @like OR r.name LIKE @like
ORDER BY CASE WHEN ISNULL(p.fl_active, 1) = 1 THEN 0 ELSE 1 END, CASE WHEN p.id LIKE @begin THEN 0 ELSE 1 END, p.ts_crea DESC, p.id DESC",
                    New With {.maximum = maximum, .zoek = zoek, .begin = zoek & "%", .[like] = "%" & zoek & "%"},
                    commandTimeout:=60, cancellationToken:=annuleer))
                Return projecten.ToList()
            End Using
        End Function

        ' Snelle artikelkeuze: bij een leeg zoekveld de artikels die het afgelopen
        ' jaar het meest bij deze leverancier besteld zijn, anders de artikels
        ' waarvan een code of referentie met het zoekveld begint.
        Public Async Function ZoekArtikelSnelAsync(tekst As String, leverancierId As Integer,
                maximum As Integer, Optional annuleer As Threading.CancellationToken = Nothing) _
                As Task(Of List(Of BestelArtikel)) Implements IBestelbonnen.ZoekArtikelSnelAsync

            Dim zoek = (If(tekst, "")).Trim()
            ' With an empty field, Keer holds how often the article appeared on this supplier's
            ' type-1 order lines in the past year. Volgorde is minus that count so an ascending
            ' sort puts 7 orders (-7) before 3 (-3). Otherwise three prefix searches get priority
            ' 1 to 3, and GROUP BY id with MIN(v) keeps each article once at its best match.
            Dim sqlKandidaat = If(zoek = "",
                "
INSERT INTO #kandidaat (id, Keer, Volgorde)
SELECT TOP (@maximum) l.art_id, COUNT(*), -COUNT(*)
FROM TALTENIX.[order] AS o INNER JOIN TALTENIX.order_line AS l ON l.invoice_id = o.id
WHERE o.relation_id = @leverancier AND l.art_type = 1 AND ISNULL(l.art_id, 0) <> 0 AND o.[date] >= DATEADD(year, -1, GETDATE())
GROUP BY l.art_id ORDER BY COUNT(*) DESC;",
                "
INSERT INTO #kandidaat (id, Keer, Volgorde)
SELECT TOP (@maximum) id, 0, MIN(v) FROM (
    SELECT TOP (@maximum) id, 1 AS v FROM TALTENIX.material WHERE call_id LIKE @begin
    UNION ALL SELECT TOP (@maximum) id, 2 FROM TALTENIX.material WHERE call_id2 LIKE @begin
    UNION ALL SELECT TOP (@maximum) id, 3 FROM TALTENIX.material WHERE ref LIKE @begin
) AS x GROUP BY id ORDER BY MIN(v);")

            Return Await ArtikelsAsync(sqlKandidaat,
                New DynamicParameters(New With {.maximum = maximum, .leverancier = leverancierId, .begin = zoek & "%"}),
                30, annuleer, leverancierId)
        End Function

        ' Tragere artikelkeuze: de referentie bij deze leverancier begint met het
        ' zoekveld, of de omschrijving bevat alle woorden van het zoekveld.
        Public Async Function ZoekArtikelTraagAsync(tekst As String, leverancierId As Integer,
                maximum As Integer, Optional annuleer As Threading.CancellationToken = Nothing) _
                As Task(Of List(Of BestelArtikel)) Implements IBestelbonnen.ZoekArtikelTraagAsync

            Dim zoek = (If(tekst, "")).Trim()
            ' Words shorter than two characters are dropped and at most five are kept. So "a b"
            ' leaves no words and returns an empty list without querying, even if a supplier
            ' reference starts with that text.
            Dim woorden = zoek.Split({" "c}, StringSplitOptions.RemoveEmptyEntries) _
                .Where(Function(w) w.Length >= 2).Take(5).ToList() ' niet te veel woorden
            If woorden.Count = 0 Then Return New List(Of BestelArtikel)()

            ' The supplier-reference prefix uses the whole trimmed text, not the separate words.
            Dim par As New DynamicParameters(New With {.maximum = maximum, .leverancier = leverancierId,
                                                      .begin = zoek & "%"})
            Dim oms As New List(Of String)()
            ' Only generated names @w0..@w4 go into the SQL text, and the words themselves travel
            ' as parameters. "rode verf" becomes descr_l1 LIKE @w0 AND descr_l1 LIKE @w1 with
            ' %rode% and %verf%, so every word must occur.
            For i = 0 To woorden.Count - 1
                par.Add($"w{i}", "%" & woorden(i) & "%")
                oms.Add($"descr_l1 LIKE @w{i}")
            Next

            ' A supplier-reference hit (5) sorts before a description hit (10). The @leverancier
            ' <> 0 test switches the reference part off when no supplier is given.
            Dim sqlKandidaat = $"
INSERT INTO #kandidaat (id, Keer, Volgorde)
SELECT TOP (@maximum) id, 0, MIN(v) FROM (
    SELECT TOP (@maximum) mat_id AS id, 5 AS v FROM TALTENIX.mat_supplier WHERE supplier_id = @leverancier AND @leverancier <> 0 AND supp_ref LIKE @begin
    UNION ALL SELECT TOP (@maximum) id, 10 FROM TALTENIX.material WHERE {String.Join(" AND ", oms)}
) AS x GROUP BY id ORDER BY MIN(v);"

            ' This search gets 90 seconds against 30 for the quick one, since its LIKE patterns
            ' start with a wildcard.
            Return Await ArtikelsAsync(sqlKandidaat, par, 90, annuleer, leverancierId)
        End Function

        ' Vult #kandidaat met de gegeven SQL en haalt die artikels op, met de prijs
        ' van deze leverancier of anders die uit de artikelfiche.
        Private Async Function ArtikelsAsync(kandidaten As String, p As DynamicParameters, timeout As Integer,
                annuleer As Threading.CancellationToken, leverancierId As Integer) As Task(Of List(Of BestelArtikel))

            ' The primary key on id would reject duplicate candidates, which is why both candidate
            ' queries group by id. OUTER APPLY takes the supplier's newest mat_supplier row by
            ' date, then seq_nr. When that row exists, all three prices come from it, otherwise
            ' from the article, and Prijsbron says which. Weight counts only when fl_useweight is
            ' set.
            Dim sql = "CREATE TABLE #kandidaat (id int PRIMARY KEY, Keer int, Volgorde int);" & kandidaten & "
SELECT m.id AS Id, 1 AS ArtType, ISNULL(m.call_id, N'') AS Code, ISNULL(m.descr_l1, N'') AS Omschrijving, ISNULL(m.unit, N'') AS Eenheid,
       CASE WHEN s.mat_id IS NOT NULL THEN ISNULL(s.catalog_price, 0) ELSE ISNULL(m.catalog_price, 0) END AS Catalogusprijs,
       CASE WHEN s.mat_id IS NOT NULL THEN ISNULL(s.discount, 0) ELSE ISNULL(m.discount, 0) END AS Korting,
       CASE WHEN s.mat_id IS NOT NULL THEN ISNULL(s.cost_price, 0) ELSE ISNULL(m.costprice, 0) END AS Aankoopprijs,
       ISNULL(s.supp_ref, N'') AS RefLeverancier, ISNULL(s.supp_descr, N'') AS OmschrijvingLeverancier,
       CASE WHEN s.mat_id IS NOT NULL THEN N'prijs van deze leverancier' ELSE N'prijs uit de artikelfiche' END AS Prijsbron,
       k.Keer AS KeerBesteld, CASE WHEN ISNULL(m.fl_useweight, 0) <> 0 THEN ISNULL(m.weight, 0) ELSE 0 END AS GewichtPerEenheid
FROM #kandidaat AS k INNER JOIN TALTENIX.material AS m ON m.id = k.id
OUTER APPLY (SELECT TOP (1) x.mat_id, x.catalog_price, x.discount, x.cost_price, x.supp_ref, x.supp_descr FROM TALTENIX.mat_supplier AS x
             WHERE x.mat_id = m.id AND x.supplier_id = @leverancier ORDER BY x.[date] DESC, x.seq_nr DESC) AS s
ORDER BY k.Volgorde, m.call_id;
DROP TABLE #kandidaat;"

            Using conn = Await _db.OpenAsync(annuleer)
                ' The whole batch runs as one command, so the temporary table exists for the
                ' insert and the select.
                Dim gevonden = Await conn.QueryAsync(Of BestelArtikel)(New CommandDefinition(sql, p, commandTimeout:=timeout, cancellationToken:=annuleer))
                Dim artikels = gevonden.ToList()

                ' De eenheden in de taal van de leverancier.
                If leverancierId <> 0 AndAlso artikels.Count > 0 Then
                    ' A missing or zero language on the relation becomes 1.
                    Dim lang = Await conn.ExecuteScalarAsync(Of Integer)(
                        "SELECT ISNULL(NULLIF(language, 0), 1) FROM TALTENIX.relation WHERE id = @leverancierId",
                        New With {.leverancierId = leverancierId})

                    If PrivoNix.Documenten.Documenttaal.OfNederlands(lang) <> 1 Then
                        ' The unit table is loaded once per call and reused for every article.
                        Dim vert = Await PrivoNix.Data.Documenten.SqlArtikelen.EenhedenAsync(conn, _db.Sys, Nothing)
                        For Each a In artikels
                            ' Each unit is converted from language 1 to the supplier's language.
                            ' The list keeps the order from ORDER BY k.Volgorde, m.call_id.
                            a.Eenheid = PrivoNix.Documenten.Documenttaal.VertaalEenheid(a.Eenheid, 1, lang, vert)
                        Next
                    End If
                End If

                Return artikels
            End Using
        End Function
    End Class

End Namespace
