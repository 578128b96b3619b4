' Builds a test copy of a SQL Server database and its companion system database by backing up each
' one and restoring it under a name with "TEST" appended, then adjusting the copies. TestNaam and
' EchteNaam map between real and test names, and all server work runs on a master connection
' derived from the caller's connection string. RechtenAsync checks which rights the current login
' lacks and returns the SQL to grant them, which GeefRechtenAsync can run under a separate SQL
' login. MaakAsync checks that both sources exist and that there is enough disk space, then backs
' up and restores each pair with relocated files, trims the logs and rewrites company and settings
' rows in the copies. MetVoortgangAsync ties one error list, filled by the connection's
' InfoMessage handler, to each long command so that progress and errors arrive through the same
' event.
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Beheer

    ''' <summary>
    ''' Holds only shared members; the private constructor below prevents instances.
    ''' </summary>
    Public NotInheritable Class Testomgeving

        '** De testomgeving van een database heet zoals die database, met dit
        '   achtervoegsel erachter.
        Public Const Achtervoegsel As String = "TEST"

        Private Sub New()
        End Sub

        '** Naam van de testomgeving van een echte database.
        Public Shared Function TestNaam(database As String) As String
            ' Null becomes "" and is trimmed before the suffix is added, e.g. " Boek " gives
            ' "BoekTEST".
            Return If(database, "").Trim & Achtervoegsel
        End Function

        '** Naam van de echte database bij een testomgeving, of "" als de naam
        '   geen testomgeving is.
        Public Shared Function EchteNaam(database As String) As String
            Dim d = If(database, "").Trim
            ' The name must be longer than the suffix and end with it in any case, so "BoekTEST"
            ' and "boektest" qualify but "TEST" alone gives "".
            If d.Length <= Achtervoegsel.Length OrElse
                    Not d.EndsWith(Achtervoegsel, StringComparison.OrdinalIgnoreCase) Then Return ""
            ' Cuts off exactly the suffix length, so "boektest" gives "boek" with its original
            ' casing.
            Return d.Substring(0, d.Length - Achtervoegsel.Length)
        End Function


        '** Verbinding met de master-database op dezelfde server.
        Private Shared Function NaarMaster(connectionString As String) As String
            ' Keeps the server and credentials of the given string but points at master, with a
            ' 15-second connect timeout.
            Dim b As New SqlConnectionStringBuilder(connectionString) With {
                    .InitialCatalog = "master",
                    .ConnectTimeout = 15
                    }
            Return b.ConnectionString
        End Function


        '** SQL dat de login als gebruiker in de database aanmaakt (als die er nog
        '   niet is) en lid maakt van db_backupoperator.
        Public Shared Function BackupRecht(database As String, login As String, nr As Integer) As String
            ' The database and login names appear inside [ ] identifiers, where ] is doubled, and
            ' the login also appears inside an N'...' literal, where ' is doubled.
            Dim d = database.Replace("]", "]]")
            Dim gebruiker = login.Replace("'", "''")
            Dim id = login.Replace("]", "]]")
            ' Creates a user only when no principal carries the login's SID, then reads that
            ' principal's actual name, which can differ from the login. The role change runs
            ' through EXEC with QUOTENAME and is skipped when the user is dbo. The nr suffix keeps
            ' the @u and @s variable names distinct when several blocks are joined into one batch,
            ' since a batch cannot declare the same variable twice.
            Return $"USE [{d}]; IF NOT EXISTS (SELECT 1 FROM sys.database_principals WHERE sid = SUSER_SID(N'{gebruiker}')) CREATE USER [{id}] FOR LOGIN [{id}]; " &
                $"DECLARE @u{nr} sysname = (SELECT name FROM sys.database_principals WHERE sid = SUSER_SID(N'{gebruiker}')); " &
                $"DECLARE @s{nr} nvarchar(400) = N'ALTER ROLE db_backupoperator ADD MEMBER ' + QUOTENAME(@u{nr}); " &
                $"IF @u{nr} IS NOT NULL AND @u{nr} <> N'dbo' EXEC(@s{nr});"
        End Function

        '** Welke rechten ontbreken om de testomgeving van `bron` te maken? Geeft
        '   ook het nodige SQL terug om de ontbrekende rechten te geven.
        Public Shared Async Function RechtenAsync(connectionString As String, bron As String, Optional systeem As String = "") As Task(Of TestomgevingRechten)
            ' Without an explicit system database, its name is the source name plus "SYSTEM", e.g.
            ' "Boek" gives "BoekSYSTEM".
            systeem = If(String.IsNullOrWhiteSpace(systeem), bron & "SYSTEM", systeem.Trim)
            Using master As New SqlConnection(NaarMaster(connectionString))
                Await master.OpenAsync
                ' Returns one row: the login name, creation rights (forced to 1 for sysadmin or
                ' dbcreator) and BACKUP DATABASE rights on each source. HAS_PERMS_BY_NAME yields
                ' NULL for an unknown database, and GetValueOrDefault turns that into 0, so a
                ' missing database counts as a missing right.
                Dim rij = Await master.QueryFirstAsync(Of (String, Integer?, Integer?, Integer?))("SELECT SUSER_SNAME(),
                            CASE WHEN IS_SRVROLEMEMBER('sysadmin') = 1 OR IS_SRVROLEMEMBER('dbcreator') = 1 THEN 1 ELSE HAS_PERMS_BY_NAME(NULL, NULL, 'CREATE ANY DATABASE') END,
                            HAS_PERMS_BY_NAME(@bron, 'DATABASE', 'BACKUP DATABASE'), HAS_PERMS_BY_NAME(@sys, 'DATABASE', 'BACKUP DATABASE')", New With {.bron = bron, .sys = systeem})
                Dim r As New TestomgevingRechten With {
                    .Login = If(rij.Item1, ""), .KanAanmaken = rij.Item2.GetValueOrDefault = 1, .KanBackupData = rij.Item3.GetValueOrDefault = 1, .KanBackupSysteem = rij.Item4.GetValueOrDefault = 1}
                Dim stappen As New List(Of String)
                Dim id = r.Login.Replace("]", "]]")
                ' Each missing right adds one statement; the login goes into a bracketed
                ' identifier with ] doubled.
                If Not r.KanAanmaken _
                    Then stappen.Add($"ALTER SERVER ROLE dbcreator ADD MEMBER [{id}];")
                If Not r.KanBackupData _
                    Then stappen.Add(BackupRecht(bron, r.Login, 1))
                If Not r.KanBackupSysteem _
                    Then stappen.Add(BackupRecht(systeem, r.Login, 2))
                ' NodigeSql stays "" when no right is missing.
                r.NodigeSql = String.Join(Environment.NewLine, stappen)
                Return r
            End Using
        End Function

        '** Voert een opdracht uit. Fouten die tijdens de opdracht via InfoMessage in
        '   `fouten` terechtkomen, worden na afloop als uitzondering gegooid.
        Public Shared Async Function MetVoortgangAsync(conn As SqlConnection, fouten As List(Of String), opdracht As CommandDefinition) As Task
            ' `fouten` is the same list the caller's InfoMessage handler fills, so it is emptied
            ' first to keep only this command's errors.
            fouten.Clear()
            ' With this on, user errors on the connection are raised through InfoMessage rather
            ' than as an exception, so the command keeps running and keeps reporting its
            ' percentage messages.
            conn.FireInfoMessageEventOnUserErrors = True
            Try
                Await conn.ExecuteAsync(opdracht)
            Finally
                ' Reset even on failure, so later commands on the same connection throw errors the
                ' normal way again.
                conn.FireInfoMessageEventOnUserErrors = False
            End Try
            ' Errors collected during the command are thrown together as one exception once it
            ' finishes.
            If fouten.Count > 0 Then Throw New InvalidOperationException(String.Join(" ", fouten))
        End Function


        '** Voert het SQL uit als beheerder (SQL-aanmelding) op de master-database.
        '   Geeft een lege string terug bij succes, anders een foutboodschap.
        Public Shared Async Function GeefRechtenAsync(connectionString As String, beheerder As String, wachtwoord As String, sql As String) As Task(Of String)
            ' Replaces integrated security with the given SQL login; the master catalog is
            ' required because the generated SQL begins by switching databases or altering server
            ' roles.
            Dim b As New SqlConnectionStringBuilder(connectionString) With {.InitialCatalog = "master", .IntegratedSecurity = False}
            b.UserID = If(beheerder, "").Trim
            b.Password = If(wachtwoord, "")
            ' Keeps the password out of the connection's ConnectionString after opening, and with
            ' pooling off the administrator connection is closed rather than kept in the pool.
            b.PersistSecurityInfo = False
            b.Pooling = False
            b.ConnectTimeout = 15
            Try
                Using master As New SqlConnection(b.ConnectionString)
                    Await master.OpenAsync
                    Await master.ExecuteAsync(sql, commandTimeout:=60)
                End Using
                Return ""
            Catch e As SqlException When e.Number = 18456
                Return VtF($"Aanmelding als {b.UserID} geweigerd. Klopt het wachtwoord?")
            Catch e As SqlException When e.Number = 15247 OrElse e.Number = 15151 OrElse e.Number = 262
                Return VtF($"{b.UserID} mag geen rechten geven (geen sysadmin): {e.Message}")
            Catch e As Exception
                Return e.Message
            End Try
        End Function

        '** Zet een testomgeving op met alle tabellen en de data van de databank `bron`.
        '   Geeft een lege string terug bij succes, anders een foutboodschap.
        Public Shared Async Function MaakAsync(connectionString As String, bron As String,
        voortgang As IProgress(Of String), Optional annuleer As Threading.CancellationToken = Nothing,
        Optional systeem As String = "") As Task(Of String)
            ' The source is trimmed, and a name that is itself a test name is refused, e.g.
            ' "BoekTEST" gives a message pointing to "Boek".
            bron = If(bron, "").Trim
            systeem = If(String.IsNullOrWhiteSpace(systeem), bron & "SYSTEM", systeem.Trim)
            If bron = "" Then Return "Geen database ingesteld."
            If EchteNaam(bron) <> "" Then
                Return $"{bron} is zelf al een testomgeving. Maak de testomgeving vanuit {EchteNaam(bron)}."
            End If
            Dim testdb = TestNaam(bron)
            ' Two (source, target) pairs; the target of the system database is the test name plus
            ' "SYSTEM", e.g. "BoekTESTSYSTEM", not TestNaam of the system name.
            Dim paren = {(bron, testdb), (systeem, testdb & "SYSTEM")}
            Try
                Using conn As New SqlConnection(NaarMaster(connectionString))
                    Dim waar As String = ""
                    Dim fouten As New List(Of String)
                    ' The handler shares `waar` and `fouten` with the loop below. Errors above
                    ' class 10 are collected for MetVoortgangAsync, and "NN percent" messages from
                    ' STATS = 10 are reported with the current step label, e.g. "Backup van Boek:
                    ' 30 %".
                    AddHandler conn.InfoMessage, Sub(s, e)
                                                     For Each fout As SqlError In e.Errors
                                                         If fout.Class > 10 Then fouten.Add(fout.Message)
                                                     Next
                                                     Dim m = Text.RegularExpressions.Regex.Match(If(e.Message, ""), "^(\d+) percent")
                                                     If m.Success Then voortgang?.Report($"{waar} {m.Groups(1).Value} %")
                                                 End Sub
                    Await conn.OpenAsync(annuleer)
                    ' Dapper expands @namen into an IN list; a count below 2 means at least one of
                    ' the two sources is missing.
                    Dim aantal = Await conn.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM sys.databases WHERE name IN @namen", New With {.namen = {bron, systeem}})
                    If aantal < 2 Then Return $"{bron} of {systeem} bestaat niet op deze server."
                    ' Backup folder (falling back to the data folder), data folder and log folder
                    ' of the instance.
                    Dim paden = Await conn.QueryFirstAsync(Of (String, String, String))("SELECT CAST(COALESCE(SERVERPROPERTY('InstanceDefaultBackupPath'), SERVERPROPERTY('InstanceDefaultDataPath')) AS nvarchar(400)),
                                CAST(SERVERPROPERTY('InstanceDefaultDataPath') AS nvarchar(400)), CAST(SERVERPROPERTY('InstanceDefaultLogPath') AS nvarchar(400))")
                    ' Joins a folder and a file name with exactly one backslash; a null folder
                    ' gives "\name".
                    Dim doelMap = Function(map As String, naam As String) If(map, "").TrimEnd("\"c) & "\" & naam
                    '** Vrije schijfruimte: nodig is de ruimte voor de back-up en de kopie,
                    '   min wat een vorige testomgeving al inneemt, plus 2 GB marge.
                    Dim ruimte As (Long?, Long?, Long?, Long?)
                    Try
                        ' Sizes in sys.master_files are in 8 KB pages, hence * 8192 for bytes. The
                        ' values are: free bytes on the volume of the source's first data file,
                        ' all files of both sources, their data files only, and the files of
                        ' existing test copies, which REPLACE overwrites. If the query fails, all
                        ' four values stay Nothing.
                        ruimte = Await conn.QueryFirstAsync(Of (Long?, Long?, Long?, Long?))("
SELECT (SELECT TOP (1) CAST(v.available_bytes AS bigint) FROM sys.master_files AS f CROSS APPLY sys.dm_os_volume_stats(f.database_id, f.file_id) AS v
        WHERE f.database_id = DB_ID(@bron) AND f.type = 0),
       (SELECT SUM(CAST(size AS bigint)) * 8192 FROM sys.master_files WHERE database_id IN (DB_ID(@bron), DB_ID(@bronSys))),
       (SELECT SUM(CAST(size AS bigint)) * 8192 FROM sys.master_files WHERE type = 0 AND database_id IN (DB_ID(@bron), DB_ID(@bronSys))),
       (SELECT SUM(CAST(size AS bigint)) * 8192 FROM sys.master_files WHERE database_id IN (DB_ID(@doel), DB_ID(@doelSys)))",
                                                New With {.bron = bron, .bronSys = systeem, .doel = testdb, .doelSys = testdb & "SYSTEM"})
                    Catch e As SqlException
                    End Try
                    ' Without a known free-space value, the check is skipped and the copy
                    ' proceeds.
                    If ruimte.Item1.HasValue Then
                        ' Example: sources 10 GB, their data files 8 GB, old copies 5 GB, giving
                        ' 10 + 8 − 5 + 2 = 15 GB needed.
                        Dim nodig = If(ruimte.Item2, 0) + If(ruimte.Item3, 0) - If(ruimte.Item4, 0) + 2147483648L
                        If ruimte.Item1.Value < nodig Then
                            ' Formats with Belgian Dutch conventions, so 15.5 GB shows as "15,5".
                            Dim gb = Function(b As Long) (b / 1024 / 1024 / 1024).ToString("0.#", Globalization.CultureInfo.GetCultureInfo("nl-BE"))
                            Return $"Te weinig vrije schijfruimte op de server: nodig ongeveer {gb(nodig)} GB, vrij {gb(ruimte.Item1.Value)} GB (op de schijf van {bron}). " &
                                $"Maak eerst ruimte vrij (bv. het logbestand van {bron} verkleinen); de echte database blijft onaangeroerd."
                        End If
                    End If
                    For Each p In paren
                        ' One backup file per source, e.g. "Boek_ERP_testomgeving.bak"; INIT
                        ' overwrites an earlier file of that name, and COPY_ONLY leaves the
                        ' source's regular backup sequence unchanged.
                        Dim bestand = doelMap(paden.Item1, $"{p.Item1}_ERP_testomgeving.bak")
                        waar = $"Backup van {p.Item1}:"
                        voortgang?.Report(waar)
                        Await MetVoortgangAsync(conn, fouten, New CommandDefinition _
                                                ($"BACKUP DATABASE [{p.Item1.Replace("]", "]]")}] TO DISK = @bestand WITH COPY_ONLY, INIT, STATS = 10", New With {.bestand = bestand}, commandTimeout:=0, cancellationToken:=annuleer))
                        '** Databestanden worden .mdf (eerste) en .ndf (volgende) in de datamap,
                        '   logbestanden _log.ldf in de logmap.
                        Dim bestanden = Await conn.QueryAsync(New CommandDefinition("RESTORE FILELISTONLY FROM DISK = @bestand", New With {.bestand = bestand}, commandTimeout:=0, cancellationToken:=annuleer))
                        ' FILELISTONLY rows come back as dynamic rows and are read as
                        ' dictionaries; a Type of "L" marks a log file, and any other type is
                        ' treated as data.
                        Dim logisch = bestanden.Select(Function(x) CType(x, IDictionary(Of String, Object))).
                                                Select(Function(x) (CStr(x("LogicalName")), CStr(x("Type")))).ToList
                        Dim moves As New List(Of String)
                        Dim parameters As New DynamicParameters(New With {.bestand = bestand})
                        Dim dataNr = 0
                        Dim logNr = 0
                        For i = 0 To logisch.Count - 1
                            Dim paar = logisch(i)
                            Dim isLog = paar.Item2 = "L"
                            Dim nr = If(isLog, logNr, dataNr)
                            If isLog Then logNr += 1 Else dataNr += 1
                            ' Files are numbered per kind, e.g. for "BoekTEST": BoekTEST.mdf,
                            ' BoekTEST_1.ndf, BoekTEST_log.ldf, BoekTEST_log_1.ldf.
                            Dim fysiek = p.Item2 & If(isLog, "_log", "") & If(nr = 0, "", "_" & nr.ToString) & If(isLog, ".ldf", If(nr = 0, ".mdf", ".ndf"))
                            parameters.Add("l" & i, paar.Item1)
                            ' Logical and physical names are passed as parameters @l0, @f0, and so
                            ' on, which the MOVE clauses refer to.
                            parameters.Add("f" & i, doelMap(If(isLog, paden.Item3, paden.Item2), fysiek))
                            moves.Add($"MOVE @l{i} TO @f{i}")
                        Next
                        waar = $"{p.Item2} terugzetten:"
                        voortgang?.Report(waar)
                        ' Rolls back and disconnects other sessions on an existing copy so that
                        ' RESTORE can replace it; this is skipped when no copy exists yet.
                        Await conn.ExecuteAsync(New CommandDefinition($"IF DB_ID(@naar) IS NOT NULL ALTER DATABASE [{p.Item2.Replace("]", "]]")}] SET SINGLE_USER WITH ROLLBACK IMMEDIATE", New With {.naar = p.Item2}, commandTimeout:=0, cancellationToken:=annuleer))
                        Await MetVoortgangAsync(conn, fouten, New CommandDefinition _
                                                ($"RESTORE DATABASE [{p.Item2.Replace("]", "]]")}] FROM DISK = @bestand WITH REPLACE, RECOVERY, STATS = 10, {String.Join(", ", moves)}", parameters, commandTimeout:=0, cancellationToken:=annuleer))
                        ' After the restore, the copy is opened to all users again and put in
                        ' simple recovery.
                        Await conn.ExecuteAsync($"ALTER DATABASE [{p.Item2.Replace("]", "]]")}] SET MULTI_USER; ALTER DATABASE [{p.Item2.Replace("]", "]]")}] SET RECOVERY SIMPLE;")
                        For Each logNaam In logisch.Where(Function(x) x.Item2 = "L").Select(Function(x) x.Item1)
                            Try
                                ' The nested EXEC with USE runs CHECKPOINT and the shrink inside
                                ' the copy. The log name sits in a literal within a literal, so '
                                ' becomes ''''. A failed shrink is ignored so the copy still
                                ' completes.
                                Await conn.ExecuteAsync(New CommandDefinition($"EXEC (N'USE [{p.Item2.Replace("]", "]]").Replace("'", "''")}]; CHECKPOINT; DBCC SHRINKFILE (N''{logNaam.Replace("'", "''''")}'', 64) WITH NO_INFOMSGS;')", commandTimeout:=0, cancellationToken:=annuleer))
                            Catch e As SqlException
                            End Try
                            Try
                                ' Sets log growth to fixed 64 MB steps; failures are ignored here
                                ' too.
                                Await conn.ExecuteAsync($"ALTER DATABASE [{p.Item2.Replace("]", "]]")}] MODIFY FILE (NAME = N'{logNaam.Replace("'", "''")}', FILEGROWTH = 64MB)")
                            Catch e As SqlException
                            End Try
                        Next
                        Try
                            ' Deletes the backup file only for a sysadmin login; otherwise, or on
                            ' any error, the .bak stays on disk.
                            Await conn.ExecuteAsync("IF IS_SRVROLEMEMBER('sysadmin') = 1 EXEC master.sys.xp_delete_file 0, @bestand", New With {.bestand = bestand})
                        Catch e As Exception
                        End Try
                    Next
                    voortgang?.Report($"{testdb}SYSTEM aanpassen…")
                    ' Keeps only the company rows of the source database in the system copy.
                    Await conn.ExecuteAsync($"DELETE FROM [{testdb.Replace("]", "]]")}SYSTEM].TALTENIX.company WHERE ISNULL([database], N'') <> @bron", New With {.bron = bron})
                    ' Points those rows to the test database and appends " [TEST]" once; the LIKE
                    ' pattern [[]TEST] matches the literal text "[TEST]". The result is cut to 100
                    ' characters.
                    Await conn.ExecuteAsync($"
UPDATE [{testdb.Replace("]", "]]")}SYSTEM].TALTENIX.company
SET [database] = @doel,
    descr = LEFT(CASE WHEN ISNULL(descr, N'') LIKE N'%[[]TEST]%' THEN descr ELSE ISNULL(descr, N'') + N' [TEST]' END, 100)
WHERE [database] = @bron", New With {.doel = testdb, .bron = bron})
                    voortgang?.Report($"{testdb}: koppelingen op proef…")
                    ' In both copies, if the settings table exists, keys matching the \...\proef
                    ' pattern are set to 1 and the two token keys are deleted, so the copy does
                    ' not carry the source's tokens.
                    For Each db In {testdb, testdb & "SYSTEM"}
                        Await conn.ExecuteAsync($"
IF OBJECT_ID(N'[{db.Replace("]", "]]").Replace("'", "''")}].TALTENIX.settings', N'U') IS NOT NULL
BEGIN
    UPDATE [{db.Replace("]", "]]")}].TALTENIX.settings SET setting_value = N'1' WHERE setting_key LIKE N'PrivoNix\Boekhouding\%\proef';
    DELETE FROM [{db.Replace("]", "]]")}].TALTENIX.settings WHERE setting_key IN (N'ExactAccessToken', N'ExactRefreshToken');
END")
                    Next
                End Using
                ' An empty report clears the progress display, and "" signals success to the
                ' caller.
                voortgang?.Report("")
                Return ""
            Catch e As OperationCanceledException
                ' Cancellation through `annuleer` gives a fixed message; every other failure
                ' returns its own message.
                Return "Afgebroken."
            Catch e As SqlException
                Return e.Message
            Catch e As Exception
                Return e.Message
            End Try
        End Function

    End Class

End Namespace
