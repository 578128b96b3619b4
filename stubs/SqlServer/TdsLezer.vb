' SQL Server stand-in (not SQL Server): reads the payload of a client's TDS request — ALL_HEADERS, strings and the
' typed parameters of an RPC call (TYPE_INFO plus value, PLP included) — into TdsParameter values.

Friend Class TdsLezer

    Private ReadOnly _d As Byte()
    Public Pos As Integer

    ' fixed-length types, read as their nullable counterpart: type -> (nullable type, length)
    Private Shared ReadOnly Vast As New Dictionary(Of Integer, (Integer, Integer)) From {
        {&H30, (&H26, 1)}, {&H34, (&H26, 2)}, {&H38, (&H26, 4)}, {&H7F, (&H26, 8)}, {&H32, (&H68, 1)},
        {&H3B, (&H6D, 4)}, {&H3E, (&H6D, 8)}, {&H7A, (&H6E, 4)}, {&H3C, (&H6E, 8)}, {&H3A, (&H6F, 4)}, {&H3D, (&H6F, 8)}}

    Public Sub New(d As Byte())
        _d = d
    End Sub

    Public ReadOnly Property Klaar As Boolean
        Get
            Return Pos >= _d.Length
        End Get
    End Property

    Public ReadOnly Property Volgende As Byte
        Get
            Return _d(Pos)
        End Get
    End Property

    Public Function U8() As Byte
        Pos += 1
        Return _d(Pos - 1)
    End Function

    Public Function U16() As Integer
        Pos += 2
        Return BitConverter.ToUInt16(_d, Pos - 2)
    End Function

    Public Function I32() As Integer
        Pos += 4
        Return BitConverter.ToInt32(_d, Pos - 4)
    End Function

    Public Function Bytes(n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Array.Copy(_d, Pos, b, 0, n)
        Pos += n
        Return b
    End Function

    ''' <summary>n bytes, little-endian, unsigned.</summary>
    Public Function Getal(n As Integer) As Long
        Dim w As Long = 0
        For i = n - 1 To 0 Step -1
            w = (w << 8) Or _d(Pos + i)
        Next
        Pos += n
        Return w
    End Function

    Public Function Tekst(tekens As Integer) As String
        Pos += tekens * 2
        Return Encoding.Unicode.GetString(_d, Pos - tekens * 2, tekens * 2)
    End Function

    Public Function BVarchar() As String
        Return Tekst(U8())
    End Function

    Public Sub SlaKoppenOver()
        Dim totaal = I32()
        Pos += totaal - 4
    End Sub

    Private Function Plp() As Byte()
        If Getal(8) = -1 Then Return Nothing
        Dim ms As New MemoryStream()
        Do
            Dim n = I32()
            If n = 0 Then Return ms.ToArray()
            ms.Write(_d, Pos, n)
            Pos += n
        Loop
    End Function

    ''' <summary>One RPC parameter: name, status, TYPE_INFO and value (DBNull.Value for NULL).</summary>
    Public Function Parameter() As TdsParameter
        Dim p As New TdsParameter With {.Naam = BVarchar().TrimStart("@"c), .Waarde = DBNull.Value}
        U8()
        Dim t As Integer = U8(), max, n, schaal As Integer, data As Byte() = Nothing
        If Vast.ContainsKey(t) Then
            Dim v = Vast(t)
            t = v.Item1 : max = v.Item2 : n = max
        ElseIf t = &H26 OrElse t = &H68 OrElse t = &H6D OrElse t = &H6E OrElse t = &H6F OrElse t = &H24 Then
            max = U8() : n = U8()
        End If
        Select Case t
            Case &H1F
                p.SqlType = "int"
            Case &H26
                p.SqlType = {"", "tinyint", "smallint", "", "int", "", "", "", "bigint"}(max)
                If n > 0 Then p.Waarde = If(n = 1, CObj(U8()), If(n = 2, CObj(CShort(Getal(2) << 48 >> 48)), If(n = 4, CObj(I32()), Getal(8))))
            Case &H68
                p.SqlType = "bit"
                If n > 0 Then p.Waarde = U8() <> 0
            Case &H6D
                p.SqlType = If(max = 4, "real", "float")
                If n > 0 Then p.Waarde = If(n = 4, CObj(BitConverter.ToSingle(Bytes(4), 0)), BitConverter.ToDouble(Bytes(8), 0))
            Case &H6E
                p.SqlType = If(max = 4, "smallmoney", "money")
                If n > 0 Then p.Waarde = If(n = 4, I32(), (CLng(I32()) << 32) Or Getal(4)) / 10000D
            Case &H6F
                p.SqlType = If(max = 4, "smalldatetime", "datetime")
                If n = 4 Then p.Waarde = New DateTime(1900, 1, 1).AddDays(U16()).AddMinutes(U16())
                If n = 8 Then p.Waarde = New DateTime(1900, 1, 1).AddDays(I32()).AddMilliseconds(Math.Floor(Getal(4) / 0.3 + 0.5))
            Case &H24
                p.SqlType = "uniqueidentifier"
                If n > 0 Then p.Waarde = New Guid(Bytes(16))
            Case &H6A, &H6C, &H37, &H3F
                U8()
                Dim precisie = U8()
                schaal = U8() : n = U8()
                p.SqlType = $"decimal({precisie},{schaal})"
                If n > 0 Then
                    Dim positief = U8() = 1, m = Bytes(n - 1)
                    Array.Resize(m, 16)
                    p.Waarde = New Decimal(BitConverter.ToInt32(m, 0), BitConverter.ToInt32(m, 4), BitConverter.ToInt32(m, 8), Not positief, CByte(schaal))
                End If
            Case &H28
                p.SqlType = "date"
                If U8() > 0 Then p.Waarde = New DateTime(Getal(3) * TimeSpan.TicksPerDay)
            Case &H29, &H2A, &H2B
                schaal = U8() : n = U8()
                p.SqlType = {"time", "datetime2", "datetimeoffset"}(t - &H29) & $"({schaal})"
                If n > 0 Then
                    Dim tijd = Getal(n - {0, 3, 5}(t - &H29)) * CLng(10 ^ (7 - schaal))
                    If t = &H29 Then p.Waarde = TimeSpan.FromTicks(tijd)
                    If t = &H2A Then p.Waarde = New DateTime(Getal(3) * TimeSpan.TicksPerDay + tijd)
                    If t = &H2B Then
                        Dim utc = Getal(3) * TimeSpan.TicksPerDay + tijd, minuten = CShort(Getal(2) << 48 >> 48)
                        p.Waarde = New DateTimeOffset(utc, TimeSpan.Zero).ToOffset(TimeSpan.FromMinutes(minuten))
                    End If
                End If
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD
                max = U16()
                If t <> &HA5 AndAlso t <> &HAD Then Bytes(5)
                If max = &HFFFF Then
                    data = Plp()
                Else
                    n = U16()
                    If n <> &HFFFF Then data = Bytes(n)
                End If
                Dim lengte = If(max = &HFFFF, "max", If(t = &HE7 OrElse t = &HEF, max \ 2, max).ToString())
                p.SqlType = $"{If(t = &HE7, "nvarchar", If(t = &HEF, "nchar", If(t = &HA7, "varchar", If(t = &HAF, "char", If(t = &HA5, "varbinary", "binary")))))}({lengte})"
            Case &H63, &H23, &H22
                I32()
                If t <> &H22 Then Bytes(5)
                n = I32()
                If n <> -1 Then data = Bytes(n)
                p.SqlType = If(t = &H63, "ntext", If(t = &H23, "text", "image"))
            Case &HF1
                If U8() <> 0 Then BVarchar() : BVarchar() : Tekst(U16())
                data = Plp()
                p.SqlType = "xml"
            Case Else
                Throw New TdsFout(8016, $"The incoming RPC parameter ""{p.Naam}"" has data type 0x{t:X2}, which this stand-in does not read.")
        End Select
        If data IsNot Nothing Then
            Select Case t
                Case &HE7, &HEF, &H63, &HF1 : p.Waarde = Encoding.Unicode.GetString(data)
                Case &HA7, &HAF, &H23 : p.Waarde = Encoding.GetEncoding(1252).GetString(data)
                Case Else : p.Waarde = data
            End Select
        End If
        Return p
    End Function

    ''' <summary>The @params declaration of sp_executesql ("@a int,@b nvarchar(10) OUTPUT") as name -> type.</summary>
    Public Shared Function Declaraties(s As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim diepte = 0, begin = 0
        s = If(s, "")
        For i = 0 To s.Length
            If i = s.Length OrElse (s(i) = ","c AndAlso diepte = 0) Then
                Dim deel = s.Substring(begin, i - begin).Trim()
                Dim spatie = deel.IndexOfAny({" "c, ChrW(9), ChrW(13), ChrW(10)})
                If spatie > 0 Then d(deel.Substring(0, spatie).TrimStart("@"c)) =
                    RegularExpressions.Regex.Replace(deel.Substring(spatie).Trim(), "\s+(OUT|OUTPUT|READONLY)$", "", RegularExpressions.RegexOptions.IgnoreCase)
                begin = i + 1
            ElseIf s(i) = "("c Then
                diepte += 1
            ElseIf s(i) = ")"c Then
                diepte -= 1
            End If
        Next
        Return d
    End Function
End Class
