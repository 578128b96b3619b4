' The house-style contract is keyed mostly by a soort String, though preview, field, check and
' choice calls take a DocumentSoort. It reads, saves and removes styles, and previews and
' validates them against a document number. It keeps a version history per soort that can be
' fetched back by id.
Imports PrivoNix.Documenten

Namespace Afdrukken
Public Interface IHuisstijlen

    ' Bewerken

    Function LeesAsync(soort As String) As Task(Of Huisstijl)
    ''' <summary>
    ''' Pairs with LeesAsync on the same soort key.
    ''' </summary>
    Function BewaarAsync(soort As String, stijl As Huisstijl) As Task
    Function EigenBedrijvenAsync(soort As String) As Task(Of List(Of Integer))
    Function VerwijderAsync(soort As String) As Task
    Function BedrijfAsync(bedrijfId As Integer) As Task(Of LayoutBedrijfKeuze)
    Function BewaarBicAsync(iban As String, bic As String) As Task
    Function VoorbeeldNummerAsync(soort As String) As Task(Of String)
    ''' <summary>
    ''' metPdf defaults to False, so a PDF is only asked for explicitly.
    ''' </summary>
    Function VoorbeeldAsync(soort As Afdrukken.DocumentSoort, nummer As String, stijl As Huisstijl, Optional metPdf As Boolean = False) As Task(Of LayoutVoorbeeld)
    ''' <summary>
    ''' The only synchronous member here; it returns the template String directly rather than a
    ''' Task.
    ''' </summary>
    Function StandaardSjabloon(soort As String) As String
    ''' <summary>
    ''' Returns a named tuple of the chosen Huisstijl and a Personaliseren flag.
    ''' </summary>
    Function KiesAsync(soort As Afdrukken.DocumentSoort, sleutel As String, nummer As String) As Task(Of (Huisstijl As Huisstijl, Personaliseren As Boolean))
    Function BetaalcodeAsync(nummer As String) As Task(Of String)

    ' Validatie

    Function VeldenAsync(soort As Afdrukken.DocumentSoort, nummer As String, stijl As Huisstijl) As Task(Of List(Of LayoutVeld))
    ''' <summary>
    ''' bedrijfId defaults to -1, as in RecenteDocumentenAsync.
    ''' </summary>
    Function ControleerAsync(soort As Afdrukken.DocumentSoort, stijl As Huisstijl, Optional bedrijfId As Integer = -1) As Task(Of List(Of String))

    ' Historiek

    Function HistoriekAsync(soort As String) As Task(Of List(Of LayoutVersie))
    Function VersieAsync(id As Integer) As Task(Of Huisstijl)
    Function BedrijvenAsync() As Task(Of List(Of LayoutBedrijfKeuze))
    Function RecenteDocumentenAsync(soort As String, aantal As Integer, Optional bedrijfId As Integer = -1) As Task(Of List(Of LayoutDocumentKeuze))
End Interface
End Namespace
