' Reads, lists, summarises and saves sales estimates (offertes) and their lines in SQL Server
' through Dapper, serving both IVerkoopoffertes and the configurable view of IWeergavebron. The
' derived state Omgezet, Afgewerkt, Vervallen or Open is written once as SQL text and shared by
' search, filter counts, the view and the dashboard. That text comes in two forms: a correlated
' EXISTS, or a test on the lo alias that needs the OmgezetLijst join. Saving runs BewaarAsync,
' then BewaarInTransactieAsync, BewaarLijnenAsync and TotaalAsync in one transaction, so header,
' price settings, lines and total are committed or rolled back together. The stored header is
' guarded against concurrent edits by its ts_modif value. Public methods that query directly open
' their own connection; the save helpers work on the caller's connection and transaction.
Imports System.Data
Imports System.Threading
Imports PrivoNix
Imports PrivoNix.Documenten
Imports PrivoNix.Relaties
Imports PrivoNix.Lijsten
Imports PrivoNix.Data.Lijsten
Imports PrivoNix.Data.Relaties
Imports PrivoNix.Data.Facturatie
Imports Dapper
Imports Microsoft.Data.SqlClient
Namespace Documenten
    ''' <summary>
    ''' Keeps no per-call state: apart from GebruikerNaam, every method works only from its
    ''' arguments and from a connection it opens or receives.
    ''' </summary>
    Public Class SqlVerkoopoffertes
        Implements IVerkoopoffertes, IWeergavebron
        ''' <summary>
        ''' Supplies connections through OpenAsync and the user written to user_crea and user_modif
        ''' through Gebruiker. Its SchemaPrefix goes in front of the code, vat_code and system
        ''' tables, while the estimate tables use a fixed schema.
        ''' </summary>
        Private ReadOnly _db As TaltenixDatabase

        ''' <summary>Een offerte is 15 dagen geldig na de datum.</summary>
        Const GeldigDagen As Integer = 15

        ''' <summary>
        ''' Passed through RelatieHulp.Kort with 25 into resource_1 of a new estimate. It is also
        ''' copied to SqlFacturen when an estimate is converted.
        ''' </summary>
        Public Property GebruikerNaam As String = ""

        Public Sub New(db As TaltenixDatabase)
            _db = db
        End Sub

#Region "Zoeken"

        ''' <summary>SQL-fragment voor de afgeleide toestand 'Omgezet': de offerte is
        ''' als omgezet gemarkeerd of minstens één lijn werd doorgeboekt.</summary>
        Const OmgezetSql As String =
            "(ISNULL(s.fl_transfered, 0) <> 0 OR " &
            "EXISTS (SELECT 1 FROM TALTENIX.sales_estimate_line AS l WHERE l.invoice_id = s.id AND " &
            "ISNULL(l.transfer_type, 0) <> 0))"

        ''' <summary>Extra LEFT JOIN om de 'Omgezet'-toestand in JOIN-vorm te
        ''' kunnen samenstellen in een lijst.</summary>
        Const OmgezetLijst As String =
            vbLf & "LEFT JOIN (SELECT DISTINCT l.invoice_id FROM TALTENIX.sales_estimate_line AS l " &
            "WHERE ISNULL(l.transfer_type, 0) <> 0) AS lo ON lo.invoice_id = s.id"

        ''' <summary>
        ''' Returns the SQL condition for a converted estimate: the header flag is set, or at least
        ''' one line has a non-zero transfer_type. With viaLijst the line test reads lo.invoice_id,
        ''' so the query must also contain the OmgezetLijst join. Without viaLijst, the correlated
        ''' EXISTS of OmgezetSql is used. Both forms give the same answer per estimate, because lo
        ''' holds each invoice_id at most once and so never multiplies rows.
        ''' </summary>
        Private Shared Function Omgezet(viaLijst As Boolean) As String
            If viaLijst Then Return "(ISNULL(s.fl_transfered, 0) <> 0 OR lo.invoice_id IS NOT NULL)"
            Return OmgezetSql
        End Function

        ''' <summary>
        ''' Builds the CASE that names the state of an estimate; the order of the WHEN branches sets
        ''' the precedence. A finished estimate with one transferred line reads 'Omgezet', not
        ''' 'Afgewerkt'. An unfinished, unconverted estimate that expired yesterday reads
        ''' 'Vervallen'. A NULL expiry date makes the comparison unknown, so it falls through to
        ''' 'Open'. Only date parts are compared, so an estimate expiring today is still 'Open'.
        ''' </summary>
        Private Shared Function ToestandSql(viaLijst As Boolean) As String
            Return "CASE WHEN " & Omgezet(viaLijst) & " THEN N'Omgezet' WHEN " &
                "ISNULL(s.fl_finished, 0) <> 0 THEN N'Afgewerkt' WHEN " &
                "CAST(s.date_expiration AS date) < CAST(GETDATE() AS date) THEN N'Vervallen' ELSE N'Open' END"
        End Function

        ''' <summary>
        ''' There is one dictionary per form of the Omgezet test. A query that carries the lo join
        ''' must use FilterVeldenViaLijst, because its Toestand template then refers to lo.
        ''' </summary>
        Private Shared ReadOnly FilterVelden As Dictionary(Of String, String) = Velden(False)
        Private Shared ReadOnly FilterVeldenViaLijst As Dictionary(Of String, String) = Velden(True)

        ''' <summary>
        ''' Maps the field names accepted in a Lijstfilter, compared without regard to case, to SQL
        ''' predicate templates. Each template ends in IN {p}, a token this file leaves unfilled;
        ''' the dictionary goes to LijstfilterSql.Waar together with the shared parameters. NULL
        ''' status texts or names are compared as empty strings.
        ''' </summary>
        Private Shared Function Velden(viaLijst As Boolean) As Dictionary(Of String, String)
            Return New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                {"Status", "ISNULL(c.descr_l1, N'') IN {p}"},
                {"Toestand", ToestandSql(viaLijst) & " IN {p}"},
                {"Klant", "ISNULL(s.name, N'') IN {p}"}}
        End Function

        Private Shared Function WaarSql(viaLijst As Boolean) As String
            Return vbLf & "WHERE ISNULL(s.fl_pricing, 0) = 0" & vbLf &
                "  AND (@tekst = N'' OR s.id LIKE @tekst + N'%' OR s.name LIKE N'%' + @tekst + N'%' OR s.ref_cust LIKE N'%' + @tekst + N'%'" & vbLf &
                "       OR s.project_name LIKE N'%' + @tekst + N'%' OR c.descr_l1 = @tekst)" & vbLf &
                "  AND (@filter = 2" & vbLf &
                "       OR (@filter = 0 AND ISNULL(s.fl_finished, 0) = 0 AND NOT " & Omgezet(viaLijst) & " AND " &
                "ISNULL(CAST(s.date_expiration AS date), CAST(GETDATE() AS date)) >= CAST(GETDATE() AS date))" & vbLf &
                "       OR (@filter = 1 AND " & Omgezet(viaLijst) & "))"
        End Function

#End Region

