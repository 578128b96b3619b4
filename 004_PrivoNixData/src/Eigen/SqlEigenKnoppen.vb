' Stores user-defined buttons per table in SQL Server through Dapper, keeping each button's
' settings in one JSON column that NaarJson writes and UitJson reads back, with nulls turned into
' empty strings. Every data method gets its connection from OpenAsync, which either runs the
' create script (writing methods) or only checks that the tables exist (reading and deleting
' methods), and caches the answer in _bestaat. Reads and deletes return empty results or do
' nothing while the tables are absent, so merely looking never creates them. DagOpeisenAsync and
' DatumOpeisenAsync let a caller claim a day or a row-and-date once, and LogAsync appends log
' lines while trimming old ones.
Imports PrivoNix.Eigen
Imports System.Text.Json
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Eigen
Public Class SqlEigenKnoppen
    Implements IEigenKnoppen

    Private ReadOnly _db As TaltenixDatabase
    ''' <summary>
    ''' Set by OpenAsync once the tables are created or found; after it is True no further existence
    ''' check runs, and while it is False every non-creating open asks the database again.
    ''' </summary>
    Private _bestaat As Boolean
    ''' <summary>
    ''' Passed to KnopRegels.Controle when a button is saved.
    ''' </summary>
    Public Property LokaalHttpToegestaan As Boolean

    Private Shared ReadOnly JsonOpties As New JsonSerializerOptions With {
        .Encoder = System.Text.Encodings.Web.JavaScriptEncoder.UnsafeRelaxedJsonEscaping
    }

    ''' <summary>
    ''' The property defaults apply to keys missing from stored JSON, so "{}" yields a clickable
    ''' button with Dagen 30 and VanafUur 7.
    ''' </summary>
    Public Class KnopJson ' public zodat JsonSerializer 'm mag maken & toewijzen
        Public Property Klik As Boolean = True
        Public Property Wanneer As String = ""
        Public Property DatumVeld As String = ""
        Public Property Dagen As Integer = 30
        Public Property OokVerleden As Boolean
        Public Property VanafUur As Integer = 7
        Public Property VoorwaardeVeld As String = ""
        Public Property VoorwaardeNiet As Boolean
        Public Property VoorwaardeWaarde As String = ""
        Public Property Proef As Boolean
        Public Property Stappen As List(Of KnopStap)
    End Class

    ''' <summary>
    ''' Only the settings go into JSON; Id, TabelId, Naam, Actief, Volgorde and the author fields
    ''' have their own columns.
    ''' </summary>
    Public Shared Function NaarJson(k As EigenKnop) As String
        Return JsonSerializer.Serialize(New KnopJson With {
            .Klik = k.Klik, .Wanneer = k.Wanneer, .DatumVeld = k.DatumVeld, .Dagen = k.Dagen, .OokVerleden = k.OokVerleden,
            .VanafUur = k.VanafUur, .VoorwaardeVeld = k.VoorwaardeVeld, .VoorwaardeNiet = k.VoorwaardeNiet,
            .VoorwaardeWaarde = k.VoorwaardeWaarde, .Proef = k.Proef, .Stappen = k.Stappen
        }, JsonOpties)
    End Function

    ''' <summary>Vul een EigenKnop uit een instellingen-JSON; de stappen krijgen hun eigen waarden-Dictionary.</summary>
    Public Shared Sub UitJson(json As String, k As EigenKnop)
        Dim j As KnopJson = Nothing
        ' Null input is read as "{}" so defaults apply; malformed JSON leaves j Nothing, as does
        ' the literal "null", and then k keeps its current values untouched.
        Try : j = JsonSerializer.Deserialize(Of KnopJson)(If(json, "{}")) : Catch e As JsonException : End Try
        If j IsNot Nothing Then
            ' The If(...,"") guards are needed because an explicit JSON null overrides the
            ' property initializers.
            k.Klik = j.Klik : k.Wanneer = If(j.Wanneer, "") : k.DatumVeld = If(j.DatumVeld, "") : k.Dagen = j.Dagen
            k.OokVerleden = j.OokVerleden : k.VanafUur = j.VanafUur : k.VoorwaardeVeld = If(j.VoorwaardeVeld, "")
            k.VoorwaardeNiet = j.VoorwaardeNiet : k.VoorwaardeWaarde = If(j.VoorwaardeWaarde, "") : k.Proef = j.Proef
            k.Stappen = If(j.Stappen, New List(Of KnopStap)).Where(Function(x) x IsNot Nothing).ToList() ' geen lege/null-elementen
            For Each s In k.Stappen
                s.Soort = If(s.Soort, "") : s.Veld = If(s.Veld, "") : s.Waarde = If(s.Waarde, "") : s.Aan = If(s.Aan, "")
                s.Onderwerp = If(s.Onderwerp, "") : s.Tekst = If(s.Tekst, "") : s.Url = If(s.Url, "") : s.Map = If(s.Map, "")
                s.Bestand = If(s.Bestand, "") : s.Tabel = If(s.Tabel, "") : s.Sjabloon = If(s.Sjabloon, "")
                ' The deserializer builds a case-sensitive dictionary, so it is rebuilt
                ' case-insensitive; keys differing only in case collapse with the last one
                ' winning, and null values become "".
                Dim d As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                For Each kv In If(s.Waarden, New Dictionary(Of String, String))
                    If kv.Key IsNot Nothing Then d(kv.Key) = If(kv.Value, "")
                Next
                s.Waarden = d
            Next
        End If
    End Sub

    Public Sub New(db As TaltenixDatabase)
        _db = db
    End Sub

    ''' <summary>
    ''' Cut to 50 characters to fit user_crea and user_modif, which are nvarchar(50).
    ''' </summary>
    Private ReadOnly Property Wie As String
        Get
            Dim g As String = If(_db.Gebruiker, "")
            Return If(g.Length <= 50, g, g.Substring(0, 50))
        End Get
    End Property

    ''' <summary>
    ''' Every CREATE is guarded, so running the script against existing tables changes nothing; the
    ''' primary key on erp_eigen_knop_gedaan is what lets DatumOpeisenAsync record a row and date
    ''' only once.
    ''' </summary>
    Friend Const MaakTabellen As String = "
