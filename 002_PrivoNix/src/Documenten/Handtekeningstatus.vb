Namespace Documenten
''' <summary>
''' Wacht is value 0 and so the default signature state.
''' </summary>
Public Enum Handtekeningstatus

	Wacht
	Getekend
	Geweigerd
	Ingetrokken
	Vervallen

End Enum
End Namespace
