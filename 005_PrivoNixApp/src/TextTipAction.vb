''' <summary>Een handeling met een titel, een uitleg en een derde waarde.</summary>
Public Delegate Sub TextTipAction(Of T1, T2, T3)(titel As T1, uitleg As T2, waarde As T3)
