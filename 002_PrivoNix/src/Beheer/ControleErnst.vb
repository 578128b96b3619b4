' Check severities 0 to 4; the last five names are aliases.
Namespace Beheer
Public Enum ControleErnst
    Goed
    Info
    LetOp
    Probleem
    Onbekend
    OK = Goed
    Niet = Onbekend
    Waarschuwing = LetOp
    Waarschuwen = LetOp
    Kritisch = Probleem
End Enum
End Namespace
