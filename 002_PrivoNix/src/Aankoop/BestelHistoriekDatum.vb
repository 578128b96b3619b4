Namespace Aankoop
''' <summary>
''' Numbered like BestelHistoriekSoort: 1 goes with ordered and 2 with delivered quantities.
''' </summary>
Public Enum BestelHistoriekDatum

    ''' <summary>
    ''' Alle hoeveelheden bestelbon, ongeacht datum.
    ''' </summary>
    Alle = 0

    ''' <summary>
    ''' Hoeveelheden die in de periode besteld worden, naar leverdatum.
    ''' </summary>
    Besteldatum = 1

    ''' <summary>
    ''' Hoeveelheden die in de periode geleverd worden, naar werkelijke leverdatum.
    ''' </summary>
    Leverdatum = 2

    Geen = Alle
End Enum
End Namespace
