' Builds the catalogue of ERP dashboard datasets. Erp creates each DatasetDef through Nieuw, then
' gives it a SQL subquery in Bron, its queryable fields (Veld), its measures (Maat), an optional
' server filter for the "mine" view, and a link back to its list screen. The field and measure
' expressions refer to columns through the alias f, which no subquery defines, so the caller must
' alias Bron as f. The project dataset is different: its rows come from IProjecten in memory and
' its measures are lambdas built with the Getal and Som helpers. The SQL is T-SQL (ISNULL,
' GETDATE, OUTER APPLY).
Option Strict On
Option Explicit On
Option Infer On

Imports PrivoNix.Dashboards
Imports PrivoNix.Projecten
Imports PrivoNix.Data.Projecten

Namespace Dashboards

''' <summary>
''' De datasets van het Dashboard-bouwstuk: één bron per lijstscherm van TALTENIX, de
''' bevraagbare velden (uit de lijstvelden van het menu) en de maten (de totalen en
''' percentages die de lijsten tonen). De SQL mag hier overgeschreven staan: het is
''' pure bouwstuk-catalogus, het schemavoorvoegsel komt uit de TaltenixDatabase.
''' </summary>
Friend NotInheritable Class DashboardCatalogus

    ''' <summary>
    ''' Sorts the lower-cased status description of the c21 code row into four outcomes by substring
    ''' matching on Dutch, French and English words. The first WHEN that matches wins, so order
    ''' matters. "Niet goedgekeurd" also contains "goedgekeurd", but the Verloren branch sees it
    ''' first, so it ends as Verloren. A NULL description becomes '' and falls through to Lopend.
    ''' Any query that uses this text must join the code table under the alias c21.
    ''' </summary>
    Private Const Uitkomst As String =
        "
CASE WHEN LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%cancel%' OR LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%annul%' THEN N'Geannuleerd'
     WHEN LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%verloren%' OR LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%perdu%' OR LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%lost%'
       OR LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%niet goedgekeurd%' OR LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%afgewezen%'
       OR LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%refus%' OR LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%rejected%' THEN N'Verloren'
     WHEN LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%won%' OR LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%gewonnen%' OR LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%gagn%'
       OR LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%besteld%' OR LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%order%' OR LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%goedgekeurd%'
       OR LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%akkoord%' OR LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%approuv%' OR LOWER(ISNULL(c21.descr_l1, N'')) LIKE N'%accept%' THEN N'Gewonnen'
     ELSE N'Lopend' END"

    ''' <summary>
    ''' The constructor is private, so the class can't be instantiated; it only holds shared
    ''' builders.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Builds the link from a dataset back to its list screen: module key, list choice and bar
    ''' caption. Uren and Onderhoud are called with -1 and an empty bar.
    ''' </summary>
    Private Shared Function Openen(ByVal moduleSleutel As String, ByVal keuze As Integer, Optional ByVal balk As String = "") As DatasetOpenen
        Return New DatasetOpenen With {.ModuleSleutel = moduleSleutel, .LijstKeuze = keuze, .Balk = balk}
    End Function

    ''' <summary>
    ''' Every dataset gets its metadata here. The source is always "erp", and the period defaults to
    ''' "12maanden" unless the caller passes "altijd", as the snapshot datasets do together with an
    ''' empty date field.
    ''' </summary>
    Private Shared Function Nieuw(ByVal sleutel As String, ByVal naam As String, ByVal groep As String,
                           ByVal uitleg As String, ByVal menuIds As Integer(), ByVal datum As String,
                           ByVal standaardMaat As String, ByVal standaardGroep As String,
                           Optional ByVal standaardPeriode As String = "12maanden") As DatasetDef
        ' ToList turns the menu id array into a new list, so the caller's array isn't held by the
        ' dataset.
        Return New DatasetDef With {
            .Info = New DashboardDataset With {
                .Sleutel = sleutel, .Naam = naam, .Groep = groep, .Uitleg = uitleg,
                .Bron = "erp", .MenuIds = menuIds.ToList(), .Datum = datum,
                .StandaardMaat = standaardMaat, .StandaardGroep = standaardGroep,
                .StandaardPeriode = standaardPeriode}}
    End Function

    ''' <summary>De ERP-datasets op de TALTENIX-database van <paramref name="db"/>.</summary>
    Public Shared Function Erp(ByVal db As TaltenixDatabase, ByVal projecten As IProjecten) As List(Of DatasetDef)
        ' The schema prefix is applied only to the code and labor_type tables; the other tables
        ' name the TALTENIX schema directly. When projecten is Nothing the project dataset is left
        ' out of the list.
        Dim sys As String = db.SchemaPrefix
        ' Datasets appear in the order they are added. The project dataset sits between Uren and
        ' Aankoopfacturen, and only when projecten is given.
        Dim lijst As New List(Of DatasetDef)

        ' ---------------- Facturen (verkoop) -------------------------------------------
        Dim facturen As DatasetDef = Nieuw("erp:facturen", "Facturen en creditnota's", "Verkoop",
            "Alle verkoopfacturen en creditnota's (creditnota's tellen negatief), zoals de lijst Facturen.",
            New Integer() {14}, "datum", "omzet", "tijd:maand", "12maanden")
        ' Placeholders {0} (Soort) and {1} (Toestand) are filled by String.Format, so any literal
        ' brace added to this SQL must be doubled. Teken is -1 for type 2 (credit notes), so sums
        ' come out net, and a NULL type counts as an invoice. Open0 is the total minus what has
        ' been paid, or 0 once the paid flag is set.
        Dim facturenBasis As String =
        "(
SELECT f.id AS Nummer, CAST(f.[date] AS date) AS Datum, CAST(f.date_expiration AS date) AS Vervaldag, ISNULL(f.name, N'') AS Klant,
       ISNULL(f.project_id, N'') AS Project, ISNULL(ic.name, N'') AS Facturatiebedrijf, ISNULL(pl.name, N'') AS Projectleider,
       ISNULL(f.resource_1, N'') AS GemaaktDoor, {0} AS Soort, {1} AS Toestand,
       ISNULL(f.type, 1) AS Type, CASE WHEN f.type = 2 THEN -1 ELSE 1 END AS Teken,
       ISNULL(f.total_price_vat_excl, 0) AS Excl, ISNULL(f.total_price, 0) AS Incl,
       CASE WHEN ISNULL(f.fl_paid, 0) = 0 THEN ISNULL(f.total_price, 0) - ISNULL(f.total_paid, 0) ELSE 0 END AS Open0
