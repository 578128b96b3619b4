Namespace Voorraad
''' <summary>Een opslagplaats (of voertuig).</summary>
Public Class Locatie
    Public Property Id As Integer
    Public Property Naam As String = ""
    Public Property IsStandaard As Boolean
    Public Property IsVoorkeur As Boolean
    Public Property IsVoertuig As Boolean
    Public Property ZonderMinimum As Boolean
    ''' <summary>Gegevens van de locatie als vestiging; Nothing laat telefoon, fax en e-mail leeg.</summary>
    Public Property IsHoofdkantoor As Boolean
    Public Property Telefoon As String
    Public Property Fax As String
    Public Property Email As String
    Public Property TerAfhaling As Boolean
    ''' <summary>
    ''' Summary figures carried per location, as listed in VoorraadOverzicht.PerLocatie.
    ''' </summary>
    Public Property AantalArtikels As Integer
    Public Property Waarde As Double
End Class
End Namespace
