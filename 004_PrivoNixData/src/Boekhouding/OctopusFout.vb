' Exception that carries an integer status next to its message; the status can be read but not
' changed after construction.
Namespace Boekhouding
Public Class OctopusFout : Inherits Exception

    Private _Status As Integer
    Public ReadOnly Property Status As Integer
        Get
            Return _Status
        End Get
    End Property

    Public Sub New(melding As String, Optional status As Integer = 0)
        MyBase.New(melding)
        _Status = status
    End Sub

End Class
End Namespace
