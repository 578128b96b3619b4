' VoorbeeldAsync returns a ProjectKoppeling for a document and project; KoppelAsync takes the same
' three strings plus an overnemen list.
Namespace Documenten
Public Interface IProjectkoppeling

	Function VoorbeeldAsync(soort As String, nummer As String, projectId As String) As Task(Of ProjectKoppeling)

	Function KoppelAsync(soort As String, nummer As String, projectId As String, overnemen As IEnumerable(Of String)) As Task(Of String)

End Interface
End Namespace
