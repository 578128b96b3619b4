Namespace Boekhouding
''' <summary>
''' Each member is a distinct power of two, so a package's abilities combine with Or and are tested
''' with And. Geen is the empty set, 0.
''' </summary>
<Flags>
Public Enum Mogelijkheden

	' Geen ondersteuning
	Geen = 0

	' De verkoopdocumenten (facturen en creditnota) van onze documenten in deze
	' koppeling kunnen aan dit pakket doorgegeven worden.
	Verkoop = 1

	' De relaties en contactpersonen kunnen bekeken worden met de API
	Relaties = 2

	' Relaties en contactpersonen vanuit ons programma kunnen aan dit pakket doorgegeven worden
	RelatiesSturen = 4

	' Aankopen kunnen uit dit pakket opgevraagd worden
	Aankopen = 8

	' Aankopen kunnen binnengehaald worden
	AankopenBinnenhalen = 16

	' Openstaande facturen en hun betaalstatus opvragen bij dit pakket
	Openstaand = 32

	' Verkopen staan ook in de verkoopmodule van het pakket zelf, niet enkel in de boekhouding
	VerkoopInPakket = 64

	' Vergelijken met wat in het pakket staat: de verkoopfacturen uit het pakket terug lezen, zoals Openstaand
	Vergelijken = Openstaand
	Binnenhalen = AankopenBinnenhalen
	' Aankopen uit het pakket in TALTENIX zetten: Exact's beschrijving zegt dat met Aankopen
	AankoopVaPakket = Aankopen
	VerkoopAankopen = Verkoop Or Relaties Or Aankopen Or AankopenBinnenhalen
End Enum
End Namespace
