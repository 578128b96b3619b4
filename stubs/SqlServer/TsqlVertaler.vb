' SQL Server stand-in (not SQL Server): rewrites one T-SQL statement (a token range from TsqlLexer) into
' PostgreSQL 15 text. Names: TALTENIX.x -> taltenix.x, [<db>SYSTEM].TALTENIX.x -> taltenix_sys.x, dbo -> public,
' [x] -> "x" (lower case), #t -> temp table "#t". Variables become $n through the Binder callback.
' Compat functions/operators it emits are in compat.sql.

Friend Class TsqlVertaler
    Private ReadOnly Toks As List(Of Tok)
    Private ReadOnly M As Integer()
    Private ReadOnly Database As String
    Private ReadOnly Gebruiker As String
    Private ReadOnly Binder As Func(Of Tok, String)

    ''' <summary>Variables assigned by SELECT @v = ... / UPDATE SET @v = ..., in column order of the result.</summary>
    Public ReadOnly Toewijzingen As New List(Of String)
    ''' <summary>SELECT, INSERT, UPDATE, DELETE, MERGE or DDL.</summary>
    Public Soort As String = "DDL"

    Private _anoniem As Integer
    Private ReadOnly _weglaten As New HashSet(Of String)

    ' words that may stand before "(" without being a function call
    Private Shared ReadOnly GeenFunctie As New HashSet(Of String)(Split("IN VALUES AS OVER ON AND OR NOT THEN WHEN ELSE EXISTS FROM JOIN KEY WHERE SELECT UNION ALL INTO TABLE BY CASE IS LIKE BETWEEN ANY SOME USING WITH DEFAULT CHECK UNIQUE REFERENCES INCLUDE PARTITION RETURN IF APPLY LATERAL DISTINCT TOP SET OUTPUT MATCHED EXCEPT INTERSECT HAVING GROUP ORDER RETURNING INSERT UPDATE DELETE PRIMARY FOREIGN CONSTRAINT INDEX VIEW EXEC EXECUTE OPTION ROWS NEXT FETCH OFFSET ONLY THROW DECLARE WHILE PRINT RAISERROR"))
    Private Shared ReadOnly Sleutelwoorden As New HashSet(Of String)(Split("END NULL AND OR NOT IS IN LIKE THEN ELSE WHEN CASE FROM WHERE AS ON ASC DESC BY SELECT DISTINCT TOP UNION ALL"))

    Public Sub New(toks As List(Of Tok), database As String, gebruiker As String, binder As Func(Of Tok, String))
        ' a sentinel at the end lets look-ahead past the last token read an empty symbol
        Me.Toks = New List(Of Tok)(toks) From {New Tok(TS.Sym, "", "")}
        M = Paren(Me.Toks)
        Me.Database = If(database, "")
        Me.Gebruiker = If(gebruiker, "")
        Me.Binder = binder
    End Sub

    Public Shared Function Paren(toks As List(Of Tok)) As Integer()
        Dim m(toks.Count - 1) As Integer
        Dim st As New Stack(Of Integer)
        For i = 0 To toks.Count - 1
            m(i) = -1
            If toks(i).IsSym("(") Then
                st.Push(i)
            ElseIf toks(i).IsSym(")") AndAlso st.Count > 0 Then
                Dim o = st.Pop()
                m(o) = i : m(i) = o
            End If
        Next
        While st.Count > 0 : m(st.Pop()) = toks.Count : End While
        Return m
    End Function

#Region "helpers"
    Private Shared Function Fout(bericht As String) As TdsFout
        Return New TdsFout(50000, "SQL Server stand-in: " & bericht)
    End Function

    Private Function Tk(i As Integer) As Tok
        Return If(i >= 0 AndAlso i < Toks.Count, Toks(i), New Tok(TS.Sym, "", ""))
    End Function

    ''' <summary>Next index after token i, skipping a whole (...) group.</summary>
    Private Function Na(i As Integer) As Integer
        Return If(Toks(i).IsSym("("), M(i) + 1, i + 1)
    End Function

    ''' <summary>First index in [a, b) at paren depth 0 holding one of the words, else b.</summary>
    Private Function Zoek(a As Integer, b As Integer, ParamArray woorden() As String) As Integer
        Dim i = a
        While i < b
            If Toks(i).Iss(woorden) Then Return i
            i = Na(i)
        End While
        Return b
    End Function

    Private Function ZoekSym(a As Integer, b As Integer, s As String) As Integer
        Dim i = a
        While i < b
            If Toks(i).IsSym(s) Then Return i
            i = Na(i)
        End While
        Return b
    End Function

    ''' <summary>Splits [a, b) at depth-0 commas.</summary>
    Private Function Komma(a As Integer, b As Integer) As List(Of (A As Integer, B As Integer))
        Dim r As New List(Of (A As Integer, B As Integer))
        If a >= b Then Return r
        Dim s = a, i = a
        While i < b
            If Toks(i).IsSym(",") Then r.Add((s, i)) : s = i + 1
            i = Na(i)
        End While
        r.Add((s, b))
        Return r
    End Function

    Public Shared Function Lit(s As String) As String
        Return "'" & s.Replace("'", "''") & "'"
    End Function

    ''' <summary>The schema of a database's TALTENIX: DEMO -> taltenix, DEMOSYSTEM -> taltenix_sys, any other X -> tx_x and
    ''' XSYSTEM -> tx_x_sys; master, tempdb, model and msdb use DEMO's (as public.tsql_schema in compat.sql).</summary>
    Public Shared Function Schema(db As String) As String
        Dim d = If(db, "").ToLowerInvariant()
        Dim systeem = d.EndsWith("system")
        Dim b = If(systeem, d.Substring(0, d.Length - 6), d)
        Dim s = If({"", "demo", "master", "tempdb", "model", "msdb"}.Contains(b), "taltenix", "tx_" & Text.RegularExpressions.Regex.Replace(b, "[^a-z0-9_]", "_"))
        Return If(systeem, s & "_sys", s)
    End Function

    ''' <summary>The schema of a database's ERP procedures (compat.sql): erp for DEMO, tx_x_erp for a copy X (RESTORE DATABASE).</summary>
    Public Shared Function ErpSchema(db As String) As String
        Dim s = Schema(Text.RegularExpressions.Regex.Replace(If(db, ""), "SYSTEM$", "", Text.RegularExpressions.RegexOptions.IgnoreCase))
        Return If(s = "taltenix", "erp", s & "_erp")
    End Function

    Private Shared Function Q(s As String) As String
        Return """" & s.Replace("""", """""") & """"
    End Function

    Private Shared Function Ident(t As Tok) As String
        If t Is Nothing Then Return ""
        Dim w = t.Waarde.ToLowerInvariant()
        If t.Soort = TS.Naam OrElse w.StartsWith("#") OrElse w.Contains("@"c) OrElse w.Contains("$"c) Then Return Q(w)
        Return w
    End Function

    Private Class Uit
        Public ReadOnly Delen As New List(Of String)
        Public Sub Add(s As String)
            If s <> "" Then Delen.Add(s)
        End Sub
        Public Overrides Function ToString() As String
            Dim sb As New StringBuilder
            For i = 0 To Delen.Count - 1
                Dim d = Delen(i)
                If i > 0 AndAlso Not Delen(i - 1).EndsWith("(") AndAlso Not d.StartsWith(")") AndAlso Not d.StartsWith(",") Then sb.Append(" "c)
                sb.Append(d)
            Next
            Return sb.ToString()
        End Function
    End Class
#End Region

