' SQL Server stand-in (not SQL Server): reads the payload of a client's TDS request — ALL_HEADERS, strings and the
' typed parameters of an RPC call (TYPE_INFO plus value, PLP included) — into TdsParameter values, and the rows of a
' bulk load (COLMETADATA plus ROW tokens).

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
        ' The whole ALL_HEADERS block is skipped, transaction descriptor included, whereas SQL
        ' Server uses that descriptor to tie the request to the client's open transaction.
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

    ''' <summary>A TYPE_INFO: the (nullable) type, its length, precision and scale, and its T-SQL name.</summary>
    Public Class Soort
        Public T, Max, Precisie, Schaal As Integer
        Public Vast As Boolean
        Public SqlType As String
    End Class

    ''' <summary>One RPC parameter: name, status, TYPE_INFO and value (DBNull.Value for NULL).</summary>
    Public Function Parameter() As TdsParameter
        Dim p As New TdsParameter With {.Naam = BVarchar().TrimStart("@"c)}
        ' The parameter's status byte is read and dropped, although its flag marks an output
        ' parameter.
        U8()
        Dim s = TypeInfo(p.Naam)
        p.SqlType = s.SqlType
        p.Waarde = Waarde(s)
        Return p
    End Function

    ''' <summary>A TYPE_INFO (RPC parameter or COLMETADATA column).</summary>
    Public Function TypeInfo(Optional naam As String = "") As Soort
        Dim s As New Soort With {.T = U8()}
        Dim t = s.T
        If Vast.ContainsKey(t) Then
            Dim v = Vast(t)
            t = v.Item1 : s.T = t : s.Max = v.Item2 : s.Vast = True
        ElseIf t = &H26 OrElse t = &H68 OrElse t = &H6D OrElse t = &H6E OrElse t = &H6F OrElse t = &H24 Then
            s.Max = U8()
        End If
        Select Case t
            Case &H1F : s.SqlType = "int"
            Case &H26 : s.SqlType = {"", "tinyint", "smallint", "", "int", "", "", "", "bigint"}(s.Max)
            Case &H68 : s.SqlType = "bit"
            Case &H6D : s.SqlType = If(s.Max = 4, "real", "float")
            Case &H6E : s.SqlType = If(s.Max = 4, "smallmoney", "money")
            Case &H6F : s.SqlType = If(s.Max = 4, "smalldatetime", "datetime")
            Case &H24 : s.SqlType = "uniqueidentifier"
            Case &H6A, &H6C, &H37, &H3F
                s.Max = U8() : s.Precisie = U8() : s.Schaal = U8()
                s.SqlType = $"decimal({s.Precisie},{s.Schaal})"
            Case &H28 : s.SqlType = "date"
            Case &H29, &H2A, &H2B
                s.Schaal = U8()
                s.SqlType = {"time", "datetime2", "datetimeoffset"}(t - &H29) & $"({s.Schaal})"
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD
                s.Max = U16()
                ' The five collation bytes are skipped, and Waarde then always decodes varchar,
                ' char and text data as code page 1252, whereas SQL Server honours the collation
                ' the client sent.
                If t <> &HA5 AndAlso t <> &HAD Then Bytes(5)
                Dim lengte = If(s.Max = &HFFFF, "max", If(t = &HE7 OrElse t = &HEF, s.Max \ 2, s.Max).ToString())
                s.SqlType = $"{If(t = &HE7, "nvarchar", If(t = &HEF, "nchar", If(t = &HA7, "varchar", If(t = &HAF, "char", If(t = &HA5, "varbinary", "binary")))))}({lengte})"
            Case &H63, &H23, &H22
                I32()
                If t <> &H22 Then Bytes(5)
                s.SqlType = If(t = &H63, "ntext", If(t = &H23, "text", "image"))
            Case &HF1
                If U8() <> 0 Then BVarchar() : BVarchar() : Tekst(U16())
                s.SqlType = "xml"
            Case Else
                ' Types not listed above, such as sql_variant or table-valued parameters, are
                ' refused here, whereas SQL Server accepts them.
                Throw New TdsFout(8016, $"The incoming RPC parameter or column ""{naam}"" has data type 0x{t:X2}, which this stand-in does not read.")
        End Select
        Return s
    End Function

    ''' <summary>One value of that type (RPC parameter or ROW column), DBNull.Value for NULL.</summary>
    Public Function Waarde(s As Soort) As Object
        Dim t = s.T, n As Integer, data As Byte() = Nothing
        Select Case t
            Case &H1F : Return DBNull.Value
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24, &H6A, &H6C, &H37, &H3F, &H28, &H29, &H2A, &H2B
                n = If(s.Vast, s.Max, U8())
                If n = 0 Then Return DBNull.Value
        End Select
        Select Case t
            Case &H26 : Return If(n = 1, CObj(U8()), If(n = 2, CObj(CShort(Getal(2) << 48 >> 48)), If(n = 4, CObj(I32()), Getal(8))))
            Case &H68 : Return U8() <> 0
            Case &H6D : Return If(n = 4, CObj(BitConverter.ToSingle(Bytes(4), 0)), BitConverter.ToDouble(Bytes(8), 0))
            Case &H6E : Return If(n = 4, I32(), (CLng(I32()) << 32) Or Getal(4)) / 10000D
            Case &H6F
                If n = 4 Then Return New DateTime(1900, 1, 1).AddDays(U16()).AddMinutes(U16())
                Return New DateTime(1900, 1, 1).AddDays(I32()).AddMilliseconds(Math.Floor(Getal(4) / 0.3 + 0.5))
            Case &H24 : Return New Guid(Bytes(16))
            Case &H6A, &H6C, &H37, &H3F
                Dim positief = U8() = 1, m = Bytes(n - 1)
                Array.Resize(m, 16)
                Return New Decimal(BitConverter.ToInt32(m, 0), BitConverter.ToInt32(m, 4), BitConverter.ToInt32(m, 8), Not positief, CByte(s.Schaal))
            Case &H28 : Return New DateTime(Getal(3) * TimeSpan.TicksPerDay)
            Case &H29, &H2A, &H2B
                Dim tijd = Getal(n - {0, 3, 5}(t - &H29)) * CLng(10 ^ (7 - s.Schaal))
                If t = &H29 Then Return TimeSpan.FromTicks(tijd)
                If t = &H2A Then Return New DateTime(Getal(3) * TimeSpan.TicksPerDay + tijd)
                Dim utc = Getal(3) * TimeSpan.TicksPerDay + tijd, minuten = CShort(Getal(2) << 48 >> 48)
                Return New DateTimeOffset(utc, TimeSpan.Zero).ToOffset(TimeSpan.FromMinutes(minuten))
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD
                If s.Max = &HFFFF Then
                    data = Plp()
                Else
                    n = U16()
                    If n <> &HFFFF Then data = Bytes(n)
                End If
            Case &H63, &H23, &H22
                n = I32()
                If n <> -1 Then data = Bytes(n)
            Case &HF1 : data = Plp()
        End Select
        If data Is Nothing Then Return DBNull.Value
        Select Case t
            Case &HE7, &HEF, &H63, &HF1 : Return Encoding.Unicode.GetString(data)
            Case &HA7, &HAF, &H23 : Return Encoding.GetEncoding(1252).GetString(data)
            Case Else : Return data
        End Select
    End Function

    ''' <summary>A bulk load (packet type 7): COLMETADATA, then ROW tokens up to DONE. Fills in the columns' names, gives the rows.</summary>
    Public Function BulkRijen(namen As List(Of String)) As List(Of Object())
        Dim rijen As New List(Of Object())
        If U8() <> &H81 Then Throw New TdsFout(4804, "The bulk load data does not start with COLMETADATA.")
        Dim n = U16(), soorten As New List(Of Soort)
        For i = 0 To n - 1
            I32() : U16()                                    ' user type, flags
            Dim s = TypeInfo()
            If s.T = &H63 OrElse s.T = &H23 OrElse s.T = &H22 Then Throw New TdsFout(4816, "Bulk load of text, ntext or image columns is not supported by this stand-in.")
            soorten.Add(s)
            namen.Add(BVarchar())
        Next
        Do While Not Klaar AndAlso U8() = &HD1               ' ROW tokens up to DONE
            Dim rij(n - 1) As Object
            For i = 0 To n - 1
                rij(i) = Waarde(soorten(i))
            Next
            rijen.Add(rij)
        Loop
        Return rijen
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
