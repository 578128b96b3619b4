''' <summary>Een functie van een doel naar een uitkomst.</summary>
Public Delegate Function TargetFunc(Of T, R)(doel As T) As R
