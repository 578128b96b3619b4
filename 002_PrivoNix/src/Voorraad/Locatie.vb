Namespace Voorraad
''' <summary>Een opslagplaats (of voertuig).</summary>
Public Class Locatie
    Public Property Id As Integer
    Public Property Naam As String = ""
    Public Property IsStandaard As Boolean
    Public Property IsVoorkeur As Boolean
    Public Property IsVoertuig As Boolean
    Public Property ZonderMinimum As Boolean
    ''' <summary>
    ''' Summary figures carried per location, as listed in VoorraadOverzicht.PerLocatie.
    ''' </summary>
    Public Property AantalArtikels As Integer
    Public Property Waarde As Double
End Class
End Namespace
