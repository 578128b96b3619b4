Namespace Documenten
''' <summary>
''' The source document kind passed to the automatic saving in IDocumentmappen.
''' </summary>
Public Enum Bewaarbron

	''' <summary>
	''' Implicit values start at 0 here and rise by one, ending with Orderbevestiging at 6.
	''' </summary>
	GroteOfferte
	Verkoopofferte
	Factuur
	Bestelbon
	Werkbon
	Leveringsbon
	Orderbevestiging

	''' <summary>
	''' Klant takes 7. Each later member reuses one of the values above, so aliases compare equal
	''' and ToString may return either name.
	''' </summary>
	Klant
	Bestelling = Bestelbon
	Onderhoud = Leveringsbon
	Project = GroteOfferte
	Offerte = GroteOfferte
	Verkoopoffertes = Verkoopofferte
	Verkoopfacturen = Factuur
	VerstuurdeFactuur = Factuur
	Klantbestellingen = Orderbevestiging
	VerstuurdeOrderbevestiging = Orderbevestiging
	VerstuurdeBestelbon = Bestelbon
	''' <summary>
	''' This member equals Verkoopofferte, not Bestelbon.
	''' </summary>
	VerstuurdeBestelbonVerkoop = Verkoopofferte
	VerstuurdeWerkbon = Werkbon
	VerstuurdeLeveringsbon = Leveringsbon
	Inkooporder = Bestelbon
	VerstuurdeOrderbevestigingIntracursus = Orderbevestiging
End Enum
End Namespace
