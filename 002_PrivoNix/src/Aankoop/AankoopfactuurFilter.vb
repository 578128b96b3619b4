Namespace Aankoop
''' <summary>
''' Only the first four values are explicit; the rest continue from Alle = 3, so TeGoedkeuren = 4,
''' Afgekeurd = 5, ZonderGoedkeurder = 6 and KlaarVoorBetaling = 7. Inserting a member before them
''' shifts those numbers.
''' </summary>
Public Enum AankoopfactuurFilter

    ''' <summary>
    ''' Openstaande facturen die nog niet (volledig) betaald zijn.
    ''' </summary>
    TeBetalen = 0

    ''' <summary>
    ''' Openstaande facturen waarvan de vervaldag is verstreken.
    ''' </summary>
    Vervallen = 1

    ''' <summary>
    ''' Facturen die nog niet naar project werden gekopieerd
    ''' </summary>
    NogNaarProject = 2

    ''' <summary>
    ''' In volgorde van ingaveDatum (standaard), dan factuurNummer
    ''' </summary>
    Alle = 3

    ''' <summary>
    ''' Open (nog te goedkeuren) facturen, oudste eerst.
    ''' </summary>
    TeGoedkeuren

    ''' <summary>
    ''' Facturen waarvan iemand anders geweigerd heeft.
    ''' </summary>
    Afgekeurd

    ''' <summary>
    ''' Facturen waarop nog niemand gekozen is als goedkeurder.
    ''' </summary>
    ZonderGoedkeurder

    ''' <summary>
    ''' Facturen die al volledig goedgekeurd zijn, maar nog niet betaald zijn.
    ''' </summary>
    KlaarVoorBetaling

    Historiek
    AllesBehalveCreditnotas
    ' Andere namen voor dezelfde filter
    Openstaand = TeBetalen
    ArtVoorGoedkeuring = TeGoedkeuren
    ZonderGoedkeurders = ZonderGoedkeurder
    Goedgekeurd = KlaarVoorBetaling
End Enum
End Namespace
