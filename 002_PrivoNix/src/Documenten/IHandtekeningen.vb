' Signature requests are made for a document given by DocumentSoort, nummer and pdf bytes,
' returned as Handtekeningaanvraag objects, and afterwards handled by integer id.
Namespace Documenten
Public Interface IHandtekeningen

	' Tekst "" als de dienst klaar is
	Function KlaarAsync() As Task(Of String)

	' Een handtekening aanvragen voor een document
	Function AanvragenAsync(soort As PrivoNix.Afdrukken.DocumentSoort, nummer As String, pdf As Byte(), titel As String,
							bedrijf As String, klant As String, email As String, taal As String, dagen As Integer) As Task(Of Handtekeningaanvraag)

	''' <summary>
	''' Returns a list of requests for one document given by soort and nummer.
	''' </summary>
	Function VanDocumentAsync(soort As PrivoNix.Afdrukken.DocumentSoort, nummer As String) As Task(Of List(Of Handtekeningaanvraag))

	Function TeVerwerkenAsync() As Task(Of List(Of Handtekeningaanvraag))

	Function VernieuwAsync() As Task(Of Integer)

	Function IntrekkenAsync(id As Integer) As Task

	Function AlsVerwerktAsync(id As Integer) As Task

	' De getekende pdf ophalen
	Function GetekendePdfAsync(id As Integer) As Task(Of Byte())

End Interface
End Namespace
