Namespace Beheer
''' <summary>
''' Code values are addressed by the soort and waarde integer pair, so deleting needs both numbers.
''' </summary>
Public Interface ICodes

    ' Een codewaarde bewaren
    Function BewaarAsync(c As Codewaarde) As Task(Of Integer)

    ' Een codewaarde verwijderen
    Function VerwijderAsync(soort As Integer, waarde As Integer) As Task

    ' Alle code-soorten opvragen
    Function SoortenAsync() As Task(Of List(Of Codesoort))

    ' Alle geldige code waarden van een soort
    Function WaardenAsync(soort As Integer) As Task(Of List(Of Codewaarde))

End Interface
End Namespace
