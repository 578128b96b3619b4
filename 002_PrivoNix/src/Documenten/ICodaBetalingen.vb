Namespace Documenten
''' <summary>
''' Bank movements are identified by string keys. GedaanAsync returns the subset of the given keys
''' already handled. BoekAsync pairs each proposal with a result text. LaatsteInlezingAsync is
''' nullable.
''' </summary>
Public Interface ICodaBetalingen

	' De open klant- en leveranciersfacturen opvragen
	Function OpenFacturenAsync() As Task(Of List(Of OpenFactuur))

	' Die codabewegingen opvragen waarvoor we reeds een betaling hebben uitgevoerd.
	' Geeft alle codabewegingen in deze lijst die reeds gedaan zijn
	Function GedaanAsync(sleutels As IEnumerable(Of String)) As Task(Of HashSet(Of String))

	' De voorgestelde betalingen boeken
	Function BoekAsync(voorstellen As IEnumerable(Of CodaVoorstel)) As Task(Of List(Of (CodaVoorstel, String)))

	' Deze codabewegingen negeren
	Function NegeerAsync(bewegingen As IEnumerable(Of CodaBeweging)) As Task

	' De map met de coda's opvragen
	Function MapAsync() As Task(Of String)

	' De map met de coda's bewaren
	Function BewaarMapAsync(map As String) As Task

	' Laatste keer dat we een coda hebben ingelezen
	Function LaatsteInlezingAsync() As Task(Of Date?)

End Interface
End Namespace
