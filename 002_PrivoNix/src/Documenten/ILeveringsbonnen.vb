' Delivery-note operations keyed by a string nummer: overview, search, load, create for a
' relation, save and conversion towards a project. ZoekAsync and FilterKeuzesAsync take the same
' tekst, BonFilter and Lijstfilter, so a list and its filter choices can be built from one set of
' criteria.
Imports System.Threading
Imports PrivoNix.Lijsten

Namespace Documenten
Public Interface ILeveringsbonnen

	Function OverzichtAsync(oudNaDagen As Integer) As Task(Of LeveringsbonOverzicht)

	' Leveringsbonnen zoeken
	Function ZoekAsync(tekst As String, filter As BonFilter, maximum As Integer,
					   Optional annuleer As CancellationToken = Nothing, Optional extra As Lijstfilter = Nothing) As Task(Of List(Of LeveringsbonKort))

	Function FilterKeuzesAsync(tekst As String, filter As BonFilter, extra As Lijstfilter,
							   Optional annuleer As CancellationToken = Nothing) As Task(Of List(Of FilterKeuze))

	Function KeuzelijstenAsync() As Task(Of LeveringsbonKeuzelijsten)

	Function OpenVoorKlantAsync(relatieId As Integer) As Task(Of List(Of LeveringsbonKort))

	Function HaalAsync(nummer As String) As Task(Of Leveringsbon)

	Function NieuwAsync(relatieId As Integer) As Task(Of Leveringsbon)

	''' <summary>
	''' Same signature and WerkbonNaarProject result as NaarProjectAsync below.
	''' </summary>
	Function NaarProjectVoorbeeldAsync(nummer As String) As Task(Of WerkbonNaarProject)

	Function NaarProjectAsync(nummer As String) As Task(Of WerkbonNaarProject)

	Function AfleveradressenAsync(relatieId As Integer) As Task(Of List(Of Afleveradres))

	Function BewaarAsync(bon As Leveringsbon) As Task(Of DocumentResultaat)

End Interface
End Namespace
