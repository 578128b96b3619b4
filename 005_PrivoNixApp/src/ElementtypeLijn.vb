''' <summary>De soort van een samenstellingslijn (ElementLijn.Type, 1 tot 5): materiaal is het gewone onderdeel.</summary>
Public Enum ElementtypeLijn
    Onderdeel = 1
End Enum
