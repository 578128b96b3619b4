Namespace Documenten

' Nummering van een dossier
Public Enum Dossiernaam
	''' <summary>
	''' Nummer is value 0 and therefore the default numbering.
	''' </summary>
	Nummer
	NummerNaam
	NaamNummer
End Enum
End Namespace
