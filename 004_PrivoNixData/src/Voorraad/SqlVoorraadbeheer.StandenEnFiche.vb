' Reads stock data from the database with Dapper for several stock interfaces: stock per location
' for a set of articles, the list of locations with their article count and value, and a full
' sheet for one article. Each method opens its own connection through _db.OpenAsync and disposes
' it at the end of its Using block. FicheAsync runs three queries on one connection, and fills in
' locations and reservations only after the main stock row is found.
Imports PrivoNix.Voorraad
Imports Dapper

Namespace Voorraad

    Partial Public Class SqlVoorraadbeheer
        Implements IBeginvoorraad, IBibliotheekMatch, IVoorraadActies, IVoorraadbeheer

        Public Async Function StandenAsync(artIds As IEnumerable(Of Integer)) As Task(Of List(Of VoorraadStand)) Implements IBeginvoorraad.StandenAsync

            ' Duplicates are removed so that each article is queried once. With an empty input the
            ' method returns an empty list without opening a connection.
            Dim uniqueArtIds = artIds.Distinct().ToList()
            Dim standen As New List(Of VoorraadStand)

            If uniqueArtIds.Count = 0 Then Return standen

            Using db = Await Me._db.OpenAsync()

                ' Dapper expands IN @deel into one parameter per value, and SQL Server allows at
                ' most 2100 parameters per command, so ids go in batches of 900. For example, 2000
                ' ids give batches starting at 0, 900 and 1800, holding 900, 900 and 200 ids.
                For batchStart = 0 To uniqueArtIds.Count - 1 Step 900

                    Dim deel = uniqueArtIds.Skip(batchStart).Take(900).ToList()

                    ' Only rows with art_type 1 are read. A null position becomes an empty string
                    ' and a null quantity becomes 0. Results are appended in batch order.
                    standen.AddRange(Await db.QueryAsync(Of VoorraadStand)("
SELECT art_id AS ArtId, location_id AS LocatieId, ISNULL(position, N'') AS Plaats, ISNULL(qty_on_stock, 0) AS Aantal
FROM TALTENIX.stock_location WHERE art_type = 1 AND art_id IN @deel", New With {.deel = deel}))

                Next

            End Using

            Return standen

        End Function

        Public Async Function LocatiesAsync() As Task(Of List(Of Locatie)) _
         Implements IVoorraadbeheer.LocatiesAsync

            Using connection = Await Me._db.OpenAsync()

                ' For each location, AantalArtikels counts stock rows with a positive quantity.
                ' Waarde sums quantity times cost price over those rows, treating a null cost as
                ' 0, and is 0 when there are none.
                Return (Await connection.QueryAsync(Of Locatie)("
SELECT l.id AS Id, ISNULL(l.location, N'') AS Naam, CAST(ISNULL(l.fl_default, 0) AS bit) AS IsStandaard, CAST(ISNULL(l.fl_prefered, 0) AS bit) AS IsVoorkeur,
       CAST(ISNULL(l.fl_IsVehicle, 0) AS bit) AS IsVoertuig, CAST(ISNULL(l.fl_exclude_minimum_stock, 0) AS bit) AS ZonderMinimum,
       (SELECT COUNT(*) FROM TALTENIX.stock_location AS sl WHERE sl.location_id = l.id AND ISNULL(sl.qty_on_stock, 0) > 0) AS AantalArtikels,
       ISNULL((SELECT SUM(sl.qty_on_stock * ISNULL(s.costprice, 0)) FROM TALTENIX.stock_location AS sl
               JOIN TALTENIX.stock AS s ON s.art_id = sl.art_id AND s.art_type = sl.art_type WHERE sl.location_id = l.id AND sl.qty_on_stock > 0), 0) AS Waarde
FROM TALTENIX.location AS l ORDER BY l.location"
                        )).ToList
            End Using

        End Function

        Public Async Function FicheAsync(artId As Integer, artType As Integer) As Task(Of VoorraadFiche) Implements IVoorraadbeheer.FicheAsync

            Using connection = Await Me._db.OpenAsync()

                ' Besteld sums lines of active orders for this article. For a line with no project
                ' and no customer, it adds the undelivered rest (quantity 10, delivered 4 gives
                ' 6). For any other line, it adds the surplus if that is positive. Lines with a
                ' nonzero transfer type count only while they are not fully delivered.
                Dim fiche = Await connection.QuerySingleOrDefaultAsync(Of VoorraadFiche)("
SELECT s.art_id AS ArtId, s.art_type AS ArtType, ISNULL(s.call_id, N'') AS Code, ISNULL(s.descr_l1, N'') AS Omschrijving, ISNULL(s.unit, N'') AS Eenheid,
       ISNULL(s.costprice, 0) AS Aankoopprijs, ISNULL(s.minimum, 0) AS Minimum, ISNULL(s.maximum, 0) AS Maximum, ISNULL(s.reorder_qty, 0) AS Bestelhoeveelheid,
       ISNULL((SELECT SUM(CASE WHEN ISNULL(ol.project_id, N'') = N'' AND ISNULL(ol.customer_id, 0) = 0 THEN ISNULL(ol.quantity, 0) - ISNULL(ol.quantity_delivered, 0)
                               WHEN ISNULL(ol.quantity_surplus, 0) > 0 THEN ol.quantity_surplus ELSE 0 END)
               FROM TALTENIX.[order] AS o INNER JOIN TALTENIX.order_line AS ol ON ol.invoice_id = o.id
               WHERE ISNULL(o.fl_active, 0) <> 0 AND ol.art_id = s.art_id AND ol.art_type = s.art_type
                 AND (ISNULL(ol.transfer_type, 0) = 0 OR ISNULL(ol.quantity, 0) <> ISNULL(ol.quantity_delivered, 0))), 0) AS Besteld, ISNULL(r.name, N'') AS Leverancier, ISNULL(s.supp_ref, N'') AS RefLeverancier
FROM TALTENIX.stock AS s LEFT JOIN TALTENIX.relation AS r ON r.id = s.supplier_id
WHERE s.art_id = @artId AND s.art_type = @artType", New With {.ArtId = artId, .ArtType = artType})

                ' An unknown article gives Nothing, and no further queries are run.
                If fiche Is Nothing Then Return Nothing

                ' Reuses the class's Basis query as a subquery, filtered to this article.
                fiche.Locaties = (Await connection.QueryAsync(Of VoorraadRij)(
                    $"SELECT * FROM ({Basis}) AS o WHERE o.ArtId = @artId AND o.ArtType = @artType ORDER BY o.Locatie, o.Plaats",
                    New With {.ArtId = artId, .ArtType = artType})).ToList

                ' The left joins keep reservations whose location or relation is missing, with an
                ' empty name in its place.
                fiche.Reservaties = (Await connection.QueryAsync(Of Reservatie)("
SELECT ISNULL(sr.doc_type, 0) AS DocumentType, ISNULL(sr.doc_id, N'') AS Document, sr.location_id AS LocatieId, ISNULL(l.location, N'') AS Locatie,
       ISNULL(sr.[position], N'') AS Plaats, ISNULL(sr.qty_reserved, 0) AS Aantal, sr.date_from AS Van, sr.date_to AS Tot,
       ISNULL(r.name, N'') AS Klant, ISNULL(sr.projectnr, N'') AS Project
FROM TALTENIX.stock_reservation AS sr
LEFT JOIN TALTENIX.location AS l ON l.id = sr.location_id
LEFT JOIN TALTENIX.relation AS r ON r.id = sr.relation_id
WHERE sr.art_id = @artId AND sr.art_type = @artType ORDER BY sr.date_from", New With {.ArtId = artId, .ArtType = artType})).ToList

                Return fiche
            End Using
        End Function

    End Class

End Namespace
