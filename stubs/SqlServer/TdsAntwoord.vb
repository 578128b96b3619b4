' SQL Server stand-in (not SQL Server): builds the TDS tokens of a server reply — ENVCHANGE, LOGINACK, ERROR,
' COLMETADATA/ROW for a result set (column types chosen from the .NET types the executor reports), DONE and RETURNSTATUS.

Friend Class TdsAntwoord

    ''' <summary>
    ''' One fixed collation is sent with every text column, whatever the data's own collation is,
    ''' whereas SQL Server reports the collation each column really has.
    ''' </summary>
    Public Shared ReadOnly Collatie As Byte() = {&H9, &H4, &HD0, &H0, &H0}   ' Latin1_General_CI_AS
    Public Shared ReadOnly Server As String = Environment.MachineName
    Public ReadOnly M As New MemoryStream()
    Public ReadOnly W As BinaryWriter

    Private Enum Soort
        Bit
        Int1
        Int2
        Int4
        Int8
        Flt4
        Flt8
        Dec
        Tekst
        TekstMax
        Datum
        DatumTijd
        DatumTijd2
        Tijd
        Dto
        Bin
        Guid
    End Enum

    Public Sub New()
        W = New BinaryWriter(M)
    End Sub

    Public Sub B(ParamArray b As Byte())
        W.Write(b)
    End Sub

    Public Sub BVarchar(s As String)
        s = If(s, "")
        If s.Length > 255 Then s = s.Substring(0, 255)
        W.Write(CByte(s.Length))
        W.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Private Sub Token(tok As Byte, inhoud As TdsAntwoord)
        W.Write(tok)
        W.Write(CUShort(inhoud.M.Length))
        inhoud.M.WriteTo(M)
    End Sub

    Public Sub Env(type As Byte, nieuw As String, oud As String)
        Dim t As New TdsAntwoord()
        t.B(type) : t.BVarchar(nieuw) : t.BVarchar(oud)
        Token(&HE3, t)
    End Sub

    Public Sub EnvBin(type As Byte, nieuw As Byte(), oud As Byte())
        Dim t As New TdsAntwoord()
        t.B(type, CByte(nieuw.Length)) : t.B(nieuw) : t.B(CByte(oud.Length)) : t.B(oud)
        Token(&HE3, t)
    End Sub

    Public Sub LoginAck()
        Dim t As New TdsAntwoord()
        ' This always answers TDS 7.4 with the fixed version below, whatever the client asked for,
        ' whereas SQL Server answers with its own version and the protocol version it agreed with
        ' the client.
        t.B(1, &H74, 0, 0, 4)                ' SQL_TSQL, TDS 7.4
        t.BVarchar("Microsoft SQL Server")
        t.B(16, 0, &H3, &HE8)                ' 16.0.1000
        Token(&HAD, t)
    End Sub

    Public Sub Fout(nummer As Integer, klasse As Byte, bericht As String)
        Dim t As New TdsAntwoord()
        bericht = If(bericht, "")
        If bericht.Length > 4000 Then bericht = bericht.Substring(0, 4000)
        t.W.Write(nummer) : t.B(1, klasse)
        t.W.Write(CUShort(bericht.Length)) : t.B(Encoding.Unicode.GetBytes(bericht))
        ' The procedure name is always empty and the line number always 1, and the state written
        ' above is always 1, whereas SQL Server fills in the procedure, line and state at which
        ' the error arose.
        t.BVarchar(Server) : t.BVarchar("") : t.W.Write(1)
        Token(&HAA, t)
    End Sub

    Public Sub Done(tok As Byte, status As Integer, cmd As Integer, aantal As Long)
        W.Write(tok) : W.Write(CUShort(status)) : W.Write(CUShort(cmd)) : W.Write(aantal)
    End Sub

    Public Sub ReturnStatus(waarde As Integer)
        W.Write(CByte(&H79)) : W.Write(waarde)
    End Sub

    ''' <summary>COLMETADATA and one ROW per row.</summary>
    Public Sub Resultaat(r As TdsResultaat)
        Dim n = r.Kolommen.Count, soorten(n - 1) As Soort, precisie(n - 1) As Byte, schaal(n - 1) As Byte
        W.Write(CByte(&H81)) : W.Write(CUShort(n))
        For i = 0 To n - 1
            Dim k = r.Kolommen(i), s = KiesSoort(k.ClrType, r.Rijen, i)
            soorten(i) = s
            If s = Soort.Dec Then
                Dim kol = i
                precisie(i) = If(k.Precisie > 0, Math.Min(k.Precisie, CByte(38)), CByte(38))
                schaal(i) = If(k.Precisie > 0, Math.Min(k.Schaal, Math.Min(precisie(i), CByte(28))),
                    r.Rijen.Where(Function(x) Not IsLeeg(x(kol))).Select(Function(x) CDec(x(kol)).Scale).DefaultIfEmpty(CByte(0)).Max())
            End If
            ' Every column is flagged nullable with user type 0, whereas SQL Server sets these
            ' from the column's real definition.
            W.Write(0) : W.Write(CUShort(1))                       ' user type, flags: nullable
            Select Case s
                Case Soort.Bit : B(&H68, 1)
                Case Soort.Int1 : B(&H26, 1)
                Case Soort.Int2 : B(&H26, 2)
                Case Soort.Int4 : B(&H26, 4)
                Case Soort.Int8 : B(&H26, 8)
                Case Soort.Flt4 : B(&H6D, 4)
                Case Soort.Flt8 : B(&H6D, 8)
                Case Soort.Dec : B(&H6A, 17, precisie(i), schaal(i))
                Case Soort.Tekst : B(&HE7, &H40, &H1F) : B(Collatie)
                Case Soort.TekstMax : B(&HE7, &HFF, &HFF) : B(Collatie)
                Case Soort.Datum : B(&H28)
                Case Soort.DatumTijd : B(&H6F, 8)
                Case Soort.DatumTijd2 : B(&H2A, 7)
                Case Soort.Tijd : B(&H29, 7)
                Case Soort.Dto : B(&H2B, 7)
                Case Soort.Bin : B(&HA5, &HFF, &HFF)
                Case Soort.Guid : B(&H24, 16)
            End Select
            BVarchar(k.Naam)
        Next
        For Each rij In r.Rijen
            W.Write(CByte(&HD1))
            For i = 0 To n - 1
                Waarde(soorten(i), rij(i), schaal(i))
            Next
        Next
    End Sub

    Private Shared Function IsLeeg(v As Object) As Boolean
        Return v Is Nothing OrElse TypeOf v Is DBNull
    End Function

    Private Shared Function Tekst(v As Object) As String
        Return If(TryCast(v, String), Convert.ToString(v, CultureInfo.InvariantCulture))
    End Function

    Private Shared Function Dt(v As Object) As DateTime
        If TypeOf v Is DateOnly Then Return CType(v, DateOnly).ToDateTime(TimeOnly.MinValue)
        If TypeOf v Is DateTimeOffset Then Return CType(v, DateTimeOffset).DateTime
        Return CDate(v)
    End Function

    Private Shared Function KiesSoort(t As Type, rijen As List(Of Object()), i As Integer) As Soort
        Dim waarden = rijen.Select(Function(r) r(i)).Where(Function(v) Not IsLeeg(v))
        t = If(t, waarden.Select(Function(v) v.GetType()).FirstOrDefault())
        If t Is Nothing Then Return Soort.Tekst
        t = If(Nullable.GetUnderlyingType(t), t)
        Select Case Type.GetTypeCode(t)
            Case TypeCode.Boolean : Return Soort.Bit
            Case TypeCode.Byte : Return Soort.Int1
            Case TypeCode.SByte, TypeCode.Int16 : Return Soort.Int2
            Case TypeCode.UInt16, TypeCode.Int32 : Return Soort.Int4
            Case TypeCode.UInt32, TypeCode.Int64 : Return Soort.Int8
            Case TypeCode.Single : Return Soort.Flt4
            Case TypeCode.Double : Return Soort.Flt8
            Case TypeCode.Decimal, TypeCode.UInt64 : Return Soort.Dec
            Case TypeCode.DateTime   ' datetime where it fits (1753-9999), else datetime2
                Return If(waarden.Any(Function(v) Dt(v).Year < 1753), Soort.DatumTijd2, Soort.DatumTijd)
        End Select
        If t Is GetType(TimeSpan) OrElse t Is GetType(TimeOnly) Then Return Soort.Tijd
        If t Is GetType(DateOnly) Then Return Soort.Datum
        If t Is GetType(DateTimeOffset) Then Return Soort.Dto
        If t Is GetType(Byte()) Then Return Soort.Bin
        If t Is GetType(Guid) Then Return Soort.Guid
        Return If(waarden.Any(Function(v) Tekst(v).Length > 4000), Soort.TekstMax, Soort.Tekst)
    End Function

    Private Sub Plp(b As Byte())
        W.Write(CLng(b.Length))
        If b.Length > 0 Then W.Write(b.Length) : W.Write(b)
        W.Write(0)
    End Sub

    Private Sub Waarde(s As Soort, v As Object, schaal As Integer)
        If IsLeeg(v) Then
            If s = Soort.TekstMax OrElse s = Soort.Bin Then W.Write(-1L) Else If s = Soort.Tekst Then W.Write(&HFFFFUS) Else W.Write(CByte(0))
            Return
        End If
        Select Case s
            Case Soort.Bit : B(1, If(CBool(v), CByte(1), CByte(0)))
            Case Soort.Int1 : B(1, CByte(v))
            Case Soort.Int2 : B(2) : W.Write(CShort(v))
            Case Soort.Int4 : B(4) : W.Write(CInt(v))
            Case Soort.Int8 : B(8) : W.Write(CLng(v))
            Case Soort.Flt4 : B(4) : W.Write(CSng(v))
            Case Soort.Flt8 : B(8) : W.Write(CDbl(v))
            Case Soort.Dec
                Dim d = Math.Round(CDec(v), schaal, MidpointRounding.AwayFromZero)
                Dim m = Numerics.BigInteger.Parse(Math.Abs(d).ToString("F" & schaal, CultureInfo.InvariantCulture).Replace(".", "")).ToByteArray()
                Array.Resize(m, 16)
                B(17, If(d < 0, CByte(0), CByte(1))) : B(m)
            Case Soort.Tekst
                Dim b = Encoding.Unicode.GetBytes(Tekst(v))
                W.Write(CUShort(b.Length)) : W.Write(b)
            Case Soort.TekstMax : Plp(Encoding.Unicode.GetBytes(Tekst(v)))
            Case Soort.Bin : Plp(CType(v, Byte()))
            Case Soort.Guid : B(16) : B(If(TypeOf v Is Guid, CType(v, Guid), Guid.Parse(Tekst(v))).ToByteArray())
            Case Soort.Datum
                B(3) : W.Write(BitConverter.GetBytes(Dt(v).Ticks \ TimeSpan.TicksPerDay), 0, 3)
            Case Soort.DatumTijd
                Dim d = Dt(v), dagen = CInt((d.Date - New DateTime(1900, 1, 1)).TotalDays)
                Dim t300 = CInt(Math.Floor(d.TimeOfDay.Ticks * 3 / 100000.0 + 0.5))
                If t300 >= 25920000 Then dagen += 1 : t300 = 0
                B(8) : W.Write(dagen) : W.Write(t300)
            Case Soort.DatumTijd2
                Dim d = Dt(v)
                B(8) : W.Write(BitConverter.GetBytes(d.TimeOfDay.Ticks), 0, 5) : W.Write(BitConverter.GetBytes(d.Ticks \ TimeSpan.TicksPerDay), 0, 3)
            Case Soort.Tijd
                Dim t = If(TypeOf v Is TimeOnly, CType(v, TimeOnly).ToTimeSpan(), If(TypeOf v Is TimeSpan, CType(v, TimeSpan), Dt(v).TimeOfDay))
                B(5) : W.Write(BitConverter.GetBytes(t.Ticks), 0, 5)
            Case Soort.Dto
                Dim o = If(TypeOf v Is DateTimeOffset, CType(v, DateTimeOffset), New DateTimeOffset(Dt(v)))
                B(10) : W.Write(BitConverter.GetBytes(o.UtcDateTime.TimeOfDay.Ticks), 0, 5)
                W.Write(BitConverter.GetBytes(o.UtcDateTime.Ticks \ TimeSpan.TicksPerDay), 0, 3) : W.Write(CShort(o.Offset.TotalMinutes))
        End Select
    End Sub
End Class
