' Only the values 1 and 2 exist, so a default FactuurSoort of 0 matches no name.
Namespace Documenten
Public Enum FactuurSoort

	Factuur = 1
	Creditnota = 2

	Gewone = Factuur
	Algemeen = Factuur
	Factureren = Factuur
	Verkoop = Factuur
	Klant = Factuur
	Voorschot = Factuur
	Debetboeking = Factuur
	Crediteren = Creditnota
	Krediet = Creditnota
	Retour = Creditnota
End Enum
End Namespace
