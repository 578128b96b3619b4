' Eight distinct field kinds numbered 0 to 7; each later name aliases one of them, so Percentage
' equals Getal, value 2.
Namespace Beheer
Public Enum VeldSoort

    Tekst
    Lang
    Getal
    Bedrag
    Datum
    Vink
    Keuze
    Voorstel

    Memo = Lang
    Geheel = Getal
    Oppervlakte = Getal
    Percentage = Getal
    Geld = Bedrag
    Prijs = Bedrag
    Valuta = Bedrag
    [Boolean] = Vink
    Logisch = Vink
    Ja = Vink
    Keuzelijst = Keuze
    Lijst = Keuze
    Verwijzing = Keuze
    Sleutel = Keuze
    Zoek = Voorstel
    Relatie = Voorstel
End Enum
End Namespace
