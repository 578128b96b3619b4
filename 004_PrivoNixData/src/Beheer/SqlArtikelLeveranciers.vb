' Manages the suppliers of an article in the TALTENIX tables and keeps the article's prices in
' line with them. Each public edit (preferred supplier, price-follow mode, save, delete) runs
' through InTransactieAsync. That method runs the edit, then VolgArtikelsAsync, and commits both
' together or neither. PrijzenBijwerkenAsync refreshes a whole supplier against one catalogue and
' shares VolgArtikelsAsync with the single-article edits. It relies on the #lev temp table, which
' VolgArtikelsAsync reads when artikelId is 0. The other methods only read: LeesAsync reads an
' article's supplier list, CatalogiAsync the catalogue choices, and CatalogusArtikelAsync one
' catalogue item.
Imports Microsoft.Data.SqlClient
Imports Dapper
Imports PrivoNix.Beheer
Imports PrivoNix.Relaties

Namespace Beheer
    Public Class SqlArtikelLeveranciers
        Implements PrivoNix.Beheer.IArtikelLeveranciers

        Private ReadOnly _db As TaltenixDatabase
        Public Sub New(db As TaltenixDatabase)
            _db = db
        End Sub

        ''' <summary>
        ''' User name written to user_modif, cut to its first 15 characters; a null Gebruiker
        ''' becomes an empty string.
        ''' </summary>
        Private ReadOnly Property Wie As String
            Get
                Dim w = If(_db.Gebruiker, "")
                Return If(w.Length <= 15, w, w.Substring(0, 15))
            End Get
        End Property

        ''' <summary>
        ''' Same cut as Wie for any text: null becomes "", and longer text keeps only its first n
        ''' characters.
        ''' </summary>
        Private Shared Function Kort(s As String, n As Integer) As String
            s = If(s, "")
            Return If(s.Length <= n, s, s.Substring(0, n))
        End Function

        ''' <summary>
        ''' One row read by VolgArtikelsAsync: the material's current bruto, discount, cost and
        ''' three sales prices, next to the target values (Nieuw*) that the price-follow rule
        ''' computes for it.
        ''' </summary>
        Private Class Volgrij
            Public Property Id As Integer
            Public Property Code As String
            Public Property Omschrijving As String
            Public Property Bruto As Double
            Public Property Korting As Double
            Public Property Kost As Double
            Public Property V1 As Double
            Public Property V2 As Double
            Public Property V3 As Double
            Public Property NieuwBruto As Double
            Public Property NieuwKorting As Double
            Public Property NieuwKost As Double
        End Class

        ''' <summary>
        ''' Makes the given supplier the article's preferred one, then follows prices. With
        ''' price_type 1 the material then takes over that supplier's bruto, discount and cost.
        ''' </summary>
        Public Async Function VoorkeurAsync(artikelId As Integer, leverancierId As Integer, verkoopMee As Boolean) As Task(Of BewaarResultaat) Implements IArtikelLeveranciers.VoorkeurAsync
            Return Await InTransactieAsync(artikelId, verkoopMee,
                Async Function(conn, tx)
                    Await conn.ExecuteAsync("UPDATE TALTENIX.material SET supplier_id = @leverancierId, ts_modif = GETDATE(), user_modif = @wie WHERE id = @artikelId", New With {.artikelId = artikelId, .leverancierId = leverancierId, .wie = Wie}, tx)
                    Return ""
                End Function)
        End Function

        ''' <summary>
        ''' Stores the follow mode as its integer value in price_type. Only 1 (preferred supplier)
        ''' and 2 (average cost) are acted on by VolgArtikelsAsync.
        ''' </summary>
        Public Async Function PrijsvolgingAsync(artikelId As Integer, volging As Prijsvolging, verkoopMee As Boolean) As Task(Of BewaarResultaat) Implements IArtikelLeveranciers.PrijsvolgingAsync
            Return Await InTransactieAsync(artikelId, verkoopMee,
                Async Function(conn, tx)
                    Await conn.ExecuteAsync("UPDATE TALTENIX.material SET price_type = @volging, ts_modif = GETDATE(), user_modif = @wie WHERE id = @artikelId", New With {.artikelId = artikelId, .volging = CInt(volging), .wie = Wie}, tx)
                    Return ""
                End Function)
        End Function

        ' Voert de actie uit in een transactie en volgt daarna de prijzen van het artikel.
        Private Async Function InTransactieAsync(artikelId As Integer, verkoopMee As Boolean, actie As Func(Of SqlConnection, SqlTransaction, Task(Of String))) As Task(Of BewaarResultaat)
            ' Any exception, from the edit, the price follow or the commit, is returned as Fout
            ' instead of being thrown. The uncommitted transaction is then discarded by its Using
            ' block.
            Try
                Using conn = Await _db.OpenAsync
                    Using tx = conn.BeginTransaction
                        Dim fout = Await actie(conn, tx)
                        ' The edit signals a validation error by returning a non-empty string.
                        ' Nothing it wrote is kept, and prices are not followed.
                        If fout <> "" Then
                            tx.Rollback()
                            Return New BewaarResultaat With {.Id = artikelId, .Fout = fout}
                        End If
                        ' Runs inside the same transaction, so the price follow sees the edit just
                        ' made. leverancierId 0 is harmless here because a non-zero artikelId
                        ' never adds the supplier filter.
                        Dim volgprijzen = Await VolgArtikelsAsync(conn, tx, artikelId, 0, verkoopMee)
                        tx.Commit()
                        ' Only the first change is reported. With a single artikelId there is at
                        ' most one row per follow mode.
                        Return New BewaarResultaat With {.Id = artikelId, .Melding = If(volgprijzen.Count > 0, VertaalFuncties.VtF($"Prijs gevolgd: kostprijs {volgprijzen(0).OudeKost:0.00} → {volgprijzen(0).NieuweKost:0.00}."), "")}
                    End Using
                End Using
            Catch ex As Exception
                Return New BewaarResultaat With {.Id = artikelId, .Fout = ex.Message}
            End Try
        End Function

        ' Prijsvolging voor één artikel of een hele leverancier (artikelId = 0): bruto,
        ' korting en kost van het materiaal worden bijgewerkt naar die van de
        ' voorkeursleverancier (of naar de gemiddelde kostprijs), en met verkoopMee
        ' schalen de verkoopprijzen mee met de nieuwe kost. Geeft alle gewijzigde
        ' artikelen terug.
        Private Async Function VolgArtikelsAsync(conn As SqlConnection, tx As SqlTransaction, artikelId As Integer, leverancierId As Integer, verkoopMee As Boolean) As Task(Of List(Of Prijswijziging))
            ' With artikelId 0 the set of articles comes from #lev. #lev must already exist on
            ' this connection, which only PrijzenBijwerkenAsync ensures.
            Dim filter = If(artikelId <> 0, "m.id = @artikelId", "m.id IN (SELECT mat_id FROM #lev)")
            ' The supplier filter applies only to the price_type 1 branch below. Price_type 2
            ' articles in #lev are followed whatever their preferred supplier is.
            Dim f2 = If(artikelId <> 0, filter, filter & " AND m.supplier_id = @lev")
            Dim params As Object = New With {.artikelId = artikelId, .lev = leverancierId}
            Dim sel = "m.id AS Id, LTRIM(RTRIM(ISNULL(m.call_id, N''))) AS Code, ISNULL(m.descr_l1, N'') AS Omschrijving,
       ISNULL(m.catalog_price, 0) AS Bruto, ISNULL(m.discount, 0) AS Korting, ISNULL(m.costprice, 0) AS Kost,
       ISNULL(m.sales_price_1, 0) AS V1, ISNULL(m.sales_price_2, 0) AS V2, ISNULL(m.sales_price_3, 0) AS V3"
            ' First branch (price_type 1): the targets are the preferred supplier's mat_supplier
            ' row. Second branch (price_type 2): cost and bruto both become the average of the
            ' non-zero supplier costs, with discount 0, and articles without any non-zero cost
            ' drop out because a.gem is NULL.
            Dim rijen = (Await conn.QueryAsync(Of Volgrij)(String.Format("
SELECT {0}, ISNULL(s.catalog_price, 0) AS NieuwBruto, ISNULL(s.discount, 0) AS NieuwKorting, ISNULL(s.cost_price, 0) AS NieuwKost
FROM TALTENIX.material AS m
JOIN TALTENIX.mat_supplier AS s ON s.mat_id = m.id AND s.supplier_id = m.supplier_id
WHERE {1} AND m.price_type = 1
UNION ALL
SELECT {2}, a.gem, 0, a.gem
FROM TALTENIX.material AS m
CROSS APPLY (SELECT AVG(x.cost_price) AS gem FROM TALTENIX.mat_supplier AS x WHERE x.mat_id = m.id AND x.cost_price <> 0) AS a
WHERE {3} AND m.price_type = 2 AND a.gem IS NOT NULL",
                    sel, f2, sel, filter),
                    params, tx, commandTimeout:=120)).ToList()
            ' De wijzigingen gezamenlijk hieronder uitvoeren:
            Dim wijzigingen As New List(Of Prijswijziging)
            ' Collects all updates so they can be bulk-copied and applied in one set-based UPDATE,
            ' instead of one statement per article.
            Dim volgTabel As New DataTable()
            For Each kol As String In {"id", "bruto", "korting", "kost", "v1", "v2", "v3"}
                volgTabel.Columns.Add(kol, If(kol = "id", GetType(Integer), GetType(Double)))
            Next
            ' Prices count as equal within 0.00005, so float noise does not trigger a change. An
            ' article whose bruto, discount and cost all match its targets is skipped entirely.
            Dim gelijk As Func(Of Double, Double, Boolean) = Function(a, b) Math.Abs(a - b) < 0.00005
            For Each r In rijen
                If gelijk(r.Bruto, r.NieuwBruto) AndAlso gelijk(r.Korting, r.NieuwKorting) AndAlso gelijk(r.Kost, r.NieuwKost) Then Continue For
                ' Sales prices keep their margin ratio to cost. For example, old cost 10, new cost
                ' 12 and V1 20 give 12 * (20 / 10) = 24. A price is left as is when verkoopMee is
                ' off, the old cost is 0 or the price itself is 0.
                Dim verschaal As Func(Of Double, Double) =
                    Function(v) If(verkoopMee AndAlso r.Kost <> 0 AndAlso v <> 0, Math.Round(r.NieuwKost * (v / r.Kost), 4), v)
                Dim v1 = verschaal(r.V1), v2 = verschaal(r.V2), v3 = verschaal(r.V3)
                volgTabel.Rows.Add(r.Id, r.NieuwBruto, r.NieuwKorting, r.NieuwKost, v1, v2, v3)
                ' Only V1 is reported as the sales price; V2 and V3 are written but not returned.
                wijzigingen.Add(New Prijswijziging With {.ArtikelId = r.Id, .Code = r.Code, .Omschrijving = r.Omschrijving, .OudeKost = r.Kost, .NieuweKost = r.NieuwKost, .OudeVerkoop = r.V1, .NieuweVerkoop = v1})
            Next
            ' Nothing to write; the empty list is returned and no temp table is created.
            If volgTabel.Rows.Count = 0 Then Return wijzigingen
            ' id is the primary key, so each article may appear only once in volgTabel.
            Await conn.ExecuteAsync("CREATE TABLE #volg (id int NOT NULL PRIMARY KEY, bruto float, korting float, kost float, v1 float, v2 float, v3 float)", transaction:=tx)
            ' The bulk copy takes the open transaction, so its rows in #volg roll back with
            ' everything else.
            Using bulk As New SqlBulkCopy(conn, SqlBulkCopyOptions.Default, tx)
                bulk.DestinationTableName = "#volg"
                bulk.BulkCopyTimeout = 300
                Await bulk.WriteToServerAsync(volgTabel)
            End Using
            ' Besides the prices, the material's date is set to today. #volg is dropped in the
            ' same batch so that a later call on this connection can create it again.
            Await conn.ExecuteAsync("
UPDATE m SET catalog_price = v.bruto, discount = v.korting, costprice = v.kost, sales_price_1 = v.v1, sales_price_2 = v.v2, sales_price_3 = v.v3,
       date = CAST(GETDATE() AS date), ts_modif = GETDATE(), user_modif = @wie
FROM TALTENIX.material AS m JOIN #volg AS v ON v.id = m.id;
DROP TABLE #volg;", New With {.wie = Wie}, tx, commandTimeout:=300)
            Return wijzigingen
        End Function

        ''' <summary>
        ''' Refreshes all articles of one supplier from a renewed catalogue in four steps and
        ''' returns counts plus the price changes. With uitvoeren False everything runs and is
        ''' counted, but is rolled back at the end. An exception propagates to the caller, and the
        ''' uncommitted transaction is discarded by its Using block.
        ''' </summary>
        Public Async Function PrijzenBijwerkenAsync(leverancierId As Integer, catalogusId As Integer, verkoopMee As Boolean, uitvoeren As Boolean) As Task(Of Prijsupdate) Implements IArtikelLeveranciers.PrijzenBijwerkenAsync
            Dim res As New Prijsupdate()
            Using conn = Await _db.OpenAsync
                Using tx = conn.BeginTransaction()
                    Dim pLev = New With {.lev = leverancierId, .cat = catalogusId, .wie = Wie}
                    ' De materialen van deze leverancier
                    Await conn.ExecuteAsync("CREATE TABLE #lev (mat_id int NOT NULL, supp_mat_id int NULL, supp_ref nvarchar(50) NULL); CREATE CLUSTERED INDEX IX_lev ON #lev (mat_id);", transaction:=tx)
                    ' Snapshot of every mat_supplier row of this supplier. Steps 2 to 4 read this
                    ' table, so links made in step 2 do not show in its supp_mat_id column.
                    Await conn.ExecuteAsync("INSERT INTO #lev (mat_id, supp_mat_id, supp_ref) SELECT mat_id, supp_mat_id, supp_ref FROM TALTENIX.mat_supplier WHERE supplier_id = @lev", pLev, tx, commandTimeout:=300)
                    ' (1) De materialen van de leverancier op de nieuwste stand uit de hernieuwde catalogus
                    res.Leveranciersprijzen = Await conn.ExecuteAsync("
UPDATE s SET catalog_price = ISNULL(m.catalog_price, 0), cost_price = ISNULL(m.costprice, 0), discount = ISNULL(m.discount, 0), date = m.date,
       ts_modif = GETDATE(), user_modif = @wie
FROM #lev AS l
JOIN TALTENIX.mat_supplier AS s ON s.mat_id = l.mat_id AND s.supplier_id = @lev
JOIN TALTENIX.material AS m ON m.id = l.supp_mat_id AND m.id <> l.mat_id
WHERE m.catalog_id = @cat
  AND (ABS(ISNULL(s.catalog_price, 0) - ISNULL(m.catalog_price, 0)) > 0.00005 OR ABS(ISNULL(s.cost_price, 0) - ISNULL(m.costprice, 0)) > 0.00005
       OR ABS(ISNULL(s.discount, 0) - ISNULL(m.discount, 0)) > 0.00005)", pLev, tx, commandTimeout:=300)
                    ' (2) Leveranciersartikelen die ook in de catalogus staan, maar niet gekoppeld zijn:
                    '     via het leveranciersartikelnummer — enkel eenduidig, ééntje per artikel. Die
                    '     worden meteen gekoppeld en bijgewerkt.
                    Dim koppels = (Await conn.QueryAsync(Of (matId As Integer, suppRef As String, aantal As Integer, catId As Integer))("
SELECT l.mat_id, LTRIM(RTRIM(l.supp_ref)), COUNT(m.id), MIN(m.id)
FROM #lev AS l JOIN TALTENIX.material AS m ON m.call_id = LTRIM(RTRIM(l.supp_ref)) AND m.catalog_id = @cat
WHERE ISNULL(l.supp_mat_id, 0) = 0 AND ISNULL(l.supp_ref, N'') <> N''
GROUP BY l.mat_id, LTRIM(RTRIM(l.supp_ref))", pLev, tx, commandTimeout:=300)).ToList()
                    ' Grouped by article and trimmed supplier code. aantal counts the catalogue
                    ' items with that code in this catalogue, so MIN(m.id) is the match itself
                    ' when aantal is 1.
                    For Each k In koppels
                        ' A code that fits more than one catalogue item is not linked; it is
                        ' reported to the caller.
                        If k.aantal > 1 Then
                            res.NietEenduidig.Add(k.suppRef)
                            Continue For
                        End If
                        Await conn.ExecuteAsync("
UPDATE s SET supp_mat_id = m.id, catalog_price = ISNULL(m.catalog_price, 0), cost_price = ISNULL(m.costprice, 0), discount = ISNULL(m.discount, 0), date = m.date,
       ts_modif = GETDATE(), user_modif = @wie
FROM TALTENIX.mat_supplier AS s JOIN TALTENIX.material AS m ON m.id = @id
WHERE s.mat_id = @matId AND s.supplier_id = @lev",
                            New With {.id = k.catId, .matId = k.matId, .lev = leverancierId, .wie = Wie}, tx)
                        ' Counted once per linked code, added to the number of rows that step 1
                        ' changed.
                        res.Leveranciersprijzen += 1
                    Next
                    ' (3) Gekoppelde leveranciersartikelen waarvan het catalogusartikel is verdwenen
                    res.NietGevonden = Await conn.ExecuteScalarAsync(Of Integer)("
SELECT COUNT(*) FROM #lev AS l
WHERE ISNULL(l.supp_mat_id, 0) <> 0 AND NOT EXISTS (SELECT 1 FROM TALTENIX.material AS m WHERE m.id = l.supp_mat_id)", pLev, tx, commandTimeout:=300)
                    ' (4) Kostprijsvolging van de artikelen van deze leverancier — afhankelijk
                    '     van verkoopMee ook met de verkoopprijzen:
                    res.Wijzigingen = Await VolgArtikelsAsync(conn, tx, 0, leverancierId, verkoopMee)
                    ' Dropped before commit or rollback, so the connection is left without #lev
                    ' either way.
                    Await conn.ExecuteAsync("DROP TABLE #lev", transaction:=tx)
                    If uitvoeren Then
                        tx.Commit()
                        res.Uitgevoerd = True
                    Else
                        ' Dry run: the counts and Wijzigingen in res describe what would have
                        ' changed, but nothing is stored.
                        tx.Rollback()
                    End If
                End Using
            End Using
            Return res
        End Function

        Public Async Function LeesAsync(artikelId As Integer) As Task(Of ArtikelLeveranciersInfo) Implements IArtikelLeveranciers.LeesAsync
            Using conn = Await _db.OpenAsync
                Return Await LeesAsync(conn, Nothing, artikelId)
            End Using
        End Function

        ''' <summary>
        ''' Shared by the public overload. tx may be Nothing when no transaction is open.
        ''' </summary>
        Private Shared Async Function LeesAsync(conn As SqlConnection, tx As SqlTransaction, artikelId As Integer) As Task(Of ArtikelLeveranciersInfo)
            ' When the article row is missing, kop keeps its default of zeros for both fields.
            Dim kop = Await conn.QuerySingleOrDefaultAsync(Of (pt As Integer, vLev As Integer))("SELECT CAST(ISNULL(price_type, 0) AS int), ISNULL(supplier_id, 0) FROM TALTENIX.material WHERE id = @artikelId", New With {.artikelId = artikelId}, tx)
            ' A supplier without a relation row is shown as "(leverancier <id>)". A link from an
            ' article to itself gives GekoppeldId 0 through the join condition t.id <> s.mat_id.
            Dim lijst = (Await conn.QueryAsync(Of ArtikelLeverancier)("
SELECT s.supplier_id AS LeverancierId, ISNULL(r.name, N'(leverancier ' + CAST(s.supplier_id AS nvarchar(12)) + N')') AS Leverancier,
       ISNULL(s.seq_nr, 0) AS Volgnr, ISNULL(s.supp_ref, N'') AS Code, ISNULL(s.supp_descr, N'') AS Omschrijving,
       ISNULL(s.catalog_price, 0) AS Brutoprijs, ISNULL(s.discount, 0) AS Korting, ISNULL(s.cost_price, 0) AS Aankoopprijs, s.date AS Datum,
       CASE WHEN t.id IS NULL THEN 0 ELSE t.id END AS GekoppeldId, ISNULL(c.descr_l1, N'') AS GekoppeldCatalogus, ISNULL(t.call_id, N'') AS GekoppeldCode
FROM TALTENIX.mat_supplier AS s
LEFT JOIN TALTENIX.relation AS r ON r.id = s.supplier_id
LEFT JOIN TALTENIX.material AS t ON t.id = s.supp_mat_id AND t.id <> s.mat_id
LEFT JOIN TALTENIX.catalog AS c ON c.id = t.catalog_id
WHERE s.mat_id = @artikelId
ORDER BY s.seq_nr, s.supplier_id", New With {.artikelId = artikelId}, tx)).ToList()
            For Each r In lijst
                r.Code = r.Code.Trim()
                ' Exactly the rows of the preferred supplier (material.supplier_id) are marked as
                ' preferred.
                r.IsVoorkeur = (r.LeverancierId = kop.vLev)
            Next
            ' price_type is clamped to the range 0 to 2 before the cast. For example, 5 becomes 2
            ' and -1 becomes 0.
            Return New ArtikelLeveranciersInfo With {.Lijst = lijst, .Prijsvolging = CType(Math.Max(0, Math.Min(2, kop.pt)), Prijsvolging), .VoorkeurId = kop.vLev}
        End Function

        ''' <summary>
        ''' One entry per catalogue, sorted by name. Its LeverancierId is the first positive
        ''' supplier_id among up to 200 materials of that catalogue, or 0 when none of them has one.
        ''' Without ORDER BY, which materials are sampled is left to the server.
        ''' </summary>
        Public Async Function CatalogiAsync() As Task(Of List(Of CatalogusKeuze)) Implements IArtikelLeveranciers.CatalogiAsync
            Using conn = Await _db.OpenAsync
                Dim sql = "
SELECT c.id AS Id, ISNULL(c.descr_l1, N'') AS Naam, ISNULL(x.supplier_id, 0) AS LeverancierId
FROM TALTENIX.catalog AS c
OUTER APPLY (SELECT TOP (1) y.supplier_id FROM (SELECT TOP (200) m.supplier_id FROM TALTENIX.material AS m {0} WHERE m.catalog_id = c.id) AS y WHERE y.supplier_id > 0) AS x
ORDER BY c.descr_l1"
                ' Eerst met de hint FORCESEEK; kan de server daarmee geen queryplan maken
                ' (fout 8622), dan opnieuw zonder die hint.

                Try
                    ' The fast attempt with a short timeout. Only error 8622 (no plan possible
                    ' with the hint) falls through to the retry; other errors propagate.
                    Return (Await conn.QueryAsync(Of CatalogusKeuze)(String.Format(sql, "WITH (FORCESEEK)"), commandTimeout:=30)).ToList()
                Catch ex As SqlException When ex.Number = 8622
                End Try

                Return (Await conn.QueryAsync(Of CatalogusKeuze)(String.Format(sql, ""), commandTimeout:=120)).ToList()
            End Using
        End Function

        ''' <summary>
        ''' Returns Nothing when no material has this id.
        ''' </summary>
        Public Async Function CatalogusArtikelAsync(id As Integer) As Task(Of CatalogusArtikel) Implements IArtikelLeveranciers.CatalogusArtikelAsync
            Using conn = Await _db.OpenAsync
                Return Await conn.QuerySingleOrDefaultAsync(Of CatalogusArtikel)("
SELECT m.id AS Id, ISNULL(m.catalog_id, 0) AS CatalogusId, ISNULL(c.descr_l1, N'') AS Catalogus, LTRIM(RTRIM(ISNULL(m.call_id, N''))) AS Code,
       ISNULL(m.descr_l1, N'') AS Omschrijving, ISNULL(m.catalog_price, 0) AS Brutoprijs, ISNULL(m.discount, 0) AS Korting,
       ISNULL(m.costprice, 0) AS Aankoopprijs, m.date AS Datum, ISNULL(m.supplier_id, 0) AS LeverancierId
FROM TALTENIX.material AS m LEFT JOIN TALTENIX.catalog AS c ON c.id = m.catalog_id WHERE m.id = @id", New With {.id = id})
            End Using
        End Function

        Public Async Function BewaarAsync(artikelId As Integer, l As ArtikelLeverancier, verkoopMee As Boolean) As Task(Of BewaarResultaat) Implements IArtikelLeveranciers.BewaarAsync
            ' Rejected before any database work; Id is not set in this result.
            If l.LeverancierId = 0 Then Return New BewaarResultaat With {.Fout = "Kies een leverancier."}
            Return Await InTransactieAsync(artikelId, verkoopMee,
                Async Function(conn, tx)
                    ' Het (bestaande) artikel eventueel aanvullen vanuit de catalogus
                    Dim bestaand = Await conn.QuerySingleOrDefaultAsync(Of (Volgnr As Integer, Supp As Integer?))("SELECT TOP (1) ISNULL(seq_nr, 0), supp_mat_id FROM TALTENIX.mat_supplier WHERE mat_id = @artikelId AND supplier_id = @lev", New With {.artikelId = artikelId, .lev = l.LeverancierId}, tx)
                    ' Decides between UPDATE and INSERT below for the pair (article, supplier).
                    Dim bestaat As Boolean = (Await conn.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM TALTENIX.mat_supplier WHERE mat_id = @artikelId AND supplier_id = @lev", New With {.artikelId = artikelId, .lev = l.LeverancierId}, tx)) > 0
                    Dim gekoppeld As CatalogusArtikel = Nothing
                    If l.GekoppeldId <> 0 Then
                        gekoppeld = Await conn.QuerySingleOrDefaultAsync(Of CatalogusArtikel)("SELECT id AS Id, LTRIM(RTRIM(ISNULL(call_id, N''))) AS Code, ISNULL(descr_l1, N'') AS Omschrijving, ISNULL(catalog_price, 0) AS Brutoprijs,
                                    ISNULL(discount, 0) AS Korting, ISNULL(costprice, 0) AS Aankoopprijs, date AS Datum FROM TALTENIX.material WHERE id = @id", New With {.id = l.GekoppeldId}, tx)
                        ' The returned message makes InTransactieAsync roll back, so nothing of
                        ' this save is stored.
                        If gekoppeld Is Nothing Then Return "Het gekoppelde artikel bestaat niet (meer)."
                    End If
                    ' Zonder gekoppeld artikel blijft alleen een koppeling naar dit artikel zelf
                    ' staan; een andere koppeling vervalt.
                    Dim koppeling As Integer? = If(l.GekoppeldId <> 0, l.GekoppeldId, If(bestaand.Supp.GetValueOrDefault() = artikelId, artikelId, CType(Nothing, Integer?)))
                    ' With a linked catalogue item, its prices always replace the entered ones,
                    ' and its code and description fill in blank input. Code and description are
                    ' trimmed and cut to 50 and 255 characters. Without a link, a zero cost is
                    ' derived from the bruto price and discount: bruto 100 with discount 25 gives
                    ' 100 * (1 - 25 / 100) = 75.
                    Dim p = New With {.artikelId = artikelId, .lev = l.LeverancierId, .supp = koppeling,
                        .code = Kort(If(gekoppeld IsNot Nothing AndAlso l.Code.Trim() = "", gekoppeld.Code, l.Code.Trim()), 50),
                        .omschr = Kort(If(gekoppeld IsNot Nothing AndAlso l.Omschrijving.Trim() = "", gekoppeld.Omschrijving, l.Omschrijving.Trim()), 255),
                        .bruto = If(gekoppeld IsNot Nothing, gekoppeld.Brutoprijs, l.Brutoprijs),
                        .korting = If(gekoppeld IsNot Nothing, gekoppeld.Korting, l.Korting),
                        .kost = If(gekoppeld IsNot Nothing, gekoppeld.Aankoopprijs, If(l.Aankoopprijs = 0 AndAlso l.Brutoprijs <> 0, l.Brutoprijs * (1 - l.Korting / 100), l.Aankoopprijs)),
                        .datum = If(gekoppeld Is Nothing, Date.Today, If(gekoppeld.Datum, Date.Today)),
                        .wie = Wie}
                    If bestaat Then
                        Await conn.ExecuteAsync("
UPDATE TALTENIX.mat_supplier SET supp_ref = @code, supp_descr = @omschr, catalog_price = @bruto, discount = @korting, cost_price = @kost, date = @datum,
       supp_mat_id = @supp, ts_modif = GETDATE(), user_modif = @wie
WHERE mat_id = @artikelId AND supplier_id = @lev", p, tx)
                    Else
                        ' A new supplier goes after the article's existing ones: seq_nr is one
                        ' more than the current maximum, or 1 for the first supplier.
                        Await conn.ExecuteAsync("
INSERT INTO TALTENIX.mat_supplier (mat_id, supplier_id, seq_nr, supp_ref, supp_descr, catalog_price, discount, cost_price, date, supp_mat_id, ts_crea, user_crea, ts_modif, user_modif)
VALUES (@artikelId, @lev, (SELECT ISNULL(MAX(seq_nr), 0) + 1 FROM TALTENIX.mat_supplier WHERE mat_id = @artikelId),
        @code, @omschr, @bruto, @korting, @kost, @datum, @supp, GETDATE(), @wie, GETDATE(), @wie)", p, tx)
                        ' The new supplier becomes preferred only when the article has none yet;
                        ' an existing preference is kept.
                        Await conn.ExecuteAsync("UPDATE TALTENIX.material SET supplier_id = @lev WHERE id = @artikelId AND ISNULL(supplier_id, 0) = 0", p, tx)
                    End If
                    Return ""
                End Function)
        End Function

        ''' <summary>
        ''' Removes one supplier row, then follows prices in the same transaction.
        ''' </summary>
        Public Async Function VerwijderAsync(artikelId As Integer, leverancierId As Integer, verkoopMee As Boolean) As Task(Of BewaarResultaat) Implements IArtikelLeveranciers.VerwijderAsync
            Return Await InTransactieAsync(artikelId, verkoopMee,
                Async Function(conn, tx)
                    Await conn.ExecuteAsync("DELETE FROM TALTENIX.mat_supplier WHERE mat_id = @artikelId AND supplier_id = @leverancierId", New With {.artikelId = artikelId, .leverancierId = leverancierId}, tx)
                    ' Only when the removed supplier was the preferred one does preference move to
                    ' the remaining supplier with the lowest seq_nr. If no supplier remains, the
                    ' EXISTS check leaves supplier_id unchanged.
                    Await conn.ExecuteAsync("
UPDATE TALTENIX.material SET supplier_id = (SELECT TOP (1) supplier_id FROM TALTENIX.mat_supplier WHERE mat_id = @artikelId ORDER BY seq_nr)
WHERE id = @artikelId AND supplier_id = @leverancierId AND EXISTS (SELECT 1 FROM TALTENIX.mat_supplier WHERE mat_id = @artikelId)", New With {.artikelId = artikelId, .leverancierId = leverancierId}, tx)
                    Return ""
                End Function)
        End Function
    End Class
End Namespace
