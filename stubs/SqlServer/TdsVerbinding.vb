' SQL Server stand-in (not SQL Server): one TDS client session on its own thread. PRELOGIN with TLS, LOGIN7 (any
' user, no password check), then SQL batches, RPC calls (sp_executesql and procedures by name), transaction-manager
' requests, bulk loads (after an INSERT BULK batch), attention and pool resets. Each request is handed to the T-SQL executor on the session's own PostgreSQL
' connection, on a worker task so that an attention can cancel it; the results go back as TDS tokens.

Friend Class TdsVerbinding

    Private ReadOnly _tcp As TcpClient, _cert As X509Certificate2, _pg As String, _uitvoerder As ITsqlUitvoerder
    Private ReadOnly _sessie As New TdsSessie()
    Private ReadOnly _slot As New Object()
    Private _net As Stream, _stroom As Stream
    Private _grootte As Integer = 4096, _pakket As Byte
    Private _loginDb As String, _tranId As Long, _tranBytes As Byte() = {}
    Private _werk As Task, _bezig, _attentie As Boolean, _cts As New CancellationTokenSource()

    Public Sub New(tcp As TcpClient, cert As X509Certificate2, pg As String, uitvoerder As ITsqlUitvoerder)
        _tcp = tcp : _cert = cert : _pg = pg : _uitvoerder = uitvoerder
    End Sub

    Public Sub Draai()
        Try
            _net = _tcp.GetStream() : _stroom = _net
            Dim type, status As Byte
            Dim data = LeesBericht(type, status)
            If data Is Nothing OrElse type <> &H12 Then Return
            Dim versleuteling = Voorloop(data)
            data = LeesBericht(type, status)
            If data Is Nothing OrElse type <> &H10 Then Return
            If versleuteling = 0 Then _stroom = _net             ' TLS for the login packet only
            If Not Aanmelden(data) Then Return
            Do
                data = LeesBericht(type, status)
                If data Is Nothing Then Exit Do
                If type = 6 Then Attentie() : Continue Do
                _werk?.Wait()
                SyncLock _slot
                    _bezig = True : _attentie = False : _cts = New CancellationTokenSource()
                End SyncLock
                Dim t = type, s = status, d = data
                _werk = Task.Run(Sub() Verwerk(t, s, d))
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is SocketException
        Catch ex As Exception
            Console.Error.WriteLine($"sessie: {ex}")
        Finally
            If _bezig Then _cts.Cancel() : AnnuleerPg()
            _werk?.Wait()
            _sessie.Verbinding?.Dispose()
            _tcp.Dispose()
        End Try
    End Sub

    Private Function LeesVol(b As Byte(), n As Integer) As Boolean
        Dim gelezen = 0
        While gelezen < n
            Dim r = _stroom.Read(b, gelezen, n - gelezen)
            If r = 0 Then Return False
            gelezen += r
        End While
        Return True
    End Function

    ''' <summary>One client message (all packets up to EOM); Nothing when the client has gone.</summary>
    Private Function LeesBericht(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim ms As New MemoryStream(), kop(7) As Byte
        Do
            If Not LeesVol(kop, 8) Then Return Nothing
            If ms.Length = 0 Then type = kop(0) : status = kop(1)
            Dim n = (CInt(kop(2)) << 8 Or kop(3)) - 8, data(Math.Max(n, 0) - 1) As Byte
            If n > 0 AndAlso Not LeesVol(data, n) Then Return Nothing
            ms.Write(data, 0, data.Length)
        Loop Until (kop(1) And 1) <> 0
        Return ms.ToArray()
    End Function

    ''' <summary>Sends a reply (packet type 0x04) cut into packets of the agreed size.</summary>
    Private Sub Stuur(a As TdsAntwoord, Optional type As Byte = 4)
        Dim data = a.M.ToArray(), uit As New MemoryStream(), pos = 0, ruimte = _grootte - 8
        Do
            Dim n = Math.Min(ruimte, data.Length - pos), laatste = pos + n >= data.Length
            _pakket = CByte((_pakket + 1) And 255)
            ' The SPID bytes of each reply header stay zero, unlike SQL Server, which puts the
            ' session's SPID there.
            uit.Write({type, If(laatste, CByte(1), CByte(0)), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, _pakket, 0}, 0, 8)
            uit.Write(data, pos, n)
            pos += n
            If laatste Then Exit Do
        Loop
        uit.WriteTo(_stroom)
        _stroom.Flush()
    End Sub

    ''' <summary>Answers PRELOGIN and, unless the client cannot encrypt, does the TLS handshake inside PRELOGIN packets.</summary>
    Private Function Voorloop(data As Byte()) As Byte
        Dim wens As Byte = 2, i = 0
        While i < data.Length AndAlso data(i) <> &HFF
            If data(i) = 1 Then wens = data(CInt(data(i + 1)) << 8 Or data(i + 2)) And &H7F
            i += 5
        End While
        Dim antwoord As Byte = If(wens = 2, CByte(2), If(wens = 0, CByte(0), CByte(1)))   ' NOT_SUP / OFF (login only) / ON
        Dim a As New TdsAntwoord()
        a.B(0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 0, 4, 0, 34, 0, 1, &HFF, 16, 0, 3, &HE8, 0, 0, antwoord, 0, 0)
        Stuur(a)
        If antwoord <> 2 Then
            Dim tls As New TdsTlsStroom(_net), ssl As New SslStream(tls, True)
            ssl.AuthenticateAsServer(New SslServerAuthenticationOptions With {
                .ServerCertificate = _cert, .EnabledSslProtocols = Security.Authentication.SslProtocols.Tls12,
                .ClientCertificateRequired = False, .CertificateRevocationCheckMode = X509RevocationMode.NoCheck})
            tls.Ingepakt = False
            _stroom = ssl
        End If
        Return antwoord
    End Function

    Private Function Aanmelden(data As Byte()) As Boolean
        Dim tekst = Function(p As Integer) Encoding.Unicode.GetString(data, BitConverter.ToUInt16(data, p), BitConverter.ToUInt16(data, p + 2) * 2)
        _sessie.Gebruiker = tekst(40)
        _loginDb = tekst(68)
        If _loginDb = "" Then _loginDb = "master"
        _sessie.Database = _loginDb
        Dim a As New TdsAntwoord()
        Try
            _sessie.Verbinding = New Npgsql.NpgsqlConnection(_pg)
            _sessie.Verbinding.Open()
        Catch ex As Exception
            a.Fout(4060, 11, $"Cannot open database ""{_loginDb}"" requested by the login. The login failed. ({ex.Message})")
            a.Done(&HFD, 2, 0, 0)
            Stuur(a)
            Return False
        End Try
        Dim grootte = BitConverter.ToInt32(data, 8)
        grootte = If(grootte < 512 OrElse grootte > 32767, 4096, grootte)
        a.Env(1, _loginDb, "master")
        ' Every login gets the same collation, whatever database it lands in, while SQL Server
        ' reports the collation of that database.
        a.EnvBin(7, TdsAntwoord.Collatie, {})
        a.Env(2, "us_english", "")
        a.LoginAck()
        a.Env(4, grootte.ToString(), "4096")
        a.Done(&HFD, 0, 0, 0)
        Stuur(a)
        _grootte = grootte
        Return True
    End Function

    Private Sub Attentie()
        SyncLock _slot
            If Not _bezig Then
                Dim a As New TdsAntwoord()
                a.Done(&HFD, &H20, 0, 0)
                Stuur(a)
                Return
            End If
            _attentie = True
        End SyncLock
        _cts.Cancel()
        AnnuleerPg()
    End Sub

    ''' <summary>Cancels the statement running on this session's PostgreSQL connection.</summary>
    Private Sub AnnuleerPg()
        Try
            Using c As New Npgsql.NpgsqlConnection(_pg)
                c.Open()
                Using cmd As New Npgsql.NpgsqlCommand("SELECT pg_cancel_backend(@p)", c)
                    cmd.Parameters.AddWithValue("p", _sessie.Verbinding.ProcessID)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            Console.Error.WriteLine($"annuleren: {ex.Message}")
        End Try
    End Sub

    ''' <summary>Runs one request (batch, RPC or transaction manager) and sends its reply, or DONE+ATTN after an attention.</summary>
    Private Sub Verwerk(type As Byte, status As Byte, data As Byte())
        Dim r As New TdsAntwoord(), uit As New TdsAntwoord()
        Dim dbVoor As String = Nothing, trVoor As Npgsql.NpgsqlTransaction = Nothing, sql As String = Nothing
        Try
            If (status And &H18) <> 0 Then Herstel((status And &H10) <> 0)
            dbVoor = _sessie.Database : trVoor = _sessie.Transactie
            Dim l As New TdsLezer(data)
            If type <> 7 Then l.SlaKoppenOver()                ' a bulk load has no ALL_HEADERS
            Select Case type
                Case 1
                    sql = l.Tekst((data.Length - l.Pos) \ 2)
                    Resultaten(r, _uitvoerder.VoerUit(_sessie, sql, New List(Of TdsParameter)(), _cts.Token), False)
                Case 3 : sql = Rpc(r, l)
                Case &HE : Transactiebeheer(r, l) : trVoor = _sessie.Transactie
                Case 7
                    Dim namen As New List(Of String)
                    Dim aantal = _uitvoerder.VoerBulkUit(_sessie, namen, l.BulkRijen(namen), _cts.Token)
                    r.Done(&HFD, &H10, 0, aantal)
                Case Else : Throw New TdsFout(4002, $"The incoming tabular data stream (TDS) has packet type 0x{type:X2}, which this stand-in does not handle.")
            End Select
        Catch ex As Exception
            Dim f = TryCast(ex, TdsFout)
            r = New TdsAntwoord()
            r.Fout(If(f?.Nummer, 50000), If(f?.Ernst, CByte(16)), ex.Message)
            r.Done(If(type = 3, CByte(&HFE), CByte(&HFD)), 2, 0, 0)
            If Not _attentie Then Console.Error.WriteLine($"fout {If(f?.Nummer, 50000)}: {ex.Message.Replace(vbLf, " ")}{If(sql Is Nothing, "", " | " & sql.Replace(vbLf, " "))}")
        End Try
        Try
            If dbVoor IsNot Nothing AndAlso _sessie.Database <> dbVoor Then uit.Env(1, _sessie.Database, dbVoor)
            If _sessie.Transactie IsNot trVoor Then                   ' BEGIN TRAN / COMMIT written in the T-SQL text
                If trVoor IsNot Nothing Then uit.EnvBin(9, {}, _tranBytes)
                If _sessie.Transactie IsNot Nothing Then NieuweTransactie(uit)
            End If
            SyncLock _slot
                If _attentie Then uit.Done(&HFD, &H20, 0, 0) Else r.M.WriteTo(uit.M)
                Stuur(uit)
                _bezig = False
            End SyncLock
        Catch ex As Exception
            Console.Error.WriteLine($"antwoord: {ex.Message}")
            _bezig = False
            _tcp.Close()
        End Try
    End Sub

    ''' <summary>sp_executesql (ProcID 10 or by name) goes to VoerUit, any other procedure name to VoerProcedureUit.</summary>
    Private Function Rpc(r As TdsAntwoord, l As TdsLezer) As String
        Dim lengte = l.U16(), naam As String = Nothing, id = 0
        If lengte = &HFFFF Then id = l.U16() Else naam = l.Tekst(lengte)
        l.U16()
        Dim ps As New List(Of TdsParameter)()
        While Not l.Klaar AndAlso l.Volgende <> &HFF AndAlso l.Volgende <> &H80
            ps.Add(l.Parameter())
        End While
        If id = 10 OrElse (naam IsNot Nothing AndAlso naam.EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase)) Then
            Dim sql = TryCast(ps(0).Waarde, String)
            Dim decl = TdsLezer.Declaraties(If(ps.Count > 1, TryCast(ps(1).Waarde, String), ""))
            Dim echte = ps.Skip(2).ToList()
            For Each p In echte
                Dim t As String = Nothing
                If decl.TryGetValue(p.Naam, t) Then p.SqlType = t
            Next
            Resultaten(r, _uitvoerder.VoerUit(_sessie, sql, echte, _cts.Token), True)
            Return sql
        End If
        ' ProcID 10 is the only ProcID handled. Other well-known ProcIDs, such as those of
        ' sp_prepare or sp_execute, end in error 2812 here, although SQL Server accepts them by
        ' number.
        If naam Is Nothing Then Throw New TdsFout(2812, $"Could not find stored procedure with id {id}.")
        Resultaten(r, _uitvoerder.VoerProcedureUit(_sessie, naam, ps, _cts.Token), True)
        Return naam
    End Function

    ''' <summary>Result sets and row counts; DONE (batch) or DONEINPROC + RETURNSTATUS + DONEPROC (RPC).</summary>
    Private Shared Sub Resultaten(a As TdsAntwoord, res As List(Of TdsResultaat), rpc As Boolean)
        res = If(res, New List(Of TdsResultaat)())
        For i = 0 To res.Count - 1
            Dim r = res(i), selectie = r.Kolommen IsNot Nothing AndAlso r.Kolommen.Count > 0
            If selectie Then a.Resultaat(r)
            Dim aantal As Integer? = If(r.Aantal, If(selectie, r.Rijen.Count, CType(Nothing, Integer?)))
            Dim status = If(rpc OrElse i < res.Count - 1, 1, 0) Or If(aantal.HasValue, &H10, 0)
            a.Done(If(rpc, CByte(&HFF), CByte(&HFD)), status, If(selectie, &HC1, 0), If(aantal, 0))
        Next
        If rpc Then
            ' The return status is always 0, whatever the procedure did, whereas SQL Server sends
            ' the value the procedure returned.
            a.ReturnStatus(0)
            a.Done(&HFE, 0, 0, 0)
        ElseIf res.Count = 0 Then
            a.Done(&HFD, 0, 0, 0)
        End If
    End Sub

    ''' <summary>TM_BEGIN_XACT (5), TM_COMMIT_XACT (7), TM_ROLLBACK_XACT (8, also to a savepoint), TM_SAVE_XACT (9).</summary>
    Private Sub Transactiebeheer(a As TdsAntwoord, l As TdsLezer)
        Dim soort = l.U16()
        If soort = 5 Then
            BeginTransactie(a, l.U8())
        ElseIf soort >= 7 AndAlso soort <= 9 Then
            Dim naam = l.Tekst(l.U8() \ 2)                    ' SqlClient sends this length in bytes
            If _sessie.Transactie Is Nothing Then Throw New TdsFout(If(soort = 7, 3902, 3903),
                $"The {If(soort = 7, "COMMIT", "ROLLBACK")} TRANSACTION request has no corresponding BEGIN TRANSACTION.")
            If soort = 9 Then
                _sessie.Transactie.Save(naam)
            ElseIf soort = 8 AndAlso naam <> "" Then
                _sessie.Transactie.Rollback(naam)
            Else
                If soort = 7 Then _sessie.Transactie.Commit() Else _sessie.Transactie.Rollback()
                _sessie.Transactie.Dispose()
                _sessie.Transactie = Nothing
                a.EnvBin(If(soort = 7, CByte(9), CByte(10)), {}, _tranBytes)
                If Not l.Klaar AndAlso (l.U8() And 1) <> 0 Then BeginTransactie(a, l.U8())
            End If
        Else
            ' Distributed-transaction requests such as TM_GET_DTC_ADDRESS, TM_PROPAGATE_XACT or
            ' TM_PROMOTE_XACT end in this error, while SQL Server handles them.
            Throw New TdsFout(4002, $"Transaction manager request {soort} is not supported by this stand-in.")
        End If
        a.Done(&HFD, 0, 0, 0)
    End Sub

    Private Sub BeginTransactie(a As TdsAntwoord, niveau As Byte)
        ' Level 0 means "keep the current isolation level" in TDS, but here it starts a
        ' ReadCommitted transaction, as does any level not listed. Snapshot (5) shares
        ' RepeatableRead with repeatable read (3).
        _sessie.Transactie = _sessie.Verbinding.BeginTransaction(
            If(niveau = 1, Data.IsolationLevel.ReadUncommitted, If(niveau = 3 OrElse niveau = 5, Data.IsolationLevel.RepeatableRead,
            If(niveau = 4, Data.IsolationLevel.Serializable, Data.IsolationLevel.ReadCommitted))))
        NieuweTransactie(a)
    End Sub

    Private Sub NieuweTransactie(a As TdsAntwoord)
        _tranId += 1
        _tranBytes = BitConverter.GetBytes(_tranId)
        a.EnvBin(8, _tranBytes, {})
    End Sub

    ''' <summary>RESETCONNECTION (pool reuse): roll back, drop temp tables and app locks, back to the login's database, NOCOUNT off.</summary>
    Private Sub Herstel(transactieHouden As Boolean)
        If Not transactieHouden AndAlso _sessie.Transactie IsNot Nothing Then
            _sessie.Transactie.Rollback()
            _sessie.Transactie = Nothing
        End If
        Using c As New Npgsql.NpgsqlCommand("DISCARD TEMP; SELECT pg_advisory_unlock_all()", _sessie.Verbinding)
            c.ExecuteNonQuery()
        End Using
        _sessie.Database = _loginDb
        _uitvoerder.VoerUit(_sessie, "SET NOCOUNT OFF", New List(Of TdsParameter)())
    End Sub
End Class
