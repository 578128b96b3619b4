''' <summary>Een functie van één item naar een uitkomst.</summary>
Public Delegate Function ItemFunc(Of T, R)(item As T) As R
