Namespace Documenten
''' <summary>
''' A list is returned because a document can have more than one origin.
''' </summary>
Public Interface IDocumentspoor

	' De herkomst van een document opvragen
	Function HerkomstAsync(soort As Integer, nummer As String) As Task(Of List(Of Herkomst))

End Interface

End Namespace
