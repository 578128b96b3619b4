''' <summary>Een functie van een gegeven naar een uitkomst.</summary>
Public Delegate Function DataFunc(Of T, R)(gegeven As T) As R
