' Daily working window that counts as empty whenever its end is not after its begin.
Namespace Uren
Public Structure Rooster
    Public Begin As TimeSpan
    Public Einde As TimeSpan
    Public ReadOnly Property IsLeeg As Boolean
        Get
            Return Einde <= Begin
        End Get
    End Property
End Structure
End Namespace
