' Reads and writes tasks in the TALTENIX.ticket table with Dapper over connections from
' TaltenixDatabase, which also supplies the schema prefix for the code and user tables. LijstAsync
' and HaalAsync share one SELECT from Kolommen, and MijnAantalAsync reuses LijstAsync. BewaarAsync
' does its work in a transaction: it picks a number for a new ticket, saves the description and
' memo through Teksten, copies relation, project and user names into the ticket row, and then
' inserts or updates that row. AfwerkenAsync and NaarWerkbonAsync change only the status, finished
' and transfer fields. Wie is written to every change as the user name.
Imports PrivoNix.Data.Documenten
Imports PrivoNix.Documenten
Imports PrivoNix.Relaties
Imports PrivoNix.Taken
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Taken

    ''' <summary>Taken uit TALTENIX.ticket; de elektronische versie van de plakreep.</summary>
    Public Class SqlTaken
        Implements ITaken

        ''' <summary>
        ''' Keys into the code table. Each one picks a lookup list: category, priority or status.
        ''' The same keys are used by the Kolommen joins and by KeuzesAsync.
        ''' </summary>
        Private Const CodeCategorie As Integer = 75
        Private Const CodePrioriteit As Integer = 76
        Private Const CodeStatus As Integer = 77

        ' Standaard-slaginstelling van TALTENIX.ticket.
        Private Const StatusBezig As Integer = 2
        ''' <summary>
        ''' Status values are compared against and written to t.status. A ticket counts as finished
        ''' when fl_finished is set or when its status equals StatusAfgewerkt, so both checks have
        ''' to agree everywhere.
        ''' </summary>
        Private Const StatusAfgewerkt As Integer = 3

        ''' <summary>
        ''' This transfer_type value marks a ticket that has been linked to a work order. When
        ''' transfer_type is non-zero, Kolommen reads Werkbon from transfer_id.
        ''' </summary>
        Private Const DoorgeboektNaarWerkbon As Integer = 9

        Private ReadOnly _db As TaltenixDatabase
        ''' <summary>
        ''' An empty value makes Wie fall back to the database user.
        ''' </summary>
        Public Property GebruikerNaam As String = ""

        Public Sub New(db As TaltenixDatabase)
            _db = db
        End Sub

        ''' <summary>
        ''' Returns the name stored in user_crea and user_modif, cut to 15 characters. For example,
        ''' a 20-character name keeps only its first 15 characters. LijstAsync compares user_crea
        ''' against names cut to that same length.
        ''' </summary>
        Private ReadOnly Property Wie As String
            Get
                Dim w As String = If(GebruikerNaam = "", If(_db.Gebruiker, ""), GebruikerNaam)
                Return If(w.Length <= 15, w, w.Substring(0, 15))
            End Get
        End Property

        ''' <summary>
        ''' Builds the shared SELECT with aliases that match the Taak properties. Callers append
        ''' their own WHERE clause. Any date_end at or before 1900-01-01 comes back as a Nothing
        ''' Einddatum. The text joins apply only when the reference is non-zero, and Actief defaults
        ''' to true when fl_active is NULL.
        ''' </summary>
        Private ReadOnly Property Kolommen As String
            Get
                Return $"
