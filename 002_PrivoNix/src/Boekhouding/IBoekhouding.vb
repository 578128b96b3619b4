Imports System.Threading

Namespace Boekhouding
''' <summary>
''' The link to an accounting package is kept per company: most calls take the company number, and
''' the long-running ones take a cancellation token that defaults to none. TestAsync and
''' KoppelRelatieAsync give their outcome as text, with an empty string for success. DoorboekenAsync
''' and BinnenhalenAsync report progress as text lines and return one result per item.
''' NietDoorgeboektAsync and DoorgeboektAsync take no company number, only document keys.
''' AankoopPdfAsync returns Nothing rather than an empty array when there is no pdf. LogboekAsync
''' caps the rows at 500 unless max is given.
''' </summary>
Public Interface IBoekhouding

	' Technische beschrijving van beschikbare pakketten
	Function PakkettenAsync() As Task(Of List(Of PakketBeschrijving))

	' Geldige en ongeldige bestaande koppelingen die we reeds hebben aangemaakt
	Function KoppelingenAsync() As Task(Of List(Of BoekhoudKoppeling))

	' Een bestaande of nieuwe koppeling bewaren, samen met de geheime instellingen
	Function BewaarKoppelingAsync(k As BoekhoudKoppeling, geheimen As IDictionary(Of String, String)) As Task

	' Test of de koppeling werkt en geeft "" of de foutmelding terug
	Function TestAsync(bedrijf As Integer, Optional annuleer As CancellationToken = Nothing) As Task(Of String)

	' Verkoopdagboek lezen van de administratie
	Function VerkoopAsync(bedrijf As Integer, van As Date, tot As Date,
						  ookDoorgeboekt As Boolean, Optional annuleer As CancellationToken = Nothing) As Task(Of List(Of VerkoopRij))

	' Een reeks verkoopdocumenten doorboeken naar het verkoopboek. Het resultaat bestaat
	' uit een bericht per (gelukte of mislukte) boeking
	Function DoorboekenAsync(bedrijf As Integer, documenten As IList(Of Documentsleutel),
							 voortgang As IProgress(Of String), Optional annuleer As CancellationToken = Nothing) As Task(Of List(Of BoekhoudResultaat))

	' De doorboekings-status opnieuw op niet doorgeboekt zetten
	Function NietDoorgeboektAsync(documenten As IList(Of Documentsleutel)) As Task

	' De doorboekings-status op doorgeboekt zetten
	Function DoorgeboektAsync(documenten As IList(Of Documentsleutel)) As Task

	' Afwijkingen nagaan tussen de verkoop in onze database en in de boekhouding
	Function VergelijkVerkoopAsync(bedrijf As Integer, van As Date, tot As Date,
								   Optional annuleer As CancellationToken = Nothing) As Task(Of List(Of VergelijkRij))

	' Lees de relaties uit het boekhoudpakket
	Function RelatiesAsync(bedrijf As Integer, Optional annuleer As CancellationToken = Nothing) As Task(Of List(Of PakketRelatie))

	' Koppel een relatie van ons programma met de code zoals die gebruikt is in
	' het boekhoudpakket. Geeft "" of de foutmelding als er iets foutgelopen is
	Function KoppelRelatieAsync(bedrijf As Integer, relatieId As Integer, code As String) As Task(Of String)

	' Alle aankopen vanaf een datum uit het boekhoudpakket
	Function AankopenAsync(bedrijf As Integer, vanaf As Date, Optional annuleer As CancellationToken = Nothing) As Task(Of List(Of PakketAankoop))

	' Haal de pdf van een boekhoudkundige aankoop op. Geeft Nothing als niet gevonden of de pdf niet aanwezig is
	Function AankoopPdfAsync(bedrijf As Integer, externId As String, Optional annuleer As CancellationToken = Nothing) As Task(Of Byte())

	' Een reeks aankopen binnenhalen in ons programma
	Function BinnenhalenAsync(bedrijf As Integer, aankopen As IList(Of PakketAankoop),
							  voortgang As IProgress(Of String), Optional annuleer As CancellationToken = Nothing) As Task(Of List(Of BoekhoudResultaat))

	' Openstaande posten uit het boekhoudpakket
	Function OpenstaandAsync(bedrijf As Integer, Optional annuleer As CancellationToken = Nothing) As Task(Of List(Of PakketOpenPost))

	' De logregels van een koppeling, hoogstens max regels
	Function LogboekAsync(bedrijf As Integer, Optional max As Integer = 500) As Task(Of List(Of BoekhoudLogRegel))

	' De volledige log van een rij van het Logboek
	Function LogInhoudAsync(id As Long) As Task(Of String)

End Interface
End Namespace
