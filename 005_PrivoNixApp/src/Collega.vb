''' <summary>Een collega die men in een bericht met @ kan noemen: id, naam en e-mailadres.</summary>
Public Class Collega
    Public Property Id As String = ""
    Public Property Naam As String = ""
    Public Property Email As String = ""

    Public Overrides Function ToString() As String
        Return Naam
    End Function
End Class
