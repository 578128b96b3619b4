Namespace Aankoop
''' <summary>
''' TeLeveren = 0 is the default value of this enum.
''' </summary>
Public Enum BestelHistoriekSoort

    ''' <summary>
    ''' Alles wat nog geleverd moet worden.
    ''' </summary>
    TeLeveren = 0

    ''' <summary>
    ''' Alles wat in de periode besteld wordt.
    ''' </summary>
    Besteld = 1

    ''' <summary>
    ''' Alles wat in de periode geleverd wordt.
    ''' </summary>
    Geleverd = 2

    Openstaande = TeLeveren
    Bestelbonlijnen = Besteld
    Ontvangsten = Geleverd
End Enum
End Namespace
