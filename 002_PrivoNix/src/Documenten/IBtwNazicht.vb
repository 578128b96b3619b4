Namespace Documenten
Public Interface IBtwNazicht

	''' <summary>
	''' A number alone does not pick the document, so FactuurSoort is also needed.
	''' </summary>
	Function BtwControleAsync(nummer As String, soort As FactuurSoort) As Task(Of BtwControle)

	' De btw-afwijkingen overnemen, geeft "" of de foutboodschap
	Function BtwOvernemenAsync(nummer As String, soort As FactuurSoort,
							   lijnen As IEnumerable(Of BtwAfwijking)) As Task(Of String)

End Interface
End Namespace
