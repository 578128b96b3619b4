' Declares the three validity states a contract can have, stored as integers.
Namespace Beheer

    Public Enum Contractstaat
        ''' <summary>
        ''' Zero is also the value of any uninitialised Contractstaat variable.
        ''' </summary>
        Onbekend = 0
        Geldig = 1
        NietGeldig = 2
    End Enum

End Namespace
