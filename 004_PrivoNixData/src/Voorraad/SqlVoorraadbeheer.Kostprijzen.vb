Imports PrivoNix.Voorraad
Imports Dapper

Namespace Voorraad
Partial Public Class SqlVoorraadbeheer
    Implements Erp.Voorraad.IVoorraadbeheer, Erp.Voorraad.IVoorraadActies, Erp.Voorraad.IBibliotheekMatch, Erp.Voorraad.IBeginvoorraad

    ''' <summary>
    ''' Bepaalt per artikel de in het tijdvak gewogen gemiddelde kostprijs (gewogen op de voorraad en de ingekochte hoeveelheden in dat tijdvak)
    ''' en geeft de artikelen terug waarvan deze af ligt van de bestaande kostprijs.
    ''' </summary>
    ''' <param name="artikels">Nothing voor alle artikelen; anders alleen de opgegeven artikelen.</param>
    ''' <param name="van">Alleen inkopen vanaf deze datum worden gerekend.</param>
    ''' <param name="tot">En niet na deze datum.</param>
    ''' <param name="ookGeblokkeerd">Ook artikelen waarvan de kostprijs is geblokkeerd; anders worden die uitgesloten.</param>
    Public Async Function GewogenKostprijzenAsync(artikels As IEnumerable(Of (Integer, Integer)), van As Date, tot As Date, ookGeblokkeerd As Boolean) As Task(Of List(Of Erp.Voorraad.Prijswijziging)) Implements Erp.Voorraad.IVoorraadActies.GewogenKostprijzenAsync

        Dim filter = artikels?.ToList()
        Dim rijen As New List(Of GewogenRij)

        Using conn = Await _db.OpenAsync()

            For Each b In Bibliotheken

                Dim deel = SqlVoorraadbeheer.Filter(filter, b.Item1)
                ' A given list with no items of this type skips the type. Nothing means all items,
                ' and then the condition is Nothing rather than False.
                If deel?.Count = 0 Then Continue For

                ' Without a filter there is one pass with Nothing, which leaves out the IN
                ' condition so all items of this type are read.
                For Each onderdeel In If(deel, New List(Of List(Of Integer)) From {Nothing})

                    Dim waar = $"s.art_type = {b.Item1}{If(onderdeel Is Nothing, "", " AND s.art_id IN @deel")}{If(ookGeblokkeerd, "", " AND ISNULL(s.fl_costprice_blocked, 0) = 0")}"

                    ' The end date is inclusive: order dates before the day after tot pass, and
                    ' .Date drops any time part. Only items with a nonzero purchased quantity come
                    ' back.
                    rijen.AddRange(Await conn.QueryAsync(Of GewogenRij)(
                                   $"
SELECT s.art_id AS ArtId, s.art_type AS ArtType, COALESCE(NULLIF(s.call_id, N''), NULLIF(m.call_id, N''), N'') AS Code,
       ISNULL(COALESCE(NULLIF(s.descr_l1, N''), m.descr_l1), N'') AS Omschrijving, ISNULL(s.costprice, 0) AS Oud,
       ISNULL((SELECT SUM(qty_on_stock) FROM TALTENIX.stock_location AS sl WHERE sl.art_id = s.art_id AND sl.art_type = s.art_type), 0) AS Voorraad,
       ISNULL(i.q, 0) AS Ingekocht, ISNULL(i.w, 0) AS InkoopWaarde
FROM TALTENIX.stock AS s
LEFT JOIN TALTENIX.{b.Item2} AS m ON m.id = s.art_id
LEFT JOIN (SELECT ol.art_id, ol.art_type, SUM(ISNULL(ol.quantity, 0)) AS q, SUM(ISNULL(ol.costprice, 0) * ISNULL(ol.quantity, 0)) AS w
           FROM TALTENIX.order_line AS ol JOIN TALTENIX.[order] AS o ON o.id = ol.invoice_id
           WHERE o.[date] >= @van AND o.[date] < DATEADD(day, 1, @tot)
           GROUP BY ol.art_id, ol.art_type) AS i ON i.art_id = s.art_id AND i.art_type = s.art_type
WHERE {waar} AND ISNULL(i.q, 0) <> 0",
                                    New With {Key .deel = onderdeel, Key .van = van.Date, Key .tot = tot.Date}, Nothing, 300))
                Next
            Next
        End Using

        Dim r As New List(Of Erp.Voorraad.Prijswijziging)
        For Each g In rijen
            Dim inVoorraad = g.Voorraad + g.Ingekocht
            ' Skips a zero or negative total, which would divide by zero or flip the sign of the
            ' average.
            If inVoorraad <= 0 Then Continue For
            ' Weighted average of the old price over stock on hand and the purchases at their own
            ' value, rounded to 4 decimals. Example: 10 on hand at 2.00 plus 5 bought for 15.00
            ' gives (20 + 15) / 15 = 2.3333.
            Dim nieuw = Math.Round((g.Voorraad * g.Oud + g.InkoopWaarde) / inVoorraad, 4, MidpointRounding.ToEven)
            ' A difference below half the last kept decimal counts as unchanged.
            If Math.Abs(nieuw - g.Oud) < 0.00005 Then Continue For
            r.Add(New Erp.Voorraad.Prijswijziging() With {.ArtId = g.ArtId, .ArtType = g.ArtType, .Code = g.Code, .Omschrijving = g.Omschrijving,
                                                          .Oud = g.Oud, .Nieuw = nieuw, .InVoorraad = g.Voorraad})
        Next
        ' Largest absolute WaardeVerschil first.
        Return r.OrderByDescending(Function(p) Math.Abs(p.WaardeVerschil)).ToList()

    End Function

    ''' <summary>
    ''' Zet de eerder bepaalde nieuwe kostprijzen op de magazijnvoorraad, in één transactie.
    ''' </summary>
    Public Async Function KostprijzenToepassenAsync(wijzigingen As IEnumerable(Of Erp.Voorraad.Prijswijziging)) As Task(Of Integer) Implements Erp.Voorraad.IVoorraadActies.KostprijzenToepassenAsync

        Dim teller = 0
        Using conn = Await _db.OpenAsync()
            Using tx = conn.BeginTransaction()
                For Each p In wijzigingen
                    ' Items without a stock row add 0 to the count. The user name is cut to 15
                    ' characters.
                    teller += Await conn.ExecuteAsync($"UPDATE TALTENIX.stock SET costprice = @Nieuw, ts_modif = GETDATE(), user_modif = @wie WHERE art_id = @ArtId AND art_type = @ArtType",
                                              New With {p.Nieuw, .wie = Left(If(_db.Gebruiker, ""), 15), p.ArtId, p.ArtType}, tx)
                Next
                ' Nothing is kept unless every update succeeds. An exception skips the commit, and
                ' disposing the open transaction rolls it back.
                tx.Commit()
            End Using
        End Using

        Return teller

    End Function

    ''' <summary>
    ''' Stelt voor artikelen die op precies één locatie liggen en nog geen standaardlocatie hebben, die locatie in als standaardlocatie.
    ''' </summary>
    ''' <param name="alleenTellen">Alleen aantal locaties, nog niets aanpassen.</param>
    ''' <returns>Aantal (aan te passen) locaties.</returns>
    Public Async Function StandaardlocatieAutomatischAsync(alleenTellen As Boolean) As Task(Of Integer) Implements Erp.Voorraad.IVoorraadActies.StandaardlocatieAutomatischAsync

        Using conn = Await _db.OpenAsync()
            ' Same conditions as the update below, so the count is what an update would change at
            ' that moment.
            If alleenTellen Then
                Return Await conn.ExecuteScalarAsync(Of Integer)($"SELECT COUNT(*)
FROM TALTENIX.stock_location AS sl
WHERE ISNULL(sl.fl_default, 0) = 0
  AND NOT EXISTS (SELECT 1 FROM TALTENIX.stock_location AS x WHERE x.art_id = sl.art_id AND x.art_type = sl.art_type AND ISNULL(x.fl_default, 0) <> 0)
  AND 1 = (SELECT COUNT(*) FROM TALTENIX.stock_location AS y WHERE y.art_id = sl.art_id AND y.art_type = sl.art_type)")
            End If
            Return Await conn.ExecuteAsync($"UPDATE sl SET sl.fl_default = 1, sl.ts_modif = GETDATE(), sl.user_modif = @wie
FROM TALTENIX.stock_location AS sl
WHERE ISNULL(sl.fl_default, 0) = 0
  AND NOT EXISTS (SELECT 1 FROM TALTENIX.stock_location AS x WHERE x.art_id = sl.art_id AND x.art_type = sl.art_type AND ISNULL(x.fl_default, 0) <> 0)
  AND 1 = (SELECT COUNT(*) FROM TALTENIX.stock_location AS y WHERE y.art_id = sl.art_id AND y.art_type = sl.art_type)",
                       New With {.wie = Left(If(_db.Gebruiker, ""), 15)})
        End Using

    End Function

End Class
End Namespace
