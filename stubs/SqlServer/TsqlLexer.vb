' SQL Server stand-in (not SQL Server): splits T-SQL text into tokens for the rewriter (TsqlVertaler)
' and the batch interpreter (TsqlUitvoerder). Comments are dropped; N'..' becomes a plain string.

Friend Enum TS
    Woord       ' bare identifier or keyword, also #temp
    Naam        ' [bracketed] or "quoted" identifier
    Tekst       ' string literal, Waarde = content
    Getal
    Var         ' @name
    SysVar      ' @@name
    Sym         ' operator or punctuation
    Rauw        ' PostgreSQL text made by the rewriter
End Enum

Friend Class Tok
    Public Soort As TS
    Public Tekst As String      ' as written
    Public Waarde As String     ' Woord: upper case; Naam/Tekst: content; Var: name without @ (lower case)

    Public Sub New(soort As TS, tekst As String, waarde As String)
        Me.Soort = soort : Me.Tekst = tekst : Me.Waarde = waarde
    End Sub

    Public Function Iss(ParamArray woorden() As String) As Boolean
        If Soort <> TS.Woord Then Return False
        For Each w In woorden
            If Waarde = w Then Return True
        Next
        Return False
    End Function

    Public Function IsSym(s As String) As Boolean
        Return Soort = TS.Sym AndAlso Tekst = s
    End Function

    Public Overrides Function ToString() As String
        Return Tekst
    End Function
End Class

Friend Module TsqlLexer

    Public Function Lees(sql As String) As List(Of Tok)
        Dim r As New List(Of Tok)
        Dim i = 0, n = sql.Length
        While i < n
            Dim c = sql(i)
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso i + 1 < n AndAlso sql(i + 1) = "-"c Then
                While i < n AndAlso sql(i) <> vbLf : i += 1 : End While
            ElseIf c = "/"c AndAlso i + 1 < n AndAlso sql(i + 1) = "*"c Then
                Dim diepte = 0
                Do
                    If i + 1 < n AndAlso sql(i) = "/"c AndAlso sql(i + 1) = "*"c Then diepte += 1 : i += 2 : Continue Do
                    If i + 1 < n AndAlso sql(i) = "*"c AndAlso sql(i + 1) = "/"c Then diepte -= 1 : i += 2 : If diepte = 0 Then Exit Do Else Continue Do
                    i += 1
                Loop While i < n
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < n AndAlso sql(i + 1) = "'"c) Then
                Dim start = i
                If c <> "'"c Then i += 1
                i += 1
                Dim sb As New StringBuilder
                While i < n
                    If sql(i) = "'"c Then
                        If i + 1 < n AndAlso sql(i + 1) = "'"c Then sb.Append("'"c) : i += 2 : Continue While
                        i += 1 : Exit While
                    End If
                    sb.Append(sql(i)) : i += 1
                End While
                ' A string with no closing quote runs to the end of the text and still becomes a
                ' token here, as an unclosed bracket does below; SQL Server rejects both as
                ' unclosed.
                r.Add(New Tok(TS.Tekst, sql.Substring(start, i - start), sb.ToString()))
            ElseIf c = "["c Then
                Dim start = i
                i += 1
                Dim sb As New StringBuilder
                While i < n
                    If sql(i) = "]"c Then
                        If i + 1 < n AndAlso sql(i + 1) = "]"c Then sb.Append("]"c) : i += 2 : Continue While
                        i += 1 : Exit While
                    End If
                    sb.Append(sql(i)) : i += 1
                End While
                r.Add(New Tok(TS.Naam, sql.Substring(start, i - start), sb.ToString()))
            ElseIf c = """"c Then
                Dim start = i
                i += 1
                Dim sb As New StringBuilder
                While i < n
                    If sql(i) = """"c Then
                        If i + 1 < n AndAlso sql(i + 1) = """"c Then sb.Append(""""c) : i += 2 : Continue While
                        i += 1 : Exit While
                    End If
                    sb.Append(sql(i)) : i += 1
                End While
                r.Add(New Tok(TS.Naam, sql.Substring(start, i - start), sb.ToString()))
            ElseIf c = "@"c Then
                Dim start = i
                Dim sys = i + 1 < n AndAlso sql(i + 1) = "@"c
                i += If(sys, 2, 1)
                While i < n AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "_"c OrElse sql(i) = "@"c OrElse sql(i) = "#"c OrElse sql(i) = "$"c) : i += 1 : End While
                Dim t = sql.Substring(start, i - start)
                r.Add(New Tok(If(sys, TS.SysVar, TS.Var), t, t.TrimStart("@"c).ToLowerInvariant()))
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c Then
                Dim start = i
                i += 1
                While i < n AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "_"c OrElse sql(i) = "#"c OrElse sql(i) = "$"c OrElse sql(i) = "@"c) : i += 1 : End While
                Dim t = sql.Substring(start, i - start)
                r.Add(New Tok(TS.Woord, t, t.ToUpperInvariant()))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < n AndAlso Char.IsDigit(sql(i + 1))) Then
                Dim start = i
                If c = "0"c AndAlso i + 1 < n AndAlso (sql(i + 1) = "x"c OrElse sql(i + 1) = "X"c) Then
                    i += 2
                    While i < n AndAlso Uri.IsHexDigit(sql(i)) : i += 1 : End While
                Else
                    While i < n AndAlso (Char.IsDigit(sql(i)) OrElse sql(i) = "."c) : i += 1 : End While
                    If i < n AndAlso (sql(i) = "e"c OrElse sql(i) = "E"c) AndAlso i + 1 < n AndAlso (Char.IsDigit(sql(i + 1)) OrElse sql(i + 1) = "-"c OrElse sql(i + 1) = "+"c) Then
                        i += 2
                        While i < n AndAlso Char.IsDigit(sql(i)) : i += 1 : End While
                    End If
                End If
                Dim t = sql.Substring(start, i - start)
                r.Add(New Tok(TS.Getal, t, t))
            Else
                Dim twee = If(i + 1 < n, sql.Substring(i, 2), "")
                Dim t As String
                ' Only += and -= are read as compound operators; SQL Server also has *=, /=, %=,
                ' &=, |= and ^=, which here come out as two separate symbols.
                If twee = "<>" OrElse twee = "!=" OrElse twee = ">=" OrElse twee = "<=" OrElse twee = "!<" OrElse twee = "!>" OrElse twee = "+=" OrElse twee = "-=" OrElse twee = "::" Then
                    t = twee
                Else
                    t = c.ToString()
                End If
                i += t.Length
                r.Add(New Tok(TS.Sym, t, t))
            End If
        End While
        Return r
    End Function

End Module
