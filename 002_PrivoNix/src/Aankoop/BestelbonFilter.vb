' Bestelbon list filters; OpenBonnen and TeLeveren share Open's value.
Namespace Aankoop
Public Enum BestelbonFilter
    Open
    TeLaat
    Alle
    OpenBonnen = Open
    TeLeveren = Open
End Enum
End Namespace
