''' <summary>Een berekening uit twee bedragen (bv. prijs en kost).</summary>
Public Delegate Function CostResolver(Of T1, T2, R)(a As T1, b As T2) As R
