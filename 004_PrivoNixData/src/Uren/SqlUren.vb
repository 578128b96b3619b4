Imports System.Text.Json
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Uren

Namespace Uren

    ''' <summary>
    ''' De SQL-toepassing van de uren. Urenlijnen staan in TALTENIX.followup_labor_analytical,
    ''' dezelfde lijnen die projecten, facturen en dashboards lezen (looncode = labor_type,
    ''' uurcode = labor_id, afgesloten = fl_approved). Planning, verlofrechten, de stand van de
    ''' loonexport en de wachtlijst van TaltenixMobile staan in eigen erp_-tabellen; de regels en
    ''' profielen als JSON in TALTENIX.settings.
    ''' </summary>
    Partial Public Class SqlUren
        Implements IUren

        ''' <summary>Bron (source) van een lijn: ingegeven, werkbon, TaltenixMobile, TaltenixTrack.</summary>
        Private Const BronIngave As Integer = 1, BronWerkbon As Integer = 7, BronMobiel As Integer = 8, BronTrack As Integer = 9

        ''' <summary>Actieve medewerkers, zoals in de keuzelijsten van de werkbonnen.</summary>
        Private Const Actief As String = "ISNULL(e.fl_active, 1) <> 0 AND ISNULL(e.fl_archive, 0) = 0 AND ISNULL(e.name, N'') <> N''"

        ''' <summary>Lijnen die vast liggen: van een werkbon, gefactureerd of afgesloten.</summary>
        Private Const Vast As String = "(ISNULL(l.source, 0) = 7 OR ISNULL(l.fl_booked_to_invoice, 0) <> 0 OR ISNULL(l.transfer_invoice_id, N'') <> N'' OR ISNULL(l.fl_approved, 0) <> 0)"

        ''' <summary>
        ''' Shared column list for every line read: the aliases match the property names of UrenLijn
        ''' so Dapper can fill them, and Gefactureerd is true when either the booked flag is set or
        ''' a transfer invoice id is present. Callers add their own condition after the trailing
        ''' WHERE. Pauze is not a column here; LijnenAsync works it out afterwards.
        ''' </summary>
        Private Const LijnSql As String = "
SELECT CAST(l.[date] AS date) AS Datum, l.employee_id AS MedewerkerId, ISNULL(l.seqnr, 0) AS Volgnr, ISNULL(l.project_id, N'') AS ProjectId,
       ISNULL(p.descr, N'') AS ProjectNaam, ISNULL(l.project_stage, 0) AS Fase,
       CAST(l.h_from_1 AS time) AS Van1, CAST(l.h_to_1 AS time) AS Tot1, CAST(l.h_from_2 AS time) AS Van2, CAST(l.h_to_2 AS time) AS Tot2,
       CAST(ISNULL(l.hours, 0) AS float) AS Uren, ISNULL(l.labor_type, 0) AS Looncode, ISNULL(l.labor_id, 0) AS Uurcode, ISNULL(l.labor_descr, N'') AS Omschrijving,
       ISNULL(l.validation_type, 0) AS Validatie, CAST(ISNULL(l.invoice, 0) AS bit) AS Factureren, CAST(ISNULL(l.distance, 0) AS float) AS Km,
       ISNULL(l.transport_type, 0) AS Vervoer, CAST(ISNULL(l.km_invoice, 0) AS bit) AS KmFactureren,
       CAST(ISNULL(l.costprice, 0) AS float) AS Kostprijs, CAST(ISNULL(l.salesprice, 0) AS float) AS Verkoopprijs,
       CAST(ISNULL(l.total_costprice, 0) AS float) AS TotaalKost, CAST(ISNULL(l.total_salesprice, 0) AS float) AS TotaalVerkoop,
       CAST(ISNULL(l.total_transport_costprice, 0) AS float) AS TotaalKmKost, ISNULL(l.source, 0) AS Bron, ISNULL(l.document_id, N'') AS Document,
       CAST(CASE WHEN ISNULL(l.fl_booked_to_invoice, 0) <> 0 OR ISNULL(l.transfer_invoice_id, N'') <> N'' THEN 1 ELSE 0 END AS bit) AS Gefactureerd,
       CAST(ISNULL(l.fl_approved, 0) AS bit) AS Afgesloten
FROM TALTENIX.followup_labor_analytical AS l LEFT JOIN TALTENIX.project AS p ON p.id = l.project_id
WHERE "

        ''' <summary>
        ''' Each CREATE runs only when OBJECT_ID finds no table of that name, so running the whole
        ''' batch again creates just the missing tables and leaves existing ones and their data
        ''' alone. erp_loonmaand has one row per year and month, and its vergrendeld flag is what
        ''' VergrendeldAsync checks.
        ''' </summary>
        Private Const Tabellen As String = "
IF OBJECT_ID(N'TALTENIX.erp_planning', N'U') IS NULL
    CREATE TABLE TALTENIX.erp_planning (id int IDENTITY(1, 1) NOT NULL CONSTRAINT pk_erp_planning PRIMARY KEY, datum date NOT NULL, employee_id int NOT NULL,
        project_id nvarchar(50) NOT NULL, omschrijving nvarchar(255) NULL, van time NULL, tot time NULL, ts_crea datetime NOT NULL, user_crea nvarchar(50) NULL);
IF OBJECT_ID(N'TALTENIX.erp_verlofrecht', N'U') IS NULL
    CREATE TABLE TALTENIX.erp_verlofrecht (jaar int NOT NULL, employee_id int NOT NULL, looncode int NOT NULL, uren float NOT NULL,
        CONSTRAINT pk_erp_verlofrecht PRIMARY KEY (jaar, employee_id, looncode));
