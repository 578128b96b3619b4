''' <summary>Een functie van een titel, een uitleg en een vlag naar een uitkomst.</summary>
Public Delegate Function TextTipToggleFunc(Of T1, T2, T3, R)(titel As T1, uitleg As T2, vlag As T3) As R