FROM TALTENIX.invoice AS f
LEFT JOIN TALTENIX.invoice_companies AS ic ON ic.id = f.invoice_company
LEFT JOIN TALTENIX.project AS p ON p.id = f.project_id
LEFT JOIN TALTENIX.employee AS pl ON pl.id = p.project_manager)"
        ' Paid takes precedence over overdue. An unpaid invoice that expired yesterday is
        ' Vervallen; one expiring today is still Open, because both sides are cast to date and
        ' compared with a strict <.
        facturen.Bron = String.Format(facturenBasis,
                                      "CASE WHEN f.type = 2 THEN N'Creditnota' ELSE N'Factuur' END",
                                      "CASE WHEN ISNULL(f.fl_paid, 0) <> 0 THEN N'Betaald' WHEN CAST(f.date_expiration AS date) < CAST(GETDATE() AS date) THEN N'Vervallen' ELSE N'Open' END")
        ' Each field has a key, a label, a SQL expression over alias f and a kind (datum or
        ' tekst); the keys are what the measures and defaults refer to.
        facturen.Veld("datum", "Factuurdatum", "f.Datum", "datum", "", "")
        facturen.Veld("vervaldag", "Vervaldag", "f.Vervaldag", "datum", "", "")
        facturen.Veld("klant", "Klant", "f.Klant", "tekst", "Klant", "")
        facturen.Veld("toestand", "Toestand", "f.Toestand", "tekst", "Toestand", "Open, vervallen of betaald, zoals de lijst Facturen.")
        facturen.Veld("soort", "Factuur of creditnota", "f.Soort", "tekst", "Soort", "")
        facturen.Veld("facturatiebedrijf", "Facturatiebedrijf", "f.Facturatiebedrijf", "tekst", "", "")
        facturen.Veld("projectleider", "Projectleider", "f.Projectleider", "tekst", "", "")
        facturen.Veld("project", "Project", "f.Project", "tekst", "", "")
        facturen.Veld("gemaaktdoor", "Gemaakt door", "f.GemaaktDoor", "tekst", "", "")
        facturen.Veld("nummer", "Factuurnummer", "f.Nummer", "tekst", "", "")
        ' Example: an invoice of 1000 excl. VAT and a credit note of 200 give 1*1000 + (-1)*200 =
        ' 800. Across this file, the first flag is True for plain sums and counts and False for
        ' averages, ratios and distinct counts. The second flag is True only for the cost and
        ' margin measures.
        facturen.Maat("omzet", "Omzet excl. btw", "SUM(f.Teken * f.Excl)", "euro", "Facturen min creditnota's, excl. btw.", True, False)
        facturen.Maat("incl", "Bedrag incl. btw", "SUM(f.Teken * f.Incl)", "euro", "", True, False)
        ' Signed like the turnover, so an unpaid credit note lowers the outstanding total.
        facturen.Maat("openstaand", "Openstaand", "SUM(f.Teken * f.Open0)", "euro", "Wat nog niet betaald is (incl. btw).", True, False)
        ' Relies on the literal label 'Vervallen' produced by the Toestand CASE; renaming that
        ' label silently sets this measure to 0.
        facturen.Maat("vervallen", "Vervallen", "SUM(CASE WHEN f.Toestand = N'Vervallen' THEN f.Teken * f.Open0 ELSE 0 END)", "euro", "Openstaand en de vervaldag is voorbij.", True, False)
        ' A NULL type became 1 in the subquery, so such rows are counted as invoices here.
        facturen.Maat("aantal", "Aantal facturen", "SUM(CASE WHEN f.Type = 2 THEN 0 ELSE 1 END)", "getal", "Zonder creditnota's.", True, False)
        facturen.Maat("creditnotas", "Aantal creditnota's", "SUM(CASE WHEN f.Type = 2 THEN 1 ELSE 0 END)", "getal", "", True, False)
        ' AVG skips NULLs, so credit notes leave both the sum and the count. Invoices of 100 and
        ' 300 plus a credit note of 50 average to 200.
        facturen.Maat("gemiddeld", "Gemiddeld factuurbedrag", "AVG(CASE WHEN f.Type = 2 THEN NULL ELSE f.Excl END)", "euro", "Excl. btw, zonder creditnota's.", False, False)
        ' A row qualifies when either the project manager's name or the creator column equals the
        ' @mijn parameter the caller supplies.
        facturen.Server = "f.Projectleider = @mijn OR f.GemaaktDoor = @mijn"
        facturen.Info.MijnMogelijk = True
        facturen.Info.MijnTekst = "Enkel facturen op mijn projecten (projectleider) of die ik maakte"
        facturen.Info.Openen = Openen("Facturen", 0, "Facturen")
        lijst.Add(facturen)

        ' ---------------- Verkoopoffertes (kleine offertes) ----------------------------
        Dim verkoopoffertes As DatasetDef = Nieuw("erp:verkoopoffertes", "Verkoopoffertes", "Verkoop",
            "De (kleine) verkoopoffertes, met hun toestand: open, omgezet, verlopen of afgesloten.",
            New Integer() {51}, "datum", "waarde", "toestand", "12maanden")
        ' Toestand is checked in this order: transferred flag or a transferred line (Omgezet),
        ' then finished (Afgesloten), then expiry before today (Verlopen). The DISTINCT subquery
        ' yields at most one row per estimate, so the join can't duplicate estimates and inflate
        ' COUNT(*) or SUM. Its invoice_id column is matched against the estimate id.
        Dim verkoopofferteBasis As String =
        "(
SELECT s.id AS Nummer, CAST(s.[date] AS date) AS Datum, CAST(s.date_expiration AS date) AS GeldigTot, ISNULL(s.name, N'') AS Klant,
       ISNULL(c56.descr_l1, N'') AS Status, ISNULL(s.project_id, N'') AS Project, ISNULL(s.resource_1, N'') AS GemaaktDoor, ISNULL(s.total_price, 0) AS Waarde,
       CASE WHEN ISNULL(s.fl_transfered, 0) <> 0 OR o.invoice_id IS NOT NULL THEN N'Omgezet'
            WHEN ISNULL(s.fl_finished, 0) <> 0 THEN N'Afgesloten'
            WHEN s.date_expiration < CAST(GETDATE() AS date) THEN N'Verlopen' ELSE N'Open' END AS Toestand
FROM TALTENIX.sales_estimate AS s
LEFT JOIN (SELECT DISTINCT invoice_id FROM TALTENIX.sales_estimate_line WHERE transfer_type <> 0) AS o ON o.invoice_id = s.id
LEFT JOIN {0}code AS c56 ON c56.code = 56 AND c56.value = s.status)"
        ' The only placeholder is the schema prefix for the code table.
        verkoopoffertes.Bron = String.Format(verkoopofferteBasis, sys)
        verkoopoffertes.Veld("datum", "Offertedatum", "f.Datum", "datum", "", "")
        verkoopoffertes.Veld("geldigtot", "Geldig tot", "f.GeldigTot", "datum", "", "")
        verkoopoffertes.Veld("klant", "Klant", "f.Klant", "tekst", "Klant", "")
        verkoopoffertes.Veld("toestand", "Toestand", "f.Toestand", "tekst", "", "")
        verkoopoffertes.Veld("status", "Status", "f.Status", "tekst", "Status", "")
        verkoopoffertes.Veld("project", "Project", "f.Project", "tekst", "", "")
        verkoopoffertes.Veld("gemaaktdoor", "Gemaakt door", "f.GemaaktDoor", "tekst", "", "")
        verkoopoffertes.Veld("nummer", "Offertenummer", "f.Nummer", "tekst", "", "")
        verkoopoffertes.Maat("waarde", "Waarde", "SUM(f.Waarde)", "euro", "", True, False)
        verkoopoffertes.Maat("aantal", "Aantal offertes", "COUNT(*)", "getal", "", True, False)
        verkoopoffertes.Maat("omgezet", "Omgezet (waarde)", "SUM(CASE WHEN f.Toestand = N'Omgezet' THEN f.Waarde ELSE 0 END)", "euro", "", True, False)
        ' NULLIF turns a zero or empty total into NULL instead of a division error, and 100.0
        ' keeps the result fractional. A total of 10000 with 2500 converted gives 25.
        verkoopoffertes.Maat("omgezetpct", "Omgezet (% van de waarde)", "100.0 * SUM(CASE WHEN f.Toestand = N'Omgezet' THEN f.Waarde ELSE 0 END) / NULLIF(SUM(f.Waarde), 0)", "procent", "Hoeveel van de offertewaarde werd een order, bon of factuur.", False, False)
        verkoopoffertes.Server = "f.GemaaktDoor = @mijn"
        verkoopoffertes.Info.MijnMogelijk = True
        verkoopoffertes.Info.MijnTekst = "Enkel offertes die ik maakte"
        verkoopoffertes.Info.Openen = Openen("Verkoopoffertes", 2, "Verkoopoffertes")
        lijst.Add(verkoopoffertes)

        ' ---------------- Grote offertes (calculaties) ----------------------------------
        Dim offertes As DatasetDef = Nieuw("erp:offertes", "Grote offertes", "Verkoop",
            "De grote offertes (calculaties), met hun uitkomst: gewonnen, verloren, geannuleerd of lopend (uit de status, zoals de lijst Grote offertes).",
            New Integer() {32}, "datum", "waarde", "uitkomst", "12maanden")
        ' Klant prefers the relation's name over the name on the estimate. Opvolgen is NULL unless
        ' the follow-up flag is set, because the CASE has no ELSE. {0} receives the Uitkomst CASE,
        ' which needs the c21 alias kept on the code join, and {1} receives the schema prefix.
        Dim offerteBasis As String =
        "(
