Namespace Documenten
''' <summary>
''' Stock actions are tied to a document kind and number.
''' </summary>
Public Interface IVoorraad

	' Voorstel van vrijgeven uit voorraad op basis van een document
	Function VoorstelAsync(document As VoorraadDocument, nummer As String) As Task(Of List(Of VoorraadLijn))

	' Vrijgegeven aantallen effectief afboeken uit voorraad
	Function AfboekenAsync(document As VoorraadDocument, nummer As String) As Task(Of (Integer, String))

	' Factuurlijnen toevoegen van voorraadartikelen bij deze factuur
	Function FactuurVoorraadAsync(nummer As String, soort As FactuurSoort, nieuweLijnen As Boolean) As Task(Of (Integer, String))

	''' <summary>
	''' Most calls here return an integer together with a message text.
	''' </summary>
	Function ReserverenAsync(werkbon As String) As Task(Of (Integer, String))
	''' <summary>
	''' bekend lists integer ids; the result is a pair of integers.
	''' </summary>
	Function AutomatischReserverenAsync(werkbon As String, bekend As IEnumerable(Of Integer)) As Task(Of (Integer, Integer))
	Function PicklijstAsync() As Task(Of List(Of PickLijn))
	''' <summary>
	''' Each pick is a string, an integer and a Double quantity.
	''' </summary>
	Function PickenAsync(picks As IEnumerable(Of (Werkbon As String, Volgnr As Integer, Aantal As Double))) As Task(Of (Integer, String))

	''' <summary>
	''' Preview of RestantNaarVoorraadAsync for the same document.
	''' </summary>
	Function RestantVoorstelAsync(document As VoorraadDocument, nummer As String) As Task(Of List(Of RestantLijn))

	' De restanten van een document naar voorraad overbrengen
	Function RestantNaarVoorraadAsync(document As VoorraadDocument, nummer As String) As Task(Of (Integer, String))

End Interface

End Namespace
