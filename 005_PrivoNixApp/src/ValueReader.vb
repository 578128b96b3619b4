''' <summary>Een functie die een waarde omzet.</summary>
Public Delegate Function ValueReader(Of T, R)(waarde As T) As R
