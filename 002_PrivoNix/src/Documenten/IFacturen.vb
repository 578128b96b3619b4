' Declares the asynchronous invoice operations: searching and filtering lists, loading, creating
' and saving a Factuur, turning bonnen, werkbonnen, orders and project data into invoices, and
' handling payments and credit notes. A single invoice is mostly addressed by its nummer string
' together with a FactuurSoort. The three Doorboeken methods return DoorboekResultaat, while ten
' others return DocumentResultaat.
Imports System.Threading
Imports PrivoNix.Lijsten

Namespace Documenten
''' <summary>
''' Any implementer must also provide BtwControleAsync and BtwOvernemenAsync from IBtwNazicht.
''' </summary>
Public Interface IFacturen : Inherits IBtwNazicht

	' Facturen zoeken
	Function ZoekAsync(tekst As String, filter As FactuurFilter, maximum As Integer,
					   Optional annuleer As CancellationToken = Nothing, Optional extra As Lijstfilter = Nothing) As Task(Of List(Of FactuurKort))

	''' <summary>
	''' Takes the same tekst, filter and extra as ZoekAsync but no maximum, and extra is required
	''' here.
	''' </summary>
	Function FilterKeuzesAsync(tekst As String, filter As FactuurFilter, extra As Lijstfilter,
							   Optional annuleer As CancellationToken = Nothing) As Task(Of List(Of FilterKeuze))

	Function OverzichtAsync() As Task(Of FactuurOverzicht)

	Function KeuzelijstenAsync() As Task(Of FactuurKeuzelijsten)

	' De namen van de extra velden per taal
	Function ExtraVeldNamenAsync(taal As Integer) As Task(Of String())

	Function BewaarExtraVeldNamenAsync(taal As Integer, namen As String()) As Task

	' Een factuur of creditnota ophalen
	Function HaalAsync(nummer As String, soort As FactuurSoort) As Task(Of Factuur)

	' Een nieuwe factuur of creditnota voor een relatie
	Function NieuwAsync(relatieId As Integer, soort As FactuurSoort) As Task(Of Factuur)

	Function BewaarAsync(factuur As Factuur) As Task(Of DocumentResultaat)

	' Bonnen doorboeken naar een factuur
	Function DoorboekenAsync(bonnen As IEnumerable(Of String), facturatiebedrijf As Integer,
							 Optional naarFactuur As String = "") As Task(Of DoorboekResultaat)

	''' <summary>
	''' One-bon form of DoorboekenAsync, with an extra collection of integer lijnen and the same
	''' facturatiebedrijf, naarFactuur and result type.
	''' </summary>
	Function BonDoorboekenAsync(bon As String, lijnen As IEnumerable(Of Integer), facturatiebedrijf As Integer,
								Optional naarFactuur As String = "") As Task(Of DoorboekResultaat)

	Function VorderingFacturerenAsync(projectId As String, nr As Integer) As Task(Of DocumentResultaat)

	Function FacturenplanAsync(projectId As String) As Task(Of Facturenplan)

	''' <summary>
	''' Returns a String, not a DocumentResultaat like the other project invoicing methods.
	''' </summary>
	Function BewaarFacturenplanAsync(plan As Facturenplan) As Task(Of String)

	Function VoorschotFacturerenAsync(projectId As String) As Task(Of DocumentResultaat)

	Function DeelfactuurAsync(projectId As String, volgnr As Integer) As Task(Of DocumentResultaat)

	Function RegieTeFacturerenAsync(projectId As String) As Task(Of List(Of Regierij))

	''' <summary>
	''' Takes Regierij rows of the type RegieTeFacturerenAsync returns, so rows listed there can be
	''' passed back here.
	''' </summary>
	Function RegieFacturerenAsync(projectId As String, rijen As IEnumerable(Of Regierij), opties As RegieFactuurOpties) As Task(Of DocumentResultaat)

	Function WerkbonnenDoorboekenAsync(werkbonnen As IEnumerable(Of String), facturatiebedrijf As Integer,
									   Optional opties As WerkbonFactuurOpties = Nothing, Optional naarFactuur As String = "") As Task(Of DoorboekResultaat)

	''' <summary>
	''' Unlike the three Doorboeken methods this returns a DocumentResultaat; lijnen may be omitted
	''' and is then Nothing.
	''' </summary>
	Function OrderNaarFactuurAsync(order As String, facturatiebedrijf As Integer,
								   Optional lijnen As IEnumerable(Of Integer) = Nothing, Optional naarFactuur As String = "") As Task(Of DocumentResultaat)

	Function OrderTeFacturerenAsync(order As String) As Task(Of Integer)

	Function WerkbonNaarLeveringsbonAsync(werkbon As String, Optional opties As WerkbonFactuurOpties = Nothing,
										  Optional bestaandeBon As String = "") As Task(Of DocumentResultaat)

	''' <summary>
	''' Filters on an integer soort plus relatieId and projectId; OpenDoelenVoorAsync below instead
	''' takes a source given by bronSoort and bron.
	''' </summary>
	Function OpenDoelenAsync(soort As Integer, relatieId As Integer, projectId As String) As Task(Of List(Of Doeldocument))

	Function OpenDoelenVoorAsync(soort As Integer, bronSoort As Integer, bron As String) As Task(Of List(Of Doeldocument))

	' De betalingen van een factuur
	Function BetalingenAsync(nummer As String, soort As FactuurSoort) As Task(Of List(Of Betaling))

	Function BetalingToevoegenAsync(nummer As String, soort As FactuurSoort, betaling As Betaling) As Task(Of DocumentResultaat)

	''' <summary>
	''' Payments are added as a whole Betaling but removed by integer volgnr.
	''' </summary>
	Function BetalingVerwijderenAsync(nummer As String, soort As FactuurSoort, volgnr As Integer) As Task(Of DocumentResultaat)

	Function FactuurDoorgeboektAsync(nummer As String, soort As FactuurSoort, volgnummers As IEnumerable(Of Integer),
									 naar As Integer, document As String) As Task

	' Een creditnota maken voor lijnen van een factuur
	Function CrediterenAsync(factuur As String, volgnummers As IEnumerable(Of Integer)) As Task(Of DocumentResultaat)

End Interface
End Namespace
