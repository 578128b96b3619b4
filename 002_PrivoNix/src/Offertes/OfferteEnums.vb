Namespace Offertes

''' <summary>Datumkolom welke gefilterd wordt op offertelijst.</summary>
Public Enum OffertesFilter
    ''' <summary>Lopende offertes</summary>
    Lopend
    ''' <summary>Op te volgen offertes</summary>
    Opvolgen
    ''' <summary>Gewonnen offertes</summary>
    Gewonnen
    ''' <summary>Verloren offertes</summary>
    Verloren
    ''' <summary>Alle offertes</summary>
    Alle
End Enum

''' <summary>Gevraagde informatie</summary>
<Flags>
Public Enum VervangVelden
    ''' <summary>
    ''' Each flag is a separate power of two, so the flags can be combined with Or.
    ''' </summary>
    Code = 1
    Omschrijving = 2
    Leverancier = 4
    Groep = 8
    ''' <summary>
    ''' Alles is 15 (1 Or 2 Or 4 Or 8). Extend it when a flag is added.
    ''' </summary>
    Alles = Code Or Omschrijving Or Leverancier Or Groep
    Post = Code
    Middel = Omschrijving
    Categorie = Groep
End Enum

''' <summary>Typen gegevens in de meetstaat.</summary>
Public Enum MeetstaatVeld
    ''' <summary>
    ''' Niets gets 0, so an unset MeetstaatVeld reads as Niets.
    ''' </summary>
    Niets
    Positie
    Omschrijving
    Eenheid
    Hoeveelheid
    Meettype
    Eenheidsprijs
    Artikelnummer
    Totaal
    Nummer
    Opmerking
    Geen = Niets
End Enum

End Namespace
