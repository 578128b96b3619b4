' SQL Server stand-in (not SQL Server): runs a T-SQL batch for a TDS session on PostgreSQL. The batch's
' control flow (IF/ELSE, BEGIN..END, DECLARE/SET/SELECT @v, @@ROWCOUNT, RETURN, THROW, EXEC sp_executesql,
' BEGIN TRAN/COMMIT) is interpreted here; every other statement is rewritten by TsqlVertaler and sent to PostgreSQL.
Imports System.Runtime.CompilerServices
Imports Npgsql
Imports NpgsqlTypes

Partial Public Class TsqlUitvoerder
    Implements ITsqlUitvoerder

    Friend Class Staat
        Public NoCount As Boolean
        Public Isolatie As IsolationLevel = IsolationLevel.ReadCommitted
        Public Pad As String
        Public PadTx As NpgsqlTransaction    ' set inside this transaction: a rollback undoes it
        Public EigenTransactie As Boolean
        Public Bulk As String                ' the table of the last INSERT BULK, for the bulk load that follows it
    End Class
    Private Shared ReadOnly Staten As New ConditionalWeakTable(Of TdsSessie, Staat)

    Friend Class Variabele
        Public Waarde As Object = DBNull.Value
        Public Soort As String = ""
    End Class

    Friend Class Knoop
        Public Soort As String          ' SQL IF BLOK DECLARE SET RETURN THROW EXEC BEGINTRAN COMMIT ROLLBACK USE NIETS RAISERROR
        Public A, B As Integer          ' token range (IF: the condition)
        Public Dan, Anders As Knoop
        Public Lijst As List(Of Knoop)
    End Class

    Friend Class Ctx
        Public Sessie As TdsSessie
        Public Staat As Staat
        Public T As List(Of Tok)
        Public M As Integer()
        Public Vars As New Dictionary(Of String, Variabele)(StringComparer.OrdinalIgnoreCase)
        Public Uit As List(Of TdsResultaat)
        Public RowCount As Integer
        Public Terug As Boolean
        Public Ct As Threading.CancellationToken
    End Class

    Private Shared ReadOnly Starters As New HashSet(Of String)(Split("SELECT INSERT UPDATE DELETE MERGE IF ELSE BEGIN END DECLARE SET CREATE ALTER DROP EXEC EXECUTE RETURN THROW TRUNCATE PRINT WHILE COMMIT ROLLBACK WITH USE RAISERROR GO BREAK CONTINUE BACKUP RESTORE DBCC GRANT DENY REVOKE WAITFOR"))

#Region "interface"
    Public Function VoerUit(sessie As TdsSessie, sql As String, parameters As IList(Of TdsParameter), Optional ct As Threading.CancellationToken = Nothing) As List(Of TdsResultaat) Implements ITsqlUitvoerder.VoerUit
        Dim uit As New List(Of TdsResultaat)
        Batch(sessie, sql, parameters, uit, ct)
        Return uit
    End Function

    Public Function VoerProcedureUit(sessie As TdsSessie, naam As String, parameters As IList(Of TdsParameter), Optional ct As Threading.CancellationToken = Nothing) As List(Of TdsResultaat) Implements ITsqlUitvoerder.VoerProcedureUit
        Dim uit As New List(Of TdsResultaat)
        Procedure(sessie, naam, parameters, uit, ct)
        Return uit
    End Function
#End Region

    Private Shared ReadOnly LegeLijst As New Text.RegularExpressions.Regex("\b(NOT\s+)?IN\s*\(\s*SELECT\s+@\w+\s+WHERE\s+1\s*=\s*0\s*\)", Text.RegularExpressions.RegexOptions.IgnoreCase)

    Private Sub Batch(sessie As TdsSessie, sql As String, parameters As IList(Of TdsParameter), uit As List(Of TdsResultaat), ct As Threading.CancellationToken)
        Dim c As New Ctx With {.Sessie = sessie, .Staat = Staten.GetOrCreateValue(sessie), .Uit = uit, .Ct = ct}
        If BulkBatch(c, If(sql, "")) Then Return
        ' Dapper writes an empty list as IN (SELECT @p WHERE 1 = 0); the NULL @p has no type in PostgreSQL, so compare
        ' with an empty array instead (same result: IN an empty set is false, NOT IN is true).
        sql = LegeLijst.Replace(If(sql, ""), Function(m) If(m.Groups(1).Success, "<> ALL ('{}')", "= ANY ('{}')"))
        c.T = TsqlLexer.Lees(sql)
        c.M = TsqlVertaler.Paren(c.T)
        If parameters IsNot Nothing Then
            For Each p In parameters
                c.Vars(p.Naam.TrimStart("@"c)) = New Variabele With {.Waarde = If(p.Waarde, DBNull.Value), .Soort = If(p.SqlType, "").ToLowerInvariant()}
            Next
        End If
        ZetPad(c)
        Dim i = 0
        Dim knopen As New List(Of Knoop)
        While i < c.T.Count
            ' GO is skipped wherever it appears in the text, whereas SQL Server treats GO only as
            ' a client-side separator and reports a syntax error if it reaches the server.
            If c.T(i).IsSym(";") OrElse c.T(i).Iss("GO") Then i += 1 : Continue While
            knopen.Add(Statement(c, i))
        End While
        For Each k In knopen
            Voer(c, k)
            If c.Terug Then Exit For
        Next
    End Sub

