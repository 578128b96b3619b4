' Plain record for a named entry with an id and an Ouder id.
Namespace Beheer


Public Class Submap
    Property Id As Integer
    Property Naam As String = ""
    Property Ouder As Integer
End Class

End Namespace
