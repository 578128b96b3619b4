''' <summary>Een functie zonder argumenten die een waarde geeft.</summary>
Public Delegate Function ResultFunc(Of T)() As T
