Imports System.Threading

Namespace Documenten
''' <summary>
''' The three search calls share the same optional arguments: a cancellation token, a Prijsbepaling
''' that is Nothing when omitted, and language 0 when omitted. Each also takes a maximum row count.
''' LijnInfoAsync and PrijzenAsync are keyed by article id, and LijnInfoAsync holds a name and
''' description pair only for ids that exist. PrijzenAsync without an agreement asks for prices
''' outside any agreement.
''' </summary>
Public Interface IArtikelen

	' Een artikel opzoeken en zijn eigenschappen opvragen
	Function LijndetailAsync(id As Integer) As Task(Of Artikel)

	' Enkel de keuzes nodig voor de lijndetail opvragen
	Function LijnKeuzesAsync() As Task(Of LijnKeuzes)

	' Korte artikelinfo (naam, omschrijving) van een lijst van artikelen die bestaan
	Function LijnInfoAsync(ids As IEnumerable(Of Integer)) As Task(Of Dictionary(Of Integer, (String, String)))

	' Artikelen per snelcode zoeken
	Function ZoekSnelAsync(tekst As String, relatieId As Integer,
						   maximum As Integer, Optional annuleer As CancellationToken = Nothing,
						   Optional prijsbepaling As Prijsbepaling = Nothing, Optional taal As Integer = 0) As Task(Of List(Of Artikel))

	' Artikelen per woord in de omschrijving zoeken
	Function ZoekInOmschrijvingAsync(tekst As String, relatieId As Integer,
									 maximum As Integer, Optional annuleer As CancellationToken = Nothing,
									 Optional prijsbepaling As Prijsbepaling = Nothing, Optional taal As Integer = 0) As Task(Of List(Of Artikel))

	' Artikelen van één catalogus opvragen
	Function BibliotheekAsync(catalogusId As Integer, groepId As Integer,
							  tekst As String, relatieId As Integer, maximum As Integer, inOmschrijving As Boolean,
							  Optional annuleer As CancellationToken = Nothing,
							  Optional prijsbepaling As Prijsbepaling = Nothing, Optional taal As Integer = 0) As Task(Of List(Of Artikel))

	' Prijzen van artikelen opvragen per prijsafspraak (of niet)
	Function PrijzenAsync(ids As IEnumerable(Of Integer), Optional afspraak As String = "") As Task(Of Dictionary(Of Integer, ArtikelPrijzen))

	' De standaard prijsbepaling van artikelprijzen voor een relatie
	Function StandaardPrijsbepalingAsync(relatieId As Integer, Optional projectId As String = "") As Task(Of Prijsbepaling)

	' Alle eenheden uit de artikeldatabase
	Function EenhedenAsync() As Task(Of List(Of Eenheidvertaling))

End Interface
End Namespace
