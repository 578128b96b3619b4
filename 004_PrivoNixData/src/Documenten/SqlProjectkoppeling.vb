' Links a stored document (werkbon, invoice or credit note, delivery note, sales estimate, order)
' to a project and copies chosen project data onto it. Gegevens maps the document kind to its
' table, key filter and line tables. LeesAsync reads the document row and, when a project id is
' given, the project row with its follow-up standard values; both are read through the S, N and B
' helpers. VoorbeeldAsync turns the differences between the two rows into a list of proposed
' changes, each under a key. KoppelAsync takes the keys the user picked and, inside one
' transaction, writes those fields to the document row (and VAT also to its line rows) before
' committing.
Imports System.Globalization
Imports System.Threading
Imports PrivoNix.Documenten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Documenten

    ''' <summary>
    ''' Koppelen van een document (een offerte, werkbon, leveringsbon of factuur) aan een project (zie <see cref="TaltenixDatabase"/>):
    ''' de gegevens van het project worden op het document, en op alle lijnen, over-genomen.
    ''' </summary>
    Public Class SqlProjectkoppeling
        Implements IProjectkoppeling

        ''' <summary>
        ''' Supplies the connection (OpenAsync), the schema prefix for the code and VAT tables, and
        ''' the user name stamped into user_modif.
        ''' </summary>
        Private ReadOnly _db As TaltenixDatabase

        Public Property GebruikerNaam As String = ""

        Public Sub New(db As TaltenixDatabase)
            _db = db
        End Sub

        '' De gegevens per soort document: de tabel, de waarde van <tt>type</tt>, de lijnen, … Vind ik een soort niet terug, dan Nothing (dan kan er geen project gekoppeld worden).
        Private Shared Function Gegevens(soort As String) As Soortgegevens
            ' A null kind becomes "" and falls to Case Else; lowering makes the match
            ' case-insensitive, so "Werkbon" and "WERKBON" both resolve.
            Select Case (If(soort, "").ToLowerInvariant())
                Case "werkbon"
                    ' A werkbon has two line tables, material and labor, whose VAT columns are
                    ' named differently (vat_code/vat_type against vatcode/vattype), so the column
                    ' names travel with each line table. IsWerkbon switches on the distance,
                    ' transport and invoicing fields.
                    Return New Soortgegevens With {.Tabel = "workdoc", .Waar = "id = @nummer", .IsWerkbon = True,
                        .Lijnen = {("workdoc_material", "workdoc_id = @nummer", "vat_code", "vat_type"),
                                   ("workdoc_labor", "workdoc_id = @nummer", "vatcode", "vattype")}}
                Case "factuur", "creditnota"
                    ' Invoices and credit notes share one table and are told apart by @type, which
                    ' filters both the header and the lines. For example, "CreditNota" lowers to
                    ' "creditnota" and gives Type 2; "factuur" gives 1.
                    Return New Soortgegevens With {.Tabel = "invoice", .Waar = "id = @nummer AND type = @type",
                        .Type = If(soort.ToLowerInvariant() = "creditnota", 2, 1), .IsFactuur = True,
                        .Lijnen = {("invoice_line", "invoice_id = @nummer AND type = @type", "vat_code", "vat_type")}}
                ' The remaining kinds have a single line table and no @type in their filters; Type
                ' stays 0 and is passed along but never used.
                Case "leveringsbon"
                    Return New Soortgegevens With {.Tabel = "delivery", .Waar = "id = @nummer",
                        .Lijnen = {("delivery_line", "invoice_id = @nummer", "vat_code", "vat_type")}}
                Case "verkoopofferte"
                    Return New Soortgegevens With {.Tabel = "sales_estimate", .Waar = "id = @nummer",
                        .Lijnen = {("sales_estimate_line", "invoice_id = @nummer", "vat_code", "vat_type")}}
                ' Order confirmations and work preparations share the same table, so both kinds go
                ' through the same filters.
                Case "orderbevestiging", "werkvoorbereiding"
                    Return New Soortgegevens With {.Tabel = "order_customer", .Waar = "id = @nummer",
                        .Lijnen = {("order_line_customer", "invoice_id = @nummer", "vat_code", "vat_type")}}
                Case Else
                    Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' Conversions of string values use this fixed culture, so results don't depend on the
        ''' thread's culture.
        ''' </summary>
        Private Shared ReadOnly Be As CultureInfo = CultureInfo.GetCultureInfo("nl-BE")

        '' Haal een waarde uit de ‘rij’; ontbreekt de kolom of de waarde, dan "" of 0.
        Private Shared Function S(d As IDictionary(Of String, Object), k As String) As String
            Dim v As Object = Nothing
            ' A missing key, Nothing or DBNull all give "", and the value is trimmed, so padded
            ' column values compare equal to unpadded ones in VoorbeeldAsync.
            If Not d.TryGetValue(k, v) OrElse v Is Nothing OrElse TypeOf v Is DBNull Then Return ""
            Return Convert.ToString(v, Be).Trim()
        End Function

        Private Shared Function N(d As IDictionary(Of String, Object), k As String) As Double
            Dim v As Object = Nothing
            ' Every numeric column, ids and codes included, comes back as Double; callers compare
            ' those doubles and convert back with CInt or CShort when writing.
            If Not d.TryGetValue(k, v) OrElse v Is Nothing OrElse TypeOf v Is DBNull Then Return 0
            Return Convert.ToDouble(v, Be)
        End Function

        Private Shared Function B(d As IDictionary(Of String, Object), k As String) As Boolean
            Dim v As Object = Nothing
            ' AndAlso short-circuits, so Convert.ToBoolean is only reached for a present, non-null
            ' value; anything missing reads as False.
            Return d.TryGetValue(k, v) AndAlso v IsNot Nothing AndAlso Not TypeOf v Is DBNull AndAlso Convert.ToBoolean(v, Be)
        End Function

        '' Een adres leesbaar maken: de regels (telkens gekapt) in een rij, door een komma en een spatie gescheiden.
        Private Shared Function Adres(t As String) As String
            ' Removes CR, splits on LF, trims each line and drops empty ones. For example,
            ' "Kerkstraat 1" CRLF, a blank line and " 9000 Gent " give "Kerkstraat 1, 9000 Gent".
            ' Because addresses are compared in this form, line-ending or spacing differences are
            ' not proposed as a change.
            Return String.Join(", ", (If(t, "").Replace(vbCr, "").Split(vbLf).Select(Function(x) x.Trim()).Where(Function(x) x <> "")))
        End Function

        '' De prijszetting van een (project)rij ‘leesbaar’.
        Private Shared Function Prijs(d As IDictionary(Of String, Object), prijstypes As Dictionary(Of Integer, String)) As String
            ' The flags are tested in a fixed order: cost plus surcharge, then per group, then
            ' sale price. If several are set, the first one wins. For example, f_mat 10 and the
            ' others 0 give "materiaal 10 %, arbeid 0 %, materieel 0 %, onderaanneming 0 %".
            If B(d, "addition_cp") Then
                Return String.Format("kostprijs + toeslag " & "(materiaal {0:0.##} %, arbeid {1:0.##} %, materieel {2:0.##} %, " & "onderaanneming {3:0.##} %)",
                                     N(d, "f_mat"), N(d, "f_lab"), N(d, "f_eq"), N(d, "f_sub"))
            ElseIf B(d, "addition_group") Then
                Return "per groep (kortingsgroepen)"
            ElseIf B(d, "addition_sp") Then
                ' An unknown price type falls back to its number. The reduction group is appended
                ' only when it is nonzero.
                Dim pt As Integer = CInt(N(d, "price_type"))
                Return String.Format("verkoopprijs {0}", If(prijstypes.ContainsKey(pt), prijstypes(pt), pt.ToString())) &
                       If(N(d, "reduction_group") <> 0, String.Format(", kortingsgroep {0:0}", N(d, "reduction_group")), "")
            Else
                ' Document and project produce the same text when neither has a flag set, so
                ' VoorbeeldAsync proposes no change in that case.
                Return "zoals de klant (standaard)"
            End If
        End Function

        '' Een btw-combinatie ‘leesbaar’.
        Private Shared Function Btw(type As Integer, code As Integer, types As Dictionary(Of Integer, String), codes As Dictionary(Of Integer, Double)) As String
            ' An unknown type or code is shown as "type 3" or "code 7". A known percentage is
            ' formatted with nl-BE, so 6.5 prints as "6,5 %".
            Return String.Format("{0}, {1}",
                                 If(types.ContainsKey(type), types(type), String.Format("type {0}", type)),
                                 If(codes.ContainsKey(code), codes(code).ToString("0.##", Be) & " %", String.Format("code {0}", code)))
        End Function

        '' Nederlands voor ja/nee.
        Private Shared Function JaNee(b As Boolean) As String
            Return If(b, "ja", "nee")
        End Function

        '' De gegevens voor één soort document.
        Private Class Soortgegevens
            Public Tabel As String = ""
            Public Waar As String = ""
            ''' <summary>
            ''' Stays 0 except for invoices (1) and credit notes (2).
            ''' </summary>
            Public Type As Integer
            '' Per lijnen-tabel: de tabel, de WHERE-clausule (@nummer/@type), de kolommen van de btw-code en -type.
            Public Lijnen(-1) As (Tabel As String, Waar As String, VatCode As String, VatType As String)
            Public IsWerkbon As Boolean
            Public IsFactuur As Boolean
        End Class

        '' Het document lezen, samen met het project dat eraan gekoppeld wordt (Nothing als er geen is of als het ontbreekt).
        Private Async Function LeesAsync(conn As SqlConnection, tx As SqlTransaction, g As Soortgegevens, nummer As String, projectId As String) _
                As Task(Of (IDictionary(Of String, Object), IDictionary(Of String, Object)))
            '' Het document.
            Dim doc As Object = Await conn.QueryFirstOrDefaultAsync(String.Format(
"
SELECT ISNULL(d.relation_id, 0) AS relation_id, ISNULL(d.name, N'') AS name, ISNULL(d.ref, N'') AS ref, ISNULL(d.ref_cust, N'') AS ref_cust,
       ISNULL(d.vat_type, 0) AS vat_type, ISNULL(d.vat_code, 0) AS vat_code, ISNULL(d.payment_term, N'') AS payment_term, LTRIM(RTRIM(ISNULL(d.dossier_id, N''))) AS dossier_id,
       LTRIM(RTRIM(ISNULL(d.project_id, N''))) AS project_id, ISNULL(d.project_name, N'') AS project_name, ISNULL(d.project_address, 0) AS project_address, ISNULL(d.project_address_seq_nr, 0) AS project_address_seq_nr,
       ISNULL(CAST(t.txt AS nvarchar(max)), N'') AS adres, d.[date] AS datum,
       CAST(ISNULL(d.addition_cp, 0) AS bit) AS addition_cp, CAST(ISNULL(d.addition_sp, 0) AS bit) AS addition_sp, CAST(ISNULL(d.addition_group, 0) AS bit) AS addition_group,
       ISNULL(d.addition_factor_material, 0) AS f_mat, ISNULL(d.addition_factor_labor, 0) AS f_lab, ISNULL(d.addition_factor_equipment, 0) AS f_eq, ISNULL(d.addition_factor_subcontract, 0) AS f_sub,
       ISNULL(d.price_type, 0) AS price_type, ISNULL(d.reduction_group, 0) AS reduction_group{0}
FROM TALTENIX.{1} AS d WITH (UPDLOCK) LEFT JOIN TALTENIX.txt AS t ON t.txt_id = d.project_address AND ISNULL(d.project_address, 0) > 0
WHERE d.{2}", If(g.IsWerkbon, ", ISNULL(d.distance, 0) AS distance, ISNULL(d.fix_transport, 0) AS fix_transport, ISNULL(d.validationtype, 0) AS validationtype, " &
"CAST(ISNULL(d.invoice_materials, 0) AS bit) AS invoice_materials, CAST(ISNULL(d.invoice_hours, 0) AS bit) AS invoice_hours, " &
                "CAST(ISNULL(d.kminvoice, 0) AS bit) AS kminvoice", ""),
                g.Tabel, g.Waar.Replace("id =", "id =").Replace("type =", "d.type =")), New With {.nummer = nummer, .type = g.Type}, tx)
            ' No document row means there is nothing to compare, so the project query is skipped.
            If doc Is Nothing Then Return (Nothing, Nothing)
            '' Het project (als er een is), met de standaardwaarden van de opvolging.
            Dim proj As Object = Nothing
            ' An empty project id means unlinking; then no project row is read and Item2 stays
            ' Nothing.
            If projectId <> "" Then
                ' OUTER APPLY with TOP (1) takes at most one row of follow-up standard values.
                ' heeft_prijs is 1 only when such a row exists, and all pricing and invoicing
                ' values come from that row. The payment term text comes from the prefixed code
                ' table; its numeric code is kept as payment_term_code for the due-date
                ' calculation.
                proj = Await conn.QueryFirstOrDefaultAsync(String.Format(
"
SELECT p.id, ISNULL(p.descr, N'') AS descr, CAST(ISNULL(p.fl_locked, 0) AS bit) AS fl_locked, ISNULL(p.relation_id, 0) AS relation_id, ISNULL(r.name, N'') AS klant,
       ISNULL(p.ref, N'') AS ref, ISNULL(p.ref_cust, N'') AS ref_cust, ISNULL(p.vat_type, 0) AS vat_type, ISNULL(p.vat_code, 0) AS vat_code,
       ISNULL(pt.descr_l1, N'') AS payment_term, ISNULL(p.payment_term, 0) AS payment_term_code, LTRIM(RTRIM(ISNULL(p.dossier, N''))) AS dossier,
       ISNULL(CAST(t.txt AS nvarchar(max)), N'') AS adres, ISNULL(p.project_address_seq_nr, 0) AS project_address_seq_nr,
       ISNULL(p.distance, 0) AS distance, ISNULL(p.fix_transport, 0) AS fix_transport,
       CAST(CASE WHEN s.project_id IS NULL THEN 0 ELSE 1 END AS bit) AS heeft_prijs,
       CAST(ISNULL(s.addition_cp, 0) AS bit) AS addition_cp, CAST(ISNULL(s.addition_sp, 0) AS bit) AS addition_sp, CAST(ISNULL(s.addition_group, 0) AS bit) AS addition_group,
       ISNULL(s.addition_factor_material, 0) AS f_mat, ISNULL(s.addition_factor_labor, 0) AS f_lab, ISNULL(s.addition_factor_equipment, 0) AS f_eq, ISNULL(s.addition_factor_subcontract, 0) AS f_sub,
       ISNULL(s.pricetype, 0) AS price_type, ISNULL(s.reduction_group, 0) AS reduction_group, ISNULL(s.validationtype, 0) AS validationtype,
       CAST(ISNULL(s.invoice_materials, 0) AS bit) AS invoice_materials, CAST(ISNULL(s.invoice_hours, 0) AS bit) AS invoice_hours, CAST(ISNULL(s.kminvoice, 0) AS bit) AS kminvoice
FROM TALTENIX.project AS p
LEFT JOIN TALTENIX.relation AS r ON r.id = p.relation_id
LEFT JOIN TALTENIX.txt AS t ON t.txt_id = p.project_address AND ISNULL(p.project_address, 0) > 0
LEFT JOIN {0}code AS pt ON pt.code = 23 AND pt.value = p.payment_term
OUTER APPLY (SELECT TOP (1) * FROM TALTENIX.followup_cost_standardvalues AS x WHERE x.project_id = p.id) AS s
WHERE p.id = @projectId",
                    _db.SchemaPrefix), New With {.projectId = projectId}, tx)
            End If
            ' Each row is cast to a dictionary for the helpers; a missing row casts to Nothing.
            Return (CType(doc, IDictionary(Of String, Object)), CType(proj, IDictionary(Of String, Object)))
        End Function

        '' Een voorbeeld van het project-blok — de wijzigingen t.o.v. wat op het document staat (en waarop de facturatie-afvink gezet zou worden, voor een werkbon).
        Public Async Function VoorbeeldAsync(soort As String, nummer As String, projectId As String) As Task(Of ProjectKoppeling) Implements IProjectkoppeling.VoorbeeldAsync
            ' An unknown kind returns its message before any connection is opened.
            Dim g As Soortgegevens = Gegevens(soort)
            projectId = (If(projectId, "")).Trim()
            If g Is Nothing Then Return New ProjectKoppeling With {.Fout = "Bij deze soort document kan geen project gekoppeld worden."}

            Using conn As SqlConnection = Await _db.OpenAsync(CancellationToken.None)
                ' No transaction is passed, because the preview only reads.
                Dim gelezen = Await LeesAsync(conn, Nothing, g, nummer, projectId)
                If gelezen.Item1 Is Nothing Then Return New ProjectKoppeling With {.Fout = "Het document bestaat niet meer: bewaar het eerst."}

                ' The current project id and name are filled even when unlinking or when the
                ' project is missing, so the present link can still be shown.
                Dim res As New ProjectKoppeling With {.ProjectId = projectId, .HuidigProject = S(gelezen.Item1, "project_id"), .HuidigProjectNaam = S(gelezen.Item1, "project_name")}
                ' When unlinking, there is no field to copy, so Wijzigingen stays empty.
                If projectId = "" Then Return res
                If gelezen.Item2 Is Nothing Then
                    res.Fout = String.Format("Project {0} bestaat niet.", projectId)
                    Return res
                End If

                Dim doc As IDictionary(Of String, Object) = gelezen.Item1
                Dim proj As IDictionary(Of String, Object) = gelezen.Item2
                res.Project = S(proj, "descr")
                res.Klant = S(proj, "klant")
                ' The lock flag is only reported here; nothing in this class refuses to link a
                ' locked project.
                res.Vergrendeld = B(proj, "fl_locked")

                '' De types en tarieven (de ‘leesbare’ namen).
                Dim types As Dictionary(Of Integer, String) = (Await conn.QueryAsync(Of (Integer, String))(
                        String.Format("SELECT id, ISNULL(descr_l1, N'') FROM {0}vat_type", _db.SchemaPrefix))).ToDictionary(Function(x) x.Item1, Function(x) x.Item2)
                Dim codes As Dictionary(Of Integer, Double) = (Await conn.QueryAsync(Of (Integer, Double))(
                        String.Format("SELECT id, ISNULL(percentage, 0) FROM {0}vat_code", _db.SchemaPrefix))).ToDictionary(Function(x) x.Item1, Function(x) x.Item2)
                ' This dictionary is left empty, so Prijs shows price types by number.
                Dim prijstypes As New Dictionary(Of Integer, String)  '' De namen per prijstype worden hier niet opgezocht.

                '' Wat de koppeling zou overnemen, per veld (ingevuld op het project en anders dan op het document).
                Dim overnames As List(Of ProjectOvername) = res.Wijzigingen
                Dim voegToe = Sub(sleutel As String, titel As String, nu As String, wordt As String, aan As Boolean, uitleg As String) _
                    overnames.Add(New ProjectOvername With {.Sleutel = sleutel, .Titel = titel, .Nu = If(nu = "", "(leeg)", nu), .Wordt = wordt, .Aan = aan, .Uitleg = uitleg})

                ' A customer change is proposed only when the project has a customer that differs
                ' from the document's, and it starts unchecked (False).
                If N(proj, "relation_id") > 0 AndAlso N(proj, "relation_id") <> N(doc, "relation_id") Then
                    voegToe("klant", "Klant", S(doc, "name"), S(proj, "klant"), False, "De klant van het project, met zijn naam, adres, btw-nummer, taal en klantnummer. Contactpersoon en lijnen blijven.")
                End If
                ' When the customer also differs, the address belongs to another customer.
                ' KoppelAsync enforces that through its relId check, which the explanation text
                ' here mirrors.
                If Adres(S(proj, "adres")) <> "" AndAlso Adres(S(proj, "adres")) <> Adres(S(doc, "adres")) Then
                    Dim andereKlant As Boolean = N(proj, "relation_id") > 0 AndAlso N(proj, "relation_id") <> N(doc, "relation_id")
                    voegToe("werfadres", "Werfadres", Adres(S(doc, "adres")), Adres(S(proj, "adres")), True,
                            "Het adres van de werf (leveringsadres) van het project." & If(andereKlant, " Het hoort bij de klant van het project: kan enkel samen met Klant.", ""))
                End If
                If S(proj, "ref") <> "" AndAlso S(proj, "ref") <> S(doc, "ref") Then
                    voegToe("ref", "Referentie", S(doc, "ref"), S(proj, "ref"), True, "")
                End If
                If S(proj, "ref_cust") <> "" AndAlso S(proj, "ref_cust") <> S(doc, "ref_cust") Then
                    voegToe("refklant", "Referentie klant", S(doc, "ref_cust"), S(proj, "ref_cust"), True, "")
                End If
                ' Both VAT type and code must be set on the project; a difference in either one is
                ' enough. For example, document 1/3 against project 1/4 gives a proposal.
                If N(proj, "vat_type") <> 0 AndAlso N(proj, "vat_code") <> 0 Then
                    If N(proj, "vat_type") <> N(doc, "vat_type") OrElse N(proj, "vat_code") <> N(doc, "vat_code") Then
                        voegToe("btw", "Btw", Btw(CInt(N(doc, "vat_type")), CInt(N(doc, "vat_code")), types, codes),
                                Btw(CInt(N(proj, "vat_type")), CInt(N(proj, "vat_code")), types, codes), True,
                                "Btw-regime en tarief van het project, op het document én op alle lijnen (zoals TALTENIX vraagt: ‘btw voor alle lijnen aanpassen?’).")
                    End If
                End If
                ' A werkbon gets no payment term proposal. For an invoice with a date, the due
                ' date is computed with the same call KoppelAsync uses, so the preview shows what
                ' will be stored.
                If Not g.IsWerkbon AndAlso S(proj, "payment_term") <> "" AndAlso S(proj, "payment_term") <> S(doc, "payment_term") Then
                    Dim termijnTekst As String = S(proj, "payment_term")
                    If g.IsFactuur AndAlso TypeOf doc("datum") Is DateTime Then
                        termijnTekst &= String.Format(" (vervaldag {0:dd/MM/yyyy})", FactuurRegels.Vervaldag(CDate(doc("datum")), CInt(N(proj, "payment_term_code"))))
                    End If
                    voegToe("termijn", If(g.IsFactuur, "Betalingstermijn en vervaldag", "Betalingstermijn"), S(doc, "payment_term"), termijnTekst, True, "")
                End If
                ' The project column dossier is compared against the document column dossier_id.
                If S(proj, "dossier") <> "" AndAlso S(proj, "dossier") <> S(doc, "dossier_id") Then
                    voegToe("dossier", "Dossier", S(doc, "dossier_id"), S(proj, "dossier"), True, "")
                End If
                ' Only projects with a standard-values row are considered, and the readable texts
                ' are compared, so settings that print the same produce no proposal.
                If B(proj, "heeft_prijs") Then
                    Dim nuPrijs As String = Prijs(doc, prijstypes)
                    Dim projectPrijs As String = Prijs(proj, prijstypes)
                    If nuPrijs <> projectPrijs Then
                        voegToe("prijs", "Prijszetting", nuPrijs, projectPrijs, True, "De prijsafspraken van het project, voor nieuwe lijnen. Bestaande lijnen houden hun prijs.")
                    End If
                End If
                If g.IsWerkbon Then
                    ' The proposal is made only when the project has a distance or a fixed rate,
                    ' and either one differs from the document.
                    If N(proj, "distance") <> 0 OrElse N(proj, "fix_transport") <> 0 Then
                        If N(proj, "distance") <> N(doc, "distance") OrElse N(proj, "fix_transport") <> N(doc, "fix_transport") Then
                            voegToe("afstand", "Afstand en vast tarief verplaatsing",
                                    String.Format("{0:0.#} km, € {1:0.00}", N(doc, "distance"), N(doc, "fix_transport")),
                                    String.Format("{0:0.#} km, € {1:0.00}", N(proj, "distance"), N(proj, "fix_transport")), True, "")
                        End If
                    End If
                    If B(proj, "heeft_prijs") Then
                        ' Aan is True unless something the document invoices now would be turned
                        ' off. For example, a document with materiaal ja and a project with
                        ' materiaal nee gives False; nee against ja stays True.
                        If B(proj, "invoice_materials") <> B(doc, "invoice_materials") OrElse B(proj, "invoice_hours") <> B(doc, "invoice_hours") OrElse
                           B(proj, "kminvoice") <> B(doc, "kminvoice") OrElse N(proj, "validationtype") <> N(doc, "validationtype") Then
                            '' Zet het project iets uit dat nu gefactureerd wordt, dan standaard niet aangevinkt.
                            voegToe("facturatie", "Te factureren",
                                    String.Format("materiaal {0}, uren {1}, km {2}", JaNee(B(doc, "invoice_materials")), JaNee(B(doc, "invoice_hours")), JaNee(B(doc, "kminvoice"))),
                                    String.Format("materiaal {0}, uren {1}, km {2}", JaNee(B(proj, "invoice_materials")), JaNee(B(proj, "invoice_hours")), JaNee(B(proj, "kminvoice"))),
                                    (Not B(doc, "invoice_materials") OrElse B(proj, "invoice_materials")) AndAlso
                                    (Not B(doc, "invoice_hours") OrElse B(proj, "invoice_hours")) AndAlso
                                    (Not B(doc, "kminvoice") OrElse B(proj, "kminvoice")),
                                    "Zoals ingesteld op het project (regie, offerte, …). Zet het project iets uit dat nu gefactureerd wordt, dan staat dit standaard niet aangevinkt.")
                        End If
                    End If
                End If
                Return res
            End Using
        End Function

        '' Een project koppelen: de gekozen gegevens van het project overnemen op het document (de btw ook op alle lijnen) — de prijzen van de bestaande lijnen niet.
        Public Async Function KoppelAsync(soort As String, nummer As String, projectId As String, overnemen As IEnumerable(Of String)) As Task(Of String) Implements IProjectkoppeling.KoppelAsync
            ' An unknown kind is refused before anything is opened or written.
            Dim g As Soortgegevens = Gegevens(soort)
            If g Is Nothing Then Return "Bij deze soort document kan geen project gekoppeld worden."
            projectId = (If(projectId, "")).Trim()
            ' Keys are matched case-insensitively. Nothing becomes an empty set, so only the
            ' project id, name and modification stamp change.
            Dim kiest As New HashSet(Of String)(If(overnemen, Enumerable.Empty(Of String)()), StringComparer.OrdinalIgnoreCase)
            ' The user name is cut to 15 characters for user_modif.
            Dim wie As String = Left(If(_db.Gebruiker, ""), 15)

            ' All statements share one transaction. Every early Return disposes it without Commit,
            ' which rolls back.
            Using conn As SqlConnection = Await _db.OpenAsync(CancellationToken.None), tx As SqlTransaction = conn.BeginTransaction()
                Dim gelezen = Await LeesAsync(conn, tx, g, nummer, projectId)
                If gelezen.Item1 Is Nothing Then Return "Het document bestaat niet meer."
                If projectId <> "" AndAlso gelezen.Item2 Is Nothing Then Return String.Format("Project {0} bestaat niet.", projectId)

                ' nummer, type and wie are shared by all statements; each chosen field adds its
                ' SET fragment to zet and its parameter to p for the single final UPDATE.
                Dim p As New DynamicParameters(New With {.nummer = nummer, .type = g.Type, .wie = wie})
                Dim zet As New List(Of String) From {"ts_modif = GETDATE()", "user_modif = @wie"}
                ' Unlinking clears only the project id and name; data copied earlier stays on the
                ' document.
                If projectId = "" Then
                    zet.Add("project_id = N''")
                    zet.Add("project_name = N''")
                Else
                    Dim pr As IDictionary(Of String, Object) = gelezen.Item2

                    '' De projectnaam op het document: de omschrijving van het project.
                    zet.Add("project_id = @pid") : p.Add("pid", projectId)
                    ' The project description is truncated in SQL to 100 characters for
                    ' project_name.
                    zet.Add("project_name = LEFT(@pnaam, 100)") : p.Add("pnaam", S(pr, "descr"))

                    '' De klant(gegevens): de actuele klant-rij van het project.
                    If kiest.Contains("klant") AndAlso N(pr, "relation_id") > 0 Then
                        ' The customer columns are copied straight from the relation row by a
                        ' separate UPDATE with a join, truncated to their column widths; the final
                        ' UPDATE does not touch them.
                        Await conn.ExecuteAsync(String.Format(
"
UPDATE d SET relation_id = r.id, name = LEFT(ISNULL(r.name, N''), 100), street = LEFT(ISNULL(r.street, N''), 255), zipcode = LEFT(ISNULL(r.zipcode, N''), 15),
             city = LEFT(ISNULL(r.city, N''), 35), country = r.country, vat = LEFT(ISNULL(r.vat, N''), 20), tel = LEFT(ISNULL(r.tel1, N''), 20), fax = LEFT(ISNULL(r.fax, N''), 20),
             title = LEFT(ISNULL(r.title, N''), 20), language = r.language, relation_ref = LEFT(ISNULL(r.ref, N''), 50)
FROM TALTENIX.{0} AS d JOIN TALTENIX.relation AS r ON r.id = @rel
WHERE d.{1}", g.Tabel, g.Waar.Replace("type =", "d.type =")), New With {.nummer = nummer, .type = g.Type, .rel = CInt(N(pr, "relation_id"))}, tx)
                    End If

                    '' Het werfadres: enkel als het bij de klant van het document (na de koppeling) hoort.
                    Dim relId As Double = If(kiest.Contains("klant") AndAlso N(pr, "relation_id") > 0, N(pr, "relation_id"), N(gelezen.Item1, "relation_id"))
                    ' The address is taken only if the project has no customer or relId matches
                    ' it. For example, with document customer 5, project customer 8 and werfadres
                    ' chosen without klant, relId is 5, which differs from 8, so the address is
                    ' skipped.
                    If kiest.Contains("werfadres") AndAlso S(pr, "adres") <> "" AndAlso (N(pr, "relation_id") = 0 OrElse relId = N(pr, "relation_id")) Then
                        ' The document's existing address text id and the new text are handed to
                        ' Teksten.BewaarAsync, and the id it returns is stored as project_address.
                        Dim addressTextId As Integer = Await Teksten.BewaarAsync(conn, tx, CInt(N(gelezen.Item1, "project_address")), S(pr, "adres"), wie)
                        zet.Add("project_address = @adrestxt") : p.Add("adrestxt", addressTextId)
                        zet.Add("project_address_seq_nr = @adresseq") : p.Add("adresseq", CInt(N(pr, "project_address_seq_nr")))
                    End If

                    '' De referenties.
                    If kiest.Contains("ref") Then zet.Add("ref = LEFT(@pref, 255)") : p.Add("pref", S(pr, "ref"))
                    If kiest.Contains("refklant") Then zet.Add("ref_cust = LEFT(@prefk, 255)") : p.Add("prefk", S(pr, "ref_cust"))

                    '' De btw: op het document én op alle lijnen (zoals TALTENIX vraagt: ‘btw voor alle lijnen aanpassen?’).
                    If kiest.Contains("btw") AndAlso N(pr, "vat_type") <> 0 AndAlso N(pr, "vat_code") <> 0 Then
                        ' The header gets the new VAT; then each line table is updated with its
                        ' own column names, and @type filters only where the line filter uses it.
                        zet.Add("vat_type = @vt") : zet.Add("vat_code = @vc")
                        p.Add("vt", CShort(N(pr, "vat_type"))) : p.Add("vc", CShort(N(pr, "vat_code")))
                        For Each l In g.Lijnen
                            Await conn.ExecuteAsync(String.Format("UPDATE TALTENIX.{0} SET {1} = @vc, {2} = @vt WHERE {3}", l.Tabel, l.VatCode, l.VatType, l.Waar),
                                                    New With {.nummer = nummer, .type = g.Type, .vc = CShort(N(pr, "vat_code")), .vt = CShort(N(pr, "vat_type"))}, tx)
                        Next
                    End If

                    '' De betalingstermijn en — voor een factuur — de vervaldag (de datum staat al op de document-rij).
                    If kiest.Contains("termijn") AndAlso S(pr, "payment_term") <> "" AndAlso Not g.IsWerkbon Then
                        ' The payment term is stored as its description text, cut to 30
                        ' characters. For an invoice with a date, the due date is recomputed from
                        ' that date and the term code; without a date, date_expiration is left
                        ' unchanged.
                        zet.Add("payment_term = LEFT(@pt, 30)") : p.Add("pt", S(pr, "payment_term"))
                        If g.IsFactuur AndAlso TypeOf gelezen.Item1("datum") Is DateTime Then
                            zet.Add("date_expiration = @verval") : p.Add("verval", FactuurRegels.Vervaldag(CDate(gelezen.Item1("datum")), CInt(N(pr, "payment_term_code"))))
                        End If
                    End If
                    '' Het dossier
                    If kiest.Contains("dossier") AndAlso S(pr, "dossier") <> "" Then zet.Add("dossier_id = LEFT(@dos, 50)") : p.Add("dos", S(pr, "dossier"))
                    ' All nine pricing columns are written together, so no flag left over from the
                    ' document survives; existing lines keep their prices.
                    If kiest.Contains("prijs") AndAlso B(pr, "heeft_prijs") Then
                        zet.AddRange(New String() {"addition_cp = @acp", "addition_sp = @asp", "addition_group = @agr", "addition_factor_material = @fm",
                                                   "addition_factor_labor = @fl", "addition_factor_equipment = @fe", "addition_factor_subcontract = @fs",
                                                   "price_type = @prt", "reduction_group = @rg"})
                        p.Add("acp", B(pr, "addition_cp")) : p.Add("asp", B(pr, "addition_sp")) : p.Add("agr", B(pr, "addition_group"))
                        p.Add("fm", N(pr, "f_mat")) : p.Add("fl", N(pr, "f_lab")) : p.Add("fe", N(pr, "f_eq")) : p.Add("fs", N(pr, "f_sub"))
                        p.Add("prt", CShort(N(pr, "price_type"))) : p.Add("rg", CInt(N(pr, "reduction_group")))
                    End If
                    If g.IsWerkbon AndAlso kiest.Contains("afstand") Then  '' De verplaatsing en het vaste tarief (huidige waarde van het project)
                        ' Here the project's values are taken as they are, zeros included.
                        zet.Add("distance = @km") : zet.Add("fix_transport = @vast")
                        p.Add("km", N(pr, "distance")) : p.Add("vast", N(pr, "fix_transport"))
                    End If
                    If g.IsWerkbon AndAlso kiest.Contains("facturatie") AndAlso B(pr, "heeft_prijs") Then  '' Te factureren (de standaardwaarden, als die er zijn)
                        ' The validation type and the three invoicing flags come from the
                        ' project's standard-values row, which is why heeft_prijs is required.
                        zet.AddRange(New String() {"validationtype = @val", "invoice_materials = @im", "invoice_hours = @ih", "kminvoice = @kmi"})
                        p.Add("val", CInt(N(pr, "validationtype"))) : p.Add("im", B(pr, "invoice_materials")) : p.Add("ih", B(pr, "invoice_hours")) : p.Add("kmi", B(pr, "kminvoice"))
                    End If
                End If
                ' This single UPDATE always runs, also when unlinking, and always stamps ts_modif
                ' and user_modif. It uses the unaliased filter, because no alias is declared here.
                Await conn.ExecuteAsync(String.Format("UPDATE TALTENIX.{0} SET {1} WHERE {2}", g.Tabel, String.Join(", ", zet), g.Waar), p, tx)
                ' The commit comes only after every statement; an exception before this point
                ' leaves everything rolled back.
                tx.Commit()
                ' An empty string means success; any other return value is a message for the user.
                Return ""
            End Using
        End Function
    End Class

End Namespace
