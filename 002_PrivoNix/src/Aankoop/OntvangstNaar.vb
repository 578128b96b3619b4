Namespace Aankoop
''' <summary>
''' Values start at 5, so the default 0 is neither Project nor Voorraad.
''' </summary>
Public Enum OntvangstNaar

    ''' <summary>
    ''' Afleveren aan klant, na leveradres op project, anders na ontvangADres op bestelbon.
    ''' </summary>
    Project = 5

    ''' <summary>
    ''' Afleveren aan magazijn
    ''' </summary>
    Voorraad = 6

    Magazijn = Voorraad
End Enum
End Namespace
