Namespace Beheer
''' <summary>
''' Members are numbered from 0 in order, so Tekst is the default field kind.
''' </summary>
Public Enum VeldSoort

    Tekst
    Lang
    Getal
    Bedrag
    Datum
    Vink
    Keuze
    Voorstel

End Enum
End Namespace