#Region "names"
    ''' <summary>Reads a dotted name at i (parts may be empty for db..t); returns the parts and the index after it.</summary>
    Private Function LeesNaam(i As Integer, ByRef delen As List(Of Tok)) As Integer
        delen = New List(Of Tok) From {Toks(i)}
        i += 1
        While i < Toks.Count AndAlso Toks(i).IsSym(".")
            If i + 1 < Toks.Count AndAlso Toks(i + 1).IsSym(".") Then
                delen.Add(Nothing) : i += 1 : Continue While
            End If
            If i + 1 < Toks.Count AndAlso (Toks(i + 1).Soort = TS.Woord OrElse Toks(i + 1).Soort = TS.Naam OrElse Toks(i + 1).IsSym("*")) Then
                delen.Add(Toks(i + 1)) : i += 2
            Else
                Exit While
            End If
        End While
        Return i
    End Function

    Private Function Deel(t As Tok) As String
        If t Is Nothing Then Return ""
        Return t.Waarde.ToUpperInvariant()
    End Function

    Private Function DeelTekst(t As Tok) As String
        If t Is Nothing Then Return ""
        If t.IsSym("*") Then Return "*"
        Return Ident(t)
    End Function

    Private Function SchemaVan(s As String, db As String) As String
        Select Case s
            Case "TALTENIX" : Return Schema(db)
            Case "ERP" : Return ErpSchema(db)
            Case "DBO", "" : Return "public"
            Case Else : Return s.ToLowerInvariant()
        End Select
    End Function

    Private Function MapNaam(d As List(Of Tok)) As String
        Dim n = d.Count
        If n = 1 Then Return DeelTekst(d(0))
        Dim eerste = Deel(d(0))
        If d(n - 1) IsNot Nothing AndAlso d(n - 1).Waarde.StartsWith("#") Then Return DeelTekst(d(n - 1))
        If eerste = "INSERTED" OrElse eerste = "DELETED" Then Return String.Join(".", d.Skip(1).Select(Function(x) DeelTekst(x)))
        If n = 2 Then
            If eerste = "TALTENIX" OrElse eerste = "DBO" OrElse eerste = "ERP" Then Return SchemaVan(eerste, Database) & "." & DeelTekst(d(1))
            Return DeelTekst(d(0)) & "." & DeelTekst(d(1))
        End If
        If eerste = "TALTENIX" OrElse eerste = "DBO" OrElse eerste = "ERP" OrElse eerste = "SYS" OrElse eerste = "INFORMATION_SCHEMA" Then
            Return SchemaVan(eerste, Database) & "." & String.Join(".", d.Skip(1).Select(Function(x) DeelTekst(x)))
        End If
        ' db.schema.table[.column]
        Dim db = If(d(0) Is Nothing, Database, d(0).Waarde)
        If db.Equals("tempdb", StringComparison.OrdinalIgnoreCase) Then Return DeelTekst(d(n - 1))
        If db.Equals("msdb", StringComparison.OrdinalIgnoreCase) Then Return "msdb." & DeelTekst(d(n - 1))
        If Deel(d(1)) = "SYS" AndAlso Deel(d(n - 1)) = "DATABASE_FILES" Then Return "sys.database_files(" & Lit(db) & ")"
        Return SchemaVan(Deel(d(1)), db) & "." & String.Join(".", d.Skip(2).Select(Function(x) DeelTekst(x)))
    End Function

    Private Function NaamOp(i As Integer, ByRef naam As String) As Integer
        Dim d As List(Of Tok) = Nothing
        Dim j = LeesNaam(i, d)
        naam = MapNaam(d)
        Return j
    End Function
#End Region

#Region "expressions"
    Public Function Expr(a As Integer, b As Integer) As String
        Dim o As New Uit
        Dim i = a
        While i < b
            Dim t = Toks(i)
            Select Case t.Soort
                Case TS.Sym
                    Select Case t.Tekst
                        Case "("
                            Dim j = Math.Min(M(i), b)
                            o.Add("(" & Binnen(i + 1, j) & ")")
                            i = j + 1
                            ' (SELECT ... FOR XML PATH(''), TYPE).value('.', 'nvarchar(max)')
                            If i + 2 < b AndAlso Toks(i).IsSym(".") AndAlso Toks(i + 1).Iss("VALUE") AndAlso Toks(i + 2).IsSym("(") Then i = M(i + 2) + 1
                            Continue While
                        Case "!=" : o.Add("<>")
                        Case "!<" : o.Add(">=")
                        Case "!>" : o.Add("<=")
                        Case "^" : o.Add("#")
                        Case Else : o.Add(t.Tekst)
                    End Select
                Case TS.Tekst : o.Add(Lit(t.Waarde))
                Case TS.Getal
                    o.Add(If(t.Tekst.StartsWith("0x", StringComparison.OrdinalIgnoreCase), "'\x" & t.Tekst.Substring(2) & "'::bytea", t.Tekst))
                Case TS.Var, TS.SysVar : o.Add(Binder(t))
                Case TS.Rauw : o.Add(t.Tekst)
                Case Else
                    i = Woord(o, i, b)
                    Continue While
            End Select
            i += 1
        End While
        Return o.ToString()
    End Function

    ''' <summary>Contents of a (...) group: a query or an expression list.</summary>
    Private Function Binnen(a As Integer, b As Integer) As String
        If a < b AndAlso Toks(a).Iss("SELECT", "WITH") Then Return Query(a, b, False)
        Return Expr(a, b)
    End Function

    Private Function Woord(o As Uit, i As Integer, b As Integer) As Integer
        Dim t = Toks(i)
        Dim w = If(t.Soort = TS.Woord, t.Waarde, "")
        If w <> "" AndAlso _weglaten.Contains(w) Then Return i + 1
        Dim volgt = Tk(i + 1)
        If t.Soort = TS.Woord AndAlso volgt.IsSym("(") AndAlso i + 1 < b AndAlso Not GeenFunctie.Contains(w) Then Return Functie(o, i, b)
        Select Case w
            Case "LIKE"
                Dim escape = Zoek(i + 1, b, "ESCAPE", "AND", "OR", "THEN", "WHEN", "ELSE", "END")
                Dim metEscape = escape < b AndAlso Toks(escape).Iss("ESCAPE")
                Dim niet = o.Delen.Count > 0 AndAlso o.Delen(o.Delen.Count - 1) = "not"
                If niet Then o.Delen.RemoveAt(o.Delen.Count - 1)
                o.Add(If(metEscape, If(niet, "NOT ILIKE", "ILIKE"), If(niet, "!~~~", "~~~")))
                Return i + 1
            Case "OUTER", "CROSS"
                If volgt.Iss("APPLY") Then
                    Dim e = Zoek(i + 2, b, "INNER", "LEFT", "RIGHT", "FULL", "CROSS", "OUTER", "JOIN", "WHERE", "GROUP", "ORDER", "HAVING", "UNION", "OPTION", "EXCEPT", "INTERSECT", "FOR")
                    e = Math.Min(e, ZoekSym(i + 2, b, ","))
                    o.Add(If(w = "OUTER", "LEFT JOIN LATERAL", "CROSS JOIN LATERAL"))
                    o.Add(Expr(i + 2, e))
                    If w = "OUTER" Then o.Add("ON true")
                    Return e
                End If
            Case "WITH"
                If volgt.IsSym("(") Then Return M(i + 1) + 1  ' table hint
            Case "OPTION"
                If volgt.IsSym("(") Then Return M(i + 1) + 1
            Case "COLLATE"
                ' COLLATE and the collation name after it are dropped, so the named collation has
                ' no effect here, unlike SQL Server, where it decides how that expression compares
                ' and sorts.
                Return i + 2
            Case "CURRENT_TIMESTAMP"
                o.Add("getdate()") : Return i + 1
            Case "USER", "CURRENT_USER", "SESSION_USER", "SYSTEM_USER"
                o.Add(Lit(Gebruiker)) : Return i + 1
            Case "NOT", "AND", "OR", "NULL", "IS", "IN", "EXISTS", "BETWEEN", "CASE", "WHEN", "THEN", "ELSE", "END", "AS", "ON", "JOIN", "INNER", "LEFT", "RIGHT", "FULL",
                 "FROM", "WHERE", "GROUP", "BY", "ORDER", "HAVING", "ASC", "DESC", "DISTINCT", "ALL", "UNION", "EXCEPT", "INTERSECT", "VALUES", "SELECT", "SET",
                 "OVER", "PARTITION", "ROWS", "OFFSET", "FETCH", "NEXT", "ONLY", "FIRST", "ANY", "SOME", "DEFAULT", "UPDATE", "DELETE", "INSERT", "INTO", "USING",
                 "MATCHED", "TARGET", "SOURCE", "ESCAPE", "ROW", "PRECEDING", "FOLLOWING", "UNBOUNDED", "CURRENT", "RANGE", "LATERAL", "TRUE", "FALSE"
                o.Add(w.ToLowerInvariant()) : Return i + 1
        End Select
        Dim naam As String = Nothing
        Dim j = NaamOp(i, naam)
        ' schema-qualified function call: dbo.fn(...)
        If j < b AndAlso Toks(j).IsSym("(") AndAlso j > i + 1 Then
            o.Add(naam & "(" & Binnen(j + 1, M(j)) & ")")
            Return M(j) + 1
        End If
        o.Add(naam)
        Return j
    End Function

    Private Function Functie(o As Uit, i As Integer, b As Integer) As Integer
        Dim w = Toks(i).Waarde
        Dim a = i + 2, j = M(i + 1)
        Dim volgende = j + 1
        Dim args = Komma(a, j)
        Dim arg = Function(k As Integer) If(k < args.Count, Expr(args(k).A, args(k).B), "NULL")
        Dim alle = Function() String.Join(", ", args.Select(Function(x) Expr(x.A, x.B)))
        Dim eenheid = Function() If(args.Count > 0, Lit(Toks(args(0).A).Waarde.ToLowerInvariant()), "'day'")
        Dim r As String
        Select Case w
            Case "ISNULL"
                ' ISNULL(CAST(x AS bit), 1): a replacement 0/1 goes as an untyped literal, so it takes the first argument's type (boolean too)
                Dim los = args.Count = 2 AndAlso args(1).B = args(1).A + 1 AndAlso Toks(args(1).A).Soort = TS.Getal AndAlso (Toks(args(1).A).Tekst = "0" OrElse Toks(args(1).A).Tekst = "1") _
                    AndAlso Not (args(0).B = args(0).A + 1 AndAlso Toks(args(0).A).Soort = TS.Var)
                r = "COALESCE(" & If(los, arg(0) & ", '" & Toks(args(1).A).Tekst & "'", alle()) & ")"
            Case "GETDATE" : r = "getdate()"
            Case "SYSDATETIME" : r = "statement_timestamp()::timestamp"
            Case "GETUTCDATE", "SYSUTCDATETIME" : r = "(statement_timestamp() AT TIME ZONE 'UTC')"
            Case "SYSDATETIMEOFFSET" : r = "statement_timestamp()"
            Case "DATEADD" : r = "dateadd(" & eenheid() & ", " & arg(1) & ", " & arg(2) & ")"
            Case "DATEDIFF" : r = "datediff(" & eenheid() & ", " & arg(1) & ", " & arg(2) & ")"
            ' DATENAME is translated to the same datepart call as DATEPART. SQL Server's DATENAME
            ' returns a character string instead, for example the month's name for the month part.
            Case "DATEPART", "DATENAME" : r = "datepart(" & eenheid() & ", " & arg(1) & ")"
            Case "YEAR", "MONTH", "DAY" : r = "public." & w.ToLowerInvariant() & "(" & arg(0) & ")"
            Case "DATEFROMPARTS" : r = "make_date(" & alle() & ")"
            Case "OBJECT_ID" : r = "object_id(" & arg(0) & ", " & arg(1) & ", " & Lit(Database) & ")"
            Case "COL_LENGTH" : r = "col_length(" & arg(0) & ", " & arg(1) & ", " & Lit(Database) & ")"
            Case "DB_NAME" : r = If(args.Count = 0, Lit(Database), "(SELECT name::text FROM sys.databases WHERE database_id = " & arg(0) & ")")
            Case "SUSER_SNAME", "SUSER_NAME", "USER_NAME", "ORIGINAL_LOGIN" : r = Lit(Gebruiker)
            ' HOST_NAME and APP_NAME always give one fixed string here. SQL Server gives the
            ' client's workstation name and the application name that the connection reported.
            Case "HOST_NAME", "APP_NAME" : r = "'PRIVONIX'"
            ' IDENT_CURRENT's table argument is ignored and scope_identity() is used. SQL Server's
            ' IDENT_CURRENT returns the last identity value generated for the named table, in any
            ' session and any scope.
            Case "SCOPE_IDENTITY", "IDENT_CURRENT" : r = "scope_identity()"
            Case "NEWID" : r = "gen_random_uuid()"
            Case "CHAR", "NCHAR" : r = "chr(" & arg(0) & ")"
            Case "COUNT" : r = "CAST(count(" & Binnen(a, j) & ") AS integer)"
            Case "COUNT_BIG" : r = "count(" & Binnen(a, j) & ")"
            Case "LOG" : r = If(args.Count = 1, "ln(" & arg(0) & ")", "log(" & arg(1) & ", " & arg(0) & ")")
            Case "SPACE" : r = "repeat(' ', " & arg(0) & ")"
            Case "REPLICATE" : r = "repeat(" & alle() & ")"
            Case "SQUARE" : r = "power(" & arg(0) & ", 2)"
            Case "IIF" : r = "CASE WHEN " & arg(0) & " THEN " & arg(1) & " ELSE " & arg(2) & " END"
            ' Only an optional sign, digits and at most one decimal point count as numeric here.
            ' SQL Server's ISNUMERIC also returns 1 for some other strings, such as '1e5' or a
            ' lone currency symbol like '$'.
            Case "ISNUMERIC" : r = "CASE WHEN CAST(" & arg(0) & " AS text) ~ '^\s*[-+]?([0-9]+\.?[0-9]*|\.[0-9]+)\s*$' THEN 1 ELSE 0 END"
            Case "CAST", "TRY_CAST"
                Dim k = Zoek(a, j, "AS")
                r = Cast(Expr(a, k), k + 1, j, w = "TRY_CAST", -1, a, k)
            Case "CONVERT", "TRY_CONVERT"
                If args.Count < 2 Then Throw Fout("CONVERT zonder waarde")
                Dim stijl = If(args.Count > 2, CInt(Val(Toks(args(2).A).Tekst)), -1)
                r = Cast(Expr(args(1).A, args(1).B), args(0).A, args(0).B, w = "TRY_CONVERT", stijl, args(1).A, args(1).B)
            Case "STRING_AGG"
                Dim orde = ""
                If Tk(j + 1).Iss("WITHIN") AndAlso Tk(j + 2).Iss("GROUP") AndAlso Tk(j + 3).IsSym("(") Then
                    Dim g = j + 3
                    orde = " ORDER BY " & Expr(Zoek(g + 1, M(g), "BY") + 1, M(g))
                    volgende = M(g) + 1
                End If
                r = "string_agg(CAST(" & arg(0) & " AS text), " & arg(1) & orde & ")"
            Case "FORMAT" : r = "tsql_format(" & alle() & ")"
            Case Else
                r = w.ToLowerInvariant() & "(" & Binnen(a, j) & ")"
        End Select
        o.Add(r)
        Return volgende
    End Function

    ''' <summary>T-SQL type tokens [a, b) to a PostgreSQL type; inDdl maps bit to smallint (flags stay integer).</summary>
    Public Function PgType(a As Integer, b As Integer, inDdl As Boolean) As String
        If a >= b Then Return "citext"
        Dim naam = Toks(a).Waarde.ToUpperInvariant()
        Dim args = ""
        If a + 1 < b AndAlso Toks(a + 1).IsSym("(") Then args = String.Concat(Toks.Skip(a + 2).Take(M(a + 1) - a - 2).Select(Function(x) x.Tekst))
        Dim lengte = If(args = "" OrElse args.Equals("max", StringComparison.OrdinalIgnoreCase), "", args)
        Select Case naam
            Case "NVARCHAR", "VARCHAR", "NCHAR", "CHAR", "NTEXT", "TEXT", "SYSNAME", "XML", "CHARACTER"
                ' In DDL, every string type becomes citext and its declared length is dropped, so
                ' longer values are stored in full. SQL Server enforces the declared length and
                ' raises a truncation error on insert or update.
                If inDdl OrElse lengte = "" Then Return "citext"
                Return "varchar(" & lengte & ")"
            Case "INT", "INTEGER" : Return "integer"
            Case "BIGINT" : Return "bigint"
            Case "SMALLINT", "TINYINT" : Return "smallint"
            ' In DDL, bit becomes smallint, which holds any small integer. A SQL Server bit column
            ' holds only 0, 1 or NULL and turns any nonzero value into 1.
            Case "BIT" : Return If(inDdl, "smallint", "boolean")
            Case "FLOAT" : Return "double precision"
            Case "REAL" : Return "real"
            Case "DECIMAL", "NUMERIC" : Return "numeric" & If(args = "", "(18,0)", "(" & args & ")")
            Case "MONEY", "SMALLMONEY" : Return "numeric(19,4)"
            ' timestamp(3) keeps whole milliseconds. SQL Server's datetime rounds to steps of one
            ' three-hundredth of a second, ending in .000, .003 or .007.
            Case "DATETIME" : Return "timestamp(3)"
            Case "SMALLDATETIME" : Return "timestamp(0)"
            ' The precision of datetime2 is capped at 6 here, while SQL Server allows
            ' fractional-second precision up to 7 for datetime2.
            Case "DATETIME2" : Return "timestamp" & If(args = "", "", "(" & Math.Min(6, CInt(Val(args))) & ")")
            Case "DATETIMEOFFSET" : Return "timestamptz"
            Case "DATE" : Return "date"
            Case "TIME" : Return "time"
            ' rowversion and timestamp become a plain bytea column that nothing fills in. SQL
            ' Server sets a new rowversion value on every insert and update of the row.
            Case "VARBINARY", "BINARY", "IMAGE", "ROWVERSION", "TIMESTAMP" : Return "bytea"
            Case "UNIQUEIDENTIFIER" : Return "uuid"
            Case Else : Return naam.ToLowerInvariant()
        End Select
    End Function

    Private Function Cast(x As String, ta As Integer, tb As Integer, probeer As Boolean, stijl As Integer, xa As Integer, xb As Integer) As String
        Dim naam = Toks(ta).Waarde.ToUpperInvariant()
        Dim pg = PgType(ta, tb, False)
        If probeer Then Return "tsql_try(CAST(" & x & " AS text), NULL::" & pg & ")"
        Select Case naam
            Case "BIT"
                If xb = xa + 1 AndAlso Toks(xa).Soort = TS.Getal Then Return If(Val(Toks(xa).Tekst) <> 0, "true", "false")
                Return "((" & x & ")<>0)"
            Case "INT", "INTEGER" : Return "tsql_int(" & x & ")"
            Case "NVARCHAR", "VARCHAR", "NCHAR", "CHAR"
                ' Any style given with a conversion to a string type is treated as a date style,
                ' because the value is always cast to timestamp first. SQL Server also uses styles
                ' for float, money and other non-date values.
                If stijl >= 0 Then Return "CAST(tsql_datumtekst(CAST(" & x & " AS timestamp), " & stijl & ") AS citext)"
                If pg = "citext" Then Return "CAST(" & x & " AS citext)"
                Return "CAST(CAST(" & x & " AS " & pg & ") AS citext)"
            Case "DATE", "DATETIME", "DATETIME2", "SMALLDATETIME"
                If stijl >= 0 Then
                    ' Only styles 3/103, 4/104, 5/105 and 112 change how a date is parsed. For any
                    ' other style, fmt is empty and a plain CAST is used, while SQL Server parses
                    ' by the style given.
                    Dim fmt = If(stijl = 103 OrElse stijl = 3, "DD/MM/YYYY", If(stijl = 104 OrElse stijl = 4, "DD.MM.YYYY", If(stijl = 105 OrElse stijl = 5, "DD-MM-YYYY", If(stijl = 112, "YYYYMMDD", ""))))
                    If fmt <> "" Then Return "CAST(to_timestamp(CAST(" & x & " AS text), '" & fmt & "') AS " & pg & ")"
                End If
        End Select
        Return "CAST(" & x & " AS " & pg & ")"
    End Function
#End Region

#Region "queries"
    ''' <summary>A query: [WITH ...] SELECT ... [UNION ...]. top: its output aliases keep their case.</summary>
    Public Function Query(a As Integer, b As Integer, top As Boolean) As String
        If Toks(a).Iss("WITH") Then
            Dim rest As Integer
            Dim cte = Ctes(a, b, rest)
            If Toks(rest).Iss("SELECT") OrElse Toks(rest).IsSym("(") Then Return cte & " " & Query(rest, b, top)
            Return cte & " " & Opdracht(rest, b)(0)
        End If
        Dim delen As New List(Of (A As Integer, B As Integer))
        Dim ops As New List(Of String)
        Dim s = a, i = a
        While i < b
            If Toks(i).Iss("UNION", "EXCEPT", "INTERSECT") Then
                delen.Add((s, i))
                Dim op = Toks(i).Waarde
                i += 1
                If i < b AndAlso Toks(i).Iss("ALL") Then op &= " ALL" : i += 1
                ops.Add(op)
                s = i
                Continue While
            End If
            i = Na(i)
        End While
        delen.Add((s, b))
        Dim sb As New StringBuilder
        Dim unie As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)   ' the first part's aliases name the union's columns
        For k = 0 To delen.Count - 1
            If k > 0 Then sb.Append(" " & ops(k - 1) & " ")
            Dim d = delen(k)
            If Toks(d.A).IsSym("(") AndAlso M(d.A) = d.B - 1 Then
                sb.Append("(" & Query(d.A + 1, d.B - 1, False) & ")")
            Else
                Dim sel = SelectDeel(d.A, d.B, top, unie, k = 0)
                If delen.Count > 1 AndAlso sel.Contains(" LIMIT ") Then sel = "(" & sel & ")"
                sb.Append(sel)
            End If
        Next
        Return sb.ToString()
    End Function

    Private Function Ctes(a As Integer, b As Integer, ByRef rest As Integer) As String
        Dim sb As New StringBuilder("WITH ")
        Dim i = a + 1
        Do
            Dim naam = Ident(Toks(i))
            i += 1
            Dim kolommen = ""
            If Toks(i).IsSym("(") Then kolommen = " (" & Expr(i + 1, M(i)) & ")" : i = M(i) + 1
            If Not Toks(i).Iss("AS") OrElse Not Toks(i + 1).IsSym("(") Then Throw Fout("WITH zonder AS (...)")
            sb.Append(naam & kolommen & " AS (" & Query(i + 2, M(i + 1), False) & ")")
            i = M(i + 1) + 1
            If i < b AndAlso Toks(i).IsSym(",") Then sb.Append(", ") : i += 1 Else Exit Do
        Loop
        rest = i
        Return sb.ToString()
    End Function

    Public IntoDoel As String

    Private Function SelectDeel(a As Integer, b As Integer, top As Boolean, unie As Dictionary(Of String, String), eerste As Boolean) As String
        Dim i = a + 1
        Dim kop = "SELECT "
        If i < b AndAlso Toks(i).Iss("DISTINCT", "ALL") Then kop &= Toks(i).Waarde & " " : i += 1
        Dim limiet As String = Nothing
        If i < b AndAlso Toks(i).Iss("TOP") Then
            If Toks(i + 1).IsSym("(") Then
                limiet = Expr(i + 2, M(i + 1)) : i = M(i + 1) + 1
            Else
                limiet = Expr(i + 1, i + 2) : i += 2
            End If
            ' TOP ... PERCENT is refused here, while SQL Server accepts it and returns that share
            ' of the rows.
            If i < b AndAlso Toks(i).Iss("PERCENT") Then Throw Fout("TOP ... PERCENT wordt niet ondersteund")
            ' WITH TIES is skipped, so only the LIMIT count of rows comes back, unlike SQL Server,
            ' which also returns every row that ties with the last one on the ORDER BY values.
            If i + 1 < b AndAlso Toks(i).Iss("WITH") AndAlso Toks(i + 1).Iss("TIES") Then i += 2
        End If
        Dim lijstEind = Zoek(i, b, "INTO", "FROM", "WHERE", "GROUP", "HAVING", "ORDER", "FOR", "OPTION", "OFFSET")
        While lijstEind < b AndAlso Toks(lijstEind).Iss("GROUP") AndAlso Toks(lijstEind - 1).Iss("WITHIN")
            lijstEind = Zoek(lijstEind + 1, b, "INTO", "FROM", "WHERE", "GROUP", "HAVING", "ORDER", "FOR", "OPTION", "OFFSET")
        End While
        Dim staart = lijstEind
        If lijstEind < b AndAlso Toks(lijstEind).Iss("INTO") Then
            Dim naam As String = Nothing
            staart = NaamOp(lijstEind + 1, naam)
            IntoDoel = naam
            top = False
        End If
        Dim einde = Zoek(staart, b, "FOR", "OPTION")
        Dim xml = einde < b AndAlso Toks(einde).Iss("FOR") AndAlso Tk(einde + 1).Iss("XML")
        Dim orde = Zoek(staart, einde, "ORDER")
        Dim offset = Zoek(orde, einde, "OFFSET")
        ' select list
        Dim aliassen = If(eerste, unie, New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase))
        Dim items As New List(Of String)
        For Each it In Komma(i, lijstEind)
            items.Add(SelectItem(it.A, it.B, top, aliassen))
        Next
        Dim sb As New StringBuilder
        If xml Then
            Dim ordeTekst = If(orde < einde, " ORDER BY " & OrderBy(orde + 2, offset, unie), "")
            sb.Append(kop & "string_agg(CAST(" & String.Join(" || ", items) & " AS text), ''" & ordeTekst & ")")
            If staart < orde Then sb.Append(" " & Expr(staart, orde))
            Return sb.ToString()
        End If
        sb.Append(kop & String.Join(", ", items))
        If staart < orde Then sb.Append(" " & Expr(staart, orde))
        If orde < einde Then sb.Append(" ORDER BY " & OrderBy(orde + 2, offset, unie))
        If limiet IsNot Nothing Then sb.Append(" LIMIT (" & limiet & ")")
        If offset < einde Then sb.Append(" " & Expr(offset, einde))
        Return sb.ToString()
    End Function

    Private Function OrderBy(a As Integer, b As Integer, aliassen As Dictionary(Of String, String)) As String
        Dim r As New List(Of String)
        For Each it In Komma(a, b)
            Dim t = Toks(it.A)
            Dim naam As String = Nothing
            If (t.Soort = TS.Woord OrElse t.Soort = TS.Naam) AndAlso aliassen.TryGetValue(t.Waarde, naam) AndAlso (it.B = it.A + 1 OrElse Not Toks(it.A + 1).IsSym(".")) Then
                r.Add(naam & " " & Expr(it.A + 1, it.B))
            Else
                r.Add(Expr(it.A, it.B))
            End If
        Next
        Return String.Join(", ", r)
    End Function

    Private Function SelectItem(a As Integer, b As Integer, top As Boolean, aliassen As Dictionary(Of String, String)) As String
        If Toks(a).Soort = TS.Var AndAlso Tk(a + 1).IsSym("=") Then
            Toewijzingen.Add(Toks(a).Waarde)
            Return Expr(a + 2, b)
        End If
        Dim bijnaam As Tok = Nothing
        Dim e = b
        If b - a >= 3 AndAlso Toks(b - 2).Iss("AS") Then
            bijnaam = Toks(b - 1) : e = b - 2
        ElseIf b - a >= 2 AndAlso (Toks(b - 1).Soort = TS.Naam OrElse (Toks(b - 1).Soort = TS.Woord AndAlso Not Sleutelwoorden.Contains(Toks(b - 1).Waarde))) AndAlso
               Not Toks(b - 2).IsSym(".") AndAlso (Toks(b - 2).IsSym(")") OrElse Toks(b - 2).Soort = TS.Naam OrElse Toks(b - 2).Soort = TS.Tekst OrElse Toks(b - 2).Soort = TS.Getal OrElse
               (Toks(b - 2).Soort = TS.Woord AndAlso (Toks(b - 2).Iss("END", "NULL") OrElse Not Sleutelwoorden.Contains(Toks(b - 2).Waarde)))) Then
            bijnaam = Toks(b - 1) : e = b - 1
        ElseIf b - a >= 3 AndAlso (Toks(a).Soort = TS.Naam OrElse Toks(a).Soort = TS.Tekst) AndAlso Toks(a + 1).IsSym("=") Then
            bijnaam = Toks(a) : a += 2   ' [Bijnaam] = expr
        End If
        Dim x = Expr(a, e)
        If bijnaam IsNot Nothing Then
            Dim naam = If(bijnaam.Soort = TS.Woord, bijnaam.Tekst, bijnaam.Waarde)
            Dim quoted = Q(If(top, naam, naam.ToLowerInvariant()))
            aliassen(naam) = quoted
            Return x & " AS " & quoted
        End If
        If top Then
            Dim d As List(Of Tok) = Nothing
            Dim eenvoudig = Toks(a).IsSym("*") OrElse ((Toks(a).Soort = TS.Woord OrElse Toks(a).Soort = TS.Naam) AndAlso LeesNaam(a, d) = e AndAlso
                            Not (d.Count = 1 AndAlso Toks(a).Soort = TS.Woord AndAlso (Toks(a).Iss("NULL", "CURRENT_TIMESTAMP", "USER", "TRUE", "FALSE"))))
            If Not eenvoudig Then _anoniem += 1 : Return x & " AS ""__n" & _anoniem & """"
            ' a column named in mixed case keeps that case, as SQL Server's result would
            If d Is Nothing Then Return x
            Dim laatste = d(d.Count - 1)
            If laatste IsNot Nothing AndAlso laatste.Soort <> TS.Sym AndAlso laatste.Waarde <> laatste.Waarde.ToLowerInvariant() AndAlso Not laatste.Waarde.StartsWith("#") Then
                Dim naam = If(laatste.Soort = TS.Woord, laatste.Tekst, laatste.Waarde)
                aliassen(naam) = Q(naam)
                Return x & " AS " & Q(naam)
            End If
        End If
        Return x
    End Function
#End Region

#Region "statements"
    ''' <summary>Translates the whole token list as one statement; may give several PostgreSQL statements.</summary>
    Public Function Vertaal() As List(Of String)
        Return Opdracht(0, Toks.Count - 1)
    End Function

    Private Function Opdracht(a As Integer, b As Integer) As List(Of String)
        While b > a AndAlso Toks(b - 1).IsSym(";") : b -= 1 : End While
        Dim w = Toks(a).Waarde
        Select Case If(Toks(a).Soort = TS.Woord, w, "")
            Case "SELECT"
                Soort = "SELECT"
                Dim into = Zoek(a, b, "INTO")
                Dim q = Query(a, b, into = b)
                If IntoDoel IsNot Nothing Then
                    Soort = "INTO"
                    Return New List(Of String) From {"CREATE " & If(IntoDoel.StartsWith(""""c & "#"), "TEMP ", "") & "TABLE " & IntoDoel & " AS " & q}
                End If
                Return New List(Of String) From {q}
            Case "WITH"
                Dim rest As Integer
                Dim cte = Ctes(a, b, rest)
                If Toks(rest).Iss("SELECT") Then Soort = "SELECT" : Return New List(Of String) From {cte & " " & Query(rest, b, True)}
                Dim r = Opdracht(rest, b)
                r(0) = If(r(0).StartsWith("WITH "), cte & ", " & r(0).Substring(5), cte & " " & r(0))
                Return r
            Case "(" : Soort = "SELECT" : Return New List(Of String) From {Query(a, b, True)}
            Case "INSERT" : Soort = "INSERT" : Return New List(Of String) From {Insert(a, b)}
            Case "UPDATE" : Soort = "UPDATE" : Return New List(Of String) From {Update(a, b)}
            Case "DELETE" : Soort = "DELETE" : Return New List(Of String) From {Delete(a, b)}
            Case "MERGE" : Soort = "MERGE" : Return New List(Of String) From {Merge(a, b)}
            Case "CREATE", "ALTER", "DROP", "TRUNCATE" : Return Ddl(a, b)
        End Select
        If Toks(a).IsSym("(") Then Soort = "SELECT" : Return New List(Of String) From {Query(a, b, True)}
        Throw Fout("opdracht wordt niet ondersteund: " & String.Join(" ", Toks.Skip(a).Take(Math.Min(6, b - a))))
    End Function

    Private Function Returning(a As Integer, b As Integer) As String
        Dim aliassen As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Return " RETURNING " & String.Join(", ", Komma(a, b).Select(Function(x) SelectItem(x.A, x.B, True, aliassen)))
    End Function

    Private Function Insert(a As Integer, b As Integer) As String
        Dim i = a + 1
        If Toks(i).Iss("INTO") Then i += 1
        Dim doel As String = Nothing
        i = NaamOp(i, doel)
        If Toks(i).Iss("WITH") AndAlso Tk(i + 1).IsSym("(") Then i = M(i + 1) + 1
        Dim kolommen = ""
        If i < b AndAlso Toks(i).IsSym("(") AndAlso Not Tk(i + 1).Iss("SELECT", "WITH") Then
            kolommen = " (" & String.Join(", ", Komma(i + 1, M(i)).Select(Function(x) Ident(Toks(x.B - 1)))) & ")"
            i = M(i) + 1
        End If
        Dim terug = ""
        If i < b AndAlso Toks(i).Iss("OUTPUT") Then
            Dim e = Zoek(i + 1, b, "VALUES", "SELECT", "WITH", "DEFAULT", "EXEC", "EXECUTE")
            terug = Returning(i + 1, e)
            i = e
        End If
        Dim rest As String
        If Toks(i).Iss("VALUES") Then
            rest = "VALUES " & Expr(i + 1, b)
        ElseIf Toks(i).Iss("DEFAULT") Then
            rest = "DEFAULT VALUES"
        ElseIf Toks(i).Iss("EXEC", "EXECUTE") Then
            ' INSERT ... EXEC is refused here, while SQL Server inserts the result set of the
            ' executed procedure or batch.
            Throw Fout("INSERT ... EXEC wordt niet ondersteund")
        Else
            rest = Query(i, b, False)
        End If
        Return "INSERT INTO " & doel & kolommen & " " & rest & terug
    End Function

    Private Class VanItem
        Public Verbinding As String = ""   ' "", ",", "JOIN", "LEFT JOIN" ...
        Public A, B As Integer              ' table part incl. bijnaam
        Public OnA, OnB As Integer          ' ON condition, OnA = OnB when none
        Public Bijnaam As String = ""
        Public Buiten As Boolean
    End Class

    Private Function VanItems(a As Integer, b As Integer) As List(Of VanItem)
        Dim r As New List(Of VanItem)
        Dim huidig As New VanItem With {.A = a}
        Dim i = a
        Dim sluit = Sub(eind As Integer)
                        Dim onIdx = Zoek(huidig.A, eind, "ON")
                        huidig.B = onIdx
                        huidig.OnA = If(onIdx < eind, onIdx + 1, eind) : huidig.OnB = eind
                        Dim k = huidig.B - 1
                        If k >= huidig.A AndAlso Toks(k).IsSym(")") AndAlso k - 1 > huidig.A AndAlso Toks(M(k) - 1).Iss("WITH") Then k = M(k) - 2
                        If k >= huidig.A AndAlso Toks(k).IsSym(")") AndAlso M(k) = huidig.A Then
                            huidig.Bijnaam = ""
                        ElseIf k >= huidig.A Then
                            huidig.Bijnaam = Toks(k).Waarde.ToLowerInvariant()
                        End If
                        r.Add(huidig)
                    End Sub
        While i < b
            Dim t = Toks(i)
            Dim verb As String = Nothing, stap = 0
            If t.IsSym(",") Then
                verb = "," : stap = 1
            ElseIf t.Iss("JOIN") Then
                verb = "JOIN" : stap = 1
            ElseIf t.Iss("INNER") AndAlso Tk(i + 1).Iss("JOIN") Then
                verb = "JOIN" : stap = 2
            ElseIf t.Iss("LEFT", "RIGHT", "FULL") AndAlso (Tk(i + 1).Iss("JOIN") OrElse Tk(i + 1).Iss("OUTER")) Then
                verb = t.Waarde & " JOIN" : stap = If(Tk(i + 1).Iss("OUTER"), 3, 2)
            ElseIf t.Iss("CROSS") AndAlso Tk(i + 1).Iss("JOIN") Then
                verb = "CROSS JOIN" : stap = 2
            ElseIf t.Iss("CROSS", "OUTER") AndAlso Tk(i + 1).Iss("APPLY") Then
                verb = t.Waarde & " APPLY" : stap = 2
            End If
            If verb IsNot Nothing Then
                sluit(i)
                huidig = New VanItem With {.Verbinding = verb, .A = i + stap, .Buiten = verb <> "," AndAlso verb <> "JOIN" AndAlso verb <> "CROSS JOIN"}
                i += stap
                Continue While
            End If
            i = Na(i)
        End While
        sluit(b)
        Return r
    End Function

    ''' <summary>Table name (mapped) of a FROM item that is a plain table.</summary>
    Private Function TabelVan(it As VanItem) As String
        If Toks(it.A).IsSym("(") Then Return Nothing
        Dim naam As String = Nothing
        NaamOp(it.A, naam)
        Return naam
    End Function

    ''' <summary>UPDATE bijnaam ... FROM / DELETE bijnaam FROM: target table, its bijnaam, the other FROM items and join conditions.</summary>
    Private Function DoelInVan(doelNaam As String, a As Integer, b As Integer, ByRef tabel As String, ByRef bijnaam As String, ByRef overige As String, ByRef voorwaarde As String) As Boolean
        Dim items = VanItems(a, b)
        Dim doel = items.FirstOrDefault(Function(x) x.Bijnaam = doelNaam.Trim(""""c))
        If doel Is Nothing Then Return False
        tabel = TabelVan(doel)
        If tabel Is Nothing Then Throw Fout("doel van UPDATE/DELETE is geen tabel")
        bijnaam = Ident(Toks(doel.B - 1))
        If items.Any(Function(x) x.Buiten) Then
            ' outer joins may refer to the target: join the target to itself by ctid
            overige = Expr(a, b)
            voorwaarde = "_u.ctid = " & bijnaam & ".ctid"
            bijnaam = "_u"
            Return True
        End If
        Dim rest = items.Where(Function(x) x IsNot doel).ToList()
        overige = String.Join(", ", rest.Select(Function(x) Expr(x.A, x.B)))
        voorwaarde = String.Join(" AND ", items.Where(Function(x) x.OnA < x.OnB).Select(Function(x) "(" & Expr(x.OnA, x.OnB) & ")"))
        Return True
    End Function

    Private Function SetLijst(a As Integer, b As Integer, vars As List(Of (Naam As String, Expr As String))) As String
        Dim r As New List(Of String)
        For Each it In Komma(a, b)
            Dim k = it.A
            If Toks(k).Soort = TS.Var AndAlso Tk(k + 1).IsSym("=") Then
                ' @v = expr  or  @v = col = expr
                If k + 3 < it.B AndAlso (Toks(k + 2).Soort = TS.Woord OrElse Toks(k + 2).Soort = TS.Naam) AndAlso Toks(k + 3).IsSym("=") Then
                    vars.Add((Toks(k).Waarde, Expr(k + 4, it.B)))
                    k += 2
                Else
                    vars.Add((Toks(k).Waarde, Expr(k + 2, it.B)))
                    Continue For
                End If
            End If
            Dim d As List(Of Tok) = Nothing
            Dim j = LeesNaam(k, d)
            Dim kolom = DeelTekst(d(d.Count - 1))
            Dim op = Toks(j).Tekst
            If op = "+=" OrElse op = "-=" Then
                r.Add(kolom & " = " & kolom & " " & op.Substring(0, 1) & " (" & Expr(j + 1, it.B) & ")")
            Else
                r.Add(kolom & " = " & Expr(j + 1, it.B))
            End If
        Next
        Return String.Join(", ", r)
    End Function

    Private Function Update(a As Integer, b As Integer) As String
        Dim i = a + 1
        Dim limiet As String = Nothing
        If Toks(i).Iss("TOP") Then limiet = Expr(i + 2, M(i + 1)) : i = M(i + 1) + 1
        Dim d As List(Of Tok) = Nothing
        Dim naamStart = i
        i = LeesNaam(i, d)
        Dim doel = MapNaam(d)
        If Toks(i).Iss("WITH") AndAlso Tk(i + 1).IsSym("(") Then i = M(i + 1) + 1
        Dim doelAlias = ""
        If Toks(i).Iss("AS") Then doelAlias = " AS " & Ident(Toks(i + 1)) : i += 2
        If Not Toks(i).Iss("SET") Then Throw Fout("UPDATE zonder SET")
        Dim setEind = Zoek(i + 1, b, "OUTPUT", "FROM", "WHERE", "OPTION")
        Dim vars As New List(Of (Naam As String, Expr As String))
        Dim sets = SetLijst(i + 1, setEind, vars)
        Dim terug = ""
        Dim k = setEind
        If k < b AndAlso Toks(k).Iss("OUTPUT") Then
            Dim e = Zoek(k + 1, b, "FROM", "WHERE", "OPTION")
            terug = Returning(k + 1, e)
            k = e
        End If
        Dim waarEind = Zoek(k, b, "OPTION")
        Dim vanIdx = If(k < b AndAlso Toks(k).Iss("FROM"), k, waarEind)
        Dim waarIdx = Zoek(k, waarEind, "WHERE")
        Dim waar = If(waarIdx < waarEind, Expr(waarIdx + 1, waarEind), "")
        Dim van = ""
        If vanIdx < waarEind Then
            Dim tabel As String = Nothing, bijnaam As String = Nothing, overige As String = Nothing, voorwaarde As String = Nothing
            If d.Count = 1 AndAlso DoelInVan(DeelTekst(d(0)), vanIdx + 1, waarIdx, tabel, bijnaam, overige, voorwaarde) Then
                doel = tabel : doelAlias = " AS " & bijnaam
                If overige <> "" Then van = " FROM " & overige
                If voorwaarde <> "" Then waar = voorwaarde & If(waar <> "", " AND (" & waar & ")", "")
            Else
                van = " " & Expr(vanIdx, waarIdx)
            End If
        End If
        If limiet IsNot Nothing Then
            waar = "ctid IN (SELECT ctid FROM " & doel & doelAlias & If(waar <> "", " WHERE " & waar, "") & " LIMIT (" & limiet & "))"
        End If
        If vars.Count > 0 Then
            ' UPDATE ... SET @v = col: read the old values in a locking CTE, return them
            If van <> "" Then Throw Fout("UPDATE ... SET @variabele met FROM wordt niet ondersteund")
            Toewijzingen.AddRange(vars.Select(Function(v) v.Naam))
            Dim ref = If(doelAlias <> "", doelAlias.Substring(4), DeelTekst(d(d.Count - 1)))
            Dim kols = String.Join(", ", vars.Select(Function(v, n) "(" & v.Expr & ") AS _v" & n))
            Dim cte = "WITH _o AS (SELECT " & ref & ".ctid AS _c, " & kols & " FROM " & doel & doelAlias & If(waar <> "", " WHERE " & waar, "") & " FOR UPDATE)"
            Dim rets = String.Join(", ", vars.Select(Function(v, n) "_o._v" & n))
            If sets = "" Then Soort = "SELECT" : Return cte & " SELECT " & rets & " FROM _o"
            Return cte & " UPDATE " & doel & doelAlias & " SET " & sets & " FROM _o WHERE " & ref & ".ctid = _o._c RETURNING " & rets
        End If
        Return "UPDATE " & doel & doelAlias & " SET " & sets & van & If(waar <> "", " WHERE " & waar, "") & terug
    End Function

    Private Function Delete(a As Integer, b As Integer) As String
        Dim i = a + 1
        Dim limiet As String = Nothing
        If Toks(i).Iss("TOP") Then limiet = Expr(i + 2, M(i + 1)) : i = M(i + 1) + 1
        If Toks(i).Iss("FROM") Then i += 1
        Dim d As List(Of Tok) = Nothing
        i = LeesNaam(i, d)
        Dim doel = MapNaam(d)
        If Toks(i).Iss("WITH") AndAlso Tk(i + 1).IsSym("(") Then i = M(i + 1) + 1
        Dim doelAlias = ""
        If i < b AndAlso (Toks(i).Iss("AS") OrElse (Toks(i).Soort = TS.Woord AndAlso Not Toks(i).Iss("OUTPUT", "FROM", "WHERE", "OPTION"))) Then
            If Toks(i).Iss("AS") Then i += 1
            doelAlias = " AS " & Ident(Toks(i)) : i += 1
        End If
        Dim terug = ""
        If i < b AndAlso Toks(i).Iss("OUTPUT") Then
            Dim e = Zoek(i + 1, b, "FROM", "WHERE", "OPTION")
            terug = Returning(i + 1, e)
            i = e
        End If
        Dim waarEind = Zoek(i, b, "OPTION")
        Dim waarIdx = Zoek(i, waarEind, "WHERE")
        Dim waar = If(waarIdx < waarEind, Expr(waarIdx + 1, waarEind), "")
        Dim van = ""
        If i < waarEind AndAlso Toks(i).Iss("FROM") Then
            Dim tabel As String = Nothing, bijnaam As String = Nothing, overige As String = Nothing, voorwaarde As String = Nothing
            If d.Count = 1 AndAlso DoelInVan(DeelTekst(d(0)), i + 1, waarIdx, tabel, bijnaam, overige, voorwaarde) Then
                doel = tabel : doelAlias = " AS " & bijnaam
                If overige <> "" Then van = " USING " & overige
                If voorwaarde <> "" Then waar = voorwaarde & If(waar <> "", " AND (" & waar & ")", "")
            Else
                van = " USING " & Expr(i + 1, waarIdx)
            End If
        End If
        If limiet IsNot Nothing Then
            waar = "ctid IN (SELECT ctid FROM " & doel & doelAlias & van.Replace(" USING ", ", ") & If(waar <> "", " WHERE " & waar, "") & " LIMIT (" & limiet & "))"
            van = ""
        End If
        Return "DELETE FROM " & doel & doelAlias & van & If(waar <> "", " WHERE " & waar, "") & terug
    End Function

    Private Function Merge(a As Integer, b As Integer) As String
        Dim i = a + 1
        If Toks(i).Iss("INTO") Then i += 1
        Dim doel As String = Nothing
        i = NaamOp(i, doel)
        If Toks(i).Iss("WITH") AndAlso Tk(i + 1).IsSym("(") Then i = M(i + 1) + 1
        Dim bijnaam = ""
        If Toks(i).Iss("AS") Then i += 1
        If Not Toks(i).Iss("USING") Then bijnaam = " AS " & Ident(Toks(i)) : i += 1
        Dim sb As New StringBuilder("MERGE INTO " & doel & bijnaam)
        Dim whenIdx = Zoek(i, b, "WHEN")
        sb.Append(" " & Expr(i, whenIdx))
        i = whenIdx
        While i < b
            Dim volgende = Zoek(i + 1, b, "WHEN")
            Dim dan = Zoek(i, volgende, "THEN")
            Dim kop = Expr(i, dan)
            ' WHEN NOT MATCHED BY SOURCE is refused here, while SQL Server's MERGE supports it for
            ' deleting or updating target rows that have no source match.
            If kop.Contains("by source") OrElse kop.Contains("BY SOURCE") Then Throw Fout("MERGE ... WHEN NOT MATCHED BY SOURCE wordt niet ondersteund")
            kop = kop.Replace(" by target", "").Replace(" BY TARGET", "").Replace(" target", "")
            sb.Append(" " & kop & " then ")
            Dim k = dan + 1
            If Toks(k).Iss("UPDATE") Then
                sb.Append("UPDATE SET " & SetLijst(k + 2, volgende, New List(Of (Naam As String, Expr As String))))
            ElseIf Toks(k).Iss("INSERT") AndAlso Tk(k + 1).IsSym("(") Then
                sb.Append("INSERT (" & String.Join(", ", Komma(k + 2, M(k + 1)).Select(Function(x) Ident(Toks(x.B - 1)))) & ") " & Expr(M(k + 1) + 1, volgende))
            Else
                sb.Append(Expr(k, volgende))
            End If
            i = volgende
        End While
        Return sb.ToString()
    End Function
#End Region

#Region "DDL"
    Private Function Ddl(a As Integer, b As Integer) As List(Of String)
        Dim r As New List(Of String)
        Dim w = Toks(a).Waarde
        Dim i = a + 1
        Dim wat = Tk(i).Waarde
        If w = "TRUNCATE" Then
            Dim n As String = Nothing
            NaamOp(a + 2, n)
            Soort = "DDL" : r.Add("TRUNCATE TABLE " & n) : Return r
        End If
        If w = "CREATE" AndAlso wat = "OR" AndAlso Tk(i + 1).Iss("ALTER") Then i += 2 : wat = Tk(i).Waarde : w = "ALTER"
        Select Case w & " " & wat
            Case "CREATE TABLE" : Return MaakTabel(i + 1, b)
            Case "CREATE VIEW", "ALTER VIEW"
                Dim n As String = Nothing
                Dim k = NaamOp(i + 1, n)
                Dim kols = ""
                If Toks(k).IsSym("(") Then kols = " (" & Expr(k + 1, M(k)) & ")" : k = M(k) + 1
                If Toks(k).Iss("WITH") Then k += 2
                If Not Toks(k).Iss("AS") Then Throw Fout("CREATE VIEW zonder AS")
                ' ALTER VIEW drops the view and creates it again. SQL Server's ALTER VIEW changes
                ' the view in place and keeps its permissions, while a drop here fails if other
                ' objects depend on the view.
                If w = "ALTER" Then r.Add("DROP VIEW IF EXISTS " & n)
                r.Add("CREATE VIEW " & n & kols & " AS " & Query(k + 1, b, False))
                Return r
            Case "ALTER TABLE" : Return WijzigTabel(i + 1, b)
            Case "DROP TABLE", "DROP VIEW"
                Dim k = i + 1
                Dim als = ""
                If Toks(k).Iss("IF") AndAlso Tk(k + 1).Iss("EXISTS") Then als = "IF EXISTS " : k += 2
                Dim namen = Komma(k, b).Select(Function(x)
                                                    Dim n As String = Nothing
                                                    NaamOp(x.A, n)
                                                    Return n
                                                End Function)
                r.Add("DROP " & wat & " " & als & String.Join(", ", namen))
                Return r
            Case "DROP INDEX"
                Dim k = i + 1
                Dim als = ""
                If Toks(k).Iss("IF") AndAlso Tk(k + 1).Iss("EXISTS") Then als = "IF EXISTS " : k += 2
                Dim d As List(Of Tok) = Nothing
                k = LeesNaam(k, d)
                Dim index = DeelTekst(d(d.Count - 1))
                Dim schemaNaam = "taltenix"
                ' DROP INDEX ix ON tabel, or the older DROP INDEX tabel.ix
                Dim tabel As String = Nothing
                If Toks(k).Iss("ON") Then
                    NaamOp(k + 1, tabel)
                ElseIf d.Count >= 2 Then
                    tabel = MapNaam(d.Take(d.Count - 1).ToList())
                End If
                If tabel IsNot Nothing Then
                    index = IndexNaam(tabel, d(d.Count - 1))
                    schemaNaam = If(tabel.Contains("."c), tabel.Substring(0, tabel.IndexOf("."c)), "public")
                    If tabel.StartsWith("""#") Then schemaNaam = "pg_temp"
                Else
                    schemaNaam = Schema(Database)
                End If
                r.Add("DROP INDEX " & als & schemaNaam & "." & index)
                Return r
        End Select
        ' CREATE [UNIQUE] [CLUSTERED|NONCLUSTERED] INDEX
        If w = "CREATE" Then
            Dim uniek = False
            While Toks(i).Iss("UNIQUE", "CLUSTERED", "NONCLUSTERED")
                If Toks(i).Iss("UNIQUE") Then uniek = True
                i += 1
            End While
            If Toks(i).Iss("INDEX") Then
                Dim tabel As String = Nothing
                Dim k = NaamOp(i + 3, tabel)
                Dim naam = IndexNaam(tabel, Toks(i + 1))
                Dim kols = Expr(k + 1, M(k))
                k = M(k) + 1
                Dim rest = ""
                If k < b AndAlso Toks(k).Iss("INCLUDE") Then rest &= " INCLUDE (" & Expr(k + 2, M(k + 1)) & ")" : k = M(k + 1) + 1
                If k < b AndAlso Toks(k).Iss("WHERE") Then
                    Dim e = Zoek(k + 1, b, "WITH", "ON")
                    rest &= " WHERE " & Expr(k + 1, e)
                End If
                r.Add("CREATE " & If(uniek, "UNIQUE ", "") & "INDEX " & naam & " ON " & tabel & " (" & kols & ")" & rest)
                Return r
            End If
        End If
        Throw Fout("DDL wordt niet ondersteund: " & String.Join(" ", Toks.Skip(a).Take(Math.Min(5, b - a))))
    End Function

    ''' <summary>SQL Server's index names hold per table, PostgreSQL's per schema: index ix of table t is "t$ix" here (sys.indexes shows ix; sp_rename takes it along).</summary>
    Private Shared Function IndexNaam(tabel As String, index As Tok) As String
        Return Q(tabel.Substring(tabel.LastIndexOf("."c) + 1).Trim(""""c) & "$" & index.Waarde.ToLowerInvariant())
    End Function

    Private Function MaakTabel(i As Integer, b As Integer) As List(Of String)
        Dim naam As String = Nothing
        i = NaamOp(i, naam)
        Dim temp = naam.StartsWith("""#")
        If Not Toks(i).IsSym("(") Then Throw Fout("CREATE TABLE zonder kolommen")
        Dim delen As New List(Of String), extra As New List(Of String)
        For Each el In Komma(i + 1, M(i))
            If Toks(el.A).Iss("INDEX") Then
                Dim k = el.A + 2
                Dim uniek = False
                While Toks(k).Iss("UNIQUE", "CLUSTERED", "NONCLUSTERED")
                    If Toks(k).Iss("UNIQUE") Then uniek = True
                    k += 1
                End While
                extra.Add("CREATE " & If(uniek, "UNIQUE ", "") & "INDEX " & IndexNaam(naam, Toks(el.A + 1)) & " ON " & naam & " (" & Expr(k + 1, M(k)) & ")")
            ElseIf Toks(el.A).Iss("CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK") Then
                delen.Add(Beperking(el.A, el.B))
            Else
                delen.Add(Kolom(el.A, el.B))
            End If
        Next
        Dim r As New List(Of String) From {"CREATE " & If(temp, "TEMP ", "") & "TABLE " & naam & " (" & String.Join(", ", delen) & ")"}
        r.AddRange(extra)
        Return r
    End Function

    Private Function Beperking(a As Integer, b As Integer) As String
        For Each s In {"CLUSTERED", "NONCLUSTERED", "ASC", "DESC"}
            _weglaten.Add(s)
        Next
        Try
            Dim e = Zoek(a, b, "WITH", "ON")
            ' ON DELETE / ON UPDATE belong to REFERENCES
            While e < b AndAlso Toks(e).Iss("ON") AndAlso Tk(e + 1).Iss("DELETE", "UPDATE")
                e = Zoek(e + 2, b, "WITH", "ON")
            End While
            Return Expr(a, e)
        Finally
            _weglaten.Clear()
        End Try
    End Function

    Private Shared ReadOnly KolomWoorden As String() = {"IDENTITY", "NULL", "NOT", "CONSTRAINT", "DEFAULT", "PRIMARY", "UNIQUE", "REFERENCES", "CHECK", "COLLATE", "ROWGUIDCOL", "SPARSE", "FOREIGN"}

    Private Function Kolom(a As Integer, b As Integer) As String
        Dim naam = Ident(Toks(a))
        Dim typeEind = Zoek(a + 1, b, KolomWoorden)
        Dim sb As New StringBuilder(naam & " " & PgType(a + 1, typeEind, True))
        Dim i = typeEind
        While i < b
            Dim t = Toks(i)
            If t.Iss("IDENTITY") Then
                ' A GENERATED BY DEFAULT identity accepts explicit values in INSERT. SQL Server
                ' rejects an explicit value for an identity column unless IDENTITY_INSERT is ON
                ' for the table.
                sb.Append(" GENERATED BY DEFAULT AS IDENTITY")
                If Tk(i + 1).IsSym("(") Then
                    Dim args = Komma(i + 2, M(i + 1))
                    If args.Count = 2 Then sb.Append(" (START WITH " & Expr(args(0).A, args(0).B) & " INCREMENT BY " & Expr(args(1).A, args(1).B) & ")")
                    i = M(i + 1) + 1
                Else
                    i += 1
                End If
            ElseIf t.Iss("NOT") AndAlso Tk(i + 1).Iss("NULL") Then
                sb.Append(" NOT NULL") : i += 2
            ElseIf t.Iss("NULL") Then
                sb.Append(" NULL") : i += 1
            ElseIf t.Iss("CONSTRAINT") Then
                If Not Tk(i + 2).Iss("DEFAULT") Then sb.Append(" CONSTRAINT " & Ident(Toks(i + 1)))
                i += 2
            ElseIf t.Iss("DEFAULT") Then
                Dim e = Zoek(i + 1, b, KolomWoorden)
                sb.Append(" DEFAULT " & Expr(i + 1, e)) : i = e
            ElseIf t.Iss("PRIMARY") Then
                sb.Append(" PRIMARY KEY") : i += 2
                ' CLUSTERED and NONCLUSTERED are skipped, so no clustered ordering is kept. In SQL
                ' Server, a primary key is clustered by default and decides the physical order of
                ' the rows.
                While i < b AndAlso Toks(i).Iss("CLUSTERED", "NONCLUSTERED") : i += 1 : End While
            ElseIf t.Iss("UNIQUE") Then
                sb.Append(" UNIQUE") : i += 1
                While i < b AndAlso Toks(i).Iss("CLUSTERED", "NONCLUSTERED") : i += 1 : End While
            ElseIf t.Iss("REFERENCES", "CHECK", "FOREIGN") Then
                sb.Append(" " & Beperking(i, b)) : i = b
            ElseIf t.Iss("COLLATE") Then
                i += 2
            Else
                i += 1
            End If
        End While
        Return sb.ToString()
    End Function

    Private Function WijzigTabel(i As Integer, b As Integer) As List(Of String)
        Dim naam As String = Nothing
        i = NaamOp(i, naam)
        Dim acties As New List(Of String)
        If Toks(i).Iss("ADD") Then
            For Each el In Komma(i + 1, b)
                If Toks(el.A).Iss("CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK") Then
                    acties.Add("ADD " & Beperking(el.A, el.B))
                Else
                    Dim k = If(Toks(el.A).Iss("COLUMN"), el.A + 1, el.A)
                    acties.Add("ADD COLUMN " & Kolom(k, el.B))
                End If
            Next
        ElseIf Toks(i).Iss("ALTER") AndAlso Tk(i + 1).Iss("COLUMN") Then
            Dim kol = Ident(Toks(i + 2))
            Dim typeEind = Zoek(i + 3, b, "NULL", "NOT", "COLLATE")
            Dim pg = PgType(i + 3, typeEind, True)
            acties.Add("ALTER COLUMN " & kol & " TYPE " & pg & " USING " & kol & "::" & pg)
            If typeEind < b AndAlso Toks(typeEind).Iss("NOT") Then acties.Add("ALTER COLUMN " & kol & " SET NOT NULL")
            If typeEind < b AndAlso Toks(typeEind).Iss("NULL") Then acties.Add("ALTER COLUMN " & kol & " DROP NOT NULL")
        ElseIf Toks(i).Iss("DROP") Then
            Dim k = i + 1
            Dim wat = "COLUMN"
            If Toks(k).Iss("COLUMN", "CONSTRAINT") Then wat = Toks(k).Waarde : k += 1
            For Each el In Komma(k, b)
                Dim e = el.A
                If Toks(e).Iss("IF") Then e += 2
                acties.Add("DROP " & wat & " " & If(e > el.A, "IF EXISTS ", "") & Ident(Toks(e)))
            Next
        Else
            Throw Fout("ALTER TABLE wordt niet ondersteund")
        End If
        Return New List(Of String) From {"ALTER TABLE " & naam & " " & String.Join(", ", acties)}
    End Function
#End Region

End Class