SELECT e.id AS Nummer, CAST(e.[date] AS date) AS Datum, ISNULL(COALESCE(r.name, e.name), N'') AS Klant, ISNULL(c21.descr_l1, N'') AS Status,
       {0} AS Uitkomst, ISNULL(e.project_id, N'') AS Project, ISNULL(e.user_crea, N'') AS Offertemaker,
       ISNULL(e.total_price, 0) AS Waarde, ISNULL(e.total_costprice, 0) AS Kost,
       CASE WHEN ISNULL(e.fl_followup, 0) <> 0 THEN CAST(e.date_followup AS date) END AS Opvolgen
FROM TALTENIX.estimate AS e
LEFT JOIN TALTENIX.relation AS r ON r.id = e.relation_id
LEFT JOIN {1}code AS c21 ON c21.code = 21 AND c21.value = e.status)"
        offertes.Bron = String.Format(offerteBasis, Uitkomst, sys)
        offertes.Veld("datum", "Offertedatum", "f.Datum", "datum", "", "")
        offertes.Veld("opvolgen", "Opvolgdatum", "f.Opvolgen", "datum", "", "")
        offertes.Veld("uitkomst", "Uitkomst", "f.Uitkomst", "tekst", "Uitkomst", "Gewonnen, verloren, geannuleerd of lopend (uit de status).")
        offertes.Veld("status", "Status", "f.Status", "tekst", "Status", "")
        offertes.Veld("klant", "Klant", "f.Klant", "tekst", "Klant", "")
        offertes.Veld("project", "Project", "f.Project", "tekst", "Project", "")
        offertes.Veld("offertemaker", "Offertemaker (login)", "f.Offertemaker", "tekst", "", "")
        offertes.Veld("nummer", "Offertenummer", "f.Nummer", "tekst", "", "")
        offertes.Maat("waarde", "Waarde", "SUM(f.Waarde)", "euro", "", True, False)
        offertes.Maat("aantal", "Aantal offertes", "COUNT(*)", "getal", "", True, False)
        offertes.Maat("gewonnen", "Gewonnen (waarde)", "SUM(CASE WHEN f.Uitkomst = N'Gewonnen' THEN f.Waarde ELSE 0 END)", "euro", "", True, False)
        offertes.Maat("lopend", "Lopend (waarde)", "SUM(CASE WHEN f.Uitkomst = N'Lopend' THEN f.Waarde ELSE 0 END)", "euro", "", True, False)
        ' Running offers are left out of the denominator. With 3 won, 5 lost, 2 cancelled and 4
        ' running the result is 100*3/10 = 30. If every offer is running the denominator is 0 and
        ' NULLIF yields NULL.
        offertes.Maat("hitrate", "Hit-rate (aantal)", "100.0 * SUM(CASE WHEN f.Uitkomst = N'Gewonnen' THEN 1 ELSE 0 END) / NULLIF(SUM(CASE WHEN f.Uitkomst <> N'Lopend' THEN 1 ELSE 0 END), 0)", "procent", "Gewonnen ÷ (gewonnen + verloren + geannuleerd); lopende offertes tellen niet mee.", False, False)
        offertes.Maat("kost", "Kostprijs", "SUM(f.Kost)", "euro", "", True, True)
        ' An unweighted average of per-offer percentages, counting only offers where value and
        ' cost are both above 0; the others give NULL and AVG ignores them. Offers at 1000/800
        ' (20) and 500/450 (10) average to 15.
        offertes.Maat("marge", "Gemiddelde marge %", "AVG(CASE WHEN f.Waarde > 0 AND f.Kost > 0 THEN (f.Waarde - f.Kost) / f.Waarde * 100 END)", "procent", "Gemiddelde van (waarde − kost) ÷ waarde over de offertes met een kostprijs.", False, True)
        ' Unlike the other datasets this one filters on @login, compared with the creating user
        ' column.
        offertes.Server = "f.Offertemaker = @login"
        offertes.Info.MijnMogelijk = True
        offertes.Info.MijnTekst = "Enkel offertes die ik maakte"
        offertes.Info.Openen = Openen("Offertes", 4, "Offertes")
        lijst.Add(offertes)

        ' ---------------- Werkbonnen ----------------------------------------------------
        Dim werkbonnen As DatasetDef = Nieuw("erp:werkbonnen", "Werkbonnen", "Werkbonnen en uren",
            "Werkbonnen (zonder de geannuleerde), met hun toestand: open, afgewerkt (te factureren) of gefactureerd.",
            New Integer() {71}, "datum", "aantal", "toestand", "12maanden")
        ' The OUTER APPLY with TOP (1) ordered by seq_nr keeps one row per work order even when
        ' several employees are assigned. A work order with none still appears, with Technieker
        ' ''. Cancelled rows and rows whose name is exactly 'xxx' are excluded.
        Dim werkbonBasis As String =
        "(
SELECT w.id AS Nummer, CAST(w.[date] AS date) AS Datum, ISNULL(w.name, N'') AS Klant, ISNULL(w.city, N'') AS Gemeente,
       ISNULL(s.descr_l1, N'') AS Status, {0} AS Toestand, ISNULL(w.project_id, N'') AS Project,
       ISNULL(t.naam, N'') AS Technieker, ISNULL(w.total_price, 0) AS Waarde
FROM TALTENIX.workdoc AS w
LEFT JOIN {1}code AS s ON s.code = 57 AND s.value = w.status
OUTER APPLY (SELECT TOP (1) e.name AS naam FROM TALTENIX.workdoc_employee AS we INNER JOIN TALTENIX.employee AS e ON e.id = we.employee_id
             WHERE we.workdoc_id = w.id ORDER BY we.seq_nr) AS t
