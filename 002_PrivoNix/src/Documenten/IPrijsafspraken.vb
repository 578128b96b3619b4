' Price agreements are identified by a string nummer and linked to relations by integer relatieId.
Namespace Documenten
Public Interface IPrijsafspraken

	Function AanAsync() As Task(Of Boolean)

	Function LijstAsync(tekst As String) As Task(Of List(Of PrijsafspraakKort))

	Function HaalAsync(nummer As String) As Task(Of Prijsafspraak)

	Function NummerVoorKlantAsync(relatieId As Integer) As Task(Of String)

	Function NieuwAsync(relatieId As Integer) As Task(Of Prijsafspraak)

	''' <summary>
	''' Saving returns a DocumentResultaat, whereas deleting and the koppel methods return a String.
	''' </summary>
	Function BewaarAsync(afspraak As Prijsafspraak) As Task(Of DocumentResultaat)

	Function VerwijderAsync(nummer As String) As Task(Of String)

	''' <summary>
	''' KlantKoppelenAsync and KlantLosmakenAsync share one signature and both return a String.
	''' </summary>
	Function KlantKoppelenAsync(nummer As String, relatieId As Integer) As Task(Of String)

	Function KlantLosmakenAsync(nummer As String, relatieId As Integer) As Task(Of String)

	' De prijzen van een afspraak bijwerken, of enkel tonen wat er zou wijzigen
	Function PrijzenBijwerkenAsync(nummer As String, uitvoeren As Boolean) As Task(Of List(Of PrijsafspraakWijziging))

End Interface
End Namespace
