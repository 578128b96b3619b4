''' <summary>Een functie van een sleutel of keuze naar een uitkomst.</summary>
Public Delegate Function KeyMapper(Of T, R)(sleutel As T) As R
