' Stores scheduled export definitions and their run log in SQL Server tables, which are created or
' extended on the first connection this instance opens. Every public method opens its own
' connection through OpenAsync, so the schema steps run before any query. Rows are scoped by the
' connection string's initial catalog in a db column. A scheduler cycle is expected to call
' OpeisenAsync to claim due exports, then GedaanAsync to record the result and the next run time,
' with the incremental state blob kept in the toestand column.
Imports Microsoft.Data.SqlClient
Imports Dapper
Imports PrivoNix.Lijsten

Namespace Lijsten
''' <summary>
''' Geplande exporten: instellingen per <c>erp_export</c>, en het logboek in <c>erp_export_log</c>.
''' Aangemaakt bij het eerste gebruik; bestaande installaties krijgen de tabellen zonder script na een
''' update, en nieuwe kolommen worden op dezelfde manier bijgewerkt.
''' </summary>
Public Class SqlExports
    Implements IExports

    Private ReadOnly _db As TaltenixDatabase
    ''' <summary>
    ''' Set only after the create script and all update steps have succeeded, so a failed attempt is
    ''' retried on the next OpenAsync.
    ''' </summary>
    Private _klaar As Boolean

    ''' <summary>
    ''' Guarded by OBJECT_ID, so it is harmless to run again against an existing table.
    ''' </summary>
    Private Const MaakTabel = "
