Imports System.Threading
Imports PrivoNix.Aanmelding
Imports Dapper

Namespace Aanmelding

    ''' <summary>
    ''' Aanmelding tegen de gebruikerstabellen van de SQL Server-database: controleert
    ''' login en wachtwoord en laadt de licentie en de rechten van de gebruiker.
    ''' </summary>
    Public Class SqlAanmelding
        Implements IAanmelding

        Private ReadOnly _db As TaltenixDatabase

        Public Sub New(db As TaltenixDatabase)
            _db = db
        End Sub

        Public Function AanmeldenAsync(login As String, wachtwoord As String) As Task(Of AanmeldResultaat) Implements IAanmelding.AanmeldenAsync
            ' Always checks the password; LaadAsync only ever receives True here.
            Return LaadAsync(login, True, wachtwoord)
        End Function

        ''' <summary>
        ''' Leest de module-string van het systeem. Elke positie van twee cijfers is een
        ''' modulecode, de laatste 3 cijfers het aantal gebruikers. Modules die niet
        ''' aanwezig zijn of niet in de string staan, zijn ontbrekend en hun menu's gesloten.
        ''' </summary>
        Public Shared Function MaakLicentie(moduleString As String,
                                            naam As String,
                                            modules As IEnumerable(Of (id As Integer, naam As String, aanwezig As Boolean)),
                                            menus As IEnumerable(Of (menuId As Integer, moduleId As Integer))) As Licentie
            ' In VB, concatenating Nothing with "" yields "", so a missing name or module string
            ' becomes empty instead of failing.
            Dim l As New Licentie() With {.Naam = (naam + "").Trim()}
            Dim str = (moduleString + "").Trim()
            Dim codes As New HashSet(Of Integer)
            ' The layout needs at least one two-digit code plus a three-digit user count. For
            ' "0102005" the count is 5 and the pairs at 0 and 2 give codes {1, 2}. Non-numeric
            ' pairs are skipped.
            If str.Length >= 5 Then
                Dim aantal As Integer
                If Integer.TryParse(str.Substring(str.Length - 3), aantal) Then
                    l.AantalGebruikers = aantal
                End If
                For i = 0 To str.Length - 5 Step 2
                    Dim nr As Integer
                    If Integer.TryParse(str.Substring(i, 2), nr) Then codes.Add(nr)
                Next
            End If

            For Each m In modules
                ' An empty code set applies no filter: every module marked present is licensed. A
                ' duplicate id overwrites the earlier name.
                If m.aanwezig AndAlso (codes.Count = 0 OrElse codes.Contains(m.id)) Then
                    l.Modules(m.id) = m.naam
                Else
                    l.Ontbrekend(m.id) = m.naam
                End If
            Next

            For Each m In menus
                ' Only menus whose module ended up missing are closed; menus pointing to a module
                ' id absent from the list stay open.
                If l.Ontbrekend.ContainsKey(m.moduleId) Then
                    l.GeslotenMenus.Add(m.menuId)
                End If
            Next
            Return l
        End Function

        ''' <summary>
        ''' Dapper maps columns to these properties by name, so they must match the aliases in the
        ''' user query.
        ''' </summary>
        Private Class GebruikerRij
            Public Property id As Integer
            Public Property login As String
            Public Property name As String
            Public Property password As String
            Public Property fl_active As Boolean?
            Public Property administrator As Boolean?
            Public Property costprice As Boolean?
            Public Property costprice_docs As Boolean?
            Public Property show_employeeprice As Boolean?
            Public Property taal As Integer?
        End Class

        Private Async Function LaadAsync(Login As String, CheckPassword As Boolean, Password As String) As Task(Of AanmeldResultaat)
            Dim TrimmedLogin$ = (Login + "").Trim()
            ' An empty login is rejected before any connection is opened.
            If TrimmedLogin = "" Then Return New AanmeldResultaat() With {.Fout = "Geef je loginnaam."}

            Using Connection = Await _db.OpenAsync(CancellationToken.None)
                ' The language column turns NULL and 0 into 1, and nullable flags become bits so
                ' they map onto the Boolean? properties.
                Dim rij = Await Connection.QuerySingleOrDefaultAsync(Of GebruikerRij)($"SELECT TOP (1) id, login, name, password, CAST(fl_active AS bit) AS fl_active, CAST(administrator AS bit) AS administrator,
                             CAST(ISNULL(costprice, 0) AS bit) AS costprice, CAST(ISNULL(costprice_docs, 0) AS bit) AS costprice_docs,
                             CAST(ISNULL(show_employeeprice, 0) AS bit) AS show_employeeprice, CAST(ISNULL(NULLIF(language, 0), 1) AS int) AS taal
                      FROM {_db.SchemaPrefix}[user] WHERE [login] = @l", New With {.l = TrimmedLogin})
                If rij Is Nothing Then Return New AanmeldResultaat() With {.Fout = "Deze loginnaam is niet gekend in TALTENIX."}
                If CheckPassword Then
                    ' A NULL stored password becomes "" before it is compared with the encoded
                    ' form of the typed password.
                    If (rij.password + "") <> TaltenixWachtwoord.Versleuteld(Password) Then Return New AanmeldResultaat() With {.Fout = "Het wachtwoord klopt niet."}
                End If
                ' A NULL active flag counts as inactive. The password is checked first, so an
                ' inactive user with a wrong password gets the password error.
                If Not rij.fl_active.GetValueOrDefault() Then Return New AanmeldResultaat() With {.Fout = "Deze gebruiker staat in TALTENIX op niet actief."}

                Dim User As New Gebruiker() With {.Id = rij.id}
                User.Login = If(rij.login, TrimmedLogin).Trim()
                User.Naam = If(rij.name, TrimmedLogin).Trim()
                User.IsAdministrator = rij.administrator.GetValueOrDefault()
                User.Taal = rij.taal.GetValueOrDefault(1)

                User.AankoopprijzenVerborgen = rij.costprice_docs.GetValueOrDefault()
                ' Hiding purchase prices on documents also hides cost prices, and administrators
                ' always see employee prices.
                User.KostprijzenVerborgen = rij.costprice.GetValueOrDefault() OrElse User.AankoopprijzenVerborgen
                User.PersoneelsprijzenTonen = User.IsAdministrator OrElse rij.show_employeeprice.GetValueOrDefault()

                ' The four result sets must be read in the same order as the SELECTs. The security
                ' query joins rights granted directly and through groups (ug.user_id = @id), takes
                ' the highest level per menu, and returns no rows for administrators because of
                ' @admin = 0.
                Using GridReader = Await Connection.QueryMultipleAsync($"SELECT TOP (1) ISNULL([modules], N'') AS Modules, ISNULL([license_name], N'') AS Naam FROM {_db.SchemaPrefix}[system];
                      SELECT id AS Id, LTRIM(RTRIM(ISNULL(descr_l1, N''))) AS Naam, CAST(ISNULL(accessible, 0) AS bit) AS Aanwezig FROM {_db.SchemaPrefix}[module];
                      SELECT id AS MenuId, ISNULL(mod_id, 0) AS ModuleId FROM {_db.SchemaPrefix}[menu];
                      SELECT s.menu_id, MAX(ISNULL(s.main_access, 0)), MAX(ISNULL(s.sub_access, 0))
                      FROM {_db.SchemaPrefix}[security] AS s
                      INNER JOIN {_db.SchemaPrefix}[user] AS u ON s.user_id = u.id
                      LEFT JOIN {_db.SchemaPrefix}[user_group] AS ug ON u.id = ug.group_id
                      WHERE @admin = 0 AND (u.id = @id OR ug.user_id = @id)
                      GROUP BY s.menu_id", New With {.id = User.Id, .admin = If(User.IsAdministrator, 1, 0)})
                    ' With no system row the tuple keeps Nothing strings, which MaakLicentie turns
                    ' into "".
                    Dim SystemRow = Await GridReader.ReadFirstOrDefaultAsync(Of (Modules As String, Naam As String))()
                    Dim Modules = (Await GridReader.ReadAsync(Of (Id As Integer, Naam As String, Aanwezig As Boolean))(True)).ToList()
                    Dim menus = Await GridReader.ReadAsync(Of (MenuId As Integer, ModuleId As Integer))(True)
                    User.Licentie = MaakLicentie(SystemRow.Modules, SystemRow.Naam, Modules, menus.ToList())
                    ' The rights columns have no aliases; Dapper fills value tuples by position.
                    For Each ir In Await GridReader.ReadAsync(Of (MenuId As Integer, Hoofd As Integer, Detail As Integer))(True)
                        ' Levels are clamped to 0–4 for Toegang; a main level of 5 or more also
                        ' marks the menu as own-records-only, e.g. 5 gives level 4 plus
                        ' EnkelEigen.
                        User.Rechten(ir.MenuId) = CType(Math.Max(0, Math.Min(4, ir.Hoofd)), Toegang)
                        If ir.Hoofd >= 5 Then
                            User.EnkelEigen.Add(ir.MenuId)
                        End If
                        User.DetailRechten(ir.MenuId) = CType(Math.Max(0, Math.Min(4, ir.Detail)), Toegang)
                    Next
                End Using

                ' These shared settings and the current session are only set once the login has
                ' succeeded; earlier error returns leave them unchanged.
                _db.Gebruiker = User.Login
                _db.KostprijzenVerborgen = User.KostprijzenVerborgen
                _db.AankoopprijzenVerborgen = User.AankoopprijzenVerborgen
                Data.Beheer.GebruikerssessieBeheerder.Huidige = New Data.Beheer.GebruikerssessieBeheerder With {.Admin = User.IsAdministrator}
                Return New AanmeldResultaat() With {.Gebruiker = User}
            End Using
        End Function

    End Class

End Namespace
