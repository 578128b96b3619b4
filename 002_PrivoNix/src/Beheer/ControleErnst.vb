Namespace Beheer
''' <summary>
''' Implicit values run from Goed = 0 to Onbekend = 4, so an unset value reads as Goed and Onbekend
''' ranks above Probleem numerically.
''' </summary>
Public Enum ControleErnst
    Goed
    Info
    LetOp
    Probleem
    Onbekend
End Enum
End Namespace
