Namespace Boekhouding
''' <summary>
''' Een parameter die een connector invult, met zijn uitleg en de antwoorden die mogelijk zijn.
''' </summary>
Public Class PakketVeld
    Public Property Sleutel As String = ""
    Public Property Label As String = ""
    Public Property Uitleg As String = ""

    ''' <summary>Een geheim vak is een paswoord.</summary>
    Public Property Geheim As Boolean
    ''' <summary>Wat ingevuld wordt als er geen antwoord is. 'Nee' is niet leeg.</summary>
    Public Property Standaard As String = ""
    ''' <summary>Bij JaNee verschijnt er een openklapmenu met Ja en Nee.</summary>
    Public Property JaNee As Boolean
End Class

''' <summary>
''' Beschrijft een boekhoudpakket als klasse: zo kunnen we alle pakketten verzamelen in een lijst.
''' </summary>
Public Class PakketBeschrijving
    Public Property Soort As Boekhoudpakket
    Public Property Naam As String = ""
    Public Property Kan As Mogelijkheden
    ''' <summary>
    ''' The list is created with the object, so Velden is never Nothing unless it is replaced.
    ''' </summary>
    Public Property Velden As New List(Of PakketVeld)
    Public Property Uitleg As String = ""


    ''' <summary>
    ''' Shows only the name wherever a description is turned into text, such as in a list.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Naam
    End Function
End Class

End Namespace  ' PrivoNix.Boekhouding