SELECT t.id AS Id, CAST(ISNULL(t.[date], GETDATE()) AS date) AS Datum, CASE WHEN t.date_end > '19000101' THEN CAST(t.date_end AS date) END AS Einddatum,
       ISNULL(CAST(w.txt AS nvarchar(max)), N'') AS Omschrijving, ISNULL(CAST(r.txt AS nvarchar(max)), N'') AS Memo,
       ISNULL(t.relation_id, 0) AS RelatieId, ISNULL(t.name, N'') AS Klant, ISNULL(t.project_id, N'') AS ProjectId, ISNULL(t.project_name, N'') AS ProjectNaam,
       ISNULL(t.dossier_id, N'') AS DossierId, ISNULL(t.estimate_id, N'') AS OfferteId, ISNULL(t.maintenance_id, N'') AS OnderhoudId,
       CASE WHEN ISNULL(t.transfer_type, 0) <> 0 THEN ISNULL(t.transfer_id, N'') ELSE ISNULL(t.workdoc_id, N'') END AS Werkbon,
       ISNULL(t.resource_1, N'') AS Medewerker1, ISNULL(t.resource_2, N'') AS Medewerker2, ISNULL(t.intern_id, 0) AS InternId, ISNULL(t.intern_name, N'') AS InternNaam,
       ISNULL(t.status, 0) AS Status, ISNULL(cs.descr_l1, N'') AS StatusTekst, ISNULL(t.priority, 0) AS Prioriteit, ISNULL(cp.descr_l1, N'') AS PrioriteitTekst,
       ISNULL(t.category, 0) AS Categorie, ISNULL(cc.descr_l1, N'') AS CategorieTekst,
       CAST(ISNULL(t.fl_followup, 0) AS bit) AS Opvolgen, CAST(ISNULL(t.fl_finished, 0) AS bit) AS Afgewerkt, CAST(ISNULL(t.fl_active, 1) AS bit) AS Actief,
       CAST(ISNULL(t.tp_intern, 0) AS bit) AS Intern, ISNULL(t.user_crea, N'') AS AangemaaktDoor, t.ts_crea AS AangemaaktOp, t.ts_modif AS GewijzigdOp
