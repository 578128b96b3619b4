' An article row with stock on hand, minimum, maximum and warehouse figures, from which a refill
' proposal is derived.
Namespace Voorraad
Public Class WagenRij
    Public Property ArtId As Integer
    Public Property ArtType As Integer = 1
    Public Property Code As String = ""
    Public Property Omschrijving As String = ""
    Public Property Eenheid As String = ""
    Public Property Plaats As String = ""
    Public Property InWagen As Double
    Public Property Minimum As Double
    Public Property Maximum As Double

    Public Property InMagazijn As Double
    Public Property Kostprijs As Double

    Public ReadOnly Property Voorstel As Double
        Get
            ' Refills only below a set minimum, up to the maximum when it exceeds the minimum: min
            ' 5, max 12 and 3 on hand gives 9, while max 0 gives 2.
            If Minimum <= 0 OrElse InWagen >= Minimum Then Return 0
            Return Math.Max(0, If(Maximum > Minimum, Maximum, Minimum) - InWagen)
        End Get
    End Property

End Class

End Namespace  ' PrivoNix.Voorraad
