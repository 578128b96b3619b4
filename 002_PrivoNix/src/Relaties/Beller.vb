Namespace Relaties
''' <summary>Informatie om te tonen over een persoon die de baan belt.</summary>
Public Class Beller
    Property Id As Integer
    ''' <summary>
    ''' String properties start empty rather than Nothing, so they can be displayed directly.
    ''' </summary>
    Property Naam As String = ""
    Property Nummer As String = ""
    Property Gemeente As String = ""
    Property Wie As String = ""
    Property IsKlant As Boolean
    Property IsLeverancier As Boolean
    Property Gearchiveerd As Boolean
End Class
End Namespace
