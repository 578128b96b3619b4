''' <summary>Een handeling op één item.</summary>
Public Delegate Sub LabelAction(Of T)(item As T)
