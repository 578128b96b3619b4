Imports PrivoNix.Projecten

Namespace Onderhoud

''' <summary>De onderhoudscontracten, hun kalender, de beurten en de facturatie ervan.</summary>
Public Interface IOnderhoud

    ''' <summary>Onderhoudscontracten zoeken.</summary>
    ''' <param name="relatieId">Als > 0 enkel de contracten van deze relatie.</param>
    ''' <param name="ookPassief">Ook de passieve contracten meenemen — anders niet.</param>
    Function ZoekAsync(tekst As String, ookPassief As Boolean, Optional relatieId As Integer = 0,
                        Optional annuleer As Threading.CancellationToken = Nothing,
                        Optional maximum As Integer = 3000) As Task(Of List(Of OnderhoudKort))

    ''' <summary>Componenten zoeken op tekst.</summary>
    Function ComponentTreffersAsync(tekst As String, maximum As Integer, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of ComponentTreffer))

    ''' <summary>Overzicht van de contracten.</summary>
    Function OverzichtAsync() As Task(Of OnderhoudOverzicht)

    ''' <summary>De keuzelijsten van het onderhoudscontracten-scherm.</summary>
    Function KeuzesAsync() As Task(Of OnderhoudKeuzes)

    ''' <summary>Een bestaand onderhoudscontract ophalen.</summary>
    Function HaalAsync(id As String) As Task(Of Onderhoudscontract)

    ''' <summary>Een nieuw contract aanmaken bij een relatie.</summary>
    Function NieuwAsync(relatieId As Integer) As Task(Of Onderhoudscontract)

    ''' <summary>Het onderhoudscontract bewaren.</summary>
    Function BewaarAsync(c As Onderhoudscontract) As Task(Of String)

    ''' <summary>De kalender van facturatie of beurten van een contract aanvullen.</summary>
    ''' <returns>Het aantal aangevuld en de eventuele foutmelding.</returns>
    Function KalenderAanvullenAsync(id As String, facturen As Boolean) As Task(Of (Geplaatst As Integer, Fout As String))

    ''' <summary>Geplande facturatie of beurten verwijderen vanaf een bepaald tijdstip.</summary>
    ''' <param name="facturen">True voor de facturatie, false voor de beurten.</param>
    ''' <returns>Het aantal verwijderd.</returns>
    Function VerwijderGeplandAsync(id As String, facturen As Boolean, vanaf As Date) As Task(Of Integer)

    ''' <summary>Alle te factureren contracten tot het gegeven tijdstip.</summary>
    Function TeFacturerenAsync(totEnMet As Date) As Task(Of List(Of OnderhoudFactuur))

    ''' <summary>Facturen aanmaken.</summary>
    Function FacturerenAsync(rijen As IEnumerable(Of (Contract As String, Datum As Date))) As Task(Of OnderhoudFacturatie)

    ''' <summary>Een werkbon maken voor een contract.</summary>
    ''' <param name="beurt">Als er een geplande beurt is waarvoor een werkbon gemaakt moet worden, hier doorgeven.</param>
    ''' <returns>Het nummer van de werkbon, een foutmelding (leeg als het lukte) en het aantal lijnen.</returns>
    Function WerkbonMakenAsync(contractId As String, beurt As Date?, datum As Date,
                            techniekers As IEnumerable(Of Integer),
                            van As TimeSpan?, tot As TimeSpan?) As Task(Of (werkbonNummer As String, Fout As String, Lijnen As Integer))

    ''' <summary>Een beurt losmaken van een geplande werkbon.</summary>
    ''' <param name="beurt">Datum van de beurt.</param>
    Function BeurtLosmakenAsync(contractId As String, beurt As Date) As Task

    ''' <summary>Openstaande onderhoudsbeurten tot het gegeven tijdstip.</summary>
    Function OpenBeurtenAsync(totEnMet As Date) As Task(Of List(Of OnderhoudBeurt))

    ''' <summary>Aanpassen of toevoegen van component.</summary>
    Function ComponentBewaarAsync(contractId As String, c As OnderhoudComponent) As Task

    ''' <summary>Het verwijderen van component.</summary>
    Function ComponentVerwijderAsync(contractId As String, c As OnderhoudComponent) As Task

    ''' <summary>Gekozen element in het contract plaatsen.</summary>
    ''' <returns>Id van het element.</returns>
    Function ElementToevoegenAsync(contractId As String, elementId As Integer) As Task(Of Integer)


    ''' <summary>Een offerte zien als bron van een onderhoudscontract.</summary>
    Function UitOfferteAsync(offerteId As String) As Task(Of NaarContractBron)

    ''' <summary>Een opdracht zien als bron van een onderhoudscontract.</summary>
    Function UitOrderAsync(orderId As String) As Task(Of NaarContractBron)

    ''' <summary>Een project zien als bron van een onderhoudscontract.</summary>
    Function UitProjectAsync(projectId As String) As Task(Of NaarContractBron)

    ''' <summary>Lijnen tot contractlijnen omvormen.</summary>
    Function NaarContractAsync(contractId As String, bron As NaarContractBron, lijnen As IEnumerable(Of NaarContractLijn)) As Task(Of (toegevoegd As Integer, overgeslagen As Integer))

    ''' <summary>De coefficiënten opvragen.</summary>
    Function CoefficientenAsync() As Task(Of (α As Double, β As Double))
    ''' <summary>
    ''' Both calls carry the coefficients as a pair of Doubles. CoefficientenAsync names them α and
    ''' β, while this call names them a and b.
    ''' </summary>
    Function BewaarCoefficientenAsync(a As Double, b As Double) As Task


End Interface

End Namespace
