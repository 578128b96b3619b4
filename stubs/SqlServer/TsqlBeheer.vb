' SQL Server stand-in (not SQL Server): the bulk copy (SqlBulkCopy's metadata batch, INSERT BULK and the bulk load's
' rows), CREATE DATABASE and BACKUP DATABASE / RESTORE DATABASE for a TDS session. A database is a schema (TsqlVertaler.Schema): a back-up
' is a pg_dump of that schema (and of its ERP procedures' schema) in the file named, a restore loads such a file into the
' schemas of the database named (replacing them) and lists that database in public.tsql_database; msdb.backupset keeps
' each back-up.
Imports System.Text.RegularExpressions
Imports Npgsql

Partial Public Class TsqlUitvoerder

    ' SqlBulkCopy first asks for the target's columns: @@TRANCOUNT, the columns (SET FMTONLY), their collations and aliases
    Private Shared ReadOnly BulkVraag As New Regex("^\s*SELECT\s+@@TRANCOUNT\b.*SET\s+FMTONLY\s+ON;?\s*(?:EXEC\s*\(\s*N'SELECT\s+'\s*\+\s*@Column_Names\s*\+\s*N'\s+FROM\s+(?<t>.+?)'\s*\)|select\s+\*\s+from\s+(?<t>.+?))\s*;?\s*SET\s+FMTONLY\s+OFF",
                                                   RegexOptions.IgnoreCase Or RegexOptions.Singleline)
    Private Shared ReadOnly InsertBulk As New Regex("^\s*insert\s+bulk\s+(?<t>.+?)\s*\(", RegexOptions.IgnoreCase Or RegexOptions.Singleline)

    ''' <summary>SqlBulkCopy's metadata batch and INSERT BULK; False for any other batch.</summary>
    Private Function BulkBatch(c As Ctx, sql As String) As Boolean
        Dim m = BulkVraag.Match(sql)
        If m.Success Then
            Dim naam = PgNaam(c, m.Groups("t").Value.Replace("''", "'"))
            c.Uit.Add(New TdsResultaat With {.Kolommen = New List(Of TdsKolom) From {New TdsKolom With {.Naam = "", .ClrType = GetType(Integer)}},
                                             .Rijen = New List(Of Object()) From {New Object() {If(c.Sessie.Transactie IsNot Nothing, 1, 0)}}})
            Dim kolommen = Pg(c, "SELECT * FROM " & naam & " LIMIT 0", New List(Of NpgsqlParameter), True)
            c.Uit.Add(kolommen)
            Dim collaties As New TdsResultaat With {.Kolommen = New List(Of TdsKolom) From {
                New TdsKolom With {.Naam = "colid", .ClrType = GetType(Integer)}, New TdsKolom With {.Naam = "name", .ClrType = GetType(String)},
                New TdsKolom With {.Naam = "tds_collation_28", .ClrType = GetType(Byte())}, New TdsKolom With {.Naam = "collation_name", .ClrType = GetType(String)}}}
            For i = 0 To kolommen.Kolommen.Count - 1
                Dim tekst = kolommen.Kolommen(i).ClrType Is GetType(String)
                collaties.Rijen.Add({i + 1, kolommen.Kolommen(i).Naam, If(tekst, CObj(TdsAntwoord.Collatie), DBNull.Value), If(tekst, CObj("Latin1_General_CI_AS"), DBNull.Value)})
            Next
            c.Uit.Add(collaties)
            c.Uit.Add(New TdsResultaat With {.Kolommen = New List(Of TdsKolom) From {
                New TdsKolom With {.Naam = "Canonical_Column_Name", .ClrType = GetType(String)}, New TdsKolom With {.Naam = "Aliased_Column_Name", .ClrType = GetType(String)}}})
            Return True
        End If
        m = InsertBulk.Match(sql)
        If Not m.Success Then Return False
        c.Staat.Bulk = PgNaam(c, m.Groups("t").Value)
        Return True
    End Function

    ''' <summary>A T-SQL table name ([dbo].[t], #t, [db].TALTENIX.t) as PostgreSQL names it.</summary>
    Private Shared Function PgNaam(c As Ctx, naam As String) As String
        Dim lt = TsqlLexer.Lees(naam)
        Return New TsqlVertaler(lt, c.Sessie.Database, c.Sessie.Gebruiker, Function(t) "NULL").Expr(0, lt.Count)
    End Function

    Public Function VoerBulkUit(sessie As TdsSessie, kolommen As IList(Of String), rijen As List(Of Object()), Optional ct As Threading.CancellationToken = Nothing) As Integer Implements ITsqlUitvoerder.VoerBulkUit
        Dim c As New Ctx With {.Sessie = sessie, .Staat = Staten.GetOrCreateValue(sessie), .Uit = New List(Of TdsResultaat), .Ct = ct}
        Dim tabel = c.Staat.Bulk
        c.Staat.Bulk = Nothing
        If tabel Is Nothing Then Throw New TdsFout(4804, "A bulk load came without an INSERT BULK before it.")
        If rijen.Count = 0 Then Return 0
        ZetPad(c)
        Dim namen = String.Join(", ", kolommen.Select(Function(k) """" & k.ToLowerInvariant().Replace("""", """""") & """"))
        Dim perKeer = Math.Max(1, 30000 \ Math.Max(1, kolommen.Count))
        For begin = 0 To rijen.Count - 1 Step perKeer
            Dim params As New List(Of NpgsqlParameter), waarden As New List(Of String)
            For Each rij In rijen.Skip(begin).Take(perKeer)
                Dim plekken As New List(Of String)
                For Each w In rij
                    params.Add(MaakParameter(w, ""))
                    plekken.Add("$" & params.Count)
                Next
                waarden.Add("(" & String.Join(", ", plekken) & ")")
            Next
            Pg(c, "INSERT INTO " & tabel & " (" & namen & ") VALUES " & String.Join(", ", waarden), params, False)
        Next
        Return rijen.Count
    End Function

#Region "BACKUP and RESTORE"
    ''' <summary>The file of TO DISK = / FROM DISK = (a Windows path's \ read as /).</summary>
    Private Function Schijf(c As Ctx, a As Integer, b As Integer) As String
        Dim i = a
        While i < b AndAlso Not c.T(i).Iss("DISK") : i += 1 : End While
        If i + 2 >= b OrElse Not c.T(i + 1).IsSym("=") Then Throw New TdsFout(155, "SQL Server stand-in: TO DISK = / FROM DISK = verwacht.")
        Dim e = i + 2
        While e < b AndAlso Not c.T(e).Iss("WITH") : e = Na(c, e) : End While
        Return Convert.ToString(Evalueer(c, i + 2, e)).Replace("\"c, "/"c)
    End Function

    Private Shared Function BestaatDb(c As Ctx, db As String) As Boolean
        Using cmd As New NpgsqlCommand("SELECT 1 FROM public.tsql_database WHERE name = $1::citext", c.Sessie.Verbinding, c.Sessie.Transactie)
            cmd.Parameters.Add(New NpgsqlParameter With {.Value = db})
            Return cmd.ExecuteScalar() IsNot Nothing
        End Using
    End Function

    ''' <summary>CREATE DATABASE [db]: its (empty) schema, listed in public.tsql_database.</summary>
    Private Sub MaakDatabase(c As Ctx, db As String)
        If BestaatDb(c, db) Then Throw New TdsFout(1801, $"Database '{db}' already exists. Choose a different database name.")
        Pg(c, "CREATE SCHEMA IF NOT EXISTS " & TsqlVertaler.Schema(db), New List(Of NpgsqlParameter), False)
        Pg(c, "INSERT INTO public.tsql_database (database_id, name) SELECT max(database_id) + 1, $1 FROM public.tsql_database",
           New List(Of NpgsqlParameter) From {New NpgsqlParameter With {.Value = db}}, False)
    End Sub

    ''' <summary>BACKUP DATABASE [db] TO DISK = @bestand [WITH ...]: pg_dump of the database's schema into that file.</summary>
    Private Sub Backup(c As Ctx, a As Integer, b As Integer)
        If Not Tk(c, a + 1).Iss("DATABASE") Then Throw New TdsFout(50000, "SQL Server stand-in: enkel BACKUP DATABASE wordt ondersteund.")
        Dim db = c.T(a + 2).Waarde
        If Not BestaatDb(c, db) Then Throw New TdsFout(911, $"Database '{db}' does not exist. Make sure that the name is entered correctly.")
        Dim bestand = Schijf(c, a + 3, b)
        Dim begin = DateTime.Now
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(bestand)))
        ' a company database's back-up holds its ERP procedures too (they name its tables)
        Dim schemas As New List(Of String) From {"-n", TsqlVertaler.Schema(db)}
        If Not db.EndsWith("SYSTEM", StringComparison.OrdinalIgnoreCase) Then schemas.AddRange({"-n", TsqlVertaler.ErpSchema(db)})
        PgProgramma(c, "pg_dump", schemas.Concat({"-Fc", "-f", bestand}).ToArray())
        Pg(c, "INSERT INTO msdb.backupset (database_name, type, backup_start_date, backup_finish_date, physical_device_name) VALUES ($1, 'D', $2, localtimestamp, $3)",
           New List(Of NpgsqlParameter) From {New NpgsqlParameter With {.Value = db}, New NpgsqlParameter With {.Value = begin}, New NpgsqlParameter With {.Value = bestand}}, False)
    End Sub

    ''' <summary>The schemas a back-up file holds (pg_restore -l): the database's, then its ERP procedures' if any.</summary>
    Private Shared Function SchemasInBestand(c As Ctx, bestand As String) As List(Of String)
        If Not File.Exists(bestand) Then Throw New TdsFout(3201, $"Cannot open backup device '{bestand}'. Operating system error 2(The system cannot find the file specified.).")
        Dim r = Regex.Matches(PgProgramma(c, "pg_restore", {"-l", bestand}), "^\d+; \d+ \d+ SCHEMA - (\S+) ", RegexOptions.Multiline).
            Select(Function(m) m.Groups(1).Value).OrderBy(Function(x) x = "erp" OrElse x.EndsWith("_erp")).ToList()
        If r.Count = 0 Then Throw New TdsFout(3241, $"The media family on device '{bestand}' is incorrectly formed.")
        Return r
    End Function

    ''' <summary>RESTORE FILELISTONLY FROM DISK = f (the data and log file of the back-up) and RESTORE DATABASE [db] FROM DISK = f
    ''' [WITH REPLACE, MOVE ...]: the back-up's schema, renamed to the database's, replaces that schema.</summary>
    Private Sub Restore(c As Ctx, a As Integer, b As Integer)
        Dim bestand = Schijf(c, a + 1, b)
        Dim bronnen = SchemasInBestand(c, bestand)
        Dim bron = bronnen(0)
        If Tk(c, a + 1).Iss("FILELISTONLY") Then
            Dim r As New TdsResultaat With {.Kolommen = New List(Of TdsKolom) From {New TdsKolom With {.Naam = "LogicalName", .ClrType = GetType(String)},
                New TdsKolom With {.Naam = "PhysicalName", .ClrType = GetType(String)}, New TdsKolom With {.Naam = "Type", .ClrType = GetType(String)}}}
            r.Rijen.Add({bron, bestand, "D"})
            r.Rijen.Add({bron & "_log", bestand, "L"})
            c.Uit.Add(r)
            Return
        End If
        If Not Tk(c, a + 1).Iss("DATABASE") Then Throw New TdsFout(50000, "SQL Server stand-in: enkel RESTORE DATABASE en RESTORE FILELISTONLY worden ondersteund.")
        Dim db = c.T(a + 2).Waarde
        ' the file's schemas become the database's; a company database's names of its system database follow it
        Dim paren As New Dictionary(Of String, String) From {{bron, TsqlVertaler.Schema(db)}}
        If bronnen.Count > 1 Then paren(bronnen(1)) = TsqlVertaler.ErpSchema(db)
        Dim sql As New StringBuilder(String.Concat(paren.Values.Select(Function(x) "DROP SCHEMA IF EXISTS " & x & " CASCADE;" & vbLf)))
        If Not db.EndsWith("SYSTEM", StringComparison.OrdinalIgnoreCase) AndAlso Not paren.ContainsKey(bron & "_sys") Then paren(bron & "_sys") = TsqlVertaler.Schema(db & "SYSTEM")
        Dim woord As New Regex("(?<![\w$""])(" & String.Join("|", paren.Keys.Select(Function(x) Regex.Escape(x))) & ")(?![\w$])")
        Dim naar = Function(m As Match) paren(m.Value)
        Dim kopie = False                                     ' COPY's data lines stay as they are
        For Each regel In PgProgramma(c, "pg_restore", {"-f", "-", bestand}).Split(vbLf)
            If kopie Then
                kopie = regel <> "\."
                sql.Append(regel).Append(vbLf)
                Continue For
            End If
            kopie = regel.StartsWith("COPY ") AndAlso regel.EndsWith("FROM stdin;")
            sql.Append(woord.Replace(regel, naar)).Append(vbLf)
        Next
        PgProgramma(c, "psql", {"-X", "-q", "-1", "-v", "ON_ERROR_STOP=1", "-f", "-"}, sql.ToString())
        Pg(c, "INSERT INTO public.tsql_database (database_id, name) SELECT max(database_id) + 1, $1 FROM public.tsql_database ON CONFLICT (name) DO NOTHING",
           New List(Of NpgsqlParameter) From {New NpgsqlParameter With {.Value = db}}, False)
    End Sub

    ''' <summary>Runs one of PostgreSQL's programs (PRIVONIX_PGBIN, else Debian's 15, else PATH) on the session's server and database.</summary>
    Private Shared Function PgProgramma(c As Ctx, naam As String, args As String(), Optional invoer As String = Nothing) As String
        Dim map = If(Environment.GetEnvironmentVariable("PRIVONIX_PGBIN"), "/usr/lib/postgresql/15/bin")
        Dim cs As New NpgsqlConnectionStringBuilder(c.Sessie.Verbinding.ConnectionString)
        Dim psi As New Diagnostics.ProcessStartInfo(If(File.Exists(Path.Combine(map, naam)), Path.Combine(map, naam), naam)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True, .RedirectStandardInput = invoer IsNot Nothing}
        ' pg_restore only reads the file here: it gets no server
        For Each x In If(naam = "pg_restore", {}, {"-h", cs.Host, "-p", cs.Port.ToString(), "-U", cs.Username, "-d", cs.Database}).Concat(args)
            psi.ArgumentList.Add(x)
        Next
        Using p = Diagnostics.Process.Start(psi)
            Dim uit = p.StandardOutput.ReadToEndAsync(), fout = p.StandardError.ReadToEndAsync()
            If invoer IsNot Nothing Then p.StandardInput.Write(invoer) : p.StandardInput.Close()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New TdsFout(3013, $"{naam}: {fout.Result.Trim()}")
            Return uit.Result
        End Using
    End Function
#End Region

End Class
