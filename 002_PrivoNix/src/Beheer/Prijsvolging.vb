Namespace Beheer
''' <summary>
''' Vrij is value 0, so an unset price rule allows a free price.
''' </summary>
Public Enum Prijsvolging

    ' Gebruiker mag een vrije prijs ingeven
    Vrij

    ' Voorkeursprijs van de voorkeursleverancier erin steken
    Voorkeursleverancier

    ' Gemiddelde van alle leveranciers
    Gemiddelde

End Enum
End Namespace
