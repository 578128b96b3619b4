' Four filters numbered 0 to 3; TeFactureren equals Afgewerkt, 2.
Namespace Documenten
Public Enum BonFilter

	Alle
	Open
	Afgewerkt
	Gefactureerd

	TeFactureren = Afgewerkt
End Enum
End Namespace
