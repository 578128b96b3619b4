''' <summary>Een functie van twee waarden naar een uitkomst.</summary>
Public Delegate Function PairFunc(Of T1, T2, R)(a As T1, b As T2) As R