WHERE ISNULL(w.fl_canceled, 0) = 0 AND ISNULL(w.name, N'') <> N'xxx')"
        ' Invoiced or transferred is checked before finished, so a finished and invoiced work
        ' order is Gefactureerd and doesn't count as still to invoice.
        werkbonnen.Bron = String.Format(werkbonBasis, "CASE WHEN ISNULL(w.fl_canceled, 0) <> 0 THEN N'Geannuleerd' WHEN ISNULL(w.fl_invoice, 0) <> 0 OR ISNULL(w.fl_transfered, 0) <> 0 THEN N'Gefactureerd' WHEN ISNULL(w.fl_finished, 0) <> 0 THEN N'Afgewerkt' ELSE N'Open' END", sys)
        werkbonnen.Veld("datum", "Datum", "f.Datum", "datum", "", "")
        werkbonnen.Veld("toestand", "Toestand", "f.Toestand", "tekst", "Toestand", "Open, afgewerkt (te factureren) of gefactureerd.")
        werkbonnen.Veld("status", "Status", "f.Status", "tekst", "Status", "")
        werkbonnen.Veld("technieker", "Technieker (de eerste)", "f.Technieker", "tekst", "Technieker", "")
        werkbonnen.Veld("klant", "Klant", "f.Klant", "tekst", "Klant", "")
        werkbonnen.Veld("gemeente", "Gemeente", "f.Gemeente", "tekst", "Gemeente", "")
        werkbonnen.Veld("project", "Project", "f.Project", "tekst", "", "")
        werkbonnen.Veld("nummer", "Werkbonnummer", "f.Nummer", "tekst", "", "")
        werkbonnen.Maat("aantal", "Aantal werkbonnen", "COUNT(*)", "getal", "", True, False)
        werkbonnen.Maat("waarde", "Waarde", "SUM(f.Waarde)", "euro", "", True, False)
        ' Both tefactureren measures depend on the literal label 'Afgewerkt' from the Toestand
        ' CASE.
        werkbonnen.Maat("tefactureren", "Te factureren (aantal)", "SUM(CASE WHEN f.Toestand = N'Afgewerkt' THEN 1 ELSE 0 END)", "getal", "Afgewerkt maar nog niet gefactureerd of overgezet.", True, False)
        werkbonnen.Maat("tefacturerenwaarde", "Te factureren (waarde)", "SUM(CASE WHEN f.Toestand = N'Afgewerkt' THEN f.Waarde ELSE 0 END)", "euro", "", True, False)
        ' The correlated EXISTS matches any assigned employee, not only the first one shown as
        ' Technieker, so "mine" can include work orders listed under a colleague.
        werkbonnen.Server = "EXISTS (SELECT 1 FROM TALTENIX.workdoc_employee AS we INNER JOIN TALTENIX.employee AS e ON e.id = we.employee_id WHERE we.workdoc_id = f.Nummer AND e.name = @mijn)"
        werkbonnen.Info.MijnMogelijk = True
        werkbonnen.Info.MijnTekst = "Enkel werkbonnen waar ik technieker ben"
        werkbonnen.Info.Openen = Openen("Werkbonnen", 2, "Werkbonnen")
        lijst.Add(werkbonnen)

        ' ---------------- Werkbonuren (de arbeidslijnen van de werkbonnen) -------------
        Dim werkbonuren As DatasetDef = Nieuw("erp:werkbonuren", "Uren op werkbonnen", "Werkbonnen en uren",
            "De arbeidslijnen van de werkbonnen: uren en verkoopwaarde per technieker.",
            New Integer() {71}, "datum", "uren", "technieker", "12maanden")
        ' One row per labor line. Lines whose work order can't be found are kept, because ISNULL
        ' turns the missing cancel flag into 0.
        Dim werkbonurenBasis As String =
        "(
SELECT CAST(l.[date] AS date) AS Datum, ISNULL(e.name, N'') AS Technieker, ISNULL(w.name, N'') AS Klant, ISNULL(l.workdoc_id, N'') AS Werkbon,
       ISNULL(l.hours, 0) AS Uren, ISNULL(l.totalsalesprice, 0) AS Verkoop