IF OBJECT_ID(N'TALTENIX.erp_loonmaand', N'U') IS NULL
    CREATE TABLE TALTENIX.erp_loonmaand (jaar int NOT NULL, maand int NOT NULL, vergrendeld bit NOT NULL, export_op datetime NULL, export_door nvarchar(50) NULL,
        bestand nvarchar(400) NULL, uren float NULL, lijnen int NULL, ontgrendeld_op datetime NULL, ontgrendeld_door nvarchar(50) NULL, reden nvarchar(400) NULL,
        CONSTRAINT pk_erp_loonmaand PRIMARY KEY (jaar, maand));
IF OBJECT_ID(N'TALTENIX.erp_cloudregistratie', N'U') IS NULL
    CREATE TABLE TALTENIX.erp_cloudregistratie (id int IDENTITY(1, 1) NOT NULL CONSTRAINT pk_erp_cloudregistratie PRIMARY KEY, soort nvarchar(2) NOT NULL,
        cloud_id int NOT NULL, employee_id int NOT NULL, medewerker nvarchar(100) NULL, datum date NOT NULL, van time NULL, tot time NULL, uren float NOT NULL,
        project_id nvarchar(50) NULL, firma int NOT NULL, uurcode int NOT NULL, looncode int NOT NULL, fase int NOT NULL, omschrijving nvarchar(400) NULL,
        opmerking nvarchar(400) NULL, km float NOT NULL, vervoer int NOT NULL, pauze bit NOT NULL, document nvarchar(50) NULL, opgehaald datetime NOT NULL, status int NOT NULL);"

        ''' <summary>
        ''' Used for every connection, and its Gebruiker is the fallback user name in Wie.
        ''' </summary>
        Private ReadOnly _db As TaltenixDatabase
        ''' <summary>
        ''' Set once the table batch has succeeded on this instance; it is never reset, so later
        ''' opens skip the batch.
        ''' </summary>
        Private _tabellenKlaar As Boolean
        ''' <summary>
        ''' Count 1, so only one caller at a time can run the table batch.
        ''' </summary>
        Private ReadOnly _tabellenSlot As New Threading.SemaphoreSlim(1, 1)

        ''' <summary>
        ''' When not empty, this takes priority over the database's own user name in user_crea and
        ''' user_modif.
        ''' </summary>
        Public Property GebruikerNaam As String = ""

        ''' <summary>De map voor de ruwe antwoorden en skripts van het ophalen uit TaltenixMobile.</summary>
        Public Property AntwoordMap As String = ""

        Public Sub New(db As TaltenixDatabase)
            _db = db
        End Sub

#Region "Hulp"

        ''' <summary>
        ''' Name written into the audit columns: GebruikerNaam if set, else _db.Gebruiker, else an
        ''' empty string.
        ''' </summary>
        Private ReadOnly Property Wie As String
            Get
                Return If(GebruikerNaam <> "", GebruikerNaam, If(_db.Gebruiker, ""))
            End Get
        End Property

        Private Async Function OpenAsync() As Task(Of SqlConnection)
            Dim c = Await _db.OpenAsync()
            ' The erp_ tables are created on the first open per instance; the guards make a repeat harmless.
            If Not _tabellenKlaar Then
                ' One at a time: screens open several connections at once on a new database.
                Await _tabellenSlot.WaitAsync()
                ' The flag is checked again inside the lock, because a caller that waited may find
                ' the tables already made by the one before it.
                Try
                    If Not _tabellenKlaar Then Await c.ExecuteAsync(Tabellen)
                    _tabellenKlaar = True
                Catch
                    ' On failure the new connection is disposed before the exception goes up, and
                    ' the flag stays False, so the next open tries the batch again.
                    c.Dispose()
                    Throw
                Finally
                    ' Released in Finally so a failed batch cannot block every later open.
                    _tabellenSlot.Release()
                End Try
            End If
            ' The caller owns the connection and must dispose it.
            Return c
        End Function

        ''' <summary>
        ''' Reads one JSON value from TALTENIX.settings by key; a missing row, or a blank or
        ''' whitespace value, gives a new default T instead of an error.
        ''' </summary>
        Private Async Function InstellingAsync(Of T As New)(c As SqlConnection, sleutel As String) As Task(Of T)
            Dim w = Await c.ExecuteScalarAsync(Of String)("SELECT setting_value FROM TALTENIX.settings WHERE setting_key = @sleutel", New With {sleutel})
            Return If(String.IsNullOrWhiteSpace(w), New T, JsonSerializer.Deserialize(Of T)(w))
        End Function

        ''' <summary>
        ''' Upsert by key: an existing row has its value and modify stamp replaced, and a new row
        ''' gets both the create and modify stamps from Wie.
        ''' </summary>
        Private Async Function BewaarInstellingAsync(c As SqlConnection, sleutel As String, waarde As String) As Task
            Await c.ExecuteAsync("
MERGE TALTENIX.settings AS s USING (VALUES (@k, @w)) AS v (k, w) ON s.setting_key = v.k
WHEN MATCHED THEN UPDATE SET setting_value = v.w, ts_modif = GETDATE(), user_modif = @wie
WHEN NOT MATCHED THEN INSERT (setting_key, setting_value, ts_crea, user_crea, ts_modif, user_modif) VALUES (v.k, v.w, GETDATE(), @wie, GETDATE(), @wie);",
                New With {.k = sleutel, .w = waarde, .wie = Wie})
        End Function

        ''' <summary>Lijnen met de pauze afgeleid: de tijden min de geboekte uren.</summary>
        Private Shared Async Function LijnenAsync(c As SqlConnection, waar As String, param As Object, Optional tx As SqlTransaction = Nothing) As Task(Of List(Of UrenLijn))
            ' waar is raw SQL added after LijnSql, so callers pass only parameter names in it,
            ' with the values in param. The fixed ordering by date, employee and seqnr gives
            ' screens a stable order.
            Dim lijnen = (Await c.QueryAsync(Of UrenLijn)(LijnSql & waar & " ORDER BY l.[date], l.employee_id, l.seqnr", param, tx)).ToList()
            For Each l In lijnen
                Dim t = l.UrenUitTijden()
                ' Pauze is the span covered by the times minus the booked hours, rounded to 2
                ' decimals and never below 0. For example, if the times cover 8.5 h and 8 h were
                ' booked, Pauze is 0.5. Lines without usable times keep Pauze at its mapped
                ' default.
                If t.HasValue Then l.Pauze = Math.Max(0, Math.Round(t.Value - l.Uren, 2))
            Next
            Return lijnen
        End Function

        ''' <summary>
        ''' labor_type is read through _db.SchemaPrefix rather than the fixed TALTENIX schema; codes
        ''' without a description are left out of the list.
        ''' </summary>
        Private Async Function LooncodesAsync(c As SqlConnection) As Task(Of List(Of Looncode))
            Return (Await c.QueryAsync(Of Looncode)($"
SELECT id AS Id, LTRIM(RTRIM(descr_l1)) AS Naam, CAST(ISNULL(factor_costprice, 0) AS float) AS FactorKost, CAST(ISNULL(factor_salesprice, 0) AS float) AS FactorVerkoop
FROM {_db.SchemaPrefix}labor_type WHERE ISNULL(descr_l1, N'') <> N'' ORDER BY id")).ToList()
        End Function

        Private Shared Async Function MedewerkerLijstAsync(c As SqlConnection, Optional planning As Boolean = False) As Task(Of List(Of (Id As Integer, Naam As String)))
            ' On the planning an employee shows when "Tonen op de planning" is ticked, or everyone when nobody has it ticked.
            Dim extra = If(planning, " AND (ISNULL(e.showonplanning, 0) <> 0 OR NOT EXISTS (SELECT 1 FROM TALTENIX.employee WHERE ISNULL(showonplanning, 0) <> 0))", "")
            ' Names are trimmed in .NET after the query, so trailing spaces in the database do not
            ' show in lists.
            Return (Await c.QueryAsync(Of (Integer, String))($"SELECT e.id, e.name FROM TALTENIX.employee AS e WHERE {Actief}{extra} ORDER BY e.name")).
                Select(Function(x) (x.Item1, x.Item2.Trim())).ToList()
        End Function

        ''' <summary>De ploegen: de actieve medewerkers per afdeling van hun personeelsfiche.</summary>
        Private Shared Async Function PloegenAsync(c As SqlConnection) As Task(Of List(Of Ploeg))
            ' Only active employees with a non-empty department are included. Sorting by
            ' department, then name, fixes the order of groups and of members inside each group.
            Dim rijen = Await c.QueryAsync(Of (Integer, String))($"SELECT e.id, LTRIM(RTRIM(e.department)) FROM TALTENIX.employee AS e WHERE {Actief} AND ISNULL(e.department, N'') <> N'' ORDER BY e.department, e.name")
            ' Departments that differ only in case become one team. Ids are positions, 1 for the
            ' first group, so an id follows the sort order and changes when a department is added
            ' or renamed before it.
            Return rijen.GroupBy(Function(r) r.Item2, StringComparer.OrdinalIgnoreCase).
                Select(Function(g, i) New Ploeg With {.Id = i + 1, .Naam = g.Key, .Medewerkers = g.Select(Function(r) r.Item1).ToList()}).ToList()
        End Function

        ''' <summary>Dagtaak per medewerker en weekdag (0 = maandag) uit uren per week en dagen per week van de fiche.</summary>
        Private Shared Async Function DagtakenAsync(c As SqlConnection) As Task(Of Dictionary(Of (Mw As Integer, Dag As Integer), Double))
            ' Employees without valid hours per week, or with a day count outside 1 to 7, get no
            ' entries, so lookups for them must handle a missing key.
            Dim d As New Dictionary(Of (Mw As Integer, Dag As Integer), Double)
            For Each r In Await c.QueryAsync(Of (Integer, Double, Integer))($"
SELECT e.id, CAST(e.uren_per_week AS float), CAST(e.aantal_dagen AS int) FROM TALTENIX.employee AS e
WHERE {Actief} AND ISNULL(e.uren_per_week, 0) > 0 AND ISNULL(e.aantal_dagen, 0) BETWEEN 1 AND 7")
                For dag = 0 To 6
                    ' The first aantal_dagen weekdays get an equal share of the weekly hours, and
                    ' the rest get 0. For example, 38 h over 5 days gives 7.6 for Monday to Friday
                    ' and 0 for Saturday and Sunday; 40 h over 6 days gives 6.67 for six days.
                    d((r.Item1, dag)) = If(dag < r.Item3, Math.Round(r.Item2 / r.Item3, 2), 0)
                Next
            Next
            Return d
        End Function

        ''' <summary>Het uurrooster van een dag volgens de regels: maandag tot vrijdag, het weekend leeg.</summary>
        Private Shared Function RoosterVan(r As VerwerkRegels, d As Date) As Rooster
            ' Turns .NET's Sunday-first DayOfWeek into a Monday-first index: Monday 1 becomes 0
            ' and Sunday 0 becomes 6.
            Dim i = (d.DayOfWeek + 6) Mod 7
            ' Saturday, Sunday, or a weekday beyond the configured begin or end arrays gives an
            ' empty Rooster rather than an index error.
            If i >= 5 OrElse i >= r.RoosterBegin.Length OrElse i >= r.RoosterEinde.Length Then Return New Rooster
            Return New Rooster With {.Begin = r.RoosterBegin(i), .Einde = r.RoosterEinde(i)}
        End Function

        Private Shared Function Feestdagen(van As Date, tot As Date) As Dictionary(Of Date, String)
            Dim d As New Dictionary(Of Date, String)
            ' Every calendar year touched by the range is visited, so a week over New Year gets
            ' holidays from both years, then each is filtered to the range.
            For jaar = van.Year To tot.Year
                For Each f In VoorstelBouwer.Feestdagen(jaar).Where(Function(x) x.Key >= van.Date AndAlso x.Key <= tot.Date)
                    d(f.Key) = f.Value
                Next
            Next
            Return d
        End Function

        ''' <summary>
        ''' Puts a time of day onto the line's date for the datetime columns; a missing time stays
        ''' Nothing and is written as NULL.
        ''' </summary>
        Private Shared Function Tijd(d As Date, t As TimeSpan?) As Date?
            Return If(t.HasValue, d.Date.Add(t.Value), CType(Nothing, Date?))
        End Function

        ''' <summary>Waarom een lijn niet geboekt mag worden, of "".</summary>
        Private Async Function ControleerAsync(c As SqlConnection, tx As SqlTransaction, l As UrenLijn) As Task(Of String)
            ' Checks run in this order and the first failure is returned: month locked for
            ' payroll, week closed, unknown project, no hours, overlap. The month is the one of
            ' the line's own date.
            If Await VergrendeldAsync(c, tx, l.Datum) Then Return $"{l.Datum:MM/yyyy} is vergrendeld voor de loonexport."
            Dim maandag = UrenRegels.Maandag(l.Datum)
            ' One approved line of the employee anywhere in the Monday-to-Sunday week closes the
            ' whole week for new or changed lines. The end bound is exclusive, seven days after
            ' Monday.
            If Await c.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM TALTENIX.followup_labor_analytical WHERE employee_id = @mw AND [date] >= @van AND [date] < @tot AND ISNULL(fl_approved, 0) <> 0",
                                                     New With {.mw = l.MedewerkerId, .van = maandag, .tot = maandag.AddDays(7)}, tx) > 0 Then
                Return $"De week van {maandag:dd/MM} is afgesloten."
            End If
            If l.ProjectId <> "" AndAlso Await c.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM TALTENIX.project WHERE id = @id", New With {.id = l.ProjectId}, tx) = 0 Then
                Return $"Project {l.ProjectId} bestaat niet."
            End If
            ' Callers have already recomputed Uren from the times minus the pause, so this also
            ' catches times whose pause uses them up entirely.
            If l.Uren <= 0 Then Return "Geef uren of tijden."
            ' Only time pairs with both ends filled take part in the overlap test; a line with
            ' hours but no times never overlaps.
            Dim eigen = {(l.Van1, l.Tot1), (l.Van2, l.Tot2)}.Where(Function(x) x.Item1.HasValue AndAlso x.Item2.HasValue).ToList()
            ' The line's own seqnr is left out so an edited line is not compared with its stored
            ' self; a new line has Volgnr 0, so every other line that day is compared.
            For Each ander In (Await LijnenAsync(c, "l.employee_id = @mw AND l.[date] = @d AND l.seqnr <> @nr", New With {.mw = l.MedewerkerId, .d = l.Datum.Date, .nr = l.Volgnr}, tx))
                For Each a In {(ander.Van1, ander.Tot1), (ander.Van2, ander.Tot2)}.Where(Function(x) x.Item1.HasValue AndAlso x.Item2.HasValue)
                    If eigen.Any(Function(e) UrenRegels.Overlapt(e.Item1.Value, e.Item2.Value, a.Item1.Value, a.Item2.Value)) Then
                        ' Trim removes the trailing space when the other line has no project, so
                        ' the message still ends cleanly with a full stop.
                        Return $"Overlapt met {ander.TijdTekst} {ander.ProjectId}".Trim() & "."
                    End If
                Next
            Next
            Return ""
        End Function

        Private Shared Async Function VergrendeldAsync(c As SqlConnection, tx As SqlTransaction, d As Date) As Task(Of Boolean)
            ' A month counts as locked only when its erp_loonmaand row exists with vergrendeld =
            ' 1; months without a row are open.
            Return Await c.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM TALTENIX.erp_loonmaand WHERE jaar = @j AND maand = @m AND vergrendeld = 1",
                                                          New With {.j = d.Year, .m = d.Month}, tx) > 0
        End Function

        ''' <summary>
        ''' Rates for one write, filled by Dapper from the column aliases in SchrijfAsync's query.
        ''' </summary>
        Private Class Tarief
            Public Bruto, Toeslag, Uurprijs, KmKost, KmVerkoop, FactorKost, FactorVerkoop As Double
            Public Relatie As Integer
            Public Klant As String = ""
        End Class

        ''' <summary>
        ''' Rekent kost en verkoop van de lijn uit (UrenRegels) en bewaart ze: een nieuwe lijn met
        ''' het volgende volgnummer van de medewerker op die dag, een bestaande op haar volgnummer.
        ''' </summary>
        Private Async Function SchrijfAsync(c As SqlConnection, tx As SqlTransaction, l As UrenLijn) As Task(Of Integer)
            Dim uit = l.UrenUitTijden()
            ' Hours are recomputed from the times here too, so SchrijfAsync gives the same result
            ' whether or not the caller did it first. Example: times covering 8.5 h with Pauze 0.5
            ' store 8.
            If uit.HasValue Then l.Uren = Math.Max(0, Math.Round(uit.Value - l.Pauze, 2))
            ' The employee row drives the query. Labour code, project and relation are
            ' left-joined, so an unknown code gives factors of 0 and a line without a project
            ' gives customer 0 and an empty name. The transport code picks the km rate pair: 1
            ' driver, 2 passenger, 3 own car, 5 driver_wop, any other 0.
            Dim t = Await c.QueryFirstOrDefaultAsync(Of Tarief)($"
SELECT CAST(ISNULL(e.grossWage, 0) AS float) AS Bruto, CAST(ISNULL(e.addition, 0) AS float) AS Toeslag, CAST(ISNULL(e.salesPrice, 0) AS float) AS Uurprijs,
       CAST(CASE @vervoer WHEN 1 THEN ISNULL(e.driver_cp, 0) WHEN 2 THEN ISNULL(e.passenger_cp, 0) WHEN 3 THEN ISNULL(e.owncar_cp, 0) WHEN 5 THEN ISNULL(e.driver_wop_cp, 0) ELSE 0 END AS float) AS KmKost,
       CAST(CASE @vervoer WHEN 1 THEN ISNULL(e.driver_sp, 0) WHEN 2 THEN ISNULL(e.passenger_sp, 0) WHEN 3 THEN ISNULL(e.owncar_sp, 0) WHEN 5 THEN ISNULL(e.driver_wop_sp, 0) ELSE 0 END AS float) AS KmVerkoop,
       CAST(ISNULL(lt.factor_costprice, 0) AS float) AS FactorKost, CAST(ISNULL(lt.factor_salesprice, 0) AS float) AS FactorVerkoop,
       ISNULL(p.relation_id, 0) AS Relatie, ISNULL(COALESCE(r.name, p.name), N'') AS Klant
FROM TALTENIX.employee AS e LEFT JOIN {_db.SchemaPrefix}labor_type AS lt ON lt.id = @looncode
LEFT JOIN TALTENIX.project AS p ON p.id = @project LEFT JOIN TALTENIX.relation AS r ON r.id = p.relation_id
WHERE e.id = @mw", New With {.vervoer = l.Vervoer, .looncode = l.Looncode, .project = l.ProjectId, .mw = l.MedewerkerId}, tx)
            ' Thrown rather than returned as text; the caller's transaction is then disposed
            ' without a commit, which rolls it back.
            If t Is Nothing Then Throw New InvalidOperationException($"Medewerker {l.MedewerkerId} bestaat niet.")
            l.Kostprijs = UrenRegels.Kost(t.Bruto, t.Toeslag, t.FactorKost)
            l.Verkoopprijs = UrenRegels.Verkoop(l.Factureren, l.Validatie, t.Uurprijs, t.FactorVerkoop)
            ' Totals are the unit price times hours, rounded to cents; for example, 35.5 × 7.5 h
            ' gives 266.25.
            l.TotaalKost = Math.Round(l.Kostprijs * l.Uren, 2)
            l.TotaalVerkoop = Math.Round(l.Verkoopprijs * l.Uren, 2)
            l.TotaalKmKost = Math.Round(t.KmKost * l.Km, 2)
            ' The km sales rate is used only when km are invoiced, but the km cost is always taken
            ' from the transport type.
            Dim kmVerkoop = If(l.KmFactureren, t.KmVerkoop, 0)
            If l.Volgnr = 0 Then
                ' A new line is numbered among that employee's lines for that day, inside the same
                ' transaction, so lines booked earlier in the same batch are counted.
                l.Volgnr = Await Nummering.MaxPlusEenAsync(c, tx, "TALTENIX.followup_labor_analytical", "seqnr", 1, "employee_id = @mw AND [date] = @d", New With {.mw = l.MedewerkerId, .d = l.Datum.Date})
            End If
            ' The description is cut to 255 characters, and a null document becomes an empty
            ' string.
            Dim p = New With {.d = l.Datum.Date, .mw = l.MedewerkerId, .nr = l.Volgnr, .project = l.ProjectId, .fase = l.Fase,
                .van1 = Tijd(l.Datum, l.Van1), .tot1 = Tijd(l.Datum, l.Tot1), .van2 = Tijd(l.Datum, l.Van2), .tot2 = Tijd(l.Datum, l.Tot2),
                .uren = l.Uren, .looncode = l.Looncode, .uurcode = l.Uurcode, .oms = Left(If(l.Omschrijving, ""), 255), .validatie = l.Validatie,
                .factureren = l.Factureren, .kmFactureren = l.KmFactureren, .km = l.Km, .vervoer = l.Vervoer,
                .kost = l.Kostprijs, .totKost = l.TotaalKost, .verkoop = l.Verkoopprijs, .totVerkoop = l.TotaalVerkoop,
                .kmKost = t.KmKost, .kmVerkoop = kmVerkoop, .totKmKost = l.TotaalKmKost, .totKmVerkoop = Math.Round(kmVerkoop * l.Km, 2),
                .relatie = t.Relatie, .klant = t.Klant, .bron = l.Bron, .document = If(l.Document, ""), .wie = Wie}
            ' The update runs first; when it touches no row, the same key is inserted. source and
            ' document_id are only written on insert, so editing a line keeps its origin.
            If Await c.ExecuteAsync("
UPDATE TALTENIX.followup_labor_analytical SET project_id = @project, project_stage = @fase, h_from_1 = @van1, h_to_1 = @tot1, h_from_2 = @van2, h_to_2 = @tot2,
    hours = @uren, labor_type = @looncode, labor_id = @uurcode, labor_descr = @oms, validation_type = @validatie, invoice = @factureren, km_invoice = @kmFactureren,
    distance = @km, transport_type = @vervoer, costprice = @kost, total_costprice = @totKost, salesprice = @verkoop, total_salesprice = @totVerkoop,
    transport_costprice = @kmKost, transport_salesprice = @kmVerkoop, total_transport_costprice = @totKmKost, total_transport_salesprice = @totKmVerkoop,
    relation_id = @relatie, name = @klant, ts_modif = GETDATE(), user_modif = @wie
WHERE employee_id = @mw AND [date] = @d AND seqnr = @nr", p, tx) = 0 Then
                ' New lines start unbilled and not approved, document_date is the line's own date,
                ' and entry_date is today.
                Await c.ExecuteAsync("
INSERT INTO TALTENIX.followup_labor_analytical ([date], employee_id, seqnr, project_id, project_stage, h_from_1, h_to_1, h_from_2, h_to_2, hours, labor_type, labor_id,
    labor_descr, validation_type, invoice, km_invoice, distance, transport_type, costprice, total_costprice, salesprice, total_salesprice,
    transport_costprice, transport_salesprice, total_transport_costprice, total_transport_salesprice, relation_id, name, source, document_id, document_date,
    entry_date, [type], fl_booked_to_invoice, transfer_invoice_id, fl_KM_booked_to_invoice, transfer_km_invoice_id, fl_approved, ts_crea, user_crea, ts_modif, user_modif)
VALUES (@d, @mw, @nr, @project, @fase, @van1, @tot1, @van2, @tot2, @uren, @looncode, @uurcode, @oms, @validatie, @factureren, @kmFactureren, @km, @vervoer,
    @kost, @totKost, @verkoop, @totVerkoop, @kmKost, @kmVerkoop, @totKmKost, @totKmVerkoop, @relatie, @klant, @bron, @document, @d,
    CAST(GETDATE() AS date), 0, 0, N'', 0, N'', 0, GETDATE(), @wie, GETDATE(), @wie)", p, tx)
            End If
            Return l.Volgnr
        End Function

        ''' <summary>Controleert en bewaart lijnen binnen een transactie; geeft de eerste fout terug, of "".</summary>
        Private Async Function BoekInAsync(c As SqlConnection, tx As SqlTransaction, lijnen As IEnumerable(Of UrenLijn)) As Task(Of String)
            ' Processing stops at the first failing line; lines already written stay in the
            ' transaction until the caller commits or drops it.
            For Each l In lijnen
                Dim uit = l.UrenUitTijden()
                If uit.HasValue Then l.Uren = Math.Max(0, Math.Round(uit.Value - l.Pauze, 2))
                Dim fout = Await ControleerAsync(c, tx, l)
                If fout <> "" Then
                    Dim naam = Await c.ExecuteScalarAsync(Of String)("SELECT name FROM TALTENIX.employee WHERE id = @id", New With {.id = l.MedewerkerId}, tx)
                    ' The failing line is named by employee and day; TrimStart drops the leading
                    ' space when the employee has no name.
                    Return $"{If(naam, "").Trim()} {l.Datum:dd/MM}: ".TrimStart() & fout
                End If
                Await SchrijfAsync(c, tx, l)
            Next
            Return ""
        End Function

        ''' <summary>Bewaart een reeks lijnen in één transactie; de eerste fout draait alles terug.</summary>
        Private Async Function BoekLijnenAsync(c As SqlConnection, lijnen As IEnumerable(Of UrenLijn)) As Task(Of (Aantal As Integer, Fout As String))
            ' The lines are listed once so the count returned matches what was written.
            Dim lijst = lijnen.ToList()
            Using tx = c.BeginTransaction()
                Dim fout = Await BoekInAsync(c, tx, lijst)
                ' Returning without Commit leaves the transaction to be disposed, which rolls back
                ' every line already written in it: the batch is all or nothing.
                If fout <> "" Then Return (0, fout)
                tx.Commit()
                Return (lijst.Count, "")
            End Using
        End Function

#End Region

#Region "Uren ingeven"

        ''' <summary>
        ''' Employees, hour codes and phases come back as three result sets, read in this order.
        ''' Missing or 0 default_transport becomes 4. An hour code's name is ref, else call_id,
        ''' followed by its description. Phases are the entries of code group 29.
        ''' </summary>
        Public Async Function KeuzesAsync() As Task(Of UrenKeuzes) Implements IUren.KeuzesAsync
            Using c = Await OpenAsync(), m = Await c.QueryMultipleAsync($"
SELECT e.id AS Id, LTRIM(RTRIM(e.name)) AS Naam, ISNULL(e.call_id, N'') AS Code, ISNULL(NULLIF(e.default_transport, 0), 4) AS StandaardVervoer
FROM TALTENIX.employee AS e WHERE {Actief} ORDER BY e.name;
SELECT id AS Id, LTRIM(RTRIM(ISNULL(NULLIF(ref, N''), ISNULL(call_id, N'')) + N' ' + ISNULL(descr_l1, N''))) AS Naam FROM TALTENIX.labor ORDER BY descr_l1;
SELECT value AS Id, LTRIM(RTRIM(descr_l1)) AS Naam FROM {_db.SchemaPrefix}code WHERE code = 29 AND ISNULL(descr_l1, N'') <> N'' ORDER BY value;")
                Dim k As New UrenKeuzes With {.Medewerkers = (Await m.ReadAsync(Of Medewerker)()).ToList(),
                    .Uurcodes = (Await m.ReadAsync(Of Keuze)()).ToList(), .Fases = (Await m.ReadAsync(Of Keuze)()).ToList()}
                ' All three result sets are read before these extra queries run on the same
                ' connection.
                k.Looncodes = Await LooncodesAsync(c)
                k.Ploegen = Await PloegenAsync(c)
                Return k
            End Using
        End Function

        ''' <summary>
        ''' The search text is trimmed and used three ways: exact id, id prefix, or substring of
        ''' description or customer. An empty search makes the prefix "%", which matches every
        ''' project, so the first max rows are returned.
        ''' </summary>
        Public Async Function ProjectenAsync(zoek As String, Optional max As Integer = 30) As Task(Of List(Of ProjectKeuze)) Implements IUren.ProjectenAsync
            zoek = If(zoek, "").Trim()
            Using c = Await OpenAsync()
                ' Ranking is exact id first, then id prefix, then the rest; within each rank
                ' active projects come first, then newer ids by descending id.
                Return (Await c.QueryAsync(Of ProjectKeuze)("
SELECT TOP (@max) p.id AS Id, ISNULL(p.descr, N'') AS Naam, ISNULL(COALESCE(r.name, p.name), N'') AS Klant,
       CAST(ISNULL(p.fl_active, 0) AS bit) AS Actief, CAST(ISNULL(p.fl_locked, 0) AS bit) AS Vergrendeld
FROM TALTENIX.project AS p LEFT JOIN TALTENIX.relation AS r ON r.id = p.relation_id
WHERE p.id LIKE @begin OR p.descr LIKE @patroon OR COALESCE(r.name, p.name) LIKE @patroon
ORDER BY CASE WHEN p.id = @zoek THEN 0 WHEN p.id LIKE @begin THEN 1 ELSE 2 END, CAST(ISNULL(p.fl_active, 0) AS int) DESC, p.id DESC",
                    New With {.max = max, .zoek = zoek, .begin = zoek & "%", .patroon = "%" & zoek & "%"})).ToList()
            End Using
        End Function

        Public Async Function ProjectStandaardAsync(projectId As String) As Task(Of ProjectStandaard) Implements IUren.ProjectStandaardAsync
            ' The project's standard values for labour (art_type 2) go first; the distance comes from the project.
            Using c = Await OpenAsync()
                ' The left join still returns the project's distance when it has no standard
                ' values. KmFactureren takes the same invoice_hours value as Factureren. An
                ' unknown project gives a new ProjectStandaard.
                Return If(Await c.QueryFirstOrDefaultAsync(Of ProjectStandaard)("
SELECT TOP (1) ISNULL(s.validationtype, 0) AS Validatie, CAST(ISNULL(s.invoice_hours, 0) AS bit) AS Factureren, CAST(ISNULL(s.invoice_hours, 0) AS bit) AS KmFactureren,
       ISNULL(s.project_stage, 0) AS Fase, CAST(ISNULL(p.distance, 0) AS float) AS Km
FROM TALTENIX.project AS p LEFT JOIN TALTENIX.followup_cost_standardvalues AS s ON s.project_id = p.id
WHERE p.id = @projectId ORDER BY CASE WHEN s.art_type = 2 THEN 0 ELSE 1 END", New With {projectId}), New ProjectStandaard)
            End Using
        End Function

        Public Async Function WeekAsync(medewerkerId As Integer, maandag As Date) As Task(Of UrenWeek) Implements IUren.WeekAsync
            ' Any date is moved to its Monday, and the range runs to the next Monday, exclusive.
            maandag = UrenRegels.Maandag(maandag)
            Using c = Await OpenAsync()
                Return New UrenWeek With {.MedewerkerId = medewerkerId, .Maandag = maandag,
                    .Lijnen = Await LijnenAsync(c, "l.employee_id = @mw AND l.[date] >= @van AND l.[date] < @tot", New With {.mw = medewerkerId, .van = maandag, .tot = maandag.AddDays(7)})}
            End Using
        End Function

        ''' <summary>
        ''' Order matters: existence and fixed state first, then hours from times, then
        ''' ControleerAsync, then SchrijfAsync, all in one transaction that is committed only at the
        ''' end.
        ''' </summary>
        Public Async Function BewaarAsync(l As UrenLijn) As Task(Of (volgnr As Integer, Fout As String)) Implements IUren.BewaarAsync
            l.Datum = l.Datum.Date
            Using c = Await OpenAsync(), tx = c.BeginTransaction()
                ' An edit must target a line that still exists and is not fixed (work order,
                ' invoiced or approved); new lines with Volgnr 0 skip this check.
                If l.Volgnr <> 0 AndAlso Await c.ExecuteScalarAsync(Of Integer)($"SELECT COUNT(*) FROM TALTENIX.followup_labor_analytical AS l WHERE l.employee_id = @mw AND l.[date] = @d AND l.seqnr = @nr AND NOT {Vast}",
                                                                              New With {.mw = l.MedewerkerId, .d = l.Datum, .nr = l.Volgnr}, tx) = 0 Then
                    Return (0, "Deze lijn bestaat niet meer of ligt vast (werkbon, gefactureerd of afgesloten).")
                End If
                Dim uit = l.UrenUitTijden()
                If uit.HasValue Then l.Uren = Math.Max(0, Math.Round(uit.Value - l.Pauze, 2))
                Dim fout = Await ControleerAsync(c, tx, l)
                If fout <> "" Then Return (0, fout)
                ' Only new lines are marked as typed in; an edit keeps its source because
                ' SchrijfAsync's update does not write source.
                If l.Volgnr = 0 Then l.Bron = BronIngave
                Dim nr = Await SchrijfAsync(c, tx, l)
                tx.Commit()
                Return (nr, "")
            End Using
        End Function

        ''' <summary>
        ''' The month lock is checked first. The delete itself skips fixed lines, so 0 rows covers
        ''' both a missing line and a fixed one, with one message for both.
        ''' </summary>
        Public Async Function VerwijderAsync(medewerkerId As Integer, datum As Date, volgnr As Integer) As Task(Of String) Implements IUren.VerwijderAsync
            Using c = Await OpenAsync()
                If Await VergrendeldAsync(c, Nothing, datum) Then Return $"{datum:MM/yyyy} is vergrendeld voor de loonexport."
                Dim n = Await c.ExecuteAsync($"DELETE l FROM TALTENIX.followup_labor_analytical AS l WHERE l.employee_id = @mw AND l.[date] = @d AND l.seqnr = @nr AND NOT {Vast}",
                                             New With {.mw = medewerkerId, .d = datum.Date, .nr = volgnr})
                Return If(n = 0, "Deze lijn bestaat niet meer of ligt vast (werkbon, gefactureerd of afgesloten).", "")
            End Using
        End Function

        ''' <summary>
        ''' Lines from work orders are not copied. The copies become new typed-in lines with no
        ''' document and no billing or approval. They go through BoekLijnenAsync, so one conflict on
        ''' the target day, such as an overlap, cancels the whole copy.
        ''' </summary>
        Public Async Function KopieerDagAsync(medewerkerId As Integer, van As Date, naar As Date) As Task(Of (Aantal As Integer, fout As String)) Implements IUren.KopieerDagAsync
            If van.Date = naar.Date Then Return (0, "Kies een andere dag om naar te kopiëren.")
            Using c = Await OpenAsync()
                ' Work-order lines stay on their own day.
                Dim lijnen = (Await LijnenAsync(c, "l.employee_id = @mw AND l.[date] = @d AND ISNULL(l.source, 0) <> 7", New With {.mw = medewerkerId, .d = van.Date})).
                    Select(Function(l)
                               Dim k = l.Kopie()
                               k.Datum = naar.Date : k.Volgnr = 0 : k.Bron = BronIngave : k.Document = "" : k.Afgesloten = False : k.Gefactureerd = False
                               Return k
                           End Function).ToList()
                If lijnen.Count = 0 Then Return (0, $"Geen lijnen om te kopiëren op {van:dd/MM}.")
                Dim r = Await BoekLijnenAsync(c, lijnen)
                Return (r.Aantal, r.Fout)
            End Using
        End Function

        ''' <summary>
        ''' Makes the cross product of distinct employees and distinct days; for example, 3
        ''' employees and 2 days give 6 new lines, all booked or none.
        ''' </summary>
        Public Async Function PloegAsync(sjabloon As UrenLijn, medewerkers As IEnumerable(Of Integer), dagen As IEnumerable(Of Date)) As Task(Of (aangemaakt As Integer, Fout As String)) Implements IUren.PloegAsync
            Dim lijnen = (From mw In medewerkers.Distinct() From d In dagen.Select(Function(x) x.Date).Distinct()
                          Select MaakKopie(sjabloon, mw, d)).ToList()
            If lijnen.Count = 0 Then Return (0, "Kies minstens één medewerker en één dag.")
            Using c = Await OpenAsync()
                Return Await BoekLijnenAsync(c, lijnen)
            End Using
        End Function

        ''' <summary>
        ''' Only employee, date, number and source are changed; every other field, including the
        ''' document, comes from the template.
        ''' </summary>
        Private Shared Function MaakKopie(l As UrenLijn, mw As Integer, d As Date) As UrenLijn
            Dim k = l.Kopie()
            k.MedewerkerId = mw : k.Datum = d : k.Volgnr = 0 : k.Bron = BronIngave
            Return k
        End Function

        ''' <summary>
        ''' Sets or clears the approved flag on all the employee's lines in the Monday-to-Sunday
        ''' week; it does not check the payroll lock. An empty week is an error only when closing;
        ''' reopening it returns "".
        ''' </summary>
        Public Async Function AfsluitenAsync(medewerkerId As Integer, maandag As Date, afsluiten As Boolean) As Task(Of String) Implements IUren.AfsluitenAsync
            maandag = UrenRegels.Maandag(maandag)
            Using c = Await OpenAsync()
                Dim n = Await c.ExecuteAsync("
UPDATE TALTENIX.followup_labor_analytical SET fl_approved = @a, ts_modif = GETDATE(), user_modif = @wie
WHERE employee_id = @mw AND [date] >= @van AND [date] < @tot",
                    New With {.a = If(afsluiten, 1, 0), .wie = Wie, .mw = medewerkerId, .van = maandag, .tot = maandag.AddDays(7)})
                Return If(n = 0 AndAlso afsluiten, "Geen uren in deze week.", "")
            End Using
        End Function

        ''' <summary>
        ''' Covers every active employee, including those without lines; lines of employees not in
        ''' that list are ignored.
        ''' </summary>
        Public Async Function WeekoverzichtAsync(maandag As Date) As Task(Of List(Of WeekStand)) Implements IUren.WeekoverzichtAsync
            maandag = UrenRegels.Maandag(maandag)
            Dim feest = Feestdagen(maandag, maandag.AddDays(6))
            Using c = Await OpenAsync()
                Dim mensen = Await MedewerkerLijstAsync(c)
                Dim lijnen = Await c.QueryAsync(Of (Integer, Date, Double, Boolean))("
SELECT employee_id, CAST([date] AS date), CAST(ISNULL(hours, 0) AS float), CAST(ISNULL(fl_approved, 0) AS bit)
FROM TALTENIX.followup_labor_analytical WHERE [date] >= @van AND [date] < @tot", New With {.van = maandag, .tot = maandag.AddDays(7)})
                Dim perMw = lijnen.ToLookup(Function(x) x.Item1)
                Return mensen.Select(Function(m)
                                         Dim eigen = perMw(m.Id).ToList()
                                         Dim s As New WeekStand With {.MedewerkerId = m.Id, .Naam = m.Naam,
                                             .Afgesloten = eigen.Count > 0 AndAlso eigen.All(Function(x) x.Item4)}
                                         For i = 0 To 6
                                             Dim d = maandag.AddDays(i)
                                             s.PerDag(i) = eigen.Where(Function(x) x.Item2 = d).Sum(Function(x) x.Item3)
                                             ' Missing days count Monday to Friday, up to and
                                             ' including today, that are not holidays and have no
                                             ' line at all. Example: viewed on a Wednesday with
                                             ' only a Monday line and no holiday, Tuesday and
                                             ' Wednesday give Ontbrekend 2.
                                             If i < 5 AndAlso d <= Date.Today AndAlso Not feest.ContainsKey(d) AndAlso Not eigen.Any(Function(x) x.Item2 = d) Then s.Ontbrekend += 1
                                         Next
                                         Return s
                                     End Function).ToList()
            End Using
        End Function

#End Region

    End Class

End Namespace
