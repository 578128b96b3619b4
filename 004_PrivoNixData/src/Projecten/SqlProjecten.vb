Imports System.Threading
Imports PrivoNix.Lijsten
Imports PrivoNix.Projecten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Projecten
Partial Public Class SqlProjecten : Implements IProjecten, IWeergavebron

    '   *** Gegevensklassen
    Private Class FicheKop
        ''' <summary>
        ''' Text properties start as an empty string, so any that is never assigned reads as ""
        ''' rather than Nothing. ProjectleiderId, WerfleiderId and Afstand start at 0.
        ''' </summary>
        Public Property KlantNummer As String = ""
        Public Property Adres As String = ""
        Public Property ReferentieKlant As String = ""
        Public Property OnzeReferentie As String = ""

        Public Property AangemaaktDoor As String = ""
        ''' <summary>
        ''' Nullable, unlike the text fields, so a missing date stays distinct from DateTime's
        ''' default value instead of showing up as a real date.
        ''' </summary>
        Public Property GewijzigdOp As DateTime?
        Public Property GewijzigdDoor As String = ""
        Public Property ProjectleiderId As Integer
        Public Property WerfleiderId As Integer
        Public Property Afstand As Double

        ''' <summary>
        ''' A Boolean kept beside two separate address sets, the Lev* fields and the Klant* fields,
        ''' each split into street, postcode and municipality.
        ''' </summary>
        Public Property MetLeveringsadres As Boolean

        Public Property LevStraat As String = ""
        Public Property LevPostcode As String = ""
        Public Property LevGemeente As String = ""

        Public Property KlantStraat As String = ""
        Public Property KlantPostcode As String = ""
        Public Property KlantGemeente As String = ""
    End Class
    ''' <summary>
    ''' One cost line. Bron and Validatie hold integer codes of the kind keyed in Bronnen and
    ''' Validaties below, so Naam can turn them into text. An unknown code gives "".
    ''' </summary>
    Private Class KostRij
        Public Property Id As Integer
        Public Property Handmatig As Boolean
        Public Property Datum As DateTime?
        Public Property Soort As Integer
        Public Property Bron As Integer
        Public Property Document As String = ""
        Public Property Omschrijving As String = ""
        Public Property Aantal As Double
        Public Property Eenheid As String = ""
        Public Property Kost As Double
        Public Property Verkoop As Double
        Public Property Doorrekenen As Boolean
        Public Property Validatie As Integer
    End Class
    ''' <summary>
    ''' One hour line. Unlike KostRij it has no Id, and it holds hours, cost and sale as separate
    ''' Doubles rather than a quantity with a unit.
    ''' </summary>
    Private Class UurRij
        Public Property Datum As DateTime?
        Public Property Medewerker As String = ""
        Public Property Arbeid As String = ""
        Public Property Uren As Double
        Public Property Kost As Double
        Public Property Verkoop As Double
        Public Property Doorrekenen As Boolean
        Public Property Document As String = ""
        Public Property Validatie As Integer
        Public Property Opmerking As String = ""
    End Class
    ''' <summary>
    ''' Client details for a project. BtwType, BtwCode and Munt stay raw integer codes, and the text
    ''' fields default to "".
    ''' </summary>
    Private Class KlantVoorProject
        Public Property Naam As String = ""
        Public Property Tel As String = ""
        Public Property Fax As String = ""
        Public Property Email As String = ""
        Public Property BtwType As Integer
        Public Property BtwCode As Integer
        Public Property Munt As Integer
    End Class

    ''' <summary>
    ''' Assigned only in the constructor. Analyse reads its Sys prefix to reach the code table,
    ''' while every other table in the query uses the fixed TALTENIX schema.
    ''' </summary>
    Private ReadOnly _db As TaltenixDatabase
    ' De koppel-score en de projecten van de laatste volledige lading, met het tijdstip ervan.
    Private _koppeling As Double?
    Private _laatste As List(Of ProjectKort)
    Private _laatsteOp As Date

    ''' <summary>
    ''' Only stores the database. Instellingen needs no work here because its initializer already
    ''' creates a ProjectInstellingen.
    ''' </summary>
    Public Sub New(db As TaltenixDatabase)
        _db = db
    End Sub

    ''' <summary>
    ''' LeesAsync reads EigenBedrijf from this object on every call. Replacing or editing it
    ''' therefore changes which projects the next load flags as Intern.
    ''' </summary>
    Public Property Instellingen As New ProjectInstellingen Implements IProjecten.Instellingen

    Public Function WeergaveKolommen() As List(Of WeergaveKolom) Implements IWeergavebron.WeergaveKolommen
        ' Returns a new list on each call, with one column per catalogue entry in catalogue order.
        Return WeergaveCatalogus().Select(Function(k) k.Kolom).ToList()
    End Function

    ''' <summary>Het teken van een factuurbedrag: creditnota's (type 2) tellen negatief.</summary>
    Private Const Teken As String = "CASE WHEN i.[type] = 2 THEN -1 ELSE 1 END"

    ''' <summary>Soort werk (validation_type) van kost- en uurlijnen, met de namen van de urenregels.</summary>
    Friend Shared ReadOnly Validaties As Dictionary(Of Integer, String) =
        Global.PrivoNix.Uren.UrenRegels.Validaties.Select(Function(n, i) (n, i)).Where(Function(x) x.n <> "").ToDictionary(Function(x) x.i, Function(x) x.n)

    ''' <summary>Herkomst (source) van kost- en uurlijnen, zoals bij de voorraadbewegingen.</summary>
    Friend Shared ReadOnly Bronnen As Dictionary(Of Integer, String) =
        Enumerable.Range(1, 11).ToDictionary(Function(b) b, Function(b) Global.PrivoNix.Voorraad.VoorraadBron.Naam(b))

    ''' <summary>De naam van een code uit een van de lijsten hierboven; "" voor een onbekende code.</summary>
    Private Shared Function Naam(lijst As Dictionary(Of Integer, String), code As Integer) As String
        ' Serves both Validaties and Bronnen. A code with no key gives "". For Validaties that
        ' includes every position whose name was empty; for Bronnen it includes any code outside 1
        ' to 11.
        Dim n As String = Nothing
        Return If(lijst.TryGetValue(code, n), n, "")
    End Function

    ''' <summary>Een bedrag uit een rij van een procedure, de kolomnaam zonder onderscheid van hoofdletters; 0 als het ontbreekt.</summary>
    Private Shared Function Bedrag(rij As IDictionary(Of String, Object), kolom As String) As Double
        ' Walks the row's keys in order and takes the first that matches, ignoring case. When none
        ' matches, FirstOrDefault yields a default pair whose Value is Nothing, which the next
        ' line turns into 0. Each call is linear in the number of columns.
        Dim w = rij.FirstOrDefault(Function(kv) String.Equals(kv.Key, kolom, StringComparison.OrdinalIgnoreCase)).Value
        Return If(w Is Nothing OrElse TypeOf w Is DBNull, 0, Convert.ToDouble(w))
    End Function

    Private Delegate Function KeyMapper(Of TSleutel, TWaarde)(sleutel As TSleutel) As TWaarde

    ''' <summary>Waarom een budget niet bewaard kan worden, of "". Zonder budget is er niets te controleren.</summary>
    Private Shared Function BudgetFout(b As ProjectBudget) As String
        ' Without a budget there is nothing to reject. Only the sign of the five amounts is
        ' checked, and zero passes: Materiaal 0 with Diversen 10 returns "", while Materieel -1
        ' returns the message.
        If b Is Nothing Then Return ""
        If {b.Materiaal, b.Materieel, b.Onderaanneming, b.Diversen, b.Overschrijding}.Any(Function(x) x < 0) Then Return "Een budget kan niet negatief zijn."
        Return ""
    End Function

    ''' <summary>
    ''' De analyse van de projecten in twee resultaten: eerst de projecten (ProjectKort), dan de
    ''' cijfers per project en kostsoort (Kostsoortcijfers). Met <paramref name="enkel"/> enkel het
    ''' project @id. Het bedrijf @eigenBedrijf (naam of klantnummer) is de klant van de interne projecten.
    ''' </summary>
    Private Function Analyse(enkel As Boolean) As String
        ' Each aggregate is grouped per project; with enkel every source is narrowed to @id first.
        Dim en = Function(kolom As String) If(enkel, $" AND {kolom} = @id", "")
        ' The first statement gives one row per project. Each LEFT JOINed subquery is already
        ' grouped per project, so joining several cannot multiply rows or double sums.
        ' Gefactureerd adds, to invoiced lines, the sales of cost and hour lines with invoice = 1
        ' and no transfer_invoice_id. GefactureerdNaStaat sums invoices dated on or after the
        ' oldest uninvoiced state. With no open state that date is NULL, no invoice matches, and
        ' ISNULL gives 0. Open orders count only undelivered quantity on active orders: 10 ordered
        ' and 4 delivered at 2.5 gives 15.
        Return $"
SELECT p.id AS Id, ISNULL(p.descr, N'') AS Omschrijving, ISNULL(p.relation_id, 0) AS KlantId, ISNULL(COALESCE(r.name, p.name), N'') AS Klant,
       ISNULL(p.state, 0) AS StatusCode, ISNULL(cs.descr_l1, N'') AS Status, ISNULL(p.project_manager, 0) AS ProjectleiderId,
       ISNULL(pl.name, N'') AS Projectleider, ISNULL(wl.name, N'') AS Werfleider, CASE WHEN ISNULL(o.aantal, 0) > 0 THEN N'Aanneming' ELSE N'Regie' END AS Aard, ISNULL(p.dossier, N'') AS Dossier,
       CAST(p.date_start AS date) AS Start, CAST(p.date_end AS date) AS Einde, p.ts_crea AS Aangemaakt, CAST(ISNULL(p.fl_active, 0) AS bit) AS Actief,
       CAST(CASE WHEN @eigenBedrijf <> N'' AND (r.ref = @eigenBedrijf OR COALESCE(r.name, p.name) = @eigenBedrijf) THEN 1 ELSE 0 END AS bit) AS Intern,
       CAST(ISNULL(p.fl_locked, 0) AS bit) AS Geblokkeerd, CAST(CASE WHEN ISNULL(o.aantal, 0) > 0 THEN 1 ELSE 0 END AS bit) AS HeeftOfferte,
       ISNULL(eu.uren, 0) AS UrenOfferte, ISNULL(u.regie, 0) AS UrenRegie, ISNULL(u.uren, 0) AS UrenGepresteerd,
       ISNULL(o.basis, 0) AS VerkoopBasis, ISNULL(o.meerwerk, 0) AS VerkoopMeerwerk, ISNULL(k.verkoop, 0) + ISNULL(u.verkoop, 0) AS VerkoopNacalculatie,
       ISNULL(k.kost, 0) AS KostNacalculatie, ISNULL(u.kost, 0) AS KostArbeid, ISNULL(u.transport, 0) AS KostTransport,
       ISNULL(b.besteld, 0) AS OpenBestellingen, ISNULL(rs.waarde, 0) AS Reservatie,
       ISNULL(f.bedrag, 0) + ISNULL(k.regieOpen, 0) + ISNULL(u.regieOpen, 0) AS Gefactureerd, ISNULL(f.bedrag, 0) AS GefactureerdExclRegie,
       ISNULL(s.totaal, 0) AS Gevorderd, CAST(ISNULL(pt.working_expense, 0) AS float) AS BedrijfskostPerUur,
       CAST(pt.finished_projectleader AS float) AS PctLeider, ISNULL(p.estimated_total_hours_to_execute, 0) AS UrenLeider,
       (SELECT MAX(x.d) FROM (VALUES (k.laatste), (u.laatste), (f.laatste)) AS x (d)) AS LaatsteActiviteit, f.laatste AS LaatsteFactuur,
       ISNULL(s.aantal, 0) AS Staten, s.laatste AS LaatsteStaat, ISNULL(s.open, 0) AS StatenOpen, ISNULL(s.bedragOpen, 0) AS BedragStatenOpen,
       s.oudsteOpen AS OudsteOpenStaat, ISNULL(s.nietGoedgekeurd, 0) AS StatenNietGoedgekeurd,
       ISNULL((SELECT SUM({Teken} * ISNULL(il.quantity, 0) * ISNULL(il.unit_price, 0))
               FROM TALTENIX.invoice AS i JOIN TALTENIX.invoice_line AS il ON il.invoice_id = i.id AND il.[type] = i.[type]
               WHERE i.project_id = p.id AND i.[date] >= s.oudsteOpen), 0) AS GefactureerdNaStaat
FROM TALTENIX.project AS p
LEFT JOIN TALTENIX.relation AS r ON r.id = p.relation_id
LEFT JOIN {_db.Sys}code AS cs ON cs.code = 50 AND cs.value = p.state
LEFT JOIN TALTENIX.employee AS pl ON pl.id = p.project_manager AND p.project_manager > 0
LEFT JOIN TALTENIX.employee AS wl ON wl.id = p.yard_manager AND p.yard_manager > 0
LEFT JOIN TALTENIX.project_totals AS pt ON pt.project_id = p.id
LEFT JOIN (SELECT pe.project_id, COUNT(*) AS aantal, SUM(CASE WHEN pe.[type] = 1 THEN ISNULL(e.total_price, 0) ELSE 0 END) AS basis,
                  SUM(CASE WHEN pe.[type] = 1 THEN 0 ELSE ISNULL(e.total_price, 0) END) AS meerwerk
           FROM TALTENIX.project_estimates AS pe JOIN TALTENIX.estimate AS e ON e.id = pe.estimate_id
           WHERE 1 = 1{en("pe.project_id")} GROUP BY pe.project_id) AS o ON o.project_id = p.id
LEFT JOIN (SELECT pe.project_id, SUM(ISNULL(ei.total_hours, 0)) AS uren
           FROM TALTENIX.project_estimates AS pe JOIN TALTENIX.estimate_item AS ei ON ei.estimate_id = pe.estimate_id
           WHERE 1 = 1{en("pe.project_id")} GROUP BY pe.project_id) AS eu ON eu.project_id = p.id
LEFT JOIN (SELECT project_id, SUM(ISNULL(total_costprice, 0)) AS kost, SUM(CASE WHEN invoice = 1 THEN ISNULL(total_salesprice, 0) ELSE 0 END) AS verkoop,
                  SUM(CASE WHEN invoice = 1 AND ISNULL(transfer_invoice_id, N'') = N'' THEN ISNULL(total_salesprice, 0) ELSE 0 END) AS regieOpen, MAX([date]) AS laatste
           FROM TALTENIX.followup_cost WHERE ISNULL(project_id, N'') <> N''{en("project_id")} GROUP BY project_id) AS k ON k.project_id = p.id
LEFT JOIN (SELECT project_id, SUM(ISNULL(hours, 0)) AS uren, SUM(CASE WHEN validation_type = 3 THEN ISNULL(hours, 0) ELSE 0 END) AS regie,
                  SUM(ISNULL(total_costprice, 0)) AS kost, SUM(ISNULL(total_transport_costprice, 0)) AS transport,
                  SUM(CASE WHEN invoice = 1 THEN ISNULL(total_salesprice, 0) + ISNULL(total_transport_salesprice, 0) ELSE 0 END) AS verkoop,
                  SUM(CASE WHEN invoice = 1 AND ISNULL(transfer_invoice_id, N'') = N'' THEN ISNULL(total_salesprice, 0) + ISNULL(total_transport_salesprice, 0) ELSE 0 END) AS regieOpen,
                  MAX([date]) AS laatste
           FROM TALTENIX.followup_labor_analytical WHERE ISNULL(project_id, N'') <> N''{en("project_id")} GROUP BY project_id) AS u ON u.project_id = p.id
LEFT JOIN (SELECT i.project_id, SUM({Teken} * ISNULL(il.quantity, 0) * ISNULL(il.unit_price, 0)) AS bedrag, MAX(i.[date]) AS laatste
           FROM TALTENIX.invoice AS i JOIN TALTENIX.invoice_line AS il ON il.invoice_id = i.id AND il.[type] = i.[type]
           WHERE ISNULL(i.project_id, N'') <> N''{en("i.project_id")} GROUP BY i.project_id) AS f ON f.project_id = p.id
LEFT JOIN (SELECT ol.project_id, SUM((ISNULL(ol.quantity, 0) - ISNULL(ol.quantity_delivered, 0)) * ISNULL(ol.unit_price, 0)) AS besteld
           FROM TALTENIX.[order] AS bo JOIN TALTENIX.order_line AS ol ON ol.invoice_id = bo.id
           WHERE ISNULL(bo.fl_active, 0) <> 0 AND ISNULL(ol.quantity, 0) > ISNULL(ol.quantity_delivered, 0) AND ISNULL(ol.project_id, N'') <> N''{en("ol.project_id")}
           GROUP BY ol.project_id) AS b ON b.project_id = p.id
LEFT JOIN (SELECT sr.projectnr, SUM(ISNULL(sr.qty_reserved, 0) * ISNULL(st.costprice, 0)) AS waarde
           FROM TALTENIX.stock_reservation AS sr LEFT JOIN TALTENIX.stock AS st ON st.art_id = sr.art_id AND st.art_type = sr.art_type
           WHERE ISNULL(sr.projectnr, N'') <> N''{en("sr.projectnr")} GROUP BY sr.projectnr) AS rs ON rs.projectnr = p.id
LEFT JOIN (SELECT project_id, COUNT(*) AS aantal, SUM(ISNULL(total_price, 0)) AS totaal, MAX([date]) AS laatste,
                  SUM(CASE WHEN ISNULL(fl_invoiced, 0) = 0 THEN 1 ELSE 0 END) AS [open],
                  SUM(CASE WHEN ISNULL(fl_invoiced, 0) = 0 THEN ISNULL(total_price, 0) ELSE 0 END) AS bedragOpen,
                  MIN(CASE WHEN ISNULL(fl_invoiced, 0) = 0 THEN [date] END) AS oudsteOpen,
                  SUM(CASE WHEN ISNULL(ok, 0) = 0 THEN 1 ELSE 0 END) AS nietGoedgekeurd
           FROM TALTENIX.state_project WHERE 1 = 1{en("project_id")} GROUP BY project_id) AS s ON s.project_id = p.id
WHERE 1 = 1{en("p.id")}
ORDER BY p.id;

SELECT x.ProjectId, x.KostsoortId, SUM(x.Budget) AS Budget, SUM(x.BudgetUren) AS BudgetUren, SUM(x.Werkelijk) AS Werkelijk,
       SUM(x.WerkelijkeUren) AS WerkelijkeUren, SUM(x.Besteld) AS Besteld
FROM (
    -- Het budget: dat van het project waar het ingevuld is, anders de kost van de gekoppelde offertes.
    SELECT p.id AS ProjectId, v.soort AS KostsoortId,
           CASE WHEN ISNULL(v.projectbudget, 0) <> 0 OR v.soort = 2 THEN ISNULL(v.projectbudget, 0) + CASE WHEN v.soort = 2 THEN ISNULL(eb.arbeid, 0) ELSE 0 END
                ELSE CASE v.soort WHEN 1 THEN ISNULL(eb.materiaal, 0) WHEN 3 THEN ISNULL(eb.materieel, 0) WHEN 4 THEN ISNULL(eb.onderaanneming, 0) ELSE ISNULL(eb.diversen, 0) END END AS Budget,
           CASE WHEN v.soort = 2 THEN ISNULL(eb.uren, 0) ELSE 0 END AS BudgetUren, 0.0 AS Werkelijk, 0.0 AS WerkelijkeUren, 0.0 AS Besteld
    FROM TALTENIX.project AS p
    LEFT JOIN (SELECT pe.project_id, SUM(ISNULL(ei.total_costprice_material, 0)) AS materiaal, SUM(ISNULL(ei.total_costprice_labor, 0)) AS arbeid,
                      SUM(ISNULL(ei.total_costprice_equipment, 0)) AS materieel, SUM(ISNULL(ei.total_costprice_subcontract, 0)) AS onderaanneming,
                      SUM(ISNULL(ei.extra_cost, 0)) AS diversen, SUM(ISNULL(ei.total_hours, 0)) AS uren
               FROM TALTENIX.project_estimates AS pe JOIN TALTENIX.estimate_item AS ei ON ei.estimate_id = pe.estimate_id
               WHERE 1 = 1{en("pe.project_id")} GROUP BY pe.project_id) AS eb ON eb.project_id = p.id
    CROSS APPLY (VALUES (1, p.budget_material), (2, CAST(NULL AS float)), (3, p.budget_equipment), (4, p.budget_subcontract), (0, p.budget_extra_cost)) AS v (soort, projectbudget)
    WHERE 1 = 1{en("p.id")}
    UNION ALL
    SELECT project_id, ISNULL(art_type, 0), 0.0, 0.0, ISNULL(total_costprice, 0), 0.0, 0.0
    FROM TALTENIX.followup_cost WHERE ISNULL(project_id, N'') <> N''{en("project_id")}
    UNION ALL
    SELECT project_id, 2, 0.0, 0.0, ISNULL(total_costprice, 0), ISNULL(hours, 0), 0.0
    FROM TALTENIX.followup_labor_analytical WHERE ISNULL(project_id, N'') <> N''{en("project_id")}
    UNION ALL
    SELECT project_id, 9, 0.0, 0.0, ISNULL(total_transport_costprice, 0), 0.0, 0.0
    FROM TALTENIX.followup_labor_analytical WHERE ISNULL(total_transport_costprice, 0) <> 0 AND ISNULL(project_id, N'') <> N''{en("project_id")}
    UNION ALL
    SELECT ol.project_id, ISNULL(ol.art_type, 0), 0.0, 0.0, 0.0, 0.0, (ISNULL(ol.quantity, 0) - ISNULL(ol.quantity_delivered, 0)) * ISNULL(ol.unit_price, 0)
    FROM TALTENIX.[order] AS bo JOIN TALTENIX.order_line AS ol ON ol.invoice_id = bo.id
    WHERE ISNULL(bo.fl_active, 0) <> 0 AND ISNULL(ol.quantity, 0) > ISNULL(ol.quantity_delivered, 0) AND ISNULL(ol.project_id, N'') <> N''{en("ol.project_id")}
) AS x
GROUP BY x.ProjectId, x.KostsoortId
ORDER BY x.ProjectId, x.KostsoortId;"
    End Function

    ''' <summary>
    ''' Loads projects with their figures per cost type: one project when id is given, otherwise all
    ''' projects, all in a single batch of queries.
    ''' </summary>
    Private Async Function LeesAsync(conn As SqlConnection, id As String, annuleer As CancellationToken) As Task(Of List(Of ProjectKort))

        '   Lees projecten en hun kostsoortcijfers
        Dim sql = Analyse(id IsNot Nothing)
        ' id Nothing selects the all-projects query. A missing own company is sent as an empty
        ' string rather than Nothing. The timeout is 180 seconds.
        Dim definitie As New CommandDefinition(sql, New With {.id = id, .eigenBedrijf = If(Me.Instellingen.EigenBedrijf, "")},
                commandTimeout:=180, flags:=CommandFlags.Buffered, cancellationToken:=annuleer)
        ' The grid reader is disposed at End Using, so both result sets must be read inside this
        ' block.
        Using resultatenGroep = Await conn.QueryMultipleAsync(definitie)
            ' Result sets are read in the order the batch returns them: projects first, then their
            ' figures.
            Dim lijst As List(Of ProjectKort) = (Await resultatenGroep.ReadAsync(Of ProjectKort)).ToList
            ' The second set is one UNION ALL summed per project and cost type. It starts with
            ' five budget rows per project (types 1, 2, 3, 4 and 0), then cost lines by art_type,
            ' hours as type 2, transport as type 9 and open order lines. A non-zero project budget
            ' beats the estimates: budget_material 300 gives 300, while budget_material 0 with
            ' estimate material 500 gives 500. For type 2 the project budget is a NULL cast, so
            ' its budget is the estimate labour alone.
            Dim cijfers As List(Of Kostsoortcijfers) = (Await resultatenGroep.ReadAsync(Of Kostsoortcijfers)).ToList
            ' Project ids are matched ignoring case.
            Dim perProject As ILookup(Of String, Kostsoortcijfers) = cijfers.ToLookup(Function(s) s.ProjectId, StringComparer.OrdinalIgnoreCase)

            ' Each project receives only the figures whose ProjectId equals its Id, ignoring case.
            ' Figures for an id that is not in lijst are dropped.
            For Each p In lijst
                ' A project with no figures gets an empty list, never Nothing, because a lookup
                ' returns an empty sequence for a missing key.
                p.Kostsoorten = perProject(p.Id).OrderBy(Function(s) s.KostsoortId).ToList
                ' The name is filled per figure from its code alone. That includes a type such as
                ' 9, which gets actuals from transport but never a budget row.
                For Each k In p.Kostsoorten
                    k.Kostsoort = Projectanalyse.KostsoortNaam(k.KostsoortId)
                Next k
            Next p

            ' The value is returned from inside Using, and the grid reader is disposed afterwards.
            ' The list holds no reader, since both result sets were already materialized with
            ' ToList.
            Return lijst
        End Using


    End Function


End Class
End Namespace
