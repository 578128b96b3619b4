Namespace Documenten
Public Interface IDocumentmappen

	''' <summary>
	''' Reads the storage rules that AutomatischBewarenAsync applies; the next call saves them.
	''' </summary>
	Function BewaarregelsAsync() As Task(Of List(Of Bewaarregel))
	Function BewaarBewaarregelsAsync(regels As IEnumerable(Of Bewaarregel)) As Task

	' Het bestand opnemen in de documentmap volgens de bewaarregels. Geeft "" of de foutboodschap
	Function AutomatischBewarenAsync(sleutel As String, bron As Bewaarbron, nummer As String, bestandsnaam As String, inhoud As Byte()) As Task(Of String)
	''' <summary>
	''' Same input as AutomatischBewarenAsync, but it returns a pair of strings instead of one.
	''' </summary>
	Function AutomatischBewarenMetUitlegAsync(sleutel As String, bron As Bewaarbron, nummer As String, bestandsnaam As String, inhoud As Byte()) As Task(Of (String, String))

	' De instellingen van het bewaren van de mappen
	Function InstellingenAsync() As Task(Of Mapinstellingen)

	' De instellingen bewaren
	Function BewaarInstellingenAsync(i As Mapinstellingen) As Task

	' De map van een record opvragen
	Function MapAsync(soort As Mapsoort, id As String) As Task(Of Recordmap)
	''' <summary>
	''' Creates the record folder, shaped as returned by MapAsync.
	''' </summary>
	Function AanmakenAsync(map As Recordmap) As Task
End Interface
End Namespace
