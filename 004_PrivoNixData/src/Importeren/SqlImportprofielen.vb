Imports PrivoNix.Data.Eigen
Imports System.Text.Json
Imports PrivoNix.Eigen
Imports PrivoNix.Importeren
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Importeren
''' <summary>De automatische imports in TALTENIX.erp_import_profiel: een profiel is de vaste opzet waarmee de bewaakte importmap eens in de paar
''' minuten wordt doorgelopen - welke bron (zuster-tabel of eigen tabel), welk bestandsformaat, en de koppelingen; voor een eigen tabel ook
''' de sleutel. Daarnaast het logboek: per bestand een regel met wat er is ingezet. Spiegel: <see cref="SqlEigenTabellen"/>.</summary>
Public Class SqlImportprofielen
    Implements IImportprofielen
    Private ReadOnly _db As TaltenixDatabase
    ''' <summary>
    ''' Per-instance cache of whether the tables exist; it only ever goes from False to True.
    ''' </summary>
    Private _bestaat As Boolean

    Friend Const MaakTabellen = "
IF OBJECT_ID(N'TALTENIX.erp_import_profiel', N'U') IS NULL
CREATE TABLE TALTENIX.erp_import_profiel (
    id int IDENTITY(1, 1) NOT NULL CONSTRAINT PK_erp_import_profiel PRIMARY KEY,
    naam nvarchar(100) NOT NULL, doel nvarchar(30) NOT NULL, actief bit NOT NULL, instellingen nvarchar(max) NOT NULL,
    laatste_ronde datetime NULL, door_id int NOT NULL, door_naam nvarchar(50) NULL,
    ts_crea datetime NULL, user_crea nvarchar(50) NULL, ts_modif datetime NULL, user_modif nvarchar(50) NULL);
IF OBJECT_ID(N'TALTENIX.erp_import_log', N'U') IS NULL
CREATE TABLE TALTENIX.erp_import_log (
    id bigint IDENTITY(1, 1) NOT NULL CONSTRAINT PK_erp_import_log PRIMARY KEY,
    tijd datetime NOT NULL, profiel_id int NOT NULL, profiel nvarchar(100) NOT NULL, bestand nvarchar(400) NOT NULL, bron nvarchar(10) NOT NULL,
    uitkomst nvarchar(20) NOT NULL, nieuw int NOT NULL, bijgewerkt int NOT NULL, ongewijzigd int NOT NULL, overgeslagen int NOT NULL, fouten int NOT NULL,
    melding nvarchar(max) NULL, details nvarchar(max) NULL, door nvarchar(50) NULL, pc nvarchar(50) NULL, duur_ms int NOT NULL);
