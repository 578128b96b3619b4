' Describes a display column; each text property defaults to empty rather than null, and Breedte
' defaults to 120.
Namespace Lijsten
Public Class WeergaveKolom

    Public Property Sleutel As String = ""
    Public Property Titel As String = ""
    Public Property Soort As WeergaveSoort
    Public Property Standaard As Boolean
    Public Property Breedte As Double = 120
    Public Property Uitleg As String = ""

End Class
End Namespace
