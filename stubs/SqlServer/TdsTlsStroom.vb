' SQL Server stand-in (not SQL Server): the stream under the TLS layer of a TDS session. During the handshake it
' carries the TLS records inside TDS PRELOGIN packets (type 0x12), as TDS 7.x does; afterwards it passes bytes through.

Friend Class TdsTlsStroom
    Inherits Stream

    Private ReadOnly _net As Stream
    Private _rest As Integer
    Public Property Ingepakt As Boolean = True

    Public Sub New(net As Stream)
        _net = net
    End Sub

    Public Overrides Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer
        If Not Ingepakt Then Return _net.Read(buffer, offset, count)
        If _rest = 0 Then
            Dim kop(7) As Byte
            _net.ReadExactly(kop, 0, 8)
            _rest = (CInt(kop(2)) << 8 Or kop(3)) - 8
        End If
        Dim n = _net.Read(buffer, offset, Math.Min(count, _rest))
        _rest -= n
        Return n
    End Function

    Public Overrides Sub Write(buffer As Byte(), offset As Integer, count As Integer)
        If Not Ingepakt Then _net.Write(buffer, offset, count) : Return
        While count > 0
            Dim n = Math.Min(count, 4088)
            ' Each header leaves the SPID bytes zero, whereas SQL Server fills in the session's
            ' SPID in the packets it sends.
            _net.Write({&H12, 1, CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, 0, 0}, 0, 8)
            _net.Write(buffer, offset, n)
            offset += n : count -= n
        End While
    End Sub

    Public Overrides Sub Flush()
        _net.Flush()
    End Sub

    Public Overrides ReadOnly Property CanRead As Boolean = True
    Public Overrides ReadOnly Property CanWrite As Boolean = True
    Public Overrides ReadOnly Property CanSeek As Boolean = False
    Public Overrides ReadOnly Property Length As Long
        Get
            Throw New NotSupportedException()
        End Get
    End Property
    Public Overrides Property Position As Long
        Get
            Throw New NotSupportedException()
        End Get
        Set(value As Long)
            Throw New NotSupportedException()
        End Set
    End Property
    Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
        Throw New NotSupportedException()
    End Function
    Public Overrides Sub SetLength(value As Long)
        Throw New NotSupportedException()
    End Sub
End Class