#Region "Weergave"

        ''' <summary>
        ''' Lists the columns the configurable view may show: key, caption, kind, the SQL expression
        ''' for the value, and layout settings. The expressions assume alias s for the estimate and
        ''' alias c for its status code row, which the FROM clause in WeergaveAsync supplies.
        ''' Toestand uses the EXISTS form because that FROM clause has no lo join. A new column
        ''' needs an expression that is valid against that FROM clause.
        ''' </summary>
        Private Function WeergaveCatalogus() As List(Of WeergaveSql)
            Return New List(Of WeergaveSql) From {
        New WeergaveSql("Nummer", "Nummer", WeergaveSoort.Tekst, "s.id", True, 110, "", False, False),
        New WeergaveSql("Datum", "Datum", WeergaveSoort.Datum, "CAST(s.[date] AS date)", True, 100, "", False, False),
        New WeergaveSql("GeldigTot", "Geldig tot", WeergaveSoort.Datum, "CAST(s.date_expiration AS date)", True, 100, "", False, False),
        New WeergaveSql("Klant", "Klant", WeergaveSoort.Tekst, "ISNULL(s.name, N'')", True, 200, "", False, False),
        New WeergaveSql("Klantnummer", "Klantnummer", WeergaveSoort.Tekst, "ISNULL(s.relation_ref, N'')", False, 120, "", False, False),
        New WeergaveSql("Gemeente", "Gemeente", WeergaveSoort.Tekst, "ISNULL(s.city, N'')", False, 120, "", False, False),
        New WeergaveSql("Postcode", "Postcode", WeergaveSoort.Tekst, "ISNULL(s.zipcode, N'')", False, 80, "", False, False),
        New WeergaveSql("Provincie", "Provincie", WeergaveSoort.Tekst, SqlWeergave.ProvincieSql("s.zipcode"), False, 130,
            "Uit de postcode: de provincie in België (Brussel apart), anders het land (Nederland, Frankrijk, Duitsland, Groothertogdom Luxemburg) of Buitenland.", False, False),
        New WeergaveSql("RefKlant", "Referentie klant", WeergaveSoort.Tekst, "ISNULL(s.ref_cust, N'')", True, 150, "", False, False),
        New WeergaveSql("Ref", "Referentie", WeergaveSoort.Tekst, "ISNULL(s.ref, N'')", False, 120, "", False, False),
        New WeergaveSql("Project", "Project", WeergaveSoort.Tekst, "ISNULL(s.project_id, N'')", False, 100, "", False, False),
        New WeergaveSql("Projectnaam", "Projectnaam", WeergaveSoort.Tekst, "ISNULL(s.project_name, N'')", False, 180, "", False, False),
        New WeergaveSql("Dossier", "Dossier", WeergaveSoort.Tekst, "ISNULL(s.dossier_id, N'')", False, 100, "", False, False),
        New WeergaveSql("Status", "Status", WeergaveSoort.Tekst, "ISNULL(c.descr_l1, N'')", True, 120, "", False, False),
        New WeergaveSql("Toestand", "Toestand", WeergaveSoort.Tekst, ToestandSql(False), True, 100, "", False, False),
        New WeergaveSql("Totaal", "Incl. btw", WeergaveSoort.Geld, "ISNULL(s.total_price, 0)", True, 110, "", False, False),
        New WeergaveSql("Leverdatum", "Leverdatum", WeergaveSoort.Datum, "CAST(s.delivery_date AS date)", False, 100, "", False, False),
        New WeergaveSql("Verstuurd", "Verstuurd", WeergaveSoort.Bit, "CAST(ISNULL(s.fl_sent, 0) AS bit)", False, 90, "", False, False),
        New WeergaveSql("Afgewerkt", "Afgewerkt", WeergaveSoort.Bit, "CAST(ISNULL(s.fl_finished, 0) AS bit)", False, 90, "", False, False),
        New WeergaveSql("Contact", "Contactpersoon", WeergaveSoort.Tekst, "ISNULL(s.contact_name, N'')", False, 150, "", False, False),
        New WeergaveSql("Email", "E-mail", WeergaveSoort.Tekst, "ISNULL(s.contact_email, N'')", False, 180, "", False, False),
        New WeergaveSql("Opgemaakt", "Opgemaakt door", WeergaveSoort.Tekst, "ISNULL(s.resource_1, N'')", False, 140, "", False, False),
        New WeergaveSql("GemaaktOp", "Gemaakt op", WeergaveSoort.Tijdstip, "s.ts_crea", False, 140, "", False, False),
        New WeergaveSql("GewijzigdOp", "Gewijzigd op", WeergaveSoort.Tijdstip, "s.ts_modif", False, 140, "", False, False)}
        End Function

        ''' <summary>
        ''' Exposes only the column descriptions; the SQL expressions stay inside this class. A new
        ''' catalogue is built on every call.
        ''' </summary>
        Public Function WeergaveKolommen() As List(Of WeergaveKolom) Implements IWeergavebron.WeergaveKolommen
            Return WeergaveCatalogus().Select(Function(c) c.Kolom).ToList
        End Function

        ''' <summary>
        ''' Loads rows for the chosen column keys through SqlWeergave.LaadAsync. It passes s.id as
        ''' the key expression, the estimates left-joined to their status text from code list 56,
        ''' s.[date] as the date column and newest first as the order. The cancellation token
        ''' reaches both the opening of the connection and the load.
        ''' </summary>
        Public Async Function WeergaveAsync(kolommen As IList(Of String), vanaf As Date?, maximum As Integer,
                Optional annuleer As CancellationToken = Nothing) As Task(Of WeergaveData) Implements IWeergavebron.WeergaveAsync
            Using conn = Await _db.OpenAsync(annuleer)
                Return Await SqlWeergave.LaadAsync(conn, WeergaveCatalogus(), kolommen, "s.id",
                    String.Format("FROM TALTENIX.sales_estimate AS s LEFT JOIN {0}code AS c ON c.code = 56 AND c.value = s.status", _db.SchemaPrefix),
                    "", "s.[date]", "s.[date] DESC, s.id DESC", vanaf, maximum, annuleer)
            End Using
        End Function

#End Region

        ''' <summary>
        ''' Extends Verkoopofferte with one extra column. The header queries select Landcode so the
        ''' postcode can be passed through PostcodeZonderLand, and the object is then returned as a
        ''' plain Verkoopofferte.
        ''' </summary>
        Private Class KopRij
            Inherits Verkoopofferte
            Property Landcode As String = ""
        End Class

#Region "Zoeken"

        ''' <summary>
        ''' Returns at most maximum short rows for the list, newest first, that match the text, the
        ''' state filter and the optional extra field filters.
        ''' </summary>
        Public Async Function ZoekAsync(tekst As String, filter As OfferteFilter, maximum As Integer,
                Optional annuleer As CancellationToken = Nothing,
                Optional extra As Lijstfilter = Nothing) As Task(Of List(Of VerkoopofferteKort)) Implements IVerkoopoffertes.ZoekAsync
            Dim sql As String
            ' The text is trimmed and Nothing becomes empty, so text that is only spaces matches
            ' everything. The filter enum goes in as its integer for the @filter tests in WaarSql.
            Dim p As New DynamicParameters(New With {.maximum = maximum, .tekst = If(tekst, "").Trim, .filter = CInt(filter)})
            ' Uses the lo join form when the filter asks for converted estimates or when the extra
            ' filter names Toestand, whose template in that form refers to lo. The same flag must
            ' drive every piece below, or the SQL would name an alias that is not there.
            Dim viaLijst = filter = OfferteFilter.Omgezet OrElse (extra IsNot Nothing AndAlso
                (extra.Enkel.ContainsKey("Toestand") OrElse extra.Zonder.ContainsKey("Toestand")))
            ' The format slots are: {0} the Omgezet test for IsOmgezet, {1} the schema prefix, {2}
            ' the lo join or nothing, {3} the base WHERE and {4} the extra conditions. Referentie
            ' is the first non-empty value of customer reference, project name and reference, so
            ' '', 'Hal B', 'R1' gives 'Hal B'. OPTION (RECOMPILE) makes SQL Server compile a plan
            ' for the actual values of the catch-all @tekst and @filter tests. Any literal brace
            ' added to this text would need doubling for String.Format.
            sql = "
SELECT TOP (@maximum) s.id AS Nummer, CAST(s.[date] AS date) AS Datum, CAST(s.date_expiration AS date) AS GeldigTot, ISNULL(s.name, N'') AS Klant,
       COALESCE(NULLIF(s.ref_cust, N''), NULLIF(s.project_name, N''), NULLIF(s.ref, N''), N'') AS Referentie,
       ISNULL(c.descr_l1, N'') AS Status, ISNULL(s.total_price, 0) AS TotaalIncl, CAST(ISNULL(s.fl_finished, 0) AS bit) AS IsAfgewerkt,
       CAST(CASE WHEN {0} THEN 1 ELSE 0 END AS bit) AS IsOmgezet
