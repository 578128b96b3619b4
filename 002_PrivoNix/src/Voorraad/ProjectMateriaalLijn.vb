' Holds one material line: an article with its text fields, the location and place it comes from,
' a quantity, the available quantity and a cost price. Text properties start empty and ArtType
' starts at 1.
Namespace Voorraad
    Public Class ProjectMateriaalLijn
        Public Property ArtId As Integer
        Public Property ArtType As Integer = 1
        Public Property Code As String = ""
        Public Property Omschrijving As String = ""
        Public Property Eenheid As String = ""
        Public Property LocatieId As Integer
        Public Property Locatie As String = ""
        Public Property Plaats As String = ""
        Public Property Aantal As Double
        Public Property Beschikbaar As Double
        Public Property Kostprijs As Double
    End Class
End Namespace
