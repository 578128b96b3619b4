Namespace Documenten
''' <summary>
''' Certainty of a proposed booking; Zeker is value 0 and the default.
''' </summary>
Public Enum CodaZekerheid

	' Er is (bijna) zeker een actie die gebeurd moet worden
	Zeker

	' Er is een actie die normaal gedaan moet worden, maar we zijn niet zeker
	Voorstel

	' De boeking stemt niet overeen met de factuur, of we kunnen het niet bewijzen
	Geen

	' Er is reeds een betaling geboekt voor (een gedeelte van) de post
	AlGedaan

	' Andere namen voor dezelfde zekerheid
	Gegarandeerd = Zeker
	StrikteMatch = Zeker
	ZekereFactuur = Zeker
	ZelfKiezen = Geen
	NaTeKijken = Geen
	Geboekt = AlGedaan
End Enum
End Namespace
