''' <summary>Een functie van een tekst naar een uitkomst.</summary>
Public Delegate Function TextFunc(Of T, R)(tekst As T) As R
