Imports System.IO
Imports System.IO.Compression
Imports PrivoNix.Kbo
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Kbo

    Partial Public Class SqlKbo
        Implements IKbo

        ''' <summary>
        ''' Laadt een volledig KBO Open Data ZIP-bestand (full) in de
        ''' database: eerst alle tabellen naast de live-tabellen, dan
        ''' verwisselen, afgeleide vinkjestabellen opbouwen en meta
        ''' bijwerken. Duurt een paar minuten.
        ''' </summary>
        Public Async Function LaadVolledigAsync(zipPad As String, voortgang As IProgress(Of String), annuleer As Threading.CancellationToken) As Task(Of KboStand) Implements IKbo.LaadVolledigAsync
            Dim naam = Await DatabaseNaamAsync()
            If naam = "" Then
                Throw New InvalidOperationException("Vul eerst de naam van de KBO-database in en bewaar.")
            End If
            ' The name is placed directly into the CREATE and ALTER DATABASE statements and the
            ' connection, so it must pass GeldigeNaam before any SQL runs.
            If Not GeldigeNaam(naam) Then
                Throw New InvalidOperationException($"De naam {naam} kan niet als database.")
            End If

            If Not File.Exists(zipPad) Then
                Throw New FileNotFoundException("Het bestand bestaat niet.", zipPad)
            End If

            ' When voortgang is Nothing, reporting does nothing.
            Dim meldVoortgang As Action(Of String) = Sub(tekst) voortgang?.Report(tekst)
            Dim tijd = Stopwatch.StartNew()

            Using archief = ZipFile.OpenRead(zipPad)
                ' Every required entry is checked before the database is touched, so an incomplete
                ' archive leaves the database unchanged.
                For Each tabel In Tabellen
                    If Not archief.Entries.Any(Function(z) z.Name.Equals(tabel.Bestand, StringComparison.OrdinalIgnoreCase)) Then
                        Throw New InvalidOperationException($"{tabel.Bestand} ontbreekt in {Path.GetFileName(zipPad)}: kies het volledige bestand (…_Full.zip) van KBO Open Data.")
                    End If
                Next
                ' First throws if meta.csv is missing, which also aborts before any database work.
                Dim metaInZip = archief.Entries.First(Function(e) e.Name.Equals("meta.csv", StringComparison.OrdinalIgnoreCase))
                Dim meta As String
                Using rd As New StreamReader(metaInZip.Open)
                    meta = Await rd.ReadToEndAsync(annuleer)
                End Using
                ' This only looks for the quoted word full anywhere in meta.csv. Update archives
                ' lack it and are refused, since an update needs a full load first.
                If Not meta.Contains("""full""", StringComparison.OrdinalIgnoreCase) Then
                    Throw New InvalidOperationException($"{Path.GetFileName(zipPad)} is geen volledig bestand (ExtractType full): een update (…_Update.zip) kan pas na een volledig bestand.")
                End If

                ' 1. Database zelf bestaat nog niet: aanmaken via de master.
                meldVoortgang($"Database {naam} klaarzetten…")
                ' This goes through master because the target database may not exist yet.
                Using master = Verbinding("master")
                    Await master.OpenAsync(annuleer)
                    ' Alleen aanmaken als hij nog niet bestaat.
                    Await master.ExecuteAsync($"IF DB_ID(N'{naam}') IS NULL CREATE DATABASE [{naam}];", commandTimeout:=600)
                    ' Het herstelmodel op eenvoudig zetten, zodat het
                    ' transactielogboek niet onnodig groeit bij het laden.
                    Try
                        ' In sys.databases, recovery_model 3 means SIMPLE. A failure here is only
                        ' reported and loading continues.
                        Await master.ExecuteAsync($"IF (SELECT recovery_model FROM sys.databases WHERE name = N'{naam}') <> 3 ALTER DATABASE [{naam}] SET RECOVERY SIMPLE;")
                    Catch ex As SqlException
                        meldVoortgang("(herstelmodel niet aangepast: " & ex.Message & ")")
                    End Try
                End Using

                Using db = Verbinding(naam)
                    ' Tabellen en de staging hangt aan één verbinding:
                    ' sluit hem dus pas aan het eind, na de laatste stap.
                    Await db.OpenAsync(annuleer)

                    ' 2. Vaste tabellen bouwen (zie MaakVasteTabellenAsync).
                    Await MaakVasteTabellenAsync(db)

                    ' 3. Oude staging-tabellen (_n) en tabellen die niet voor het scherm zijn opruimen.
                    For Each resttabel In Tabellen.Select(Function(x) x.Naam).Concat(Afgeleid)
                        ' Leftover _n tables from an interrupted run, including derived ones, are
                        ' dropped so staging starts empty.
                        Await db.ExecuteAsync($"IF OBJECT_ID(N'dbo.{resttabel}_n') IS NOT NULL DROP TABLE dbo.{resttabel}_n;")
                    Next
                    For Each tabel In Tabellen.Where(Function(x) Not x.VoorHetScherm)
                        Await db.ExecuteAsync($"IF OBJECT_ID(N'dbo.{tabel.Naam}') IS NOT NULL DROP TABLE dbo.{tabel.Naam};")
                    Next

                    ' 4. Elke tabel uit het archief inladen.
                    For Each tabel In Tabellen
                        ' Entries are matched by file name only, ignoring folders. The check above
                        ' guarantees a match.
                        Dim bestand = archief.Entries.First(Function(z) z.Name.Equals(tabel.Bestand, StringComparison.OrdinalIgnoreCase))
                        Await LaadTabelAsync(db, bestand, tabel, meldVoortgang, annuleer)
                    Next

                    ' 5. Afwerken.
                    Await AfwerkenInternAsync(db, Path.GetFileName(zipPad), meldVoortgang)
                End Using
            End Using

            ' Totals are read after both connections are closed, so they reflect the finished
            ' import.
            Dim stand = Await StandAsync()
            meldVoortgang($"Klaar in {tijd.Elapsed.TotalMinutes:0.0} minuten: {stand.Ondernemingen:N0} ondernemingen, {stand.Activiteiten:N0} activiteiten.")
            Return stand
        End Function

    End Class

End Namespace