FROM TALTENIX.workdoc_labor AS l
LEFT JOIN TALTENIX.employee AS e ON e.id = l.employee_id
LEFT JOIN TALTENIX.workdoc AS w ON w.id = l.workdoc_id
WHERE ISNULL(w.fl_canceled, 0) = 0)"
        ' This template has no placeholders, so it is assigned without String.Format; adding one
        ' would also require the Format call.
        werkbonuren.Bron = werkbonurenBasis
        werkbonuren.Veld("datum", "Datum", "f.Datum", "datum", "", "")
        werkbonuren.Veld("technieker", "Technieker", "f.Technieker", "tekst", "Technieker", "")
        werkbonuren.Veld("klant", "Klant", "f.Klant", "tekst", "Klant", "")
        werkbonuren.Veld("werkbon", "Werkbon", "f.Werkbon", "tekst", "", "")
        werkbonuren.Maat("uren", "Uren", "SUM(f.Uren)", "uren", "", True, False)
        werkbonuren.Maat("verkoop", "Verkoopwaarde arbeid", "SUM(f.Verkoop)", "euro", "", True, False)
        ' Filters on the employee of each labor line, so only one's own hours pass.
        werkbonuren.Server = "f.Technieker = @mijn"
        werkbonuren.Info.MijnMogelijk = True
        werkbonuren.Info.MijnTekst = "Enkel mijn uren"
        werkbonuren.Info.Openen = Openen("Werkbonnen", 2, "Werkbonnen")
        lijst.Add(werkbonuren)

        ' ---------------- Uren (nacalculatie) -------------------------------------------
        Dim valCase As String = "CASE ISNULL(l.validation_type, 0) " &
            String.Join(" ", SqlProjecten.Validaties.Select(
                Function(v) $"WHEN {v.Key} THEN N'{v.Value.Replace("'", "''")}'")) &
            " ELSE N'Andere' END"
        Dim uren As DatasetDef = Nieuw("erp:uren", "Uren (nacalculatie)", "Werkbonnen en uren",
            "De gepresteerde uren op projecten (nacalculatie): per werknemer, project, uursoort en soort werk (offerte, meerwerk, regie, …).",
            New Integer() {46, 47}, "datum", "uren", "werknemer", "12maanden")
        ' ProjectNaam joins the project id with the description, falling back to the name when the
        ' description is empty or NULL; id P12 with an empty description and name School gives
        ' "P12 School". A NULL id makes the whole concatenation NULL, which becomes ''. Klant
        ' comes through the project's relation, not from the hour line itself.
        Dim urenBasis As String =
        "(
SELECT CAST(l.[date] AS date) AS Datum, ISNULL(e.name, N'') AS Werknemer, ISNULL(l.project_id, N'') AS Project,
       ISNULL(LTRIM(l.project_id + N' ' + ISNULL(NULLIF(p.descr, N''), ISNULL(p.name, N''))), N'') AS ProjectNaam,
       ISNULL(r.name, N'') AS Klant, ISNULL(pl.name, N'') AS Projectleider, ISNULL(lt.descr_l1, N'') AS Uursoort, {0} AS Validatie,
       CASE WHEN ISNULL(l.invoice, 0) <> 0 THEN N'Ja' ELSE N'Nee' END AS TeFactureren,
       ISNULL(l.hours, 0) AS Uren, ISNULL(l.total_costprice, 0) AS Kost, ISNULL(l.total_salesprice, 0) AS Verkoop
FROM TALTENIX.followup_labor_analytical AS l
LEFT JOIN TALTENIX.employee AS e ON e.id = l.employee_id
LEFT JOIN TALTENIX.project AS p ON p.id = l.project_id
LEFT JOIN TALTENIX.relation AS r ON r.id = p.relation_id
LEFT JOIN TALTENIX.employee AS pl ON pl.id = p.project_manager
LEFT JOIN {1}labor_type AS lt ON lt.id = l.labor_type)"
        ' {0} takes the validation CASE built above and {1} the schema prefix for the labor_type
        ' table.
        uren.Bron = String.Format(urenBasis, valCase, sys)
        uren.Veld("datum", "Datum", "f.Datum", "datum", "", "")
        uren.Veld("werknemer", "Werknemer", "f.Werknemer", "tekst", "", "")
        ' The project field groups on ProjectNaam, not on the bare id.
        uren.Veld("project", "Project", "f.ProjectNaam", "tekst", "", "")
        uren.Veld("klant", "Klant", "f.Klant", "tekst", "", "")
        uren.Veld("projectleider", "Projectleider", "f.Projectleider", "tekst", "", "")
        uren.Veld("uursoort", "Uursoort", "f.Uursoort", "tekst", "", "")
        uren.Veld("validatie", "Soort werk", "f.Validatie", "tekst", "", "Offerte basis, meerwerk, regie, garantie, onderhoud, niet productief.")
        uren.Veld("tefactureren", "Te factureren (ja/nee)", "f.TeFactureren", "tekst", "", "")
        uren.Maat("uren", "Uren", "SUM(f.Uren)", "uren", "", True, False)
        uren.Maat("verkoop", "Verkoopwaarde", "SUM(f.Verkoop)", "euro", "", True, False)
        uren.Maat("kost", "Loonkost", "SUM(f.Kost)", "euro", "", True, True)
        uren.Maat("werknemers", "Aantal werknemers", "COUNT(DISTINCT f.Werknemer)", "getal", "", False, False)
        ' A row qualifies when the employee who booked it or the project's manager matches @mijn.
        uren.Server = "f.Werknemer = @mijn OR f.Projectleider = @mijn"
        uren.Info.MijnMogelijk = True
        uren.Info.MijnTekst = "Enkel mijn uren en de uren op mijn projecten"
        uren.Info.Openen = Openen("Uren", -1, "")
        lijst.Add(uren)

        ' ---------------- Projecten (projectanalyse) -----------------------------------
        If projecten IsNot Nothing Then lijst.Add(Projectdataset(projecten))

        ' ---------------- Aankoopfacturen -----------------------------------------------
        Dim aankoopBron As New Aankoop.SqlAankoopfacturen(db)
        ' This dataset wraps the query that SqlAankoopfacturen.Basis returns and relies on its
        ' columns (Soort, Afgekeurd, Wachtend, Goedkeurders, BetalingBijgehouden, Betaald, R1–N3).
        Dim aankoopfacturen As DatasetDef = Nieuw("erp:aankoopfacturen", "Aankoopfacturen", "Aankoop",
            "Aankoopfacturen en creditnota's (negatief), met goedkeuring en betaling zoals de lijst Aankoopfacturen.",
            New Integer() {79}, "datum", "bedrag", "tijd:maand", "12maanden")
        ' SoortCode keeps the raw type because Soort is replaced by a label. Goedkeuring is
        ' checked in this order: rejected, then a non-empty waiting list (Te keuren), then
        ' non-empty approvers (Goedgekeurd), otherwise ''. Betaling is '' when payments aren't
        ' tracked, so tebetalen then sums nothing.
        aankoopfacturen.Bron = String.Format(
            "(
SELECT f.Id AS Nummer, f.Datum, f.Vervaldatum, f.Leverancier, f.ProjectId AS Project, f.Status, f.Soort AS SoortCode,
       {0} AS Soort, {1} AS Goedkeuring,
       {2} AS Betaling, CASE WHEN f.Soort = 2 THEN -1 ELSE 1 END AS Teken,
       f.Excl, f.Incl, CAST(f.Betaald AS int) AS Betaald, f.R1, f.R2, f.N1, f.N2, f.N3
FROM ({3}) AS f)",
            "CASE WHEN f.Soort = 2 THEN N'Creditnota' ELSE N'Factuur' END",
            "CASE WHEN f.Afgekeurd = 1 THEN N'Afgekeurd' WHEN f.Wachtend <> N'' THEN N'Te keuren' WHEN f.Goedkeurders <> N'' THEN N'Goedgekeurd' ELSE N'' END",
            "CASE WHEN f.BetalingBijgehouden = 0 THEN N'' WHEN f.Betaald = 1 THEN N'Betaald' WHEN f.Vervaldatum < CAST(GETDATE() AS date) THEN N'Vervallen' ELSE N'Open' END",
            aankoopBron.Basis(False))
        aankoopfacturen.Veld("datum", "Factuurdatum", "f.Datum", "datum", "", "")
        aankoopfacturen.Veld("vervaldatum", "Vervaldag", "f.Vervaldatum", "datum", "", "")
        aankoopfacturen.Veld("leverancier", "Leverancier", "f.Leverancier", "tekst", "Leverancier", "")
        aankoopfacturen.Veld("project", "Project", "f.Project", "tekst", "Project", "")
        aankoopfacturen.Veld("status", "Status", "f.Status", "tekst", "Status", "")
        aankoopfacturen.Veld("soort", "Factuur of creditnota", "f.Soort", "tekst", "Soort", "")
        aankoopfacturen.Veld("goedkeuring", "Goedkeuring", "f.Goedkeuring", "tekst", "Goedkeuring", "")
        aankoopfacturen.Veld("betaling", "Betaling", "f.Betaling", "tekst", "Betaling", "")
        aankoopfacturen.Veld("nummer", "Nummer", "f.Nummer", "tekst", "", "")
        aankoopfacturen.Maat("bedrag", "Aankoop excl. btw", "SUM(f.Teken * f.Excl)", "euro", "Facturen min creditnota's.", True, False)
        aankoopfacturen.Maat("incl", "Aankoop incl. btw", "SUM(f.Teken * f.Incl)", "euro", "", True, False)
        aankoopfacturen.Maat("tebetalen", "Nog te betalen", "SUM(CASE WHEN f.Betaling IN (N'Open', N'Vervallen') THEN f.Teken * f.Incl ELSE 0 END)", "euro", "Enkel als de betalingen in TALTENIX bijgehouden worden.", True, False)
        ' Uses SoortCode because Soort holds text at this level; comparing Soort with 2 would no
        ' longer work.
        aankoopfacturen.Maat("aantal", "Aantal facturen", "SUM(CASE WHEN f.SoortCode = 2 THEN 0 ELSE 1 END)", "getal", "", True, False)
        ' Matches @mijn against any of the five responsible or approver columns.
        aankoopfacturen.Server = "@mijn IN (f.R1, f.R2, f.N1, f.N2, f.N3)"
        aankoopfacturen.Info.MijnMogelijk = True
        aankoopfacturen.Info.MijnTekst = "Enkel facturen waar ik verantwoordelijke of goedkeurder ben"
        aankoopfacturen.Info.Openen = Openen("Aankoopfacturen", 3, "Aankoopfacturen")
        lijst.Add(aankoopfacturen)

        ' ---------------- Voorraad — het snapshot van nu -------------------------------
        Dim toestand As String = "
