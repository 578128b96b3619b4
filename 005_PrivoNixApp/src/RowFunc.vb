''' <summary>Een functie van een rij naar een uitkomst.</summary>
Public Delegate Function RowFunc(Of T, R)(rij As T) As R
