' Builds the SQL and helper logic behind the sales invoice list and the posting of work orders
' into invoices, credit notes or delivery notes. The list pairs fixed CASE expressions (kind,
' state, Peppol state) with WaarSql, whose @tekst, @begin, @patroon and @filter values come from
' Parameters; FilterVelden and the display columns reuse those expressions, so filtering and
' showing agree. For posting, RegieSql gathers a project's billable cost, hour and travel rows,
' DoelSql with DoelParameters lists open target documents, and both public posting methods funnel
' into DoorboekenMetKeuzeAsync. Small shared helpers format lines, texts and amounts.
Imports PrivoNix.Documenten
Imports PrivoNix.Lijsten
Imports PrivoNix.Data.Lijsten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Documenten

    ''' <summary>
    ''' <see cref="IFacturen"/> in SQL: de lijst van de verkoopfacturen (table <c>invoice</c> met
    ''' <c>type = 2</c> voor een creditnota).
    ''' </summary>
    Partial Public Class SqlFacturen
        Implements IFacturen, IWeergavebron

        Private Const DocumentFactuur As Integer = 0

        ''' <summary>Creditnota.</summary>
        Private Const OpCreditnota As Integer = 21

        ''' <summary>Factuur.</summary>
        Private Const OpFactuur As Integer = 3

        ''' <summary>
        ''' Database handle given to the constructor; it is assigned only there, so every instance
        ''' stays bound to one database for its whole life.
        ''' </summary>
        Private ReadOnly _db As TaltenixDatabase

        ''' <summary>De soort-tekst ("Creditnota" / "Factuur") volgens het type-veld.</summary>
        Friend Const SoortSql As String = "CASE WHEN f.type = 2 THEN N'Creditnota' ELSE N'Factuur' END"

        ''' <summary>De toestand: betaald, anders vervallen of open.</summary>
        Friend Const ToestandSql As String = "CASE WHEN ISNULL(f.fl_paid, 0) <> 0 THEN N'Betaald' " &
            "WHEN CAST(f.date_expiration AS date) < CAST(GETDATE() AS date) THEN N'Vervallen' ELSE N'Open' END"

        ''' <summary>De Peppol-toestand: fout, anders afgeleverd, onderweg of leeg.</summary>
        Private Const PeppolSql As String = "CASE " &
            "WHEN LOWER(LTRIM(RTRIM(ISNULL(f.peppol_status, N'')))) LIKE N'send-error%' OR LOWER(LTRIM(RTRIM(ISNULL(f.peppol_status, N'')))) LIKE N'error%' OR LOWER(LTRIM(RTRIM(ISNULL(f.peppol_status, N'')))) LIKE N'invalid%' THEN N'Peppol-fout' " &
            "WHEN LOWER(LTRIM(RTRIM(ISNULL(f.peppol_status, N'')))) = N'sent' THEN N'Afgeleverd' " &
            "WHEN ISNULL(f.fl_sent_to_peppol, 0) <> 0 OR LTRIM(RTRIM(ISNULL(f.peppol_invoice_id, N''))) <> N'' OR LTRIM(RTRIM(ISNULL(f.peppol_status, N''))) <> N'' THEN N'Onderweg' ELSE N'' END"

        ''' <summary>De vaste filter: een zoekterm en een vooraf ingestelde toestand, gecombineerd.</summary>
        Private Const WaarSql As String = vbLf & "WHERE (@tekst = N'' OR f.id LIKE @begin OR f.name LIKE @patroon OR f.ref_cust LIKE @patroon OR f.OGM LIKE @patroon" &
            vbLf & "       OR f.project_id LIKE @begin OR f.project_name LIKE @patroon)" &
            vbLf & "  AND (@filter = 0" &
            vbLf & "       OR (@filter = 1 AND ISNULL(f.fl_paid, 0) = 0 AND ABS(ISNULL(f.total_price, 0) - ISNULL(f.total_paid, 0)) > 0.005)" &
            vbLf & "       OR (@filter = 2 AND ISNULL(f.fl_paid, 0) = 0 AND ABS(ISNULL(f.total_price, 0) - ISNULL(f.total_paid, 0)) > 0.005 AND f.date_expiration < CAST(GETDATE() AS date))" &
            vbLf & "       OR (@filter = 3 AND ISNULL(f.fl_paid, 0) <> 0)" &
            vbLf & "       OR (@filter = 4 AND ISNULL(f.fl_sent_to_peppol, 0) <> 0 AND UPPER(ISNULL(f.peppol_status, N'')) <> N'SENT' AND ISNULL(f.fl_paid, 0) = 0)" &
            vbLf & "       OR (@filter = 5 AND ISNULL(f.fl_sent_to_peppol, 0) <> 0 AND (LOWER(ISNULL(f.peppol_status, N'')) LIKE N'send-error%' OR LOWER(ISNULL(f.peppol_status, N'')) LIKE N'invalid%' OR LOWER(ISNULL(f.peppol_status, N'')) LIKE N'error%')))"

        ' ---- Regie ----
        '
        '   De nog niet gefactureerde kosten, uren en verplaatsingen van het project, voor de klant van het
        ' project of zonder klant.
        Private Const VanWerkbonMateriaal As Integer = 19
        ''' <summary>
        ''' RegieSql below unions three selects (costs as soort 1, hours as soort 2, travel as soort
        ''' 3) into one column shape. Each takes only rows flagged for invoicing, not yet booked and
        ''' without a transfer id, for either no relation or the project's own client. The rows are
        ''' sorted by date, then kind, then sequence number. The {0} after each source table is a
        ''' placeholder that must be filled in before the text is run.
        ''' </summary>
        Private Const VanWerkbonUren As Integer = 20

        ''' <summary>De filterbare velden van de lijst, met hun SQL-voorwaarde.</summary>
        Private Shared ReadOnly FilterVelden As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"Soort", SoortSql & " IN {p}"},
            {"Toestand", ToestandSql & " IN {p}"},
            {"Peppol", PeppolSql & " IN {p}"},
            {"Klant", "ISNULL(f.name, N'') IN {p}"}}

        ''' <summary>De invoerrijen: kostenlijnen (soort 1), uren (soort 2, met werknemer) en verplaatsingen (soort 3).</summary>
        Private Shared ReadOnly RegieSql As String =
            vbLf & "DECLARE @klant int = (SELECT ISNULL(relation_id, 0) FROM TALTENIX.project WHERE id = @projectId);" &
            vbLf & "SELECT 1 AS Soort, c.id AS Volgnr, 0 AS WerknemerId, CAST(ISNULL(c.project_date, c.[date]) AS date) AS Datum," &
            vbLf & "       CAST(ISNULL(CAST(c.descr AS nvarchar(4000)), N'') AS nvarchar(4000)) AS Omschrijving, ISNULL(c.call_id, N'') AS Code, ISNULL(c.unit, N'') AS Eenheid," &
            vbLf & "       ISNULL(c.quantity, 0) AS Aantal, ISNULL(c.salesprice, 0) AS Prijs, ISNULL(c.costprice, 0) AS Kostprijs, ISNULL(c.validation_type, 0) AS Validatie," &
            vbLf & "       ISNULL(c.art_id, 0) AS ArtikelId, ISNULL(c.art_type, 0) AS ArtikelType, ISNULL(c.account, N'') AS Rekening, ISNULL(c.project_stage, 0) AS Fase," &
            vbLf & "       ISNULL(c.price_type, 0) AS Prijstype, N'' AS Werknemer, NULL AS Van, NULL AS Tot" &
            vbLf & "FROM TALTENIX.followup_cost AS c {0}" &
            vbLf & "WHERE c.project_id = @projectId AND ISNULL(c.invoice, 0) <> 0 AND ISNULL(c.fl_booked_to_invoice, 0) = 0 AND ISNULL(c.transfer_invoice_id, N'') = N''" &
            vbLf & "  AND (ISNULL(c.relation_id, 0) = 0 OR c.relation_id = @klant)" &
            vbLf & "UNION ALL" &
            vbLf & "SELECT 2, l.seqnr, l.employee_id, CAST(l.[date] AS date), ISNULL(l.labor_descr, N''), N'', N'Uur', ISNULL(l.hours, 0), ISNULL(l.salesprice, 0), ISNULL(l.costprice, 0)," &
            vbLf & "       ISNULL(l.validation_type, 0), ISNULL(l.labor_id, 0), 2, ISNULL(l.account, N''), ISNULL(l.project_stage, 0), 0, ISNULL(e.name, N''), l.h_from_1, l.h_to_1" &
            vbLf & "FROM TALTENIX.followup_labor_analytical AS l {0} LEFT JOIN TALTENIX.employee AS e ON e.id = l.employee_id" &
            vbLf & "WHERE l.project_id = @projectId AND ISNULL(l.invoice, 0) <> 0 AND ISNULL(l.fl_booked_to_invoice, 0) = 0 AND ISNULL(l.transfer_invoice_id, N'') = N''" &
            vbLf & "  AND (ISNULL(l.relation_id, 0) = 0 OR l.relation_id = @klant)" &
            vbLf & "UNION ALL" &
            vbLf & "SELECT 3, l.seqnr, l.employee_id, CAST(l.[date] AS date), N'', N'', N'km', ISNULL(l.distance, 0), ISNULL(l.transport_salesprice, 0), ISNULL(l.transport_costprice, 0)," &
            vbLf & "       ISNULL(l.validation_type, 0), 0, 0, ISNULL(l.account_transport, N''), ISNULL(l.project_stage, 0), 0, ISNULL(e.name, N''), NULL, NULL" &
            vbLf & "FROM TALTENIX.followup_labor_analytical AS l {0} LEFT JOIN TALTENIX.employee AS e ON e.id = l.employee_id" &
            vbLf & "WHERE l.project_id = @projectId AND ISNULL(l.km_invoice, 0) <> 0 AND ISNULL(l.fl_KM_booked_to_invoice, 0) = 0 AND ISNULL(l.transfer_km_invoice_id, N'') = N''" &
            vbLf & "  AND ISNULL(l.distance, 0) <> 0 AND (ISNULL(l.relation_id, 0) = 0 OR l.relation_id = @klant)" &
            vbLf & "ORDER BY Datum, Soort, Volgnr"

        ''' <summary>De factuur.</summary>
        Private Shared ReadOnly NaarFactuur As New WerkbonDoel With {.IsFactuur = True, .Tabel = "invoice",
            .LijnTabel = "invoice_line", .LijnSleutel = "invoice_id, type", .LijnWaarden = "@nummer, @soort",
            .LijnWaar = "invoice_id = @nummer AND type = @soort", .KopWaar = "id = @nummer AND type = @soort",
            .TransferType = Doorboekspoor.Factuur, .NogNiet = "NOT IN (2, 3)", .MateriaalExtra = " AND ISNULL(invoice, 0) <> 0"}

        ''' <summary>De leveringsbon.</summary>
        Private Shared ReadOnly NaarLeveringsbon As New WerkbonDoel With {.IsFactuur = False, .Tabel = "delivery",
            .LijnTabel = "delivery_line", .LijnSleutel = "invoice_id", .LijnWaarden = "@nummer",
            .LijnWaar = "invoice_id = @nummer", .KopWaar = "id = @nummer", .TransferType = Doorboekspoor.Leveringsbon, .NogNiet = "= 0", .MateriaalExtra = ""}

        ''' <summary>De open doeldocumenten van het project, of anders van de relatie (hoogstens 50): leveringsbons
        ''' bij soort 2, anders facturen of creditnota's die nog niet verstuurd, geboekt of betaald zijn.</summary>
        Private Shared Function DoelSql(soort As Integer) As String
            ' Only the delivery-note kind gets its own query. Any other value, whether invoice or
            ' credit note, falls through to the invoice query, which tells the two apart through
            ' the @type value.
            If soort = Doorboekspoor.Leveringsbon Then
                ' A delivery note qualifies when it is active (a NULL flag counts as active) and
                ' is not finished, cancelled, transferred or a return document. A non-empty
                ' @project matches on project alone and ignores the relation. An empty @project
                ' matches on relation instead. The reference prefers ref_cust and falls back to
                ' ref when ref_cust is NULL or empty.
                Return vbLf & "SELECT TOP (50) d.id AS Nummer, CAST(d.[date] AS date) AS Datum, ISNULL(NULLIF(d.ref_cust, N''), ISNULL(d.ref, N'')) AS Referentie," &
                    vbLf & "       ISNULL(r.name, N'') AS Klant, ISNULL(d.project_id, N'') AS Project, ISNULL(d.total_price_vat_excl, 0) AS TotaalExcl" &
                    vbLf & "FROM TALTENIX.delivery AS d LEFT JOIN TALTENIX.relation AS r ON r.id = d.relation_id" &
                    vbLf & "WHERE ISNULL(d.fl_active, 1) <> 0 AND ISNULL(d.fl_finished, 0) = 0 AND ISNULL(d.fl_cancelled, 0) = 0 AND ISNULL(d.fl_transfered, 0) = 0" &
                    vbLf & "  AND ISNULL(d.fl_returnmentDoc, 0) = 0" &
                    vbLf & "  AND (CASE WHEN @project <> N'' THEN CASE WHEN d.project_id = @project THEN 1 ELSE 0 END" &
                    vbLf & "            ELSE CASE WHEN d.relation_id = @relatie THEN 1 ELSE 0 END END) = 1"
            End If
            ' De creditnota en de factuur gedragen zich hetzelfde; alleen het soort-type loopt uiteen.
            Return vbLf & "SELECT TOP (50) f.id AS Nummer, CAST(f.[date] AS date) AS Datum, ISNULL(NULLIF(f.ref_cust, N''), ISNULL(f.ref, N'')) AS Referentie," &
                vbLf & "       ISNULL(r.name, N'') AS Klant, ISNULL(f.project_id, N'') AS Project, ISNULL(f.total_price_vat_excl, 0) AS TotaalExcl" &
                vbLf & "FROM TALTENIX.invoice AS f LEFT JOIN TALTENIX.relation AS r ON r.id = f.relation_id" &
                vbLf & "WHERE f.type = @type AND ISNULL(f.fl_active, 1) <> 0 AND ISNULL(f.fl_booked_in_cubic, 0) = 0 AND ISNULL(f.fl_sent, 0) = 0" &
                vbLf & "  AND ISNULL(f.fl_sent_to_peppol, 0) = 0 AND ISNULL(f.peppol_status, N'') = N'' AND ISNULL(f.fl_paid, 0) = 0" &
                vbLf & "  AND (CASE WHEN @project <> N'' THEN CASE WHEN f.project_id = @project THEN 1 ELSE 0 END" &
                vbLf & "            ELSE CASE WHEN f.relation_id = @relatie THEN 1 ELSE 0 END END) = 1"
        End Function

        Private Shared Function DoelParameters(soort As Integer, relatieId As Integer, projectId As String) As Object
            ' A Nothing or blank project becomes "", which makes the SQL fall back to matching by
            ' relation. Example: projectId " P7 " gives @project "P7", so project matching
            ' applies. The credit-note kind yields type 2 and every other kind yields type 1.
            Return New With {.relatie = relatieId, .project = If(projectId, "").Trim(), .type = If(soort = OpCreditnota, 2, 1)}
        End Function

        ''' <summary>
        ''' Posts whole documents: it passes Nothing as the line selection, while BonDoorboekenAsync
        ''' passes an explicit list.
        ''' </summary>
        Public Function DoorboekenAsync(bonnen As IEnumerable(Of String), facturatiebedrijf As Integer, Optional doelFactuur As String = "") As Task(Of DoorboekResultaat) Implements IFacturen.DoorboekenAsync
            Return DoorboekenMetKeuzeAsync(bonnen, facturatiebedrijf, Nothing, doelFactuur)
        End Function

        Public Function BonDoorboekenAsync(bon As String, lijnen As IEnumerable(Of Integer), facturatiebedrijf As Integer, Optional doelFactuur As String = "") As Task(Of DoorboekResultaat) Implements IFacturen.BonDoorboekenAsync
            ' Wraps the single document in a one-element array so it shares the multi-document
            ' path. Duplicate line numbers are removed and the list is materialised now, so {3, 3,
            ' 5} becomes [3, 5]. A Nothing lijnen stays Nothing, which makes the call equal to
            ' DoorboekenAsync for one document.
            Return DoorboekenMetKeuzeAsync(New String() {bon}, facturatiebedrijf, If(lijnen Is Nothing, Nothing, lijnen.Distinct().ToList()), doelFactuur)
        End Function

        ''' <summary>
        ''' Defaults to an empty string rather than Nothing, so string use of it needs no null
        ''' check.
        ''' </summary>
        Public Property GebruikerNaam As String = ""

        Public Sub New(db As TaltenixDatabase)
            _db = db
        End Sub

        Private Shared Function Parameters(tekst As String, filter As FactuurFilter) As DynamicParameters
            ' A Nothing search text is treated as empty, and surrounding spaces are dropped before
            ' the patterns are built.
            Dim zoekterm = If(tekst, "").Trim()
            ' Example: tekst " AB12 " gives @tekst "AB12", @begin "AB12%" for prefix columns (id,
            ' project) and @patroon "%AB12%" for contains columns. An empty term makes WaarSql's
            ' search clause true for every row. The filter enum is sent as its integer; WaarSql
            ' knows 0 to 5, where 0 applies no state filter. Filters 1 and 2 count an invoice as
            ' open only when price and paid differ by more than 0.005, so 100.00 against 99.996 is
            ' not open.
            Return New DynamicParameters(New With {.tekst = zoekterm, .begin = zoekterm & "%", .patroon = "%" & zoekterm & "%", .filter = CInt(filter)})
        End Function

        Private Shared Function Fout(f As Factuur, tekst As String) As DocumentResultaat
            ' Error results carry the invoice number so a caller can tell which document failed.
            Return New DocumentResultaat With {.Nummer = f.Nummer, .Fout = tekst}
        End Function

        ''' <summary>Een projectregel: het nummer van het project, een schuine streep en de naam.</summary>
        Private Shared Function Projectregel(projectId As String, naam As String) As Factuurregel
            ' Example: projectId "P12" and naam "Renovatie" give the description "P12 /
            ' Renovatie". Every other line field keeps its default.
            Return New Factuurregel With {.Omschrijving = $"{projectId} / {naam}"}
        End Function

        ''' <summary>Een regel van één "sog" tegen het gegeven bedrag.</summary>
        Private Shared Function Sogregel(tekst As String, bedrag As Double) As Factuurregel
            ' Quantity is fixed at 1, so the line amount equals bedrag.
            Return New Factuurregel With {.Omschrijving = tekst, .Aantal = 1.0R, .Eenheid = "sog", .Prijs = bedrag}
        End Function

        ''' <summary>Een ruwe regierij tot regierij: bij uren de werknemer, de datum, het tijdvak en de omschrijving;
        ''' bij verplaatsingen de werknemer en de datum.</summary>
        Private Shared Function NaarRegierij(x As RegieRuw) As Regierij
            ' Carriage returns and line feeds become spaces before trimming, so a multi-line
            ' description fits on one line.
            Dim omschrijving = x.Omschrijving.Replace(vbCr, " ").Replace(vbLf, " ").Trim()
            ' The cast assumes RegieSoort's hour and travel members carry the kind numbers the SQL
            ' writes. Any other kind, costs included, keeps its cleaned description unchanged.
            Select Case CType(x.Soort, RegieSoort)
                Case RegieSoort.Uren
                    ' The time span is shown only when both times exist and differ. Equal times,
                    ' such as 00:00 from a date-only value, leave it out. Example: 08:00 and 12:30
                    ' give " – 08:00-12:30".
                    Dim tijdvak = If(x.Van IsNot Nothing AndAlso x.Tot IsNot Nothing AndAlso x.Van.Value.TimeOfDay <> x.Tot.Value.TimeOfDay,
                        $" – {x.Van.Value:HH\:mm}-{x.Tot.Value:HH\:mm}", "")
                    ' Example result: "W – 14/02/…" style text, that is employee name, en dash,
                    ' the date as day/month/year, the optional span, then a space and the
                    ' description only when one is left.
                    omschrijving = $"{x.Werknemer} – {x.Datum:dd/MM/yyyy}{tijdvak}" & If(omschrijving <> "", " " & omschrijving, "")
                Case RegieSoort.Verplaatsingen
                    ' Travel rows drop any description and keep only employee and date.
                    omschrijving = $"{x.Werknemer} – {x.Datum:dd/MM/yyyy}"
            End Select
            ' The integer kind is converted to the enum here as well. All other fields are copied
            ' unchanged.
            Return New Regierij With {.Soort = CType(x.Soort, RegieSoort), .Volgnr = x.Volgnr, .WerknemerId = x.WerknemerId,
                .Datum = x.Datum, .Omschrijving = omschrijving, .Code = x.Code, .Eenheid = x.Eenheid, .Aantal = x.Aantal,
                .Prijs = x.Prijs, .Kostprijs = x.Kostprijs, .Validatie = x.Validatie, .ArtikelId = x.ArtikelId, .ArtikelType = x.ArtikelType,
                .Rekening = x.Rekening, .Fase = x.Fase, .Prijstype = x.Prijstype}
        End Function

        ''' <summary>De naam van een soort regie in de taal van de factuur.</summary>
        Private Shared Function RegieSoortTekst(soort As RegieSoort, taal As Integer) As String
            Select Case soort
                Case RegieSoort.Uren : Return Tekst(taal, "Uren", "Heures", "Hours", "Stunden")
                Case RegieSoort.Verplaatsingen : Return Tekst(taal, "Verplaatsingen", "Déplacements", "Travel", "Fahrten")
                ' This Else branch covers the material and cost kind as well as any unexpected
                ' value.
                Case Else : Return Tekst(taal, "Materiaal en kosten", "Matériel et frais", "Material and costs", "Material und Kosten")
            End Select
        End Function

        ''' <summary>De eerste <paramref name="n"/> tekens van een tekst; leeg bij Nothing.</summary>
        Private Shared Function Left2(s As String, n As Integer) As String
            ' Nothing is turned into an empty string, so the function never returns Nothing.
            s = If(s, "")
            ' Example: Left2("ABCDE", 3) gives "ABC", while Left2("AB", 3) returns "AB" unchanged.
            ' n must be zero or more.
            Return If(s.Length > n, s.Substring(0, n), s)
        End Function

        ''' <summary>De naam van de herzieningstabel van een formule; "" voor een onbekende formule.</summary>
        Private Shared Function Herzieningstabel(formule As Integer) As String
            ' Formulas 1 to 6 map to fixed table names. Any other number, zero included, gives ""
            ' so the caller can detect an unknown formula before building SQL.
            Select Case formule
                Case 1 : Return "state_240"
                Case 2 : Return "state_Pk"
                Case 3 : Return "state_p"
                Case 4 : Return "state_ab"
                Case 5 : Return "state_240isti"
                Case 6 : Return "state_250"
                Case Else : Return ""
            End Select
        End Function

        ''' <summary>De tekst in de taal van een document: 2 Frans, 3 Engels, 4 Duits; anders Nederlands.</summary>
        Private Shared Function Tekst(taal As Integer, nl As String, fr As String, en As String, de As String) As String
            ' Any language value that is not French, English or German, including unknown codes,
            ' falls back to the Dutch text.
            Select Case taal
                Case Documenttaal.Frans : Return fr
                Case Documenttaal.Engels : Return en
                Case Documenttaal.Duits : Return de
                Case Else : Return nl
            End Select
        End Function

        ''' <summary>Een bedrag op twee cijfers na de komma, halverwege van nul af afgerond.</summary>
        Private Shared Function Rond2(x As Double) As Double
            ' Example: 0.125, which is exact in binary, becomes 0.13, and -0.125 becomes -0.13.
            ' The default banker's rounding would give 0.12.
            Return Math.Round(x, 2, MidpointRounding.AwayFromZero)
        End Function

        ' ---- IWeergavebron ----
        '
        '   De beschikbare kolommen voor de lijstweergave.

        Private Function WeergaveCatalogus() As List(Of WeergaveSql)
            ' Every expression is written against the alias f for the invoice table, and Status
            ' against the alias st, so the query these are placed into must provide both aliases.
            ' Soort, Toestand and Peppol reuse the shared constants so the displayed text equals
            ' what FilterVelden filters on. The Open column shows 0 whenever the paid flag is set,
            ' even if total and paid amounts still differ.
            Return {New WeergaveSql("Nummer", "Nummer", WeergaveSoort.Tekst, "f.id", True, 110, "", False, False),
                    New WeergaveSql("Soort", "Soort", WeergaveSoort.Tekst, SoortSql, True, 100, "", False, False),
                    New WeergaveSql("Datum", "Datum", WeergaveSoort.Datum, "CAST(f.[date] AS date)", True, 100, "", False, False),
                    New WeergaveSql("Vervaldag", "Vervaldag", WeergaveSoort.Datum, "CAST(f.date_expiration AS date)", True, 100, "", False, False),
                    New WeergaveSql("Klant", "Klant", WeergaveSoort.Tekst, "ISNULL(f.name, N'')", True, 200, "", False, False),
                    New WeergaveSql("Klantnummer", "Klantnummer", WeergaveSoort.Tekst, "ISNULL(f.relation_ref, N'')", False, 120, "", False, False),
                    New WeergaveSql("Straat", "Straat", WeergaveSoort.Tekst, "ISNULL(f.street, N'')", False, 180, "", False, False),
                    New WeergaveSql("Postcode", "Postcode", WeergaveSoort.Tekst, "ISNULL(f.zipcode, N'')", False, 80, "", False, False),
                    New WeergaveSql("Provincie", "Provincie", WeergaveSoort.Tekst, SqlWeergave.ProvincieSql("f.zipcode"), False, 130, "Uit de postcode: de provincie in België (Brussel apart), anders het land (Nederland, Frankrijk, Duitsland, Groothertogdom Luxemburg) of Buitenland.", False, False),
                    New WeergaveSql("Gemeente", "Gemeente", WeergaveSoort.Tekst, "ISNULL(f.city, N'')", False, 120, "", False, False),
                    New WeergaveSql("RefKlant", "Referentie klant", WeergaveSoort.Tekst, "ISNULL(f.ref_cust, N'')", True, 150, "", False, False),
                    New WeergaveSql("Ref", "Referentie", WeergaveSoort.Tekst, "ISNULL(f.ref, N'')", False, 120, "", False, False),
                    New WeergaveSql("Project", "Project", WeergaveSoort.Tekst, "ISNULL(f.project_id, N'')", False, 100, "", False, False),
                    New WeergaveSql("Projectnaam", "Projectnaam", WeergaveSoort.Tekst, "ISNULL(f.project_name, N'')", False, 180, "", False, False),
                    New WeergaveSql("Dossier", "Dossier", WeergaveSoort.Tekst, "ISNULL(f.dossier_id, N'')", False, 100, "", False, False),
                    New WeergaveSql("Excl", "Excl. btw", WeergaveSoort.Bedrag, "ISNULL(f.total_price_vat_excl, 0)", True, 110, "", False, False),
                    New WeergaveSql("Btw", "Btw", WeergaveSoort.Bedrag, "ISNULL(f.total_price, 0) - ISNULL(f.total_price_vat_excl, 0)", False, 100, "", False, False),
                    New WeergaveSql("Incl", "Incl. btw", WeergaveSoort.Bedrag, "ISNULL(f.total_price, 0)", True, 110, "", False, False),
                    New WeergaveSql("Betaald", "Betaald", WeergaveSoort.Bedrag, "ISNULL(f.total_paid, 0)", False, 110, "", False, False),
                    New WeergaveSql("Open", "Nog te betalen", WeergaveSoort.Bedrag, "CASE WHEN ISNULL(f.fl_paid, 0) <> 0 THEN 0 ELSE ISNULL(f.total_price, 0) - ISNULL(f.total_paid, 0) END", True, 120, "", False, False),
                    New WeergaveSql("Toestand", "Toestand", WeergaveSoort.Tekst, ToestandSql, True, 100, "", False, False),
                    New WeergaveSql("Status", "Status", WeergaveSoort.Tekst, "ISNULL(st.descr_l1, N'')", False, 120, "", False, False),
                    New WeergaveSql("Aanmaningen", "Aanmaningen", WeergaveSoort.Hoeveelheid, "ISNULL(f.count_reminders_sent, 0)", False, 100, "Hoeveel aanmaningen er al verstuurd zijn", False, False),
                    New WeergaveSql("Verstuurd", "Verstuurd", WeergaveSoort.Ja, "CAST(ISNULL(f.fl_sent, 0) AS bit)", False, 90, "", False, False),
                    New WeergaveSql("VerstuurdOp", "Verstuurd op", WeergaveSoort.Datum, "CAST(f.date_sent AS date)", False, 100, "", False, False),
                    New WeergaveSql("Afgedrukt", "Afgedrukt", WeergaveSoort.Ja, "CAST(ISNULL(f.fl_printed, 0) AS bit)", False, 90, "", False, False),
                    New WeergaveSql("Geboekt", "Geboekt", WeergaveSoort.Ja, "CAST(ISNULL(f.fl_booked_in_cubic, 0) AS bit)", False, 90, "Doorgeboekt naar de boekhouding", False, False),
                    New WeergaveSql("Peppol", "Peppol", WeergaveSoort.Tekst, PeppolSql, False, 110, "", False, False),
                    New WeergaveSql("Ogm", "OGM", WeergaveSoort.Tekst, "ISNULL(f.OGM, N'')", False, 150, "", False, False),
                    New WeergaveSql("Btwnummer", "Btw-nummer", WeergaveSoort.Tekst, "ISNULL(f.vat, N'')", False, 130, "", False, False),
                    New WeergaveSql("Contact", "Contactpersoon", WeergaveSoort.Tekst, "ISNULL(f.contact_name, N'')", False, 150, "", False, False),
                    New WeergaveSql("Email", "E-mail", WeergaveSoort.Tekst, "ISNULL(f.contact_email, N'')", False, 180, "", False, False),
                    New WeergaveSql("Opgemaakt", "Opgemaakt door", WeergaveSoort.Tekst, "ISNULL(f.resource_1, N'')", False, 140, "", False, False),
                    New WeergaveSql("GemaaktOp", "Gemaakt op", WeergaveSoort.Tijdstip, "f.ts_crea", False, 140, "", False, False),
                    New WeergaveSql("GewijzigdOp", "Gewijzigd op", WeergaveSoort.Tijdstip, "f.ts_modif", False, 140, "", False, False),
                    New WeergaveSql("GewijzigdDoor", "Gewijzigd door", WeergaveSoort.Tekst, "ISNULL(f.user_modif, N'')", False, 120, "", False, False)}.ToList()
        End Function

        Public Function WeergaveKolommen() As List(Of WeergaveKolom) Implements IWeergavebron.WeergaveKolommen
            ' Exposes only the column descriptions. A new catalogue and list are built on each
            ' call, so callers may change the result freely.
            Return WeergaveCatalogus().Select(Function(c) c.Kolom).ToList()
        End Function

        ''' <summary>De uren als "van - tot"; leeg zonder tijden.</summary>
        Private Shared Function Uren(van As DateTime?, tot As DateTime?) As String
            ' The span is empty when either time is missing or when both are exactly midnight. A
            ' single midnight still prints, so 00:00 and 08:30 give "00:00 - 08:30". Unlike
            ' NaarRegierij, equal non-midnight times print as well, so 08:00 and 08:00 give "08:00
            ' - 08:00".
            If van Is Nothing OrElse tot Is Nothing OrElse (van.Value.TimeOfDay = TimeSpan.Zero AndAlso tot.Value.TimeOfDay = TimeSpan.Zero) Then Return ""
            ' This uses " - " with spaces, whereas the regie description joins its times with a
            ' bare hyphen.
            Return $"{van.Value:HH\:mm} - {tot.Value:HH\:mm}"
        End Function

        ''' <summary>
        ''' Flat holder of header facts used for VAT handling: two integer codes, the client text,
        ''' and yes/no flags for an invoice address, a freshly made document, booking and Peppol.
        ''' </summary>
        Private Class BtwKopRij
            Public Property KopType As Integer
            Public Property KopCode As Integer
            ''' <summary>
            ''' Klant defaults to an empty string so it is never Nothing before assignment.
            ''' </summary>
            Public Property Klant As String = ""
            Public Property MetFactuuradres As Boolean
            Public Property NetGemaakt As Boolean
            Public Property Geboekt As Boolean
            Public Property Peppol As Boolean
        End Class

        ''' <summary>
        ''' Extends Factuur with a country code and a memo id, so a single row object can carry the
        ''' invoice fields plus these two extra header values.
        ''' </summary>
        Private Class KopRij
            Inherits Factuur

            ''' <summary>
            ''' Defaults to an empty string rather than Nothing, so string operations on it need no
            ''' null check.
            ''' </summary>
            Public Property Landcode As String = ""
            Public Property MemoId As Integer
        End Class

    End Class

End Namespace