CASE WHEN o.Aantal <= 0 THEN 1
     WHEN o.Minimum > 0 AND o.Aantal < o.Minimum THEN 2
     WHEN o.Maximum > 0 AND o.Aantal > o.Maximum THEN 3
     WHEN o.LaatsteBeweging IS NULL OR o.LaatsteBeweging < DATEADD(month, -12, CAST(GETDATE() AS date)) THEN 4
     ELSE 0 END"
        ' One row per article per stock location; the inner join drops articles without a location
        ' row. Minimum and maximum come from the per-location table when the system flag (read
        ' with TOP (1) and cross-joined onto every row) is non-zero, and from the article
        ' otherwise. Reservations are summed per article, location and position, and ordered
        ' quantities per article only. This text has no outer parentheses because it is placed
        ' inside FROM (...).
        Dim voorraadBasis As String =
        "
SELECT s.art_id AS ArtId, s.art_type AS ArtType, ISNULL(s.call_id, N'') AS Code, ISNULL(s.call_id2, N'') AS Code2, ISNULL(s.ref, N'') AS Ean,
       ISNULL(s.descr_l1, N'') AS Omschrijving, ISNULL(s.unit, N'') AS Eenheid, sl.location_id AS LocatieId, ISNULL(l.location, N'') AS Locatie,
       ISNULL(sl.[position], N'') AS Plaats, ISNULL(sl.qty_on_stock, 0) AS Aantal, ISNULL(r.q, 0) AS Gereserveerd, ISNULL(s.costprice, 0) AS Aankoopprijs,
       CASE WHEN sys.pl <> 0 THEN ISNULL(sc.minimum, 0) ELSE ISNULL(s.minimum, 0) END AS Minimum,
       CASE WHEN sys.pl <> 0 THEN ISNULL(sc.maximum, 0) ELSE ISNULL(s.maximum, 0) END AS Maximum,
       ISNULL(b.besteld, 0) AS Besteld, ISNULL(rel.name, N'') AS Leverancier, ISNULL(s.supp_ref, N'') AS RefLeverancier,
       ISNULL(CAST(c.descr_l1 AS nvarchar(200)), N'') AS Catalogus, ISNULL(CAST(g.descr_l1 AS nvarchar(200)), N'') AS Groep, ISNULL(v.vendor, N'') AS Fabrikant,
       h.laatste AS LaatsteBeweging, CAST(ISNULL(s.fl_active, 1) AS bit) AS Actief
FROM TALTENIX.stock AS s
INNER JOIN TALTENIX.stock_location AS sl ON sl.art_id = s.art_id AND sl.art_type = s.art_type
INNER JOIN TALTENIX.location AS l ON l.id = sl.location_id
LEFT JOIN TALTENIX.stock_loc AS sc ON sc.art_id = sl.art_id AND sc.art_type = sl.art_type AND sc.location_id = sl.location_id
LEFT JOIN (SELECT art_id, art_type, location_id, ISNULL([position], N'') AS pos, SUM(ISNULL(qty_reserved, 0)) AS q
           FROM TALTENIX.stock_reservation GROUP BY art_id, art_type, location_id, ISNULL([position], N'')) AS r ON r.art_id = sl.art_id AND r.art_type = sl.art_type AND r.location_id = sl.location_id AND r.pos = ISNULL(sl.[position], N'')
LEFT JOIN TALTENIX.[catalog] AS c ON c.id = s.catalog_id
LEFT JOIN TALTENIX.[group] AS g ON g.id = s.group_id
LEFT JOIN TALTENIX.vendor AS v ON v.id = s.vendor_id
LEFT JOIN TALTENIX.relation AS rel ON rel.id = s.supplier_id
CROSS JOIN (SELECT TOP (1) ISNULL(fl_stock_minmaxperlocation, 0) AS pl FROM TALTENIX.[system]) AS sys
LEFT JOIN (SELECT art_id, art_type, location_id, MAX([date]) AS laatste
           FROM TALTENIX.stock_history GROUP BY art_id, art_type, location_id) AS h ON h.art_id = sl.art_id AND h.art_type = sl.art_type AND h.location_id = sl.location_id
