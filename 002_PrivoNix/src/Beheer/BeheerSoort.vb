Namespace Beheer
''' <summary>
''' Values are 1 to 5, then 10 and 11; 0 and 6 to 9 are not members.
''' </summary>
Public Enum BeheerSoort
    'Groepelementdeel 
    Materiaal = 1
    Arbeid = 2
    Materieel = 3
    Onderaanneming = 4

    Element = 5

    'Groepnietdeel
    Catalogus = 10
    Groep = 11
End Enum
End Namespace
