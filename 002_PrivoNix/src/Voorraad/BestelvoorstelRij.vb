' Carries one row of stock figures for an article at a location. Each supplier and location
' appears as both an id and its display text, beside Double quantities, a cost price and a
' Boolean. The class has no logic; text properties start empty and ArtType starts at 1.
Namespace Voorraad
    Public Class BestelvoorstelRij
        Public Property ArtId As Integer
        Public Property ArtType As Integer = 1
        Public Property Code As String = ""
        Public Property Omschrijving As String = ""
        Public Property Eenheid As String = ""
        Public Property LeverancierId As Integer
        Public Property Leverancier As String = ""
        Public Property LocatieId As Integer
        Public Property Locatie As String = ""
        Public Property Plaats As String = ""
        Public Property Voorraad As Double
        Public Property Gereserveerd As Double
        Public Property Minimum As Double
        Public Property Maximum As Double
        Public Property Bestelhoeveelheid As Double
        Public Property Besteld As Double
        Public Property Voorstel As Double
        Public Property Kostprijs As Double
        Public Property Kiezen As Boolean

        ''' <summary>
        ''' Unlike the Double quantity fields above, this is text, and it starts empty like the
        ''' other strings.
        ''' </summary>
        Public Property AantalTekst As String = ""
    End Class
End Namespace
