' Searches companies by activity-code prefixes, by prospect follow-up state, or by both. It
' returns the total match count and up to a maximum number of rows, each with address, legal form,
' linked relation, follow-up data and activities. A single SQL batch does the work: it collects
' matching ids into #ids, counts them, stores the top rows in #res, returns #res in display order,
' and lists the activities of those rows. The three result sets are read in that order and merged
' per company id into KboOnderneming objects. Whether the follow-up table exists decides which
' joins and columns the batch uses.
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports System.Threading.Tasks
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Kbo

Namespace Kbo

  Partial Public Class SqlKbo
    Implements IKbo

#Region "SqlOnderneming"

    Public Async Function OndernemingenAsync(f As KboFilter) As Task(Of KboResultaat) Implements IKbo.OndernemingenAsync
      ' Samengesteld uit meerdere queries

      ' Ondernemingen

      Dim plaatsExpr As String, straatExpr As String

      Dim dbNaam = Await DatabaseNaamAsync
      Dim ret = New KboResultaat

      ' Blank codes are dropped and duplicates after trimming removed, so " 62 " and "62" give one
      ' code. At most 1500 codes are kept, and each becomes its own SQL parameter.
      Dim codes = f.Codes.
      Where(Function(c) Not String.IsNullOrWhiteSpace(c)).
      Select(Function(c) c.Trim()).
      Distinct().
      Take(1500).ToList

      ' Null becomes "" and the value is lowercased, so "Vandaag" matches the "vandaag" case
      ' below.
      Dim opvolg = If(f.Opvolging, "").Trim.ToLowerInvariant

      ' Without a database name or any selection criterion, the result is returned empty with its
      ' default total.
      If dbNaam = "" Then Return ret
      If codes.Count = 0 AndAlso opvolg = "" Then Return ret

      Dim params = New DynamicParameters
      params.Add("versie", CShort(f.Versie))
      ' A value of 1 limits the match to main activities through (@hoofd = 0 OR a.hoofd = 1).
      params.Add("hoofd", If(f.EnkelHoofd, 1, 0))
      ' Zero or a negative maximum becomes 1, so TOP (@max) always gets a positive value.
      params.Add("max", Math.Max(1, f.Maximum))
      ' Taal 1 selects French legal-form descriptions; any other value selects Dutch.
      params.Add("taal", If(f.Taal = 1, "FR", "NL"))
      params.Add("ik", Wie)
      Dim useFr = f.Taal = 1
      ' NULLIF turns an empty name into NULL so COALESCE falls back to the other language. For
      ' example, French with gemeente_fr = '' gives gemeente_nl.
      plaatsExpr = If(useFr,
          "COALESCE(NULLIF(p.gemeente_fr, N''), p.gemeente_nl)",
          "COALESCE(NULLIF(p.gemeente_nl, N''), p.gemeente_fr)")
      straatExpr = If(useFr,
          "COALESCE(NULLIF(p.straat_fr, N''), p.straat_nl)",
          "COALESCE(NULLIF(p.straat_nl, N''), p.straat_fr)")

      Using db = Await _db.OpenAsync

        ' Table die opvolging bevat voor prospecten

        Dim bestaat = Await OpvolgingBestaatAsync(db)
        ' Without the follow-up table only "nooit" or no filter can be answered, and "nooit" then
        ' adds no condition, so every company counts as never contacted. Without codes the
        ' selection would come from that same table, so the result is then empty.
        If Not bestaat AndAlso (codes.Count = 0 OrElse (opvolg <> "" AndAlso opvolg <> "nooit")) Then Return ret

        ' Build query's

        Dim selectieSql As String
        If codes.Count > 0 Then
          Dim nace = New List(Of String)
          For i = 0 To codes.Count - 1
            ' Each code matches as a prefix: "62" is sent as the ANSI string '62%' with length 8,
            ' and the conditions are joined with OR.
            nace.Add($"a.nace LIKE @c{i}")
            params.Add($"c{i}", New DbString With {
          .Value = codes(i) & "%", .IsAnsi = True, .Length = 8})
          Next
          ' DISTINCT is needed because one company can have several matching activity rows.
          selectieSql = $"SELECT DISTINCT a.onderneming AS id INTO #ids FROM {DatabasePrefix(dbNaam)}kbo_ond_act AS a
