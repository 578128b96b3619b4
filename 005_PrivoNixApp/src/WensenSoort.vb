''' <summary>
''' Three kinds, visible only within this assembly, with the fixed Integer values 0, 1 and 2.
''' </summary>
Friend Enum WensenSoort As Integer
    Alle = 0
    Eigen = 1
    TeBeoordelen = 2
End Enum
