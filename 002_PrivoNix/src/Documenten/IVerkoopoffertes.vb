' Sales-quote operations keyed by a string nummer or offerte, sharing the search and filter
' pattern and the LeveringsbonKeuzelijsten type of the other document interfaces.
Imports System.Threading
Imports PrivoNix.Lijsten

Namespace Documenten
Public Interface IVerkoopoffertes

	' Verkoopoffertes zoeken
	Function ZoekAsync(tekst As String, filter As OfferteFilter, maximum As Integer,
					   Optional annuleer As CancellationToken = Nothing, Optional extra As Lijstfilter = Nothing) As Task(Of List(Of VerkoopofferteKort))

	Function FilterKeuzesAsync(tekst As String, filter As OfferteFilter, extra As Lijstfilter,
							   Optional annuleer As CancellationToken = Nothing) As Task(Of List(Of FilterKeuze))

	Function OverzichtAsync() As Task(Of OfferteOverzicht)

	Function KeuzelijstenAsync() As Task(Of LeveringsbonKeuzelijsten)

	Function HaalAsync(nummer As String) As Task(Of Verkoopofferte)

	Function NieuwAsync(relatieId As Integer) As Task(Of Verkoopofferte)

	Function BewaarAsync(offerte As Verkoopofferte) As Task(Of DocumentResultaat)

	''' <summary>
	''' TeBestellenAsync returns a WerkbonTeBestellen; BesteldAsync takes the same offerte with a
	''' bestelbon string.
	''' </summary>
	Function TeBestellenAsync(offerte As String) As Task(Of WerkbonTeBestellen)

	Function BesteldAsync(offerte As String, bestelbon As String) As Task

	''' <summary>
	''' OmzettenAsync and MarkeerOmgezetAsync both take an OfferteDoel; the latter takes a document
	''' string instead of facturatiebedrijf and returns no result.
	''' </summary>
	Function OmzettenAsync(offerte As String, naar As OfferteDoel, facturatiebedrijf As Integer) As Task(Of DocumentResultaat)

	Function MarkeerOmgezetAsync(offerte As String, naar As OfferteDoel, document As String) As Task

End Interface
End Namespace
