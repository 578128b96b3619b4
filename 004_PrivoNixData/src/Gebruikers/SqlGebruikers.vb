Imports System.Threading
Imports PrivoNix.Gebruikers
Imports PrivoNix.Relaties
Imports Dapper

Namespace Gebruikers

    ''' <summary>
    ''' Gebruikers en groepen van TALTENIX: de tabellen [user], user_group en [security] van de
    ''' systeemdatabank (dezelfde die SqlAanmelding leest), en de voorkeuren die de ERP per
    ''' gebruiker in TALTENIX.settings bewaart (SqlTaken leest de werknemer onder dezelfde sleutel).
    ''' </summary>
    Public Class SqlGebruikers
        Implements IGebruikers

        ''' <summary>
        ''' Every method opens its own connection through this database object. Its SchemaPrefix is
        ''' put in front of the system tables ([user], user_group, [security], [menu], [module],
        ''' [system]), while settings and employee are always read from the TALTENIX schema.
        ''' </summary>
        Private ReadOnly _db As TaltenixDatabase

        Public Sub New(db As TaltenixDatabase)
            _db = db
        End Sub

        ''' <summary>
        ''' The name written to user_crea and user_modif. Nothing becomes an empty string, and only
        ''' the first 15 characters are kept, so a 20-character user name is stored as its first 15.
        ''' </summary>
        Private ReadOnly Property Wie As String
            Get
                Dim w = If(_db.Gebruiker, "")
                Return If(w.Length <= 15, w, w.Substring(0, 15))
            End Get
        End Property

        ''' <summary>De sleutel van een voorkeur van een gebruiker in TALTENIX.settings.</summary>
        Private Shared Function Sleutel(gebruikerId As Integer, naam As String) As String
            ' For user 12 and naam "Werknemer" this gives PrivoNix\Gebruiker\12\Werknemer.
            ' LijstAsync builds the same Werknemer key in SQL, so the two formats must stay
            ' identical or the employee column there goes empty.
            Return $"PrivoNix\Gebruiker\{gebruikerId}\{naam}"
        End Function

        ''' <summary>
        ''' Both result sets come back in one round trip. The first holds every user and group, with
        ''' the employee found through the settings key and the member count. The second holds every
        ''' membership pair. ORDER BY 3 sorts on the Naam column, and the group texts are then built
        ''' in memory.
        ''' </summary>
        Public Async Function LijstAsync(Optional metGroepen As Boolean = False) As Task(Of List(Of GebruikerKort)) Implements IGebruikers.LijstAsync
            Using conn = Await _db.OpenAsync(CancellationToken.None)
                Using lezer = Await conn.QueryMultipleAsync($"
SELECT u.id AS Id, LTRIM(RTRIM(ISNULL(u.login, N''))) AS Login, LTRIM(RTRIM(ISNULL(NULLIF(u.name, N''), ISNULL(u.login, N'')))) AS Naam,
       ISNULL(u.email, N'') AS Email, CAST(ISNULL(u.fl_active, 0) AS bit) AS Actief, CAST(ISNULL(u.administrator, 0) AS bit) AS Administrator,
       CAST(ISNULL(u.[group], 0) AS bit) AS IsGroep, LTRIM(RTRIM(ISNULL(e.name, N''))) AS Werknemer,
       (SELECT COUNT(*) FROM {_db.SchemaPrefix}user_group AS g WHERE g.group_id = u.id) AS Leden
FROM {_db.SchemaPrefix}[user] AS u
LEFT JOIN TALTENIX.settings AS s ON s.setting_key = N'PrivoNix\Gebruiker\' + CAST(u.id AS nvarchar(10)) + N'\Werknemer'
LEFT JOIN TALTENIX.employee AS e ON e.id = TRY_CAST(s.setting_value AS int)
ORDER BY 3;
SELECT ISNULL(group_id, 0), ISNULL(user_id, 0) FROM {_db.SchemaPrefix}user_group;")
                    Dim alle = (Await lezer.ReadAsync(Of GebruikerKort)()).ToList()
                    ' The groups of a user as one text: the names of its groups, by name.
                    Dim groepen = alle.Where(Function(x) x.IsGroep).ToDictionary(Function(x) x.Id, Function(x) x.Naam)
                    ' The membership pairs are read by position into the tuple, so the two SELECT
                    ' columns must stay in group-then-member order.
                    Dim leden = (Await lezer.ReadAsync(Of (GroepId As Integer, LidId As Integer))()).ToList()
                    For Each g In alle
                        ' A membership whose group id is not flagged as a group is skipped. The
                        ' names are joined alphabetically, so a member of Verkoop and Atelier gets
                        ' "Atelier, Verkoop".
                        g.Groepen = String.Join(", ", leden.Where(Function(l) l.LidId = g.Id AndAlso groepen.ContainsKey(l.GroepId)).Select(Function(l) groepen(l.GroepId)).OrderBy(Function(n) n))
                    Next
                    ' Groups are only filtered out after their names have served the group texts
                    ' above, so users keep their group names even when metGroepen is False.
                    Return alle.Where(Function(x) metGroepen OrElse Not x.IsGroep).ToList()
                End Using
            End Using
        End Function

        ''' <summary>
        ''' De menu's met een naam, per module (het hoofdmenu); of ze in de licentie liggen, zegt
        ''' dezelfde regel als bij het aanmelden (SqlAanmelding.MaakLicentie).
        ''' </summary>
        Public Async Function SchermmenusAsync() As Task(Of List(Of Schermmenu)) Implements IGebruikers.SchermmenusAsync
            ' The four SELECTs are read back in the order they are written, so adding or moving
            ' one means changing the reads below. Only named menus are returned, but the last
            ' query maps every menu to its module for the licence.
            Using conn = Await _db.OpenAsync(CancellationToken.None)
                Using lezer = Await conn.QueryMultipleAsync($"
SELECT m.id AS Id, LTRIM(RTRIM(m.descr_l1)) AS Naam, LTRIM(RTRIM(ISNULL(NULLIF(mo.descr_l1, N''), N'Algemeen'))) AS Hoofd,
       ISNULL(m.mod_id, 0) AS HoofdVolgorde, m.id AS Volgorde, CAST(ISNULL(m.hide, 0) AS bit) AS Verborgen
FROM {_db.SchemaPrefix}[menu] AS m LEFT JOIN {_db.SchemaPrefix}[module] AS mo ON mo.id = m.mod_id
WHERE ISNULL(m.descr_l1, N'') <> N''
ORDER BY ISNULL(m.mod_id, 0), m.id;
SELECT TOP (1) ISNULL([modules], N'') AS Modules, ISNULL([license_name], N'') AS Naam FROM {_db.SchemaPrefix}[system];
SELECT id AS Id, LTRIM(RTRIM(ISNULL(descr_l1, N''))) AS Naam, CAST(ISNULL(accessible, 0) AS bit) AS Aanwezig FROM {_db.SchemaPrefix}[module];
SELECT id AS MenuId, ISNULL(mod_id, 0) AS ModuleId FROM {_db.SchemaPrefix}[menu];")
                    Dim menus = (Await lezer.ReadAsync(Of Schermmenu)()).ToList()
                    ' With no row in [system], this gives the default tuple, whose strings are
                    ' Nothing.
                    Dim systeem = Await lezer.ReadFirstOrDefaultAsync(Of (Modules As String, Naam As String))()
                    Dim modules = (Await lezer.ReadAsync(Of (Id As Integer, Naam As String, Aanwezig As Boolean))()).ToList()
                    ' The licence is built from the system modules, the licence name, all modules
                    ' and the full menu-to-module map, the same inputs used when logging in.
                    Dim licentie = Aanmelding.SqlAanmelding.MaakLicentie(systeem.Modules, systeem.Naam, modules,
                                                                         (Await lezer.ReadAsync(Of (MenuId As Integer, ModuleId As Integer))()).ToList())
                    For Each m In menus
                        ' A menu counts as licensed unless the licence lists it as closed.
                        m.InLicentie = Not licentie.GeslotenMenus.Contains(m.Id)
                    Next
                    Return menus
                End Using
            End Using
        End Function

        ''' <summary>De eigen rechten van een gebruiker of groep (zonder die van zijn groepen), één per menu.</summary>
        Public Async Function RechtenAsync(id As Integer) As Task(Of List(Of Recht)) Implements IGebruikers.RechtenAsync
            Using conn = Await _db.OpenAsync(CancellationToken.None)
                ' Only the user's or group's own rows are read. Duplicate rows for one menu
                ' collapse to their highest screen and detail values, and rows without a menu are
                ' ignored.
                Return (Await conn.QueryAsync(Of Recht)($"
SELECT menu_id AS MenuId, MAX(ISNULL(main_access, 0)) AS Scherm, MAX(ISNULL(sub_access, 0)) AS Detail
FROM {_db.SchemaPrefix}[security] WHERE user_id = @id AND menu_id IS NOT NULL GROUP BY menu_id", New With {id})).ToList()
            End Using
        End Function

        ''' <summary>
        ''' Vervangt de rechten op de meegegeven menu's; die op andere menu's blijven staan. Geen
        ''' toegang (0 op scherm en lijnen) wordt niet bewaard: zoals bij het aanmelden telt een
        ''' ontbrekend recht als geen toegang.
        ''' </summary>
        Public Async Function BewaarRechtenAsync(id As Integer, rechten As IEnumerable(Of Recht)) As Task(Of String) Implements IGebruikers.BewaarRechtenAsync
            ' An empty list returns at once without touching the database, so existing rights
            ' stay.
            Dim lijst = rechten.ToList()
            If lijst.Count = 0 Then Return ""
            Using conn = Await _db.OpenAsync(CancellationToken.None)
                Using tx = conn.BeginTransaction()
                    ' Only the menus in the list are cleared. Rights on other menus are left as
                    ' they were.
                    Await conn.ExecuteAsync($"DELETE FROM {_db.SchemaPrefix}[security] WHERE user_id = @id AND menu_id IN @menus",
                                            New With {id, .menus = lijst.Select(Function(r) r.MenuId).Distinct().ToList()}, tx)
                    ' Dapper runs the insert once per right; a menu given twice keeps its last right.
                    Await conn.ExecuteAsync($"INSERT INTO {_db.SchemaPrefix}[security] (user_id, menu_id, main_access, sub_access) VALUES (@id, @MenuId, @Scherm, @Detail)",
                                            lijst.GroupBy(Function(r) r.MenuId).Select(Function(g) g.Last()).Where(Function(r) r.Scherm > 0 OrElse r.Detail > 0).
                                                Select(Function(r) New With {id, r.MenuId, r.Scherm, r.Detail}).ToList(), tx)
                    ' Example: menu 5 given as (2,0) then (0,0), and menu 7 as (1,1). Both menus
                    ' are deleted, and the last entry for menu 5 is (0,0), so it is not
                    ' reinserted. Only menu 7 gets a row, and menu 5 is left with no access.
                    tx.Commit()
                End Using
            End Using
            Return ""
        End Function

        ''' <summary>
        ''' Een nieuwe gebruiker (met login en wachtwoord) of groep, actief en geen administrator.
        ''' Met kopieVan krijgt hij de rechten van die gebruiker of groep, en een gebruiker ook
        ''' diens groepen. Geeft (id, "") of (0, de reden).
        ''' </summary>
        Public Async Function NieuwAsync(login As String, naam As String, wachtwoord As String, isGroep As Boolean, kopieVan As Integer) As Task(Of (Integer, String)) Implements IGebruikers.NieuwAsync
            ' A group never gets a login, whatever is passed. A user's login is trimmed, and an
            ' empty name falls back to the login.
            login = If(isGroep, "", If(login, "").Trim())
            naam = If(naam, "").Trim()
            If isGroep AndAlso naam = "" Then Return (0, "Geef de groep een naam.")
            If Not isGroep AndAlso login = "" Then Return (0, "Geef een loginnaam.")
            If naam = "" Then naam = login
            Using conn = Await _db.OpenAsync(CancellationToken.None)
                ' The login check and the MAX(id) + 1 run under the same serializable range locks,
                ' so two users made at the same time cannot get the same login or id.
                Using tx = conn.BeginTransaction(IsolationLevel.Serializable)
                    ' Returning here leaves the Using without a commit, so the transaction is
                    ' rolled back when it is disposed.
                    If Not isGroep AndAlso Await conn.ExecuteScalarAsync(Of Integer)($"SELECT COUNT(*) FROM {_db.SchemaPrefix}[user] WITH (UPDLOCK, HOLDLOCK) WHERE [login] = @login",
                                                                                   New With {login}, tx) > 0 Then Return (0, $"De loginnaam {login} bestaat al.")
                    ' The whole batch runs as one statement. With a highest id of 41 the new id is
                    ' 42, and with an empty table it is 1. Rights are copied from kopieVan only
                    ' when it is not 0. Group memberships are copied only for a user, not for a
                    ' group. The password is stored in the form Versleuteld returns.
                    Dim id = Await conn.ExecuteScalarAsync(Of Integer)($"
DECLARE @nieuw int = ISNULL((SELECT MAX(id) FROM {_db.SchemaPrefix}[user] WITH (UPDLOCK, HOLDLOCK)), 0) + 1;
INSERT INTO {_db.SchemaPrefix}[user] (id, [login], name, password, fl_active, administrator, [group], ts_modif, user_modif)
VALUES (@nieuw, @login, @naam, @wachtwoord, 1, 0, @groep, GETDATE(), @wie);
INSERT INTO {_db.SchemaPrefix}[security] (user_id, menu_id, main_access, sub_access)
SELECT @nieuw, menu_id, main_access, sub_access FROM {_db.SchemaPrefix}[security] WHERE user_id = @kopieVan AND @kopieVan <> 0;
INSERT INTO {_db.SchemaPrefix}user_group (group_id, user_id)
SELECT group_id, @nieuw FROM {_db.SchemaPrefix}user_group WHERE user_id = @kopieVan AND @kopieVan <> 0 AND @groep = 0;
SELECT @nieuw;", New With {login, naam, .wachtwoord = Aanmelding.TaltenixWachtwoord.Versleuteld(wachtwoord), .groep = If(isGroep, 1, 0), kopieVan, .wie = Wie}, tx)
                    tx.Commit()
                    Return (id, "")
                End Using
            End Using
        End Function

        ''' <summary>Verwijdert de gebruiker of groep met zijn rechten, lidmaatschappen (of leden) en voorkeuren.</summary>
        Public Async Function VerwijderAsync(id As Integer) As Task(Of String) Implements IGebruikers.VerwijderAsync
            ' The security rows, the memberships (both as member and as group), the user row and
            ' both preference keys go in one transaction, so either all are removed or none are.
            Using conn = Await _db.OpenAsync(CancellationToken.None)
                Using tx = conn.BeginTransaction()
                    Await conn.ExecuteAsync($"
DELETE FROM {_db.SchemaPrefix}[security] WHERE user_id = @id;
DELETE FROM {_db.SchemaPrefix}user_group WHERE user_id = @id OR group_id = @id;
DELETE FROM {_db.SchemaPrefix}[user] WHERE id = @id;
DELETE FROM TALTENIX.settings WHERE setting_key IN (@werknemer, @technieker);", New With {id, .werknemer = Sleutel(id, "Werknemer"), .technieker = Sleutel(id, "Technieker")}, tx)
                    tx.Commit()
                End Using
            End Using
            Return ""
        End Function

        Public Async Function LedenAsync(groepId As Integer) As Task(Of List(Of Integer)) Implements IGebruikers.LedenAsync
            Using conn = Await _db.OpenAsync(CancellationToken.None)
                ' Rows with a NULL member are skipped, so the list holds only real user ids.
                Return (Await conn.QueryAsync(Of Integer)($"SELECT user_id FROM {_db.SchemaPrefix}user_group WHERE group_id = @groepId AND user_id IS NOT NULL",
                                                          New With {groepId})).ToList()
            End Using
        End Function

        ''' <summary>
        ''' The member list is replaced as a whole. An empty list deletes every membership and
        ''' inserts nothing, and duplicate ids are inserted once.
        ''' </summary>
        Public Async Function BewaarLedenAsync(groepId As Integer, leden As IEnumerable(Of Integer)) As Task(Of String) Implements IGebruikers.BewaarLedenAsync
            Using conn = Await _db.OpenAsync(CancellationToken.None)
                Using tx = conn.BeginTransaction()
                    Await conn.ExecuteAsync($"DELETE FROM {_db.SchemaPrefix}user_group WHERE group_id = @groepId", New With {groepId}, tx)
                    Await conn.ExecuteAsync($"INSERT INTO {_db.SchemaPrefix}user_group (group_id, user_id) VALUES (@groepId, @lid)",
                                            leden.Distinct().Select(Function(l) New With {groepId, .lid = l}).ToList(), tx)
                    tx.Commit()
                End Using
            End Using
            Return ""
        End Function

        Public Async Function HaalAsync(id As Integer) As Task(Of GebruikerFiche) Implements IGebruikers.HaalAsync
            Using conn = Await _db.OpenAsync(CancellationToken.None)
                ' A missing or 0 language is returned as 1. Money fields come back as float, and
                ' an empty name falls back to the login, as in LijstAsync.
                Dim f = Await conn.QueryFirstOrDefaultAsync(Of GebruikerFiche)($"
SELECT id AS Id, LTRIM(RTRIM(ISNULL(login, N''))) AS Login, LTRIM(RTRIM(ISNULL(NULLIF(name, N''), ISNULL(login, N'')))) AS Naam,
       ISNULL(email, N'') AS Email, ISNULL(phone, N'') AS Telefoon, CAST(ISNULL(NULLIF([language], 0), 1) AS int) AS Taal,
       CAST(ISNULL(fl_active, 0) AS bit) AS Actief, CAST(ISNULL(administrator, 0) AS bit) AS Administrator, CAST(ISNULL([group], 0) AS bit) AS IsGroep,
       CAST(ISNULL(costprice, 0) AS bit) AS KostprijzenVerbergen, CAST(ISNULL(costprice_docs, 0) AS bit) AS KostprijzenOpDocumentenVerbergen,
       CAST(ISNULL(budget_order, 0) AS float) AS Bestelbudget, CAST(ISNULL(fl_needpermissionorder, 0) AS bit) AS GoedkeuringNodig,
       CAST(ISNULL(amount_order, 0) AS float) AS GoedkeuringVanaf, CAST(ISNULL(fl_givepermissionorder, 0) AS bit) AS MagBestellingenGoedkeuren,
       ts_modif AS GewijzigdOp, ISNULL(user_modif, N'') AS GewijzigdDoor
FROM {_db.SchemaPrefix}[user] WHERE id = @id", New With {id})
                ' An unknown id gives Nothing, and the group and preference queries are then not
                ' run.
                If f Is Nothing Then Return Nothing
                Dim groepen = (Await conn.QueryAsync(Of (Id As Integer, Naam As String))($"
SELECT g.group_id, LTRIM(RTRIM(ISNULL(NULLIF(u.name, N''), ISNULL(u.login, N'')))) FROM {_db.SchemaPrefix}user_group AS g
INNER JOIN {_db.SchemaPrefix}[user] AS u ON u.id = g.group_id WHERE g.user_id = @id ORDER BY 2", New With {id})).ToList()
                ' GroepIds and Groepen come from the same rows, already sorted by group name, so
                ' index i in one matches index i in the other.
                f.GroepIds = groepen.Select(Function(g) g.Id).ToList()
                f.Groepen = groepen.Select(Function(g) g.Naam).ToList()
                ' The preferences are read on the same open connection, so no second connection is
                ' opened.
                f.Voorkeuren = Await LeesVoorkeurenAsync(conn, id)
                Return f
            End Using
        End Function

        ''' <summary>
        ''' Bewaart altijd de voorkeuren van een gebruiker; met taltenixVelden ook de gegevens in
        ''' TALTENIX, het nieuwe wachtwoord (leeg = ongewijzigd) en, als GroepIds gegeven is, de
        ''' groepen waarvan hij lid is.
        ''' </summary>
        Public Async Function BewaarAsync(f As GebruikerFiche, taltenixVelden As Boolean) As Task(Of String) Implements IGebruikers.BewaarAsync
            ' The name is only required when the TALTENIX fields are saved. A preferences-only
            ' save accepts an empty name.
            If taltenixVelden AndAlso If(f.Naam, "").Trim() = "" Then Return "Geef een naam."
            Using conn = Await _db.OpenAsync(CancellationToken.None)
                Using tx = conn.BeginTransaction()
                    ' Groups have no preferences, so for a group only the TALTENIX part below can
                    ' change anything.
                    If Not f.IsGroep Then
                        ' No employee and no technician are kept as the absence of their key.
                        Dim v = If(f.Voorkeuren, New GebruikerVoorkeuren())
                        ' Both keys are deleted before any insert. WerknemerId 0 and no technician
                        ' therefore leave no rows, which LeesVoorkeurenAsync reads back as 0 and
                        ' False.
                        Await conn.ExecuteAsync("
DELETE FROM TALTENIX.settings WHERE setting_key IN (@werknemer, @technieker);
INSERT INTO TALTENIX.settings (setting_key, setting_value, ts_crea, user_crea, ts_modif, user_modif)
SELECT @werknemer, CAST(@werknemerId AS nvarchar(10)), GETDATE(), @wie, GETDATE(), @wie WHERE @werknemerId <> 0;
INSERT INTO TALTENIX.settings (setting_key, setting_value, ts_crea, user_crea, ts_modif, user_modif)
SELECT @technieker, N'1', GETDATE(), @wie, GETDATE(), @wie WHERE @metTechnieker = 1;",
                            New With {.werknemer = Sleutel(f.Id, "Werknemer"), .technieker = Sleutel(f.Id, "Technieker"), .werknemerId = v.WerknemerId,
                                      .metTechnieker = If(v.TechniekerBijNieuweWerkbon, 1, 0), .wie = Wie}, tx)
                    End If
                    ' Without taltenixVelden the user row, password and memberships stay
                    ' untouched, and only the preferences above are saved.
                    If taltenixVelden Then
                        ' The password column keeps its value when the value bound as @wachtwoord
                        ' is an empty string. Otherwise it is overwritten with what Versleuteld
                        ' returned for NieuwWachtwoord.
                        Await conn.ExecuteAsync($"
UPDATE {_db.SchemaPrefix}[user] SET name = @Naam, email = @Email, phone = @Telefoon, [language] = @Taal, fl_active = @Actief, administrator = @Administrator,
    costprice = @KostprijzenVerbergen, costprice_docs = @KostprijzenOpDocumentenVerbergen, budget_order = @Bestelbudget,
    fl_needpermissionorder = @GoedkeuringNodig, amount_order = @GoedkeuringVanaf, fl_givepermissionorder = @MagBestellingenGoedkeuren,
    password = CASE WHEN @wachtwoord = N'' THEN password ELSE @wachtwoord END, ts_modif = GETDATE(), user_modif = @wie
WHERE id = @Id", New With {f.Id, .Naam = f.Naam.Trim(), .Email = If(f.Email, "").Trim(), .Telefoon = If(f.Telefoon, "").Trim(), f.Taal, f.Actief, f.Administrator,
                           f.KostprijzenVerbergen, f.KostprijzenOpDocumentenVerbergen, f.Bestelbudget, f.GoedkeuringNodig, f.GoedkeuringVanaf,
                           f.MagBestellingenGoedkeuren, .wachtwoord = Aanmelding.TaltenixWachtwoord.Versleuteld(f.NieuwWachtwoord), .wie = Wie}, tx)
                        ' GroepIds Nothing keeps the current groups; a group is itself in no group.
                        If f.GroepIds IsNot Nothing AndAlso Not f.IsGroep Then
                            ' The user's memberships are replaced as a whole. An empty GroepIds
                            ' list removes the user from every group.
                            Await conn.ExecuteAsync($"DELETE FROM {_db.SchemaPrefix}user_group WHERE user_id = @Id", New With {f.Id}, tx)
                            Await conn.ExecuteAsync($"INSERT INTO {_db.SchemaPrefix}user_group (group_id, user_id) VALUES (@groep, @Id)",
                                                    f.GroepIds.Distinct().Select(Function(g) New With {.groep = g, f.Id}).ToList(), tx)
                        End If
                    End If
                    ' The preferences, the user row and the memberships commit together, so a
                    ' failure in any of them keeps all of them unchanged.
                    tx.Commit()
                End Using
            End Using
            Return ""
        End Function

        ''' <summary>
        ''' This opens its own connection for the read that HaalAsync does on an already open one.
        ''' </summary>
        Public Async Function VoorkeurenAsync(gebruikerId As Integer) As Task(Of GebruikerVoorkeuren) Implements IGebruikers.VoorkeurenAsync
            Using conn = Await _db.OpenAsync(CancellationToken.None)
                Return Await LeesVoorkeurenAsync(conn, gebruikerId)
            End Using
        End Function

        ''' <summary>
        ''' A Werknemer value that is not a whole number reads as 0, and the technician flag is True
        ''' only when the stored value is exactly '1'.
        ''' </summary>
        Private Shared Async Function LeesVoorkeurenAsync(conn As Microsoft.Data.SqlClient.SqlConnection, gebruikerId As Integer) As Task(Of GebruikerVoorkeuren)
            ' The aggregates always give one row, so a user without settings gets the defaults.
            Return Await conn.QueryFirstAsync(Of GebruikerVoorkeuren)("
SELECT ISNULL(MAX(CASE WHEN setting_key = @werknemer THEN TRY_CAST(setting_value AS int) END), 0) AS WerknemerId,
       CAST(ISNULL(MAX(CASE WHEN setting_key = @technieker AND setting_value = N'1' THEN 1 END), 0) AS bit) AS TechniekerBijNieuweWerkbon
FROM TALTENIX.settings WHERE setting_key IN (@werknemer, @technieker)", New With {.werknemer = Sleutel(gebruikerId, "Werknemer"), .technieker = Sleutel(gebruikerId, "Technieker")})
        End Function

        ''' <summary>De actieve werknemers, zoals de werkbon ze kent.</summary>
        Public Async Function WerknemersAsync() As Task(Of List(Of Keuze)) Implements IGebruikers.WerknemersAsync
            Using conn = Await _db.OpenAsync(CancellationToken.None)
                ' A NULL fl_active counts as active. Archived and unnamed employees are left out.
                ' Waarde is the employee id, the same number that the Werknemer preference stores.
                Return (Await conn.QueryAsync(Of Keuze)("
SELECT id AS Waarde, LTRIM(RTRIM(name)) AS Tekst FROM TALTENIX.employee
WHERE ISNULL(fl_active, 1) <> 0 AND ISNULL(fl_archive, 0) = 0 AND ISNULL(name, N'') <> N'' ORDER BY name")).ToList()
            End Using
        End Function

    End Class

End Namespace
