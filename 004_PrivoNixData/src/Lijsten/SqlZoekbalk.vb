' Answers search-bar queries for invoices, work orders, delivery notes, order confirmations, sales
' quotes, purchase orders, purchase invoices, large quotes, dossiers and relations on SQL Server
' through Dapper. Ten of the methods hand a fixed query to LeesAsync, which returns an empty list
' for blank text, opens a connection from the shared database object and binds the values built by
' Parameters. Three of those first put the database's schema prefix into the code-table join with
' String.Format. RelatiesAsync builds its own per-word SQL and parameters and runs the query
' itself.
Imports Microsoft.Data.SqlClient
Imports Dapper
Imports PrivoNix.Zoeken

Namespace Lijsten

    ''' <summary>
    ''' Alle zoekfuncties van de zoekbalk in EEN klasse.
    ''' </summary>
    Public Class SqlZoekbalk
        Implements PrivoNix.Zoeken.IZoekbalk

        ''' <summary>
        ''' Supplies connections through OpenAsync and the SchemaPrefix used by the status-code
        ''' joins.
        ''' </summary>
        Private ReadOnly _db As TaltenixDatabase

        Public Sub New(db As TaltenixDatabase)
            _db = db
        End Sub

        Private Shared Function Parameters(tekst As String, maximum As Integer) As Object
            ' Brackets LIKE wildcards so user text matches literally, for example "10_%" becomes
            ' "10[_][%]". "[" must be replaced first, or the brackets added for "%" and "_" would
            ' be escaped again. Null text counts as empty.
            Dim patroon = (If(tekst, "")).Trim.Replace("[", "[[]").Replace("%", "[%]").Replace("_", "[_]")
            ' maximum is clamped to at least 1, and ruim is ten times that, so maximum 0 gives 1
            ' and 10, and 25 gives 25 and 250. begin is a prefix match ("10[_][%]%") and patroon a
            ' contains match.
            Return New With {.maximum = Math.Max(1, maximum), .ruim = Math.Max(1, maximum) * 10, .begin = patroon & "%", .patroon = "%" & patroon & "%"}
        End Function

        Public Function FacturenAsync(tekst As String, maximum As Integer, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of Global.PrivoNix.Documenten.FactuurKort)) Implements IZoekbalk.FacturenAsync
            ' Like the other document queries, the inner TOP (@ruim) keeps the highest ids among
            ' matches, and the outer query re-sorts those by date and returns @maximum. A match
            ' outside the top ruim ids never appears, however recent its date. The number is
            ' matched as a prefix and the free-text fields as contains.
            Return LeesAsync(Of Global.PrivoNix.Documenten.FactuurKort)(<__>
SELECT TOP (@maximum) * FROM (
    SELECT TOP (@ruim) f.id AS Nummer, f.type AS Soort, CAST(f.[date] AS date) AS Datum, CAST(f.date_expiration AS date) AS Vervaldag,
           ISNULL(f.name, N'') AS Klant, COALESCE(NULLIF(f.ref_cust, N''), NULLIF(f.project_name, N''), NULLIF(f.project_id, N''), N'') AS Referentie,
           ISNULL(f.total_price_vat_excl, 0) AS TotaalExcl, ISNULL(f.total_price, 0) AS TotaalIncl, ISNULL(f.total_paid, 0) AS Betaald,
           CAST(ISNULL(f.fl_paid, 0) AS bit) AS IsBetaald
    FROM TALTENIX.invoice AS f
    WHERE f.id LIKE @begin OR f.name LIKE @patroon OR f.ref_cust LIKE @patroon OR f.OGM LIKE @patroon OR f.project_id LIKE @begin OR f.project_name LIKE @patroon
    ORDER BY f.id DESC) AS x
ORDER BY x.Datum DESC, x.Nummer DESC
OPTION (OPTIMIZE FOR UNKNOWN)</__>.Value, tekst, maximum, annuleer)
        End Function

        Public Function WerkbonnenAsync(tekst As String, maximum As Integer, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of Global.PrivoNix.Documenten.WerkbonKort)) Implements IZoekbalk.WerkbonnenAsync
            ' Rows named 'xxx' are left out. The text join runs only for a nonzero text id, and
            ' turns the linked text into a one-line description of at most 120 characters: CR
            ' becomes a space and LF is removed. A work order counts as invoiced when either the
            ' invoice or the transfer flag is set.
            Return LeesAsync(Of Global.PrivoNix.Documenten.WerkbonKort)(<__>
SELECT TOP (@maximum) x.*, LEFT(REPLACE(REPLACE(ISNULL(CAST(t.txt AS nvarchar(max)), N''), CHAR(13), N' '), CHAR(10), N''), 120) AS Beschrijving
FROM (
    SELECT TOP (@ruim) w.id AS Nummer, CAST(w.[date] AS date) AS Datum, ISNULL(w.name, N'') AS Klant, ISNULL(w.city, N'') AS Gemeente, w.workdescr AS Tekst,
           ISNULL(w.total_price, 0) AS Totaal, CAST(ISNULL(w.fl_finished, 0) AS bit) AS IsAfgewerkt, CAST(ISNULL(w.fl_canceled, 0) AS bit) AS IsGeannuleerd,
           CAST(CASE WHEN ISNULL(w.fl_invoice, 0) &lt;&gt; 0 OR ISNULL(w.fl_transfered, 0) &lt;&gt; 0 THEN 1 ELSE 0 END AS bit) AS IsGefactureerd
    FROM TALTENIX.workdoc AS w
    WHERE ISNULL(w.name, N'') &lt;&gt; N'xxx' AND (w.id LIKE @begin OR w.name LIKE @patroon OR w.city LIKE @begin OR w.ref_cust LIKE @patroon)
    ORDER BY w.id DESC) AS x
LEFT JOIN TALTENIX.txt AS t ON t.txt_id = x.Tekst AND ISNULL(x.Tekst, 0) &lt;&gt; 0
ORDER BY x.Datum DESC, x.Nummer DESC
OPTION (OPTIMIZE FOR UNKNOWN)</__>.Value, tekst, maximum, annuleer)
        End Function

        Public Function LeveringsbonnenAsync(tekst As String, maximum As Integer, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of Global.PrivoNix.Documenten.LeveringsbonKort)) Implements IZoekbalk.LeveringsbonnenAsync
            ' Referentie falls back from customer reference to project name to project id,
            ' skipping empty strings. Project id is matched as a prefix and project name as
            ' contains.
            Return LeesAsync(Of Global.PrivoNix.Documenten.LeveringsbonKort)(<__>
SELECT TOP (@maximum) * FROM (
    SELECT TOP (@ruim) d.id AS Nummer, CAST(d.[date] AS date) AS Datum, ISNULL(d.name, N'') AS Klant,
           COALESCE(NULLIF(d.ref_cust, N''), NULLIF(d.project_name, N''), NULLIF(d.project_id, N''), N'') AS Referentie,
           ISNULL(d.total_price_vat_excl, 0) AS Totaal, CAST(ISNULL(d.fl_finished, 0) AS bit) AS IsAfgewerkt,
           CAST(ISNULL(d.fl_transfered, 0) AS bit) AS IsDoorgeboekt, CAST(ISNULL(d.fl_cancelled, 0) AS bit) AS IsGeannuleerd
    FROM TALTENIX.delivery AS d
    WHERE d.id LIKE @begin OR d.name LIKE @patroon OR d.ref_cust LIKE @patroon OR d.project_id LIKE @begin OR d.project_name LIKE @patroon
    ORDER BY d.id DESC) AS x
ORDER BY x.Datum DESC, x.Nummer DESC
OPTION (OPTIMIZE FOR UNKNOWN)</__>.Value, tekst, maximum, annuleer)
        End Function

        Public Function OrderbevestigingenAsync(tekst As String, maximum As Integer, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of Global.PrivoNix.Documenten.OrderbevestigingKort)) Implements IZoekbalk.OrderbevestigingenAsync
            ' Only rows with a nonzero fl_order are searched. IsDoorgeboekt is computed only for
            ' the returned rows, and is true when any customer order line for that number has a
            ' nonzero transfer_type.
            Return LeesAsync(Of Global.PrivoNix.Documenten.OrderbevestigingKort)(<__>
SELECT TOP (@maximum) x.*,
       CAST(CASE WHEN EXISTS (SELECT 1 FROM TALTENIX.order_line_customer AS l WHERE l.invoice_id = x.Nummer AND ISNULL(l.transfer_type, 0) &lt;&gt; 0) THEN 1 ELSE 0 END AS bit) AS IsDoorgeboekt
FROM (
    SELECT TOP (@ruim) o.id AS Nummer, CAST(o.[date] AS date) AS Datum, CAST(o.delivery_date AS date) AS Leverdatum, ISNULL(o.name, N'') AS Klant,
           COALESCE(NULLIF(o.ref_cust, N''), NULLIF(o.ref, N''), N'') AS Referentie, ISNULL(o.project_id, N'') AS ProjectId, ISNULL(o.dossier_id, N'') AS DossierId,
           ISNULL(o.total_price_vat_excl, 0) AS TotaalExcl, CAST(ISNULL(o.fl_finished, 0) AS bit) AS IsAfgewerkt, CAST(ISNULL(o.fl_cancelled, 0) AS bit) AS IsGeannuleerd
    FROM TALTENIX.order_customer AS o
    WHERE ISNULL(o.fl_order, 0) &lt;&gt; 0
      AND (o.id LIKE @begin OR o.name LIKE @patroon OR o.ref_cust LIKE @patroon OR o.ref LIKE @patroon OR o.project_id LIKE @begin)
    ORDER BY o.id DESC) AS x
ORDER BY x.Datum DESC, x.Nummer DESC
OPTION (OPTIMIZE FOR UNKNOWN)</__>.Value, tekst, maximum, annuleer)
        End Function

        Public Function VerkoopoffertesAsync(tekst As String, maximum As Integer, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of Global.PrivoNix.Documenten.VerkoopofferteKort)) Implements IZoekbalk.VerkoopoffertesAsync
            ' IsOmgezet is true when the header's transfer flag is set or any quote line is
            ' transferred. The intermediate integer Doorgeboekt is also returned through x.*.
            Return LeesAsync(Of Global.PrivoNix.Documenten.VerkoopofferteKort)(<__>
SELECT TOP (@maximum) x.*,
       CAST(CASE WHEN x.Doorgeboekt = 1 OR EXISTS (SELECT 1 FROM TALTENIX.sales_estimate_line AS l WHERE l.invoice_id = x.Nummer AND ISNULL(l.transfer_type, 0) &lt;&gt; 0) THEN 1 ELSE 0 END AS bit) AS IsOmgezet
FROM (
    SELECT TOP (@ruim) s.id AS Nummer, CAST(s.[date] AS date) AS Datum, CAST(s.date_expiration AS date) AS GeldigTot, ISNULL(s.name, N'') AS Klant,
           COALESCE(NULLIF(s.ref_cust, N''), NULLIF(s.project_name, N''), NULLIF(s.ref, N''), N'') AS Referentie,
           ISNULL(s.total_price, 0) AS TotaalIncl, CAST(ISNULL(s.fl_finished, 0) AS bit) AS IsAfgewerkt,
           CASE WHEN ISNULL(s.fl_transfered, 0) &lt;&gt; 0 THEN 1 ELSE 0 END AS Doorgeboekt
    FROM TALTENIX.sales_estimate AS s
    WHERE s.id LIKE @begin OR s.name LIKE @patroon OR s.ref_cust LIKE @patroon OR s.project_name LIKE @patroon OR s.ref LIKE @patroon
    ORDER BY s.id DESC) AS x
ORDER BY x.Datum DESC, x.Nummer DESC
OPTION (OPTIMIZE FOR UNKNOWN)</__>.Value, tekst, maximum, annuleer)
        End Function

        Public Function BestelbonnenAsync(tekst As String, maximum As Integer, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of Global.PrivoNix.Aankoop.BestelbonKort)) Implements IZoekbalk.BestelbonnenAsync
            ' Leverdatum stays null unless it is later than 1900-01-01. The supplier name comes
            ' from the relation and falls back to the name stored on the order. OUTER APPLY
            ' without GROUP BY always yields one row, so an order with no lines gets Lijnen 0 and,
            ' through ISNULL, zero values. OpenWaarde counts the full quantity of untransferred
            ' lines and only the backorder otherwise. For example, quantity 5 at cost 2 with a
            ' transfer id and backorder 2 gives Waarde 10, OpenWaarde 4, and counts as an open
            ' line. In LijnenOpen, AND binds before OR.
            Return LeesAsync(Of Global.PrivoNix.Aankoop.BestelbonKort)(<__>
SELECT TOP (@maximum) x.Nummer, x.Datum, x.LeverancierId, ISNULL(COALESCE(r.name, x.Naam), N'') AS Leverancier, x.ProjectId, x.Referentie, x.Leverdatum,
       ISNULL(t.Waarde, 0) AS Waarde, ISNULL(t.OpenWaarde, 0) AS OpenWaarde, ISNULL(t.Lijnen, 0) AS Lijnen, ISNULL(t.LijnenOpen, 0) AS LijnenOpen, x.Doorgeboekt
FROM (
    SELECT TOP (@ruim) o.id AS Nummer, CAST(o.[date] AS date) AS Datum, ISNULL(o.relation_id, 0) AS LeverancierId, o.name AS Naam,
           ISNULL(o.project_id, N'') AS ProjectId, ISNULL(o.ref, N'') AS Referentie,
           CASE WHEN o.delivery_date > '19000101' THEN CAST(o.delivery_date AS date) END AS Leverdatum, CAST(ISNULL(o.fl_transfered, 0) AS bit) AS Doorgeboekt
    FROM TALTENIX.[order] AS o
    WHERE o.id LIKE @begin OR o.name LIKE @patroon OR o.ref LIKE @patroon OR o.project_id LIKE @begin
    ORDER BY o.id DESC) AS x
LEFT JOIN TALTENIX.relation AS r ON r.id = x.LeverancierId
OUTER APPLY (
    SELECT SUM(ISNULL(ol.quantity, 0) * ISNULL(ol.costprice, 0)) AS Waarde,
           SUM(CASE WHEN ISNULL(ol.transfer_id, N'') = N'' THEN ISNULL(ol.quantity, 0) ELSE ISNULL(ol.backorder, 0) END * ISNULL(ol.costprice, 0)) AS OpenWaarde, COUNT(*) AS Lijnen,
           SUM(CASE WHEN ISNULL(ol.quantity, 0) &lt;&gt; 0 AND (ISNULL(ol.transfer_id, N'') = N'' AND ISNULL(ol.transfer_type, 0) = 0 OR ISNULL(ol.backorder, 0) &lt;&gt; 0) THEN 1 ELSE 0 END) AS LijnenOpen
    FROM TALTENIX.order_line AS ol WHERE ol.invoice_id = x.Nummer) AS t
ORDER BY x.Datum DESC, x.Nummer DESC
OPTION (OPTIMIZE FOR UNKNOWN)</__>.Value, tekst, maximum, annuleer)
        End Function

        Public Function AankoopfacturenAsync(tekst As String, maximum As Integer, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of Global.PrivoNix.Aankoop.AankoopfactuurKort)) Implements IZoekbalk.AankoopfacturenAsync
            ' The supplier invoice number is matched as contains, while project and journal are
            ' matched as prefixes. Betaald is also true when status is 2. Because the template
            ' goes through String.Format, any literal brace added to it must be doubled.
            Dim tpl = <__>
SELECT TOP (@maximum) x.*, ISNULL(COALESCE(r.name, x.Naam), N'') AS Leverancier, ISNULL(c67.descr_l1, N'') AS Status
FROM (
    SELECT TOP (@ruim) p.id AS Id, ISNULL(p.type, 1) AS Soort, ISNULL(p.acc_journal, N'') AS Journaal, ISNULL(p.invoice_id, N'') AS Factuurnummer,
           ISNULL(p.supplier_id, 0) AS LeverancierId, p.supplier_name AS Naam,
           CAST(p.invoice_date AS date) AS Datum, CASE WHEN p.date_expiration > '19000101' THEN CAST(p.date_expiration AS date) END AS Vervaldatum,
           ISNULL(p.total_price_excl, 0) AS Excl, ISNULL(p.total_price_incl, 0) AS Incl,
           CAST(CASE WHEN ISNULL(p.fl_paid, 0) &lt;&gt; 0 OR p.status = 2 THEN 1 ELSE 0 END AS bit) AS Betaald, p.status AS StatusCode, ISNULL(p.project_id, N'') AS ProjectId
    FROM TALTENIX.purchase AS p
    WHERE p.invoice_id LIKE @patroon OR p.supplier_name LIKE @patroon OR p.project_id LIKE @begin OR p.acc_journal LIKE @begin
    ORDER BY p.id DESC) AS x
LEFT JOIN TALTENIX.relation AS r ON r.id = x.LeverancierId
LEFT JOIN {0}code AS c67 ON c67.code = 67 AND c67.value = x.StatusCode
ORDER BY x.Datum DESC, x.Id DESC
OPTION (OPTIMIZE FOR UNKNOWN)</__>.Value
            ' Fills {0} with the schema prefix, so code 67 status descriptions come from that
            ' schema's code table.
            Return LeesAsync(Of Global.PrivoNix.Aankoop.AankoopfactuurKort)(String.Format(tpl, _db.SchemaPrefix), tekst, maximum, annuleer)
        End Function

        Public Function GroteOffertesAsync(tekst As String, maximum As Integer, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of Global.PrivoNix.Offertes.OfferteKort)) Implements IZoekbalk.GroteOffertesAsync
            ' Besides its own fields, a quote also matches when its relation's name contains the
            ' text. The status description is looked up under code 21.
            Dim tpl = <__>
SELECT TOP (@maximum) x.Id, x.Datum, x.KlantId, ISNULL(COALESCE(r.name, x.Naam), N'') AS Klant, x.Omschrijving, x.ReferentieKlant, x.ProjectId,
       x.StatusCode, ISNULL(c21.descr_l1, N'') AS Status, x.Totaal, x.Kost, x.GeldigTot
FROM (
    SELECT TOP (@ruim) e.id AS Id, CAST(e.[date] AS date) AS Datum, ISNULL(e.relation_id, 0) AS KlantId, e.name AS Naam, ISNULL(e.descr, N'') AS Omschrijving,
           ISNULL(e.ref_cust, N'') AS ReferentieKlant, ISNULL(e.project_id, N'') AS ProjectId, ISNULL(e.status, 0) AS StatusCode,
           ISNULL(e.total_price, 0) AS Totaal, ISNULL(e.total_costprice, 0) AS Kost, CAST(e.date_expiration AS date) AS GeldigTot
    FROM TALTENIX.estimate AS e
    WHERE e.id LIKE @begin OR e.name LIKE @patroon OR e.descr LIKE @patroon OR e.ref_cust LIKE @patroon OR e.project_id LIKE @begin
       OR e.relation_id IN (SELECT rr.id FROM TALTENIX.relation AS rr WHERE rr.name LIKE @patroon)
    ORDER BY e.id DESC) AS x
LEFT JOIN TALTENIX.relation AS r ON r.id = x.KlantId
LEFT JOIN {0}code AS c21 ON c21.code = 21 AND c21.value = x.StatusCode
ORDER BY x.Datum DESC, x.Id DESC
OPTION (OPTIMIZE FOR UNKNOWN)</__>.Value
            ' Inserts the schema prefix for the code-21 lookup before the shared read.
            Return LeesAsync(Of Global.PrivoNix.Offertes.OfferteKort)(String.Format(tpl, _db.SchemaPrefix), tekst, maximum, annuleer)
        End Function

        Public Function DossiersAsync(tekst As String, maximum As Integer, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of Global.PrivoNix.Dossiers.DossierKort)) Implements IZoekbalk.DossiersAsync
            ' The dossier id is matched as contains here, not as a prefix. A dossier also matches
            ' through any applicant name. FOR XML PATH joins applicant names in Seqnr order with
            ' ", ", and STUFF drops the leading two characters. TYPE with .value returns the plain
            ' text, so characters such as "&" are not turned into XML entities. Results are sorted
            ' by Id only, and the status is looked up under code 60.
            Dim tpl = <__>
SELECT TOP (@maximum) x.*, ISNULL(c.descr_l1, N'') AS Status,
       ISNULL(STUFF((SELECT N', ' + ISNULL(a.Relation_name, N'') FROM TALTENIX.dossier_estimate_applicants AS a WHERE a.Dossier_id = x.Id ORDER BY a.Seqnr
                     FOR XML PATH(''), TYPE).value('.', 'nvarchar(max)'), 1, 2, N''), N'') AS Aanvragers
FROM (
    SELECT TOP (@ruim) d.id AS Id, COALESCE(NULLIF(d.descr, N''), NULLIF(d.name, N''), N'') AS Omschrijving, CAST(d.[date] AS date) AS Datum,
           ISNULL(d.resource_1, N'') AS Verantwoordelijke, CAST(ISNULL(d.fl_active, 0) AS bit) AS Actief, d.status AS StatusCode
    FROM TALTENIX.dossier AS d
    WHERE d.id LIKE @patroon OR d.descr LIKE @patroon OR d.name LIKE @patroon
       OR d.id IN (SELECT a.Dossier_id FROM TALTENIX.dossier_estimate_applicants AS a WHERE a.Relation_name LIKE @patroon)
    ORDER BY d.id DESC) AS x
LEFT JOIN {0}code AS c ON c.code = 60 AND c.value = x.StatusCode
ORDER BY x.Id DESC
OPTION (OPTIMIZE FOR UNKNOWN)</__>.Value
            ' Inserts the schema prefix for the code-60 lookup before the shared read.
            Return LeesAsync(Of Global.PrivoNix.Dossiers.DossierKort)(String.Format(tpl, _db.SchemaPrefix), tekst, maximum, annuleer)
        End Function

        Public Async Function RelatiesAsync(tekst As String, maximum As Integer, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of Global.PrivoNix.Relaties.RelatieKort)) Implements IZoekbalk.RelatiesAsync
            Dim ruw = (If(tekst, "")).Trim
            ' Splits on the space character only, so other whitespace stays inside a word. At most
            ' six words are used.
            Dim woorden = ruw.Split(" "c, StringSplitOptions.RemoveEmptyEntries).Take(6).ToList
            ' Blank input returns an empty list without opening a connection.
            If woorden.Count = 0 Then Return New List(Of Global.PrivoNix.Relaties.RelatieKort)
            ' tekst, begin and patroon come from the whole trimmed input, without bracket
            ' escaping, and are used only for ranking.
            Dim p As New DynamicParameters(New With {.maximum = Math.Max(1, maximum), .tekst = ruw, .begin = ruw & "%", .patroon = "%" & ruw & "%"})
            ' For each word, w{i} is a contains match, b{i} a prefix match and x{i} an exact
            ' comparison with the id. For "jan gent" this gives w0 "%jan%", b0 "jan%", x0 "jan",
            ' and the same for "gent" with index 1.
            For i = 0 To woorden.Count - 1
                ' Percent signs are trimmed from the ends of each word so they do not stack onto
                ' the added wildcard.
                p.Add($"w{i}", "%" & woorden(i).Trim("%"c) & "%")
                p.Add($"b{i}", woorden(i).Trim("%"c) & "%")
                p.Add($"x{i}", woorden(i))
            Next
            ' Only the index is put into the SQL text, while the words themselves travel as
            ' parameters. Joining with AND means every word must match some field of the relation,
            ' or the name of one of its contacts.
            Dim voorwaarde = String.Join(" AND ",
                woorden.Select(Function(w, i) $"r.id IN (
    SELECT r2.id FROM TALTENIX.relation AS r2
    WHERE r2.name LIKE @w{i} OR r2.city LIKE @b{i} OR r2.ref LIKE @b{i} OR r2.ref_supp LIKE @b{i} OR r2.vat LIKE @w{i}
       OR r2.tel1 LIKE @w{i} OR r2.mobile LIKE @w{i} OR CAST(r2.id AS nvarchar(12)) = @x{i}
    UNION SELECT c.relation_id FROM TALTENIX.relation_contact AS c WHERE c.name LIKE @w{i})"))
            ' Archived relations are excluded, so Gearchiveerd is always 0. Ranking puts exact
            ' customer number, supplier number or id first, then names starting with the text,
            ' then names containing it, then the rest, each group sorted by name.
            Dim sql = $"
SELECT TOP (@maximum) r.id AS Id, ISNULL(r.ref, N'') AS Klantnummer, ISNULL(r.ref_supp, N'') AS Leveranciersnummer, ISNULL(r.name, N'') AS Naam,
       ISNULL(r.city, N'') AS Gemeente, COALESCE(NULLIF(r.tel1, N''), NULLIF(r.mobile, N''), N'') AS Telefoon, ISNULL(r.email, N'') AS Email, ISNULL(r.vat, N'') AS Btw,
       CAST(ISNULL(r.tp_customer, 0) AS bit) AS IsKlant, CAST(ISNULL(r.tp_supplier, 0) AS bit) AS IsLeverancier, CAST(ISNULL(r.tp_subcontract, 0) AS bit) AS IsOnderaannemer,
       CAST(0 AS bit) AS Gearchiveerd
FROM TALTENIX.relation AS r
WHERE {voorwaarde} AND ISNULL(r.archive, 0) = 0
ORDER BY CASE WHEN r.ref = @tekst OR r.ref_supp = @tekst OR CAST(r.id AS nvarchar(12)) = @tekst THEN 0 WHEN r.name LIKE @begin THEN 1 WHEN r.name LIKE @patroon THEN 2 ELSE 3 END, r.name
OPTION (OPTIMIZE FOR UNKNOWN)"
            ' The connection is disposed when the block ends, after ToList has read every row. The
            ' command timeout is 30 seconds.
            Using cn = Await _db.OpenAsync(annuleer)
                Return (Await cn.QueryAsync(Of Global.PrivoNix.Relaties.RelatieKort)(New CommandDefinition(sql, p, commandTimeout:=30, cancellationToken:=annuleer))).ToList
            End Using
        End Function

        ''' <summary>
        ''' Algemeen lees-algoritme voor SQL Server
        ''' </summary>
        Private Async Function LeesAsync(Of T)(sql As String, tekst As String, maximum As Integer, annuleer As Threading.CancellationToken) As Task(Of List(Of T))
            ' Blank or null text returns an empty list without opening a connection, so every
            ' caller of this method gets the same empty-input behaviour.
            If (If(tekst, "")).Trim() = "" Then Return New List(Of T)
            Using cn = Await _db.OpenAsync(annuleer)
                ' Parameters builds a fresh, escaped parameter object on each call. ToList reads
                ' all rows before the Using block disposes the connection.
                Return (Await cn.QueryAsync(Of T)(New CommandDefinition(sql, Parameters(tekst, maximum), commandTimeout:=30, cancellationToken:=annuleer))).ToList()
            End Using
        End Function

    End Class

End Namespace
