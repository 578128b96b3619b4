''' <summary>Een functie van een gebeurtenis (of waarde) naar een uitkomst.</summary>
Public Delegate Function EventFunc(Of T, R)(e As T) As R
