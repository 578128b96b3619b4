' Plain data record linking an activity text to an id and a user id.
Namespace Beheer

Public Class Bedrijfsactiviteit

    Public Property Id As Integer
    Public Property Activiteit As String = ""
    Public Property GebruikerId As Integer
End Class

End Namespace