#Region "parsing the batch"
    Private Shared Function Na(c As Ctx, i As Integer) As Integer
        Return If(c.T(i).IsSym("("), c.M(i) + 1, i + 1)
    End Function

    Private Shared Function Tk(c As Ctx, i As Integer) As Tok
        Return If(i < c.T.Count, c.T(i), New Tok(TS.Sym, "", ""))
    End Function

    ''' <summary>End of a plain statement that starts at i: a ';' or the next statement's first word.</summary>
    Private Shared Function EindVan(c As Ctx, i As Integer) As Integer
        Dim soort = c.T(i).Waarde
        Dim romp = False, setGezien = False, cteHoofd = False
        Dim kast = 0
        Dim k = Na(c, i)
        While k < c.T.Count
            Dim t = c.T(k)
            If t.IsSym(";") Then Return k
            If t.IsSym("(") Then k = c.M(k) + 1 : Continue While
            If t.Soort = TS.Woord Then
                If t.Waarde = "CASE" Then
                    kast += 1
                ElseIf t.Waarde = "END" AndAlso kast > 0 Then
                    kast -= 1
                ElseIf kast = 0 AndAlso Starters.Contains(t.Waarde) Then
                    Dim vorig = c.T(k - 1)
                    Dim verder = False
                    Select Case t.Waarde
                        Case "SELECT"
                            verder = vorig.Iss("UNION", "ALL", "EXCEPT", "INTERSECT") OrElse (soort = "INSERT" AndAlso Not romp) OrElse (soort = "WITH" AndAlso Not cteHoofd) OrElse
                                     ((soort = "CREATE" OrElse soort = "ALTER") AndAlso vorig.Iss("AS"))
                            If verder AndAlso soort = "INSERT" Then romp = True
                            If verder AndAlso soort = "WITH" Then cteHoofd = True : soort = "SELECT"
                        Case "INSERT", "UPDATE", "DELETE", "MERGE"
                            verder = (soort = "MERGE" AndAlso vorig.Iss("THEN")) OrElse (soort = "WITH" AndAlso Not cteHoofd) OrElse vorig.Iss("ON")
                            If verder AndAlso soort = "WITH" Then cteHoofd = True : soort = t.Waarde
                        Case "SET"
                            verder = (soort = "UPDATE" AndAlso Not setGezien) OrElse (soort = "MERGE" AndAlso vorig.Iss("UPDATE"))
                            If soort = "UPDATE" Then setGezien = True
                        Case "WITH"
                            verder = Tk(c, k + 1).IsSym("(") OrElse Tk(c, k + 1).Iss("TIES", "CHECK")
                        Case "EXEC", "EXECUTE"
                            verder = soort = "INSERT" AndAlso Not romp
                        Case "ALTER", "DROP"
                            verder = soort = "ALTER" AndAlso Tk(c, k + 1).Iss("COLUMN", "CONSTRAINT")
                    End Select
                    If Not verder Then Return k
                End If
            End If
            k += 1
        End While
        Return c.T.Count
    End Function

    ''' <summary>End of an IF condition: the first statement word at depth 0.</summary>
    Private Shared Function CondEinde(c As Ctx, i As Integer) As Integer
        Dim kast = 0
        While i < c.T.Count
            Dim t = c.T(i)
            If t.IsSym("(") Then i = c.M(i) + 1 : Continue While
            If t.Iss("CASE") Then kast += 1
            If t.Iss("END") AndAlso kast > 0 Then kast -= 1 : i += 1 : Continue While
            If kast = 0 AndAlso t.Soort = TS.Woord AndAlso Starters.Contains(t.Waarde) Then Return i
            i += 1
        End While
        Return i
    End Function

    Friend Shared Function Statement(c As Ctx, ByRef i As Integer) As Knoop
        While i < c.T.Count AndAlso c.T(i).IsSym(";") : i += 1 : End While
        If i >= c.T.Count Then Return New Knoop With {.Soort = "NIETS"}
        Dim t = c.T(i)
        Dim w = If(t.Soort = TS.Woord, t.Waarde, "")
        Select Case w
            Case "IF"
                Dim e = CondEinde(c, i + 1)
                Dim k As New Knoop With {.Soort = "IF", .A = i + 1, .B = e}
                i = e
                k.Dan = Statement(c, i)
                Dim j = i
                While j < c.T.Count AndAlso c.T(j).IsSym(";") : j += 1 : End While
                If j < c.T.Count AndAlso c.T(j).Iss("ELSE") Then
                    i = j + 1
                    k.Anders = Statement(c, i)
                End If
                Return k
            Case "BEGIN"
                Dim volgt = Tk(c, i + 1)
                If volgt.Iss("TRAN", "TRANSACTION") Then
                    i += 2
                    If i < c.T.Count AndAlso (c.T(i).Soort = TS.Woord AndAlso Not Starters.Contains(c.T(i).Waarde) OrElse c.T(i).Soort = TS.Var) Then i += 1
                    Return New Knoop With {.Soort = "BEGINTRAN"}
                End If
                ' BEGIN TRY and BEGIN CATCH, which SQL Server supports, fail here with error
                ' 50000, so no batch can catch its own errors.
                If volgt.Iss("TRY", "CATCH", "DISTRIBUTED") Then Throw New TdsFout(50000, "SQL Server stand-in: BEGIN " & volgt.Waarde & " wordt niet ondersteund")
                i += 1
                Dim blok As New Knoop With {.Soort = "BLOK", .Lijst = New List(Of Knoop)}
                Do
                    While i < c.T.Count AndAlso c.T(i).IsSym(";") : i += 1 : End While
                    If i >= c.T.Count Then Throw New TdsFout(102, "Incorrect syntax: BEGIN zonder END.")
                    If c.T(i).Iss("END") Then i += 1 : Exit Do
                    blok.Lijst.Add(Statement(c, i))
                Loop
                Return blok
            Case "COMMIT", "ROLLBACK"
                i += 1
                If i < c.T.Count AndAlso c.T(i).Iss("TRAN", "TRANSACTION", "WORK") Then i += 1
                If i < c.T.Count AndAlso c.T(i).Soort = TS.Woord AndAlso Not Starters.Contains(c.T(i).Waarde) Then i += 1
                Return New Knoop With {.Soort = w}
            Case "GO"
                i += 1 : Return New Knoop With {.Soort = "NIETS"}
            Case "BACKUP", "RESTORE", "ALTER", "CREATE"
                If (w <> "ALTER" AndAlso w <> "CREATE") OrElse Tk(c, i + 1).Iss("DATABASE") Then
                    ' up to the next ';': their WITH and SET options belong to them; ALTER DATABASE's options have no meaning here
                    Dim tot = i
                    While tot < c.T.Count AndAlso Not c.T(tot).IsSym(";") : tot = Na(c, tot) : End While
                    Dim k As New Knoop With {.Soort = If(w = "ALTER", "NIETS", If(w = "CREATE", "CREATEDB", w)), .A = i, .B = tot}
                    i = tot
                    Return k
                End If
            Case "WHILE", "BREAK", "CONTINUE", "WAITFOR", "DBCC", "GRANT", "DENY", "REVOKE"
                Throw New TdsFout(50000, "SQL Server stand-in: " & w & " wordt niet ondersteund.")
            Case "ELSE", "END"
                Throw New TdsFout(156, "Incorrect syntax near the keyword '" & w & "'.")
        End Select
        Dim einde = EindVan(c, i)
        Dim soort = If(w = "DECLARE" OrElse w = "SET" OrElse w = "RETURN" OrElse w = "THROW" OrElse w = "EXEC" OrElse w = "EXECUTE" OrElse w = "USE" OrElse w = "PRINT" OrElse w = "RAISERROR", w, "SQL")
        If soort = "EXECUTE" Then soort = "EXEC"
        Dim r As New Knoop With {.Soort = soort, .A = i, .B = einde}
        i = einde
        Return r
    End Function
#End Region

