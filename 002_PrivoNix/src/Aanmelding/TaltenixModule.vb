' Application modules numbered explicitly 1 to 8; 0 has no name.
Namespace Aanmelding
Public Enum TaltenixModule
    Commercieel = 1
    Offertes = 2
    Projecten = 3
    Onderhoud = 4
    Magazijn = 5
    Vorderingen = 6
    Instellingen = 7
    Aankoop = 8
End Enum
End Namespace
