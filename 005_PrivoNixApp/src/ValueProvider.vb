''' <summary>Een functie die uit een item een waarde haalt.</summary>
Public Delegate Function ValueProvider(Of T, R)(item As T) As R
