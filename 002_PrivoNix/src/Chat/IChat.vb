Namespace Chat

''' <summary>
''' Stored as a Byte with values starting at 1, so the default 0 matches no conversation kind.
''' </summary>
Public Enum Gesprekssoort As Byte
	Prive = 1
	Groep = 2
	Iedereen = 3
	Kanaal = Iedereen
	BerichtAlleAlleen = Iedereen
End Enum

''' <summary>
''' Every call that acts for a person takes mijnId, and BerichtAsync only returns messages from
''' conversations that person belongs to. BerichtenAsync pages backwards: voorId 0 gives the newest
''' 80, and a later call passes the lowest id seen to get older ones. NieuwAsync pages forwards from
''' naId across all conversations, and LaatsteIdAsync gives the starting point for that. ZoekAsync
''' searches every conversation when gesprekId is left at 0. PriveAsync and IedereenAsync return an
''' existing conversation id when there is one.
''' </summary>
Public Interface IChat

	' Tekst "" als database klaar is met het laden
	Function KlaarAsync() As Task(Of String)

	' De lijst van chatgebruikers opvragen
	Function GebruikersAsync() As Task(Of List(Of ChatGebruiker))

	' De groepen van onze firma
	Function TaltenixGroepenAsync() As Task(Of List(Of ChatTaltenixGroep))

	' De datum van de laatste lezing van een persoon zetten en het aantal
	' ongelezen berichten opvragen en terugsturen
	Function HartslagAsync(mijnId As Integer) As Task(Of Integer)

	' Al mijn gesprekken
	Function GesprekkenAsync(mijnId As Integer) As Task(Of List(Of ChatGesprek))

	' Een gesprek openen
	Function GesprekAsync(id As Integer, mijnId As Integer) As Task(Of ChatGesprek)

	' Nieuw privé gesprek, of bestaand privégesprek terugvinden. Geeft het gesprek Id
	Function PriveAsync(mijnId As Integer, anderId As Integer) As Task(Of Integer)

	' Het bestaan van het iedereengesprek afdwingen of een bestaand iedereengesprek terugvinden. Geeft het gesprek Id
	Function IedereenAsync(mijnId As Integer) As Task(Of Integer)

	' Nieuwe chatgroep toevoegen. Geeft de nieuwe Id
	Function GroepMakenAsync(mijnId As Integer, naam As String, leden As IEnumerable(Of Integer)) As Task(Of Integer)

	' Bestaande chatgroep bewaren. Geeft "" of de foutmelding als iets foutgelopen is
	Function GroepBewarenAsync(gesprekId As Integer, mijnId As Integer,
							   naam As String, leden As IEnumerable(Of Integer), beheerders As IEnumerable(Of Integer)) As Task(Of String)

	' Een chatgroep verlaten
	Function VerlatenAsync(gesprekId As Integer, mijnId As Integer) As Task

	' Stil instellen van een gesprek
	Function StilAsync(gesprekId As Integer, mijnId As Integer, stil As Boolean) As Task

	' De laatste berichten van een gesprek of de oudere berichten voor een id
	Function BerichtenAsync(gesprekId As Integer, mijnId As Integer, Optional voorId As Integer = 0, Optional aantal As Integer = 80) As Task(Of List(Of ChatBericht))

	' Nieuwe berichten in een of meerdere gesprekken na een id
	Function NieuwAsync(mijnId As Integer, naId As Integer) As Task(Of List(Of ChatBericht))

	' De hoogste bericht-Id
	Function LaatsteIdAsync() As Task(Of Integer)

	' Een bericht ophalen in gesprek waar we lid van zijn. Geeft Nothing als niet gevonden
	Function BerichtAsync(id As Integer, mijnId As Integer) As Task(Of ChatBericht)

	' Nieuw chatbericht toevoegen, direct teruggeven met effectieve verzendtijd en Id
	Function VerstuurAsync(gesprekId As Integer, vanId As Integer,
						   tekst As String, bijlage As ChatBijlage, Optional antwoordOp As Integer? = Nothing) As Task(Of ChatBericht)

	' Een bericht met een bestaande bijlage versturen
	Function VerstuurBijlageAsync(gesprekId As Integer, vanId As Integer, bijlageId As Integer) As Task(Of ChatBericht)

	' Bericht bewerken. Geeft "" of de foutboodschap als het mislukt
	Function WijzigAsync(berichtId As Integer, mijnId As Integer, tekst As String) As Task(Of String)

	' Bericht verwijderen. Geeft "" of de foutboodschap als het mislukt
	Function VerwijderAsync(berichtId As Integer, mijnId As Integer) As Task(Of String)

	' Alle berichten van een gesprek als gelezen markeren
	Function GelezenAsync(gesprekId As Integer, mijnId As Integer) As Task

	' Voor een bericht: welke personen het lazen en wanneer
	Function GelezenDoorAsync(berichtId As Integer) As Task(Of List(Of (String, Date?)))

	''' <summary>
	''' Adds a reaction by mijnId to a message, with the emoji passed as a string.
	''' </summary>
	Function ReageerAsync(berichtId As Integer, mijnId As Integer, emoji As String) As Task

	' De bijlage van een bericht
	Function BijlageAsync(id As Integer) As Task(Of ChatBijlage)

	' De meest recent gebruikte gifs ophalen uit onze gifbibliotheek, als een lijst met tuples (Id, beschrijving)
	Function GifBibliotheekAsync(Optional aantal As Integer = 48) As Task(Of List(Of (Integer, String)))

	' Berichten zoeken in de database, optioneel binnen een gesprek
	Function ZoekAsync(mijnId As Integer, tekst As String, Optional gesprekId As Integer = 0) As Task(Of List(Of ChatBericht))

End Interface
End Namespace
