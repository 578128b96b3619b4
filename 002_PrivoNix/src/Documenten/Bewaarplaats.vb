Namespace Documenten
''' <summary>
''' Niet is value 0 and so the default placement.
''' </summary>
Public Enum Bewaarplaats

	Niet

	' Naast een dossier
	Dossier

	' Naast een project
	Project

	' Naast een klant
	Relatie

	Werkbon

	DossierVanDocument
	VerzamelmapVanDocument
	DocumentOfDossier
	DossierVanContact
	VerzamelmapVanContact
	DossierVanProject
	VerzamelmapVanProject
	NietBewaren = Niet
	Geen = Niet
End Enum
End Namespace
