''' <summary>Een functie van een tekst naar een waarde.</summary>
Public Delegate Function StringMapper(Of T, R)(tekst As T) As R
