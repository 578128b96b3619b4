Namespace Documenten
''' <summary>
''' Reminders work per invoice, passed as number and FactuurSoort pairs, because one number alone
''' does not pick an invoice or a credit note.
''' </summary>
Public Interface IAanmaningen

	' Instellingen voor de automatische aanmaning en verzending
	Function AutomatischAsync() As Task(Of AanmaningAutomatisch)

	' De instellingen voor automatische aanmaningen bewaren
	Function BewaarAutomatischAsync(i As AanmaningAutomatisch) As Task

	' Meld dat de lijst van automatische aanmaningen is uitgevoerd, en op deze dag
	Function AutomatischUitgevoerdAsync(nu As Date) As Task

	' Alle openstaande aanmaningen per klant
	Function LijstAsync() As Task(Of List(Of AanmaningKlant))

	' De instellingen van de aanmaningen
	Function InstellingenAsync() As Task(Of AanmaningInstellingen)

	''' <summary>
	''' Stores the settings that InstellingenAsync reads back.
	''' </summary>
	Function BewaarInstellingenAsync(i As AanmaningInstellingen) As Task

	' De facturen als verstuurd beschouwen op dit niveau
	Function VerstuurdAsync(facturen As IEnumerable(Of (Nummer As String, Soort As FactuurSoort)), niveau As Integer) As Task

End Interface
End Namespace