FROM TALTENIX.sales_estimate AS s
LEFT JOIN {1}code AS c ON c.code = 56 AND c.value = s.status{2}{3}{4}
ORDER BY CAST(s.[date] AS date) DESC, s.id DESC
OPTION (RECOMPILE)"
            ' LijstfilterSql.Waar receives the same parameter bag p, the dictionary that matches
            ' viaLijst, the expressions for the date, total, active flag, number and text search,
            ' and the prefix 'f'. Its result is appended after the base WHERE.
            sql = String.Format(sql, Omgezet(viaLijst), _db.SchemaPrefix, If(viaLijst, OmgezetLijst, ""), WaarSql(viaLijst),
                LijstfilterSql.Waar(extra, If(viaLijst, FilterVeldenViaLijst, FilterVelden),
                    "s.[date]", p, "f", "", "ISNULL(s.total_price, 0)", "s.fl_active", "s.id", "tekst"))
            Using conn = Await _db.OpenAsync(annuleer)
                ' Dapper maps the columns to VerkoopofferteKort by their aliases, and the token
                ' cancels the running command.
                Return (Await conn.QueryAsync(Of VerkoopofferteKort)(New CommandDefinition(sql, p, cancellationToken:=annuleer))).ToList
            End Using
        End Function

        ''' <summary>
        ''' Counts, for each value of Status and of Toestand, how many estimates match the current
        ''' text, state filter and extra filters.
        ''' </summary>
        Public Async Function FilterKeuzesAsync(tekst As String, filter As OfferteFilter, extra As Lijstfilter,
                Optional annuleer As CancellationToken = Nothing) As Task(Of List(Of FilterKeuze)) Implements IVerkoopoffertes.FilterKeuzesAsync
            ' Always uses the lo join form, because the Toestand expression is computed for every
            ' row here.
            Const viaLijst As Boolean = True
            Dim p As New DynamicParameters(New With {.tekst = If(tekst, "").Trim, .filter = CInt(filter)})
            ' Holds the FROM part used by both halves of the UNION. It always carries the lo join
            ' that the viaLijst expressions need.
            Dim rest As String = vbLf & "FROM TALTENIX.sales_estimate AS s" & vbLf &
                "LEFT JOIN " & _db.SchemaPrefix & "code AS c ON c.code = 56 AND c.value = s.status" & OmgezetLijst
            ' Builds the WHERE for one half: the base clause plus LijstfilterSql.Waar. Waar is
            ' given the field being counted where ZoekAsync gives an empty string. Each half also
            ' has its own prefix, 'fs' or 'ft', because both halves add to the one parameter bag
            ' p.
            Dim Waar = Function(veld As String, voorvoegsel As String)
                           Return WaarSql(viaLijst) & LijstfilterSql.Waar(extra, FilterVeldenViaLijst,
                               "s.[date]", p, voorvoegsel, veld, "ISNULL(s.total_price, 0)", "s.fl_active", "s.id", "tekst")
                       End Function
            ' Runs two grouped counts in one round trip. CROSS APPLY turns the Toestand CASE into
            ' a column so it is computed once per row and can be grouped on. A value with no
            ' matching estimate produces no row.
            Dim sql As String = String.Format("
SELECT N'Status' AS Veld, ISNULL(c.descr_l1, N'') AS Waarde, COUNT(*) AS Aantal {0}{1}
GROUP BY ISNULL(c.descr_l1, N'')
UNION ALL
SELECT N'Toestand', x.toestand, COUNT(*) {2}
CROSS APPLY (SELECT {3} AS toestand) AS x{4}
GROUP BY x.toestand
OPTION (RECOMPILE)", rest, Waar("Status", "fs"), rest, ToestandSql(viaLijst), Waar("Toestand", "ft"))
            Using conn = Await _db.OpenAsync(annuleer)
                Dim keuzes = Await conn.QueryAsync(Of FilterKeuze)(New CommandDefinition(sql, p, cancellationToken:=annuleer))
                ' The rows are sorted here because UNION ALL gives no order. They go by field
                ' name, so Status rows come before Toestand rows, then by count descending, then
                ' by value.
                Return keuzes.OrderBy(Function(k) k.Veld).ThenByDescending(Function(k) k.Aantal).ThenBy(Function(k) k.Waarde).ToList
            End Using
        End Function

        ''' <summary>Leveranciers per artikel, de standaardleverancier eerst.</summary>
        Const LeveranciersSql As String =
            "
SELECT s.mat_id, s.supplier_id, ISNULL(r.name, N''), ISNULL(s.cost_price, 0), ISNULL(s.catalog_price, 0), ISNULL(s.discount, 0), ISNULL(s.supp_ref, N''), CAST(CASE WHEN s.supplier_id = m.supplier_id THEN 1 ELSE 0 END AS bit)
FROM TALTENIX.mat_supplier AS s JOIN TALTENIX.material AS m ON m.id = s.mat_id LEFT JOIN TALTENIX.relation AS r ON r.id = s.supplier_id
WHERE s.mat_id IN @artikels AND ISNULL(s.supplier_id, 0) <> 0
ORDER BY s.mat_id, CASE WHEN s.supplier_id = m.supplier_id THEN 0 ELSE 1 END, s.seq_nr"

        ''' <summary>
        ''' Builds the list of stock items on an estimate that can be ordered, each with its
        ''' candidate suppliers. Fout is set when the estimate does not exist, and the list of lines
        ''' is empty when no line qualifies.
        ''' </summary>
        Public Async Function TeBestellenAsync(offerte As String) As Task(Of WerkbonTeBestellen) Implements IVerkoopoffertes.TeBestellenAsync
            Using conn = Await _db.OpenAsync(CancellationToken.None)

                ' _____ Kop: de offerte en haar leveradres
                Dim kop = Await conn.QueryFirstOrDefaultAsync(Of (RelatieId As Integer, Naam As String, ProjectId As String, Datum As Date?, Leveradres As String))("
SELECT ISNULL(s.relation_id, 0), ISNULL(s.name, N''), LTRIM(RTRIM(ISNULL(s.project_id, N''))), CAST(s.[date] AS date), ISNULL(CAST(t.txt AS nvarchar(max)), N'')
FROM TALTENIX.sales_estimate AS s LEFT JOIN TALTENIX.txt AS t ON t.txt_id = s.project_address AND s.project_address > 0
WHERE s.id = @offerte",
                                New With {.offerte = offerte})
                ' QueryFirstOrDefaultAsync on a value tuple yields the default tuple when no row
                ' is found, so Naam is Nothing only then. An existing row always has a non-null
                ' Naam through ISNULL. The delivery address text is joined only when
                ' project_address is positive; otherwise it is empty.
                If kop.Naam Is Nothing Then Return New WerkbonTeBestellen With {.Fout = "De offerte bestaat niet."}
                Dim bon As New WerkbonTeBestellen With {.RelatieId = kop.RelatieId, .Naam = kop.Naam, .ProjectId = kop.ProjectId,
                    .Datum = kop.Datum, .Leveradres = kop.Leveradres.Trim}

                ' _____ Lijnen: enkel verkochte goederen met een voorraadartikel
                bon.Lijnen = (Await conn.QueryAsync(Of TeBestellenLijn)("
SELECT l.seq_nr AS Volgnr, 1 AS ArtType, l.art_id AS ArtId, ISNULL(l.call_id, N'') AS Code, ISNULL(CAST(l.descr AS nvarchar(max)), N'') AS Omschrijving,
       ISNULL(l.unit, N'') AS Eenheid, ISNULL(l.quantity, 0) AS Aantal, ISNULL(l.costprice, 0) AS Kostprijs, CAST(1 AS bit) AS Aangeduid
FROM TALTENIX.sales_estimate_line AS l
WHERE l.invoice_id = @offerte AND ISNULL(l.art_type, 0) = 1 AND ISNULL(l.art_id, 0) <> 0 AND ISNULL(l.quantity, 0) > 0
ORDER BY l.seq_nr",
                                New With {.offerte = offerte})).ToList
                ' Only lines with art_type 1, a non-zero article id and a positive quantity reach
                ' this point, each pre-selected through Aangeduid. With none, the supplier query
                ' is skipped and only the header is returned.
                If bon.Lijnen.Count = 0 Then Return bon

                ' _____ De leveranciers per artikel, standaardleverancier eerst
                Dim leveranciers = Await conn.QueryAsync(Of (ArtId As Integer, Id As Integer, Naam As String, Kostprijs As Double,
                        Catalogusprijs As Double, Korting As Double, Ref As String, TeBestellen As Boolean))(
                    LeveranciersSql, New With {.artikels = bon.Lijnen.Select(Function(l) l.ArtId).Distinct.ToList})
                ' LeveranciersSql has unnamed columns, so Dapper fills the tuple by position, and
                ' the column order must match the tuple. Dapper expands IN @artikels to one
                ' parameter per distinct article id. ToLookup gives an empty sequence for an
                ' article without suppliers, so that line gets an empty list.
                Dim perArtikel = leveranciers.ToLookup(Function(x) x.ArtId)
                For Each l In bon.Lijnen
                    ' Keeps the first row per supplier id, and the SQL order survives: the default
                    ' supplier first, then by seq_nr. If supplier 7 is listed twice for article
                    ' 12, only the earlier row and its prices stay. TeBestellen is true only for
                    ' the article's default supplier.
                    l.Leveranciers = perArtikel(l.ArtId) _
                        .GroupBy(Function(x) x.Id) _
                        .Select(Function(g) g.First) _
                        .Select(Function(x) New LeverancierPrijs With {.Id = x.Id, .Naam = x.Naam, .Kostprijs = x.Kostprijs,
                        .Catalogusprijs = x.Catalogusprijs, .Korting = x.Korting, .Ref = x.Ref,
                        .TeBestellen = x.TeBestellen}).ToList
                Next

                Return bon
            End Using
        End Function

#End Region

#Region "Overzicht en keuzelijsten"

        ''' <summary>
        ''' Computes the dashboard figures in one batch of three result sets, which are read in
        ''' order: the totals row, the amounts per month and the ten customers with the most open
        ''' value. Estimates with fl_pricing set are left out of all three.
        ''' </summary>
        Public Async Function OverzichtAsync() As Task(Of OfferteOverzicht) Implements IVerkoopoffertes.OverzichtAsync
            Using conn = Await _db.OpenAsync(CancellationToken.None)
                Dim overzicht As OfferteOverzicht
                ' @maand is the first day of the current month. Open means not converted, not
                ' finished, and expiring today or later, where a missing expiry date counts as
                ' today. OmgezetPct is a fraction: over the last twelve months, 2,500 converted
                ' out of 10,000 gives 0.25. When that period has no value, NULLIF avoids a
                ' division by zero and the result is 0. The month range starts eleven months
                ' before @maand, so it covers twelve calendar months including the current one. A
                ' month without estimates has no row. Customers are grouped by name, so two
                ' customers with the same name are counted together.
                Using result = Await conn.QueryMultipleAsync("
DECLARE @vandaag date = CAST(GETDATE() AS date);
DECLARE @maand date = DATEFROMPARTS(YEAR(@vandaag), MONTH(@vandaag), 1);
WITH s AS (
    SELECT s.*, CASE WHEN ISNULL(s.fl_transfered, 0) <> 0 OR o.invoice_id IS NOT NULL
                     THEN 1 ELSE 0 END AS omgezet
    FROM TALTENIX.sales_estimate AS s LEFT JOIN (SELECT DISTINCT invoice_id FROM TALTENIX.sales_estimate_line WHERE transfer_type <> 0) AS o ON o.invoice_id = s.id
    WHERE ISNULL(s.fl_pricing, 0) = 0)
SELECT SUM(CASE WHEN omgezet = 0 AND ISNULL(fl_finished, 0) = 0 AND ISNULL(date_expiration, @vandaag) >= @vandaag THEN 1 ELSE 0 END) AS OpenAantal,
       ISNULL(SUM(CASE WHEN omgezet = 0 AND ISNULL(fl_finished, 0) = 0 AND ISNULL(date_expiration, @vandaag) >= @vandaag THEN ISNULL(total_price, 0) END), 0) AS OpenWaarde,
       SUM(CASE WHEN [date] >= @maand THEN 1 ELSE 0 END) AS DezeMaandAantal,
       ISNULL(SUM(CASE WHEN [date] >= @maand THEN ISNULL(total_price, 0) END), 0) AS DezeMaandWaarde,
       ISNULL(SUM(CASE WHEN [date] >= DATEADD(month, -12, @vandaag) AND omgezet = 1 THEN ISNULL(total_price, 0) END) /
              NULLIF(SUM(CASE WHEN [date] >= DATEADD(month, -12, @vandaag) THEN ISNULL(total_price, 0) END), 0), 0) AS OmgezetPct
FROM s;
WITH s AS (
    SELECT s.*, CASE WHEN ISNULL(s.fl_transfered, 0) <> 0 OR o.invoice_id IS NOT NULL
                     THEN 1 ELSE 0 END AS omgezet
    FROM TALTENIX.sales_estimate AS s LEFT JOIN (SELECT DISTINCT invoice_id FROM TALTENIX.sales_estimate_line WHERE transfer_type <> 0) AS o ON o.invoice_id = s.id WHERE [date] >= DATEADD(month, -11, @maand) AND [date] < DATEADD(day, 1, @vandaag) AND ISNULL(s.fl_pricing, 0) = 0)
SELECT DATEFROMPARTS(YEAR([date]), MONTH([date]), 1), SUM(CASE WHEN omgezet = 1 THEN ISNULL(total_price, 0) ELSE 0 END), SUM(CASE WHEN omgezet = 0 THEN ISNULL(total_price, 0) ELSE 0 END)
FROM s GROUP BY DATEFROMPARTS(YEAR([date]), MONTH([date]), 1);
SELECT TOP (10) ISNULL(name, N''), COUNT(*), SUM(ISNULL(total_price, 0))
FROM TALTENIX.sales_estimate AS s
WHERE ISNULL(fl_finished, 0) = 0 AND ISNULL(fl_transfered, 0) = 0 AND ISNULL(date_expiration, @vandaag) >= @vandaag AND ISNULL(fl_pricing, 0) = 0
  AND NOT EXISTS (SELECT 1 FROM TALTENIX.sales_estimate_line AS l WHERE l.invoice_id = s.id AND ISNULL(l.transfer_type, 0) <> 0)
GROUP BY ISNULL(name, N'') ORDER BY SUM(ISNULL(total_price, 0)) DESC;")
                    ' ReadSingleAsync expects exactly one row, which an aggregate without GROUP BY
                    ' always returns. The month set is mapped by position: the month start, the
                    ' converted sum and the unconverted sum fill Datum, Bedrag and Omgezet in that
                    ' order.
                    overzicht = Await result.ReadSingleAsync(Of OfferteOverzicht)
                    ' _____ Bedragen per maand, omgezet en niet omgezet
                    overzicht.Maanden = (Await result.ReadAsync(Of (Datum As Date, Bedrag As Double, Omgezet As Double))).
                        Select(Function(m) (m.Datum, m.Bedrag, m.Omgezet)).ToList
                    ' _____ Openstaand per klant, de tien grootste
                    overzicht.Klanten = (Await result.ReadAsync(Of (Naam As String, Aantal As Integer, Bedrag As Double))).
                        Select(Function(k) (k.Naam, k.Aantal, k.Bedrag)).ToList
                    Return overzicht
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Loads the choice lists for the form in one batch. First come the status values with
        ''' non-empty text from code list 56, in value order. Then come all VAT codes, each with its
        ''' percentage, which is 0 when missing. The two sets must be read in that order.
        ''' </summary>
        Public Async Function KeuzelijstenAsync() As Task(Of LeveringsbonKeuzelijsten) Implements IVerkoopoffertes.KeuzelijstenAsync
            ' _____ Statussen en btw-codes
            Dim sql As String = String.Format("
SELECT value AS Waarde, descr_l1 AS Tekst FROM {0}code WHERE code = 56 AND ISNULL(descr_l1, N'') <> N'' ORDER BY value;
SELECT id AS Code, ISNULL(percentage, 0) AS Percentage FROM {1}vat_code ORDER BY id;", _db.SchemaPrefix, _db.SchemaPrefix)
            Using conn = Await _db.OpenAsync(CancellationToken.None)
                Using result = Await conn.QueryMultipleAsync(sql)
                    Dim keuzes As New LeveringsbonKeuzelijsten
                    keuzes.Statussen = (Await result.ReadAsync(Of Keuze)).ToList
                    keuzes.BtwCodes = (Await result.ReadAsync(Of BtwCode)).ToList
                    Return keuzes
                End Using
            End Using
        End Function

#End Region

#Region "Bewaren en omzetten"

        ''' <summary>
        ''' Loads one estimate with its lines and price settings, or returns Nothing when the number
        ''' is unknown.
        ''' </summary>
        Public Async Function HaalAsync(nummer As String) As Task(Of Verkoopofferte) Implements IVerkoopoffertes.HaalAsync
            ' The header email falls back in this order: the estimate's own address, the address
            ' of one of the customer's contacts with the same name, the customer's address, then
            ' empty. Taal and BtwType become 1 when they are 0 or NULL, and a NULL fl_active
            ' counts as active. IsVolledigOmgezet needs at least one line, no untransferred line
            ' with a non-zero quantity, and at least one transferred line. For example, a
            ' transferred line plus an untransferred line of quantity 0 qualifies, while an
            ' estimate without lines never does.
            Dim sql As String = String.Format("
SELECT s.id AS Nummer, CAST(s.[date] AS date) AS Datum, CAST(s.date_expiration AS date) AS GeldigTot, ISNULL(s.relation_id, 0) AS RelatieId,
       ISNULL(s.relation_ref, N'') AS Klantnummer, ISNULL(s.name, N'') AS Naam, ISNULL(s.street, N'') AS Straat, ISNULL(s.zipcode, N'') AS Postcode,
       ISNULL(s.city, N'') AS Gemeente, ISNULL(s.vat, N'') AS Btw, ISNULL(s.project_address_seq_nr, 0) AS LeveringsadresVolgnr,
       ISNULL(s.contact_name, N'') AS Contactpersoon,
       COALESCE(NULLIF(s.contact_email, N''), (SELECT TOP (1) NULLIF(c.email, N'') FROM TALTENIX.relation_contact AS c WHERE c.relation_id = s.relation_id AND c.name = s.contact_name AND ISNULL(c.email, N'') <> N''),
                (SELECT NULLIF(r.email, N'') FROM TALTENIX.relation AS r WHERE r.id = s.relation_id), N'') AS Email,
       ISNULL(s.ref_cust, N'') AS ReferentieKlant, ISNULL(s.remark1, N'') AS Opmerking1, ISNULL(s.remark2, N'') AS Opmerking2,
       ISNULL(s.status, 0) AS Status, CAST(ISNULL(s.fl_finished, 0) AS bit) AS IsAfgewerkt, ISNULL(s.customer_discount, 0) AS KlantkortingPct,
       ISNULL(NULLIF(s.language, 0), 1) AS Taal, ISNULL(NULLIF(s.vat_type, 0), 1) AS BtwType,
       CAST(CASE WHEN ISNULL(s.fl_transfered, 0) <> 0 OR EXISTS (SELECT 1 FROM TALTENIX.sales_estimate_line AS l WHERE l.invoice_id = s.id AND ISNULL(l.transfer_type, 0) <> 0) THEN 1 ELSE 0 END AS bit) AS IsOmgezet,
       CAST(CASE WHEN EXISTS (SELECT 1 FROM TALTENIX.sales_estimate_line AS l WHERE l.invoice_id = s.id)
                  AND NOT EXISTS (SELECT 1 FROM TALTENIX.sales_estimate_line AS l WHERE l.invoice_id = s.id AND ISNULL(l.transfer_type, 0) = 0 AND ISNULL(l.quantity, 0) <> 0)
                  AND EXISTS (SELECT 1 FROM TALTENIX.sales_estimate_line AS l WHERE l.invoice_id = s.id AND ISNULL(l.transfer_type, 0) <> 0) THEN 1 ELSE 0 END AS bit) AS IsVolledigOmgezet,
       ISNULL(s.total_price, 0) AS TotaalIncl,
       CAST(ISNULL(s.fl_active, 1) AS bit) AS IsActief,
       s.ts_modif AS GewijzigdOp, ISNULL(s.user_modif, N'') AS GewijzigdDoor, ISNULL(s.user_crea, N'') AS AangemaaktDoor,
       ISNULL(lc.descr_l1, N'') AS Landcode
FROM TALTENIX.sales_estimate AS s
LEFT JOIN {0}code AS lc ON lc.code = 9 AND lc.value = ISNULL(NULLIF(s.country, 0), 1)
WHERE s.id = @nummer;
SELECT seq_nr AS Volgnr, ISNULL(art_id, 0) AS ArtikelId, ISNULL(art_type, 0) AS ArtikelType,
       COALESCE(NULLIF(call_id, N''), N'') AS Artikelcode, ISNULL(CAST(descr AS nvarchar(max)), N'') AS Omschrijving,
       ISNULL(quantity, 0) AS Aantal, ISNULL(unit, N'') AS Eenheid, ISNULL(unit_price, 0) AS Eenheidsprijs, ISNULL(price_type, 0) AS Prijstype, ISNULL(reduction_group, 0) AS Kortingsgroep, ISNULL(reduction, 0) AS Korting, ISNULL(st_sales_price, 0) AS Standaardprijs,
       ISNULL(catalog_price, 0) AS Catalogusprijs, ISNULL(costprice, 0) AS Kostprijs,
       ISNULL(recupel_excl, 0) + ISNULL(auvibel, 0) + ISNULL(bebat, 0) AS Bijdragen, ISNULL(vat_code, 0) AS BtwCode,
       ISNULL(vat_type, 0) AS BtwType,
       ISNULL(recupel_excl, 0) AS Recupel, ISNULL(auvibel, 0) AS Auvibel, ISNULL(bebat, 0) AS Bebat, LTRIM(RTRIM(ISNULL(account, N''))) AS Rekening, ISNULL(project_stage, 0) AS Fase, CAST(1 AS bit) AS MetDetail,
       CAST(CASE WHEN ISNULL(transfer_type, 0) <> 0 THEN 1 ELSE 0 END AS bit) AS IsDoorgeboekt, ISNULL(transfer_type, 0) AS NaarSoort, LTRIM(RTRIM(ISNULL(CAST(transfer_id AS nvarchar(30)), N''))) AS NaarNummer
FROM TALTENIX.sales_estimate_line WHERE invoice_id = @nummer ORDER BY seq_nr;", _db.SchemaPrefix)
            Using conn = Await _db.OpenAsync(CancellationToken.None)
                ' Both statements run in one batch; the header set is read first, and the method
                ' returns before reading the lines when the header is missing.
                Using result = Await conn.QueryMultipleAsync(sql, New With {.nummer = nummer})
                    Dim rij = (Await result.ReadAsync(Of KopRij)).FirstOrDefault
                    If rij Is Nothing Then Return Nothing
                    ' Landcode comes from code list 9, where a missing country is taken as value
                    ' 1. It is used only to pass the postcode through
                    ' RelatieHulp.PostcodeZonderLand.
                    rij.Postcode = RelatieHulp.PostcodeZonderLand(rij.Postcode, rij.Landcode)
                    rij.Lijnen = (Await result.ReadAsync(Of DocumentLijn)).ToList
                    ' The price settings are read by Prijsbepalingen.LeesApartAsync with the same
                    ' id filter, outside the batch above.
                    rij.Prijsbepaling = Await Prijsbepalingen.LeesApartAsync(_db, "sales_estimate", "id = @nummer", New With {.nummer = nummer})
                    Return rij
                End Using
            End Using
        End Function

        ''' <summary>Nieuwe offerte, leeg, met de gegevens van een klant.</summary>
        Public Async Function NieuwAsync(relatieId As Integer) As Task(Of Verkoopofferte) Implements IVerkoopoffertes.NieuwAsync
            ' The header fields come from the customer record. The email is that of a contact
            ' linked through contact_link with document_id 4, or else the customer's own address,
            ' or else empty. LeveringsadresVolgnr is the lowest active default delivery address,
            ' or 0 when there is none.
            Dim sql As String = String.Format("
SELECT r.id AS RelatieId, ISNULL(r.ref, N'') AS Klantnummer, ISNULL(r.name, N'') AS Naam, ISNULL(r.street, N'') AS Straat,
       ISNULL(r.zipcode, N'') AS Postcode, ISNULL(r.city, N'') AS Gemeente, ISNULL(r.vat, N'') AS Btw,
       COALESCE((SELECT TOP (1) NULLIF(c.email, N'') FROM TALTENIX.contact_link AS k INNER JOIN TALTENIX.relation_contact AS c ON c.relation_id = k.relation_id AND c.seq_nr = k.seq_nr
                 WHERE k.relation_id = r.id AND k.document_id = 4), NULLIF(r.email, N''), N'') AS Email,
       ISNULL(lc.descr_l1, N'') AS Landcode, ISNULL(NULLIF(r.language, 0), 1) AS Taal, ISNULL(NULLIF(r.vat_type, 0), 1) AS BtwType,
       ISNULL((SELECT TOP (1) seq_nr FROM TALTENIX.relation_delivery WHERE relation_id = r.id AND ISNULL(fl_active, 0) <> 0 AND ISNULL(fl_default, 0) <> 0 ORDER BY seq_nr), 0) AS LeveringsadresVolgnr
FROM TALTENIX.relation AS r
LEFT JOIN {0}code AS lc ON lc.code = 9 AND lc.value = ISNULL(NULLIF(r.country, 0), 1)
WHERE r.id = @relatieId", _db.SchemaPrefix)
            Using conn = Await _db.OpenAsync(CancellationToken.None)
                ' QuerySingleOrDefaultAsync returns Nothing for an unknown customer and throws if
                ' more than one row comes back.
                Dim rij = Await conn.QuerySingleOrDefaultAsync(Of KopRij)(sql, New With {.relatieId = relatieId})
                If rij Is Nothing Then Return Nothing
                rij.Postcode = RelatieHulp.PostcodeZonderLand(rij.Postcode, rij.Landcode)
                ' Nummer is left unset. BewaarInTransactieAsync inserts when the number is Nothing
                ' or empty, because a VB string comparison treats Nothing as equal to "". The
                ' estimate is valid for GeldigDagen days from today.
                rij.Datum = Date.Today
                rij.GeldigTot = Date.Today.AddDays(GeldigDagen)
                ' Price settings start from the customer's standard ones, read on this connection
                ' without a transaction.
                rij.Prijsbepaling = Await SqlArtikelen.StandaardPrijsbepalingAsync(conn, Nothing, relatieId, "")
                Return rij
            End Using
        End Function

        Public Async Function BewaarAsync(offerte As Verkoopofferte) As Task(Of DocumentResultaat) Implements IVerkoopoffertes.BewaarAsync
            ' A customer is required. A locked estimate is refused, with the lock text placed in
            ' the message.
            If offerte.RelatieId = 0 Then Return New DocumentResultaat With {.Nummer = offerte.Nummer, .Fout = "Kies eerst een klant."}
            If offerte.Vergrendeld <> "" Then
                Return New DocumentResultaat With {.Nummer = offerte.Nummer, .Fout = "Deze offerte is " & offerte.Vergrendeld & "."}
            End If
            ' Makes up to five attempts, each with a new connection and transaction. A key
            ' conflict on attempts one to four is rolled back and retried, so the next MAX(id)
            ' sees the number the other session took. On the fifth attempt the When clause is
            ' false, so the exception reaches the caller, as any other exception does, and
            ' disposing discards the uncommitted transaction.
            For poging = 1 To 5
                Using conn = Await _db.OpenAsync(CancellationToken.None)
                    Using tx = conn.BeginTransaction()
                        Try
                            Dim resultaat = Await BewaarInTransactieAsync(conn, tx, offerte)
                            ' A returned Fout rolls back everything done in this attempt, such as
                            ' a header already updated when a converted line may not be deleted.
                            If resultaat.Fout <> "" Then
                                tx.Rollback()
                            Else
                                tx.Commit()
                            End If
                            Return resultaat
                        Catch ex As Exception When Nummering.IsSleutelconflict(ex) AndAlso poging < 5
                            tx.Rollback()
                        End Try
                    End Using
                End Using
            Next
            Return New DocumentResultaat With {.Nummer = offerte.Nummer, .Fout = "Geen vrij nummer gevonden; probeer opnieuw."}
        End Function

        ''' <summary>
        ''' Saves the header, price settings and lines and recomputes the total, all on the caller's
        ''' transaction; it never commits or rolls back itself. A non-empty Fout in the result tells
        ''' the caller to roll back.
        ''' </summary>
        Friend Async Function BewaarInTransactieAsync(conn As SqlConnection, tx As SqlTransaction, o As Verkoopofferte) As Task(Of DocumentResultaat)
            Dim gebruiker = _db.Gebruiker
            ' The customer is re-read inside the transaction. Its data, not the posted header,
            ' supplies the name, address, VAT and payment fields of a new estimate.
            Dim relatie = Await SqlLeveringsbonnen.LeesRelatieAsync(conn, tx, o.RelatieId)
            If relatie Is Nothing Then Return New DocumentResultaat With {.Nummer = o.Nummer, .Fout = "Deze klant bestaat niet meer."}
            Dim systeem = Await conn.QuerySingleAsync(Of (BtwCode As Integer, Munt As Integer))(
                String.Format("SELECT ISNULL(NULLIF(vat_code, 0), 1), ISNULL(NULLIF(currency, 0), 1) FROM {0}[system]", _db.SchemaPrefix), Nothing, tx)
            ' VAT type falls back to 1 and VAT code to the system default when the customer has 0.
            ' Both then serve as defaults for lines that have none of their own.
            Dim vatType = If(relatie.vat_type <> 0, relatie.vat_type, 1)
            Dim vatCode = If(relatie.vat_code <> 0, relatie.vat_code, systeem.BtwCode)
            ' The payment term is stored as its text from code list 23; an unknown value leaves it
            ' empty.
            Dim betaalterm = Await conn.ExecuteScalarAsync(Of String)(
                String.Format("SELECT descr_l1 FROM {0}code WHERE code = 23 AND value = @t", _db.SchemaPrefix), New With {.t = relatie.payment_term}, tx)
            If betaalterm Is Nothing Then betaalterm = ""
            Dim adrestekst = Await SqlLeveringsbonnen.AdrestekstAsync(conn, tx, o, relatie)

            Dim p As New DynamicParameters()
            p.Add("actief", o.IsActief)
            ' zetActief is 1 only when the changed checkboxes include 'actief', so an update keeps
            ' the stored fl_active unless the user touched that box. A new estimate always gets
            ' fl_active 1 from the INSERT.
            p.Add("zetActief", If(o.GewijzigdeVinkjes Is Nothing OrElse Not o.GewijzigdeVinkjes.Contains("actief"), 0, 1))
            ' Text values pass through RelatieHulp.Kort with a number per field, such as 100 for
            ' the name and 35 for the city. geldig falls back to GeldigDagen days after the date,
            ' so a date on the 1st without GeldigTot gives the 16th. A new estimate takes its
            ' language from Documenttaal.Kies, while the UPDATE uses taal. vorige carries the
            ' loaded ts_modif for the concurrency check.
            p.AddDynamicParams(New With {
                .datum = o.Datum.Date,
                .geldig = If(o.GeldigTot, o.Datum.AddDays(GeldigDagen)).Date,
                .relatie = o.RelatieId,
                .relref = relatie.ref,
                .name = RelatieHulp.Kort(relatie.name, 100),
                .title = RelatieHulp.Kort(relatie.title, 20),
                .street = RelatieHulp.Kort(relatie.street, 255),
                .zipcode = relatie.zipcode,
                .city = RelatieHulp.Kort(relatie.city, 35),
                .country = relatie.country,
                .currency = relatie.currency,
                .vat = relatie.vat,
                .tel = relatie.tel1,
                .fax = relatie.fax,
                .vat_type = vatType,
                .vat_code = vatCode,
                .language = Documenttaal.Kies(o.Taal, relatie.language),
                .taal = o.Taal,
                .payment_term = betaalterm,
                .payment_discount = relatie.cash_discount,
                .resource_1 = RelatieHulp.Kort(GebruikerNaam, 25),
                .resource_2 = RelatieHulp.Kort(relatie.resource_2, 25),
                .price_type = relatie.price_type,
                .seqnr = o.LeveringsadresVolgnr,
                .contact = RelatieHulp.Kort(o.Contactpersoon, 35),
                .email = RelatieHulp.Kort(If(o.Email, "").Trim, 200),
                .ref_cust = RelatieHulp.Kort(o.ReferentieKlant, 50),
                .remark1 = RelatieHulp.Kort(o.Opmerking1, 100),
                .remark2 = RelatieHulp.Kort(o.Opmerking2, 100),
                .status = o.Status,
                .fl_finished = o.IsAfgewerkt,
                .gebruiker = gebruiker,
                .vorige = o.GewijzigdOp})

            ' On the insert path, the number is either the chosen one, checked by
            ' Documentnummers.ControleerAsync, or derived from the highest existing id. Any other
            ' value updates the existing row.
            Dim nummer = o.Nummer
            If nummer = "" Then
                If o.GekozenNummer <> "" Then
                    Dim controle = Await Documentnummers.ControleerAsync(_db, conn, tx, Nummerreeks.Verkoopofferte, o.GekozenNummer, 0)
                    If controle.Fout <> "" Then Return New DocumentResultaat With {.Nummer = "", .Fout = controle.Fout}
                    nummer = controle.Nummer
                Else
                    ' UPDLOCK with HOLDLOCK keeps the range that was read locked until the
                    ' transaction ends, so a second saver waits instead of deriving the same next
                    ' number. MAX over an empty table yields Nothing, which
                    ' DocumentNummer.Volgende receives as it is.
                    Dim laatste = Await conn.ExecuteScalarAsync(Of String)("SELECT MAX(id) FROM TALTENIX.sales_estimate WITH (UPDLOCK, HOLDLOCK)", Nothing, tx)
                    nummer = DocumentNummer.Volgende(laatste, Date.MinValue)
                End If
                p.Add("nummer", nummer)
                ' The address text is saved with id 0, and the returned value is stored as
                ' project_address.
                p.Add("adres", Await Teksten.BewaarAsync(conn, tx, 0, adrestekst, gebruiker))
                ' Columns not taken from the form get literal defaults. total_price starts at 0
                ' and is filled in by TotaalAsync at the end of the save.
                Await conn.ExecuteAsync("
INSERT INTO TALTENIX.sales_estimate (
    id, [date], date_expiration, relation_id, relation_ref, name, title, street, zipcode, city, country, currency, vat, tel, fax,
    vat_type, vat_code, language, payment_term, payment_discount, customer_discount, delay, fl_show_payment_discount,
    project_id, project_name, project_address, project_address_seq_nr, dossier_id, ref, ref_cust,
    contact_name, contact_email, contact_mobile, title_contact, remark1, remark2, status,
    fl_statistics, fl_sent, fl_paid, total_paid, fl_finished, fl_transfered, fl_active, fl_pricing,
    resource_1, resource_2, param1, param2, param3, advance, book_remark,
    addition_cp, addition_sp, addition_group, addition_factor_material, addition_factor_labor, addition_factor_equipment,
    addition_factor_subcontract, price_type, reduction_group, total_price, ts_crea, user_crea, ts_modif, user_modif)
VALUES (
    @nummer, @datum, @geldig, @relatie, @relref, @name, @title, @street, @zipcode, @city, @country, @currency, @vat, @tel, @fax,
    @vat_type, @vat_code, @language, @payment_term, @payment_discount, 0, 0, 0,
    N'', N'', @adres, @seqnr, N'', N'', @ref_cust,
    @contact, @email, N'', N'', @remark1, @remark2, @status,
    1, 0, 0, 0, @fl_finished, 0, 1, 0,
    @resource_1, @resource_2, N'', N'', N'', 0, N'',
    0, 0, 0, 0, 0, 0,
    0, @price_type, 0, 0, GETDATE(), @gebruiker, GETDATE(), @gebruiker)", p, tx)
            Else
                ' The current address text id is reused; a NULL project_address becomes 0 through
                ' GetValueOrDefault.
                Dim adresId = Await conn.ExecuteScalarAsync(Of Integer?)("SELECT project_address FROM TALTENIX.sales_estimate WHERE id = @nummer", New With {.nummer = nummer}, tx)
                p.Add("nummer", nummer)
                p.Add("adres", Await Teksten.BewaarAsync(conn, tx, adresId.GetValueOrDefault, adrestekst, gebruiker))
                ' The row is updated only while ts_modif still equals the loaded value, or while
                ' both are NULL. The language changes only when @taal is between 1 and 4; for any
                ' other value the stored language stays.
                Dim aantal = Await conn.ExecuteAsync("
UPDATE TALTENIX.sales_estimate SET
    [date] = @datum, date_expiration = @geldig, ref_cust = @ref_cust, contact_name = @contact, contact_email = @email,
    remark1 = @remark1, remark2 = @remark2, status = @status, project_address = @adres, project_address_seq_nr = @seqnr,
    fl_finished = @fl_finished, language = CASE WHEN @taal BETWEEN 1 AND 4 THEN @taal ELSE language END, fl_active = CASE WHEN @zetActief = 1 THEN @actief ELSE fl_active END,
    ts_modif = GETDATE(), user_modif = @gebruiker
WHERE id = @nummer AND (ts_modif = @vorige OR (ts_modif IS NULL AND @vorige IS NULL))", p, tx)
                ' No updated row means the estimate is gone or was changed by someone else. A
                ' default tuple, with Door as Nothing, means no row; otherwise the message names
                ' the last editor and the time. The address text written above is undone when
                ' BewaarAsync rolls back on this Fout.
                If aantal <> 1 Then
                    Dim laatst = Await conn.QueryFirstOrDefaultAsync(Of (Door As String, Op As Date?))(
                        "SELECT ISNULL(user_modif, N''), ts_modif FROM TALTENIX.sales_estimate WHERE id = @nummer", New With {.nummer = nummer}, tx)
                    Return New DocumentResultaat With {.Nummer = nummer,
                        .Fout = If(laatst.Door Is Nothing, "Deze offerte bestaat niet meer.",
                            String.Format("Deze offerte werd intussen gewijzigd door {0} om {1:dd/MM/yyyy HH:mm}. Open ze opnieuw.", laatst.Door, laatst.Op))}
                End If
            End If

            ' The price settings are saved before the lines, under the same id filter used when
            ' reading them.
            Await Prijsbepalingen.BewaarAsync(conn, tx, "sales_estimate", "id = @nummer", New With {.nummer = nummer}, o.Prijsbepaling)
            Dim fout = Await BewaarLijnenAsync(conn, tx, nummer, o, vatType, vatCode)
            ' On a line error the result carries the posted number, which is empty for a new
            ' estimate, because the rollback removes the number that was inserted.
            If fout <> "" Then Return New DocumentResultaat With {.Nummer = o.Nummer, .Fout = fout}
            ' Runs last so the total reflects the lines just saved.
            Await TotaalAsync(conn, tx, nummer)
            Return New DocumentResultaat With {.Nummer = nummer}
        End Function

        ''' <summary>
        ''' Brings the stored lines in line with the posted ones. It deletes stored lines missing
        ''' from the post, inserts lines with Volgnr 0, updates the others and then sets the line
        ''' order. It returns an error text or an empty string.
        ''' </summary>
        Private Async Function BewaarLijnenAsync(conn As SqlConnection, tx As SqlTransaction, nummer As String, o As Verkoopofferte,
                vatType As Integer, vatCode As Integer) As Task(Of String)
            ' Holds the stored lines by seq_nr with their transfer type; a non-zero type marks a
            ' line as converted.
            Dim bestaand = (Await conn.QueryAsync(Of (Volgnr As Integer, Soort As Integer))(
                "SELECT seq_nr, ISNULL(transfer_type, 0) FROM TALTENIX.sales_estimate_line WHERE invoice_id = @nummer", New With {.nummer = nummer}, tx)).
                ToDictionary(Function(l) l.Volgnr)
            ' Volgnr 0 marks a new line, so it stays out of the set of known line numbers.
            Dim bekend As New HashSet(Of Integer)(o.Lijnen.Where(Function(l) l.Volgnr <> 0).Select(Function(l) l.Volgnr))

            ' _____ Verwijderde lijnen
            For Each weg In bestaand.Values.Where(Function(x) Not bekend.Contains(x.Volgnr))
                ' A converted line may not disappear: the first one found stops the save with its
                ' number, and the caller rolls back any deletions already done. The parameter rows
                ' are deleted before their line.
                If weg.Soort <> 0 Then Return String.Format("Lijn {0} is al omgezet en kan niet verwijderd worden.", weg.Volgnr)
                Await conn.ExecuteAsync("DELETE FROM TALTENIX.sales_estimate_line_params WHERE invoice_id = @nummer AND seq_nr = @seq;" & vbLf &
                    "DELETE FROM TALTENIX.sales_estimate_line WHERE invoice_id = @nummer AND seq_nr = @seq",
                    New With {.nummer = nummer, .seq = weg.Volgnr}, tx)
            Next

            ' _____ Nieuwe en gewijzigde lijnen
            Dim volgorde As New List(Of Integer)
            For Each lijn In o.Lijnen
                ' art_type is 0 without an article and 1 when the article has no type set, so
                ' ArtikelId 15 with ArtikelType 0 stores 1. A zero standard price takes the unit
                ' price, and a zero VAT code or type takes the header value.
                Dim p As New DynamicParameters(New With {
                    .nummer = nummer,
                    .art_id = lijn.ArtikelId,
                    .art_type = If(lijn.ArtikelId = 0, 0, If(lijn.ArtikelType = 0, 1, lijn.ArtikelType)),
                    .descr = RelatieHulp.Kort(If(lijn.Omschrijving, ""), 255),
                    .quantity = lijn.Aantal,
                    .unit = RelatieHulp.Kort(lijn.Eenheid, 10),
                    .unit_price = lijn.Eenheidsprijs,
                    .pt = lijn.Prijstype,
                    .rg = lijn.Kortingsgroep,
                    .red = lijn.Korting,
                    .st = If(lijn.Standaardprijs <> 0, lijn.Standaardprijs, lijn.Eenheidsprijs),
                    .catalog_price = lijn.Catalogusprijs,
                    .costprice = lijn.Kostprijs,
                    .vat_code = If(lijn.BtwCode <> 0, lijn.BtwCode, vatCode),
                    .vat_type = If(lijn.BtwType <> 0, lijn.BtwType, vatType),
                    .gebruiker = _db.Gebruiker})
                ' The SQL below also reads @detail, @account, @fase, @recupel, @auvibel and
                ' @bebat, which the object above does not set; Lijndetail.Voeg is the only other
                ' call that adds to p.
                Lijndetail.Voeg(p, lijn)
                If lijn.Volgnr = 0 Then
                    ' A new line gets the highest seq_nr of this estimate plus one, and its number
                    ' joins the order list at its posted position.
                    p.Add("seq", Await Nummering.MaxPlusEenAsync(conn, tx, "TALTENIX.sales_estimate_line", "seq_nr", 1, "invoice_id = @nummer", New With {.nummer = nummer}))
                    volgorde.Add(p.Get(Of Integer)("seq"))
                    ' INSERT … SELECT reads from a one-row source left-joined to the article, so
                    ' the line is inserted even without an article. The article's call_id,
                    ' discount, sales account, stage and contributions fill in, as empty or 0 when
                    ' absent. With @detail 1, the posted account, stage and contributions are used
                    ' instead, except an empty account or a zero stage.
                    Await conn.ExecuteAsync("
INSERT INTO TALTENIX.sales_estimate_line (
    invoice_id, seq_nr, art_type, art_id, call_id, descr, quantity, unit, vat_code, vat_type, account,
    catalog_price, discount, discount2, unit_price, st_sales_price, backorder, quantity_delivered, comment, ref_supplier, costprice,
    project_stage, validation_type, reduction_group, price_type, reduction, invoice, invoice_materials, invoice_hours,
    recupel, recupel_excl, auvibel, bebat, transfer_type, transfer_id, ts_crea, user_crea, ts_modif, user_modif)
SELECT
    @nummer, @seq, @art_type, @art_id, ISNULL(m.call_id, N''), @descr, @quantity, @unit, @vat_code, @vat_type, CASE WHEN @detail = 1 AND @account <> N'' THEN @account ELSE LEFT(ISNULL(m.account_sales, N''), 50) END,
    @catalog_price, ISNULL(m.discount, 0), 0, @unit_price, @st, 0, 0, N'', N'', @costprice,
    CASE WHEN @detail = 1 AND @fase <> 0 THEN @fase ELSE ISNULL(m.project_stage, 0) END, 0, @rg, @pt, @red, 1, 0, 0,
    ISNULL(m.recupel, N''), CASE WHEN @detail = 1 THEN @recupel ELSE ISNULL(m.recupel_excl, 0) END, CASE WHEN @detail = 1 THEN @auvibel ELSE ISNULL(m.auvibel, 0) END, CASE WHEN @detail = 1 THEN @bebat ELSE ISNULL(m.bebat, 0) END, 0, N'', GETDATE(), @gebruiker, GETDATE(), @gebruiker
FROM (SELECT 1 AS x) AS een LEFT JOIN TALTENIX.material AS m ON m.id = @art_id AND @art_id <> 0 AND @art_type = 1", p, tx)
                Else
                    ' A posted number not found among the stored lines is neither written nor
                    ' added to the order. A converted line keeps its place in the order, but its
                    ' content is not changed. Together with the deletions above, every line left
                    ' in the table appears in the order list.
                    Dim oud As (Volgnr As Integer, Soort As Integer) = Nothing
                    If bestaand.TryGetValue(lijn.Volgnr, oud) Then
                        volgorde.Add(lijn.Volgnr)
                        If oud.Soort = 0 Then
                            p.Add("seq", lijn.Volgnr)
                            ' Changes content and prices only; art_type, art_id and call_id keep
                            ' their stored values. With @detail 0, the account, stage and
                            ' contributions stay as stored.
                            Await conn.ExecuteAsync("
UPDATE TALTENIX.sales_estimate_line SET descr = @descr, quantity = @quantity, unit = @unit, unit_price = @unit_price, st_sales_price = @st, price_type = @pt, reduction_group = @rg, reduction = @red,
    vat_code = @vat_code, vat_type = @vat_type, account = CASE WHEN @detail = 1 THEN @account ELSE account END, project_stage = CASE WHEN @detail = 1 THEN @fase ELSE project_stage END, recupel_excl = CASE WHEN @detail = 1 THEN @recupel ELSE recupel_excl END, auvibel = CASE WHEN @detail = 1 THEN @auvibel ELSE auvibel END, bebat = CASE WHEN @detail = 1 THEN @bebat ELSE bebat END, ts_modif = GETDATE(), user_modif = @gebruiker
WHERE invoice_id = @nummer AND seq_nr = @seq", p, tx)
                        End If
                    End If
                End If
            Next

            ' Hands the collected order of line numbers to Lijnvolgorde.ZetAsync, naming the
            ' params table as a related table.
            Await Lijnvolgorde.ZetAsync(conn, tx, "TALTENIX.sales_estimate_line", "invoice_id = @nummer", New With {.nummer = nummer},
                volgorde, New String() {"TALTENIX.sales_estimate_line_params"}, Nothing)
            Return ""
        End Function

        ''' <summary>
        ''' Recomputes total_price including VAT. The total is the sum of quantity × unit price less
        ''' the header's customer discount, plus quantity × (auvibel + recupel_excl + bebat), plus
        ''' the VAT from BtwPerTarief.BtwAsync. Example: lines of 2 × 50 and 1 × 30.005 give
        ''' 130.005; with a 10 % discount, 117.0045 rounds to 117.00. Contributions of 2 × 0.50 give
        ''' 1.00, so if BtwAsync returns 24.78 the total is 142.78. Both parts round to cents with
        ''' halves away from zero. Being Shared, the method needs no instance.
        ''' </summary>
        Friend Shared Async Function TotaalAsync(conn As SqlConnection, tx As SqlTransaction, nummer As String) As Task
            Dim kop = Await conn.QuerySingleAsync(Of (Datum As Date, Land As Integer, KlantkortingPct As Double))(
                "SELECT CAST([date] AS date), ISNULL(NULLIF(country, 0), 1), ISNULL(customer_discount, 0) FROM TALTENIX.sales_estimate WHERE id = @nummer",
                New With {.nummer = nummer}, tx)
            Dim som = Await conn.QuerySingleAsync(Of (Regels As Double, Bijdragen As Double))(
                "SELECT ISNULL(SUM(quantity * unit_price), 0), ISNULL(SUM(quantity * (ISNULL(auvibel, 0) + ISNULL(recupel_excl, 0) + ISNULL(bebat, 0))), 0)" & vbLf &
                "                 FROM TALTENIX.sales_estimate_line WHERE invoice_id = @nummer",
                New With {.nummer = nummer}, tx)
            Dim subtotaal = Math.Round(som.Regels * (1 - kop.KlantkortingPct / 100), 2, MidpointRounding.AwayFromZero)
            Dim bijdragen = Math.Round(som.Bijdragen, 2, MidpointRounding.AwayFromZero)
            Dim btw = Await BtwPerTarief.BtwAsync(conn, tx, nummer, 4, kop.Datum, kop.Land, 1, False)
            Await conn.ExecuteAsync("UPDATE TALTENIX.sales_estimate SET total_price = @incl WHERE id = @nummer",
                New With {.nummer = nummer, .incl = subtotaal + bijdragen + btw}, tx)
        End Function

        ''' <summary>
        ''' Delegates the conversion to SqlFacturen on the same database and passes on
        ''' GebruikerNaam; the result comes straight from there.
        ''' </summary>
        Public Async Function OmzettenAsync(offerte As String, naar As OfferteDoel,
                facturatiebedrijf As Integer) As Task(Of DocumentResultaat) Implements IVerkoopoffertes.OmzettenAsync
            Return Await (New SqlFacturen(_db) With {.GebruikerNaam = GebruikerNaam}).
                OfferteOmzettenAsync(offerte, naar, facturatiebedrijf)
        End Function

        ''' <summary>
        ''' Sets the customer of the given order to the estimate's customer. Its origin becomes
        ''' 'Verkoopofferte ' + number + ' - ' + name, cut to 80 characters by LEFT. When either
        ''' number is unknown the join matches nothing and no row changes.
        ''' </summary>
        Public Async Function BesteldAsync(offerte As String, bestelbon As String) As Task Implements IVerkoopoffertes.BesteldAsync
            Using conn = Await _db.OpenAsync(CancellationToken.None)
                Await conn.ExecuteAsync("
UPDATE b SET customer_id = s.relation_id, origin = LEFT(N'Verkoopofferte ' + s.id + N' - ' + ISNULL(s.name, N''), 80)
FROM TALTENIX.[order] AS b JOIN TALTENIX.sales_estimate AS s ON s.id = @offerte WHERE b.id = @bestelbon",
                    New With {.offerte = offerte, .bestelbon = bestelbon})
            End Using
        End Function

        ''' <summary>Markeert de nog niet omgezette lijnen met een aantal als omgezet
        ''' naar het gegeven document.</summary>
        Public Async Function MarkeerOmgezetAsync(offerte As String, naar As OfferteDoel,
                document As String) As Task Implements IVerkoopoffertes.MarkeerOmgezetAsync

            ' Lines with quantity 0 stay unmarked, which is also why IsVolledigOmgezet ignores
            ' them. Afterwards the estimate counts as Omgezet in every query above, and
            ' BewaarLijnenAsync can no longer delete or edit the marked lines.
            Using conn = Await _db.OpenAsync(CancellationToken.None)
                Await conn.ExecuteAsync("UPDATE TALTENIX.sales_estimate_line " &
                    "SET transfer_type = @naar, transfer_id = @document, " &
                    "ts_modif = GETDATE(), user_modif = @gebruiker" & vbLf &
                    "WHERE invoice_id = @offerte " &
                    "AND ISNULL(transfer_type, 0) = 0 AND ISNULL(quantity, 0) <> 0",
                        New With {.offerte = offerte, .naar = CInt(naar),
                                  .document = document, .gebruiker = _db.Gebruiker})
            End Using
        End Function

#End Region

    End Class
End Namespace
