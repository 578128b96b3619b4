Namespace Documenten

    ''' <summary>
    ''' Artikelsoort (art_type) van een lijn: 1 materiaal, 2 arbeid, 3 materieel, 4 onderaanneming,
    ''' 5 element; 0 is een lijn zonder artikel uit de bibliotheek.
    ''' </summary>
    Public Enum ArtikelType
        ''' <summary>Zonder artikel (vrije of externe lijn).</summary>
        Extern = 0
        ''' <summary>Beschrijving zonder materiaal.</summary>
        Specificatie = 0
        ''' <summary>Eigen materiaal uit de bibliotheek.</summary>
        Eigen = 1
        ''' <summary>Arbeid: geen fysieke lijn.</summary>
        Vulwerk = 2
        ''' <summary>Element met eigen onderdelen.</summary>
        Assemblage = 5
    End Enum

    ''' <summary>De artikelsoorten (art_type) die een voorraadfiche kunnen hebben.</summary>
    Public Enum ArtikelSoort
        iMat = 1
        iEqmt = 3
        iSubc = 4
        iElmt = 5
    End Enum

End Namespace
