' Holds one summary row for a stock location: its id, its name, whether it is a vehicle, its
' technicians as text, and integer and Double totals.
Namespace Voorraad
    Public Class Bestelwagen
        Public Property LocatieId As Integer
        Public Property Naam As String = ""
        Public Property IsVoertuig As Boolean
        Public Property Techniekers As String = ""
        Public Property Artikels As Integer
        Public Property Waarde As Double
        Public Property Aanvullen As Integer
    End Class
End Namespace
