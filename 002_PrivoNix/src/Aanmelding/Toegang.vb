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
End Enum
End Namespace
