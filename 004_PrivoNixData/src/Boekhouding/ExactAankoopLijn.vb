' Plain data holder for a single invoice line; unset Decimal amounts stay zero while the quantity
' starts at one.
Namespace Boekhouding
Public Class ExactAankoopLijn

    Public Property Omschrijving As String = ""
    Public Property Aantal As Decimal = 1
    Public Property Eenheidsprijs As Decimal
    Public Property Kostprijs As Decimal
    Public Property Bestelprijs As Decimal
    Public Property BtwBedrag As Decimal
    Public Property BtwCode As Integer = 1

End Class
End Namespace
