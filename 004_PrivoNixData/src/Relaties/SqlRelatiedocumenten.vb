Imports PrivoNix.Relaties
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Relaties
''' <summary>
''' Collects every document linked to one relation into a single list plus a summary. Nine document
''' kinds are unioned. Rol is Klant for sales-side kinds, while order and purchase rows use
''' Leverancier when the relation is the supplier and Voor klant when it only appears as customer.
''' For estimates, Toestand is derived from the status description text, and the CASE order matters:
''' a status reading 'niet goedgekeurd' is caught by the Verloren branch before the '%goedgekeurd%'
''' test of Gewonnen can match it.
''' </summary>
Public Class SqlRelatiedocumenten
    Implements IRelatiedocumenten
    ''' <summary>
    ''' Supplies connections and SchemaPrefix. The prefix is interpolated only into the code lookup
    ''' joins, while all document tables go through the fixed TALTENIX schema. Those joins are LEFT
    ''' JOINs on a code group number plus the document's status value. A status without a matching
    ''' code row therefore yields an empty Status instead of dropping the document.
    ''' </summary>
    Private ReadOnly _db As TaltenixDatabase

    ''' <summary>
    ''' Only stores the database object. No connection is opened until DocumentenAsync runs.
    ''' </summary>
    Public Sub New(db As TaltenixDatabase)
        _db = db
    End Sub

    Public Async Function DocumentenAsync(relatieId As Integer) As Task(Of (List(Of Relatiedocument), Relatieoverzicht)) Implements IRelatiedocumenten.DocumentenAsync
        ' All four result sets come from the temp table #d or the invoice tables, and they must
        ' stay in this order: document list, one summary row, monthly rows, payment behaviour. The
        ' reads below consume them positionally.
        Dim sql As String = $"
DECLARE @vandaag date = CAST(GETDATE() AS date);
DECLARE @betaald bit = (SELECT CAST(CASE WHEN COUNT(*) > 0 AND SUM(CASE WHEN ISNULL(fl_paid, 0) <> 0 OR status = 2 THEN 1 ELSE 0 END) * 2 >= COUNT(*) THEN 1 ELSE 0 END AS bit)
                        FROM TALTENIX.purchase WHERE invoice_date < DATEADD(day, -120, GETDATE()));
DECLARE @klantBetaald bit = (SELECT CAST(CASE WHEN COUNT(*) > 0 AND SUM(CASE WHEN ISNULL(fl_paid, 0) <> 0 OR ISNULL(total_paid, 0) >= ISNULL(total_price, 0) THEN 1 ELSE 0 END) * 2 >= COUNT(*) THEN 1 ELSE 0 END AS bit)
                             FROM TALTENIX.invoice WHERE [type] = 1 AND [date] < DATEADD(day, -120, GETDATE()));
SELECT * INTO #d FROM (
    SELECT N'Offerte' AS Soort, N'Klant' AS Rol, e.id AS Nummer, e.id AS Sleutel, CAST(e.[date] AS date) AS Datum, ISNULL(e.descr, N'') AS Omschrijving,
           ISNULL(e.project_id, N'') AS ProjectId, ISNULL(e.total_price, 0) AS Bedrag, CAST(0 AS float) AS [Open], ISNULL(c21.descr_l1, N'') AS Status,
           CASE WHEN LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%cancel%' OR LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%annul%' THEN N'Geannuleerd'
                WHEN LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%verloren%' OR LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%niet goedgekeurd%' OR LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%lost%' THEN N'Verloren'
                WHEN LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%won%' OR LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%gewonnen%' OR LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%goedgekeurd%'
                  OR LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%besteld%' OR LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%akkoord%' THEN N'Gewonnen'
                ELSE N'Lopend' END AS Toestand
    FROM TALTENIX.estimate AS e LEFT JOIN {_db.SchemaPrefix}code AS c21 ON c21.code = 21 AND c21.value = e.status WHERE e.relation_id = @r
    UNION ALL
    SELECT N'Verkoopofferte', N'Klant', s.id, s.id, CAST(s.[date] AS date), ISNULL(s.ref_cust, N''), ISNULL(s.project_id, N''),
           (SELECT ISNULL(SUM(ISNULL(quantity, 0) * ISNULL(unit_price, 0)), 0) FROM TALTENIX.sales_estimate_line WHERE invoice_id = s.id), 0, ISNULL(c56.descr_l1, N''),
           CASE WHEN EXISTS (SELECT 1 FROM TALTENIX.sales_estimate_line WHERE invoice_id = s.id AND ISNULL(transfer_id, N'') <> N'') THEN N'Omgezet'
                WHEN ISNULL(s.fl_finished, 0) <> 0 THEN N'Afgewerkt' ELSE N'Lopend' END
    FROM TALTENIX.sales_estimate AS s LEFT JOIN {_db.SchemaPrefix}code AS c56 ON c56.code = 56 AND c56.value = s.status WHERE s.relation_id = @r
    UNION ALL
    SELECT N'Leveringsbon', N'Klant', d.id, d.id, CAST(d.[date] AS date), ISNULL(d.ref_cust, N''), ISNULL(d.project_id, N''), ISNULL(d.total_price_vat_excl, 0),
           CASE WHEN ISNULL(d.fl_transfered, 0) = 0 THEN ISNULL(d.total_price_vat_excl, 0) ELSE 0 END, ISNULL(c55.descr_l1, N''),
           CASE WHEN ISNULL(d.fl_transfered, 0) <> 0 THEN N'Gefactureerd' ELSE N'Nog te factureren' END
    FROM TALTENIX.delivery AS d LEFT JOIN {_db.SchemaPrefix}code AS c55 ON c55.code = 55 AND c55.value = d.status WHERE d.relation_id = @r
    UNION ALL
    SELECT CASE WHEN i.[type] = 2 THEN N'Creditnota' ELSE N'Factuur' END, N'Klant', i.id, CONCAT(i.id, N'|', i.[type]), CAST(i.[date] AS date), ISNULL(i.ref_cust, N''),
           ISNULL(i.project_id, N''), CASE WHEN i.[type] = 2 THEN -1 ELSE 1 END * ISNULL(i.total_price_vat_excl, 0),
           CASE WHEN @klantBetaald = 1 AND ISNULL(i.fl_paid, 0) = 0 THEN CASE WHEN i.[type] = 2 THEN -1 ELSE 1 END * (ISNULL(i.total_price, 0) - ISNULL(i.total_paid, 0)) ELSE 0 END,
           ISNULL(c54.descr_l1, N''),
           CASE WHEN @klantBetaald = 0 THEN N'' WHEN ISNULL(i.fl_paid, 0) <> 0 THEN N'Betaald' WHEN i.date_expiration < @vandaag AND i.[type] = 1 THEN N'Vervallen' ELSE N'Open' END
    FROM TALTENIX.invoice AS i LEFT JOIN {_db.SchemaPrefix}code AS c54 ON c54.code = 54 AND c54.value = i.status WHERE i.relation_id = @r
    UNION ALL
    SELECT N'Werkbon', N'Klant', w.id, w.id, CAST(w.[date] AS date), ISNULL(w.ref_cust, N''), ISNULL(w.project_id, N''), ISNULL(w.total_price, 0),
           CASE WHEN ISNULL(w.fl_finished, 0) <> 0 AND ISNULL(w.fl_invoice, 0) = 0 AND ISNULL(w.fl_transfered, 0) = 0 THEN ISNULL(w.total_price, 0) ELSE 0 END,
           ISNULL(c58.descr_l1, N''),
           CASE WHEN ISNULL(w.fl_invoice, 0) <> 0 OR ISNULL(w.fl_transfered, 0) <> 0 THEN N'Gefactureerd'
                WHEN ISNULL(w.fl_finished, 0) <> 0 THEN N'Nog te factureren' ELSE N'Open' END
    FROM TALTENIX.workdoc AS w LEFT JOIN {_db.SchemaPrefix}code AS c58 ON c58.code = 58 AND c58.value = w.status WHERE w.relation_id = @r
    UNION ALL
    SELECT N'Project', N'Klant', p.id, p.id, CAST(COALESCE(p.date_start, p.[date], p.ts_crea) AS date), ISNULL(p.descr, N''), p.id, 0, 0, ISNULL(c50.descr_l1, N''),
           CASE WHEN ISNULL(p.fl_active, 0) = 0 OR p.state = 8 THEN N'Afgesloten' ELSE N'Lopend' END
    FROM TALTENIX.project AS p LEFT JOIN {_db.SchemaPrefix}code AS c50 ON c50.code = 50 AND c50.value = p.state WHERE p.relation_id = @r
    UNION ALL
    SELECT N'Klantbestelling', N'Klant', k.id, k.id, CAST(k.[date] AS date), ISNULL(k.ref_cust, N''), ISNULL(k.project_id, N''), ISNULL(k.total_price_vat_excl, 0), 0, N'',
           CASE WHEN ISNULL(k.fl_transfered, 0) <> 0 THEN N'Uitgevoerd' ELSE N'Open' END
    FROM TALTENIX.order_customer AS k WHERE k.relation_id = @r
    UNION ALL
    SELECT N'Bestelbon', CASE WHEN o.relation_id = @r THEN N'Leverancier' ELSE N'Voor klant' END, o.id, o.id, CAST(o.[date] AS date),
           CASE WHEN o.relation_id = @r THEN ISNULL(o.ref, N'') ELSE ISNULL(o.name, N'') END, ISNULL(o.project_id, N''), ISNULL(t.Waarde, 0), ISNULL(t.OpenWaarde, 0),
           ISNULL(c22.descr_l1, N''), CASE WHEN ISNULL(t.LijnenOpen, 0) = 0 THEN N'Geleverd' ELSE N'Nog te ontvangen' END
    FROM TALTENIX.[order] AS o
    LEFT JOIN {_db.SchemaPrefix}code AS c22 ON c22.code = 22 AND c22.value = o.status
    OUTER APPLY (SELECT SUM(ISNULL(ol.quantity, 0) * ISNULL(ol.costprice, 0)) AS Waarde,
                        SUM(CASE WHEN ISNULL(ol.transfer_id, N'') = N'' THEN ISNULL(ol.quantity, 0) ELSE ISNULL(ol.backorder, 0) END * ISNULL(ol.costprice, 0)) AS OpenWaarde,
                        SUM(CASE WHEN ISNULL(ol.quantity, 0) <> 0 AND (ISNULL(ol.transfer_id, N'') = N'' AND ISNULL(ol.transfer_type, 0) = 0 OR ISNULL(ol.backorder, 0) <> 0) THEN 1 ELSE 0 END) AS LijnenOpen
                 FROM TALTENIX.order_line AS ol WHERE ol.invoice_id = o.id) AS t
    WHERE o.relation_id = @r OR o.customer_id = @r
    UNION ALL
    SELECT CASE WHEN a.[type] = 2 THEN N'Aankoop-creditnota' ELSE N'Aankoopfactuur' END, CASE WHEN a.supplier_id = @r THEN N'Leverancier' ELSE N'Voor klant' END,
           ISNULL(a.acc_journal, N''), CAST(a.id AS nvarchar(20)), CAST(a.invoice_date AS date),
           CASE WHEN a.supplier_id = @r THEN ISNULL(a.invoice_id, N'') ELSE ISNULL(a.supplier_name, N'') END, ISNULL(a.project_id, N''),
           CASE WHEN a.[type] = 2 THEN -1 ELSE 1 END * ISNULL(a.total_price_excl, 0),
           CASE WHEN @betaald = 1 AND ISNULL(a.fl_paid, 0) = 0 THEN CASE WHEN a.[type] = 2 THEN -1 ELSE 1 END * ISNULL(a.total_price_incl, 0) ELSE 0 END,
           ISNULL(c67.descr_l1, N''),
           CASE WHEN @betaald = 0 THEN N'' WHEN ISNULL(a.fl_paid, 0) <> 0 THEN N'Betaald' WHEN a.date_expiration < @vandaag AND a.[type] = 1 THEN N'Vervallen' ELSE N'Open' END
    FROM TALTENIX.purchase AS a LEFT JOIN {_db.SchemaPrefix}code AS c67 ON c67.code = 67 AND c67.value = a.status WHERE a.supplier_id = @r OR a.customer_id = @r
) AS x;

SELECT * FROM #d ORDER BY Datum DESC, Soort, Nummer DESC;

SELECT ISNULL(SUM(CASE WHEN Soort IN (N'Factuur', N'Creditnota') AND Datum > DATEADD(year, -1, @vandaag) THEN Bedrag END), 0) AS OmzetJaar,
       ISNULL(SUM(CASE WHEN Soort IN (N'Factuur', N'Creditnota') AND Datum > DATEADD(year, -2, @vandaag) AND Datum <= DATEADD(year, -1, @vandaag) THEN Bedrag END), 0) AS OmzetVorigJaar,
       ISNULL(SUM(CASE WHEN Soort IN (N'Factuur', N'Creditnota') THEN [Open] END), 0) AS Openstaand,
       ISNULL(SUM(CASE WHEN Soort = N'Factuur' AND Toestand = N'Vervallen' THEN [Open] END), 0) AS Vervallen,
       ISNULL(SUM(CASE WHEN Soort IN (N'Offerte', N'Verkoopofferte') AND Toestand = N'Lopend' AND Datum >= DATEADD(month, -6, @vandaag) THEN Bedrag END), 0) AS LopendeOffertes,
       SUM(CASE WHEN Soort IN (N'Offerte', N'Verkoopofferte') AND Toestand = N'Lopend' AND Datum >= DATEADD(month, -6, @vandaag) THEN 1 ELSE 0 END) AS LopendeOffertesAantal,
       ISNULL(SUM(CASE WHEN Soort IN (N'Leveringsbon', N'Werkbon') THEN [Open] END), 0) AS NogTeFactureren,
       ISNULL(SUM(CASE WHEN Soort IN (N'Aankoopfactuur', N'Aankoop-creditnota') AND Rol = N'Leverancier' AND Datum > DATEADD(year, -1, @vandaag) THEN Bedrag END), 0) AS AankoopJaar,
       ISNULL(SUM(CASE WHEN Soort = N'Bestelbon' AND Rol = N'Leverancier' THEN [Open] END), 0) AS NogTeOntvangen,
       ISNULL(SUM(CASE WHEN Soort IN (N'Aankoopfactuur', N'Aankoop-creditnota') AND Rol = N'Leverancier' THEN [Open] END), 0) AS TeBetalen,
       @betaald AS BetalingLeveranciersBijgehouden, @klantBetaald AS BetalingKlantenBijgehouden
FROM #d;

SELECT DATEFROMPARTS(YEAR(Datum), MONTH(Datum), 1) AS Maand,
       SUM(CASE WHEN Soort IN (N'Factuur', N'Creditnota') THEN Bedrag ELSE 0 END) AS Verkoop,
       SUM(CASE WHEN Soort IN (N'Aankoopfactuur', N'Aankoop-creditnota') AND Rol = N'Leverancier' THEN Bedrag ELSE 0 END) AS Aankoop
FROM #d WHERE Datum >= DATEADD(month, -23, DATEFROMPARTS(YEAR(@vandaag), MONTH(@vandaag), 1)) AND Datum <= @vandaag
GROUP BY DATEFROMPARTS(YEAR(Datum), MONTH(Datum), 1) ORDER BY 1;

-- Betaalgedrag: gemiddeld aantal dagen van factuurdatum tot laatste betaling, voor facturen die het voorbije jaar betaald werden.
SELECT AVG(CAST(DATEDIFF(day, i.[date], p.laatste) AS float)) AS Dagen, COUNT(*) AS Aantal
FROM TALTENIX.invoice AS i
JOIN (SELECT invoice_id, [type], MAX([date]) AS laatste FROM TALTENIX.invoice_payment
      WHERE document = 0 AND [type] = 1 AND [date] >= DATEADD(month, -12, @vandaag) GROUP BY invoice_id, [type]) AS p ON p.invoice_id = i.id AND p.[type] = i.[type]
WHERE i.relation_id = @r AND i.[type] = 1 AND ISNULL(i.fl_paid, 0) <> 0 AND p.laatste >= i.[date];
DROP TABLE #d;"

        ' #d exists only in this connection's session, which is why the whole script runs as one
        ' batch on one connection. Customer invoice rows carry Bedrag from total_price_vat_excl
        ' but Open from total_price minus total_paid, and credit notes (type 2) are negated in
        ' both. For example, a credit note with total_price 121 and nothing paid gives Open -121.
        ' Their Sleutel is id|type, so an invoice and a credit note sharing an id stay
        ' distinguishable. Purchase rows use the journal as Nummer and the numeric id as Sleutel.
        Using conn = Await _db.OpenAsync(Threading.CancellationToken.None)
            ' The @r parameter comes from the anonymous object. The command timeout is 120
            ' seconds, and the call cannot be cancelled.
            Using rd = Await conn.QueryMultipleAsync(New CommandDefinition(sql, New With {.r = relatieId}, Nothing, 120))
                ' The list is buffered so the reader can advance to the next result set.
                Dim lijst = (Await rd.ReadAsync(Of Relatiedocument)(True)).ToList()
                ' The summary SELECT has aggregates and no GROUP BY, so it returns exactly one row
                ' even when #d is empty.
                Dim overzicht = Await rd.ReadFirstAsync(Of Relatieoverzicht)()
                ' The tuple is filled by column position: Maand, Verkoop, Aankoop.
                Dim maanden = Await rd.ReadAsync(Of (Maand As Date, Verkoop As Double, Aankoop As Double))(True)
                ' Only months that contain at least one document in #d come back. Gaps are not
                ' filled with zero rows, and the list is empty when nothing falls in the window.
                ' The window starts on the first day of the month 23 months before the current one
                ' and ends today, so it covers at most 24 months, in ascending order. Verkoop sums
                ' signed invoice and credit note amounts. Aankoop counts only purchase rows where
                ' the relation is the supplier.
                overzicht.Maanden = maanden.Select(Function(x) (x.Maand, x.Verkoop, x.Aankoop)).ToList()
                ' Betaalgedrag: alleen invullen als er facturen het voorbije jaar betaald werden.
                Dim betaald = Await rd.ReadFirstAsync(Of (Double?, Integer))()
                ' AVG over zero rows is NULL while COUNT(*) still returns 0, hence the nullable
                ' Double. The count guard leaves DagenTotBetaling at its existing value when no
                ' type 1 invoice of this relation is flagged paid with a last payment in the past
                ' 12 months on or after its invoice date.
                If betaald.Item2 > 0 Then overzicht.DagenTotBetaling = betaald.Item1
                ' The count is set even when it is 0, so callers can tell that there is no payment
                ' data, as opposed to an average of 0 days.
                overzicht.BetaaldeFacturen = betaald.Item2
                ' The list is sorted newest date first, then by Soort, then by Nummer descending.
                ' The summary windows are relative to today: OmzetJaar takes invoices dated after
                ' one year ago, and OmzetVorigJaar the year before that. LopendeOffertes and its
                ' count cover only running estimates of the past six months. Amounts keep their
                ' signs, so a credit note lowers both the yearly revenue and Openstaand.
                Return (lijst, overzicht)
            End Using
        End Using
    End Function
End Class
End Namespace
