''' <summary>Een handeling met één waarde.</summary>
Public Delegate Sub ClassAction(Of T)(waarde As T)
