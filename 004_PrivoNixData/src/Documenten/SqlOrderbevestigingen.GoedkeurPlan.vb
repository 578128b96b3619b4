' Builds an approval plan for a quote. It reads the quote header and lines, then fetches the
' approval flag, the total, a customer email, the applicant status, any order confirmation and any
' work preparation. For each material it also fetches stock, other reservations, quantities
' already ordered and suppliers. The work preparation is found before the stock and ordered
' queries because both filter on it. All queries share one connection that is opened at the start
' and disposed at the end, and the result is Nothing when the quote header is not found.
Imports PrivoNix.Documenten
Imports PrivoNix.Werklijst
Imports Dapper

Namespace Documenten

    Partial Public Class SqlOrderbevestigingen
        Implements IOrderbevestigingen, Global.PrivoNix.Lijsten.IWeergavebron

        Public Async Function GoedkeurPlanAsync(offerteId As String) As Task(Of GoedkeurPlan) Implements IOrderbevestigingen.GoedkeurPlanAsync
            Using con = Await _db.OpenAsync()
                Dim data = Await LeesOfferteAsync(con, Nothing, offerteId)
                If data.Item1 Is Nothing Then Return Nothing

                Dim kop = data.Item1

                ' The email falls back in order: the quote's own contact email, then the email of
                ' the relation contact whose name matches the quote's contact name, then the
                ' relation's email, then an empty string. NULLIF turns empty strings into NULL so
                ' each step counts them as missing.
                Dim gegevens = Await con.QuerySingleAsync(Of (Boolean, Double, String))("
SELECT CAST(ISNULL(e.fl_approved, 0) AS bit), ISNULL(e.total_price, 0),
       COALESCE(NULLIF(e.contact_email, N''), (SELECT TOP (1) NULLIF(c.email, N'') FROM TALTENIX.relation_contact AS c WHERE c.relation_id = e.relation_id AND c.name = e.contact_name),
                (SELECT NULLIF(r.email, N'') FROM TALTENIX.relation AS r WHERE r.id = e.relation_id), N'')
FROM TALTENIX.estimate AS e WHERE e.id = @offerteId", New With {.offerteId = offerteId})

                Dim plan As New GoedkeurPlan With {
                    .OfferteId = kop.Id,
                    .Omschrijving = kop.Omschrijving,
                    .RelatieId = kop.RelatieId,
                    .Klant = kop.Naam,
                    .KlantEmail = gegevens.Item3,
                    .Totaal = gegevens.Item2,
                    .Goedgekeurd = gegevens.Item1,
                    .DossierId = kop.DossierId,
                    .ProjectId = kop.ProjectId
                }

                ' The applicant check only runs when the quote has a dossier. Otherwise
                ' KlantIsAanvrager keeps its default.
                If kop.DossierId <> "" Then
                    plan.KlantIsAanvrager = (Await con.ExecuteScalarAsync(Of Integer)(
                        "SELECT COUNT(*) FROM TALTENIX.dossier_estimate_applicants WHERE Dossier_id = @d AND Relation_id = @r", New With {.d = kop.DossierId, .r = kop.RelatieId})) > 0
                End If

                ' Takes the target of the first post that has been booked through (Doorgeboekt =
                ' 1) to a non-empty target. When no line qualifies, the result is "".
                plan.Orderbevestiging = If(data.Item2.FirstOrDefault(Function(i) IsPost(i) AndAlso i.Doorgeboekt = 1 AndAlso i.DoorgeboektNaar <> "")?.DoorgeboektNaar, "")

                plan.Werkvoorbereiding = Await BestaandeWerkvoorbereidingAsync(con, Nothing, offerteId, data.Item2)

                ' The HashSet means Posten counts distinct SeqNr values of approved, non-variant
                ' posts. The same set is passed on to MateriaallijstAsync.
                Dim goedTeKeuren = (From i In data.Item2 Where IsPost(i) AndAlso i.Goedgekeurd AndAlso Not i.IsVariant Select i.SeqNr).ToHashSet
                plan.Posten = goedTeKeuren.Count
                ' Titels counts every line with Titel "T", whether approved or not.
                plan.Titels = (From i In data.Item2 Where i.Titel = "T").Count

                Dim materialen = Await MateriaallijstAsync(con, Nothing, kop, data.Item2, goedTeKeuren)
                ' Lines without an article (ArtikelId 0) are dropped. Only article type 1 is
                ' looked up for stock and suppliers, and both queries are skipped when there are
                ' no such ids.
                Dim mats = materialen.Where(Function(l) l.ArtikelId <> 0).ToList
                Dim matIds = mats.Where(Function(l) l.ArtikelType = 1).Select(Function(l) l.ArtikelId).Distinct.ToList

                ' Reservations held by this quote's own work preparation (doc_type 7 with its id)
                ' are left out, so GereserveerdAnders shows only what other documents hold.
                ' IsVoorraad is true once any stock_location row exists, even one with zero
                ' quantity.
                Dim infos As Dictionary(Of Integer, (Voorraadartikel As Double, Gereserveerd As Double, IsVoorraad As Boolean)) =
                    If(matIds.Count = 0,
                       New Dictionary(Of Integer, (Double, Double, Boolean))(),
                       (Await con.QueryAsync(Of (Integer, Double, Double, Boolean))("
SELECT m.id, ISNULL((SELECT SUM(ISNULL(s.qty_on_stock, 0)) FROM TALTENIX.stock_location AS s WHERE s.art_id = m.id AND s.art_type = 1), 0),
       ISNULL((SELECT SUM(ISNULL(r.qty_reserved, 0)) FROM TALTENIX.stock_reservation AS r WHERE r.art_id = m.id AND r.art_type = 1 AND NOT (r.doc_type = 7 AND r.doc_id = @wv)), 0),
       CAST(CASE WHEN EXISTS (SELECT 1 FROM TALTENIX.stock_location AS s WHERE s.art_id = m.id AND s.art_type = 1) THEN 1 ELSE 0 END AS bit)
FROM TALTENIX.material AS m WHERE m.id IN @ids", New With {.ids = matIds, .wv = plan.Werkvoorbereiding})).ToDictionary(Function(x) x.Item1, Function(x) (x.Item2, x.Item3, x.Item4)))

                ' Rows are grouped per material. The material's default supplier comes first, then
                ' the others by seq_nr, and rows with a null or 0 supplier are excluded.
                Dim leveranciers = If(matIds.Count = 0,
                       Enumerable.Empty(Of (Integer, Integer, String, Double, Double, Double, String, Boolean))().ToLookup(Function(x) x.Item1),
                       (Await con.QueryAsync(Of (Integer, Integer, String, Double, Double, Double, String, Boolean))("
SELECT s.mat_id, s.supplier_id, ISNULL(r.name, N''), ISNULL(s.cost_price, 0), ISNULL(s.catalog_price, 0), ISNULL(s.discount, 0), ISNULL(s.supp_ref, N''), CAST(CASE WHEN s.supplier_id = m.supplier_id THEN 1 ELSE 0 END AS bit)
FROM TALTENIX.mat_supplier AS s JOIN TALTENIX.material AS m ON m.id = s.mat_id LEFT JOIN TALTENIX.relation AS r ON r.id = s.supplier_id
WHERE s.mat_id IN @ids AND ISNULL(s.supplier_id, 0) <> 0
ORDER BY s.mat_id, CASE WHEN s.supplier_id = m.supplier_id THEN 0 ELSE 1 END, s.seq_nr", New With {.ids = matIds})).ToLookup(Function(x) x.Item1))

                ' Without a work preparation, nothing counts as ordered or reserved. Otherwise its
                ' customer order lines are summed per (article id, article type), and reserved
                ' quantity counts only where the reservation flag is nonzero.
                Dim besteld As Dictionary(Of (Integer, Integer), (Double, Double)) = If(plan.Werkvoorbereiding = "",
                       New Dictionary(Of (Integer, Integer), (Double, Double))(),
                       (Await con.QueryAsync(Of (Integer, Integer, Double, Double))(
                           $"
SELECT l.art_id, l.art_type, SUM({AlBesteldSql}), SUM(CASE WHEN ISNULL(l.reservation, 0) <> 0 THEN ISNULL(l.qty_reserved, 0) ELSE 0 END)
FROM TALTENIX.order_line_customer AS l WHERE l.invoice_id = @wv AND ISNULL(l.art_id, 0) <> 0 GROUP BY l.art_id, l.art_type", New With {.wv = plan.Werkvoorbereiding})).ToDictionary(Function(x) (x.Item1, x.Item2), Function(x) (x.Item3, x.Item4)))

                For Each m In mats
                    ' The tuples start as (0, 0, False) and (0, 0), which stay in place for
                    ' articles that are not type 1 or are not found.
                    Dim info As (Voorraadartikel As Double, Gereserveerd As Double, IsVoorraad As Boolean) = Nothing
                    If m.ArtikelType = 1 Then infos.TryGetValue(m.ArtikelId, info)
                    Dim al As (Double, Double) = Nothing
                    besteld.TryGetValue((m.ArtikelId, m.ArtikelType), al)
                    ' A lookup yields an empty sequence for a missing key, and non-type-1 articles
                    ' get no suppliers. GroupBy keeps the first row per supplier, which by the
                    ' query ordering is the default supplier's row or the one with the lowest
                    ' seq_nr. For example, mat 5 rows ordered as 9 (default), 3 with seq 1, then 3
                    ' with seq 2 give supplier 9 with TeBestellen True and supplier 3 from its seq
                    ' 1 row.
                    plan.Materialen.Add(New PlanMateriaal With {
                        .ArtType = m.ArtikelType, .ArtId = m.ArtikelId, .Code = m.Artikelcode, .Omschrijving = m.Omschrijving,
                        .Eenheid = m.Eenheid, .Nodig = m.Aantal, .IsVoorraadartikel = info.Item3,
                        .OpVoorraad = info.Item1, .GereserveerdAnders = info.Item2, .Kostprijs = m.Kostprijs,
                        .AlBesteld = al.Item1, .AlGereserveerd = al.Item2,
                        .Leveranciers = leveranciers(m.ArtikelId).Where(Function(x) m.ArtikelType = 1).GroupBy(Function(x) x.Item2).Select(Function(g) g.First).Select(Function(x) New LeverancierPrijs With {.Id = x.Item2, .Naam = x.Item3, .Kostprijs = x.Item4, .Catalogusprijs = x.Item5, .Korting = x.Item6, .Ref = x.Item7, .TeBestellen = x.Item8}).ToList()})
                Next

                Return plan
            End Using
        End Function

    End Class

End Namespace