IF OBJECT_ID(N'TALTENIX.erp_eigen_knop', N'U') IS NULL
CREATE TABLE TALTENIX.erp_eigen_knop (
    id int IDENTITY(1, 1) NOT NULL CONSTRAINT PK_erp_eigen_knop PRIMARY KEY,
    tabel_id int NOT NULL, naam nvarchar(100) NOT NULL, instellingen nvarchar(max) NOT NULL,
    actief bit NOT NULL, volgorde int NOT NULL, laatste_dag date NULL, door_id int NOT NULL, door_naam nvarchar(50) NULL,
    ts_crea datetime NULL, user_crea nvarchar(50) NULL, ts_modif datetime NULL, user_modif nvarchar(50) NULL);
IF NOT EXISTS (SELECT 1 FROM sys.indexes WHERE name = N'IX_erp_eigen_knop_tabel')
    CREATE INDEX IX_erp_eigen_knop_tabel ON TALTENIX.erp_eigen_knop (tabel_id);
IF OBJECT_ID(N'TALTENIX.erp_eigen_knop_gedaan', N'U') IS NULL
CREATE TABLE TALTENIX.erp_eigen_knop_gedaan (
    knop_id int NOT NULL, rij_id bigint NOT NULL, datum date NOT NULL, ts datetime NOT NULL,
    CONSTRAINT PK_erp_eigen_knop_gedaan PRIMARY KEY (knop_id, rij_id, datum));
IF OBJECT_ID(N'TALTENIX.erp_eigen_log', N'U') IS NULL
CREATE TABLE TALTENIX.erp_eigen_log (
    id bigint IDENTITY(1, 1) NOT NULL CONSTRAINT PK_erp_eigen_log PRIMARY KEY,
    tijd datetime NOT NULL, tabel_id int NOT NULL, knop_id int NOT NULL, knop nvarchar(100) NOT NULL, rij_id bigint NULL,
    wanneer nvarchar(20) NOT NULL, stap nvarchar(400) NOT NULL, uitkomst nvarchar(20) NOT NULL, melding nvarchar(max) NULL,
    door nvarchar(50) NULL, pc nvarchar(50) NULL);
