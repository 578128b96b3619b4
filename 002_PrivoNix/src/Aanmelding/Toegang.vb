Namespace Aanmelding
''' <summary>
''' Geen = 0 up to Verwijderen = 4. Each level adds to the one before, so the order of members
''' matters.
''' </summary>
Public Enum Toegang

    Geen = 0

    '''<summary>
    '''Lees, men heeft geen schrijfrechten
    '''</summary>
    Lezen

    '''<summary>
    '''Schrijf, men heeft alleen wijzigingsrechten
    '''</summary>
    Wijzigen

    '''<summary>
    '''Schrijf, men heeft ook toevoegingsrechten
    '''</summary>
    Toevoegen

    '''<summary>
    '''Schrijf, men heeft ook verwijderingsrechten
    '''</summary>
    Verwijderen
    ' Andere namen voor dezelfde niveaus
    Lees = Lezen
    Bekijken = Lezen
    Inzien = Lezen
    Inzicht = Lezen
    Raadplegen = Lezen
    Zien = Lezen
    Minimaal = Lezen
    Ingeschakeld = Lezen
    Module_ = Lezen
    Alle = Lezen
    Blokkeren = Lezen
    Schrijven = Wijzigen
    Schrijf = Wijzigen
    Schrijfrecht = Wijzigen
    Bewerken = Wijzigen
    Aanpassen = Wijzigen
    Bijwerken = Wijzigen
    Wijzig = Wijzigen
    WijzigenGegevens = Wijzigen
    WijzigenRecht = Wijzigen
    Veranderen = Wijzigen
    Muteren = Wijzigen
    Zetten = Wijzigen
    Opt = Wijzigen
    Uitvoeren = Wijzigen
    Ingeven = Wijzigen
    Eigen = Wijzigen
    Aanmaken = Toevoegen
    Maken = Toevoegen
    Nieuw = Toevoegen
    NieuwRecht = Toevoegen
    Creatie = Toevoegen
    Voegtoe = Toevoegen
    S = Toevoegen
    Normaal = Toevoegen
    WijzigenVerwijderen = Verwijderen
    Archiveren = Verwijderen
    BewerkingUitvoeren = Verwijderen
    Alles = Verwijderen
    Volledig = Verwijderen
    Admin = Verwijderen
    Beheer = Verwijderen
    Beheerder = Verwijderen
    Beheren = Verwijderen
End Enum
End Namespace
