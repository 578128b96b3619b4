Namespace Boekhouding

    ''' <summary>Dagboek van een document: 1 factuur, 2 creditnota.</summary>
    Friend Enum Dagboeken
        Verkoopfactuur = 1
        Creditnota = 2
    End Enum

    ''' <summary>Soort van een binnengehaalde aankoop in een BoekhoudResultaat.</summary>
    Friend Enum BoekhoudingSoort
        AAN = 1
        CRE = 2
    End Enum

End Namespace