IF NOT EXISTS (SELECT 1 FROM sys.indexes WHERE name = N'IX_erp_eigen_log_tabel')
    CREATE INDEX IX_erp_eigen_log_tabel ON TALTENIX.erp_eigen_log (tabel_id, id);"

    ''' <summary>
    ''' Dapper target whose property names match the SELECT aliases in KnoppenAsync; Instellingen
    ''' stays raw JSON until UitJson reads it.
    ''' </summary>
    Private Class KnopRij
        Public Property Id As Integer
        Public Property TabelId As Integer
        Public Property Naam As String = ""
        Public Property Instellingen As String = ""
        Public Property Actief As Boolean
        Public Property Volgorde As Integer
        Public Property LaatsteDag As Date?
        Public Property DoorId As Integer
        Public Property DoorNaam As String = ""
        Public Property GewijzigdOp As Date?
        Public Property GewijzigdDoor As String = ""
    End Class

    ''' <summary>
    ''' The existence check looks only at erp_eigen_log, the last table the script creates. If the
    ''' check or script throws, the connection is disposed before rethrowing; on success the caller
    ''' owns and disposes it.
    ''' </summary>
    Private Async Function OpenAsync(maken As Boolean) As Task(Of SqlConnection)
        Dim conn = Await _db.OpenAsync()
        Try
        If Not _bestaat Then
            If maken Then
                Await conn.ExecuteAsync(MaakTabellen)
                _bestaat = True
            Else
                _bestaat = await conn.ExecuteScalarAsync(Of Integer)("SELECT CASE WHEN OBJECT_ID(N'TALTENIX.erp_eigen_log', N'U') IS NULL THEN 0 ELSE 1 END") = 1
            End If
        End If
        Catch
            conn.Dispose()
            Throw
        End Try
        Return conn
    End Function

    ''' <summary>
    ''' tabelId 0 returns buttons of every table; ordering by volgorde then id keeps equal volgorde
    ''' values in insertion order.
    ''' </summary>
    Public Async Function KnoppenAsync(Optional tabelId As Integer = 0) As Task(Of List(Of EigenKnop)) Implements IEigenKnoppen.KnoppenAsync
        Using conn = Await OpenAsync(False) ' bestaat nog nooit → er zijn geen knoppen; niets aanmaken
            If Not _bestaat Then Return New List(Of EigenKnop)
            Dim rows = Await conn.QueryAsync(Of KnopRij)("
SELECT id AS Id, tabel_id AS TabelId, naam AS Naam, instellingen AS Instellingen, actief AS Actief, volgorde AS Volgorde, laatste_dag AS LaatsteDag,
       door_id AS DoorId, ISNULL(door_naam, N'') AS DoorNaam, ts_modif AS GewijzigdOp, ISNULL(user_modif, N'') AS GewijzigdDoor
FROM TALTENIX.erp_eigen_knop WHERE @tabelId = 0 OR tabel_id = @tabelId ORDER BY tabel_id, volgorde, id", New With {.tabelId = tabelId})
            Return rows.Select(Function(x)
                ' Column values are set first and UitJson then overlays the settings, so bad JSON
                ' still gives a button with its stored name and order.
                Dim k As New EigenKnop With {.Id = x.Id, .TabelId = x.TabelId, .Naam = x.Naam, .Actief = x.Actief, .Volgorde = x.Volgorde, .LaatsteDag = x.LaatsteDag, .DoorId = x.DoorId, .DoorNaam = x.DoorNaam, .GewijzigdOp = x.GewijzigdOp, .GewijzigdDoor = x.GewijzigdDoor}
                UitJson(x.Instellingen, k)
                Return k
            End Function).ToList()
        End Using
    End Function

    Public Async Function BewaarKnopAsync(k As EigenKnop) As Task(Of EigenKnop) Implements IEigenKnoppen.BewaarKnopAsync
        ' Validation runs before any connection: the table must be in the list from
        ' SqlEigenTabellen, and KnopRegels.Controle returns error text, where anything but ""
        ' aborts the save.
        Dim tabellen = Await New SqlEigenTabellen(_db).TabellenAsync(True)
        Dim tabel = tabellen.FirstOrDefault(Function(x) x.Id = k.TabelId)
        If tabel Is Nothing Then Throw New InvalidOperationException("Deze tabel bestaat niet (meer).")
        Dim fout = KnopRegels.Controle(k, tabel, tabellen, LokaalHttpToegestaan)
        If fout <> "" Then Throw New InvalidOperationException(fout)
        ' DoorNaam is cut to 50 characters for the nvarchar(50) column.
        Dim p = New With {k.Id, k.TabelId, k.Naam, .json = NaarJson(k), k.Actief, k.Volgorde, k.DoorId, .doorNaam = If(If(k.DoorNaam, "").Length <= 50, If(k.DoorNaam, ""), k.DoorNaam.Substring(0, 50)), .wie = Me.Wie}
        Using conn = Await OpenAsync(True)
            If k.Id = 0 Then
                ' A new button with Volgorde 0 goes after the others: existing 10 and 20 give 30,
                ' and a table's first button gets 10. Because p captured Volgorde earlier, the
                ' INSERT below builds a fresh parameter object from k.
                If k.Volgorde = 0 Then k.Volgorde = Await conn.ExecuteScalarAsync(Of Integer)("SELECT ISNULL(MAX(volgorde), 0) + 10 FROM TALTENIX.erp_eigen_knop WHERE tabel_id = @TabelId", k)
                k.Id = Await conn.ExecuteScalarAsync(Of Integer)("
INSERT INTO TALTENIX.erp_eigen_knop (tabel_id, naam, instellingen, actief, volgorde, door_id, door_naam, ts_crea, user_crea, ts_modif, user_modif)
OUTPUT INSERTED.id VALUES (@TabelId, @Naam, @json, @Actief, @Volgorde, @DoorId, @doorNaam, GETDATE(), @wie, GETDATE(), @wie)",
                New With {k.TabelId, k.Naam, p.json, k.Actief, k.Volgorde, k.DoorId, p.doorNaam, p.wie})
            Else
                ' Matching on tabel_id as well as id means an update never moves a button to
                ' another table; zero affected rows is reported as a deleted button.
                If Await conn.ExecuteAsync("
UPDATE TALTENIX.erp_eigen_knop SET naam = @Naam, instellingen = @json, actief = @Actief, volgorde = @Volgorde, door_id = @DoorId, door_naam = @doorNaam,
       ts_modif = GETDATE(), user_modif = @wie
WHERE id = @Id AND tabel_id = @TabelId",
                p) = 0 Then Throw New InvalidOperationException("Deze knop bestaat niet meer (verwijderd door iemand anders?).")
            End If
        End Using
        ' Reloads so the caller gets the stored state, including the modification time and JSON
        ' read back through UitJson.
        Return (Await KnoppenAsync(k.TabelId)).First(Function(x) x.Id = k.Id)
    End Function

    Public Async Function VerwijderKnopAsync(id As Integer) As Task Implements IEigenKnoppen.VerwijderKnopAsync
        Using conn = Await OpenAsync(False)
            If Not _bestaat Then Exit Function
            ' Done-rows go first in the same batch; log rows of the button are kept.
            Await conn.ExecuteAsync("DELETE FROM TALTENIX.erp_eigen_knop_gedaan WHERE knop_id = @id; DELETE FROM TALTENIX.erp_eigen_knop WHERE id = @id", New With {id})
        End Using
    End Function

    Public Async Function DagOpeisenAsync(knopId As Integer, dag As Date) As Task(Of Boolean) Implements IEigenKnoppen.DagOpeisenAsync
        Using conn = Await OpenAsync(False)
            If Not _bestaat Then Return False
            ' The conditional UPDATE acts as a compare-and-set: with laatste_dag 3 May, claiming 4
            ' May updates one row and returns True, a second claim for 4 May updates none and
            ' returns False; an unknown id also gives False. The time of day is dropped.
            Dim n = Await conn.ExecuteAsync("UPDATE TALTENIX.erp_eigen_knop SET laatste_dag = @dag WHERE id = @knopId AND (laatste_dag IS NULL OR laatste_dag < @dag)", New With {knopId, .dag = dag.Date})
            Return n = 1
        End Using
    End Function

    Public Async Function DatumOpeisenAsync(knopId As Integer, rijId As Long, datum As Date) As Task(Of Boolean) Implements IEigenKnoppen.DatumOpeisenAsync
        Using conn = Await OpenAsync(True)
            Try
                ' UPDLOCK with HOLDLOCK keeps the NOT EXISTS check locked until the insert, so a
                ' concurrent claim of the same key waits; True only when this call inserted the
                ' row.
                Return Await conn.ExecuteAsync("
INSERT INTO TALTENIX.erp_eigen_knop_gedaan (knop_id, rij_id, datum, ts)
SELECT @knopId, @rijId, @datum, GETDATE()
WHERE NOT EXISTS (SELECT 1 FROM TALTENIX.erp_eigen_knop_gedaan WITH (UPDLOCK, HOLDLOCK) WHERE knop_id = @knopId AND rij_id = @rijId AND datum = @datum)",
                New With {knopId, rijId, .datum = datum.Date}) = 1
            Catch ex As SqlException When ex.Number = 2627 OrElse ex.Number = 2601
                Return False ' al gedaan voor deze dag (UNIQUE-schending) → idempotent
            End Try
        End Using
    End Function

    Public Async Function LogAsync(regels As IEnumerable(Of KnopLogRegel)) As Task Implements IEigenKnoppen.LogAsync
        ' Materialised once so the sequence is enumerated a single time; an empty batch opens no
        ' connection.
        Dim l = regels.ToList()
        If l.Count = 0 Then Exit Function
        Using conn = Await OpenAsync(True)
            ' Dapper runs this INSERT once per element; text fields are cut to their column widths
            ' while Melding, nvarchar(max), is stored whole.
            Await conn.ExecuteAsync("
INSERT INTO TALTENIX.erp_eigen_log (tijd, tabel_id, knop_id, knop, rij_id, wanneer, stap, uitkomst, melding, door, pc)
VALUES (@Tijd, @TabelId, @KnopId, @Knop, @RijId, @Wanneer, @Stap, @Uitkomst, @Melding, @Door, @Pc)",
            l.Select(Function(r) New With {r.Tijd, r.TabelId, r.KnopId, .Knop = Kort(r.Knop, 100), r.RijId, .Wanneer = Kort(r.Wanneer, 20), .Stap = Kort(r.Stap, 400), .Uitkomst = Kort(r.Uitkomst, 20), r.Melding, .Door = Kort(r.Door, 50), .Pc = Kort(r.Pc, 50)}))
            ' Removes at most 2000 entries older than 18 months per call, spreading the cleanup
            ' over later calls.
            Await conn.ExecuteAsync("DELETE TOP (2000) FROM TALTENIX.erp_eigen_log WHERE tijd < DATEADD(month, -18, GETDATE())")
        End Using
    End Function

    ''' <summary>
    ''' Null becomes ""; longer strings keep their first n characters.
    ''' </summary>
    Private Shared Function Kort(s As String, n As Integer) As String
        s = If(s, "") : If s.Length <= n Then Return s
        Return s.Substring(0, n)
    End Function

    Public Async Function LogboekAsync(tabelId As Integer, Optional maximum As Integer = 500) As Task(Of List(Of KnopLogRegel)) Implements IEigenKnoppen.LogboekAsync
        Using conn = Await OpenAsync(False)
            If Not _bestaat Then Return New List(Of KnopLogRegel) ' geen log-tabel = geen log
            ' Newest first by id, at most maximum rows; null melding, door and pc come back as "".
            Dim rows = Await conn.QueryAsync(Of KnopLogRegel)("
SELECT TOP (@maximum) id AS Id, tijd AS Tijd, tabel_id AS TabelId, knop_id AS KnopId, knop AS Knop, rij_id AS RijId, wanneer AS Wanneer, stap AS Stap,
       uitkomst AS Uitkomst, ISNULL(melding, N'') AS Melding, ISNULL(door, N'') AS Door, ISNULL(pc, N'') AS Pc
FROM TALTENIX.erp_eigen_log WHERE tabel_id = @tabelId ORDER BY id DESC", New With {tabelId, maximum})
            Return rows.ToList()
        End Using
    End Function

    Friend Shared Async Function VerwijderVoorTabelAsync(conn As SqlConnection, tabelId As Integer) As Task
        ' Uses the caller's connection and checks only that erp_eigen_knop exists. Done-rows are
        ' deleted through the join before the buttons, because the join needs the button rows to
        ' find them; log rows of the table go last.
        Await conn.ExecuteAsync("
IF OBJECT_ID(N'TALTENIX.erp_eigen_knop', N'U') IS NOT NULL
BEGIN
    DELETE g FROM TALTENIX.erp_eigen_knop_gedaan AS g JOIN TALTENIX.erp_eigen_knop AS k ON k.id = g.knop_id WHERE k.tabel_id = @tabelId;
    DELETE FROM TALTENIX.erp_eigen_knop WHERE tabel_id = @tabelId;
    DELETE FROM TALTENIX.erp_eigen_log WHERE tabel_id = @tabelId;
END", New With {tabelId})
    End Function
End Class
End Namespace