FROM TALTENIX.ticket AS t
LEFT JOIN TALTENIX.txt AS w ON w.txt_id = t.workdescr AND ISNULL(t.workdescr, 0) <> 0
LEFT JOIN TALTENIX.txt AS r ON r.txt_id = t.remark AND ISNULL(t.remark, 0) <> 0
LEFT JOIN {_db.SchemaPrefix}code AS cs ON cs.code = {CodeStatus} AND cs.value = t.status
LEFT JOIN {_db.SchemaPrefix}code AS cp ON cp.code = {CodePrioriteit} AND cp.value = t.priority
LEFT JOIN {_db.SchemaPrefix}code AS cc ON cc.code = {CodeCategorie} AND cc.value = t.category"
            End Get
        End Property

        ''' <summary>
        ''' Treats Nothing as empty, trims, cuts to n characters and trims again. For example, "
        ''' Jan Peeters " with n = 5 becomes "Jan P" and then, after the second trim, "Jan".
        ''' </summary>
        Private Shared Function Kort(s As String, n As Integer) As String
            s = If(s, "").Trim()
            Return If(s.Length <= n, s, s.Substring(0, n).Trim())
        End Function

        ''' <summary>
        ''' Holds relation fields that BewaarAsync copies into the ticket row as a snapshot.
        ''' </summary>
        Private Class RelatieRij
            Public Property Naam As String
            Public Property Straat As String
            Public Property Postcode As String
            Public Property Gemeente As String
            Public Property Land As Integer
            Public Property Tel As String
            Public Property Email As String
            Public Property Ref As String
            Public Property Taal As Integer
        End Class

        ''' <summary>
        ''' Loads the three lookup lists in one query and splits them in memory by code. Entries
        ''' with an empty description are left out. It also loads the users who can be picked.
        ''' </summary>
        Public Async Function KeuzesAsync() As Task(Of TaakKeuzes) Implements ITaken.KeuzesAsync
            Using c = Await _db.OpenAsync()
                Dim alle = (Await c.QueryAsync(Of (Integer, Integer, String))(
                    $"SELECT code, value, LTRIM(RTRIM(ISNULL(descr_l1, N''))) FROM {_db.SchemaPrefix}code " &
                    $"WHERE code IN ({CodeCategorie}, {CodePrioriteit}, {CodeStatus}) AND ISNULL(descr_l1, N'') <> N'' " &
                    "ORDER BY code, value")).ToList()

                ' Returns one list per code. Because the query sorted by code and then value, each
                ' list is already in value order.
                Dim lijsten = Function(code As Integer) As List(Of Keuze)
                                  Return alle.Where(Function(x) x.Item1 = code).
                                              Select(Function(x) New Keuze With {.Waarde = x.Item2, .Tekst = x.Item3}).ToList()
                              End Function

                ' De gebruikers gokt men niet; ze komen uit de registratie zelf.
                Dim gebruikers = (Await c.QueryAsync(Of TaakGebruiker)($"
SELECT u.id AS Id, LTRIM(RTRIM(ISNULL(NULLIF(u.name, N''), u.login))) AS Naam, LTRIM(RTRIM(ISNULL(u.login, N''))) AS Login, ISNULL(u.email, N'') AS Email,
       ISNULL(TRY_CAST(s.setting_value AS int), 0) AS WerknemerId
FROM {_db.SchemaPrefix}[user] AS u
LEFT JOIN TALTENIX.settings AS s ON s.setting_key = N'PrivoNix\Gebruiker\' + CAST(u.id AS nvarchar(10)) + N'\Werknemer'
WHERE ISNULL(u.[group], 0) = 0 AND ISNULL(u.fl_active, 1) <> 0 AND ISNULL(u.login, N'') <> N''
ORDER BY 2")).ToList()

                ' The gebruikers query returns real users only: rows that are not groups, are
                ' active and have a login. Naam falls back to the login when no name is set.
                ' WerknemerId comes from a per-user settings key and is 0 when that setting is
                ' missing or not an integer. ORDER BY 2 sorts on Naam.
                Return New TaakKeuzes With {.Statussen = lijsten(CodeStatus), .Prioriteiten = lijsten(CodePrioriteit),
                                            .Categorieen = lijsten(CodeCategorie), .Gebruikers = gebruikers}
            End Using
        End Function

        ''' <summary>
        ''' Matches tickets assigned to the user, either through intern_id or because resource_1 or
        ''' resource_2 equals the user's name or login. Both values are cut to 25 characters by
        ''' LijstAsync.
        ''' </summary>
        Const VanMij As String = "(t.intern_id = @ikId OR LTRIM(RTRIM(ISNULL(t.resource_1, N''))) IN (@ikNaam25, @ikLogin) OR LTRIM(RTRIM(ISNULL(t.resource_2, N''))) IN (@ikNaam25, @ikLogin))"

        Public Async Function LijstAsync(filter As TaakFilter, ikId As Integer, ikNaam As String, ikLogin As String) As Task(Of List(Of Taak)) Implements ITaken.LijstAsync
            ' A Nothing filter becomes a fresh TaakFilter with its default settings.
            filter = If(filter, New TaakFilter())
            ' Inactive tickets are always excluded, whatever the filter says.
            Dim wheres As New List(Of String) From {"ISNULL(t.fl_active, 1) <> 0"}
            Select Case filter.Wie
                Case TaakWie.Mij : wheres.Add(VanMij)
                Case TaakWie.Gemaakt : wheres.Add("LTRIM(RTRIM(ISNULL(t.user_crea, N''))) IN (@ikNaam15, @ikLogin15)")
            End Select
            ' Open and Klaar are exact complements: not finished with a status other than
            ' StatusAfgewerkt, versus finished or at that status. Any other Staat adds no
            ' condition.
            Select Case filter.Staat
                Case TaakStaat.Open : wheres.Add($"ISNULL(t.fl_finished, 0) = 0 AND ISNULL(t.status, 0) <> {StatusAfgewerkt}")
                Case TaakStaat.Klaar : wheres.Add($"(ISNULL(t.fl_finished, 0) <> 0 OR ISNULL(t.status, 0) = {StatusAfgewerkt})")
            End Select
            ' In Visual Basic, comparing Nothing with "" gives equality, so a Nothing ProjectId
            ' adds no project filter.
            If filter.ProjectId <> "" Then wheres.Add("t.project_id = @project")
            Dim zoek As String = If(filter.Tekst, "").Trim()
            ' Searches several ticket columns and the work description text. The w alias is
            ' available because the conditions are placed inside the Kolommen SELECT.
            If zoek <> "" Then wheres.Add("(t.id LIKE @zoek OR t.name LIKE @zoek OR t.project_id LIKE @zoek OR t.project_name LIKE @zoek OR " &
                                          "t.resource_1 LIKE @zoek OR t.intern_name LIKE @zoek OR CAST(w.txt AS nvarchar(max)) LIKE @zoek)")
            ' The 15-character variants match user_crea, which Wie cut to 15. In the search term,
            ' "[" is escaped first, so the brackets added by later replacements are not escaped a
            ' second time. For example, "50%_a" becomes "%50[%][_]a%".
            Dim p = New With {.ikId = ikId, .ikNaam25 = Kort(ikNaam, 25), .ikLogin = Kort(ikLogin, 25), .ikNaam15 = Kort(ikNaam, 15),
                              .ikLogin15 = Kort(ikLogin, 15), .project = filter.ProjectId, .zoek = "%" & zoek.Replace("[", "[[]").Replace("%", "[%]").Replace("_", "[_]") & "%"}
            Using c = Await _db.OpenAsync()
                ' Wrapping the query as x allows TOP (500) and ordering by the aliases. Unfinished
                ' tickets that have a due date come first, earliest due first. They are followed
                ' by higher priority and then the newest created.
                Return (Await c.QueryAsync(Of Taak)($"
SELECT TOP (500) x.* FROM ({Kolommen} WHERE {String.Join(" AND ", wheres)}) AS x
ORDER BY CASE WHEN x.Afgewerkt = 0 AND x.Einddatum IS NOT NULL THEN 0 ELSE 1 END, x.Einddatum, x.Prioriteit DESC, x.AangemaaktOp DESC",
                    p)).ToList()
            End Using
        End Function

        ''' <summary>
        ''' Returns Nothing when no ticket has this id.
        ''' </summary>
        Public Async Function HaalAsync(id As String) As Task(Of Taak) Implements ITaken.HaalAsync
            Using c = Await _db.OpenAsync()
                Return Await c.QueryFirstOrDefaultAsync(Of Taak)($"{Kolommen} WHERE t.id = @id", New With {.id = id})
            End Using
        End Function

        ''' <summary>
        ''' Saves a new ticket when Id is empty, and otherwise updates the existing one. It returns
        ''' the number, or an error message in Fout.
        ''' </summary>
        Public Async Function BewaarAsync(t As Taak) As Task(Of DocumentResultaat) Implements ITaken.BewaarAsync
            If String.IsNullOrWhiteSpace(t.Omschrijving) Then _
                Return New DocumentResultaat With {.Nummer = t.Id, .Fout = "Schrijf wat er moet gebeuren."}
            Dim nieuw As Boolean = t.Id = ""

            ' Each attempt opens its own connection and transaction. Only a duplicate-key error on
            ' a new ticket, before the fifth attempt, leads to another try.
            For poging = 1 To 5
                Using c = Await _db.OpenAsync()
                    Using tx = c.BeginTransaction()
                        Try
                            Dim nummer As String = t.Id
                            If nieuw Then
                                ' UPDLOCK with HOLDLOCK keeps other transactions from taking the
                                ' same MAX(id) until this one ends.
                                Dim laatste = Await c.ExecuteScalarAsync(Of String)("SELECT MAX(id) FROM TALTENIX.ticket WITH (UPDLOCK, HOLDLOCK)", Nothing, tx)
                                nummer = DocumentNummer.Volgende(laatste, Date.MinValue)
                            End If

                            ' De Omschrijving en Memo zijn hoofd-txt-ref1's, geen losse kolommen.
                            Dim bestaand = If(nieuw, Nothing, Await c.QueryFirstOrDefaultAsync(Of (Workdescr As Integer, Remark As Integer)) _
                                ("SELECT ISNULL(workdescr, 0), ISNULL(remark, 0) FROM TALTENIX.ticket WITH (UPDLOCK) WHERE id = @nummer", New With {.nummer = nummer}, tx))
                            ' For a new ticket, bestaand is the default tuple, so 0 is passed as
                            ' both existing text references. For an existing ticket, the
                            ' references are read under UPDLOCK inside the same transaction.
                            Dim workdescr = Await Teksten.BewaarAsync(c, tx, bestaand.Workdescr, t.Omschrijving.Trim(), Wie)
                            Dim remark = Await Teksten.BewaarAsync(c, tx, bestaand.Remark, If(t.Memo, "").Trim(), Wie)

                            Dim relatie As RelatieRij = Nothing
                            ' The parameter binds as @RelatieId even though the property is
                            ' spelled relatieId, because Dapper matches names without regard to
                            ' case. If no relation is found, relatie stays Nothing and the fields
                            ' below fall back.
                            If t.RelatieId <> 0 Then _
                                relatie = Await c.QueryFirstOrDefaultAsync(Of RelatieRij)(
                                    vbLf & "SELECT LTRIM(RTRIM(ISNULL(name, N''))) AS Naam, ISNULL(street, N'') AS Straat, ISNULL(zipcode, N'') AS Postcode, ISNULL(city, N'') AS Gemeente," &
                                    vbLf & "       ISNULL(country, 0) AS Land, ISNULL(tel1, N'') AS Tel, ISNULL(email, N'') AS Email, ISNULL(ref, N'') AS Ref, ISNULL(language, 1) AS Taal" &
                                    vbLf & "FROM TALTENIX.relation WHERE id = @RelatieId", New With {.relatieId = t.RelatieId}, tx)

                            ' The project name is looked up fresh, cut to 100 characters, and is
                            ' empty when the project does not exist.
                            Dim project As String = If(t.ProjectId = "", "", If(Await c.ExecuteScalarAsync(Of String)("SELECT LEFT(ISNULL(name, N''), 100) FROM TALTENIX.project WHERE id = @ProjectId", New With {.projectId = t.ProjectId}, tx), ""))
                            ' The internal name is the user's name, or the login when the name is
                            ' empty, cut to 50 characters.
                            Dim intern As String = If(t.InternId = 0, "", If(Await c.ExecuteScalarAsync(Of String)(
                                $"SELECT LEFT(LTRIM(RTRIM(ISNULL(NULLIF(name, N''), login))), 50) FROM {_db.SchemaPrefix}[user] WHERE id = @InternId",
                                New With {.InternId = t.InternId}, tx), ""))
                            ' For example, Afgewerkt True with Status 0 stores status
                            ' StatusAfgewerkt, while Status 2 keeps 2 but still sets fl_finished.
                            Dim afgewerkt As Boolean = t.Afgewerkt OrElse t.Status = StatusAfgewerkt
                            ' Einde falls back to Datum. The name falls back to Klant when there
                            ' is no relation row. The klant and intern flags are always opposites:
                            ' klant needs a relation and must not be marked internal.
                            Dim param = New DynamicParameters(New With {.nummer = nummer, .datum = t.Datum.Date, .einde = If(t.Einddatum, t.Datum).Date,
                                        .werk = workdescr, .opm = remark, .relatie = t.RelatieId,
                                        .naam = If(relatie?.Naam, Kort(t.Klant, 200)), .straat = If(relatie?.Straat, ""), .postcode = If(relatie?.Postcode, ""),
                                        .gemeente = If(relatie?.Gemeente, ""), .land = If(relatie?.Land, 0), .tel = If(relatie?.Tel, ""), .email = If(relatie?.Email, ""),
                                        .relref = If(relatie?.Ref, ""), .taal = If(relatie?.Taal, 1), .project = Kort(t.ProjectId, 30), .projectNaam = project, .dossier = Kort(t.DossierId, 50),
                                        .offerte = Kort(t.OfferteId, 100), .onderhoud = Kort(t.OnderhoudId, 100), .werkbon = Kort(t.Werkbon, 30),
                                        .r1 = Kort(t.Medewerker1, 25), .r2 = Kort(t.Medewerker2, 25), .internId = t.InternId, .internNaam = intern,
                                        .status = If(afgewerkt AndAlso t.Status = 0, StatusAfgewerkt, t.Status), .prio = t.Prioriteit, .cat = t.Categorie,
                                        .opvolgen = t.Opvolgen, .afgewerkt = afgewerkt, .actief = t.Actief,
                                        .klant = (t.RelatieId <> 0 AndAlso Not t.Intern), .intern = (t.Intern OrElse t.RelatieId = 0),
                                        .wie = Wie})
                            ' A new row takes an empty Werkbon as NULL and fixes fl_statistics at
                            ' 1 and the supplier, other and currency columns at 0.
                            If nieuw Then
                                Await c.ExecuteAsync("
INSERT INTO TALTENIX.ticket (id, [date], date_end, workdescr, remark, relation_id, name, street, zipcode, city, country, tel, email, relation_ref, language,
    project_id, project_name, dossier_id, estimate_id, maintenance_id, workdoc_id, resource_1, resource_2, intern_id, intern_name, status, priority, category,
    fl_followup, fl_finished, fl_active, fl_statistics, tp_customer, tp_intern, tp_supplier, tp_other, currency, ts_crea, user_crea)
VALUES (@nummer, @datum, @einde, @werk, @opm, @relatie, @naam, @straat, @postcode, @gemeente, @land, @tel, @email, @relref, @taal,
    @project, @projectNaam, @dossier, @offerte, @onderhoud, NULLIF(@werkbon, N''), @r1, @r2, @internId, @internNaam, @status, @prio, @cat,
    @opvolgen, @afgewerkt, @actief, 1, @klant, @intern, 0, 0, 0, GETDATE(), @wie)", param, tx)
                            Else
                                ' The address columns are overwritten only when a relation is set.
                                ' Country, phone, email, language and the work order link stay as
                                ' they are on update.
                                Dim aantal = Await c.ExecuteAsync("
UPDATE TALTENIX.ticket SET [date] = @datum, date_end = @einde, workdescr = @werk, remark = @opm, relation_id = @relatie, name = @naam,
    street = CASE WHEN @relatie <> 0 THEN @straat ELSE street END, zipcode = CASE WHEN @relatie <> 0 THEN @postcode ELSE zipcode END,
    city = CASE WHEN @relatie <> 0 THEN @gemeente ELSE city END, project_id = @project, project_name = @projectNaam, dossier_id = @dossier,
    estimate_id = @offerte, maintenance_id = @onderhoud, resource_1 = @r1, resource_2 = @r2, intern_id = @internId, intern_name = @internNaam,
    status = @status, priority = @prio, category = @cat, fl_followup = @opvolgen, fl_finished = @afgewerkt, fl_active = @actief,
    tp_customer = @klant, tp_intern = @intern, ts_modif = GETDATE(), user_modif = @wie
WHERE id = @nummer", param, tx)
                                ' This returns without Commit. Disposing the uncommitted
                                ' transaction rolls back the text changes made above.
                                If aantal = 0 Then _
                                    Return New DocumentResultaat With {.Nummer = t.Id, .Fout = "Dit ticket bestaat niet meer."}
                            End If
                            tx.Commit()
                            Return New DocumentResultaat With {.Nummer = nummer}
                        Catch ex As SqlException When ex.Number = 2627 AndAlso nieuw AndAlso poging < 5
                            ' Twee mensen aan de plakrepen: de buur had hetzelfde nummer. Opnieuw tellen.
                            tx.Rollback()
                        End Try
                    End Using
                End Using
            Next
            Return New DocumentResultaat With {.Fout = "Geen vrij ticketnummer gevonden; probeer opnieuw."}
        End Function

        ''' <summary>
        ''' Setting klaar puts status at StatusAfgewerkt. Clearing it moves a ticket at
        ''' StatusAfgewerkt back to StatusBezig and leaves any other status unchanged. For example,
        ''' klaar False with status 5 keeps 5.
        ''' </summary>
        Public Async Function AfwerkenAsync(id As String, klaar As Boolean) As Task Implements ITaken.AfwerkenAsync
            Using c = Await _db.OpenAsync()
                Await c.ExecuteAsync("
UPDATE TALTENIX.ticket SET fl_finished = @klaar, status = CASE WHEN @klaar = 1 THEN @af WHEN ISNULL(status, 0) = @af THEN @bezig ELSE status END,
    ts_modif = GETDATE(), user_modif = @wie WHERE id = @id",
                    New With {.id = id, .klaar = klaar, .af = StatusAfgewerkt, .bezig = StatusBezig, .wie = Wie})
            End Using
        End Function

        ' De eigenlijke binding: het ticket verwijst naar de bon.
        Public Async Function NaarWerkbonAsync(ticketId As String, werkbon As String) As Task Implements ITaken.NaarWerkbonAsync
            Using c = Await _db.OpenAsync()
                Using tx = c.BeginTransaction()
                    ' Both updates run in one transaction. First, the work order takes the
                    ' ticket's project, dossier, quote and maintenance references, with an empty
                    ' project becoming NULL. Then the ticket records the link, and a status of 0
                    ' or 1 moves to StatusBezig.
                    Await c.ExecuteAsync(
                        $"
UPDATE w SET project_id = NULLIF(t.project_id, N''), project_name = t.project_name, dossier_id = t.dossier_id, estimate_id = t.estimate_id,
    maintenance_id = t.maintenance_id, ts_modif = GETDATE(), user_modif = @wie
FROM TALTENIX.workdoc AS w JOIN TALTENIX.ticket AS t ON t.id = @ticketId WHERE w.id = @werkbon;
UPDATE TALTENIX.ticket SET transfer_type = {DoorgeboektNaarWerkbon}, transfer_id = @werkbon, workdoc_id = @werkbon,
    status = CASE WHEN ISNULL(status, 0) IN (0, 1) THEN {StatusBezig} ELSE status END, ts_modif = GETDATE(), user_modif = @wie
WHERE id = @ticketId;",
                        New With {.ticketId = ticketId, .werkbon = werkbon, .wie = Wie}, tx)
                    tx.Commit()
                End Using
            End Using
        End Function

        ' Hoeveel open taken de gebruiker heeft, en hoeveel daarvan te laat zijn.
        Public Async Function MijnAantalAsync(ikId As Integer, ikNaam As String) As Task(Of (open As Integer, overtijd As Integer, laatste As String)) Implements ITaken.MijnAantalAsync
            ' Reuses the list query, so the counts include at most 500 tickets. The name is passed
            ' as both the name and the login.
            Dim lijst = Await LijstAsync(New TaakFilter With {.Wie = TaakWie.Mij, .Staat = TaakStaat.Open}, ikId, ikNaam, ikNaam)
            ' Lateness comes from Taak.TeLaat. Because of the list order, the title is from the
            ' unfinished ticket with the earliest due date when there is one.
            Return (lijst.Count, lijst.Where(Function(t) t.TeLaat).Count(), If(lijst.FirstOrDefault()?.Titel, ""))
        End Function

    End Class

End Namespace
