Namespace Boekhouding

    ''' Een fout bij het praten met Exact Online.
    Public Class ExactFout
        Inherits Exception

        Public ReadOnly Property Status As Integer

        ''' <summary>
        ''' Status stays 0 when no HTTP status applies.
        ''' </summary>
        Public Sub New(boodschap As String, Optional status As Integer = 0)
            MyBase.New(boodschap)
            Me.Status = status
        End Sub

    End Class

    ''' Fout tijdens aanmelden en verversen van sleutel van Exact.
    Public Class ExactAanmeldFout
        Inherits ExactFout

        Public Sub New(boodschap As String)
            ' Sign-in failures always report 401, like an unauthorized reply.
            MyBase.New(boodschap, status:=401)
        End Sub

    End Class
End Namespace
