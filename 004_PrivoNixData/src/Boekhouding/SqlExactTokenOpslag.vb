' Keeps the Exact access token, refresh token and the time they were obtained as key/value rows in
' a SettingsExact table. The rows go into the connection's own database and, optionally, into
' other databases on the same server. Writes upsert each key separately, while a read fetches all
' three keys in one query and parses the stored time leniently. SlotAsync takes a session-owned
' SQL Server application lock on its own connection, and callers hold it until they dispose the
' returned object, which serialises token access across processes.
Imports System.Globalization
Imports PrivoNix.Contract.Boekhouding.Exact
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Boekhouding

    Public Class SqlExactTokenOpslag
        Implements IExactTokenOpslag

        ''' <summary>
        ''' These three key names are shared by BewaarInAsync and LeesAsync, so renaming one orphans
        ''' rows that were already stored.
        ''' </summary>
        Public Const SleutelToegang = "ExactAccessToken"
        Public Const SleutelVernieuw = "ExactRefreshToken"
        Public Const SleutelTijd = "ExactLastAskedTokenAtTime"
        ''' <summary>
        ''' The T is not a format specifier and is written literally, and BewaarInAsync writes with
        ''' this format so that LeesAsync can parse it exactly first.
        ''' </summary>
        Public Const TijdFormaat = "yyyy-MM-ddTHH:mm:ss"

        Private ReadOnly _db As TaltenixDatabase
        ''' <summary>
        ''' Extra target databases, trimmed, with blanks and the own catalog removed and duplicates
        ''' dropped case-insensitively; for example, " Other ", "other" and "" with own catalog
        ''' "Main" give just "Other".
        ''' </summary>
        Private ReadOnly _ookIn As List(Of String)

        ''' <param name="ookIn">Eventuele lijst van andere databanken waarin we tokens bewaren.</param>
        Sub New(db As TaltenixDatabase, Optional ookIn As IEnumerable(Of String) = Nothing)
            _db = db
            Dim eigen = New SqlConnectionStringBuilder(db.ConnectionString).InitialCatalog
            _ookIn = If(ookIn, [Enumerable].Empty(Of String)()) _
            .[Select](Function(x) x.Trim()) _
                 .Where(Function(x) x <> "" AndAlso Not x.Equals(eigen, StringComparison.OrdinalIgnoreCase)) _
                .Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        End Sub

        ''' <summary>
        ''' The exact invariant format is tried first, then free parsing under current culture,
        ''' nl-BE, fr-BE and invariant in that order, and the first success wins. Empty or
        ''' unparseable text yields now minus one day.
        ''' </summary>
        Public Shared Function LeesTijd(tekst As String) As Date
            Dim Standaard As Date = Date.Now.AddDays(-1)
            If [String].IsNullOrWhiteSpace(tekst) Then Return Standaard
            Dim getrimd = tekst.Trim()
            Dim resultaat As Date
            If Date.TryParseExact(getrimd, SqlExactTokenOpslag.TijdFormaat, CultureInfo.InvariantCulture, DateTimeStyles.None, resultaat) Then Return Gezond(resultaat, Standaard)
            For Each c In {CultureInfo.CurrentCulture, CultureInfo.GetCultureInfo("nl-BE"), CultureInfo.GetCultureInfo("fr-BE"), CultureInfo.InvariantCulture}

                If Date.TryParse(getrimd, c, DateTimeStyles.AllowWhiteSpaces, resultaat) Then Return Gezond(resultaat, Standaard)
            Next
            Return Standaard
        End Function

        ''' <summary>
        ''' A parsed time more than five minutes ahead of now is replaced by the fallback, so a
        ''' stored value one hour in the future reads as now minus one day.
        ''' </summary>
        Private Shared Function Gezond(r As Date, oud As Date) As Date
            Return If((r > Date.Now.AddMinutes(5)), oud, r)
        End Function

        ''' <summary>
        ''' Owns the connection that holds the session lock. Dispose releases the lock before
        ''' closing, because a session lock dies with its connection, and a second Dispose does
        ''' nothing once _conn is Nothing.
        ''' </summary>
        Private NotInheritable Class Slot : Implements IDisposable

            Private _conn As SqlConnection
            Private ReadOnly _vast As Boolean

            Sub New(conn As SqlConnection, vast As Boolean)
                _conn = conn
                _vast = vast
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
                If _conn IsNot Nothing Then
                    Try
                        If _vast Then
                            ' Resource and owner must match the sp_getapplock call in SlotAsync
                            ' exactly, or the release has no effect on that lock.
                            Dim sql = "EXEC sp_releaseapplock @Resource = N'PrivoNix.ExactToken', @LockOwner = N'Session';"
                            _conn.Execute(sql)
                        End If
                    Catch ex As SqlException
                        'Al weg
                    Finally
                        _conn.Dispose()
                        _conn = Nothing
                    End Try
                End If
            End Sub
        End Class

        ''' <summary>
        ''' Bewaar token in de database.
        ''' </summary>
        Public Async Function BewaarAsync(t As ExactTokens, annuleer As Threading.CancellationToken) As Threading.Tasks.Task Implements IExactTokenOpslag.BewaarAsync
            ' The own database is written first with an empty prefix, and any failure there
            ' propagates. Each extra database is then reached on the same connection through
            ' three-part names.
            Using conn As SqlConnection = Await _db.OpenAsync(annuleer)
                Await SqlExactTokenOpslag.BewaarInAsync(conn, "", t, annuleer)

                For Each d In _ookIn
                    ' Closing brackets are doubled for quoting, so a database named a]b becomes
                    ' [a]]b].
                    Dim prefix = $"[{d.Replace("]", "]]")}]."
                    Try
                        ' DB_ID is checked first so a missing database gives 0; tokens are copied
                        ' only where a TALTENIX.[system] table exists.
                        Dim heeftTaltenixEn = Await conn.ExecuteScalarAsync(Of Integer)($"SELECT CASE WHEN DB_ID(@db) IS NULL THEN 0 WHEN OBJECT_ID(N'{prefix.Replace("'", "''")}TALTENIX.[system]', N'U') IS NULL THEN 0 ELSE 1 END", CType(New With {.Db = d}, Object))

                        ' SqlExceptions for an extra database are swallowed, so one unreachable
                        ' target does not stop the others.
                        If heeftTaltenixEn = 1 Then
                            Await SqlExactTokenOpslag.BewaarInAsync(conn, prefix, t, annuleer)
                        End If
                    Catch s As SqlException
                    End Try
                Next
            End Using
        End Function

        ''' <summary>
        ''' Uses an existing SettingsExact in any schema, or else creates TALTENIX.SettingsExact.
        ''' The three keys are then upserted as separate commands without a transaction, and a
        ''' Nothing value is stored as an empty string.
        ''' </summary>
        Private Shared Async Function BewaarInAsync(conn As SqlConnection, prefix As String, t As ExactTokens, annuleer As Threading.CancellationToken) As Threading.Tasks.Task
            Dim onderdeel As String = Await TabelAsync(conn, prefix)

            If onderdeel = "" Then ' Geen tabel gevonden; tabel aanmaken
                onderdeel = $"{prefix}TALTENIX.SettingsExact"
                Await conn.ExecuteAsync($"IF OBJECT_ID(N'{onderdeel.Replace("'", "''")}', N'U') IS NULL CREATE TABLE {onderdeel} (setting_key nvarchar(max), setting_value nvarchar(max));")
            End If
            Dim sql = $"
