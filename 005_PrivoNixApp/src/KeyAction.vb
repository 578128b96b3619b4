''' <summary>Een handeling op één sleutel of keuze.</summary>
Public Delegate Sub KeyAction(Of T)(sleutel As T)
