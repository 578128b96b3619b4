Imports System.Threading

Namespace Dashboards
''' <summary>
''' Boards belong to a user or are shared. Saving and deleting take the user together with whether
''' that user is an administrator, and DatasetsAsync takes the same flag. BI datasets are included
''' unless metBi is False. BerekenAsync leaves out refreshing and heavy tiles unless asked, and
''' BiAsync rereads its state only when opnieuw is True.
''' </summary>
Public Interface IDashboards

	' Dashboardborden opvragen van een gebruiker
	Function BordenAsync(gebruikerId As Integer, Optional annuleer As CancellationToken = Nothing) As Task(Of List(Of DashboardBord))

	' Alle gedeelde borden opvragen
	Function GedeeldeBordenAsync(Optional annuleer As CancellationToken = Nothing) As Task(Of List(Of DashboardBord))

	' Een bord en alle tegels bewaren
	Function BewaarBordAsync(bord As DashboardBord, gebruikerId As Integer,
							 gebruikerNaam As String, isBeheerder As Boolean) As Task(Of DashboardBord)

	' Een bord verwijderen
	Function VerwijderBordAsync(bordId As Integer, gebruikerId As Integer, isBeheerder As Boolean) As Task

	' Dashboard volgen of niet meer volgen
	Function VolgAsync(bordId As Integer, gebruikerId As Integer, volgen As Boolean) As Task

	' De volgorde van een lijst van borden ingeven
	Function VolgordeAsync(gebruikerId As Integer, bordIds As IList(Of Integer)) As Task

	' De beschikbare datasets voor de tegels
	Function DatasetsAsync(isBeheerder As Boolean, Optional metBi As Boolean = True, Optional annuleer As CancellationToken = Nothing) As Task(Of List(Of DashboardDataset))

	' Een tegelinstelling berekenen
	Function BerekenAsync(instelling As TegelInstelling, context As TegelContext, Optional vernieuwen As Boolean = False,
						  Optional ookZwaar As Boolean = False, Optional annuleer As CancellationToken = Nothing) As Task(Of TegelResultaat)

	' De mogelijke waarden opvragen van een veld
	Function WaardenAsync(dataset As String, veld As String,
						  context As TegelContext, Optional annuleer As CancellationToken = Nothing) As Task(Of List(Of String))

	' Staat de BI-optie open en is ervoor de database ingesteld?
	Function BiAsync(Optional opnieuw As Boolean = False) As Task(Of BiToestand)

	' De database voor BI instellen
	Function BewaarBiAsync(database As String) As Task

End Interface
End Namespace
