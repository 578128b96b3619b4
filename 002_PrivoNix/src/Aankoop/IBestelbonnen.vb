' The purchase-order service contract works with bestelbonnen keyed by a String nummer rather than
' an Integer id. It covers list search and filter choices, the fiche, and receiving goods towards
' a project or stock as chosen by OntvangstNaar. It also covers delivery to a customer with a
' preview step, creating, saving and deleting bons, helper lookups and order history. The
' price-request operations come from the inherited interface.
Imports PrivoNix.Lijsten
Imports PrivoNix.Relaties

Namespace Aankoop
''' <summary>
''' Inheriting IPrijsaanvragen means every implementation also serves price requests, which take a
''' bestelbon String as well.
''' </summary>
Public Interface IBestelbonnen
    Inherits IPrijsaanvragen

    ' Lijst
    Function ZoekAsync(zoek As String, filter As BestelbonFilter, max As Integer, Optional annuleer As Threading.CancellationToken = Nothing, Optional extra As Lijstfilter = Nothing) As Task(Of List(Of BestelbonKort))
    ''' <summary>
    ''' Takes ZoekAsync's zoek, filter and extra arguments without max, so choices are built from
    ''' the same search.
    ''' </summary>
    Function FilterKeuzesAsync(zoek As String, filter As BestelbonFilter, extra As Lijstfilter, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of FilterKeuze))
    Function OverzichtAsync() As Task(Of BestelbonOverzicht)

    ' Fiche
    Function HaalAsync(nummer As String) As Task(Of Bestelbon)

    ' Ontvangst (leverancier -> magazijn/project)
    Function OntvangAsync(nummer As String, lijnen As IEnumerable(Of Ontvangst), naar As OntvangstNaar) As Task(Of (Integer, String))

    ' Levering aan klant
    Function NaarKlantVoorbeeldAsync(nummer As String) As Task(Of BestelbonNaarKlant)
    ''' <summary>
    ''' Returns no value, unlike the other writes here. It takes the same nummer that
    ''' NaarKlantVoorbeeldAsync previews.
    ''' </summary>
    Function GeleverdAanKlantAsync(nummer As String, bon As String, lijnen As IEnumerable(Of (SeqNr As Integer, Leverfactor As Double))) As Task

    ' Bewaren
    Function NieuwAsync(leverancierId As Integer) As Task(Of Bestelbon)
    ''' <summary>
    ''' NieuwAsync only starts a bon for a leverancier; it is stored through this call, whose result
    ''' is a pair of Strings.
    ''' </summary>
    Function BewaarAsync(b As Bestelbon) As Task(Of (String, String))
    ''' <summary>
    ''' Returns a String, like the other writes here that report a message.
    ''' </summary>
    Function VerwijderAsync(nummer As String) As Task(Of String)

    ' Hulplijsten
    Function ZoekArtikelSnelAsync(tekst As String, leverancierId As Integer, maximum As Integer, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of BestelArtikel))
    ''' <summary>
    ''' Same signature as ZoekArtikelSnelAsync, so a caller can swap one search for the other with
    ''' identical arguments and cancellation.
    ''' </summary>
    Function ZoekArtikelTraagAsync(tekst As String, leverancierId As Integer, maximum As Integer, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of BestelArtikel))
    Function ZoekProjectenAsync(tekst As String, maximum As Integer, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of BestelProject))
    Function LeveradresAsync(projectId As String) As Task(Of String)
    Function StatussenAsync() As Task(Of List(Of Keuze))
    Function RechtenAsync() As Task(Of BestelRechten)
    ''' <summary>
    ''' Takes the same nummer as HaalAsync and returns a String.
    ''' </summary>
    Function AfdrukControleAsync(nummer As String) As Task(Of String)

    ' Historiek
    Function HistoriekAsync(filter As BestelHistoriekFilter, max As Integer, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of BestelHistoriekLijn))
End Interface
End Namespace
