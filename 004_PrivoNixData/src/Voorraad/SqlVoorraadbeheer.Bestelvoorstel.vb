' Two stock operations: saving an article's minimum and maximum, and building an order proposal
' from stock levels. Both read fl_stock_minmaxperlocation from the system table, and that flag
' picks where min/max is kept. When it is set, min/max lives per location on stock_loc. Otherwise
' it is one total on stock. MinMaxAsync reports problems as Dutch message text rather than
' exceptions. BestelvoorstelAsync runs one SQL batch and then adjusts the returned rows for
' display.
Imports PrivoNix.Voorraad
Imports Dapper

Namespace Voorraad
Partial Public Class SqlVoorraadbeheer

    ''' <summary>
    ''' Returns an empty string when the values were saved, otherwise a user-facing message; callers
    ''' test for the empty string.
    ''' </summary>
    Public Async Function MinMaxAsync(artId As Integer, artType As Integer, locatieId As Integer, minimum As Double, maximum As Double) As Task(Of String) _
        Implements IVoorraadbeheer.MinMaxAsync

        If minimum < 0 OrElse maximum < 0 Then Return "Minimum en maximum kunnen niet negatief zijn."
        ' A maximum of 0 means no separate maximum, and the proposal query then uses the minimum
        ' in its place. So minimum 5 with maximum 0 passes, while minimum 5 with maximum 3 is
        ' refused.
        If maximum <> 0 AndAlso maximum < minimum Then Return "Het maximum is kleiner dan het minimum."

        Using conn = Await _db.OpenAsync
            ' The flag is read before any write so the target table matches what
            ' BestelvoorstelAsync will read; a NULL flag counts as 0, meaning totals on stock.
            Dim perLokatie = (Await conn.ExecuteScalarAsync(Of Integer)("SELECT TOP (1) CAST(ISNULL(fl_stock_minmaxperlocation, 0) AS int) FROM TALTENIX.[system]")) <> 0
            ' Parameters are bound by name; only the stock update uses @wie, cut to its first 15
            ' characters by Left.
            Dim args As New With {
                .artId = artId,
                .artType = artType,
                .locatieId = locatieId,
                .minimum = minimum,
                .maximum = maximum,
                .wie = Left(_db.Gebruiker, 15)
            }

            If perLokatie Then
                ' Location 0 is refused because per-location rows need a real location_id; the
                ' proposal query inner-joins stock_loc to location.
                If locatieId = 0 Then Return "Kies de lijn van de locatie waarvoor het minimum en maximum gelden."
                ' Min/max per locatie, op stock_loc (de lijn van de gekozen locatie).
                Await conn.ExecuteAsync("
UPDATE TALTENIX.stock_loc SET minimum = @minimum, maximum = @maximum WHERE art_id = @artId AND art_type = @artType AND location_id = @locatieId;
IF @@ROWCOUNT = 0
    INSERT INTO TALTENIX.stock_loc (art_id, art_type, location_id, minimum, maximum, fl_under_minimum_mark, fl_over_maximum_mark)
    VALUES (@artId, @artType, @locatieId, @minimum, @maximum, 0, 0);", args)
            Else
                ' Totaal min/max, op stock.
                Dim bijgewerkt = Await conn.ExecuteAsync("UPDATE TALTENIX.stock SET minimum = @minimum, maximum = @maximum, ts_modif = GETDATE(), user_modif = @wie WHERE art_id = @artId AND art_type = @artType", args)
                ' The total branch only updates and never inserts, so an article without a stock
                ' row gets this message.
                If bijgewerkt = 0 Then Return "Dit artikel staat niet in het voorraadbeheer."
            End If
        End Using

        Return ""
    End Function

    Public Async Function BestelvoorstelAsync() As Task(Of List(Of BestelvoorstelRij)) Implements IVoorraadbeheer.BestelvoorstelAsync

        ' Proposal = FLOOR((Maximum - Voorraad - Besteld + Prj) / Bestelhoeveelheid) *
        ' Bestelhoeveelheid, or 0 when the result or the order quantity is not positive. For
        ' example, maximum 20, stock 3, ordered 5, Prj 2 and order quantity 4 give 14 / 4 = 3.5,
        ' floored to 3, for a proposal of 12. A row is kept when available stock is at or below
        ' the minimum and, with ordered stock added, below it. Reservations lower the available
        ' stock in that filter but not in the proposal. Open order lines without project or
        ' customer count quantity minus delivered; other lines count only their surplus. In total
        ' mode the shown location is the stock_location row flagged default, else the lowest
        ' location_id. Rows without a supplier sort last.
        Using conn = Await _db.OpenAsync
            ' Voorraad, besteld en gereserveerd worden als aparte tijdelijke tabellen weggeschreven
            ' (#vl, #ord, #res) en daarna aan de artikels gekoppeld.
            ' Het min/max en ook het voorstel worden per lijn berekend: onderdeel van TALTENIX.stock_loc
            ' (min/max per locatie) of van TALTENIX.stock (totaal min/max): welke geldt volgt uit fl_stock_minmaxperlocation
            ' op TALTENIX.[system]. De lijnen van locaties en plaatsen die uitgesloten zijn tellen niet mee in de voorraad.
            Dim list = (Await conn.QueryAsync(Of BestelvoorstelRij)("
DECLARE @pl bit = (SELECT TOP (1) CAST(ISNULL(fl_stock_minmaxperlocation, 0) AS bit) FROM TALTENIX.[system]);
SELECT sl.art_id, sl.art_type, sl.location_id, SUM(ISNULL(sl.qty_on_stock, 0)) AS q
INTO #vl
FROM TALTENIX.stock_location AS sl
INNER JOIN TALTENIX.location AS l ON l.id = sl.location_id
LEFT JOIN TALTENIX.location_position AS lp ON lp.location_id = sl.location_id AND lp.descr = sl.[position] AND ISNULL(sl.[position], N'') <> N''
WHERE ISNULL(l.fl_exclude_minimum_stock, 0) = 0 AND ISNULL(lp.fl_exclude_minimum_stock, 0) = 0
GROUP BY sl.art_id, sl.art_type, sl.location_id;
SELECT ol.art_id, ol.art_type, ISNULL(ol.location_id, 0) AS location_id,
       SUM(CASE WHEN ISNULL(ol.project_id, N'') = N'' AND ISNULL(ol.customer_id, 0) = 0 THEN ISNULL(ol.quantity, 0) - ISNULL(ol.quantity_delivered, 0)
                WHEN ISNULL(ol.quantity_surplus, 0) > 0 THEN ol.quantity_surplus ELSE 0 END) AS q
INTO #ord
FROM TALTENIX.[order] AS o INNER JOIN TALTENIX.order_line AS ol ON ol.invoice_id = o.id
WHERE ISNULL(o.fl_active, 0) <> 0 AND (ISNULL(ol.transfer_type, 0) = 0 OR ISNULL(ol.quantity, 0) <> ISNULL(ol.quantity_delivered, 0))
GROUP BY ol.art_id, ol.art_type, ISNULL(ol.location_id, 0);
SELECT art_id, art_type, location_id, SUM(ISNULL(qty_reserved, 0)) AS q
INTO #res
FROM TALTENIX.stock_reservation WHERE CAST(GETDATE() AS date) BETWEEN CAST(date_from AS date) AND CAST(date_to AS date)
GROUP BY art_id, art_type, location_id;

SELECT k.*, CASE WHEN k.Bestelhoeveelheid > 0 AND FLOOR((k.Maximum - k.Voorraad - k.Besteld + k.Prj) / k.Bestelhoeveelheid) > 0
                 THEN FLOOR((k.Maximum - k.Voorraad - k.Besteld + k.Prj) / k.Bestelhoeveelheid) * k.Bestelhoeveelheid ELSE 0 END AS Voorstel
FROM (
    -- Totaal per artikel, op de standaardlocatie.
    SELECT s.art_id AS ArtId, s.art_type AS ArtType, ISNULL(s.call_id, N'') AS Code, ISNULL(s.descr_l1, N'') AS Omschrijving, ISNULL(s.unit, N'') AS Eenheid,
           ISNULL(s.supplier_id, 0) AS LeverancierId, ISNULL(r.name, N'') AS Leverancier,
           ISNULL(d.location_id, 0) AS LocatieId, ISNULL(l.location, N'') AS Locatie, ISNULL(d.[position], N'') AS Plaats,
           ISNULL(v.q, 0) AS Voorraad, ISNULL(rs.q, 0) AS Gereserveerd, ISNULL(s.minimum, 0) AS Minimum,
           CASE WHEN ISNULL(s.maximum, 0) = 0 THEN ISNULL(s.minimum, 0) ELSE s.maximum END AS Maximum,
           ISNULL(s.reorder_qty, 0) AS Bestelhoeveelheid, ISNULL(b.q, 0) AS Besteld, ISNULL(s.prjtoorder_qty, 0) AS Prj, ISNULL(s.costprice, 0) AS Kostprijs
    FROM TALTENIX.stock AS s
    LEFT JOIN (SELECT art_id, art_type, SUM(q) AS q FROM #vl GROUP BY art_id, art_type) AS v ON v.art_id = s.art_id AND v.art_type = s.art_type
    LEFT JOIN (SELECT art_id, art_type, SUM(q) AS q FROM #ord GROUP BY art_id, art_type) AS b ON b.art_id = s.art_id AND b.art_type = s.art_type
    LEFT JOIN (SELECT art_id, art_type, SUM(q) AS q FROM #res GROUP BY art_id, art_type) AS rs ON rs.art_id = s.art_id AND rs.art_type = s.art_type
    OUTER APPLY (SELECT TOP (1) x.location_id, x.[position] FROM TALTENIX.stock_location AS x WHERE x.art_id = s.art_id AND x.art_type = s.art_type
                 ORDER BY ISNULL(x.fl_default, 0) DESC, x.location_id) AS d
    LEFT JOIN TALTENIX.location AS l ON l.id = d.location_id
    LEFT JOIN TALTENIX.relation AS r ON r.id = s.supplier_id
    WHERE @pl = 0 AND s.art_type IN (1, 3, 5) AND ISNULL(s.minimum, 0) <> 0 AND ISNULL(s.fl_active, 1) <> 0
    UNION ALL
    -- Per locatie (stock_loc).
    SELECT s.art_id, s.art_type, ISNULL(s.call_id, N''), ISNULL(s.descr_l1, N''), ISNULL(s.unit, N''),
           ISNULL(s.supplier_id, 0), ISNULL(r.name, N''), sc.location_id, ISNULL(l.location, N''), ISNULL(d.[position], N''),
           ISNULL(v.q, 0), ISNULL(rs.q, 0), ISNULL(sc.minimum, 0),
           CASE WHEN ISNULL(sc.maximum, 0) = 0 THEN ISNULL(sc.minimum, 0) ELSE sc.maximum END,
           ISNULL(s.reorder_qty, 0), ISNULL(b.q, 0), ISNULL(s.prjtoorder_qty, 0), ISNULL(s.costprice, 0)
    FROM TALTENIX.stock_loc AS sc
    INNER JOIN TALTENIX.stock AS s ON s.art_id = sc.art_id AND s.art_type = sc.art_type
    INNER JOIN TALTENIX.location AS l ON l.id = sc.location_id
    LEFT JOIN #vl AS v ON v.art_id = sc.art_id AND v.art_type = sc.art_type AND v.location_id = sc.location_id
    LEFT JOIN #ord AS b ON b.art_id = sc.art_id AND b.art_type = sc.art_type AND b.location_id = sc.location_id
    LEFT JOIN #res AS rs ON rs.art_id = sc.art_id AND rs.art_type = sc.art_type AND rs.location_id = sc.location_id
    OUTER APPLY (SELECT TOP (1) x.[position] FROM TALTENIX.stock_location AS x WHERE x.art_id = sc.art_id AND x.art_type = sc.art_type AND x.location_id = sc.location_id
                 ORDER BY ISNULL(x.fl_default, 0) DESC) AS d
    LEFT JOIN TALTENIX.relation AS r ON r.id = s.supplier_id
    WHERE @pl = 1 AND s.art_type IN (1, 3, 5) AND ISNULL(sc.minimum, 0) <> 0 AND ISNULL(s.fl_active, 1) <> 0
) AS k
WHERE CASE WHEN k.Gereserveerd > 0 THEN CASE WHEN k.Voorraad - k.Gereserveerd <= k.Minimum AND k.Voorraad - k.Gereserveerd + k.Besteld < k.Minimum THEN 1 ELSE 0 END
           ELSE CASE WHEN k.Voorraad <= k.Minimum AND k.Voorraad + k.Besteld < k.Minimum THEN 1 ELSE 0 END END = 1
ORDER BY CASE WHEN k.LeverancierId = 0 THEN 1 ELSE 0 END, k.Leverancier, k.Code, k.Locatie;
DROP TABLE #vl; DROP TABLE #ord; DROP TABLE #res;", commandTimeout:=120)).ToList

            For Each rij In list
                ' Rows are preselected only when there is something to order and a supplier to
                ' order from.
                rij.Kiezen = rij.Voorstel > 0 AndAlso rij.LeverancierId <> 0
                ' "0.##" keeps at most two decimals, so 12.5 shows as "12.5" and 12 as "12", using
                ' the current culture's separator. A zero proposal shows blank.
                rij.AantalTekst = If(rij.Voorstel > 0, rij.Voorstel.ToString("0.##"), "")
                ' The placeholder name is set after sorting, so these rows stay last, where
                ' LeverancierId = 0 already put them.
                If rij.LeverancierId = 0 Then rij.Leverancier = "(geen leverancier)"
            Next

            ' The list is empty when no article is below its minimum.
            Return list
        End Using

    End Function

End Class
End Namespace
