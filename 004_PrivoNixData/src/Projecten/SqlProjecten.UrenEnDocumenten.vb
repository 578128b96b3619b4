Option Strict On
Option Explicit On

Imports PrivoNix.Data.Shared
Imports PrivoNix.Lijsten
Imports PrivoNix.Projecten
Imports Dapper

Namespace Projecten
Partial Public Class SqlProjecten
    Implements IProjecten, IWeergavebron

#Region "Algemene gegevens"

    ''' <summary>
    ''' Returns the project's labour lines, newest first, with seqnr breaking ties on the same date.
    ''' Kost and Verkoop include transport. Medewerker falls back to the line's own name when no
    ''' employee matches, and an empty name counts as missing.
    ''' </summary>
    Public Async Function UrenAsync(id As String) As Task(Of List(Of ProjectUurLijn)) Implements IProjecten.UrenAsync
        ' The query and the mapping to ProjectUurLijn both run inside this block, and the
        ' connection is disposed when it ends, also when the query throws. Null hours and prices
        ' come back as 0 and null descriptions or documents as empty text, and a project without
        ' labour lines gives an empty list.
        Using connection = Await _db.OpenAsync()
            ' The remark is cast to nvarchar(400), so longer text is cut off.
            Dim uren = Await connection.QueryAsync(Of UurRij)(
            "
SELECT CAST(l.[date] AS date) AS Datum, COALESCE(e.name, NULLIF(l.name, N''), N'') AS Medewerker, ISNULL(l.labor_descr, N'') AS Arbeid,
       ISNULL(l.hours, 0) AS Uren, ISNULL(l.total_costprice, 0) + ISNULL(l.total_transport_costprice, 0) AS Kost,
       ISNULL(l.total_salesprice, 0) + ISNULL(l.total_transport_salesprice, 0) AS Verkoop, CAST(ISNULL(l.invoice, 0) AS bit) AS Doorrekenen,
       ISNULL(l.document_id, N'') AS Document, ISNULL(l.validation_type, 0) AS Validatie, ISNULL(CAST(l.remark AS nvarchar(400)), N'') AS Opmerking
FROM TALTENIX.followup_labor_analytical AS l LEFT JOIN TALTENIX.employee AS e ON e.id = l.employee_id
WHERE l.project_id = @id ORDER BY l.[date] DESC, l.seqnr DESC;", New With {.id = id})

            ' The numeric validation_type is turned into text through Validaties.
            Return uren.Select(Function(r) New ProjectUurLijn With {
            .Datum = r.Datum, .Medewerker = r.Medewerker, .Arbeid = r.Arbeid, .Uren = r.Uren, .Kost = r.Kost, .Verkoop = r.Verkoop,
            .Doorrekenen = r.Doorrekenen, .Document = r.Document, .Validatie = Naam(Validaties, r.Validatie), .Opmerking = r.Opmerking
        }).ToList()
        End Using
    End Function

    ''' <summary>
    ''' Gathers the documents linked to project id from eight tables into one list: estimates, sales
    ''' estimates, invoices and credit notes, delivery notes, work orders, order confirmations,
    ''' purchase orders and progress statements. Status is the document's own state; Toestand is
    ''' derived through CASE branches checked in order, so for a delivery note the cancelled flag
    ''' wins over the transferred flag. Open is the amount still outstanding: for an unpaid credit
    ''' note (type 2) with total_price 100 and total_paid 40 it is -1 * (100 - 40) = -60, and its
    ''' Bedrag is negated too.
    ''' </summary>
    Public Async Function DocumentenAsync(id As String) As Task(Of List(Of ProjectDocument)) Implements IProjecten.DocumentenAsync
        ' Every branch must keep eight columns in the same order: Soort, Nummer, Datum,
        ' Omschrijving, Bedrag, Status, Toestand, Open. Names and types come from the first
        ' branch, and ORDER BY Datum sorts the whole union. String.Format puts _db.Sys in front of
        ' each code table, so any literal brace added to this SQL must be doubled.
        Dim statement = String.Format("
DECLARE @vandaag date = CAST(GETDATE() AS date);
SELECT CASE pe.type WHEN 1 THEN N'Offerte' ELSE N'Offerte meerwerk' END AS Soort, e.id AS Nummer, CAST(e.[date] AS date) AS Datum,
       ISNULL(e.descr, N'') AS Omschrijving, ISNULL(e.total_price, 0) AS Bedrag,
       CASE WHEN ISNULL(e.fl_approved, 0) <> 0 THEN N'Goedgekeurd' ELSE N'' END AS Status,
       CASE WHEN ISNULL(e.fl_approved, 0) <> 0 THEN N'Goedgekeurd' ELSE N'Lopend' END AS Toestand, CAST(0 AS float) AS [Open]
FROM TALTENIX.project_estimates AS pe JOIN TALTENIX.estimate AS e ON e.id = pe.estimate_id WHERE pe.project_id = @id
UNION ALL
SELECT N'Verkoopofferte', s.id, CAST(s.[date] AS date), ISNULL(s.ref_cust, N''),
       (SELECT ISNULL(SUM(ISNULL(quantity, 0) * ISNULL(unit_price, 0)), 0) FROM TALTENIX.sales_estimate_line WHERE invoice_id = s.id), ISNULL(c56.descr_l1, N''),
       CASE WHEN ISNULL(s.fl_transfered, 0) <> 0 OR EXISTS (SELECT 1 FROM TALTENIX.sales_estimate_line WHERE invoice_id = s.id AND ISNULL(transfer_type, 0) <> 0) THEN N'Omgezet'
            WHEN ISNULL(s.fl_finished, 0) <> 0 THEN N'Afgewerkt' ELSE N'Lopend' END, 0
FROM TALTENIX.sales_estimate AS s LEFT JOIN {0}code AS c56 ON c56.code = 56 AND c56.value = s.status WHERE s.project_id = @id
UNION ALL
SELECT CASE i.type WHEN 2 THEN N'Creditnota' ELSE N'Factuur' END, i.id, CAST(i.[date] AS date), ISNULL(i.ref_cust, N''),
       CASE WHEN i.type = 2 THEN -1 ELSE 1 END * ISNULL(i.total_price_vat_excl, 0),
       CASE WHEN ISNULL(i.fl_paid, 0) <> 0 THEN N'Betaald' ELSE N'Open' END,
       CASE WHEN ISNULL(i.fl_paid, 0) <> 0 THEN N'Betaald' WHEN i.date_expiration < @vandaag AND i.type = 1 THEN N'Vervallen' ELSE N'Open' END,
       CASE WHEN ISNULL(i.fl_paid, 0) = 0 THEN CASE WHEN i.type = 2 THEN -1 ELSE 1 END * (ISNULL(i.total_price, 0) - ISNULL(i.total_paid, 0)) ELSE 0 END
FROM TALTENIX.invoice AS i WHERE i.project_id = @id
UNION ALL
SELECT N'Leveringsbon', d.id, CAST(d.[date] AS date), ISNULL(d.ref_cust, N''), ISNULL(d.total_price_vat_excl, 0), ISNULL(c55.descr_l1, N''),
       CASE WHEN ISNULL(d.fl_cancelled, 0) <> 0 THEN N'Geannuleerd' WHEN ISNULL(d.fl_transfered, 0) <> 0 THEN N'Gefactureerd' ELSE N'Nog te factureren' END,
       CASE WHEN ISNULL(d.fl_cancelled, 0) = 0 AND ISNULL(d.fl_transfered, 0) = 0 THEN ISNULL(d.total_price_vat_excl, 0) ELSE 0 END
FROM TALTENIX.delivery AS d LEFT JOIN {1}code AS c55 ON c55.code = 55 AND c55.value = d.status WHERE d.project_id = @id
UNION ALL
SELECT N'Werkbon', w.id, CAST(w.[date] AS date), ISNULL(w.ref_cust, N''), ISNULL(w.total_price, 0),
       CASE WHEN ISNULL(w.fl_finished, 0) <> 0 THEN N'Afgewerkt' ELSE N'Open' END,
       CASE WHEN ISNULL(w.fl_canceled, 0) <> 0 THEN N'Geannuleerd' WHEN ISNULL(w.fl_invoice, 0) <> 0 OR ISNULL(w.fl_transfered, 0) <> 0 THEN N'Gefactureerd'
            WHEN ISNULL(w.fl_finished, 0) <> 0 THEN N'Nog te factureren' ELSE N'Open' END,
       CASE WHEN ISNULL(w.fl_canceled, 0) = 0 AND ISNULL(w.fl_finished, 0) <> 0 AND ISNULL(w.fl_invoice, 0) = 0 AND ISNULL(w.fl_transfered, 0) = 0 THEN ISNULL(w.total_price, 0) ELSE 0 END
FROM TALTENIX.workdoc AS w WHERE w.project_id = @id
UNION ALL
SELECT CASE WHEN ISNULL(oc.fl_jobpreparation, 0) <> 0 THEN N'Werkvoorbereiding' ELSE N'Orderbevestiging' END, oc.id, CAST(oc.[date] AS date), ISNULL(oc.ref_cust, N''),
       ISNULL(oc.total_price_vat_excl, 0), ISNULL(c51.descr_l1, N''),
       CASE WHEN ISNULL(oc.fl_cancelled, 0) <> 0 THEN N'Geannuleerd' WHEN ISNULL(oc.fl_transfered, 0) <> 0 THEN N'Doorgeboekt'
            WHEN ISNULL(oc.fl_finished, 0) <> 0 THEN N'Afgewerkt' ELSE N'Open' END, 0
FROM TALTENIX.order_customer AS oc LEFT JOIN {2}code AS c51 ON c51.code = 51 AND c51.value = oc.state WHERE oc.project_id = @id
UNION ALL
SELECT N'Bestelbon', o.id, CAST(o.[date] AS date), ISNULL(o.name, N''), ISNULL(t.Waarde, 0),
       CASE WHEN ISNULL(o.fl_finished, 0) <> 0 THEN N'Afgewerkt' ELSE N'' END,
       CASE WHEN ISNULL(t.LijnenOpen, 0) = 0 THEN N'Geleverd' WHEN o.delivery_date > '19000101' AND o.delivery_date < @vandaag THEN N'Te laat' ELSE N'Nog te ontvangen' END,
       CASE WHEN ISNULL(t.LijnenOpen, 0) = 0 THEN 0 ELSE ISNULL(t.OpenWaarde, 0) END
FROM TALTENIX.[order] AS o
LEFT JOIN (SELECT ol.invoice_id, SUM(ISNULL(ol.quantity, 0) * ISNULL(ol.costprice, 0)) AS Waarde,
                  SUM(CASE WHEN ISNULL(ol.transfer_id, N'') = N'' THEN ISNULL(ol.quantity, 0) ELSE ISNULL(ol.backorder, 0) END * ISNULL(ol.costprice, 0)) AS OpenWaarde,
                  SUM(CASE WHEN ISNULL(ol.quantity, 0) <> 0 AND (ISNULL(ol.transfer_id, N'') = N'' AND ISNULL(ol.transfer_type, 0) = 0 OR ISNULL(ol.backorder, 0) <> 0) THEN 1 ELSE 0 END) AS LijnenOpen
           FROM TALTENIX.order_line AS ol JOIN TALTENIX.[order] AS oo ON oo.id = ol.invoice_id WHERE oo.project_id = @id GROUP BY ol.invoice_id) AS t ON t.invoice_id = o.id
WHERE o.project_id = @id
UNION ALL
SELECT N'Vorderingsstaat', CAST(v.state_id AS nvarchar(20)), CAST(v.[date] AS date), ISNULL(CAST(v.remark AS nvarchar(200)), N''), ISNULL(v.total_price, 0),
       CASE WHEN ISNULL(v.ok, 0) <> 0 THEN N'Goedgekeurd' ELSE N'' END,
       CASE WHEN ISNULL(v.fl_invoiced, 0) <> 0 THEN N'Gefactureerd' WHEN ISNULL(v.ok, 0) = 0 THEN N'Niet goedgekeurd' ELSE N'Nog te factureren' END,
       CASE WHEN ISNULL(v.fl_invoiced, 0) = 0 THEN ISNULL(v.total_price, 0) ELSE 0 END
FROM TALTENIX.state_project AS v WHERE v.project_id = @id
ORDER BY Datum DESC;", _db.Sys, _db.Sys, _db.Sys)

        ' The statement is formatted before the connection is opened, so nothing is held open
        ' while the SQL text is built. @vandaag is fixed once per batch, so the invoice branch
        ' (Vervallen only for type 1 past date_expiration) and the purchase order branch (Te laat
        ' only when delivery_date lies after 1900-01-01 and before today) compare against the same
        ' day.
        Using connection = Await _db.OpenAsync()
            ' Dapper binds the single @id to every branch and to the order-line subquery, and maps
            ' the columns by name onto ProjectDocument. In that subquery a line counts as open
            ' when it has a quantity and either has no transfer_id with transfer_type 0 or has a
            ' backorder; a purchase order with no open lines is Geleverd with Open 0, otherwise
            ' Open sums quantity, or backorder once a transfer_id is set, times costprice.
            Dim documenten = Await connection.QueryAsync(Of ProjectDocument)(
            statement, New With {.id = id})

            ' A project without any documents yields an empty list. Rows are sorted newest first
            ' across all kinds, and because ORDER BY names only Datum, documents of different
            ' kinds on the same date have no fixed order among themselves.
            Return documenten.ToList()
        End Using
    End Function

    ''' <summary>
    ''' Sets the project manager and stamps the change with the server time and _db.Gebruiker.
    ''' </summary>
    Public Async Function ProjectleiderAsync(id As String, werknemerId As Integer) As Task Implements IProjecten.ProjectleiderAsync
        ' werknemerId is written as given without being checked against the employee table here,
        ' and Using disposes the connection even when the update fails.
        Using connection = Await _db.OpenAsync()
            ' The affected row count is ignored, so an unknown id changes nothing and raises no
            ' error.
            Await connection.ExecuteAsync(
            "UPDATE TALTENIX.project SET project_manager = @werknemerId, ts_modif = GETDATE(), user_modif = @gebruiker WHERE id = @id",
            New With {.id = id, .werknemerId = werknemerId, .gebruiker = _db.Gebruiker})
        End Using
    End Function

#End Region

End Class
End Namespace
