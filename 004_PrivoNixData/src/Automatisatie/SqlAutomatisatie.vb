' Stores automation rules, run logs and snapshots in SQL Server, finds document changes and due
' dates for those rules, and creates and reads back the tasks the rules make. A static table of
' document kinds holds the SQL fragments that every query method splices into its statements under
' the alias d: table, row filter, status column, computed state, related keys and dates.
' WijzigingenAsync compares each kind's current status and state with the snapshot in
' erp_auto_toestand. TijdAsync finds rows whose shifted date has come due and claims each key in
' erp_auto_tijd. Both report a row only when their own insert or update succeeded, so two rounds
' running at once do not report the same change twice. Methods that touch the automation tables
' connect through OpenAsync, which creates those tables on first use, while tasks go through a
' separate task store and are read back by parsing their memo.
Imports System.Text.Json
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Automatisatie

Namespace Automatisatie

    ''' <summary>
    ''' Vult de automatisatier met gegevens van SQL server.
    ''' </summary>
    Public Class SqlAutomatisatie
        Implements IAutomatisatie

        ''' <summary>
        ''' Supplies the connections, the schema prefix used for the code and user tables, and the
        ''' current user name written into user_modif.
        ''' </summary>
        Private ReadOnly _db As TaltenixDatabase

        ''' <summary>
        ''' De SQL waarmee de toestand van een document bepaald wordt, in termen van de pseudo-velden
        ''' <c>Status</c> en <c>Toestand</c>.
        ''' </summary>
        Private Shared ReadOnly WerkbonToestand As String
        ''' <summary>
        ''' Assigned in the shared constructor; a cancelled row reports Geannuleerd even when it is
        ''' also finished, because the cancel test comes first in the CASE.
        ''' </summary>
        Private Shared ReadOnly OrderToestand As String

        ''' <summary>
        ''' Een datum van een soort, waarop een tijdregel kan reageren.
        ''' </summary>
        Private Class DatumDef
            ''' <summary>
            ''' Sleutel is the value a time rule stores in its Datum field, Naam is the label shown
            ''' in the editor, and Expr is the SQL date over alias d (or s for a child-table
            ''' source), which TijdAsync casts to date.
            ''' </summary>
            Public Sleutel, Naam, Expr As String
            ''' <summary>
            ''' Het FROM-deel voor de live scan (standaard <c>&lt;tabel&gt; AS d</c>). Voor een datum
            ''' in een onderliggende tabel is dat de bron, bv. onderhoudsbeurten voor de ongewerkte
            ''' beurt.
            ''' </summary>
            Public Bron As String = ""

            ''' <summary>
            ''' Extra WHERE-deel van de scan, naast de vulling van de datum (standaard <c>1 = 1</c>).
            ''' </summary>
            Public Extra As String = "1 = 1"

            ''' <summary>
            ''' De SQL-uitdrukking die de rij-sleutel oplevert (standaard <c>d.id</c>); bij een
            ''' datum in een onderliggende tabel bv. <c>d.id + N'|' + ...</c>.
            ''' </summary>
            Public Sleutelexpr As String = "d.id"

            Sub New(sleutel As String, naam As String, expr As String)
                Me.Sleutel = sleutel
                Me.Naam = naam
                Me.Expr = expr
            End Sub
        End Class

        ''' <summary>
        ''' One document kind: Tabel and Waar select its rows under alias d, StatusKol names the
        ''' numeric status column, and Code is the code-table value whose entries label those
        ''' statuses.
        ''' </summary>
        Private Class SoortDefinition
            Public Sleutel As String, Naam As String
            Public Tabel As String, Waar As String, StatusKol As String, Code As Integer
            ''' <summary>
            ''' De Toestand (het pseudo-veld) uitgerekend uit de andere velden.
            ''' </summary>
            Public Toestand As String = "N''"
            ''' <summary>
            ''' Alle waarden van de pseudo-velden <c>toestand</c>, voor de lijst in de regeleditor.
            ''' </summary>
            Public Toestanden() As String = {}
            ''' <summary>
            ''' De SQL voor de klantnaam bij deze soort (standaard <c>d.name</c>) en voor de
            ''' omschrijving (bv. <c>d.descr</c>, of de lege string).
            ''' </summary>
            Public Klant As String = "ISNULL(d.name, N'')", Oms As String = "N''"
            ''' <summary>
            ''' De verwante doelen, naast de eigen sleutel: naam ↦ SQL-uitdrukking.
            ''' </summary>
            Public Verwant As New Dictionary(Of String, String)
            ''' <summary>
            ''' De datums die bij de soort horen, voor de lijst in de regeleditor en de tijdregels.
            ''' </summary>
            Public Datums As New List(Of DatumDef)
            ''' <summary>
            ''' De acties die bij een document van deze soort kunnen, voor de lijst in de regeleditor.
            ''' </summary>
            Public Acties() As String = {}
            ''' <summary>
            ''' De kolom met de laatste-opvolgdatum en de vlag erbij (alleen bij een document met
            ''' opvolging), anders de lege string.
            ''' </summary>
            Public Opvolg As String = "", OpvolgVlag As String = ""
        End Class

        ''' <summary>
        ''' Filled once by the shared constructor. DefVan looks kinds up here and SoortenAsync lists
        ''' them in this order. Two kinds share the order_customer table and differ only in the flag
        ''' tested by their Waar.
        ''' </summary>
        Private Shared ReadOnly Defs() As SoortDefinition

        ''' <summary>
        ''' The state strings are assigned before Defs because several definitions copy them into
        ''' Toestand; if Defs were built first, those fields would hold Nothing.
        ''' </summary>
        Shared Sub New()
            ' The CASE tests the flags in a fixed order, so a workdoc that is both invoiced and
            ' finished reports Gefactureerd, and one that is cancelled reports Geannuleerd
            ' whatever its other flags.
            WerkbonToestand = "CASE WHEN ISNULL(d.fl_canceled, 0) <> 0 THEN N'Geannuleerd' WHEN ISNULL(d.fl_invoice, 0) <> 0 OR ISNULL(d.fl_transfered, 0) <> 0 THEN N'Gefactureerd' WHEN ISNULL(d.fl_finished, 0) <> 0 THEN N'Afgewerkt' ELSE N'Open' END"
            OrderToestand = "CASE WHEN ISNULL(d.fl_cancelled, 0) <> 0 THEN N'Geannuleerd' WHEN ISNULL(d.fl_finished, 0) <> 0 THEN N'Afgewerkt' ELSE N'Open' END"
            ' The offerte opvolgen date is only non-null while its follow-up flag is set, so time
            ' rules ignore offers without that flag. The onderhoud beurt date reads from the
            ' services child table. It keeps only services with no work document on an active
            ' contract, and keys each row as contract id, a bar and the date in style 23
            ' (yyyy-mm-dd). One contract therefore yields a separate key per service date.
            Defs = {
                New SoortDefinition With {.Sleutel = "offerte", .Naam = "Offerte", .Tabel = "TALTENIX.estimate", .Waar = "1 = 1", .StatusKol = "status", .Code = 21,
                .Oms = "ISNULL(d.descr, N'')",
                .Verwant = New Dictionary(Of String, String) From {{"project", "d.project_id"}, {"dossier", "d.dossier_id"}},
                .Datums = New List(Of DatumDef) From {
                    New DatumDef("datum", "offertedatum", "d.[date]"),
                    New DatumDef("verstuurd", "verstuurd op", "d.date_sent"),
                    New DatumDef("geldig", "geldig tot", "d.date_expiration"),
                    New DatumDef("opvolgen", "opvolgdatum", "CASE WHEN ISNULL(d.fl_followup, 0) <> 0 THEN d.date_followup END")},
                .Acties = {"order", "opvolgen"}, .Opvolg = "date_followup", .OpvolgVlag = "fl_followup"},
                New SoortDefinition With {.Sleutel = "verkoopofferte", .Naam = "Verkoopofferte", .Tabel = "TALTENIX.sales_estimate", .Waar = "1 = 1", .StatusKol = "status", .Code = 56,
                .Toestand = "CASE WHEN ISNULL(d.fl_finished, 0) <> 0 THEN N'Afgewerkt' ELSE N'Open' END", .Toestanden = {"Open", "Afgewerkt"},
                .Verwant = New Dictionary(Of String, String) From {{"project", "d.project_id"}, {"dossier", "d.dossier_id"}},
                .Datums = New List(Of DatumDef) From {
                    New DatumDef("datum", "datum", "d.[date]"),
                    New DatumDef("geldig", "geldig tot", "d.date_expiration"),
                    New DatumDef("levering", "leverdatum", "d.delivery_date")},
                .Acties = {"order"}},
                New SoortDefinition With {.Sleutel = "orderbevestiging", .Naam = "Orderbevestiging", .Tabel = "TALTENIX.order_customer", .Waar = "ISNULL(d.fl_order, 0) <> 0", .StatusKol = "state", .Code = 51,
                .Toestand = OrderToestand, .Toestanden = {"Open", "Afgewerkt", "Geannuleerd"},
                .Verwant = New Dictionary(Of String, String) From {{"project", "d.project_id"}, {"dossier", "d.dossier_id"}},
                .Datums = New List(Of DatumDef) From {
                    New DatumDef("datum", "datum", "d.[date]"),
                    New DatumDef("levering", "leverdatum", "d.delivery_date")},
                .Acties = {"order"}},
                New SoortDefinition With {.Sleutel = "werkvoorbereiding", .Naam = "Werkvoorbereiding", .Tabel = "TALTENIX.order_customer", .Waar = "ISNULL(d.fl_jobpreparation, 0) <> 0", .StatusKol = "state", .Code = 51,
                .Toestand = OrderToestand, .Toestanden = {"Open", "Afgewerkt", "Geannuleerd"},
                .Verwant = New Dictionary(Of String, String) From {{"project", "d.project_id"}, {"dossier", "d.dossier_id"}},
                .Datums = New List(Of DatumDef) From {
                    New DatumDef("datum", "datum", "d.[date]"),
                    New DatumDef("levering", "leverdatum", "d.delivery_date")}},
                New SoortDefinition With {.Sleutel = "werkbon", .Naam = "Werkbon", .Tabel = "TALTENIX.workdoc", .Waar = "ISNULL(d.name, N'') <> N'xxx'", .StatusKol = "status", .Code = 57,
                 .Toestand = WerkbonToestand, .Toestanden = {"Open", "Afgewerkt", "Gefactureerd", "Geannuleerd"},
                 .Verwant = New Dictionary(Of String, String) From {{"project", "d.project_id"}, {"dossier", "d.dossier_id"}, {"offerte", "d.estimate_id"}},
                 .Datums = New List(Of DatumDef) From {
                     New DatumDef("datum", "werkbondatum", "d.[date]"),
                     New DatumDef("afspraak", "afspraak", "d.appointment_time"),
                     New DatumDef("opvolgen", "opvolgdatum", "d.date_followup"),
                     New DatumDef("einde", "einddatum", "d.date_end")},
                 .Acties = {"opvolgen"}, .Opvolg = "date_followup"},
                New SoortDefinition With {.Sleutel = "project", .Naam = "Project", .Tabel = "TALTENIX.project", .Waar = "1 = 1", .StatusKol = "state", .Code = 50,
                .Oms = "ISNULL(d.descr, N'')",
                .Verwant = New Dictionary(Of String, String) From {{"dossier", "d.dossier"}},
                .Datums = New List(Of DatumDef) From {
                    New DatumDef("start", "startdatum", "d.date_start"),
                    New DatumDef("einde", "einddatum", "d.date_end")}},
                New SoortDefinition With {.Sleutel = "dossier", .Naam = "Dossier", .Tabel = "TALTENIX.dossier", .Waar = "1 = 1", .StatusKol = "status", .Code = 60,
                .Oms = "ISNULL(d.descr, N'')",
                .Datums = New List(Of DatumDef) From {
                    New DatumDef("datum", "datum", "d.[date]"),
                    New DatumDef("opvolgen", "opvolgdatum", "d.date_followup"),
                    New DatumDef("aanbesteding", "aanbesteding", "d.date_tender")},
                .Acties = {"opvolgen"}, .Opvolg = "date_followup"},
                New SoortDefinition With {.Sleutel = "factuur", .Naam = "Factuur", .Tabel = "TALTENIX.invoice", .Waar = "d.type = 1", .StatusKol = "status", .Code = 54,
                .Toestand = "CASE WHEN ISNULL(d.fl_paid, 0) <> 0 THEN N'Betaald' ELSE N'Open' END", .Toestanden = {"Open", "Betaald"},
                .Verwant = New Dictionary(Of String, String) From {{"project", "d.project_id"}, {"dossier", "d.dossier_id"}},
                .Datums = New List(Of DatumDef) From {
                    New DatumDef("datum", "factuurdatum", "d.[date]"),
                    New DatumDef("vervaldag", "vervaldag", "d.date_expiration")}},
                New SoortDefinition With {.Sleutel = "onderhoud", .Naam = "Onderhoudscontract", .Tabel = "TALTENIX.maintenance", .Waar = "1 = 1", .StatusKol = "status", .Code = 59,
                .Klant = "ISNULL(d.rel_name, N'')",
                .Oms = "ISNULL(d.invoice_descr, N'')",
                .Toestand = "CASE WHEN ISNULL(d.fl_active, 0) <> 0 THEN N'Actief' ELSE N'Passief' END", .Toestanden = {"Actief", "Passief"},
                .Verwant = New Dictionary(Of String, String) From {{"project", "d.prj_id"}},
                .Datums = New List(Of DatumDef) From {
                    New DatumDef("beurt", "onderhoudsbeurt (nog zonder werkbon)", "s.[date]") With {
                        .Bron = "TALTENIX.maintenance_services AS s JOIN TALTENIX.maintenance AS d ON d.id = s.contract_id",
                        .Extra = "ISNULL(s.workdoc_id, N'') = N'' AND ISNULL(d.fl_active, 0) <> 0",
                        .Sleutelexpr = "d.id + N'|' + CONVERT(nvarchar(10), s.[date], 23)"},
                    New DatumDef("datum", "contractdatum", "d.[date]")},
                .Acties = {"werkbon"}}
            }
        End Sub

        Public Sub New(db As TaltenixDatabase)
            _db = db
        End Sub

        ''' <summary>
        ''' Matches the kind key without regard to case. An unknown key throws ArgumentException, so
        ''' the public methods that call this reject unknown kinds before any query runs.
        ''' </summary>
        Private Shared Function DefVan(sleutel As String) As SoortDefinition
            Dim d = Defs.FirstOrDefault(Function(x) String.Equals(x.Sleutel, sleutel, StringComparison.OrdinalIgnoreCase))
            If d Is Nothing Then Throw New ArgumentException($"Onbekende soort: {sleutel}")
            Return d
        End Function

        ''' <summary>
        ''' Cuts a string to at most n characters to fit the column widths in the inserts and
        ''' updates; Nothing becomes "", and Kort("abcdef", 3) gives "abc".
        ''' </summary>
        Private Shared Function Kort(s As String, n As Integer) As String
            s = If(s, "")
            Return If(s.Length <= n, s, s.Substring(0, n))
        End Function

        ''' <summary>
        ''' De tabellen van de automatisatie aanmaken (als ze er nog niet zijn), bij de eerste toegang.
        ''' </summary>
        Private Const MaakTabellen As String =
        "
IF OBJECT_ID(N'TALTENIX.erp_auto_regel', N'U') IS NULL
CREATE TABLE TALTENIX.erp_auto_regel (id int IDENTITY(1, 1) NOT NULL CONSTRAINT PK_erp_auto_regel PRIMARY KEY, naam nvarchar(200) NOT NULL, actief bit NOT NULL,
    inhoud nvarchar(max) NOT NULL, ts_modif datetime NULL, user_modif nvarchar(15) NULL);
IF OBJECT_ID(N'TALTENIX.erp_auto_toestand', N'U') IS NULL
CREATE TABLE TALTENIX.erp_auto_toestand (soort nvarchar(30) NOT NULL, id nvarchar(50) NOT NULL, status int NOT NULL, toestand nvarchar(30) NOT NULL, ts datetime NOT NULL,
    CONSTRAINT PK_erp_auto_toestand PRIMARY KEY (soort, id));
IF OBJECT_ID(N'TALTENIX.erp_auto_log', N'U') IS NULL
BEGIN
CREATE TABLE TALTENIX.erp_auto_log (id bigint IDENTITY(1, 1) NOT NULL CONSTRAINT PK_erp_auto_log PRIMARY KEY, tijd datetime NOT NULL, regel_id int NOT NULL, regel nvarchar(200) NULL,
    soort nvarchar(30) NULL, doc_id nvarchar(50) NULL, wijziging nvarchar(200) NULL, actie nvarchar(400) NULL, uitkomst nvarchar(20) NOT NULL, melding nvarchar(1000) NULL, pc nvarchar(50) NULL);
CREATE INDEX IX_erp_auto_log_regel ON TALTENIX.erp_auto_log (regel_id, soort, doc_id, tijd);
END
IF OBJECT_ID(N'TALTENIX.erp_auto_tijd', N'U') IS NULL
CREATE TABLE TALTENIX.erp_auto_tijd (regel_id int NOT NULL, sleutel nvarchar(80) NOT NULL, ts datetime NOT NULL, CONSTRAINT PK_erp_auto_tijd PRIMARY KEY (regel_id, sleutel));
IF OBJECT_ID(N'TALTENIX.erp_taak', N'U') IS NULL
CREATE TABLE TALTENIX.erp_taak (id int IDENTITY(1, 1) NOT NULL CONSTRAINT PK_erp_taak PRIMARY KEY, voor nvarchar(30) NOT NULL, tekst nvarchar(1000) NOT NULL,
    soort nvarchar(30) NULL, doc_id nvarchar(50) NULL, regel nvarchar(200) NULL, ts_crea datetime NOT NULL, gedaan bit NOT NULL CONSTRAINT DF_erp_taak_gedaan DEFAULT 0,
    ts_gedaan datetime NULL, door nvarchar(30) NULL);"

        ''' <summary>
        ''' Set only after the creation script succeeds on this instance, so later OpenAsync calls
        ''' skip the script; after a failure it stays False and the next call runs the script again.
        ''' </summary>
        Private _tabellen As Boolean

        ''' <summary>
        ''' Every statement in the creation script is guarded by IF OBJECT_ID, so running it again
        ''' against existing tables changes nothing.
        ''' </summary>
        Private Async Function OpenAsync() As Task(Of SqlConnection)
            Dim db = Await _db.OpenAsync()
            If Not _tabellen Then
                Try
                    Await db.ExecuteAsync(MaakTabellen)
                Catch
                    ' The caller never receives this connection when the script fails, so it is
                    ' disposed here before the exception is rethrown.
                    db.Dispose()
                    Throw
                End Try
                _tabellen = True
            End If
            Return db
        End Function

        ''' <summary>
        ''' Builds the editor's list of kinds from Defs plus a single query on the code table.
        ''' Dapper expands the codes array into an IN list, and the distinct set avoids repeating a
        ''' code shared by two kinds.
        ''' </summary>
        Public Async Function SoortenAsync() As Task(Of List(Of AutoSoort)) Implements IAutomatisatie.SoortenAsync
            Using db = Await _db.OpenAsync()
                ' De codetabel-waarden (`code`/`value`) van alle soorten in een keer,
                ' per rij de soort, de waarde en zijn naam.
                Dim codes = (Await db.QueryAsync(Of (Code As Integer, Waarde As Integer, Naam As String))(
                    $"SELECT code, value, ISNULL(descr_l1, N'') FROM {_db.SchemaPrefix}code WHERE code IN @codes ORDER BY code, value",
                    New With {.codes = Defs.Select(Function(d) d.Code).Distinct().ToArray()})).ToList()
                ' Statuses are matched per definition by Code, so the two kinds with the same code
                ' get identical status lists; entries with an empty name are dropped.
                Return Defs.Select(Function(d) New AutoSoort With {
                    .Sleutel = d.Sleutel, .Naam = d.Naam,
                    .Statussen = codes.Where(Function(c) c.Code = d.Code AndAlso c.Naam <> "").Select(Function(c) (c.Waarde, c.Naam)).ToList(),
                    .Toestanden = d.Toestanden.ToList(),
                    .Datums = d.Datums.Select(Function(x) (x.Sleutel, x.Naam)).ToList(),
                    .Verwant = d.Verwant.Keys.ToList(),
                    .Acties = d.Acties.ToList()}).ToList()
            End Using
        End Function

        ''' <summary>
        ''' Rule bodies are stored as JSON in inhoud. The table columns for id, active flag and
        ''' modification data overwrite the deserialized values, so those columns take precedence. A
        ''' body that deserializes to Nothing is skipped, and invalid JSON lets JsonException
        ''' propagate.
        ''' </summary>
        Public Async Function RegelsAsync() As Task(Of List(Of AutoRegel)) Implements IAutomatisatie.RegelsAsync
            Using db = Await OpenAsync()
                Dim lijst = New List(Of AutoRegel)
                Dim rijen = Await db.QueryAsync(Of (Id As Integer, Actief As Boolean, Inhoud As String, Door As String, Op As Date?))(
                    "SELECT id, actief, inhoud, ISNULL(user_modif, N''), ts_modif FROM TALTENIX.erp_auto_regel ORDER BY naam")
                For Each r In rijen
                    Dim regel = JsonSerializer.Deserialize(Of AutoRegel)(r.Inhoud)
                    If regel IsNot Nothing Then
                        regel.Id = r.Id
                        regel.Actief = r.Actief
                        regel.GewijzigdDoor = r.Door
                        regel.GewijzigdOp = r.Op
                        lijst.Add(regel)
                    End If
                Next
                Return lijst
            End Using
        End Function

        ''' <summary>
        ''' Checks in order: a name, a known kind (DefVan throws otherwise), a trigger target, at
        ''' least one action, and actions the kind allows. The first failing check throws
        ''' InvalidOperationException.
        ''' </summary>
        Public Async Function BewaarRegelAsync(r As AutoRegel) As Task(Of Integer) Implements IAutomatisatie.BewaarRegelAsync
            ' De drempels die het lopen zouden breken.
            If String.IsNullOrWhiteSpace(r.Naam) Then Throw New InvalidOperationException("Geef de regel een naam.")
            Dim def = DefVan(r.Soort)
            ' For a time rule, the Datum key must exist among the kind's dates. A missing Sinds is
            ' set to today before serialization, so the stored JSON carries that start date.
            If r.Trigger = "tijd" Then
                ' Een tijdregel werkt op de datum van een rij, niet op de status: er moet zo'n
                ' datum zijn, en de referentiedatum ernaast.
                If Not def.Datums.Any(Function(x) x.Sleutel = r.Datum) Then Throw New InvalidOperationException("Kies de datum waarop de regel reageert.")
                If r.Sinds Is Nothing Then r.Sinds = Date.Today
            ElseIf r.Naar = "" Then
                Throw New InvalidOperationException("Kies de status of toestand waarop de regel reageert.")
            End If
            If r.Acties.Count = 0 Then Throw New InvalidOperationException("Geef de regel minstens één actie.")
            ' Een actie kan enkel bij een soort die ze heeft: een werkbon enkel bij een onderhoudscontract.
            Dim slecht = r.Acties.FirstOrDefault(Function(a) {"order", "werkbon", "opvolgen"}.Contains(a.Soort) AndAlso Not def.Acties.Contains(a.Soort))
            If slecht IsNot Nothing Then Throw New InvalidOperationException(
                $"De actie ""{slecht.Soort}"" kan niet bij een {def.Naam.ToLowerInvariant()}.")
            ' Een werkbon maken hoort bij de tijdregel op de onderhoudsbeurt.
            If r.Acties.Any(Function(a) a.Soort = "werkbon") AndAlso r.Datum <> "beurt" Then
                Throw New InvalidOperationException("Een werkbon maken kan enkel bij een tijdregel op de onderhoudsbeurt.")
            End If
            Dim inhoud As String = JsonSerializer.Serialize(r)
            ' The name is trimmed and cut to 200 characters, and the user to 15, matching the naam
            ' and user_modif column widths.
            Dim parameters = New With {.Id = r.Id, .naam = Kort(r.Naam.Trim(), 200), .Actief = r.Actief, .inhoud = inhoud, .wie = Kort(If(_db.Gebruiker, ""), 15)}
            Using db = Await OpenAsync()
                ' Id 0 marks a new rule. The insert and SCOPE_IDENTITY run in one batch, so the id
                ' returned is the row this call created.
                If r.Id = 0 Then
                    Return Await db.ExecuteScalarAsync(Of Integer)("
INSERT INTO TALTENIX.erp_auto_regel (naam, actief, inhoud, ts_modif, user_modif) VALUES (@naam, @Actief, @inhoud, GETDATE(), @wie); SELECT CAST(SCOPE_IDENTITY() AS int);",
                        parameters)
                Else
                    ' The caller's id is returned without checking how many rows the update
                    ' touched.
                    Await db.ExecuteAsync("UPDATE TALTENIX.erp_auto_regel SET naam = @naam, actief = @Actief, inhoud = @inhoud, ts_modif = GETDATE(), user_modif = @wie WHERE id = @Id",
                        parameters)
                    Return r.Id
                End If
            End Using
        End Function

        ''' <summary>
        ''' Removes only the rule row; erp_auto_tijd and erp_auto_log entries that carry its id stay
        ''' in place.
        ''' </summary>
        Public Async Function VerwijderRegelAsync(id As Integer) As Task Implements IAutomatisatie.VerwijderRegelAsync
            Using db = Await OpenAsync()
                Await db.ExecuteAsync("DELETE FROM TALTENIX.erp_auto_regel WHERE id = @id", New With {.id = id})
            End Using
        End Function

        ''' <summary>
        ''' De status en toestand van de documenten van de gegeven soorten vergelijken met de
        ''' onthouden toestand; elk verschil is een <see cref="AutoGebeurtenis"/>. Bij de eerste
        ''' ronde van een soort worden de bestaande rijen in <i>stilte</i> opgenomen.
        ''' </summary>
        Public Async Function WijzigingenAsync(soorten As IEnumerable(Of String)) As Task(Of List(Of AutoGebeurtenis)) Implements IAutomatisatie.WijzigingenAsync
            Dim lijst = New List(Of AutoGebeurtenis)
            Using db = Await OpenAsync()
                ' Duplicate kinds are run once regardless of case. An unknown kind throws from
                ' DefVan, and the events already collected for earlier kinds are not returned.
                For Each soort In soorten.Distinct(StringComparer.OrdinalIgnoreCase)
                    Dim def = DefVan(soort)
                    ' Yields Id, Status (null becomes 0) and Toestand for each row of the kind,
                    ' and serves as the derived table for both the seed and the diff. Kinds
                    ' without a computed state report N'' for every row, so only status changes
                    ' count for them.
                    Dim sql = $"SELECT d.id AS Id, ISNULL(d.{def.StatusKol}, 0) AS Status, {def.Toestand} AS Toestand FROM {def.Tabel} AS d WHERE {def.Waar} AND d.id IS NOT NULL"
                    ' Bij de eerste ronde worden de bestaande rijen in stilte opgenomen...
                    If (Await db.ExecuteAsync($"
IF NOT EXISTS (SELECT 1 FROM TALTENIX.erp_auto_toestand WHERE soort = @s)
    INSERT INTO TALTENIX.erp_auto_toestand (soort, id, status, toestand, ts)
    SELECT @s, x.Id, x.Status, x.Toestand, GETDATE() FROM ({sql}) AS x;", New With {.s = soort}, commandTimeout:=300)) > 0 Then Continue For
                    ' ...daarna wordt gezocht naar de documenten die zijn veranderd sinds de
                    ' vorige ronde.
                    Dim rijen = (Await db.QueryAsync(Of (Id As String, VanStatus As Integer?, NaarStatus As Integer, VanToestand As String, NaarToestand As String))($"
SELECT TOP ({MaxPerRonde}) x.Id, t.status, x.Status, ISNULL(t.toestand, N''), x.Toestand
FROM ({sql}) AS x LEFT JOIN TALTENIX.erp_auto_toestand AS t ON t.soort = @s AND t.id = x.Id
WHERE t.id IS NULL OR t.status <> x.Status OR t.toestand <> x.Toestand
ORDER BY x.Id", New With {.s = soort}, commandTimeout:=120)).ToList()
                    ' The diff returns at most MaxPerRonde rows, ordered by id. Each row is either
                    ' missing from the snapshot (VanStatus is null) or differs in status or state.
                    ' Rows updated here drop out of the next diff, so any further differences are
                    ' reported in later rounds. Documents that vanish from the table raise no
                    ' event and keep their snapshot row.
                    For Each r In rijen
                        Dim aantal As Integer
                        ' The WHERE repeats the old values the diff read, so this is an optimistic
                        ' update. For example, with a snapshot at status 2 and the document now at
                        ' 3, two rounds may both read 2→3, but only the first update still matches
                        ' status = 2; the other gets 0 rows and reports nothing.
                        If r.VanStatus IsNot Nothing Then
                            aantal = Await db.ExecuteAsync("
UPDATE TALTENIX.erp_auto_toestand SET status = @n, toestand = @nt, ts = GETDATE()
WHERE soort = @s AND id = @id AND status = @v AND toestand = @vt",
                                New With {.s = soort, .id = r.Id, .n = r.NaarStatus, .nt = r.NaarToestand, .v = r.VanStatus.Value, .vt = r.VanToestand})
                        Else
                            ' A document created after seeding is added to the snapshot here. If
                            ' another round inserted it first, NOT EXISTS or the caught
                            ' SqlException leaves aantal at 0.
                            Try
                                aantal = Await db.ExecuteAsync("
INSERT INTO TALTENIX.erp_auto_toestand (soort, id, status, toestand, ts) SELECT @s, @id, @n, @nt, GETDATE()
WHERE NOT EXISTS (SELECT 1 FROM TALTENIX.erp_auto_toestand WHERE soort = @s AND id = @id)",
                                    New With {.s = soort, .id = r.Id, .n = r.NaarStatus, .nt = r.NaarToestand})
                            Catch ex As SqlException When ex.Number = 2627 ' Een parallelle ronde was me voor.
                                aantal = 0
                            End Try
                        End If
                        ' An event is raised only when this call changed exactly one snapshot row.
                        If aantal = 1 Then
                            lijst.Add(New AutoGebeurtenis With {
                                .Soort = def.Sleutel, .Id = r.Id,
                                .VanStatus = r.VanStatus, .NaarStatus = r.NaarStatus,
                                .VanToestand = If(r.VanStatus.HasValue, r.VanToestand, ""), .NaarToestand = r.NaarToestand})
                        End If
                    Next
                Next
            End Using
            Return lijst
        End Function

        Public Async Function DocumentAsync(soort As String, id As String) As Task(Of AutoDocument) Implements IAutomatisatie.DocumentAsync
            Dim def = DefVan(soort)
            ' Kinds without a project link select the empty literal. For the project kind the
            ' SELECT uses its own id, and for the dossier kind the next line uses d.id.
            Dim projectId = If(def.Verwant.ContainsKey("project"), def.Verwant("project"), "N''")
            Dim dossierId = If(def.Verwant.ContainsKey("dossier"), def.Verwant("dossier"), If(def.Sleutel = "dossier", "d.id", "N''"))
            ' The code-table join turns the numeric status into its name. Waar is applied, so an
            ' order_customer id that lacks the flag for the requested kind returns Nothing, as
            ' does an id with no row.
            Using db = Await _db.OpenAsync()
                Return Await db.QuerySingleOrDefaultAsync(Of AutoDocument)($"
SELECT @soort AS Soort, d.id AS Id, {def.Klant} AS Klant, {def.Oms} AS Omschrijving, ISNULL(c.descr_l1, N'') AS Status, {def.Toestand} AS Toestand,
       ISNULL(d.user_modif, N'') AS Door, ISNULL({If(def.Sleutel = "project", "d.id", projectId)}, N'') AS ProjectId, ISNULL({dossierId}, N'') AS DossierId
FROM {def.Tabel} AS d LEFT JOIN {_db.SchemaPrefix}code AS c ON c.code = {def.Code} AND c.value = d.{def.StatusKol}
WHERE d.id = @id AND {def.Waar}", New With {.soort = soort, .id = id})
            End Using
        End Function

        ''' <summary>
        ''' Returns the trimmed related id, or "" when the kind has no such link or the query finds
        ''' no row (ExecuteScalarAsync then gives Nothing).
        ''' </summary>
        Public Async Function VerwantAsync(soort As String, id As String, doel As String) As Task(Of String) Implements IAutomatisatie.VerwantAsync
            Dim def = DefVan(soort)
            Dim expr As String = Nothing
            If Not def.Verwant.TryGetValue(doel, expr) Then Return "" ' Het document linkt geen rij ernaast.
            Using db = Await _db.OpenAsync()
                Dim waarde = Await db.ExecuteScalarAsync(Of String)($"SELECT ISNULL({expr}, N'') FROM {def.Tabel} AS d WHERE d.id = @id AND {def.Waar}", New With {.id = id})
                Return If(waarde, "").Trim()
            End Using
        End Function

        ''' <summary>
        ''' Waar keeps the update inside the kind, so a status cannot land on a row of the other
        ''' kind sharing the table. The modification stamp and user are set in the same statement,
        ''' and False means no row matched.
        ''' </summary>
        Public Async Function ZetStatusAsync(soort As String, id As String, status As Integer, door As String) As Task(Of Boolean) Implements IAutomatisatie.ZetStatusAsync
            Dim def = DefVan(soort)
            Using db = Await _db.OpenAsync()
                Dim aantal = Await db.ExecuteAsync($"UPDATE d SET d.{def.StatusKol} = @status, d.ts_modif = GETDATE(), d.user_modif = @door FROM {def.Tabel} AS d WHERE d.id = @id AND {def.Waar}",
                    New With {.id = id, .status = status, .door = Kort(door, 15)})
                Return aantal > 0
            End Using
        End Function

        ''' <summary>
        ''' Kinds without an Opvolg column return False without opening a connection. The time part
        ''' of the date is dropped.
        ''' </summary>
        Public Async Function ZetOpvolgdatumAsync(soort As String, id As String, datum As Date, door As String) As Task(Of Boolean) Implements IAutomatisatie.ZetOpvolgdatumAsync
            Dim def = DefVan(soort)
            If def.Opvolg = "" Then Return False
            Using db = Await _db.OpenAsync()
                ' The flag is set to 1 only where the definition names one, which makes the
                ' flag-gated follow-up date of that kind non-null and visible to time rules.
                Dim aantal = Await db.ExecuteAsync($"UPDATE d SET d.{def.Opvolg} = @datum{If(def.OpvolgVlag <> "", $", d.{def.OpvolgVlag} = 1", "")}, d.ts_modif = GETDATE(), d.user_modif = @door
FROM {def.Tabel} AS d WHERE d.id = @id AND {def.Waar}", New With {.id = id, .datum = datum.Date, .door = Kort(door, 15)})
                Return aantal > 0
            End Using
        End Function

        ''' <summary>
        ''' Bij een tijdregel (<see cref="AutoRegel.Trigger"/> is <c>tijd</c>): de documenten waarvan
        ''' de datum, verschoven met de dagen van de regel, vandaag of eerder valt en die de regel
        ''' nog niet gezien heeft; anders de lege lijst.
        ''' </summary>
        Public Async Function TijdAsync(r As AutoRegel) As Task(Of List(Of AutoGebeurtenis)) Implements IAutomatisatie.TijdAsync
            Dim lijst = New List(Of AutoGebeurtenis)
            Dim def = DefVan(r.Soort)
            Dim datum = def.Datums.FirstOrDefault(Function(x) x.Sleutel = r.Datum)
            ' An unknown date key yields an empty list here, while an unknown kind still throws
            ' from DefVan.
            If datum Is Nothing Then Return lijst
            ' De bron van de datum: de tabel van de soort, of een onderliggende tabel (de
            ' onderhoudsbeurten van een contract).
            Dim bron = If(datum.Bron <> "", datum.Bron, $"{def.Tabel} AS d")
            Dim toestandsfilter = ""
            Dim naarStatus As Integer
            ' A toestand rule compares the computed state. Any other rule with a numeric Naar
            ' compares the status column, and a non-numeric Naar outside toestand adds no filter.
            If r.Naar <> "" Then
                If r.Veld = "toestand" Then
                    toestandsfilter = $" AND {def.Toestand} = @naar"
                ElseIf Integer.TryParse(r.Naar, naarStatus) Then
                    ' Een cijferstatus: alles wat nu dat cijfer heeft.
                    toestandsfilter = $" AND ISNULL(d.{def.StatusKol}, 0) = @naarStatus"
                End If
            End If
            ' A row is due once its date shifted by Dagen is today or earlier. For example, Dagen
            ' 30 on a due date of the 1st fires on the 31st, and Dagen -3 on the 10th fires from
            ' the 7th. With negative Dagen, later also admits rows whose own date is on or after
            ' Sinds: with Sinds the 5th and a date of the 6th, the shifted 3rd falls before Sinds,
            ' yet the row qualifies.
            Dim d = $"DATEADD(day, @dagen, CAST({datum.Expr} AS date))",
                later = If(r.Dagen < 0, $" OR CAST({datum.Expr} AS date) >= @sinds", "")
            ' The query returns key, document id, date, status and state. It drops null dates and
            ' dates before 1900-01-01, sorts by date (column 3) so the earliest come first, and
            ' caps the result at MaxTijdPerRonde. OokVerleden ignores Sinds, and a missing Sinds
            ' counts as today. Sleutelexpr serves both as the returned key and in the NOT EXISTS,
            ' so both use the same key form.
            Using db = Await OpenAsync()
                ' Dezelfde sleutel loopt maar één keer per regel: wat al in erp_auto_tijd staat,
                ' wordt overgeslagen.
                Dim rijen = (Await db.QueryAsync(Of (Regel As String, Id As String, Datum As Date, Status As Integer, Toestand As String))($"
SELECT TOP ({MaxTijdPerRonde}) {datum.Sleutelexpr}, d.id, CAST({datum.Expr} AS date), ISNULL(d.{def.StatusKol}, 0), {def.Toestand}
FROM {bron}
WHERE {def.Waar} AND {datum.Extra} AND {datum.Expr} IS NOT NULL AND {datum.Expr} >= '19000101' AND d.id IS NOT NULL
  AND {d} <= CAST(GETDATE() AS date) AND (@ookVerleden = 1 OR {d} >= @sinds{later}){toestandsfilter}
  AND NOT EXISTS (SELECT 1 FROM TALTENIX.erp_auto_tijd AS t WHERE t.regel_id = @regel AND t.sleutel = {datum.Sleutelexpr})
ORDER BY 3", New With {.dagen = r.Dagen, .ookVerleden = r.OokVerleden, .sinds = If(r.Sinds, Date.Today).Date, .naar = r.Naar, .naarStatus = naarStatus, .regel = r.Id}, commandTimeout:=120)).ToList()
                For Each row In rijen
                    ' Wie de sleutel als eerste vastlegt, mag; een parallelle ronde laat het vallen.
                    Dim aantal As Integer
                    ' Claims the key for this rule; the key is cut to 80 characters to fit the
                    ' sleutel column.
                    Try
                        aantal = Await db.ExecuteAsync("
INSERT INTO TALTENIX.erp_auto_tijd (regel_id, sleutel, ts) SELECT @regel, @sleutel, GETDATE()
WHERE NOT EXISTS (SELECT 1 FROM TALTENIX.erp_auto_tijd WHERE regel_id = @regel AND sleutel = @sleutel)",
                            New With {.regel = r.Id, .sleutel = Kort(row.Regel, 80)})
                    Catch ex As SqlException When ex.Number = 2627 ' Nagenoeg gelijk gelopen.
                        aantal = 0
                    End Try
                    ' A time event carries the date and the row's current status and state but no
                    ' from-values; IsTijd and RegelId tie it to this rule.
                    If aantal = 1 Then
                        lijst.Add(New AutoGebeurtenis With {
                            .IsTijd = True, .RegelId = r.Id, .Soort = def.Sleutel, .Id = row.Id, .Datum = row.Datum,
                            .NaarStatus = row.Status, .NaarToestand = row.Toestand})
                    End If
                Next
            End Using
            Return lijst
        End Function

        ''' <summary>
        ''' Counts distinct tijd values, so several log lines written with the same time count as
        ''' one run. For example, three actions logged at one moment give 1.
        ''' </summary>
        Public Async Function KerenAsync(regelId As Integer, soort As String, id As String) As Task(Of Integer) Implements IAutomatisatie.KerenAsync
            Using db = Await OpenAsync()
                ' Hoe vaak de regel het afgelopen uur al bij dit document liep (gedaan of proef).
                Return Await db.ExecuteScalarAsync(Of Integer)("
SELECT COUNT(DISTINCT tijd) FROM TALTENIX.erp_auto_log
WHERE regel_id = @regelId AND soort = @soort AND doc_id = @id AND tijd >= DATEADD(hour, -1, GETDATE()) AND uitkomst IN (N'gedaan', N'proef')",
                    New With {.regelId = regelId, .soort = soort, .id = id})
            End Using
        End Function

        ''' <summary>
        ''' An empty input returns before any connection is opened. Dapper runs the insert once per
        ''' element of the sequence. The text columns are cut to their widths, while Soort, Id and
        ''' Uitkomst are passed as they are.
        ''' </summary>
        Public Async Function LogAsync(regels As IEnumerable(Of AutoLogRegel)) As Task Implements IAutomatisatie.LogAsync
            Dim lijst = regels.ToList()
            If lijst.Count = 0 Then Return
            Using db = Await OpenAsync()
                Await db.ExecuteAsync("
INSERT INTO TALTENIX.erp_auto_log (tijd, regel_id, regel, soort, doc_id, wijziging, actie, uitkomst, melding, pc)
VALUES (@Tijd, @RegelId, @Regel, @Soort, @Id, @Wijziging, @Actie, @Uitkomst, @Melding, @Pc)",
                    lijst.Select(Function(l) New With {.Tijd = l.Tijd, .RegelId = l.RegelId, .Regel = Kort(l.Regel, 200), .Soort = l.Soort, .Id = l.Id, .Wijziging = Kort(l.Wijziging, 200), .Actie = Kort(l.Actie, 400), .Uitkomst = l.Uitkomst, .Melding = Kort(l.Melding, 1000), .Pc = Kort(l.Pc, 50)}))
            End Using
        End Function

        ''' <summary>
        ''' Sorting on the identity id puts the newest entries first, and null text columns come
        ''' back as "".
        ''' </summary>
        Public Async Function LogboekAsync(maximum As Integer) As Task(Of List(Of AutoLogRegel)) Implements IAutomatisatie.LogboekAsync
            Using db = Await OpenAsync()
                Dim rijen = Await db.QueryAsync(Of AutoLogRegel)("
SELECT TOP (@maximum) tijd AS Tijd, regel_id AS RegelId, ISNULL(regel, N'') AS Regel, ISNULL(soort, N'') AS Soort, ISNULL(doc_id, N'') AS Id,
       ISNULL(wijziging, N'') AS Wijziging, ISNULL(actie, N'') AS Actie, uitkomst AS Uitkomst, ISNULL(melding, N'') AS Melding, ISNULL(pc, N'') AS Pc
FROM TALTENIX.erp_auto_log ORDER BY id DESC", New With {.maximum = maximum})
                Return rijen.ToList()
            End Using
        End Function

        ' -------------------------------------------------------------------------------------------
        ' Taken
        ' -------------------------------------------------------------------------------------------

        Public Async Function TaakMakenAsync(t As ErpTaak) As Task Implements IAutomatisatie.TaakMakenAsync
            ' The assignee is trimmed and, until a matching user is found, kept as free text cut
            ' to 25 characters.
            Dim voor = If(t.Voor, "").Trim()
            ' TakenAsync parses this exact memo text with a regular expression to recover rule,
            ' kind and document, so changing the wording breaks that read-back.
            Dim taak As New PrivoNix.Taken.Taak With {.Omschrijving = t.Tekst, .Memo = $"Gemaakt door de automatisatie ‘{t.Regel}’ ({t.Soort} {t.DocumentId})."}
            taak.Medewerker1 = If(voor.Length > 25, voor.Substring(0, 25).Trim(), voor)
            taak.Status = 1
            taak.Prioriteit = 2
            taak.Categorie = 2
            taak.Einddatum = Date.Today

            ' Zoek de medewerker op zijn login of naam; een onbekende naam blijft als tekst staan.
            Using db = Await OpenAsync()
                ' Searches non-group users by login, full name or the first 15 characters of the
                ' name, preferring a login match. The display name falls back to the login when
                ' the name is empty.
                Dim m = Await db.QueryFirstOrDefaultAsync(Of (Id As Integer, Naam As String))($"
SELECT TOP (1) id, LTRIM(RTRIM(ISNULL(NULLIF(name, N''), login))) FROM {_db.SchemaPrefix}[user]
WHERE ISNULL([group], 0) = 0 AND (LTRIM(RTRIM(login)) = @voor OR LTRIM(RTRIM(name)) = @voor OR LEFT(LTRIM(RTRIM(name)), 15) = @voor)
ORDER BY CASE WHEN LTRIM(RTRIM(login)) = @voor THEN 0 ELSE 1 END", New With {.voor = voor})
                ' When no user matches, the default tuple has Id 0, so the free-text assignee
                ' stays.
                If m.Id <> 0 Then
                    taak.InternId = m.Id
                    taak.Medewerker1 = If(m.Naam.Length > 25, m.Naam.Substring(0, 25).Trim(), m.Naam)
                End If

                ' De koppeling van de taak met het document, en via het document met het project
                ' en de relatie.
                Dim doc = If(t.DocumentId, "")
                ' A beurt key such as contractid|date is cut back to the contract id before
                ' linking.
                If t.Soort = "onderhoud" AndAlso doc.Contains("|"c) Then doc = doc.Substring(0, doc.IndexOf("|"c)) ' Een beurt hoort bij zijn contract.
                ' This lookup is case-sensitive, unlike DefVan; an unmatched kind leaves def as
                ' Nothing and skips both lookups below.
                Dim def = Defs.FirstOrDefault(Function(x) x.Sleutel = t.Soort)
                ' Only these kinds fill a direct link field; the other kinds are linked through
                ' project and relation alone.
                Select Case t.Soort
                    Case "project" : taak.ProjectId = doc
                    Case "offerte" : taak.OfferteId = doc
                    Case "werkbon" : taak.Werkbon = doc
                    Case "dossier" : taak.DossierId = doc
                    Case "onderhoud" : taak.OnderhoudId = doc
                End Select
                If def IsNot Nothing AndAlso doc <> "" Then
                    Dim expr As String = Nothing
                    ' Fills the project from the document for kinds that link one. A missing row
                    ' gives "", and a failing query is ignored, keeping the earlier value.
                    If t.Soort <> "project" AndAlso def.Verwant.TryGetValue("project", expr) Then
                        Try
                            taak.ProjectId = If(Await db.ExecuteScalarAsync(Of String)($"SELECT TOP (1) {expr} FROM {def.Tabel} AS d WHERE d.id = @id AND {def.Waar}", New With {.id = doc}), "")
                        Catch
                        End Try
                    End If

                    Try
                        ' Maintenance contracts keep the relation in rel_id, and the other tables
                        ' in relation_id; a failing query leaves RelatieId unchanged.
                        Dim relKolom = If(t.Soort = "onderhoud", "d.rel_id", "d.relation_id")
                        ' De relatie van het document.
                        taak.RelatieId = Await db.ExecuteScalarAsync(Of Integer)($"SELECT TOP (1) ISNULL({relKolom}, 0) FROM {def.Tabel} AS d WHERE d.id = @id AND {def.Waar}", New With {.id = doc})
                    Catch
                    End Try
                End If
            End Using

            ' The task is saved through SqlTaken under the name "Automatisatie"; TakenAsync lists it from there.
            Dim opslag = New PrivoNix.Data.Taken.SqlTaken(_db) With {.GebruikerNaam = "Automatisatie"}
            Dim resultaat = Await opslag.BewaarAsync(taak)
            ' The store reports failure through Fout instead of throwing, so a non-empty message
            ' is turned into an exception here.
            If resultaat.Fout <> "" Then Throw New InvalidOperationException(resultaat.Fout)
        End Function

        ''' <summary>
        ''' The tasks an automation made are the TALTENIX tickets TaakMakenAsync saved under the name "Automatisatie": the
        ''' open ones for the user with login voor (intern user, or the name or login as employee), or all with voor "".
        ''' </summary>
        Public Async Function TakenAsync(voor As String) As Task(Of List(Of ErpTaak)) Implements IAutomatisatie.TakenAsync
            voor = If(voor, "").Trim()
            ' Stays (0, Nothing) when voor is empty or no login matches, so the list call below
            ' then falls back to voor as the name.
            Dim ik As (Id As Integer, Naam As String) = (0, Nothing)
            If voor <> "" Then
                Using db = Await _db.OpenAsync()
                    ' Matches the login only, unlike TaakMakenAsync, which also accepts names.
                    ik = Await db.QueryFirstOrDefaultAsync(Of (Id As Integer, Naam As String))(
                        $"SELECT TOP (1) id, LTRIM(RTRIM(ISNULL(NULLIF(name, N''), login))) FROM {_db.SchemaPrefix}[user] WHERE LTRIM(RTRIM(login)) = @voor", New With {voor})
                End Using
            End If
            ' An empty voor lists tickets for everyone; otherwise only the user's own, identified
            ' by id, name and login.
            Dim taken = Await New PrivoNix.Data.Taken.SqlTaken(_db).LijstAsync(
                New PrivoNix.Taken.TaakFilter With {.Wie = If(voor = "", PrivoNix.Taken.TaakWie.Iedereen, PrivoNix.Taken.TaakWie.Mijn)}, ik.Id, If(ik.Naam, voor), voor)
            ' Rule, kind and document come back from the memo TaakMakenAsync wrote.
            Return taken.Where(Function(t) t.AangemaaktDoor = "Automatisatie").Select(
                Function(t)
                    ' For a memo ending in automatisatie ‘Herinnering’ (offerte O1)., the groups
                    ' give Herinnering, offerte and O1. A memo that does not match yields empty
                    ' strings, and a non-numeric ticket id becomes 0 through Val.
                    Dim m = Text.RegularExpressions.Regex.Match(t.Memo, "automatisatie ‘(.*)’ \((\S*) ?(.*)\)\.")
                    Return New ErpTaak With {.Id = CInt(Val(t.Id)), .Voor = If(t.InternNaam <> "", t.InternNaam, t.Medewerker1), .Tekst = t.Omschrijving,
                        .Soort = m.Groups(2).Value, .DocumentId = m.Groups(3).Value, .Gemaakt = t.AangemaaktOp.GetValueOrDefault(), .Regel = m.Groups(1).Value}
                End Function).ToList()
        End Function

        ''' <summary>Closes the ticket, as Taken › Afgewerkt does, in the name of door.</summary>
        Public Async Function TaakGedaanAsync(id As Integer, door As String) As Task Implements IAutomatisatie.TaakGedaanAsync
            ' The ticket id is passed as a string, and the closing user is cut to 15 characters.
            Await New PrivoNix.Data.Taken.SqlTaken(_db) With {.GebruikerNaam = Kort(door, 15)}.AfwerkenAsync(CStr(id), True)
        End Function

        ''' <summary>
        ''' Caps on the rows handled per kind in one WijzigingenAsync round and per rule in one
        ''' TijdAsync round; rows left over are picked up in later rounds.
        ''' </summary>
        Private Const MaxPerRonde = 500
        Private Const MaxTijdPerRonde = 200
    End Class

End Namespace
