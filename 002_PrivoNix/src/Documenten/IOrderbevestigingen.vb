' Order-confirmation operations keyed by a string nummer, plus steps that start from an offerte
' id. Search and filter choices share tekst, OrderbevestigingFilter and Lijstfilter, and
' KeuzelijstenAsync reuses the LeveringsbonKeuzelijsten type of ILeveringsbonnen. Several methods
' pair a preview or list with an action, such as VoorbeeldUitOfferteAsync with UitOfferteAsync and
' TeBestellenAsync with MarkeerBesteldAsync.
Imports System.Threading
Imports PrivoNix.Lijsten

Namespace Documenten
Public Interface IOrderbevestigingen

	' Orderbevestigingen zoeken
	Function ZoekAsync(tekst As String, filter As OrderbevestigingFilter, maximum As Integer,
					   Optional annuleer As CancellationToken = Nothing, Optional extra As Lijstfilter = Nothing) As Task(Of List(Of OrderbevestigingKort))

	Function FilterKeuzesAsync(tekst As String, filter As OrderbevestigingFilter, extra As Lijstfilter,
							   Optional annuleer As CancellationToken = Nothing) As Task(Of List(Of FilterKeuze))

	Function KeuzelijstenAsync() As Task(Of LeveringsbonKeuzelijsten)

	Function HaalAsync(nummer As String) As Task(Of Orderbevestiging)

	Function NieuwAsync(relatieId As Integer) As Task(Of Orderbevestiging)

	Function BewaarAsync(order As Orderbevestiging) As Task(Of DocumentResultaat)

	Function VoorbeeldUitOfferteAsync(offerteId As String) As Task(Of DoorboekVoorbeeld)

	''' <summary>
	''' Takes DoorboekOpties, the same options type UitVerkoopofferteAsync uses, and returns an
	''' OrderResultaat.
	''' </summary>
	Function UitOfferteAsync(offerteId As String, opties As DoorboekOpties) As Task(Of OrderResultaat)

	Function OfferteLijnenAsync(offerteId As String, perTitel As Boolean, artikelnr As Boolean) As Task(Of OfferteDocumentLijnen)

	Function OfferteDoorgeboektAsync(offerteId As String, posten As IEnumerable(Of Integer), doel As Integer, nummer As String) As Task

	Function UitVerkoopofferteAsync(nummer As String, opties As DoorboekOpties) As Task(Of OrderResultaat)

	Function UitOrderbevestigingAsync(nummer As String) As Task(Of OrderResultaat)

	Function TeBestellenAsync(nummer As String) As Task(Of List(Of TeBestellenLijn))

	''' <summary>
	''' Each tuple gives a line Volgnr and a Double Aantal, so quantities need not be whole;
	''' MarkeerGeleverdAsync takes the same shape.
	''' </summary>
	Function MarkeerBesteldAsync(nummer As String, bestelbon As String, lijnen As IEnumerable(Of (Volgnr As Integer, Aantal As Double))) As Task

	Function TeLeverenAsync(nummer As String) As Task(Of List(Of TeLeverenLijn))

	Function MarkeerGeleverdAsync(nummer As String, bon As String, lijnen As IEnumerable(Of (Volgnr As Integer, Aantal As Double))) As Task

	''' <summary>
	''' The result is a tuple of an Integer, a list of strings and a String; enkelVrij defaults to
	''' False.
	''' </summary>
	Function ReserverenAsync(nummer As String, Optional enkelVrij As Boolean = False) As Task(Of (Integer, List(Of String), String))

	Function GoedkeurPlanAsync(offerteId As String) As Task(Of GoedkeurPlan)

	Function DossierVoorOfferteAsync(offerteId As String, maken As Boolean) As Task(Of (String, String))

	Function OfferteGoedkeurenAsync(offerteId As String) As Task

	Function VrijgevenAsync(nummer As String) As Task(Of Integer)

End Interface
End Namespace
