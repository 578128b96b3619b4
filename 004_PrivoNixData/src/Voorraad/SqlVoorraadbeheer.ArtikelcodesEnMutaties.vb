' Provides two SQL Server queries for stock management, run through Dapper on connections opened
' by _db. ArtikelenOpCodeAsync resolves import codes to material articles: it normalises the
' codes, queries them in batches against three code columns, then picks one best candidate set per
' code in memory. MutatiesAsync returns stock history rows filtered by date, location, source and
' search text, newest first and capped in number.
Imports System.Runtime.InteropServices
Imports PrivoNix.Data.Infra
Imports PrivoNix.Voorraad
Imports Dapper

Namespace Voorraad
    Partial Public Class SqlVoorraadbeheer
        Implements IBeginvoorraad, IVoorraadActies, IBibliotheekMatch, IVoorraadbeheer

        ' ── IBibliotheekMatch.ArtikelenOpCodeAsync ─────────────────────────────────────────────────
        ' Zoekt artikelen op code: eerst op call_id, dan op call_id2, dan op ref.
        ' Per code telt enkel de laagste prioriteit die een treffer oplevert.

        Public Async Function ArtikelenOpCodeAsync(codes As IEnumerable(Of String)) As Task(Of Dictionary(Of String, ImportArtikel)) Implements IBeginvoorraad.ArtikelenOpCodeAsync
            Dim resultaat As New Dictionary(Of String, ImportArtikel)(StringComparer.OrdinalIgnoreCase)
            ' Null codes become empty and are dropped with blanks; duplicates differing only in
            ' case collapse, so an all-blank input returns an empty dictionary without opening a
            ' connection.
            Dim lijst = codes.Select(Function(c) If(c, "").Trim()).Where(Function(c) c <> "").Distinct(StringComparer.OrdinalIgnoreCase).ToList
            If lijst.Count = 0 Then Return resultaat

            Dim treffers As New List(Of CodeTreffer)
            Using db = Await Me._db.OpenAsync(Nothing)
                ' A missing default catalog becomes -1 at the query call, so @stam is never NULL.
                Dim stam = Await db.ExecuteScalarAsync(Of Integer?)("SELECT TOP (1) default_catalog FROM TALTENIX.[system]")
                ' Voorkeur bij meerdere kandidaten voor dezelfde code:
                '   1. In voorraad
                '   2. Stamcatalogus
                '   3. Alle kandidaten
                Const selectKop = "
SELECT t.Code, t.Prio, m.id AS Id, ISNULL(m.descr_l1, N'') AS Omschrijving, ISNULL(m.unit, N'') AS Eenheid,
       CAST(CASE WHEN EXISTS (SELECT 1 FROM TALTENIX.stock AS s WHERE s.art_id = m.id AND s.art_type = 1) THEN 1 ELSE 0 END AS bit) AS InVoorraad,
       CAST(CASE WHEN m.catalog_id = @stam THEN 1 ELSE 0 END AS bit) AS Stam
