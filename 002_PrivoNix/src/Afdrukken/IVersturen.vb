' The mail-sending contract gives a MailBericht proposal per document, marks a document as sent,
' and manages mail templates. Templates are keyed by soort, taal and bedrijf, where bedrijf
' defaults to 0.
Namespace Afdrukken
Public Interface IVersturen
    Function VoorstelAsync(soort As Afdrukken.DocumentSoort, nummer As String) As Task(Of MailBericht)
    Function AlsVerstuurdAsync(soort As Afdrukken.DocumentSoort, nummer As String) As Task
    Function SjabloonAsync(soort As DocumentSoort, taal As Integer, Optional bedrijf As Integer = 0) As Task(Of MailSjabloon)
    Function BewaarSjabloonAsync(s As MailSjabloon) As Task
    ''' <summary>
    ''' Takes the same soort, taal and bedrijf keys as SjabloonAsync.
    ''' </summary>
    Function SjabloonTerugAsync(soort As DocumentSoort, taal As Integer, Optional bedrijf As Integer = 0) As Task
    Function MailBedrijvenAsync() As Task(Of List(Of MailBedrijf))
    Function BewaarAfzenderAsync(bedrijf As Integer, afzender As String) As Task
End Interface
End Namespace