IF NOT EXISTS (SELECT 1 FROM {onderdeel} WHERE setting_key = @SettingKey)
BEGIN
    INSERT INTO {onderdeel} (setting_key, setting_value) VALUES (@SettingKey, @SettingValue);
END
ELSE
BEGIN
    UPDATE {onderdeel} SET setting_value = @SettingValue WHERE setting_key = @SettingKey;
END"

            ' The time is written invariantly in TijdFormaat so that LeesTijd's exact parse
            ' matches it regardless of server culture.
            For Each settingToUpsert In {(Sleutel:=SleutelVernieuw, Waarde:=t.Vernieuw), (Sleutel:=SleutelToegang, Waarde:=t.Toegang), (Sleutel:=SleutelTijd, Waarde:=t.Tijd.ToString(TijdFormaat, CultureInfo.InvariantCulture))}
                Await conn.ExecuteAsync(New CommandDefinition(sql, CType(New With {.SettingKey = settingToUpsert.Sleutel, .SettingValue = If(settingToUpsert.Waarde, "")}, Object), cancellationToken:=annuleer))
            Next
        End Function

        ''' <summary>
        ''' Krijg een 'slot' zodat alleen jij toegang hebt tot de tokens.
        ''' </summary>
        Public Async Function SlotAsync(annuleer As System.Threading.CancellationToken) As Threading.Tasks.Task(Of IDisposable) Implements IExactTokenOpslag.SlotAsync
            ' sp_getapplock returns 0 or 1 when granted and a negative value on timeout, deadlock
            ' or error, after waiting at most 30000 ms.
            Dim vast As Integer
            Dim connectie = Await _db.OpenAsync(annuleer)
            Try
                Dim sql = "
DECLARE @r int;
EXEC @r = sp_getapplock @Resource = N'PrivoNix.ExactToken', @LockMode = N'Exclusive', @LockOwner = N'Session', @LockTimeout = 30000;
SELECT @r;"
                vast = Await connectie.ExecuteScalarAsync(Of Integer)(sql)
            Catch
                ' The connection is closed before rethrowing, since no Slot exists yet to take
                ' ownership of it.
                connectie.Dispose()
                Throw
            End Try
            ' A Slot is returned only when the lock was granted; otherwise the connection is
            ' closed here and an exception is thrown.
            If vast < 0 Then
                connectie.Dispose()
                Throw New TimeoutException($"Slot op de Exact-tokens niet verkregen (sp_getapplock gaf {vast}).")
            End If
            Return New Slot(connectie, vast >= 0)
        End Function

        ''' <summary>
        ''' Returns the quoted, prefixed table name, or an empty string when the target database has
        ''' no SettingsExact table.
        ''' </summary>
        Private Shared Async Function TabelAsync(conn As SqlConnection, prefix As String) As Threading.Tasks.Task(Of String)
            Dim sql = $"
SELECT TOP (1) s.name FROM {prefix}sys.tables AS t INNER JOIN {prefix}sys.schemas AS s ON s.schema_id = t.schema_id
WHERE t.name = N'SettingsExact' ORDER BY CASE WHEN s.name = N'TALTENIX' THEN 0 ELSE 1 END"
            Dim schema = Await conn.ExecuteScalarAsync(Of String)(sql)
            ' Schema TALTENIX is preferred when several schemas hold SettingsExact.
            Return If(schema Is Nothing, "", $"{prefix}[{schema.Replace("]", "]]")}].SettingsExact")
        End Function

        ''' <summary>
        ''' Reads only the own database, and a missing table yields an empty ExactTokens.
        ''' </summary>
        Public Async Function LeesAsync(annuleer As Threading.CancellationToken) As Threading.Tasks.Task(Of ExactTokens) Implements IExactTokenOpslag.LeesAsync
            Using conn = Await _db.OpenAsync(annuleer)
                Dim onderdeel As String = Await TabelAsync(conn, "")
                If onderdeel = "" Then Return New ExactTokens

                Dim sql = $"
SELECT N'{SleutelToegang}', (SELECT TOP (1) ISNULL(setting_value, N'') FROM {onderdeel} WHERE setting_key = N'{SleutelToegang}')
UNION ALL SELECT N'{SleutelVernieuw}', (SELECT TOP (1) ISNULL(setting_value, N'') FROM {onderdeel} WHERE setting_key = N'{SleutelVernieuw}')
UNION ALL SELECT N'{SleutelTijd}', (SELECT TOP (1) ISNULL(setting_value, N'') FROM {onderdeel} WHERE setting_key = N'{SleutelTijd}')"
                Dim result As Dictionary(Of String, String) = (Await conn.QueryAsync(Of (Sleutel As String, Tekst As String))(New CommandDefinition(sql, cancellationToken:=annuleer))).ToDictionary(Function(x) x.Sleutel, Function(x) If(x.Tekst, ""))
                Return New ExactTokens With {
                    .Toegang = result(SleutelToegang).Trim(),
                    .Vernieuw = result(SleutelVernieuw).Trim(),
                    .Tijd = SqlExactTokenOpslag.LeesTijd(result(SleutelTijd))
                }
            End Using
        End Function

    End Class

End Namespace