LEFT JOIN (SELECT ol.art_id, ol.art_type,
                  SUM(CASE WHEN ISNULL(ol.project_id, N'') = N'' AND ISNULL(ol.customer_id, 0) = 0 THEN ISNULL(ol.quantity, 0) - ISNULL(ol.quantity_delivered, 0)
                           WHEN ISNULL(ol.quantity_surplus, 0) > 0 THEN ol.quantity_surplus ELSE 0 END) AS besteld
           FROM TALTENIX.[order] AS o INNER JOIN TALTENIX.order_line AS ol ON ol.invoice_id = o.id
           WHERE ISNULL(o.fl_active, 0) <> 0
             AND (ISNULL(ol.transfer_type, 0) = 0 OR ISNULL(ol.quantity, 0) <> ISNULL(ol.quantity_delivered, 0))
           GROUP BY ol.art_id, ol.art_type) AS b ON b.art_id = s.art_id AND b.art_type = s.art_type"

        ' An empty date field together with "altijd" makes this a snapshot that is not filtered by
        ' period.
        Dim voorraad As DatasetDef = Nieuw("erp:voorraad", "Voorraad", "Voorraad",
            "De voorraad zoals nu, per artikel en locatie (enkel actieve artikels), met de toestand zoals in Voorraad.",
            New Integer() {54, 61}, "", "waarde", "locatie", "altijd")
        ' {0} receives the numeric toestand CASE, checked in order: stock at or below 0, then
        ' under a positive minimum, over a positive maximum, then no movement in 12 months or
        ' never. Stock 0 with minimum 5 is therefore 'Geen voorraad', not 'Onder minimum'. Artikel
        ' joins type and id (1 and 42 give '1:42'), so it identifies an article across locations.
        voorraad.Bron = String.Format("(
SELECT o.Code, o.Omschrijving, o.Locatie, o.Groep, o.Catalogus, o.Leverancier, o.Fabrikant, o.Aantal, o.Aankoopprijs,
       CASE {0} WHEN 1 THEN N'Geen voorraad' WHEN 2 THEN N'Onder minimum' WHEN 3 THEN N'Boven maximum'
            WHEN 4 THEN N'Zonder beweging (12 maanden)' ELSE N'In orde' END AS Toestand,
       CAST(o.LaatsteBeweging AS date) AS LaatsteBeweging, CAST(o.ArtType AS varchar(5)) + ':' + CAST(o.ArtId AS varchar(12)) AS Artikel
FROM ({1}) AS o WHERE o.Actief = 1)", toestand, voorraadBasis)
        voorraad.Veld("locatie", "Locatie", "f.Locatie", "tekst", "", "")
        voorraad.Veld("toestand", "Toestand", "f.Toestand", "tekst", "", "")
        voorraad.Veld("groep", "Artikelgroep", "f.Groep", "tekst", "", "")
        voorraad.Veld("catalogus", "Catalogus", "f.Catalogus", "tekst", "", "")
        voorraad.Veld("leverancier", "Leverancier", "f.Leverancier", "tekst", "", "")
        voorraad.Veld("fabrikant", "Fabrikant", "f.Fabrikant", "tekst", "", "")
        ' The field is computed from two columns, so code and description group together.
        voorraad.Veld("artikel", "Artikel", "f.Code + N' ' + f.Omschrijving", "tekst", "", "")
        voorraad.Veld("laatstebeweging", "Laatste beweging", "f.LaatsteBeweging", "datum", "", "")
        ' Negative stock counts as 0 here; 5 pieces at 2.50 give 12.50, and -2 pieces give
        ' nothing. The stuks measure below does include negatives.
        voorraad.Maat("waarde", "Voorraadwaarde", "SUM(CASE WHEN f.Aantal > 0 THEN f.Aantal * f.Aankoopprijs ELSE 0 END)", "euro", "Aantal × aankoopprijs (enkel wat op voorraad is).", True, False)
        ' Distinct on the type:id key, so an article stored at three locations counts once.
        voorraad.Maat("artikels", "Aantal artikels", "COUNT(DISTINCT f.Artikel)", "getal", "", False, False)
        voorraad.Maat("onderminimum", "Onder minimum (aantal)", "SUM(CASE WHEN f.Toestand = N'Onder minimum' THEN 1 ELSE 0 END)", "getal", "", True, False)
        voorraad.Maat("stuks", "Aantal op voorraad (stuks)", "SUM(f.Aantal)", "getal", "", True, False)
        ' Reads back the measure registered above under key waarde, so this line must stay after
        ' that Maat call.
        voorraad.Info.Maat("waarde").Aankoopwaarde = True
        voorraad.Info.Openen = Openen("Voorraad", 0, "")
        lijst.Add(voorraad)

        ' ---------------- Onderhoudsbeurten ---------------------------------------------
        Dim beurten As DatasetDef = Nieuw("erp:onderhoudsbeurten", "Onderhoudsbeurten", "Onderhoud",
            "De geplande beurten van de actieve onderhoudscontracten: gepland, vervallen (nog geen werkbon) of met werkbon.",
            New Integer() {74}, "datum", "aantal", "toestand", "12maanden")
        ' sys is passed twice, once for each code-table join. Toestand checks in this order: a
        ' work order id makes it 'Werkbon gemaakt', then a date before today 'Vervallen',
        ' otherwise 'Gepland'. Only contracts whose active flag is exactly 1 are included.
        beurten.Bron = String.Format(
            "(
SELECT CAST(s.[date] AS date) AS Datum, m.id AS Contract, ISNULL(m.rel_name, N'') AS Klant, ISNULL(m.prj_city, N'') AS Gemeente,
       ISNULL(ct.descr_l1, N'') AS Type, ISNULL(rt.descr_l1, N'') AS Route,
       CASE WHEN ISNULL(s.workdoc_id, N'') <> N'' THEN N'Werkbon gemaakt' WHEN s.[date] < CAST(GETDATE() AS date) THEN N'Vervallen' ELSE N'Gepland' END AS Toestand
FROM TALTENIX.maintenance_services AS s
INNER JOIN TALTENIX.maintenance AS m ON m.id = s.contract_id
LEFT JOIN {0}code AS ct ON ct.code = 48 AND ct.value = m.contract_type
LEFT JOIN {1}code AS rt ON rt.code = 78 AND rt.value = m.route
WHERE ISNULL(m.fl_active, 0) = 1)", sys, sys)
        beurten.Veld("datum", "Datum van de beurt", "f.Datum", "datum", "", "")
        beurten.Veld("toestand", "Toestand", "f.Toestand", "tekst", "", "")
        beurten.Veld("klant", "Klant", "f.Klant", "tekst", "", "")
        beurten.Veld("gemeente", "Gemeente", "f.Gemeente", "tekst", "", "")
        beurten.Veld("type", "Contracttype", "f.Type", "tekst", "", "")
        beurten.Veld("route", "Route", "f.Route", "tekst", "", "")
        beurten.Veld("contract", "Contract", "f.Contract", "tekst", "", "")
        beurten.Maat("aantal", "Aantal beurten", "COUNT(*)", "getal", "", True, False)
        ' Relies on the 'Vervallen' label from the Toestand CASE above.
        beurten.Maat("vervallen", "Vervallen (aantal)", "SUM(CASE WHEN f.Toestand = N'Vervallen' THEN 1 ELSE 0 END)", "getal", "Datum voorbij en nog geen werkbon.", True, False)
        beurten.Info.Openen = Openen("Onderhoud", -1, "")
        lijst.Add(beurten)

        ' ---------------- Onderhoud: geplande facturen ---------------------------------
        Dim onderhoudsfacturen As DatasetDef = Nieuw("erp:onderhoudsfacturen", "Onderhoud: geplande facturen", "Onderhoud",
            "De geplande facturen van de actieve onderhoudscontracten: gefactureerd, te factureren (datum voorbij) of gepland.",
            New Integer() {74}, "datum", "bedrag", "tijd:maand", "12maanden")
        ' This CASE uses <= where the maintenance visits use <, so an invoice planned for today is
        ' already 'Te factureren' while a visit planned today is still 'Gepland'.
        onderhoudsfacturen.Bron = String.Format(
            "(
SELECT CAST(i.[date] AS date) AS Datum, m.id AS Contract, ISNULL(m.rel_name, N'') AS Klant, ISNULL(ct.descr_l1, N'') AS Type,
       ISNULL(i.total_price_vat_excl, 0) AS Bedrag,
       CASE WHEN ISNULL(i.fl_transfered, 0) <> 0 THEN N'Gefactureerd' WHEN i.[date] <= CAST(GETDATE() AS date) THEN N'Te factureren' ELSE N'Gepland' END AS Toestand
FROM TALTENIX.maintenance_invoices AS i
INNER JOIN TALTENIX.maintenance AS m ON m.id = i.contract_id
LEFT JOIN {0}code AS ct ON ct.code = 48 AND ct.value = m.contract_type
WHERE ISNULL(m.fl_active, 0) = 1)", sys)
        onderhoudsfacturen.Veld("datum", "Factuurdatum (gepland)", "f.Datum", "datum", "", "")
        onderhoudsfacturen.Veld("toestand", "Toestand", "f.Toestand", "tekst", "", "")
        onderhoudsfacturen.Veld("klant", "Klant", "f.Klant", "tekst", "", "")
        onderhoudsfacturen.Veld("type", "Contracttype", "f.Type", "tekst", "", "")
        onderhoudsfacturen.Veld("contract", "Contract", "f.Contract", "tekst", "", "")
        onderhoudsfacturen.Maat("bedrag", "Bedrag excl. btw", "SUM(f.Bedrag)", "euro", "", True, False)
        onderhoudsfacturen.Maat("aantal", "Aantal facturen", "COUNT(*)", "getal", "", True, False)
        onderhoudsfacturen.Info.Openen = Openen("Onderhoud", -1, "")
        lijst.Add(onderhoudsfacturen)

        ' The list is always returned with the nine SQL datasets, plus the project dataset when
        ' projecten was given.
        Return lijst
    End Function

    ' --- Rij-waarden omzetten in totalen (de rekenhulpen van de projectbouwstuk) -----

    Private Shared Function Getal(ByVal r As Dictionary(Of String, Object), ByVal sleutel As String) As Double
        ' Returns the value only when the key exists and holds a boxed Double. A missing key,
        ' Nothing, or any other boxed type gives 0, so such rows add nothing to a sum.
        Dim w As Object = Nothing
        If r.TryGetValue(sleutel, w) AndAlso TypeOf w Is Double Then Return CDbl(w)
        Return 0
    End Function

    ''' <summary>
    ''' Returns a measure function that sums one numeric key over all rows through Getal. It never
    ''' returns Nothing; an empty row list gives 0.
    ''' </summary>
    Private Shared Function Som(ByVal sleutel As String) As Func(Of List(Of Dictionary(Of String, Object)), Double?)
        Return Function(rijen) CType(rijen.Sum(Function(r) Getal(r, sleutel)), Double?)
    End Function

    ''' <summary>Projecten: de projectanalyse (één rij per project), zoals het scherm
    ''' Projecten. Een momentopname — de datums zijn er om als periode te filteren.</summary>
    Private Shared Function Projectdataset(ByVal projecten As IProjecten) As DatasetDef
        ' The empty date field and "altijd" match the SQL snapshot datasets. The date fields are
        ' still available for filtering by period.
        Dim d As DatasetDef = Nieuw("erp:projecten", "Projecten (projectanalyse)", "Projecten",
            "Alle projecten met hun analyse, zoals het scherm Projecten: verkoop, gefactureerd, verwachte eindkost en marge, gezondheid en facturatie. Een momentopname; de datums (start, laatste activiteit, …) kan je als periode gebruiken.",
            New Integer() {38}, "", "aantal", "gezondheid", "altijd")
        ' Rows are built in memory from projecten.RecentAsync(10) instead of SQL. Each dictionary
        ' compares keys case-insensitively. Plain keys match the Veld keys below, and keys
        ' starting with # hold the numbers only the measures read. Booleans become "Ja"/"Nee" text
        ' so they can be grouped.
        d.Rijen = Async Function(annuleer)
                      Dim recente = Await projecten.RecentAsync(10)
                      Return recente.Select(Function(p) New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
                          {"project", LTrim(p.Id & " " & p.Omschrijving)},
                          {"klant", p.Klant}, {"projectleider", p.Projectleider}, {"werfleider", p.Werfleider},
                          {"status", p.Status}, {"aard", p.Aard}, {"gezondheid", p.Gezondheid},
                          {"facturatie", p.Facturatie},
                          {"lopend", If(p.IsLopend, "Ja", "Nee")}, {"recent", If(p.IsRecent, "Ja", "Nee")},
                          {"intern", If(p.Intern, "Ja", "Nee")}, {"actief", If(p.Actief, "Ja", "Nee")},
                          {"start", p.Start}, {"einde", p.Einde}, {"aangemaakt", p.Aangemaakt},
                          {"laatsteactiviteit", p.LaatsteActiviteit}, {"laatstefactuur", p.LaatsteFactuur},
                          {"#verkoop", p.Verkoop}, {"#gefactureerd", p.Gefactureerd},
                          {"#nogtefactureren", p.NogTeFactureren}, {"#kost", p.Kost},
                          {"#eindkost", p.VerwachteEindkost}, {"#marge", p.VerwachteMarge},
                          {"#onderhanden", p.OnderhandenWerk}, {"#uren", p.UrenGepresteerd},
                          {"#urenvoorzien", p.UrenVoorzien}, {"#achterstand", p.Achterstand}
                      }).ToList()
                  End Function
        ' The expression is empty because values come straight from the row dictionaries; the
        ' field key must equal the dictionary key.
        d.Veld("gezondheid", "Gezondheid", "", "tekst", "Gezondheid", "")
        d.Veld("facturatie", "Facturatie", "", "tekst", "Facturatie", "")
        d.Veld("projectleider", "Projectleider", "", "tekst", "Projectleider", "")
        d.Veld("werfleider", "Werfleider", "", "tekst", "", "")
        d.Veld("klant", "Klant", "", "tekst", "Klant", "")
        d.Veld("status", "Status", "", "tekst", "Status", "")
        d.Veld("aard", "Aard", "", "tekst", "", "")
        d.Veld("lopend", "Lopend (laatste 6 maanden uren of kosten)", "", "tekst", "", "Actief, niet intern, en de laatste 6 maanden nog uren of kosten.")
        d.Veld("recent", "Actief (laatste 2 jaar)", "", "tekst", "", "Actief, extern, met omzet, en de laatste 2 jaar nog iets geboekt.")
        d.Veld("intern", "Intern", "", "tekst", "", "")
        d.Veld("actief", "Actief in TALTENIX", "", "tekst", "", "")
        d.Veld("project", "Project", "", "tekst", "", "")
        d.Veld("start", "Startdatum", "", "datum", "", "")
        d.Veld("einde", "Einddatum", "", "datum", "", "")
        d.Veld("aangemaakt", "Aangemaakt op", "", "datum", "", "")
        d.Veld("laatsteactiviteit", "Laatste activiteit", "", "datum", "", "")
        d.Veld("laatstefactuur", "Laatste factuur", "", "datum", "", "")
        ' The count is simply the number of rows passed in after filtering, converted to Double.
        d.GMaat("aantal", "Aantal projecten", Function(rijen) CDbl(rijen.Count), "getal", "", True, False)
        d.GMaat("verkoop", "Verkoop (offerte + meerwerk + nacalculatie)", Som("#verkoop"), "euro", "", True, False)
        d.GMaat("gefactureerd", "Gefactureerd", Som("#gefactureerd"), "euro", "", True, False)
        d.GMaat("nogtefactureren", "Nog te factureren", Som("#nogtefactureren"), "euro", "", True, False)
        d.GMaat("achterstand", "Achterstand facturatie", Som("#achterstand"), "euro", "Wat volgens de voortgang al gefactureerd had kunnen zijn.", True, False)
        d.GMaat("uren", "Uren gepresteerd", Som("#uren"), "uren", "", True, False)
        d.GMaat("urenvoorzien", "Uren voorzien", Som("#urenvoorzien"), "uren", "", True, False)
        d.GMaat("kost", "Kost tot nu", Som("#kost"), "euro", "", True, True)
        d.GMaat("eindkost", "Verwachte eindkost", Som("#eindkost"), "euro", "", True, True)
        d.GMaat("marge", "Verwachte marge", Som("#marge"), "euro", "", True, True)
        ' A ratio of totals, not an average of project percentages. Sales of 200000 with a margin
        ' of 30000 give 15. When total sales are within 0.01 of zero the result is Nothing, so
        ' there is no division by zero.
        d.GMaat("margepct", "Verwachte marge %", Function(rijen)
                                                    Dim verkoop = rijen.Sum(Function(r) Getal(r, "#verkoop"))
                                                    If Math.Abs(verkoop) < 0.01 Then Return Nothing
                                                    Return CType(rijen.Sum(Function(r) Getal(r, "#marge")) / verkoop * 100, Double?)
                                                 End Function, "procent", "Verwachte marge ÷ verkoop.", False, True)
        d.GMaat("onderhanden", "Onderhanden werk", Som("#onderhanden"), "euro", "Kost die nog niet gefactureerd is.", True, True)
        ' This dataset has no Server SQL filter; the "mine" option names the projectleider field
        ' key for rows held in memory.
        d.GeheugenMijn = "projectleider"
        d.Info.MijnMogelijk = True
        d.Info.MijnTekst = "Enkel mijn projecten (projectleider)"
        d.Info.Openen = Openen("Projecten", 4, "Projecten")
        Return d
    End Function

End Class

End Namespace
