' Five packages numbered 0 to 4; Onbekend equals Geen, 0.
Namespace Boekhouding
Public Enum Boekhoudpakket

	Geen

	ExactOnline

	Yuki

	Billit

	Octopus

	Onbekend = Geen
	Exact = ExactOnline
End Enum
End Namespace
