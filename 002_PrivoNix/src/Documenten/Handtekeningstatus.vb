' Five statuses numbered 0 to 4; Open and Aangevraagd equal Wacht.
Namespace Documenten
Public Enum Handtekeningstatus

	Wacht
	Getekend
	Geweigerd
	Ingetrokken
	Vervallen

	Open = Wacht
	Aangevraagd = Wacht
	Verlopen = Vervallen
End Enum
End Namespace
