''' <summary>Een functie van een waarde, een formaat, een handeling en een getal naar een uitkomst.</summary>
Public Delegate Function ValueFormatFunc(Of T1, T2, T3, T4, R)(waarde As T1, formaat As T2, handeling As T3, nummer As T4) As R
