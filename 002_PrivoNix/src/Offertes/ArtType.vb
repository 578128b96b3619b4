Namespace Offertes

''' <summary>Artikelsoort van een middel (art_type); 5 is een element met eigen onderdelen.</summary>
Public Enum ArtType
    Leiding = 5
End Enum

End Namespace
