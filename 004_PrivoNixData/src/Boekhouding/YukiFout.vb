' Defines an exception that carries only a message, passed on to Exception.
Namespace Boekhouding

    Public Class YukiFout
        Inherits Exception

        Public Sub New(boodschap As String)
            MyBase.New(boodschap)
        End Sub

    End Class

End Namespace
