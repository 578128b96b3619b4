Namespace Documenten
''' <summary>
''' The source document kind passed to the automatic saving in IDocumentmappen.
''' </summary>
Public Enum Bewaarbron

	GroteOfferte
	Verkoopofferte
	Factuur
	Bestelbon
	Werkbon
	Leveringsbon
	Orderbevestiging

End Enum
End Namespace
