Namespace Peppol

    ''' <summary>De elektronische facturatie via Peppol: controle van de ontvanger, het versturen,
    ''' het opvolgen van de status en de uitlegbrieven bij mislukte leveringen.</summary>
    Public Interface IPeppol

        ''' <summary>Controleren of alles in orde is om een elektronische factuur op te maken.</summary>
        ''' <returns>Alarmtekst — leeg als alles klaar is. Na opmaken van de factuur kan 'VerstuurAsync' aangeroepen worden.</returns>
        Function KlaarAsync(Optional facturatiebedrijf As Integer = 0) As Task(Of String)

        ''' <summary>De toestand van een document bij Peppol opvragen.</summary>
        ''' <param name="nummer">Factuurnummer (dus zonder spatie tussen soortletter en nummer), offertenummer of werkbonnummer.</param>
        ''' <param name="type">Het type document.</param>
        Function StatusAsync(nummer As String, type As Integer) As Task(Of PeppolStatus)

        ''' <summary>De Peppol-gegevens van de ontvanger opvragen.</summary>
        Function OntvangerAsync(relatieId As Integer) As Task(Of PeppolOntvanger)

        ''' <summary>Factuur of offerte versturen</summary>
        ''' <param name="nummer">Factuurnummer (dus zonder spatie tussen soortletter en nummer) of offertenummer.</param>
        ''' <param name="type">Het type document.</param>
        ''' <param name="pdfPad">Pad naar het pdf-bestand van het document.</param>
        Function VerstuurAsync(nummer As String, type As Integer, pdfPad As String) As Task(Of PeppolResultaat)

        ''' <summary>De status van een verstuurd document vernieuwen.</summary>
        ''' <param name="nummer">Factuurnummer (dus zonder spatie tussen soortletter en nummer) of offertenummer.</param>
        ''' <param name="type">Het type document.</param>
        Function VernieuwAsync(nummer As String, type As Integer) As Task(Of PeppolResultaat)

        ''' <summary>De status van alle onderweg zijnde documenten vernieuwen.</summary>
        ''' <returns>Aantal afgeleverd en aantal in fout</returns>
        Function VernieuwAllesAsync(Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of (Afgeleverd As Integer, Fout As Integer))

        ''' <summary>De uitlegbrief bij een niet gelukte levering van een factuur/offerte aanmaken.</summary>
        ''' <returns>Het pad naar de uitlegbrief.</returns>
        ''' <param name="nummer">Factuurnummer (dus zonder spatie tussen soortletter en nummer) of offertenummer.</param>
        ''' <param name="type">Het type document.</param>
        ''' <param name="taal">Als 0 wordt de taal gekozen volgens het document zelf.</param>
        Function UitlegAsync(nummer As String, type As Integer, taal As Integer) As Task(Of String)

        ''' <summary>Een document vrijgeven om opnieuw naar Peppol door te sturen.</summary>
        Function VrijgevenAsync(nummer As String, type As Integer) As Task

    End Interface

    ''' <summary>Toestand van een document bij Peppol.</summary>
    Public Enum PeppolToestand
        ''' <summary>
        ''' Niet is 0, the default of the enum, so an unset toestand reads as Niet.
        ''' </summary>
        Niet = 0
        ''' <summary>
        ''' Onderweg is the state between Niet and the two end states. Per its summary,
        ''' VernieuwAllesAsync refreshes the status of all documents that are still on the way.
        ''' </summary>
        Onderweg = 1
        ''' <summary>
        ''' Afgeleverd and Fout are the two outcomes that VernieuwAllesAsync counts in its returned
        ''' tuple.
        ''' </summary>
        Afgeleverd = 2
        ''' <summary>
        ''' The explicit numbers fix the integer value of each state, so reordering the members does
        ''' not change them. Per their summaries, UitlegAsync and VrijgevenAsync deal with
        ''' deliveries that did not succeed.
        ''' </summary>
        Fout = 3
        NietVerstuurd = Niet
        Bezorgd = Afgeleverd
        Geweigerd = Fout
    End Enum

End Namespace
