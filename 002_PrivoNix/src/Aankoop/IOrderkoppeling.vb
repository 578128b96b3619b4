' The supplier order-link contract keeps a Leverancierskoppeling per leverancier id, with list,
' fetch, save and delete calls. It exports a bestelbon as UBL or CSV text. It also handles
' confirmations: a file's bytes are read into a Leveranciersbevestiging, compared with the bon
' into rows, processed, and kept in a history.
Namespace Aankoop
Public Interface IOrderkoppeling

    ' Koppelingen
    Function KoppelingenAsync() As Task(Of List(Of Leverancierskoppeling))
    Function KoppelingAsync(leverancierId As Integer) As Task(Of Leverancierskoppeling)
    Function BewaarKoppelingAsync(k As Leverancierskoppeling) As Task
    Function VerwijderKoppelingAsync(leverancierId As Integer) As Task

    ' Uitgaand
    Function UblOrderAsync(nummer As String) As Task(Of String)
    Function CsvAsync(nummer As String) As Task(Of String)

    ' Bevestigingen
    Function LeesAsync(inhoud As Byte(), bestandsnaam As String) As Task(Of Leveranciersbevestiging)
    Function VergelijkAsync(nummer As String, b As Leveranciersbevestiging) As Task(Of List(Of BevestigingRij))
    ''' <summary>
    ''' Takes the Leveranciersbevestiging, the BevestigingRij rows from VergelijkAsync and the raw
    ''' inhoud bytes together.
    ''' </summary>
    Function VerwerkAsync(nummer As String, b As Leveranciersbevestiging, rijen As IEnumerable(Of BevestigingRij), inhoud As Byte()) As Task(Of String)
    Function HistoriekAsync(nummer As String, Optional maximum As Integer = 200) As Task(Of List(Of BevestigingHistoriek))
    Function BestandAsync(id As Integer) As Task(Of (String, Byte()))
End Interface
End Namespace