#Region "running"
    Private Sub Voer(c As Ctx, k As Knoop)
        If c.Terug Then Return
        c.Ct.ThrowIfCancellationRequested()
        Select Case k.Soort
            Case "BLOK"
                For Each x In k.Lijst
                    Voer(c, x)
                    If c.Terug Then Return
                Next
            Case "IF"
                If Waar(c, k.A, k.B) Then
                    Voer(c, k.Dan)
                ElseIf k.Anders IsNot Nothing Then
                    Voer(c, k.Anders)
                End If
            Case "DECLARE" : Declareer(c, k.A + 1, k.B)
            Case "SET" : ZetOpdracht(c, k.A, k.B)
            Case "RETURN" : c.Terug = True
            Case "THROW"
                Dim args = Komma(c, k.A + 1, k.B)
                ' Only the number and the message are evaluated; the state argument that SQL
                ' Server's THROW requires is never read.
                If args.Count < 2 Then Throw New TdsFout(50000, "THROW")
                Dim nr = Evalueer(c, args(0).A, args(0).B)
                Dim tekst = Evalueer(c, args(1).A, args(1).B)
                Throw New TdsFout(CInt(nr), Convert.ToString(tekst))
            Case "RAISERROR"
                Dim a = k.A + 1, b = k.B
                If c.T(a).IsSym("(") Then b = c.M(a) : a += 1
                Dim args = Komma(c, a, b)
                Dim tekst = Convert.ToString(Evalueer(c, args(0).A, args(0).B))
                Dim ernst = If(args.Count > 1, CInt(Evalueer(c, args(1).A, args(1).B)), 16)
                ' Unlike SQL Server, the message is not formatted with its substitution arguments
                ' such as %s or %d, and arguments after the severity are not read. A severity of
                ' 10 or less is dropped rather than sent to the client as an informational
                ' message.
                If ernst > 10 Then Throw New TdsFout(50000, tekst, CByte(Math.Min(ernst, 25)))
            ' PRINT sends nothing to the client in this stub, whereas SQL Server returns its text
            ' as an informational message.
            Case "PRINT", "NIETS"
            Case "USE"
                c.Sessie.Database = c.T(k.A + 1).Waarde
                ZetPad(c)
            Case "BEGINTRAN"
                ' A nested BEGIN TRAN does nothing here, and @@TRANCOUNT is only ever reported as
                ' 0 or 1; in SQL Server each BEGIN TRAN raises @@TRANCOUNT and only the outermost
                ' COMMIT commits.
                If c.Sessie.Transactie Is Nothing Then
                    c.Sessie.Transactie = c.Sessie.Verbinding.BeginTransaction(c.Staat.Isolatie)
                    c.Staat.EigenTransactie = True
                End If
            Case "COMMIT"
                ' COMMIT commits at once whatever the nesting. COMMIT or ROLLBACK with no open
                ' transaction is silently ignored, where SQL Server raises errors 3902 and 3903.
                If c.Sessie.Transactie IsNot Nothing Then c.Sessie.Transactie.Commit() : c.Sessie.Transactie = Nothing
            Case "ROLLBACK"
                If c.Sessie.Transactie IsNot Nothing Then c.Sessie.Transactie.Rollback() : c.Sessie.Transactie = Nothing
            Case "EXEC" : Exec(c, k.A + 1, k.B)
            Case "SQL" : VoerSql(c, k.A, k.B)
            Case "BACKUP" : Backup(c, k.A, k.B)
            Case "RESTORE" : Restore(c, k.A, k.B)
            Case "CREATEDB" : MaakDatabase(c, c.T(k.A + 2).Waarde)
        End Select
    End Sub

    Private Shared Function Komma(c As Ctx, a As Integer, b As Integer) As List(Of (A As Integer, B As Integer))
        Dim r As New List(Of (A As Integer, B As Integer))
        If a >= b Then Return r
        Dim s = a, i = a
        While i < b
            If c.T(i).IsSym(",") Then r.Add((s, i)) : s = i + 1
            i = Na(c, i)
        End While
        r.Add((s, b))
        Return r
    End Function

    Private Function Vertaler(c As Ctx, a As Integer, b As Integer, params As List(Of NpgsqlParameter)) As TsqlVertaler
        Dim gebonden As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim binder = Function(t As Tok) As String
                         If t.Soort = TS.SysVar Then
                             Select Case t.Waarde
                                 Case "rowcount" : Return c.RowCount.ToString()
                                 Case "trancount" : Return If(c.Sessie.Transactie IsNot Nothing, "1", "0")
                                 Case "identity" : Return "scope_identity()"
                                 Case "spid" : Return "pg_backend_pid()"
                                 Case "servername", "servicename" : Return "'PRIVONIX'"
                                 Case "version" : Return "'Microsoft SQL Server 2022 (SQL Server stand-in op PostgreSQL)'"
                                 Case "datefirst" : Return "7"
                                 Case "language" : Return "'us_english'"
                                 ' @@ERROR is always 0 in this stub, where SQL Server gives the
                                 ' error number of the last statement; any system variable not
                                 ' listed becomes NULL.
                                 Case "error", "fetch_status", "nestlevel" : Return "0"
                                 Case Else : Return "NULL"
                             End Select
                         End If
                         Dim plek As String = Nothing
                         If gebonden.TryGetValue(t.Waarde, plek) Then Return plek
                         Dim v As Variabele = Nothing
                         If Not c.Vars.TryGetValue(t.Waarde, v) Then Throw New TdsFout(137, "Must declare the scalar variable """ & t.Tekst & """.")
                         params.Add(MaakParameter(v.Waarde, v.Soort))
                         plek = "$" & params.Count
                         gebonden(t.Waarde) = plek
                         Return plek
                     End Function
        Return New TsqlVertaler(c.T.Skip(a).Take(b - a).ToList(), c.Sessie.Database, c.Sessie.Gebruiker, binder)
    End Function

    Private Function Evalueer(c As Ctx, a As Integer, b As Integer) As Object
        Dim params As New List(Of NpgsqlParameter)
        Dim v = Vertaler(c, a, b, params)
        Dim sql = "SELECT " & If(c.T(a).Iss("SELECT"), "(" & v.Query(0, b - a, False) & ")", v.Expr(0, b - a))
        Dim r = Pg(c, sql, params, True)
        Return If(r.Rijen.Count > 0, r.Rijen(0)(0), DBNull.Value)
    End Function

    Private Function Waar(c As Ctx, a As Integer, b As Integer) As Boolean
        Dim params As New List(Of NpgsqlParameter)
        Dim v = Vertaler(c, a, b, params)
        Dim r = Pg(c, "SELECT CASE WHEN " & v.Expr(0, b - a) & " THEN 1 ELSE 0 END", params, True)
        Return r.Rijen.Count > 0 AndAlso CInt(r.Rijen(0)(0)) = 1
    End Function

    Private Sub Wijs(c As Ctx, naam As String, waarde As Object)
        Dim v As Variabele = Nothing
        If Not c.Vars.TryGetValue(naam, v) Then Throw New TdsFout(137, "Must declare the scalar variable ""@" & naam & """.")
        v.Waarde = Omzetten(waarde, v.Soort)
    End Sub

    Private Sub Declareer(c As Ctx, a As Integer, b As Integer)
        For Each d In Komma(c, a, b)
            If c.T(d.A).Soort <> TS.Var Then Throw New TdsFout(50000, "SQL Server stand-in: DECLARE " & c.T(d.A).Tekst & " wordt niet ondersteund")
            Dim k = d.A + 1
            If c.T(k).Iss("AS") Then k += 1
            If c.T(k).Iss("TABLE", "CURSOR") Then Throw New TdsFout(50000, "SQL Server stand-in: tabelvariabelen en cursors worden niet ondersteund")
            Dim gelijk = k
            While gelijk < d.B AndAlso Not c.T(gelijk).IsSym("=") : gelijk = Na(c, gelijk) : End While
            Dim soort = String.Concat(c.T.Skip(k).Take(gelijk - k).Select(Function(x) x.Tekst)).ToLowerInvariant()
            ' A variable exists only once its DECLARE has run, so one declared in an IF branch
            ' that was not taken is undeclared afterwards. In SQL Server the declaration holds for
            ' the rest of the batch whatever the control flow, with the variable left NULL.
            c.Vars(c.T(d.A).Waarde) = New Variabele With {.Soort = soort}
            If gelijk < d.B Then Wijs(c, c.T(d.A).Waarde, Evalueer(c, gelijk + 1, d.B))
        Next
    End Sub

    Private Sub ZetOpdracht(c As Ctx, a As Integer, b As Integer)
        Dim t = c.T(a + 1)
        If t.Soort = TS.Var Then
            Dim op = c.T(a + 2).Tekst
            Dim waarde = Evalueer(c, a + 3, b)
            If op = "+=" OrElse op = "-=" Then
                Dim oud = c.Vars(t.Waarde).Waarde
                waarde = If(TypeOf oud Is String, CStr(oud) & CStr(waarde), If(op = "+=", CDec(oud) + CDec(waarde), CDec(oud) - CDec(waarde)))
            End If
            Wijs(c, t.Waarde, waarde)
            c.RowCount = 1
            Return
        End If
        Select Case t.Waarde
            Case "NOCOUNT" : c.Staat.NoCount = c.T(a + 2).Iss("ON")
            Case "TRANSACTION"
                Dim niveau = String.Join(" ", c.T.Skip(a + 4).Take(b - a - 4).Select(Function(x) x.Waarde))
                c.Staat.Isolatie = If(niveau.StartsWith("SERIALIZABLE"), IsolationLevel.Serializable, If(niveau.StartsWith("REPEATABLE"), IsolationLevel.RepeatableRead,
                                   If(niveau.StartsWith("SNAPSHOT"), IsolationLevel.Snapshot, If(niveau.StartsWith("READ UNCOMMITTED"), IsolationLevel.ReadUncommitted, IsolationLevel.ReadCommitted))))
            Case "IDENTITY_INSERT"
                ' identity columns are GENERATED BY DEFAULT: explicit values are accepted anyway
        End Select
        ' other SET options (XACT_ABORT, DATEFIRST, LANGUAGE, ANSI_*, LOCK_TIMEOUT ...) have no effect here
    End Sub

    Private Sub VoerSql(c As Ctx, a As Integer, b As Integer)
        Dim params As New List(Of NpgsqlParameter)
        Dim v = Vertaler(c, a, b, params)
        Dim tekst = String.Join(" ", c.T.Skip(a).Take(Math.Min(b - a, 400)).Select(Function(x) x.Waarde))
        If tekst.StartsWith("DROP DATABASE") OrElse tekst.StartsWith("CREATE LOGIN") OrElse tekst.StartsWith("CREATE USER") Then
            Throw New TdsFout(50000, "SQL Server stand-in: dit beheer (" & String.Join(" ", c.T.Skip(a).Take(3).Select(Function(x) x.Tekst)) & " ...) wordt niet ondersteund.")
        End If
        Dim opdrachten = v.Vertaal()
        For Each sql In opdrachten
            Dim r = Pg(c, sql, params, False)
            If v.Soort = "INTO" Then r.Aantal = CInt(Pg(c, "SELECT count(*) FROM " & v.IntoDoel, New List(Of NpgsqlParameter), True).Rijen(0)(0))
            If v.Toewijzingen.Count > 0 Then
                If r.Rijen.Count > 0 Then
                    Dim laatste = r.Rijen(r.Rijen.Count - 1)
                    For n = 0 To v.Toewijzingen.Count - 1
                        Wijs(c, v.Toewijzingen(n), laatste(n))
                    Next
                End If
                c.RowCount = If(v.Soort = "SELECT", r.Rijen.Count, Math.Max(0, r.Aantal.GetValueOrDefault()))
                If v.Soort = "UPDATE" AndAlso Not c.Staat.NoCount Then c.Uit.Add(New TdsResultaat With {.Aantal = c.RowCount})
                Continue For
            End If
            If r.Kolommen IsNot Nothing Then
                c.RowCount = r.Rijen.Count
                r.Aantal = If(c.Staat.NoCount, Nothing, If(v.Soort = "SELECT", CType(r.Rijen.Count, Integer?), r.Aantal))
                c.Uit.Add(r)
            ElseIf v.Soort <> "DDL" Then
                c.RowCount = Math.Max(0, r.Aantal.GetValueOrDefault())
                If Not c.Staat.NoCount Then c.Uit.Add(New TdsResultaat With {.Aantal = c.RowCount})
            Else
                c.RowCount = 0
            End If
        Next
    End Sub

    ''' <summary>EXEC [db].sys.sp_executesql @sql, N'@p int', @p = 1 / EXEC @r = sp_getapplock ... / EXEC proc @a = 1.</summary>
    Private Sub Exec(c As Ctx, a As Integer, b As Integer)
        Dim retour As String = Nothing
        If c.T(a).Soort = TS.Var AndAlso Tk(c, a + 1).IsSym("=") Then retour = c.T(a).Waarde : a += 2
        If c.T(a).IsSym("(") Then
            Batch(c.Sessie, Convert.ToString(Evalueer(c, a + 1, c.M(a))), Nothing, c.Uit, c.Ct)
            Return
        End If
        Dim delen As New List(Of String)
        Dim i = a
        Do
            delen.Add(If(c.T(i).Soort = TS.Tekst, "", c.T(i).Waarde))
            i += 1
            If i < b AndAlso c.T(i).IsSym(".") Then
                i += 1
                If c.T(i).IsSym(".") Then delen.Add("")
                Continue Do
            End If
            Exit Do
        Loop
        Dim naam = delen(delen.Count - 1).ToLowerInvariant()
        Dim args As New List(Of (Naam As String, A As Integer, B As Integer))
        For Each x In Komma(c, i, b)
            If x.A >= x.B Then Continue For
            If c.T(x.A).Soort = TS.Var AndAlso Tk(c, x.A + 1).IsSym("=") Then
                args.Add((c.T(x.A).Waarde, x.A + 2, x.B))
            Else
                args.Add((Nothing, x.A, x.B))
            End If
        Next
        ' OUTPUT and OUT are dropped and only the value is passed, so after EXEC no variable
        ' receives an output value, unlike SQL Server.
        Dim waarde = Function(n As Integer) Evalueer(c, args(n).A, If(args(n).B > args(n).A AndAlso c.T(args(n).B - 1).Iss("OUTPUT", "OUT"), args(n).B - 1, args(n).B))
        Dim arg = Function(sleutel As String, positie As Integer) As Object
                      Dim n = args.FindIndex(Function(x) sleutel.Equals(x.Naam, StringComparison.OrdinalIgnoreCase))
                      If n < 0 AndAlso positie < args.Count AndAlso args(positie).Naam Is Nothing Then n = positie
                      Return If(n < 0, Nothing, waarde(n))
                  End Function
        ' EXEC @r = ... assigns 0 to @r for sp_executesql and for any procedure, whereas SQL
        ' Server assigns the value of the procedure's RETURN.
        Dim uitkomst As Object = 0
        Select Case naam
            Case "sp_executesql"
                Dim sql = Convert.ToString(arg("stmt", 0))
                Dim decl = Convert.ToString(arg("params", 1))
                Dim ps As New List(Of TdsParameter)
                If decl <> "" Then
                    Dim dt = TsqlLexer.Lees(decl)
                    Dim dc As New Ctx With {.T = dt, .M = TsqlVertaler.Paren(dt)}
                    For Each d In Komma(dc, 0, dt.Count)
                        Dim pn = dt(d.A).Waarde
                        Dim soort = String.Concat(dt.Skip(d.A + 1).Take(d.B - d.A - 1).Where(Function(x) Not x.Iss("OUTPUT", "OUT")).Select(Function(x) x.Tekst)).ToLowerInvariant()
                        Dim n = args.FindIndex(Function(x) pn.Equals(x.Naam, StringComparison.OrdinalIgnoreCase))
                        If n < 0 AndAlso ps.Count + 2 < args.Count AndAlso args(ps.Count + 2).Naam Is Nothing Then n = ps.Count + 2
                        ps.Add(New TdsParameter With {.Naam = pn, .SqlType = soort, .Waarde = If(n < 0, DBNull.Value, waarde(n))})
                    Next
                End If
                Dim oud = c.Sessie.Database
                Dim db = If(delen.Count >= 3 AndAlso delen(0) <> "", c.T(a).Waarde, oud)
                c.Sessie.Database = db
                Try
                    Batch(c.Sessie, sql, ps, c.Uit, c.Ct)
                Finally
                    c.Sessie.Database = oud
                    ZetPad(c)
                End Try
            Case "sp_getapplock"
                Dim bron = Convert.ToString(arg("resource", 0))
                Dim eigenaar = Convert.ToString(If(arg("lockowner", 2), "Transaction"))
                Dim wacht = CInt(If(arg("locktimeout", 3), -1))
                ' The lock mode argument is never read, so every lock is exclusive. A lock granted
                ' after waiting still returns 0. A Transaction-owned lock requested outside a
                ' transaction is taken as a session lock. SQL Server honours Shared, Update and
                ' other modes, returns 1 after a wait, and refuses Transaction ownership with no
                ' transaction.
                Dim sessie = eigenaar.Equals("Session", StringComparison.OrdinalIgnoreCase) OrElse c.Sessie.Transactie Is Nothing
                Dim fn = If(sessie, "pg_try_advisory_lock", "pg_try_advisory_xact_lock")
                Dim tot = DateTime.UtcNow.AddMilliseconds(If(wacht < 0, Integer.MaxValue / 2, wacht))
                uitkomst = -1
                Do
                    Dim r = Pg(c, "SELECT " & fn & "(hashtext($1))", New List(Of NpgsqlParameter) From {New NpgsqlParameter With {.Value = bron, .NpgsqlDbType = NpgsqlDbType.Text}}, True)
                    If CBool(r.Rijen(0)(0)) Then uitkomst = 0 : Exit Do
                    If DateTime.UtcNow >= tot Then Exit Do
                    Threading.Thread.Sleep(50)
                    c.Ct.ThrowIfCancellationRequested()
                Loop
            Case "sp_releaseapplock"
                Dim bron = Convert.ToString(arg("resource", 0))
                Pg(c, "SELECT pg_advisory_unlock(hashtext($1))", New List(Of NpgsqlParameter) From {New NpgsqlParameter With {.Value = bron, .NpgsqlDbType = NpgsqlDbType.Text}}, True)
            Case "sp_rename"
                Dim van = Convert.ToString(arg("objname", 0)), naar = Convert.ToString(arg("newname", 1))
                Dim lt = TsqlLexer.Lees(van)
                Dim v As New TsqlVertaler(lt, c.Sessie.Database, c.Sessie.Gebruiker, Function(t) "NULL")
                ' the table's indexes ("tabel$ix", TsqlVertaler.IndexNaam) go along, as their names hold per table in SQL Server
                Pg(c, "SELECT public.tsql_indexen_hernoemen($1::text::regclass, $2)", New List(Of NpgsqlParameter) From {New NpgsqlParameter With {.Value = v.Expr(0, lt.Count), .NpgsqlDbType = NpgsqlDbType.Text},
                   New NpgsqlParameter With {.Value = naar.Trim("["c, "]"c).ToLowerInvariant(), .NpgsqlDbType = NpgsqlDbType.Text}}, False)
                ' Only a table is renamed: the object type argument is never read, so sp_rename
                ' cannot rename a column or index here as it can in SQL Server.
                Pg(c, "ALTER TABLE " & v.Expr(0, lt.Count) & " RENAME TO " & """" & naar.Trim("["c, "]"c).ToLowerInvariant() & """", New List(Of NpgsqlParameter), False)
            Case "sp_updatestats"
                Pg(c, "ANALYZE", New List(Of NpgsqlParameter), True)
            Case "xp_delete_file", "sp_configure", "xp_cmdshell", "sp_addlogin", "sp_adduser"
                Throw New TdsFout(50000, "SQL Server stand-in: " & naam & " wordt niet ondersteund.")
            Case Else
                Dim ps As New List(Of TdsParameter)
                For n = 0 To args.Count - 1
                    ps.Add(New TdsParameter With {.Naam = If(args(n).Naam, "p" & n), .Waarde = waarde(n)})
                Next
                Procedure(c.Sessie, String.Join(".", delen.Where(Function(x) x <> "")), ps, c.Uit, c.Ct)
        End Select
        If retour IsNot Nothing Then Wijs(c, retour, uitkomst)
    End Sub

    ''' <summary>RPC by name: runs the PostgreSQL function of the same schema and name (compat.sql), arguments by name.</summary>
    Private Sub Procedure(sessie As TdsSessie, naam As String, parameters As IList(Of TdsParameter), uit As List(Of TdsResultaat), ct As Threading.CancellationToken)
        Dim c As New Ctx With {.Sessie = sessie, .Staat = Staten.GetOrCreateValue(sessie), .Uit = uit, .Ct = ct}
        Dim lt = TsqlLexer.Lees(naam)
        Dim v As New TsqlVertaler(lt, sessie.Database, sessie.Gebruiker, Function(t) "NULL")
        Dim fn = v.Expr(0, lt.Count).Replace("""", "")
        If lt.Count = 1 AndAlso lt(0).Waarde.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            Dim sql = parameters.FirstOrDefault(Function(p) p.Naam.TrimStart("@"c).Equals("stmt", StringComparison.OrdinalIgnoreCase))
            Batch(sessie, Convert.ToString(If(sql?.Waarde, parameters(0).Waarde)), parameters.Where(Function(p) p IsNot sql AndAlso p IsNot parameters(0)).ToList(), uit, ct)
            Return
        End If
        ZetPad(c)
        Dim params As New List(Of NpgsqlParameter)
        Dim args As New List(Of String)
        For Each p In If(parameters, New List(Of TdsParameter))
            params.Add(MaakParameter(p.Waarde, If(p.SqlType, "")))
            args.Add("""" & p.Naam.TrimStart("@"c).ToLowerInvariant() & """ => $" & params.Count)
        Next
        Dim r = Pg(c, "SELECT * FROM " & fn & "(" & String.Join(", ", args) & ")", params, False)
        If r.Kolommen IsNot Nothing AndAlso Not (r.Kolommen.Count = 1 AndAlso r.Rijen.Count = 1 AndAlso r.Kolommen(0).Naam = fn.Substring(fn.LastIndexOf("."c) + 1) AndAlso r.Rijen(0)(0) Is DBNull.Value) Then
            r.Aantal = r.Rijen.Count
            uit.Add(r)
        End If
    End Sub
#End Region

#Region "PostgreSQL"
    ''' <summary>search_path and tsql.db follow the session's current database.</summary>
    Private Sub ZetPad(c As Ctx)
        Dim db = If(c.Sessie.Database, "")
        If c.Staat.PadTx IsNot Nothing AndAlso c.Staat.PadTx IsNot c.Sessie.Transactie Then c.Staat.Pad = Nothing
        If c.Staat.Pad = db Then Return
        Dim schema = TsqlVertaler.Schema(db)
        Using cmd As New NpgsqlCommand("SELECT set_config('search_path', $1, false), set_config('tsql.db', $2, false)", c.Sessie.Verbinding, c.Sessie.Transactie)
            cmd.Parameters.Add(New NpgsqlParameter With {.Value = schema & ", public", .NpgsqlDbType = NpgsqlDbType.Text})
            cmd.Parameters.Add(New NpgsqlParameter With {.Value = db, .NpgsqlDbType = NpgsqlDbType.Text})
            cmd.ExecuteNonQuery()
        End Using
        c.Staat.Pad = db
        c.Staat.PadTx = c.Sessie.Transactie
    End Sub

    Private Shared Function Basis(soort As String) As String
        Dim s = If(soort, "").Trim().ToLowerInvariant()
        Dim k = s.IndexOf("("c)
        Return If(k >= 0, s.Substring(0, k), s).Trim()
    End Function

    Private Shared Function MaakParameter(waarde As Object, soort As String) As NpgsqlParameter
        Dim p As New NpgsqlParameter
        If waarde Is Nothing Then waarde = DBNull.Value
        Dim b = Basis(soort)
        If b = "" AndAlso waarde IsNot DBNull.Value Then
            Select Case True
                Case TypeOf waarde Is String, TypeOf waarde Is Char : b = "nvarchar"
                Case TypeOf waarde Is Integer : b = "int"
                Case TypeOf waarde Is Long : b = "bigint"
                Case TypeOf waarde Is Short, TypeOf waarde Is Byte : b = "smallint"
                Case TypeOf waarde Is Boolean : b = "bit"
                Case TypeOf waarde Is Double : b = "float"
                Case TypeOf waarde Is Single : b = "real"
                Case TypeOf waarde Is Decimal : b = "decimal"
                Case TypeOf waarde Is DateTime : b = "datetime2"
                Case TypeOf waarde Is DateTimeOffset : b = "datetimeoffset"
                Case TypeOf waarde Is TimeSpan : b = "time"
                Case TypeOf waarde Is Byte() : b = "varbinary"
                Case TypeOf waarde Is Guid : b = "uniqueidentifier"
            End Select
        End If
        p.Value = Omzetten(waarde, b)
        Select Case b
            Case "nvarchar", "varchar", "nchar", "char", "ntext", "text", "sysname", "xml" : p.NpgsqlDbType = NpgsqlDbType.Unknown
            Case "int" : p.NpgsqlDbType = NpgsqlDbType.Integer
            Case "bigint" : p.NpgsqlDbType = NpgsqlDbType.Bigint
            Case "smallint", "tinyint" : p.NpgsqlDbType = NpgsqlDbType.Smallint
            Case "bit" : p.NpgsqlDbType = NpgsqlDbType.Integer
            Case "float" : p.NpgsqlDbType = NpgsqlDbType.Double
            Case "real" : p.NpgsqlDbType = NpgsqlDbType.Real
            Case "decimal", "numeric", "money", "smallmoney" : p.NpgsqlDbType = NpgsqlDbType.Numeric
            Case "datetime", "datetime2", "smalldatetime" : p.NpgsqlDbType = NpgsqlDbType.Timestamp
            Case "date" : p.NpgsqlDbType = NpgsqlDbType.Date
            Case "time" : p.NpgsqlDbType = NpgsqlDbType.Time
            Case "datetimeoffset" : p.NpgsqlDbType = NpgsqlDbType.TimestampTz
            Case "varbinary", "binary", "image" : p.NpgsqlDbType = NpgsqlDbType.Bytea
            Case "uniqueidentifier" : p.NpgsqlDbType = NpgsqlDbType.Uuid
            Case Else : p.NpgsqlDbType = NpgsqlDbType.Unknown
        End Select
        If p.NpgsqlDbType = NpgsqlDbType.Unknown AndAlso p.Value IsNot DBNull.Value Then p.Value = Convert.ToString(p.Value, Globalization.CultureInfo.InvariantCulture)
        Return p
    End Function

    ''' <summary>Converts a value to what a T-SQL type (base name) holds; bit becomes 0/1.</summary>
    Private Shared Function Omzetten(waarde As Object, soort As String) As Object
        If waarde Is Nothing OrElse waarde Is DBNull.Value Then Return DBNull.Value
        Dim inv = Globalization.CultureInfo.InvariantCulture
        Select Case Basis(soort)
            Case "int" : Return Convert.ToInt32(If(TypeOf waarde Is Boolean, If(CBool(waarde), 1, 0), If(TypeOf waarde Is String, NaarGeheel(CStr(waarde), "int"), waarde)), inv)
            Case "bigint" : Return Convert.ToInt64(If(TypeOf waarde Is String, NaarGeheel(CStr(waarde), "bigint"), waarde), inv)
            Case "smallint", "tinyint" : Return Convert.ToInt16(If(TypeOf waarde Is String, NaarGeheel(CStr(waarde), "smallint"), waarde), inv)
            Case "bit"
                ' A string that is neither 'true' nor a nonzero number becomes 0 here, whereas SQL
                ' Server fails to convert a string such as 'abc' to bit.
                If TypeOf waarde Is String Then Return If(CStr(waarde).Equals("true", StringComparison.OrdinalIgnoreCase) OrElse Val(waarde) <> 0, 1, 0)
                Return If(Convert.ToBoolean(waarde, inv), 1, 0)
            Case "float" : Return Convert.ToDouble(waarde, inv)
            Case "real" : Return Convert.ToSingle(waarde, inv)
            Case "decimal", "numeric", "money", "smallmoney" : Return Convert.ToDecimal(waarde, inv)
            Case "datetime", "datetime2", "smalldatetime", "date"
                Dim d = If(TypeOf waarde Is DateTimeOffset, CType(waarde, DateTimeOffset).DateTime, Convert.ToDateTime(waarde, inv))
                Return DateTime.SpecifyKind(If(Basis(soort) = "date", d.Date, d), DateTimeKind.Unspecified)
            Case "datetimeoffset" : Return If(TypeOf waarde Is DateTimeOffset, CType(waarde, DateTimeOffset).ToUniversalTime(), CObj(New DateTimeOffset(DateTime.SpecifyKind(Convert.ToDateTime(waarde, inv), DateTimeKind.Utc))))
            Case "time" : Return If(TypeOf waarde Is TimeSpan, waarde, If(TypeOf waarde Is DateTime, CType(waarde, DateTime).TimeOfDay, TimeSpan.Parse(Convert.ToString(waarde, inv), inv)))
            Case "nvarchar", "varchar", "nchar", "char", "ntext", "text", "sysname", "xml"
                If TypeOf waarde Is Boolean Then Return If(CBool(waarde), "1", "0")
                If TypeOf waarde Is DateTime Then Return CType(waarde, DateTime).ToString("yyyy-MM-dd HH:mm:ss.fff", inv)
                Return Convert.ToString(waarde, inv)
        End Select
        If TypeOf waarde Is Boolean Then Return If(CBool(waarde), 1, 0)
        Return waarde
    End Function

    ''' <summary>Runs one PostgreSQL statement; within a transaction a failure rolls back only this statement.</summary>
    Private Function Pg(c As Ctx, sql As String, params As List(Of NpgsqlParameter), intern As Boolean) As TdsResultaat
        Try
            Return PgEenmaal(c, sql, params, intern)
        Catch ex As TdsFout When ex.Data.Contains("onbepaald") AndAlso params.Any(Function(p) p.NpgsqlDbType = NpgsqlDbType.Unknown)
            ' a string parameter whose type PostgreSQL cannot infer (@p IS NULL, CONCAT(@p)). A NULL one's IS [NOT] NULL
            ' test is known already, so its other uses may give it their type (SET date_x = @p); else send strings as citext
            Dim zonder = sql
            For n = 1 To params.Count
                If params(n - 1).NpgsqlDbType = NpgsqlDbType.Unknown AndAlso params(n - 1).Value Is DBNull.Value Then
                    zonder = Text.RegularExpressions.Regex.Replace(zonder, "\$" & n & "(?!\d)\s+IS\s+(NOT\s+)?NULL\b",
                        Function(m) If(m.Groups(1).Success, "FALSE", "TRUE"), Text.RegularExpressions.RegexOptions.IgnoreCase)
                End If
            Next
            If zonder <> sql Then
                Try
                    Return PgEenmaal(c, zonder, params, intern)
                Catch ex2 As TdsFout When ex2.Data.Contains("onbepaald")
                End Try
            End If
            For Each p In params.Where(Function(x) x.NpgsqlDbType = NpgsqlDbType.Unknown)
                p.DataTypeName = "citext"
            Next
            Return PgEenmaal(c, sql, params, intern)
        Catch ex As TdsFout When ex.Data.Contains("geheel")
            Return Geheel(c, sql, params, intern, ex)
        End Try
    End Function

    ''' <summary>T-SQL converts a string implicitly to the integer type it is assigned to or compared with ('' is 0, ' 12 ' is
    ''' 12, anything else error 245); PostgreSQL refuses ''. The literal the error points at, or the string parameters that
    ''' PostgreSQL takes as integers, are converted so, and the statement runs again.</summary>
    Private Function Geheel(c As Ctx, sql As String, params As List(Of NpgsqlParameter), intern As Boolean, fout As TdsFout) As TdsResultaat
        Dim soort = CStr(fout.Data("geheel")), pos = CInt(fout.Data("positie")) - 1
        If pos >= 0 AndAlso pos < sql.Length AndAlso sql(pos) = "'"c Then
            Dim e = pos + 1
            While e < sql.Length AndAlso (sql(e) <> "'"c OrElse (e + 1 < sql.Length AndAlso sql(e + 1) = "'"c))
                e += If(sql(e) = "'"c, 2, 1)
            End While
            Dim w = NaarGeheel(sql.Substring(pos + 1, e - pos - 1).Replace("''", "'"), soort)
            Return Pg(c, sql.Substring(0, pos) & w.ToString(Globalization.CultureInfo.InvariantCulture) & sql.Substring(e + 1), params, intern)
        End If
        ' a parameter: PostgreSQL's prepared statement tells the type it takes each one as
        Dim typen As String()
        Try
            Using cmd As New NpgsqlCommand("PREPARE tsql_typen AS " & sql, c.Sessie.Verbinding, c.Sessie.Transactie)
                cmd.ExecuteNonQuery()
            End Using
            Using cmd As New NpgsqlCommand("SELECT parameter_types::text[] FROM pg_prepared_statements WHERE name = 'tsql_typen'; DEALLOCATE tsql_typen", c.Sessie.Verbinding, c.Sessie.Transactie)
                typen = CType(cmd.ExecuteScalar(), String())
            End Using
        Catch ex As PostgresException
            Throw fout
        End Try
        Dim omgezet = False
        For n = 0 To Math.Min(params.Count, typen.Length) - 1
            Dim t = If(typen(n) = "integer", "int", typen(n))
            If params(n).NpgsqlDbType = NpgsqlDbType.Unknown AndAlso TypeOf params(n).Value Is String AndAlso {"int", "bigint", "smallint"}.Contains(t) Then
                params(n) = MaakParameter(NaarGeheel(CStr(params(n).Value), t), t) : omgezet = True
            End If
        Next
        If Not omgezet Then Throw fout
        Return Pg(c, sql, params, intern)
    End Function

    ''' <summary>A string as T-SQL converts it to int, bigint or smallint.</summary>
    Friend Shared Function NaarGeheel(w As String, soort As String) As Long
        Dim s = w.Trim(), n As Long
        If s = "" Then Return 0
        If Not Text.RegularExpressions.Regex.IsMatch(s, "^[+-]?[0-9]+$") Then
            Throw New TdsFout(245, "Conversion failed when converting the nvarchar value '" & w & "' to data type " & soort & ".")
        End If
        Dim grens = If(soort = "int", Integer.MaxValue, If(soort = "smallint", CLng(Short.MaxValue), Long.MaxValue))
        If Not Long.TryParse(s, Globalization.NumberStyles.AllowLeadingSign, Globalization.CultureInfo.InvariantCulture, n) OrElse n > grens OrElse n < -grens - 1 Then
            Throw New TdsFout(248, "The conversion of the nvarchar value '" & w & "' overflowed an " & soort & " column.")
        End If
        Return n
    End Function

    Private Function PgEenmaal(c As Ctx, sql As String, params As List(Of NpgsqlParameter), intern As Boolean) As TdsResultaat
        Dim tx = c.Sessie.Transactie
        If tx IsNot Nothing AndAlso Not intern Then tx.Save("tsql_stap")
        Try
            Using cmd As New NpgsqlCommand(sql, c.Sessie.Verbinding, tx)
                For Each p In params
                    cmd.Parameters.Add(p.Clone())
                Next
                Dim r As New TdsResultaat
                Using afbreken = c.Ct.Register(Sub() cmd.Cancel()), rd = cmd.ExecuteReader()
                    If rd.FieldCount > 0 Then
                        r.Kolommen = New List(Of TdsKolom)
                        Dim schema = rd.GetColumnSchema()
                        For k = 0 To rd.FieldCount - 1
                            Dim naam = rd.GetName(k)
                            Dim soort = rd.GetFieldType(k)
                            If soort Is GetType(DateOnly) Then soort = GetType(DateTime)
                            If soort Is GetType(TimeOnly) Then soort = GetType(TimeSpan)
                            If soort Is GetType(Single) Then soort = GetType(Double)
                            If Not {GetType(Boolean), GetType(Short), GetType(Integer), GetType(Long), GetType(Decimal), GetType(Double), GetType(String),
                                    GetType(DateTime), GetType(DateTimeOffset), GetType(TimeSpan), GetType(Byte()), GetType(Guid)}.Contains(soort) Then soort = GetType(String)
                            Dim kol As New TdsKolom With {.Naam = If(naam.StartsWith("__n") OrElse naam = "?column?", "", naam), .ClrType = soort}
                            If soort Is GetType(Decimal) Then
                                kol.Precisie = CByte(Math.Min(38, If(schema(k).NumericPrecision, 38)))
                                kol.Schaal = If(schema(k).NumericScale.HasValue, CByte(Math.Min(CInt(kol.Precisie), schema(k).NumericScale.Value)), CByte(255))
                            End If
                            r.Kolommen.Add(kol)
                        Next
                        While rd.Read()
                            Dim rij(rd.FieldCount - 1) As Object
                            For k = 0 To rd.FieldCount - 1
                                If rd.IsDBNull(k) Then rij(k) = DBNull.Value : Continue For
                                Dim w = rd.GetValue(k)
                                Dim kt = r.Kolommen(k).ClrType
                                If TypeOf w Is DateOnly Then w = CType(w, DateOnly).ToDateTime(TimeOnly.MinValue)
                                If TypeOf w Is TimeOnly Then w = CType(w, TimeOnly).ToTimeSpan()
                                If TypeOf w Is Single Then w = CDbl(CSng(w))
                                If kt Is GetType(String) AndAlso Not TypeOf w Is String Then w = If(TypeOf w Is Array, String.Join(",", CType(w, Array).Cast(Of Object)), Convert.ToString(w, Globalization.CultureInfo.InvariantCulture))
                                rij(k) = w
                            Next
                            r.Rijen.Add(rij)
                        End While
                        ' unconstrained numeric: the scale is the largest one among the values
                        For k = 0 To r.Kolommen.Count - 1
                            If r.Kolommen(k).Schaal = 255 Then
                                Dim s = 0
                                For Each rij In r.Rijen
                                    If TypeOf rij(k) Is Decimal Then s = Math.Max(s, CInt(Decimal.GetBits(CDec(rij(k)))(3) >> 16 And &HFF))
                                Next
                                r.Kolommen(k).Schaal = CByte(Math.Min(s, 20))
                            End If
                        Next
                    End If
                    While rd.NextResult() : End While
                    r.Aantal = rd.RecordsAffected
                End Using
                If tx IsNot Nothing AndAlso Not intern Then tx.Release("tsql_stap")
                Return r
            End Using
        Catch ex As PostgresException
            If tx IsNot Nothing AndAlso Not intern Then
                Try
                    tx.Rollback("tsql_stap")
                Catch
                End Try
            End If
            Dim f = Vertaal(ex, sql)
            If ex.SqlState = "42P18" OrElse ex.SqlState = "42P08" Then f.Data("onbepaald") = True
            Dim tekst = Text.RegularExpressions.Regex.Match(ex.MessageText, "^(?:invalid input syntax for type|value "".*"" is out of range for type) (integer|bigint|smallint)")
            If (ex.SqlState = "22P02" OrElse ex.SqlState = "22003") AndAlso tekst.Success Then f.Data("geheel") = If(tekst.Groups(1).Value = "integer", "int", tekst.Groups(1).Value) : f.Data("positie") = ex.Position
            Throw f
        End Try
    End Function

    Private Shared Function Vertaal(ex As PostgresException, sql As String) As Exception
        Select Case ex.SqlState
            Case "23505"
                Return New TdsFout(2627, "Violation of PRIMARY KEY or UNIQUE KEY constraint '" & ex.ConstraintName & "'. Cannot insert duplicate key in object '" & ex.SchemaName & "." & ex.TableName & "'. " & ex.Detail, 14)
            Case "42P01" : Return New TdsFout(208, "Invalid object name: " & ex.MessageText)
            Case "42703" : Return New TdsFout(207, "Invalid column name: " & ex.MessageText)
            Case "23502" : Return New TdsFout(515, "Cannot insert the value NULL: " & ex.MessageText)
            Case "23503" : Return New TdsFout(547, "The statement conflicted with a constraint: " & ex.MessageText)
            Case "22001" : Return New TdsFout(2628, "String or binary data would be truncated: " & ex.MessageText)
            Case "22012" : Return New TdsFout(8134, "Divide by zero error encountered.")
            Case "40P01" : Return New TdsFout(1205, "Transaction was deadlocked: " & ex.MessageText, 13)
            Case "57014" : Return New OperationCanceledException(ex.MessageText, ex)
            Case "P0001" : Return New TdsFout(50000, ex.MessageText)
        End Select
        Return New TdsFout(50000, ex.MessageText & " [" & ex.SqlState & "] in: " & If(sql.Length > 300, sql.Substring(0, 300) & "...", sql))
    End Function
#End Region

End Class
