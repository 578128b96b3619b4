Imports System.Net.Http
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports PrivoNix.Boekhouding
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Boekhouding

''' <summary>
''' De SQL-laag van de boekhoudkoppeling.
''' </summary>
Partial Public Class SqlBoekhouding
    Implements IBoekhouding

    Private Const Voorvoegsel As String = "PrivoNix\Boekhouding\"

    Private ReadOnly _db As TaltenixDatabase

    ''' <summary>Maakt de pakket-stekker bij een stekkercontext; instelbaar,
    ''' zodat een test een eigen stekker kan inzetten.</summary>
    Public Property MaakStekker As Func(Of StekkerContext, IPakketStekker) =
        AddressOf Stekkers.Maak

    ''' <summary>Levert de PDF van een factuur.</summary>
    Public Property FactuurPdfAsync As Func(Of String, Integer, Task(Of Byte()))

    ''' <summary>Het eigen logboek van de boekhoudkoppeling:
    ''' TALTENIX.erp_boekhouding_log, met per regel wie, bedrijf, pakket, soort
    ''' en sleutel, plus een index op soort en sleutel.</summary>
    Private Const MaakTabel As String =
"
IF OBJECT_ID(N'TALTENIX.erp_boekhouding_log', N'U') IS NULL
CREATE TABLE TALTENIX.erp_boekhouding_log (
    id bigint IDENTITY(1, 1) NOT NULL CONSTRAINT PK_erp_boekhouding_log PRIMARY KEY,
    tijd datetime NOT NULL, wie nvarchar(15) NULL, bedrijf int NOT NULL, pakket nvarchar(20) NOT NULL, soort nvarchar(20) NOT NULL,
    sleutel nvarchar(80) NOT NULL, status nvarchar(10) NOT NULL, extern_id nvarchar(100) NULL, melding nvarchar(2000) NULL, inhoud nvarchar(max) NULL);
IF NOT EXISTS (SELECT 1 FROM sys.indexes WHERE name = N'IX_erp_boekhouding_log_sleutel')
    CREATE INDEX IX_erp_boekhouding_log_sleutel ON TALTENIX.erp_boekhouding_log (soort, sleutel, id);"

    ''' <summary>Een eigen HTTP-client met een tijdslimiet van 100 seconden.</summary>
    Private Shared ReadOnly Http As New HttpClient With {.Timeout = TimeSpan.FromSeconds(100)}

    ''' <summary>De sleutel waarmee de geheimen in de settings-tabel
    ''' versleuteld worden: een vaste sleutel die de applicatie meedraagt.</summary>
    Private Shared ReadOnly AppSleutel As Byte() =
        SHA256.HashData(Encoding.UTF8.GetBytes("TALTENIX ERP · boekhoudkoppeling · v1"))

    Public Sub New(db As TaltenixDatabase)
        _db = db
    End Sub

    Private ReadOnly Property Wie As String
        Get
            ' Cut to 15 characters to fit the wie nvarchar(15) column of the log table.
            Return Left(If(_db.Gebruiker, ""), 15)
        End Get
    End Property

    ''' <summary>De beschikbare pakketten voor de keuzelijsten.</summary>
    Public Function PakkettenAsync() As Task(Of List(Of PakketBeschrijving)) _
            Implements IBoekhouding.PakkettenAsync
        Return Task.FromResult(Stekkers.Beschrijvingen())
    End Function

    ''' <summary>Versleutelt een geheim voor de settings-tabel: "enc:" gevolgd
    ''' door IV en AES-CBC-geheimtekst in één Base64-tekst.</summary>
    Friend Shared Function Versleutel(tekst As String) As String
        Using algoritme = Aes.Create()
            algoritme.Key = AppSleutel
            ' A fresh IV on every call means the same secret encrypts to a different text each
            ' time.
            algoritme.GenerateIV()
            Dim versleuteld = algoritme.EncryptCbc(Encoding.UTF8.GetBytes(tekst), algoritme.IV, PaddingMode.PKCS7)
            ' Example: a 5-byte secret pads to 16 bytes. With the 16-byte IV that makes 32 bytes,
            ' which is 44 Base64 characters, so 48 characters with "enc:".
            Return "enc:" & Convert.ToBase64String(algoritme.IV.Concat(versleuteld).ToArray())
        End Using
    End Function

    ''' <summary>Het tegengestelde van Versleutel: waarden met "enc:" worden
    ''' ontsleuteld, andere waarden blijven zoals ze zijn. Een lege waarde of
    ''' wat niet te ontsleutelen is, wordt leeg.</summary>
    Friend Shared Function Ontsleutel(waarde As String) As String
        If String.IsNullOrEmpty(waarde) Then Return ""
        ' Values without the "enc:" prefix come back unchanged, so plain values in the settings
        ' table still read.
        If Not waarde.StartsWith("enc:") Then Return waarde
        Try
            Dim bron = Convert.FromBase64String(waarde.Substring(4))
            Using algoritme = Aes.Create()
                algoritme.Key = AppSleutel
                ' The first 16 bytes are the IV and the rest is the ciphertext, the same layout
                ' Versleutel writes. Decryption uses the same fixed AppSleutel.
                Return Encoding.UTF8.GetString(algoritme.DecryptCbc(bron.AsSpan(16).ToArray(),
                                                                    bron.AsSpan(0, 16).ToArray(),
                                                                    PaddingMode.PKCS7))
            End Using
        Catch
            ' Bad Base64, input shorter than 16 bytes or wrong padding all give an empty string
            ' instead of an exception.
            Return ""
        End Try
    End Function

    Private Shared Function Cijfers(s As String) As String
        Return New String((If(s, "")).Where(AddressOf Char.IsDigit).ToArray())
    End Function

    Private Shared Function Plat(s As String) As String
        ' Example: "nl-12 ab" becomes "NL12AB". Null gives an empty string.
        Return New String((If(s, "")).ToUpperInvariant().Where(AddressOf Char.IsLetterOrDigit).ToArray())
    End Function

    ''' <summary>Bestaat het logboek TALTENIX.erp_boekhouding_log al?</summary>
    Private Shared Async Function LogBestaatAsync(conn As SqlConnection) As Task(Of Boolean)
        ' The result is 1 only when the name exists as a user table.
        Dim aantal = Await conn.ExecuteScalarAsync(Of Integer)("SELECT CASE WHEN OBJECT_ID(N'TALTENIX.erp_boekhouding_log', N'U') IS NULL THEN 0 ELSE 1 END")
        Return aantal = 1
    End Function

    ''' <summary>Leest per bedrijf uit TALTENIX.invoice_companies de
    ''' boekhoudkoppeling, met de waarden uit TALTENIX.settings onder het
    ''' voorvoegsel PrivoNix\Boekhouding\{bedrijf}\. Zonder bedrijven geldt
    ''' bedrijf 1.</summary>
    Public Async Function KoppelingenAsync() As Task(Of List(Of PrivoNix.Boekhouding.BoekhoudKoppeling)) _
            Implements IBoekhouding.KoppelingenAsync
        Using conn = Await _db.OpenAsync(Nothing)
            Return Await LeesKoppelingenAsync(conn)
        End Using
    End Function

    Private Shared Async Function LeesKoppelingenAsync(conn As SqlConnection) As Task(Of List(Of PrivoNix.Boekhouding.BoekhoudKoppeling))
        Dim bedrijven = (Await conn.QueryAsync(Of (id As Integer, naam As String)) _
                ("SELECT id, LTRIM(RTRIM(ISNULL(name, N''))) FROM TALTENIX.invoice_companies ORDER BY id")).ToList()
        ' With no companies, company 1 still gets a link, shown as "Bedrijf 1".
        If bedrijven.Count = 0 Then bedrijven.Add((1, ""))
        ' One query fetches the settings for all companies, and the loop below splits them by
        ' prefix.
        Dim settings = (Await conn.QueryAsync(Of (sleutel As String, waarde As String)) _
                ("SELECT setting_key, ISNULL(setting_value, N'') FROM TALTENIX.settings WHERE setting_key LIKE @s",
                 New With {.s = Voorvoegsel & "%"})).ToList()
        Dim resultaat As New List(Of PrivoNix.Boekhouding.BoekhoudKoppeling)
        For Each f In bedrijven
            Dim koppeling As New PrivoNix.Boekhouding.BoekhoudKoppeling With {
                .Bedrijf = f.id,
                .BedrijfNaam = If(f.naam = "", $"Bedrijf {f.id}", f.naam)}
            ' The trailing backslash keeps company 1 from matching the keys of company 10.
            Dim pfx = $"{Voorvoegsel}{f.id}\"
            For Each rij In settings.Where(Function(x) x.sleutel.StartsWith(pfx))
                Dim onderdeel = rij.sleutel.Substring(pfx.Length)
                If onderdeel.Equals("pakket", StringComparison.OrdinalIgnoreCase) Then
                    Dim nr As Integer
                    ' A non-numeric value or a number outside Boekhoudpakket leaves Pakket
                    ' unchanged.
                    If Integer.TryParse(rij.waarde, nr) AndAlso [Enum].IsDefined(GetType(PrivoNix.Boekhouding.Boekhoudpakket), nr) Then _
                        koppeling.Pakket = CType(nr, PrivoNix.Boekhouding.Boekhoudpakket)
                ElseIf onderdeel.Equals("proef", StringComparison.OrdinalIgnoreCase) Then
                    ' Anything except "0", including an empty value, turns test mode on.
                    koppeling.Proef = rij.waarde <> "0"
                ElseIf onderdeel.StartsWith("geheim.", StringComparison.OrdinalIgnoreCase) Then
                    ' Only the name of a filled-in secret is kept, never its value. For example,
                    ' "geheim.token" is recorded as "token".
                    If rij.waarde <> "" Then koppeling.GeheimIngevuld.Add(onderdeel.Substring(7))
                Else
                    ' Any other key is stored under the remainder after the prefix, such as "url".
                    koppeling.Waarden(onderdeel) = rij.waarde
                End If
            Next
            resultaat.Add(koppeling)
        Next
        Return resultaat
    End Function

End Class

End Namespace