IF OBJECT_ID(N'TALTENIX.erp_export', N'U') IS NULL
CREATE TABLE TALTENIX.erp_export (
    id int IDENTITY(1, 1) NOT NULL PRIMARY KEY, db nvarchar(128) NOT NULL, naam nvarchar(100) NOT NULL, scherm nvarchar(50) NOT NULL,
    weergave nvarchar(max) NOT NULL, formaat nvarchar(5) NOT NULL, map nvarchar(400) NOT NULL, bestand nvarchar(200) NOT NULL,
    frequentie nvarchar(10) NOT NULL, minuut int NOT NULL, weekdag int NOT NULL, maanddag int NOT NULL, actief bit NOT NULL,
    volgende datetime2(0) NULL, laatste datetime2(0) NULL, laatste_bestand nvarchar(500) NULL, laatste_fout nvarchar(1000) NULL,
    gemaakt_door nvarchar(50) NULL, ts_modif datetime2(0) NULL)"

    ''' <summary>
    ''' ISNULL turns the nullable text columns into empty strings for the mapped object, while
    ''' volgende and laatste stay nullable dates.
    ''' </summary>
    Private Const Kolommen = "id AS Id, naam AS Naam, scherm AS Scherm, weergave AS Weergave, formaat AS Formaat, map AS Map, bestand AS Bestand,
       frequentie AS Frequentie, minuut AS Minuut, weekdag AS Weekdag, maanddag AS Maanddag, actief AS Actief, volgende AS Volgende, laatste AS Laatste,
       ISNULL(laatste_bestand, N'') AS LaatsteBestand, ISNULL(laatste_fout, N'') AS LaatsteFout, ISNULL(gemaakt_door, N'') AS GemaaktDoor,
       incrementeel AS Incrementeel, manifest AS Manifest"

    ''' <summary>
    ''' Run in order after MaakTabel; each step checks first and only changes the schema when
    ''' needed. COL_LENGTH returns bytes, so the original nvarchar(5) formaat gives 10, which is
    ''' below 20, and the column is widened to nvarchar(10).
    ''' </summary>
    Private Shared ReadOnly Bijwerken() As String = {
        "IF COL_LENGTH(N'TALTENIX.erp_export', N'incrementeel') IS NULL ALTER TABLE TALTENIX.erp_export " &
            "ADD incrementeel bit NOT NULL CONSTRAINT DF_erp_export_incr DEFAULT 0",
        "IF COL_LENGTH(N'TALTENIX.erp_export', N'manifest') IS NULL ALTER TABLE TALTENIX.erp_export " &
            "ADD manifest bit NOT NULL CONSTRAINT DF_erp_export_manifest DEFAULT 1",
        "IF COL_LENGTH(N'TALTENIX.erp_export', N'toestand') IS NULL ALTER TABLE TALTENIX.erp_export " &
            "ADD toestand varbinary(max) NULL",
        "IF COL_LENGTH(N'TALTENIX.erp_export', N'formaat') < 20 ALTER TABLE TALTENIX.erp_export " &
            "ALTER COLUMN formaat nvarchar(10) NOT NULL",
        "IF OBJECT_ID(N'TALTENIX.erp_export_log', N'U') IS NULL CREATE TABLE TALTENIX.erp_export_log (
    id int IDENTITY(1, 1) NOT NULL PRIMARY KEY, export_id int NOT NULL, db nvarchar(128) NOT NULL, naam nvarchar(100) NOT NULL, start datetime2(0) NOT NULL,
    duur_ms int NOT NULL, records int NOT NULL, verwijderd int NOT NULL, bestand nvarchar(500) NULL, fout nvarchar(1000) NULL, pc nvarchar(64) NULL,
    door nvarchar(50) NULL, proef bit NOT NULL)"}

    Public Sub New(db As TaltenixDatabase)
        _db = db
    End Sub

    Private ReadOnly Property Databank As String
        Get
            ' The catalog name is the db value used to scope rows, so several databases can keep
            ' exports apart in the same tables.
            Return New SqlConnectionStringBuilder(_db.ConnectionString).InitialCatalog
        End Get
    End Property

    ''' <summary>
    ''' The state blob is added with size -1 (max), so blobs longer than 8000 bytes are not cut off.
    ''' </summary>
    Private Shared Function Parameters(waarden As Object, toestand As Byte()) As DynamicParameters
        Dim p = New DynamicParameters(waarden)
        p.Add("toestand", toestand, DbType.Binary, Nothing, -1)
        Return p
    End Function

    Public Async Function LijstAsync(Optional scherm As String = "") As Task(Of List(Of GeplandeExport)) Implements IExports.LijstAsync
        Using conn = Await OpenAsync()
            Return (Await conn.QueryAsync(Of GeplandeExport)(
                $"SELECT {Kolommen} FROM {_db.SchemaPrefix}erp_export WHERE db = @db " &
                "AND (@scherm = N'' OR scherm = @scherm) ORDER BY scherm, naam",
                New With {.db = Databank, scherm})).ToList()
        End Using
    End Function

    Public Async Function BewaarAsync(e As GeplandeExport) As Task(Of Integer) Implements IExports.BewaarAsync
        ' The next run time is recalculated from the current time on every save, before the
        ' parameter object copies it.
        e.Volgende = e.VolgendeNa(Date.Now)
        ' Text fields are trimmed and cut to their column widths, so long input is shortened
        ' instead of failing the insert.
        Dim p = New With {.db = Databank, e.Id, .naam = Left(e.Naam.Trim(), 100), e.Scherm,
            e.Weergave, e.Formaat, .map = Left(e.Map.Trim(), 400), .bestand = Left(e.Bestand.Trim(), 200),
            e.Frequentie, e.Minuut, e.Weekdag, e.Maanddag, e.Actief, e.Volgende,
            .wie = Left(If(_db.Gebruiker, ""), 50), e.Incrementeel, e.Manifest}
        Using conn = Await OpenAsync()
            ' Id 0 means a new export; OUTPUT inserted.id returns the identity, which is written
            ' back into e.
            If e.Id = 0 Then
                e.Id = Await conn.ExecuteScalarAsync(Of Integer)(
                    $"
INSERT INTO {_db.SchemaPrefix}erp_export (db, naam, scherm, weergave, formaat, map, bestand, frequentie, minuut, weekdag, maanddag, actief, volgende, gemaakt_door, ts_modif, incrementeel, manifest)
OUTPUT inserted.id VALUES (@db, @naam, @Scherm, @Weergave, @Formaat, @map, @bestand, @Frequentie, @Minuut, @Weekdag, @Maanddag, @Actief, @Volgende, @wie, SYSDATETIME(), @Incrementeel, @Manifest)", p)
            Else
                ' The right-hand sides in SET see the row's old values, so the CASE compares the
                ' stored weergave, scherm and incrementeel with the new ones; with no ELSE, any
                ' change sets toestand to NULL.
                Await conn.ExecuteAsync(
                    $"
UPDATE {_db.SchemaPrefix}erp_export SET naam = @naam, scherm = @Scherm, weergave = @Weergave, formaat = @Formaat, map = @map, bestand = @bestand, frequentie = @Frequentie,
    minuut = @Minuut, weekdag = @Weekdag, maanddag = @Maanddag, actief = @Actief, volgende = @Volgende, ts_modif = SYSDATETIME(),
    incrementeel = @Incrementeel, manifest = @Manifest,
    -- Andere kolommen of een ander scherm: de vergelijkingsbasis klopt niet meer, dus opnieuw alles.
    toestand = CASE WHEN weergave = @Weergave AND scherm = @Scherm AND incrementeel = @Incrementeel THEN toestand END
WHERE id = @Id AND db = @db", p)
            End If
        End Using
        Return e.Id
    End Function

    Public Async Function VerwijderAsync(id As Integer) As Task Implements IExports.VerwijderAsync
        Using conn = Await OpenAsync()
            Await conn.ExecuteAsync($"DELETE FROM {_db.SchemaPrefix}erp_export WHERE id = @id AND db = @db", New With {id, .db = Databank})
            Await conn.ExecuteAsync($"DELETE FROM {_db.SchemaPrefix}erp_export_log WHERE export_id = @id AND db = @db", New With {id, .db = Databank})
        End Using
    End Function

    ''' <summary>
    ''' One UPDATE with OUTPUT claims all due active rows and returns them in the same statement.
    ''' Pushing volgende 30 minutes ahead keeps another call from claiming them again in that
    ''' window, until GedaanAsync writes the real next time.
    ''' </summary>
    Public Async Function OpeisenAsync() As Task(Of List(Of GeplandeExport)) Implements IExports.OpeisenAsync
        Using conn = Await OpenAsync()
            Return (Await conn.QueryAsync(Of GeplandeExport)(
                $"
UPDATE {_db.SchemaPrefix}erp_export SET volgende = DATEADD(minute, 30, SYSDATETIME())
OUTPUT inserted.id AS Id, inserted.naam AS Naam, inserted.scherm AS Scherm, inserted.weergave AS Weergave, inserted.formaat AS Formaat, inserted.map AS Map,
       inserted.bestand AS Bestand, inserted.frequentie AS Frequentie, inserted.minuut AS Minuut, inserted.weekdag AS Weekdag, inserted.maanddag AS Maanddag,
       inserted.actief AS Actief, inserted.incrementeel AS Incrementeel, inserted.manifest AS Manifest
WHERE db = @db AND actief = 1 AND volgende IS NOT NULL AND volgende <= SYSDATETIME()",
                New With {.Db = Databank})).ToList()
        End Using
    End Function

    ''' <summary>
    ''' Records the outcome of a claimed run and writes it to the log on the same connection.
    ''' </summary>
    Public Async Function GedaanAsync(id As Integer, bestand As String, fout As String, volgende As Date,
        Optional records As Integer = 0, Optional verwijderd As Integer = 0, Optional toestand As Byte() = Nothing,
        Optional start As Date? = Nothing) As Task Implements IExports.GedaanAsync
        Using conn = Await OpenAsync()
            Await conn.ExecuteAsync(
                $"
UPDATE {_db.SchemaPrefix}erp_export SET laatste = SYSDATETIME(), laatste_bestand = LEFT(@bestand, 500), laatste_fout = LEFT(@fout, 1000), volgende = @volgende,
    toestand = CASE WHEN @zet = 1 THEN @toestand ELSE toestand END
WHERE id = @id AND db = @db", Parameters(New With {id, bestand, fout, volgende, .db = Databank,
                .zet = If(toestand Is Nothing OrElse fout <> "", 0, 1)}, toestand))
            ' Without a start time the run is logged as starting now, so its duration is about 0
            ' ms.
            Await LogAsync(conn, id, bestand, fout, records, verwijderd, If(start, Date.Now), False)
        End Using
    End Function

    ''' <summary>
    ''' A trial run only writes a log entry with proef set; the export row and its schedule stay
    ''' unchanged.
    ''' </summary>
    Public Async Function ProefGelogdAsync(id As Integer, bestand As String, fout As String, records As Integer, start As Date) As Task Implements IExports.ProefGelogdAsync
        Using conn = Await OpenAsync()
            Await LogAsync(conn, id, bestand, fout, records, 0, start, True)
        End Using
    End Function

    ''' <summary>
    ''' The name is copied from the export row at log time, so entries keep it after renames; it is
    ''' an empty string if the row is gone.
    ''' </summary>
    Private Async Function LogAsync(conn As SqlConnection, id As Integer, bestand As String, fout As String,
        records As Integer, verwijderd As Integer, start As Date, proef As Boolean) As Task
        Await conn.ExecuteAsync(
            $"
INSERT INTO {_db.SchemaPrefix}erp_export_log (export_id, db, naam, start, duur_ms, records, verwijderd, bestand, fout, pc, door, proef)
SELECT @id, @db, ISNULL((SELECT naam FROM {_db.SchemaPrefix}erp_export WHERE id = @id), N''), @start, @duur, @records, @verwijderd, LEFT(@bestand, 500), LEFT(@fout, 1000), LEFT(@pc, 64), LEFT(@door, 50), @proef;
-- Het logboek klein houden: per export de laatste 500.
DELETE FROM {_db.SchemaPrefix}erp_export_log WHERE export_id = @id AND db = @db AND id NOT IN (SELECT TOP (500) id FROM {_db.SchemaPrefix}erp_export_log WHERE export_id = @id AND db = @db ORDER BY id DESC)",
            New With {id, .db = Databank, start, .duur = CInt(Math.Min(Integer.MaxValue, Math.Max(0, (DateTime.Now - start).TotalMilliseconds))),
                records, verwijderd, .bestand = If(bestand, ""), .fout = If(fout, ""), .pc = Environment.MachineName,
                .door = If(_db.Gebruiker, ""), proef})
    End Function

    ''' <summary>
    ''' Returns Nothing when the row does not exist or holds no state.
    ''' </summary>
    Public Async Function ToestandAsync(id As Integer) As Task(Of Byte()) Implements IExports.ToestandAsync
        Using conn = Await OpenAsync()
            Return Await conn.ExecuteScalarAsync(Of Byte())($"SELECT toestand FROM {_db.SchemaPrefix}erp_export WHERE id = @id AND db = @db", New With {id, .db = Databank})
        End Using
    End Function

    ''' <summary>
    ''' Clearing the state makes the next incremental run compare against nothing, as after a change
    ''' to the view.
    ''' </summary>
    Public Async Function ToestandWissenAsync(id As Integer) As Task Implements IExports.ToestandWissenAsync
        Using conn = Await OpenAsync()
            Await conn.ExecuteAsync($"UPDATE {_db.SchemaPrefix}erp_export SET toestand = NULL WHERE id = @id AND db = @db", New With {id, .db = Databank})
        End Using
    End Function

    ''' <summary>
    ''' An id of 0 returns entries of all exports; the newest entries come first, up to maximum.
    ''' </summary>
    Public Async Function LogboekAsync(Optional id As Integer = 0, Optional maximum As Integer = 200) As Task(Of List(Of ExportRun)) Implements IExports.LogboekAsync
        Using conn = Await OpenAsync()
            Return (Await conn.QueryAsync(Of ExportRun)(
                $"
SELECT TOP (@maximum) id AS Id, export_id AS ExportId, naam AS Naam, start AS Start, duur_ms AS DuurMs, records AS Records, verwijderd AS Verwijderd,
       ISNULL(bestand, N'') AS Bestand, ISNULL(fout, N'') AS Fout, ISNULL(pc, N'') AS Pc, ISNULL(door, N'') AS Door, proef AS Proef
FROM {_db.SchemaPrefix}erp_export_log WHERE db = @db AND (@id = 0 OR export_id = @id) ORDER BY id DESC",
                New With {id, maximum, .db = Databank})).ToList()
        End Using
    End Function

    Private Async Function OpenAsync() As Task(Of SqlConnection)
        Dim conn = Await _db.OpenAsync(Nothing)
        If Not _klaar Then
            Try
                ' The scripts run through sp_executesql in the system database, whose name is put
                ' in brackets with any ] doubled so the name cannot end the identifier.
                Await conn.ExecuteAsync($"EXEC [{_db.SysteemDatabase.Replace("]", "]]")}].sys.sp_executesql @sql", New With {.sql = MaakTabel})
                For Each stap In Bijwerken
                    Await conn.ExecuteAsync($"EXEC [{_db.SysteemDatabase.Replace("]", "]]")}].sys.sp_executesql @sql", New With {.sql = stap})
                Next
                _klaar = True
            Catch
                ' The connection is disposed here because the caller never receives it when setup
                ' fails; the exception is then passed on unchanged.
                conn.Dispose()
                Throw
            End Try
        End If
        Return conn
    End Function

End Class
End Namespace