IF NOT EXISTS (SELECT 1 FROM sys.indexes WHERE name = N'IX_erp_import_log_profiel')
    CREATE INDEX IX_erp_import_log_profiel ON TALTENIX.erp_import_log (profiel_id, id);"

    Public Sub New(db As TaltenixDatabase)
        _db = db
    End Sub

    Private ReadOnly Property Wie As String
        Get
            ' Cut to 50 characters to fit user_crea and user_modif.
            Return Kort(If(_db.Gebruiker, ""), 50)
        End Get
    End Property

    Private Shared ReadOnly JsonOpties As New JsonSerializerOptions With {.Encoder = Text.Encodings.Web.JavaScriptEncoder.UnsafeRelaxedJsonEscaping}

    ''' <summary>De instellingen van een profiel als JSON - de hele rest van het profiel (de naam en zo zitten in eigen kolommen).</summary>
    Public Shared Function NaarJson(p As ImportProfiel) As String
        Dim doc As New ProfielJson With {
            .EigenTabel = p.EigenTabel, .Formaat = p.Formaat, .Lijst = p.Lijst, .Werkblad = p.Werkblad, .Modus = p.Modus, .Sleutel = p.Sleutel,
            .EerstNakijken = p.EerstNakijken, .Koppelingen = p.Koppelingen,
            .Sublijsten = p.Sublijsten.Where(Function(kv) If(kv.Value, "").Trim() <> "").ToDictionary(Function(kv) kv.Key, Function(kv) kv.Value.Trim()),
            .Map = p.Map, .Patroon = p.Patroon, .ElkeMinuten = p.ElkeMinuten, .MeldenAan = p.MeldenAan
        }
        Return JsonSerializer.Serialize(doc, JsonOpties)
    End Function

    ''' <summary>De instellingen uit een JSON-tekst overnemen in het profiel - defensief: onbekende of ontbrekende velden worden gewoon
    ''' de standaard; een kapotte JSON laat het profiel onaangeroerd.</summary>
    Public Shared Sub UitJson(json As String, p As ImportProfiel)
        Dim doc As ProfielJson = Nothing
        ' A null text is read as "{}", so every setting falls back to its default. Only a
        ' JsonException is caught; other errors propagate.
        Try : doc = JsonSerializer.Deserialize(Of ProfielJson)(If(json, "{}"))
        Catch ex As JsonException
            'dan blijft het profiel zoals het is
        End Try
        ' The text "null" deserializes to Nothing and leaves the profile untouched, like broken
        ' JSON.
        If doc Is Nothing Then Return
        p.EigenTabel = If(doc.EigenTabel, "")
        p.Formaat = If(doc.Formaat, "")
        p.Lijst = If(doc.Lijst, "")
        p.Werkblad = If(doc.Werkblad, "")
        ' An explicit null in the JSON overrides the property initializer, so the defaults of
        ' ProfielJson are repeated here.
        p.Modus = If(doc.Modus, "beide")
        p.Sleutel = If(doc.Sleutel, "")
        p.EerstNakijken = doc.EerstNakijken
        ' Links without a target are dropped, and missing source or fixed values become empty
        ' text.
        p.Koppelingen = If(doc.Koppelingen, New List(Of ImportKoppeling)).Where(Function(k) k IsNot Nothing AndAlso k.Doel IsNot Nothing) _
            .Select(Function(k) New ImportKoppeling With {.Doel = k.Doel, .Bron = If(k.Bron, ""), .Vast = If(k.Vast, "")}).ToList()
        ' Keys are matched without regard to case; keys that differ only in case collapse into
        ' one, and the last one read wins.
        p.Sublijsten = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each kv In If(doc.Sublijsten, New Dictionary(Of String, String))
            If kv.Key IsNot Nothing Then p.Sublijsten(kv.Key) = If(kv.Value, "")
        Next
        p.Map = If(doc.Map, "")
        p.Patroon = If(doc.Patroon, "*.json")
        ' Zero or a negative number in the JSON becomes 1 minute.
        p.ElkeMinuten = Math.Max(1, doc.ElkeMinuten)
        p.MeldenAan = If(doc.MeldenAan, "")
    End Sub

    ' ----- Profielen -----

    ''' <summary>Alle profielen, gesorteerd op profielnaam.</summary>
    Public Async Function ProfielenAsync() As Task(Of List(Of ImportProfiel)) Implements IImportprofielen.ProfielenAsync
        Using db = Await OpenAsync(False)
            ' Read paths never create the tables; without them there are no profiles yet.
            If Not _bestaat Then Return New List(Of ImportProfiel)
            Dim rijen = Await db.QueryAsync(Of ProfielRij)(
"
SELECT id AS Id, naam AS Naam, doel AS Doel, actief AS Actief, instellingen AS Instellingen, laatste_ronde AS LaatsteRonde, door_id AS DoorId,
       ISNULL(door_naam, N'') AS DoorNaam, ts_modif AS GewijzigdOp, ISNULL(user_modif, N'') AS GewijzigdDoor
FROM TALTENIX.erp_import_profiel ORDER BY naam, id")
            Return rijen.Select(Function(x As ProfielRij) As ImportProfiel
                                    ' The column values are set first, and the JSON settings are
                                    ' then laid over them.
                                    Dim p As New ImportProfiel With {.Id = x.Id, .Naam = x.Naam, .Doel = x.Doel, .Actief = x.Actief, .LaatsteRonde = x.LaatsteRonde,
                                        .DoorId = x.DoorId, .DoorNaam = x.DoorNaam, .GewijzigdOp = x.GewijzigdOp, .GewijzigdDoor = x.GewijzigdDoor}
                                    SqlImportprofielen.UitJson(x.Instellingen, p)
                                    Return p
                                End Function).ToList()
        End Using
    End Function

    ''' <summary>Een profiel bewaren - nieuw (p.Id = 0; geeft het nieuwe id terug) of bestaand. De instellingen lopen via JSON; de metadata
    ''' naast de invoer. Bij een eigen tabel als doel wordt er gecontroleerd dat de tabel bestaat en de koppelingen kloppen.</summary>
    Public Async Function BewaarAsync(p As ImportProfiel) As Task(Of ImportProfiel) Implements IImportprofielen.BewaarAsync
        Dim t As EigenTabel = Nothing
        If p.Doel = "eigen" Then
            ' The target fields of an own table depend on that table, so it must be looked up
            ' before the check below can run.
            t = (Await New SqlEigenTabellen(_db).TabellenAsync(True, Nothing)).FirstOrDefault(Function(e) e.Sleutel = p.EigenTabel)
            If t Is Nothing Then Throw New InvalidOperationException("Deze eigen tabel bestaat niet (meer).")
        End If
        'dezelfde controle over het doel als bij het inlezen van een bestand
        Dim fout = ImportRegels.Controle(p, ImportVelden.Voor(p.Doel, t))
        If fout <> "" Then Throw New InvalidOperationException(fout)
        ' Text is cut to the column widths (naam 100, door_naam 50), so an overlong value is
        ' shortened rather than rejected.
        Dim args = New With {.Id = p.Id, .Naam = Kort(p.Naam.Trim(), 100), .Doel = p.Doel, .Actief = p.Actief, .json = NaarJson(p),
                             .DoorId = p.DoorId, .doorNaam = Kort(p.DoorNaam, 50), .wie = Wie}
        Using db = Await OpenAsync(True)
            If p.Id = 0 Then
                p.Id = Await db.ExecuteScalarAsync(Of Integer)(
"
INSERT INTO TALTENIX.erp_import_profiel (naam, doel, actief, instellingen, door_id, door_naam, ts_crea, user_crea, ts_modif, user_modif)
OUTPUT INSERTED.id VALUES (@Naam, @Doel, @Actief, @json, @DoorId, @doorNaam, GETDATE(), @wie, GETDATE(), @wie)", args)
            Else
                Dim aantal = Await db.ExecuteAsync("
UPDATE TALTENIX.erp_import_profiel SET naam = @Naam, doel = @Doel, actief = @Actief, instellingen = @json, door_id = @DoorId, door_naam = @doorNaam,
       ts_modif = GETDATE(), user_modif = @wie
WHERE id = @Id", args)
                ' Zero affected rows means the profile was deleted in the meantime; the update is
                ' not turned into a new insert.
                If aantal = 0 Then Throw New InvalidOperationException("Dit profiel bestaat niet meer (verwijderd door iemand anders?).")
            End If
        End Using
        ' A fresh read returns the values as the database stored them, including the modification
        ' time and user.
        Return (Await ProfielenAsync()).First(Function(x) x.Id = p.Id)
    End Function

    ''' <summary>Een profiel verwijderen - het logboek ervan blijft staan.</summary>
    Public Async Function VerwijderAsync(id As Integer) As Task Implements IImportprofielen.VerwijderAsync
        Using db = Await OpenAsync(False)
            If Not _bestaat Then Return
            Await db.ExecuteAsync("DELETE FROM TALTENIX.erp_import_profiel WHERE id = @id", New With {.id = id})
        End Using
    End Function

    ' ----- Werker -----

    ''' <summary>Een "beurt" voor profiel <paramref name="id"/> opeisen: True als dit profiel actief is en nu aan de beurt is, alles
    ''' in één update - zo doen meerdere toepassingen niet tegelijk hetzelfde werk. Een venster van 20 seconden vangt kleine
    ''' tijdsverschillen op.</summary>
    Public Async Function BeurtOpeisenAsync(id As Integer, minuten As Integer) As Task(Of Boolean) Implements IImportprofielen.BeurtOpeisenAsync
        Using db = Await OpenAsync(False)
            If Not _bestaat Then Return False
            ' The claim is a single UPDATE, so of several workstations racing for the same profile
            ' only one gets a row count of 1. A due profile is one whose last round lies at least
            ' 60*minuten - 20 seconds back; for minuten = 5 that is 280 seconds. A NULL last round
            ' means the profile never ran and is always due.
            Dim aantal = Await db.ExecuteAsync("
UPDATE TALTENIX.erp_import_profiel SET laatste_ronde = GETDATE()
WHERE id = @id AND actief = 1 AND (laatste_ronde IS NULL OR laatste_ronde <= DATEADD(second, 20 - 60 * @minuten, GETDATE()))",
                                               New With {.id = id, .minuten = Math.Max(1, minuten)})
            Return aantal = 1
        End Using
    End Function

    ' ----- Log -----

    ''' <summary>Een regel aan het logboek toevoegen. Meteen wordt ook opgeruimd: tot 2000 regels ouder dan 18 maanden.</summary>
    Public Async Function LogAsync(r As ImportLogRegel) As Task Implements IImportprofielen.LogAsync
        Using db = Await OpenAsync(True)
            Await db.ExecuteAsync(
"
INSERT INTO TALTENIX.erp_import_log (tijd, profiel_id, profiel, bestand, bron, uitkomst, nieuw, bijgewerkt, ongewijzigd, overgeslagen, fouten, melding, details, door, pc, duur_ms)
VALUES (@Tijd, @ProfielId, @Profiel, @Bestand, @Bron, @Uitkomst, @Nieuw, @Bijgewerkt, @Ongewijzigd, @Overgeslagen, @Fouten, @Melding, @Details, @Door, @Pc, @DuurMs)",
                New With {
                    .Tijd = r.Tijd, .ProfielId = r.ProfielId, .Profiel = Kort(r.Profiel, 100), .Bestand = Kort(r.Bestand, 400),
                    .Bron = Kort(r.Bron, 10), .Uitkomst = Kort(r.Uitkomst, 20), .Nieuw = r.Nieuw, .Bijgewerkt = r.Bijgewerkt,
                    .Ongewijzigd = r.Ongewijzigd, .Overgeslagen = r.Overgeslagen, .Fouten = r.Fouten, .Melding = r.Melding, .Details = r.Details,
                    .Door = Kort(r.Door, 50), .Pc = Kort(r.Pc, 50), .DuurMs = r.DuurMs
                })
            ' The cleanup is capped at 2000 rows so each log call stays short; a larger backlog is
            ' cleared over several calls.
            Await db.ExecuteAsync("DELETE TOP (2000) FROM TALTENIX.erp_import_log WHERE tijd < DATEADD(month, -18, GETDATE())")
        End Using
    End Function

    ''' <summary>De <paramref name="maximum"/> nieuwste regels uit het logboek - van het <paramref name="profielId"/> gegeven, 0 voor
    ''' dat van elk profiel, nieuwste eerst.</summary>
    Public Async Function LogboekAsync(profielId As Integer, Optional maximum As Integer = 300) As Task(Of List(Of ImportLogRegel)) Implements IImportprofielen.LogboekAsync
        Using db = Await OpenAsync(False)
            If Not _bestaat Then Return New List(Of ImportLogRegel)
            Dim rijen = Await db.QueryAsync(Of ImportLogRegel)(
"
SELECT TOP (@maximum) id AS Id, tijd AS Tijd, profiel_id AS ProfielId, profiel AS Profiel, bestand AS Bestand, bron AS Bron, uitkomst AS Uitkomst,
       nieuw AS Nieuw, bijgewerkt AS Bijgewerkt, ongewijzigd AS Ongewijzigd, overgeslagen AS Overgeslagen, fouten AS Fouten,
       ISNULL(melding, N'') AS Melding, ISNULL(details, N'') AS Details, ISNULL(door, N'') AS Door, ISNULL(pc, N'') AS Pc, duur_ms AS DuurMs
FROM TALTENIX.erp_import_log WHERE @profielId = 0 OR profiel_id = @profielId ORDER BY id DESC", New With {.profielId = profielId, .maximum = maximum})
            Return rijen.ToList()
        End Using
    End Function

    ' ----- Databank -----

    ''' <summary>De verbinding openen - en bij <paramref name="maken"/> bij het eerste gebruik de tabellen aanleggen.</summary>
    Private Async Function OpenAsync(maken As Boolean) As Task(Of SqlConnection)
        Dim db = Await _db.OpenAsync(Nothing)
        Try
        If Not _bestaat Then
            If maken Then
                ' Every statement in MaakTabellen is guarded by an existence check, so rerunning
                ' it against an existing schema changes nothing.
                Await db.ExecuteAsync(MaakTabellen)
                _bestaat = True
            Else
                ' Only the log table is checked, because MaakTabellen creates both tables in one
                ' batch. A False result is not cached, so the next call checks again.
                _bestaat = Await db.ExecuteScalarAsync(Of Integer)(
"SELECT CASE WHEN OBJECT_ID(N'TALTENIX.erp_import_log', N'U') IS NULL THEN 0 ELSE 1 END") = 1
            End If
        End If
        Catch
            db.Dispose()
            Throw
        End Try
        Return db
    End Function

    ''' <summary>De JSON-vorm van de instellingen - ruim serialiseerbaar.</summary>
    Public Class ProfielJson
        Public Property EigenTabel As String = ""
        Public Property Formaat As String = ""
        Public Property Lijst As String = ""
        Public Property Werkblad As String = ""
        Public Property Modus As String = "beide"
        Public Property Sleutel As String = ""
        Public Property EerstNakijken As Boolean = True
        Public Property Koppelingen As List(Of ImportKoppeling)
        Public Property Sublijsten As Dictionary(Of String, String)
        Public Property Map As String = ""
        Public Property Patroon As String = "*.json"
        Public Property ElkeMinuten As Integer = 5
        Public Property MeldenAan As String = ""
    End Class

    ''' <summary>Een rij uit de profiel-tabel, ruw - de JSON-instellingen apart erachter.</summary>
    Private Class ProfielRij
        Public Property Id As Integer
        Public Property Naam As String = ""
        Public Property Doel As String = ""
        Public Property Actief As Boolean
        Public Property Instellingen As String = ""
        Public Property LaatsteRonde As Date?
        Public Property DoorId As Integer
        Public Property DoorNaam As String = ""
        Public Property GewijzigdOp As Date?
        Public Property GewijzigdDoor As String = ""
    End Class

    ''' <summary>
    ''' Null becomes empty text and longer text is cut to n characters; "abcdef" with n = 3 gives
    ''' "abc".
    ''' </summary>
    Private Shared Function Kort(s As String, n As Integer) As String
        s = If(s, "")
        Return If(s.Length <= n, s, s.Substring(0, n))
    End Function

End Class
End Namespace
