' Keeps each company's accounting-package link as rows in TALTENIX.settings, under keys built from
' Voorvoegsel plus the company number. BewaarKoppelingAsync writes the package, trial flag, plain
' values and encrypted secrets in one transaction, using the ZetAsync upsert for each key.
' StekkerAsync reads a link back, decrypts its secrets and builds a plug-in from a context. That
' context's secret-saving callback goes back through BewaarKoppelingAsync. TestAsync uses the
' plug-in to check the connection, logs the outcome and returns the error text, which is empty on
' success.
Imports Microsoft.Data.SqlClient
Imports Dapper
Imports PrivoNix.Boekhouding

Namespace Boekhouding
Partial Public Class SqlBoekhouding
    Implements IBoekhouding

    ' ---- Boekhouding-stekker -------------------------------------------------

    Public Async Function BewaarKoppelingAsync(k As BoekhoudKoppeling, geheimen As IDictionary(Of String, String)) As Task Implements IBoekhouding.BewaarKoppelingAsync
        Using conn = Await _db.OpenAsync()
            Using tx = conn.BeginTransaction()
                ' For company 7, every key ends in "7\" followed by a name such as "pakket",
                ' "proef" or "geheim.<name>".
                Dim prefix = $"{Voorvoegsel}{k.Bedrijf}\"
                Await ZetAsync(conn, tx, prefix & "pakket", CInt(k.Pakket).ToString())
                Await ZetAsync(conn, tx, prefix & "proef", If(k.Proef, "1", "0"))
                For Each kv In k.Waarden
                    ' A null value is stored as an empty string, so it overwrites the old value
                    ' rather than being skipped.
                    Await ZetAsync(conn, tx, prefix & kv.Key, If(kv.Value, "").Trim())
                Next
                If geheimen IsNot Nothing Then
                    ' Blank secrets are skipped, so leaving a secret field empty keeps the stored
                    ' one.
                    For Each kv In geheimen.Where(Function(x) Not String.IsNullOrWhiteSpace(x.Value))
                        Await ZetAsync(conn, tx, prefix & "geheim." & kv.Key, Versleutel(kv.Value.Trim()))
                    Next
                End If
                ' If any write throws before this, disposing the transaction rolls back every
                ' write, and the previous settings stay intact.
                tx.Commit()
            End Using
        End Using
    End Function

    Private Async Function ZetAsync(conn As SqlConnection, tx As SqlTransaction, sleutel As String, waarde As String) As Task
        ' UPDLOCK with HOLDLOCK holds the key's lock until the transaction ends, so two concurrent
        ' saves cannot both take the INSERT branch for one key.
        Await conn.ExecuteAsync("
IF EXISTS (SELECT 1 FROM TALTENIX.settings WITH (UPDLOCK, HOLDLOCK) WHERE setting_key = @sleutel)
    UPDATE TALTENIX.settings SET setting_value = @waarde, ts_modif = GETDATE(), user_modif = @wie WHERE setting_key = @sleutel
ELSE
    INSERT INTO TALTENIX.settings (setting_key, setting_value, ts_crea, user_crea, ts_modif, user_modif) VALUES (@sleutel, @waarde, GETDATE(), @wie, GETDATE(), @wie)",
            New With {sleutel, waarde, .wie = Wie}, tx)
    End Function

    Private Async Function StekkerAsync(bedrijf As Integer) As Task(Of (IPakketStekker, BoekhoudKoppeling))
        Using conn = Await _db.OpenAsync()
            Dim deKoppeling = (Await LeesKoppelingenAsync(conn)).FirstOrDefault(Function(k) k.Bedrijf = bedrijf)
            ' TestAsync turns this exception into its returned message.
            If deKoppeling Is Nothing OrElse deKoppeling.Pakket = Boekhoudpakket.Onbekend Then
                Throw New InvalidOperationException("Kies eerst het boekhoudpakket van dit facturatiebedrijf (tabblad Instellingen).")
            End If
            Dim prefix = $"{Voorvoegsel}{bedrijf}\geheim."
            ' The prefix is stripped, so the plug-in sees bare secret names, matched
            ' case-insensitively.
            Dim geheimen = (Await conn.QueryAsync(Of (String, String))("SELECT setting_key, ISNULL(setting_value, N'') FROM TALTENIX.settings WHERE setting_key LIKE @s", New With {.s = prefix & "%"})) _
                .ToDictionary(Function(x) x.Item1.Substring(prefix.Length), Function(x) Ontsleutel(x.Item2), StringComparer.OrdinalIgnoreCase)
            ' Without a FactuurPdfAsync delegate, the plug-in gets one that yields Nothing.
            Dim ctx As New StekkerContext With {.Db = _db, .Koppeling = deKoppeling, .Geheimen = geheimen, .Http = Http,
                                                .FactuurPdfAsync = If(FactuurPdfAsync, Function(i, s) Task.FromResult(Of Byte())(Nothing)),
                                                .Log = Sub(regel) LogTextAsync(deKoppeling, regel),
                                                .BewaarGeheimAsync = Async Function(naam, waarde)
                                                                         ' Saving one secret also rewrites the link's
                                                                         ' package, trial flag and values, because
                                                                         ' BewaarKoppelingAsync writes them all.
                                                                         Await BewaarKoppelingAsync(deKoppeling, New Dictionary(Of String, String) From {{naam, waarde}})
                                                                     End Function}
            Return (MaakStekker(ctx), deKoppeling)
        End Using
    End Function

    Public Async Function TestAsync(bedrijf As Integer, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of String) Implements IBoekhouding.TestAsync
        Try
            Dim stekker = Await StekkerAsync(bedrijf)
            Dim fout = Await stekker.Item1.TestAsync(annuleer)
            ' An empty error string counts as success.
            Await LogAsync(stekker.Item2, "Test", "verbinding", New BoekhoudResultaat With {.Ok = (fout = ""), .Melding = If(fout = "", "Verbinding gelukt", fout)})
            Return fout
        Catch ex As Exception
            ' Any failure, including a missing package choice, is returned as text instead of
            ' thrown.
            Return ex.Message
        End Try
    End Function

End Class
End Namespace