WHERE a.versie = @versie AND (@hoofd = 0 OR a.hoofd = 1) AND ({String.Join(" OR ", nace)});"
        Else
          ' Without codes, every company in the follow-up table forms the selection.
          selectieSql = "SELECT ep.onderneming AS id INTO #ids FROM TALTENIX.erp_prospect AS ep;"
        End If

        ' The flag is true for exactly the three filters that test ep columns.
        Dim waar = Voorwaarden(f, params, opvolg = "opgevolgd" OrElse opvolg = "mijn" OrElse opvolg = "vandaag")
        Select Case opvolg
          Case "opgevolgd" : waar &= " AND ep.onderneming IS NOT NULL"
          Case "mijn" : waar &= " AND ep.wie = @ik"
          ' A company is due when its follow-up date is today or earlier and it belongs to the
          ' current user or nobody. Companies with status Klant geworden or Geen interesse are
          ' left out.
          Case "vandaag" : waar &= " AND ep.opvolgen_op <= CAST(GETDATE() AS date) AND (ep.wie = @ik OR ISNULL(ep.wie, N'') = N'') AND ep.status NOT IN (N'Klant geworden', N'Geen interesse')"
          Case "nooit" : If bestaat Then
              ' "Nooit" means the company has no contact row at all.
              waar &= " AND NOT EXISTS (SELECT 1 FROM TALTENIX.erp_prospect_contact AS c WHERE c.onderneming = p.id)"
            End If
        End Select

        ' The count query and the TOP query use the same joins, because the WHERE clause may refer
        ' to ep. The OUTER APPLY picks the newest contact, using the highest id when dates tie.
        Dim joins = If(bestaat,
        "
LEFT JOIN TALTENIX.erp_prospect AS ep ON ep.onderneming = p.id
OUTER APPLY (SELECT TOP (1) c.datum, c.uitkomst, c.notitie FROM TALTENIX.erp_prospect_contact AS c WHERE c.onderneming = p.id ORDER BY c.datum DESC, c.id DESC) AS lc", "")

        ' Without the follow-up table, typed NULLs keep the column names and types, so the
        ' ProspectRow mapping stays the same.
        Dim cols = If(bestaat,
        "ep.status AS Status, ep.wie AS Wie, ep.opvolgen_op AS OpvolgenOp, lc.datum AS LaatsteContact, lc.uitkomst AS LaatsteUitkomst, LEFT(lc.notitie, 300) AS LaatsteNotitie",
        "CAST(NULL AS nvarchar(30)) AS Status, CAST(NULL AS nvarchar(50)) AS Wie, CAST(NULL AS date) AS OpvolgenOp, CAST(NULL AS datetime) AS LaatsteContact, CAST(NULL AS nvarchar(30)) AS LaatsteUitkomst, CAST(NULL AS nvarchar(300)) AS LaatsteNotitie")

        ' This ordering uses #res aliases and puts rows without a follow-up date last. The ORDER
        ' BY inside the INTO decides which rows TOP keeps.
        Dim orderby = If(opvolg = "vandaag" OrElse opvolg = "mijn",
        "CASE WHEN OpvolgenOp IS NULL THEN 1 ELSE 0 END, OpvolgenOp, Naam",
        "Startdatum DESC, Naam")

        Dim sql As String =
$"{RelatiesSql}{selectieSql}

SELECT COUNT(*) FROM #ids AS i INNER JOIN {DatabasePrefix(dbNaam)}kbo_prospect AS p ON p.id = i.id {joins} WHERE {waar};

SELECT TOP (@max) p.id AS Id, p.naam AS Naam, p.soort AS Soort, ISNULL(rv.omschrijving, p.rechtsvorm) AS Rechtsvorm, p.startdatum AS Startdatum,
       {straatExpr} AS Straat, p.huisnr AS Huisnr, p.bus AS Bus, p.postcode AS Postcode, {plaatsExpr} AS Gemeente,
       p.website AS Website, p.email AS Email, p.tel AS Tel, p.hoofd AS Hoofd,
       rl.id AS RelatieId, rl.naam AS RelatieNaam, rl.klant AS Klant, rl.lev AS Lev, {cols}
INTO #res
FROM #ids AS i
INNER JOIN {DatabasePrefix(dbNaam)}kbo_prospect AS p ON p.id = i.id {joins}
OUTER APPLY (SELECT TOP (1) c.omschrijving FROM {DatabasePrefix(dbNaam)}kbo_code AS c WHERE c.categorie = 'JuridicalForm' AND c.code = p.rechtsvorm AND c.taal = @taal) AS rv
OUTER APPLY (SELECT TOP (1) x.id, x.naam, x.klant, x.lev FROM #rel AS x WHERE x.nr = p.id ORDER BY x.klant DESC, x.lev DESC, x.id) AS rl
WHERE {waar}
ORDER BY {If(opvolg = "vandaag" OrElse opvolg = "mijn", "CASE WHEN ep.opvolgen_op IS NULL THEN 1 ELSE 0 END, ep.opvolgen_op, p.naam", "p.startdatum DESC, p.naam")};

SELECT * FROM #res ORDER BY {orderby};

SELECT a.onderneming, a.nace, a.hoofd
FROM #res AS r INNER JOIN {DatabasePrefix(dbNaam)}kbo_ond_act AS a ON a.onderneming = r.Id AND a.versie = @versie
ORDER BY a.onderneming, a.hoofd DESC, a.nace;"

        ' The command timeout is 300 seconds.
        Using reader = Await db.QueryMultipleAsync(sql, params, , 300)

          ' Result sets are read in the order the SELECTs appear in sql: the count, the #res rows,
          ' then the activities. The SELECT INTO #res returns no set, so adding or moving a SELECT
          ' shifts these reads.
          ret.Totaal = Await reader.ReadSingleAsync(Of Integer)()
          Dim rijen = (Await reader.ReadAsync(Of ProspectRow)).ToList
          ' The lookup is keyed by company id; an id with no activities yields an empty sequence.
          Dim activiteiten = (Await reader.ReadAsync(Of (Long, String, Boolean))).ToLookup(Function(x) x.Item1)

          For Each r In rijen
            Dim act = activiteiten(r.Id).ToList
            ' A null flag counts as false.
            Dim klant = r.Klant.GetValueOrDefault <> 0
            Dim lev = r.Lev.GetValueOrDefault <> 0

            ' For example, Straat "Kerkstraat", Huisnr "12" and Bus "A" give "Kerkstraat 12 bus
            ' A"; an empty or null Bus gives "Kerkstraat 12". RelatieSoort stays empty when no
            ' relation matched.
            ret.Ondernemingen.Add(New KboOnderneming() With {
              .Id = r.Id, .Nummer = KboOnderneming.NummerVan(r.Id) _
            , .Naam = If(r.Naam, ""), .Rechtspersoon = r.Soort = 2 _
            , .Rechtsvorm = If(r.Rechtsvorm, "") _
            , .Startdatum = r.Startdatum _
            , .Straat = $"{r.Straat} {String.Join(" ", {r.Huisnr, If(r.Bus = "", "", $"bus {r.Bus}")}.Where(Function(x) x <> ""))}".Trim _
            , .Postcode = If(r.Postcode, "") _
            , .Gemeente = If(r.Gemeente, "") _
            , .Website = If(r.Website, "") _
            , .Email = If(r.Email, "") _
            , .Telefoon = If(r.Tel, "") _
            , .Hoofdactiviteit = If(r.Hoofd, "") _
            , .Activiteiten = String.Join(", ", act.Select(Function(x) x.Item2)) _
            , .AantalActiviteiten = act.Count _
            , .RelatieId = If(r.RelatieId, 0), .RelatieNaam = If(r.RelatieNaam, "") _
            , .RelatieSoort = If(r.RelatieId.HasValue, If(klant AndAlso lev, "Klant en leverancier", If(klant, "Klant", If(lev, "Leverancier", "Relatie"))), "") _
            , .Status = If(r.Status, "") _
            , .Wie = If(r.Wie, "") _
            , .OpvolgenOp = r.OpvolgenOp _
            , .LaatsteContact = r.LaatsteContact _
            , .LaatsteUitkomst = If(r.LaatsteUitkomst, "") _
            , .LaatsteNotitie = If(r.LaatsteNotitie, "") _
            })
          Next
        End Using

      End Using

      ' Early returns and a search with no matches both give an empty list.
      Return ret

    End Function

#End Region

  End Class

End Namespace
