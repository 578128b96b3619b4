' Describes a place inside a stock location, linked through LocatieId, with a name, a Boolean flag
' and an integer count.
Namespace Voorraad
    Public Class Plaats
        Public Property Id As Integer
        Public Property LocatieId As Integer
        Public Property Naam As String = ""
        Public Property ZonderMinimum As Boolean
        Public Property InGebruik As Integer
    End Class
End Namespace