FROM ("
                ' Each material row yields one row per column that matches, so one article can
                ' appear with several Prio values; empty call_id2 and ref values, and one fixed
                ' ref value, are never matched.
                Const codeBronnen = "
    SELECT id, call_id AS Code, 1 AS Prio FROM TALTENIX.material WHERE call_id IN @deel
    UNION ALL SELECT id, call_id2, 2 FROM TALTENIX.material WHERE call_id2 IN @deel AND ISNULL(call_id2, N'') <> N''
    UNION ALL SELECT id, ref, 3 FROM TALTENIX.material WHERE ref IN @deel AND ISNULL(ref, N'') NOT IN (N'', N'0000000000000')
) AS t JOIN TALTENIX.material AS m ON m.id = t.id"
                ' Dapper expands IN @deel into one parameter per code; batches of 900 keep each
                ' command below SQL Server's limit of 2100 parameters.
                For i = 0 To lijst.Count - 1 Step 900
                    Dim deel = lijst.Skip(i).Take(900).ToList
                    treffers.AddRange(Await db.QueryAsync(Of CodeTreffer)(selectKop & codeBronnen, New With {deel, .stam = stam.GetValueOrDefault(-1)}, commandTimeout:=120))
                Next
            End Using

            ' Rows from all batches and sources are grouped per trimmed code ignoring case; the
            ' key takes the database's spelling, and the case-insensitive dictionary still finds
            ' it by the input spelling.
            For Each c In treffers.GroupBy(Function(t) t.Code.Trim, StringComparer.OrdinalIgnoreCase)
                ' Only the lowest priority found counts: a code matched by call_id2 (2) and ref
                ' (3) keeps just the Prio 2 rows.
                Dim prio = c.Where(Function(t) t.Prio = c.Min(Function(x) x.Prio)).Distinct.ToList
                ' Each narrowing applies only if it leaves candidates: in stock first, otherwise
                ' base catalog, otherwise all.
                Dim kand = If(prio.Any(Function(t) t.InVoorraad),
                              prio.Where(Function(t) t.InVoorraad).ToList,
                              If(prio.Any(Function(t) t.Stam), prio.Where(Function(t) t.Stam).ToList, prio))
                Dim ids = kand.Select(Function(t) t.Id).Distinct.ToList
                Dim eerste = kand.First
                ' With two distinct ids left, ArtId is 0 and Meerdere is 2; with one id, ArtId is
                ' that id and Meerdere is 0. Description and unit always come from the first
                ' candidate.
                resultaat(c.Key) = New ImportArtikel With {
                                    .Code = c.Key,
                                    .ArtId = If(ids.Count = 1, eerste.Id, 0),
                                    .Omschrijving = eerste.Omschrijving,
                                    .Eenheid = eerste.Eenheid,
                                    .Meerdere = If(ids.Count > 1, ids.Count, 0)}
            Next
            Return resultaat
        End Function

        ' ── IVoorraadbeheer.MutatiesAsync ──────────────────────────────────────────────────────────

        Public Async Function MutatiesAsync(f As MutatieFilter, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of VoorraadMutatieRij)) Implements IVoorraadbeheer.MutatiesAsync
            Dim zoek = If(f.Zoek, "").Trim
            ' A zero or negative maximum becomes 1 row.
            Dim max = Math.Max(1, f.Maximum)
            ' Time parts are dropped; the query adds one day to tot, so the whole end day is
            ' included.
            Dim van As Date? = f.Van?.Date
            Dim tot As Date? = f.Tot?.Date
            ' LocatieId or Bron of 0 disables that filter; begin matches codes, document and
            ' project ids by prefix, patroon matches descriptions anywhere.
            Dim v = New With {max, van, tot, f.LocatieId, f.Bron, zoek,
                              .begin = zoek & "%", .patroon = "%" & zoek & "%"}
            Dim rijen As IEnumerable(Of VoorraadMutatieRij)
            Using db = Await Me._db.OpenAsync(annuleer)
                ' Code and description prefer the stock row and fall back to material, joined only
                ' for art_type 1; ordering by id breaks ties on equal dates.
                rijen = Await db.QueryAsync(Of VoorraadMutatieRij)(New CommandDefinition(commandTimeout:=120, cancellationToken:=annuleer, commandText:="
SELECT TOP (@max) h.id AS Id, h.[date] AS Datum, ISNULL(h.source, 0) AS Bron, ISNULL(h.document_id, N'') AS Document, h.document_date AS DocumentDatum,
       ISNULL(h.location_id, 0) AS LocatieId, ISNULL(l.location, N'') AS Locatie, ISNULL(h.[position], N'') AS Plaats, ISNULL(h.quantity, 0) AS Aantal,
       ISNULL(h.current_quantity, 0) AS Daarna, ISNULL(h.costprice, 0) AS Aankoopprijs, ISNULL(r.name, N'') AS Relatie,
       ISNULL(h.project_id_source, N'') AS ProjectVan, ISNULL(h.project_id_target, N'') AS ProjectNaar, ISNULL(NULLIF(h.[user], N''), ISNULL(h.user_crea, N'')) AS Gebruiker,
       h.art_id AS ArtId, h.art_type AS ArtType,
       COALESCE(NULLIF(s.call_id, N''), NULLIF(m.call_id, N''), N'') AS Code, ISNULL(COALESCE(NULLIF(s.descr_l1, N''), m.descr_l1), N'') AS Omschrijving
FROM TALTENIX.stock_history AS h
LEFT JOIN TALTENIX.location AS l ON l.id = h.location_id
LEFT JOIN TALTENIX.relation AS r ON r.id = h.relation_id
LEFT JOIN TALTENIX.stock AS s ON s.art_id = h.art_id AND s.art_type = h.art_type
LEFT JOIN TALTENIX.material AS m ON m.id = h.art_id AND h.art_type = 1
WHERE (@van IS NULL OR h.[date] >= @van) AND (@tot IS NULL OR h.[date] < DATEADD(day, 1, @tot))
  AND (@LocatieId = 0 OR h.location_id = @LocatieId) AND (@Bron = 0 OR h.source = @Bron)
  AND (@zoek = N'' OR s.call_id LIKE @begin OR m.call_id LIKE @begin OR s.descr_l1 LIKE @patroon OR m.descr_l1 LIKE @patroon
       OR h.document_id LIKE @begin OR h.project_id_source LIKE @begin OR h.project_id_target LIKE @begin)
ORDER BY h.[date] DESC, h.id DESC", parameters:=v))
            End Using
            Return rijen.ToList
        End Function

    End Class

End Namespace
