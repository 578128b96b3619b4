''' <summary>Een maatberekening uit drie waarden.</summary>
Public Delegate Function SizeFunc(Of T1, T2, T3, R)(a As T1, b As T2, c As T3) As R
