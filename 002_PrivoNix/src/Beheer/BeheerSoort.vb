' Kinds of managed records, numbered explicitly with a gap between 5 and 10. The trailing names
' are aliases that reuse existing values.
Namespace Beheer
Public Enum BeheerSoort
    'Groepelementdeel 
    Materiaal = 1
    Arbeid = 2
    Materieel = 3
    Onderaanneming = 4

    Element = 5

    'Groepnietdeel
    Catalogus = 10
    ''' <summary>
    ''' Groep (11) is also the value of Artikelen, Samenstellingen, Group and Diensttype.
    ''' </summary>
    Groep = 11
    arbeidscatalogus = 12
    arbeidsgroep = 13
    artikelsoort = 14
    artikelgroep = 15
    subgroep = 16
    uitgave = 17
    PeriodiekeBoeking = 18
    Valuta = 19
    Relatie = 20
    Typen = 21
    Leveringen = 22
    ' Andere namen voor dezelfde soort
    Material = Materiaal
    Artikels = Materiaal
    Artikelen = Groep
    CatalogusArtikelen = Materiaal
    Labor = Arbeid
    Artikel = Arbeid
    Equipment = Materieel
    Subcontract = Onderaanneming
    Elementen = Element
    Samenstellingen = Groep
    Catalog = Catalogus
    Bibliotheek = Catalogus
    Group = Groep
    Diensttype = Groep
End Enum
End Namespace
