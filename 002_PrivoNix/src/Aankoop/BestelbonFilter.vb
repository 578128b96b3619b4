Namespace Aankoop
''' <summary>
''' Open is the implicit 0, so an unset filter means Open.
''' </summary>
Public Enum BestelbonFilter
    Open
    TeLaat
    Alle
End Enum
End Namespace
