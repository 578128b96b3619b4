' Checks a SQL Server instance and the ERP's databases, turns each finding into a rated report
' row, and can apply a few of the suggested repairs. ControleerAsync runs the server-wide probes
' first, then checks each database's settings, size, backups, statistics and fragmentation, and
' ends with the server's missing-index suggestions. Each failing query becomes an unrated row, so
' one refused query does not stop the rest. OplossenAsync and IndexMakenAsync act on rows from
' that report and accept only names that Databases returns. Queries that must run inside one
' database get their own connection from OpenOpAsync; all others go through the shared database
' object's OpenAsync.
Imports System.Globalization
Imports PrivoNix.Beheer
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Beheer

    ''' <summary>
    ''' SQL Server-implementatie van <see cref="IDatabaseControle"/>.
    ''' </summary>
    ''' <remarks>
    ''' Twee delen: (1) de feiten die de server zelf meldt: instellingen, back-ups,
    ''' statistieken en indexen die hij zou willen, en (2) de grootte van de database
    ''' tegenover de limieten van SQL Express.
    ''' </remarks>
    Public Class SqlDatabaseControle
        Implements IDatabaseControle

        ''' <summary>
        ''' Source of the connection string, the system database name and the opened connections;
        ''' every method here depends on it.
        ''' </summary>
        Private ReadOnly _db As TaltenixDatabase

        Public Sub New(db As TaltenixDatabase)
            _db = db
        End Sub

        ''' <summary>De naam van het bedrijf, zoals in de verbindingsgegevens.</summary>
        Private ReadOnly Property Bedrijf As String
            Get
                ' Reads only the catalog of the configured connection string; when the string
                ' names no catalog this is empty, and Databases then drops it.
                Return New SqlConnectionStringBuilder(_db.ConnectionString).InitialCatalog
            End Get
        End Property

        ''' <summary>De databases die het ERP gebruikt.</summary>
        Private Function Databases() As String()
            ' Company database first, system database second; empty names are removed and a
            ' case-insensitive duplicate keeps one entry, so the array holds zero, one or two
            ' names. ControleerIndexenAsync relies on this order through db(0) and db.Last.
            Return {Bedrijf, _db.SysteemDatabase}.Where(Function(d) d <> "").Distinct(StringComparer.OrdinalIgnoreCase).ToArray
        End Function

        ''' <summary>Zet een naam tussen vierkante haken.</summary>
        Private Shared Function Q(naam As String) As String
            ' Doubling a closing bracket keeps it from ending the identifier early, e.g. a]b
            ' becomes [a]]b]; OplossenAsync builds its ALTER DATABASE text with this.
            Return "[" & naam.Replace("]", "]]") & "]"
        End Function

        Private Shared Function Mb(megabyte As Double) As String
            ' Belgian Dutch formatting gives a decimal comma: 512 stays "512 MB", and 1536 is
            ' divided by 1024 to give "1,5 GB".
            If megabyte < 1024 Then Return megabyte.ToString("0", CultureInfo.GetCultureInfo("nl-BE")) & " MB"
            Return (megabyte / 1024).ToString("0.0", CultureInfo.GetCultureInfo("nl-BE")) & " GB"
        End Function

        ''' <summary>
        ''' Turns a finish time into report text; a missing time reads as "nooit".
        ''' </summary>
        Private Shared Function Geleden(d As Date?) As String
            If Not d.HasValue Then Return "nooit"
            Dim dagen = (Date.Now - d.Value).TotalDays
            ' Anything under one day, including a time slightly in the future (negative days), is
            ' shown as today with its clock time.
            If dagen < 1 Then Return VtF($"vandaag {d.Value:HH:mm}")
            If Math.Floor(dagen) = 1 Then Return VtF($"1 dag geleden ({d.Value:dd/MM/yyyy})")
            ' Days are floored, so 3.7 days gives "3 dagen geleden" with the date in
            ' day/month/year order.
            Return VtF($"{Math.Floor(dagen):0} dagen geleden ({d.Value:dd/MM/yyyy})")
        End Function

        Private Shared Function Kort(s As String, n As Integer) As String
            ' A null input is treated as empty so Length is safe.
            s = If(s, "")
            If s.Length <= n Then Return s
            ' Keeps n-1 characters plus an ellipsis, so a long result is exactly n characters;
            ' callers pass 120.
            Return s.Substring(0, n - 1) & "…"
        End Function

        ''' <summary>
        ''' Row shape for the per-database settings query; Dapper fills each property from the
        ''' column alias of the same name.
        ''' </summary>
        Private Class DbInfo
            Public Property Naam As String = ""
            Public Property AutoClose As Boolean
            Public Property AutoShrink As Boolean
            Public Property Herstel As String = ""
            Public Property Compat As Integer
            Public Property PaginaControle As String = ""
            ''' <summary>
            ''' Sizes in MB, from sys.master_files pages of 8 KB summed per file type (0 data, 1
            ''' log): 1280 pages * 8 / 1024 = 10 MB.
            ''' </summary>
            Public Property DataMb As Double
            Public Property LogMb As Double
        End Class

#Region "Controle"

        Public Async Function ControleerAsync() As Task(Of DatabaseRapport) Implements IDatabaseControle.ControleerAsync
            Dim r As New DatabaseRapport
            ' Shared error recorder: a failed check becomes a row with Ernst Niet and the
            ' exception message instead of aborting the whole report.
            Dim Fout = Sub(code As String, titel As String, db As String, ex As Exception)
                           r.Controles.Add(New DbControle With {.Code = code, .Titel = titel, .Database = db, .Ernst = ControleErnst.Niet,
                               .Waarde = "niet na te kijken", .Uitleg = Vt("Geen toegang of niet beschikbaar: ") & ex.Message})
                       End Sub

            ' This one connection serves the server probes, the per-database settings and the
            ' backup history; the statistics and index queries open their own connections.
            Using cn = Await _db.OpenAsync()

                ' --- De server ---------------------------------

                Dim versie As Integer = 0
                ' Both stay at their defaults when the server query fails, which later skips the
                ' compatibility and Express-size checks.
                Dim express As Boolean = False
                Try
                    Dim srv = Await cn.QuerySingleAsync(Of (String, String, String, Integer?))(
                        "SELECT CAST(@@SERVERNAME AS nvarchar(200)), CAST(SERVERPROPERTY('ProductVersion') AS nvarchar(50)), CAST(SERVERPROPERTY('Edition') AS nvarchar(100)),
                                CAST(SERVERPROPERTY('ProductMajorVersion') AS int)")
                    r.Server = srv.Item1
                    versie = srv.Item4.GetValueOrDefault
                    ' The Express flag comes from a case-insensitive search of the edition text
                    ' and decides whether the size-limit check runs.
                    express = If(srv.Item3, "").Contains("Express", StringComparison.OrdinalIgnoreCase)
                    Dim namen As New Dictionary(Of Integer, String) From {
                        {17, "SQL Server 2025"}, {16, "SQL Server 2022"}, {15, "SQL Server 2019"},
                        {14, "SQL Server 2017"}, {13, "SQL Server 2016"}}
                    ' A major version missing from the table gives plain "SQL Server", with the
                    ' edition and full product version appended.
                    Dim sqlNaam = If(namen.ContainsKey(versie), namen(versie), "SQL Server")
                    r.Versie = $"{sqlNaam} {srv.Item3} ({srv.Item2})"
                Catch ex As Exception
                    r.Versie = "?"
                End Try
                Try
                    ' Failure is ignored on purpose: ServerGestart stays null and the
                    ' missing-index explanation just leaves out its restart phrase.
                    r.ServerGestart = Await cn.ExecuteScalarAsync(Of Date?)("SELECT sqlserver_start_time FROM sys.dm_os_sys_info")
                Catch
                End Try
                Try
                    ' One untimed round trip first, so opening costs and warm-up stay out of the
                    ' average.
                    Await cn.ExecuteScalarAsync(Of Integer)("SELECT 1")
                    Dim watch = Stopwatch.StartNew
                    For i = 1 To 10
                        Await cn.ExecuteScalarAsync(Of Integer)("SELECT 1")
                    Next
                    ' Average of ten round trips: 25 ms in total gives 2.5 ms, which is OK; under
                    ' 15 ms is Info, under 40 ms Waarschuwing, and anything slower Kritisch.
                    Dim ms As Double = watch.Elapsed.TotalMilliseconds / 10
                    r.Controles.Add(New DbControle With {.Code = "antwoordtijd", .Titel = "Antwoordtijd van de server",
                        .Waarde = ms.ToString("0.0", CultureInfo.GetCultureInfo("nl-BE")) & Vt(" ms per vraag"),
                        .Ernst = If(ms < 3, ControleErnst.OK, If(ms < 15, ControleErnst.Info, If(ms < 40, ControleErnst.Waarschuwing, ControleErnst.Kritisch))),
                        .Uitleg = "Hoe lang één heen-en-terug naar de server duurt. Op het lokale netwerk minder dan een paar ms; via internet of een trage VPN loopt dat op, en een scherm met veel kleine vragen wordt dan traag (ook in TALTENIX)."})
                Catch ex As Exception
                    Fout("antwoordtijd", "Antwoordtijd van de server", "", ex)
                End Try

                ' --- Per database ------------------------------

                For Each db In Databases()
                    ' Stays Nothing when the database name is not in sys.databases; such a
                    ' database then gets no rows at all.
                    Dim i As DbInfo = Nothing

                    Try
                        i = Await cn.QuerySingleOrDefaultAsync(Of DbInfo)("
SELECT d.name AS Naam, CAST(d.is_auto_close_on AS bit) AS AutoClose, CAST(d.is_auto_shrink_on AS bit) AS AutoShrink, d.recovery_model_desc AS Herstel,
       d.compatibility_level AS Compat, d.page_verify_option_desc AS PaginaControle,
       ISNULL((SELECT SUM(CAST(f.size AS float)) * 8 / 1024 FROM sys.master_files AS f WHERE f.database_id = d.database_id AND f.type = 0), 0) AS DataMb,
       ISNULL((SELECT SUM(CAST(f.size AS float)) * 8 / 1024 FROM sys.master_files AS f WHERE f.database_id = d.database_id AND f.type = 1), 0) AS LogMb
FROM sys.databases AS d WHERE d.name = @db", New With {.db = db})
                    Catch ex As Exception
                        Fout("instellingen", "Instellingen", db, ex)
                        ' Without the settings row the remaining checks for this database have no
                        ' sizes or recovery model, so the loop moves on.
                        Continue For
                    End Try
                    If i Is Nothing Then Continue For

                    ' Oplossing is filled only when the setting is on; OplossenAsync matches on
                    ' this row's Code to switch it off.
                    r.Controles.Add(New DbControle With {.Code = "auto_close", .Titel = "AUTO_CLOSE", .Database = db,
                        .Waarde = If(i.AutoClose, "aan", "uit"),
                        .Ernst = If(i.AutoClose, ControleErnst.Kritisch, ControleErnst.OK),
                        .Uitleg = "Aan: de server sluit de database telkens niemand ze gebruikt, en heropent ze bij de volgende vraag. Dat geeft willekeurige vertragingen van seconden " &
                                  "(in TALTENIX en hier), zeker bij de systeemdatabase. Moet uit staan.",
                        .Oplossing = If(i.AutoClose, "AUTO_CLOSE uitzetten", "")})
                    r.Controles.Add(New DbControle With {.Code = "auto_shrink", .Titel = "AUTO_SHRINK", .Database = db,
                        .Waarde = If(i.AutoShrink, "aan", "uit"),
                        .Ernst = If(i.AutoShrink, ControleErnst.Waarschuwing, ControleErnst.OK),
                        .Uitleg = "Aan: de server verkleint de bestanden af en toe automatisch. Dat kost veel werk, versnippert de indexen en de bestanden groeien daarna toch weer. " &
                                  "Hoort uit te staan.",
                        .Oplossing = If(i.AutoShrink, "AUTO_SHRINK uitzetten", "")})
                    ' The comparison ignores case, and any value other than CHECKSUM counts as a
                    ' warning.
                    Dim paginaControle As Boolean = String.Equals(i.PaginaControle, "CHECKSUM", StringComparison.OrdinalIgnoreCase)
                    r.Controles.Add(New DbControle With {.Code = "page_verify", .Titel = "Paginacontrole", .Database = db,
                        .Waarde = i.PaginaControle,
                        .Ernst = If(paginaControle, ControleErnst.OK, ControleErnst.Waarschuwing),
                        .Uitleg = "CHECKSUM laat de server beschadigde pagina's (schijffouten) meteen opmerken. Oudere databases staan soms nog op TORN_PAGE_DETECTION of NONE.",
                        .Oplossing = If(paginaControle, "", "Op CHECKSUM zetten")})
                    ' The server level is the major version times ten: a server at 16 reports 160,
                    ' so a database at 150 gets an Info row. This is skipped when the version is
                    ' unknown (0).
                    If versie > 0 AndAlso i.Compat < versie * 10 Then
                        r.Controles.Add(New DbControle With {.Code = "compat", .Titel = "Compatibiliteitsniveau", .Database = db,
                            .Waarde = VtF($"{i.Compat} (server: {versie * 10})"),
                            .Ernst = ControleErnst.Info,
                            .Uitleg = "Ter info: de database rekent zoals een oudere versie van SQL Server. Dat is geen fout; een ander niveau kan zoekopdrachten sneller of " &
                                      "trager maken. Enkel wijzigen na overleg."})
                    End If
                    If express Then
                        ' The limit in MB depends on the major version: 51200 (shown as 50,0 GB)
                        ' from 17 up, 10240 (10,0 GB) below. With 7000 MB of data on 10240, pct is
                        ' about 68, which is above 65 and so Waarschuwing; above 85 is Kritisch.
                        Dim limiet As Double = If(versie >= 17, 51200, 10240)
                        Dim pct As Double = i.DataMb / limiet * 100
                        r.Controles.Add(New DbControle With {.Code = "express", .Titel = "Grootte (SQL Express)", .Database = db,
                            .Waarde = VtF($"{Mb(i.DataMb)} van {Mb(limiet)} ({pct:0} %)"),
                            .Ernst = If(pct > 85, ControleErnst.Kritisch, If(pct > 65, ControleErnst.Waarschuwing, ControleErnst.OK)),
                            .Uitleg = VtF($"SQL Express laat per database maximaal {Mb(limiet)} gegevens toe (zonder het logbestand). Daarboven kan niemand nog iets bewaren. ") &
                                      Vt("Tijdig overschakelen naar een andere editie of archiveren.")})
                    End If

                    Try
                        ' The newest full backup (type D) and the newest log backup (type L) from
                        ' msdb; a database with no history returns two nulls.
                        Dim d = Await cn.QuerySingleAsync(Of (Date?, Date?))("
SELECT MAX(CASE WHEN type = 'D' THEN backup_finish_date END), MAX(CASE WHEN type = 'L' THEN backup_finish_date END)
FROM msdb.dbo.backupset WHERE database_name = @db", New With {.db = db})
                        Dim volledig = d.Item1
                        ' No full backup is treated as 9999 days, so it is always Kritisch; up to
                        ' 1.5 days is OK and up to 7 days Waarschuwing.
                        Dim dagenVolledig = If(volledig.HasValue, (Date.Now - volledig.Value).TotalDays, 9999)
                        r.Controles.Add(New DbControle With {.Code = "backup", .Titel = "Laatste volledige back-up", .Database = db,
                            .Waarde = Geleden(volledig),
                            .Ernst = If(dagenVolledig <= 1.5, ControleErnst.OK, If(dagenVolledig <= 7, ControleErnst.Waarschuwing, ControleErnst.Kritisch)),
                            .Uitleg = "Volgens de server zelf (msdb). Een back-up met een ander programma dat de server niet meldt, staat hier niet. Minstens dagelijks."})

                        Dim logback = d.Item2
                        ' Any recovery model other than SIMPLE needs log backups to free the log.
                        Dim logbackNodig = i.Herstel <> "SIMPLE"
                        Dim dagenLog = If(logback.HasValue, (Date.Now - logback.Value).TotalDays, 9999)
                        If logbackNodig Then
                            ' The log counts as large only above both 1 GB and the data size: 1500
                            ' MB of log next to 500 MB of data is large, but 3000 MB next to 4000
                            ' MB is not.
                            Dim groot As Boolean = i.LogMb > Math.Max(1024, i.DataMb)
                            r.Controles.Add(New DbControle With {.Code = "log", .Titel = "Logbestand", .Database = db,
                                .Waarde = VtF($"{i.Herstel}, log {Mb(i.LogMb)} (gegevens {Mb(i.DataMb)}), laatste logback-up {Geleden(logback)}"),
                                .Ernst = If(dagenLog > 2 AndAlso groot, ControleErnst.Kritisch, If(dagenLog > 2, ControleErnst.Waarschuwing, ControleErnst.OK)),
                                .Uitleg = VtF($"Herstelmodel {i.Herstel}: het logbestand wordt pas vrijgegeven na een logback-up. Zonder regelmatige logback-ups groeit het ") &
                                          Vt("tot de schijf vol is. Ofwel logback-ups plannen (bv. elk uur), ofwel het herstelmodel op SIMPLE zetten als dagelijkse back-ups volstaan.")})
                        Else
                            r.Controles.Add(New DbControle With {.Code = "log", .Titel = "Logbestand", .Database = db,
                                .Waarde = $"SIMPLE, log {Mb(i.LogMb)}",
                                .Ernst = ControleErnst.OK,
                                .Uitleg = "Herstelmodel SIMPLE: het log wordt vanzelf vrijgegeven; terugzetten kan tot de laatste volledige back-up."})
                        End If
                    Catch ex As Exception
                        Fout("backup", "Back-ups", db, ex)
                    End Try

                    Try
                        ' sys.stats and the fragmentation function read the current database, so
                        ' this connection is opened on the checked database itself; it is disposed
                        ' after both queries.
                        Using cn2 = Await OpenOpAsync(db)
                            ' Per user table with at least 5000 rows, takes the highest share of
                            ' modified rows among its statistics and keeps those above 20 %. At
                            ' most 100 tables are listed, highest share first, so the count also
                            ' stops at 100.
                            Dim verouderd = Await cn2.QuerySingleAsync(Of (Integer, String))("
SELECT COUNT(*), STRING_AGG(CAST(t AS nvarchar(max)), N', ') WITHIN GROUP (ORDER BY m DESC)
FROM (SELECT TOP (100) OBJECT_NAME(s.object_id) AS t, MAX(CAST(sp.modification_counter AS float) / NULLIF(sp.rows, 0)) AS m
      FROM sys.stats AS s CROSS APPLY sys.dm_db_stats_properties(s.object_id, s.stats_id) AS sp
      WHERE OBJECTPROPERTY(s.object_id, 'IsUserTable') = 1 AND sp.rows >= 5000 AND sp.modification_counter > sp.rows * 0.2
      GROUP BY s.object_id ORDER BY m DESC) AS x")
                            r.Controles.Add(New DbControle With {.Code = "statistieken", .Titel = "Statistieken", .Database = db,
                                .Waarde = If(verouderd.Item1 = 0, "bijgewerkt", VtF($"{verouderd.Item1} tabel(len) met verouderde statistieken") & If(verouderd.Item2 <> "", ": " & Kort(verouderd.Item2, 120), "")),
                                .Ernst = If(verouderd.Item1 = 0, ControleErnst.OK, If(verouderd.Item1 > 10, ControleErnst.Kritisch, ControleErnst.Waarschuwing)),
                                .Uitleg = "SQL Server kiest hoe hij een vraag uitvoert op basis van statistieken over de gegevens. Is meer dan 20 % van een tabel gewijzigd sinds de laatste keer, " &
                                          "dan kiest hij soms een traag plan. Bijwerken is veilig en kan tijdens het werk.",
                                .Oplossing = If(verouderd.Item1 = 0, "", "Statistieken bijwerken")})

                            ' Uses the fast LIMITED scan, skips heaps (index_id 0) and indexes
                            ' under 1000 pages, and lists each table once as its name plus its
                            ' worst fragmentation percent. At most 100 tables, largest index
                            ' first.
                            Dim frag = Await cn2.QuerySingleAsync(Of (Integer, String))("
SELECT COUNT(*), STRING_AGG(CAST(t AS nvarchar(max)), N', ')
FROM (SELECT TOP (100) OBJECT_NAME(p.object_id) + N' ' + CAST(CAST(MAX(p.avg_fragmentation_in_percent) AS int) AS nvarchar(5)) + N'%' AS t
      FROM sys.dm_db_index_physical_stats(DB_ID(), NULL, NULL, NULL, 'LIMITED') AS p
      WHERE p.page_count >= 1000 AND p.avg_fragmentation_in_percent > 30 AND p.index_id > 0
      GROUP BY p.object_id ORDER BY MAX(p.page_count) DESC) AS x")
                            ' This row gets no Oplossing, and its code has no branch in
                            ' OplossenAsync, so a repair request for it only returns the "not
                            ' handled" message.
                            r.Controles.Add(New DbControle With {.Code = "versnippering", .Titel = "Versnipperde indexen", .Database = db,
                                .Waarde = If(frag.Item1 = 0, "geen", VtF($"{frag.Item1} tabel(len): ") & Kort(frag.Item2, 120)),
                                .Ernst = If(frag.Item1 = 0, ControleErnst.OK, If(frag.Item1 > 15, ControleErnst.Waarschuwing, ControleErnst.Info)),
                                .Uitleg = "Indexen van grote tabellen die voor meer dan 30 % versnipperd zijn. Op een SSD is de invloed meestal klein; herbouwen hoort in een " &
                                          "wekelijks onderhoudsplan buiten de werkuren, niet tijdens het werk."})
                        End Using
                    Catch ex As Exception
                        Fout("statistieken", "Statistieken en indexen", db, ex)
                    End Try
                Next

                Try
                    ' Opens a second connection while cn is still open; the full list is also kept
                    ' on the report for the detail view.
                    Dim indexen = Await ControleerIndexenAsync()
                    r.Indexen = indexen
                    ' Belang at or above 10000 counts as important and raises the row to
                    ' Waarschuwing; suggestions that are all below it give only Info.
                    Dim belangrijk = indexen.Where(Function(v) v.Belang >= 10000).Count
                    r.Controles.Add(New DbControle With {.Code = "indexen", .Titel = "Ontbrekende indexen", .Database = "",
                        .Waarde = If(indexen.Count = 0, "geen voorstellen", VtF($"{indexen.Count} voorstel(len), waarvan {belangrijk} met veel belang")),
                        .Ernst = If(belangrijk > 0, ControleErnst.Waarschuwing, If(indexen.Count > 0, ControleErnst.Info, ControleErnst.OK)),
                        .Uitleg = Vt("SQL Server houdt bij welke index een zoekopdracht had geholpen") &
                                  If(r.ServerGestart.HasValue, VtF($" (sinds de herstart van {r.ServerGestart.Value:dd/MM/yyyy HH:mm})"), "") &
                                  Vt(". Een voorstel, geen opdracht: elke index maakt het bewaren iets trager. Kies enkel voorstellen met veel gebruik en belang (zie de " &
                                     "lijst hieronder).")})
                Catch ex As Exception
                    Fout("indexen", "Ontbrekende indexen", "", ex)
                End Try
            End Using

            ' Sorting Boolean keys descending puts True first: Kritisch rows, then Waarschuwing,
            ' then Info and Niet, with OK last. LINQ's ordering is stable, so rows keep their
            ' gathering order within each group.
            r.Controles = r.Controles.OrderByDescending(Function(c) c.Ernst = ControleErnst.Kritisch).
                                      ThenByDescending(Function(c) c.Ernst = ControleErnst.Waarschuwing).
                                      ThenBy(Function(c) c.Ernst = ControleErnst.OK).ToList
            Return r
        End Function

        ''' <summary>De ontbrekende indexen die SQL Server zelf meldt, als klaar opdracht.</summary>
        Private Async Function ControleerIndexenAsync() As Task(Of List(Of IndexVoorstel))
            Dim db = Databases()
            Using cn = Await _db.OpenAsync()
                ' Across both databases the top 20 by Belang, which is average cost times impact
                ' percent times seeks plus scans: cost 5, 50 % and 40 uses give 10000. Only
                ' suggestions with at least 10 uses and at least 30 % impact are kept.
                Dim lijst = (Await cn.QueryAsync(Of IndexVoorstel)("
SELECT TOP (20) DB_NAME(d.database_id) AS [Database], d.statement AS Tabel, ISNULL(d.equality_columns, N'') AS GelijkKolommen,
       ISNULL(d.inequality_columns, N'') AS OngelijkKolommen, ISNULL(d.included_columns, N'') AS ExtraKolommen,
       s.user_seeks + s.user_scans AS Gebruik, s.avg_user_impact AS WinstPct,
       s.avg_total_user_cost * s.avg_user_impact * (s.user_seeks + s.user_scans) AS Belang
FROM sys.dm_db_missing_index_details AS d
JOIN sys.dm_db_missing_index_groups AS g ON g.index_handle = d.index_handle
JOIN sys.dm_db_missing_index_group_stats AS s ON s.group_handle = g.index_group_handle
WHERE d.database_id IN (DB_ID(@a), DB_ID(@b)) AND s.user_seeks + s.user_scans >= 10 AND s.avg_user_impact >= 30
ORDER BY Belang DESC", New With {.a = db(0), .b = db.Last})).ToList
                For Each v In lijst
                    ' Each suggestion carries its ready-made statement so the screen can show
                    ' exactly what IndexMakenAsync would run.
                    v.Opdracht = IndexOpdracht(v)
                Next
                Return lijst
            End Using
        End Function

#End Region

#Region "Oplossen"

        Public Async Function OplossenAsync(c As DbControle) As Task(Of String) Implements IDatabaseControle.OplossenAsync
            ' Only the ERP's own databases are accepted; server-wide rows with an empty Database,
            ' such as the response time or the index summary, stop here.
            If Not Databases().Contains(c.Database, StringComparer.OrdinalIgnoreCase) Then Return "Onbekende database."

            Dim sql As String
            Select Case c.Code
                Case "auto_close"
                    ' The database name in the statement passes through Q and has already been
                    ' checked against Databases.
                    sql = $"ALTER DATABASE {Q(c.Database)} SET AUTO_CLOSE OFF;"
                Case "auto_shrink"
                    sql = $"ALTER DATABASE {Q(c.Database)} SET AUTO_SHRINK OFF;"
                Case "page_verify"
                    sql = $"ALTER DATABASE {Q(c.Database)} SET PAGE_VERIFY CHECKSUM;"
                Case "statistieken"
                    Using cn2 = Await OpenOpAsync(c.Database)
                        ' sp_updatestats works on the current database, so it runs on a connection
                        ' to the chosen database with a 30-minute timeout and returns without
                        ' reaching the shared ALTER step below.
                        Await cn2.ExecuteAsync("EXEC sp_updatestats;", commandTimeout:=1800)
                    End Using
                    Return "Statistieken bijgewerkt."
                Case Else
                    ' Codes without a repair end here before any connection is opened.
                    Return "Dit lost het ERP niet zelf op."
            End Select

            Using cn = Await _db.OpenAsync()
                ' Errors from the ALTER statement are not caught here and reach the caller.
                Await cn.ExecuteAsync(sql, commandTimeout:=120)
            End Using
            Return "Gedaan."
        End Function

#End Region

#Region "Indexen maken"

        ''' <summary>
        ''' De klaar opdracht voor een index.
        ''' </summary>
        Public Shared Function IndexOpdracht(v As IndexVoorstel) As String
            ' Equality columns come before inequality columns, and an empty list is skipped, so
            ' "[Klant]" and "[Datum]" give "[Klant], [Datum]".
            Dim kolommen = String.Join(", ", {v.GelijkKolommen, v.OngelijkKolommen}.Where(Function(x) x <> ""))
            ' The last part of the qualified table name without brackets: [db].[dbo].[Orders]
            ' becomes Orders.
            Dim tabel = v.Tabel.Split("."c).Last.Trim("["c, "]"c)
            ' Built from the table and column names without brackets or spaces, e.g.
            ' IX_ERP_Orders_Klant_Datum.
            Dim naam = $"IX_ERP_{tabel}_{String.Join("_", kolommen.Split(","c).Select(Function(k) k.Trim.Trim("["c, "]"c))).Replace(" ", "")}"
            ' Cut to 120 characters so the name stays under SQL Server's 128-character identifier
            ' limit.
            If naam.Length > 120 Then naam = naam.Substring(0, 120)
            ' The ON clause uses the table text as the server reported it, which names the
            ' database, so the statement works from the main connection. Example: CREATE
            ' NONCLUSTERED INDEX [IX_ERP_Orders_Klant_Datum] ON [db].[dbo].[Orders] ([Klant],
            ' [Datum]) INCLUDE ([Bedrag]);
            Return $"CREATE NONCLUSTERED INDEX [{naam}] ON {v.Tabel} ({kolommen})" & If(v.ExtraKolommen <> "", $" INCLUDE ({v.ExtraKolommen})", "") & ";"
        End Function

        ''' <summary>
        ''' Maakt een voorgestelde index aan. De opdracht gaat via <see cref="IndexOpdracht"/>.
        ''' </summary>
        Public Async Function IndexMakenAsync(v As IndexVoorstel) As Task(Of String) Implements IDatabaseControle.IndexMakenAsync
            ' Rejects a suggestion for any database outside the ERP's own before anything is
            ' queried.
            If Not Databases().Contains(v.Database, StringComparer.OrdinalIgnoreCase) Then Return "Onbekende database."

            ' We halen eerst de opdracht uit het actuele overzicht op; een voorstel
            ' dat juist verdwenen is, werkt dus niet op achterhaalde gegevens.
            Dim indexen = Await ControleerIndexenAsync()
            ' Matches on database, table and all three column lists with exact string equality;
            ' usage and impact may have changed and are not compared.
            Dim gekozen As IndexVoorstel = indexen.FirstOrDefault(
                Function(x) x.Database = v.Database AndAlso x.Tabel = v.Tabel AndAlso
                    x.GelijkKolommen = v.GelijkKolommen AndAlso x.OngelijkKolommen = v.OngelijkKolommen AndAlso
                    x.ExtraKolommen = v.ExtraKolommen)
            If gekozen Is Nothing Then Return "Dit voorstel staat niet (meer) bij SQL Server."

            ' Builds the statement from the freshly read suggestion, not from the caller's copy.
            Dim sql = IndexOpdracht(gekozen)
            Using cn = Await _db.OpenAsync()
                ' Een index bouwen duurt lang op een grote tabel.
                Await cn.ExecuteAsync(sql, commandTimeout:=1800)
            End Using
            Return "Index gemaakt."
        End Function

#End Region

        ''' <summary>Open verbinding op één database.</summary>
        Private Async Function OpenOpAsync(database As String) As Task(Of SqlConnection)
            ' Copies the configured connection and changes only the catalog, so credentials and
            ' other options stay the same.
            Dim csb As New SqlConnectionStringBuilder(_db.ConnectionString) With {.InitialCatalog = database}
            Dim cn As New SqlConnection(csb.ConnectionString)
            Await cn.OpenAsync
            ' Returned already open; the caller owns the connection and disposes it with Using.
            Return cn
        End Function

    End Class

End Namespace
