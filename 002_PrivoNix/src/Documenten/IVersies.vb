Imports PrivoNix.Offertes

Namespace Documenten
''' <summary>
''' Versions are kept per document kind and number and picked by a Long id. KanTerugzettenAsync
''' answers with text and TerugzettenAsync with text, while VastleggenAsync answers with a Boolean.
''' </summary>
Public Interface IVersies

	' Vastleggen welke versie nodig is en effectief ook een versie maken
	Function VastleggenAsync(soort As String, nummer As String, bron As String) As Task(Of Boolean)

	' De geldige versies opvragen
	Function LijstAsync(soort As String, nummer As String) As Task(Of List(Of DocumentVersie))

	' Lezen welke lijnen veranderd zijn
	Function VerschilAsync(soort As String, nummer As String, versieId As Long) As Task(Of List(Of VersieVerschil))

	' Kunnen we terugzetten?
	Function KanTerugzettenAsync(soort As String, nummer As String) As Task(Of String)

	' Terugzetten van een document. Geeft "" of de foutboodschap
	Function TerugzettenAsync(soort As String, nummer As String, versieId As Long) As Task(Of String)

	' Van een versie of van de actuele status de lijnen van een offerte inlezen
	Function OfferteLijnenAsync(nummer As String, versieId As Long) As Task(Of List(Of OfferteLijn))

End Interface
End Namespace
