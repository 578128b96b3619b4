Namespace Boekhouding
''' <summary>
''' Een relatie zoals ze in een extern pakket staat: alleen wat Selsalio Connect erover kan zeggen (de
''' stamdata) plus optioneel de koppeling die we zelf al gaven. Zo laten we in de wizard toe: "deze sluit
''' ik aan op die" of "dit is een nieuwe".
''' </summary>
Public Class PakketRelatie
    Public Property Code As String = ""          ' klantnummer of leveranciersnummer snapt zo'n pakket
    Public Property Naam As String = ""          ' zoeksleutel nr 2
    Public Property Btw As String = ""           ' zoeksleutel nr 1
    Public Property Straat As String = ""
    Public Property Postcode As String = ""
    Public Property Gemeente As String = ""
    Public Property Email As String = ""
    ''' <summary>
    ''' A relation can be both customer and supplier; the two flags are independent.
    ''' </summary>
    Public Property IsKlant As Boolean
    Public Property IsLeverancier As Boolean

    ''' <summary>Het ID in Selsalio, als we deze uit de koppeling al kennen (anders 0).</summary>
    Public Property RelatieId As Integer
    ''' <summary>
    ''' Empty by default, just as RelatieId is 0 when no link is known.
    ''' </summary>
    Public Property RelatieNaam As String = ""
    Public Property GevondenOp As String = ""

End Class
End Namespace
