Namespace Documenten

''' <summary>De werkbonnen.</summary>
Public Interface IWerkbonnen
    Inherits Lijsten.IWeergavebron

    ''' <summary>Werkbonnen zoeken in de lijst.</summary>
    Function ZoekAsync(tekst As String, filter As WerkbonFilter, maximum As Integer, Optional annuleer As Threading.CancellationToken = Nothing, Optional extra As Lijsten.Lijstfilter = Nothing) As Task(Of List(Of WerkbonKort))

    ''' <summary>De voorstellen voor het filteren van de werkbonnenlijst.</summary>
    Function FilterKeuzesAsync(tekst As String, filter As WerkbonFilter, extra As Lijsten.Lijstfilter, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of Lijsten.FilterKeuze))

    ''' <summary>Werkbonnenoverzicht opvragen.</summary>
    Function OverzichtAsync() As Task(Of WerkbonOverzicht)

    ''' <summary>Keuzelijsten voor het werkbonscherm opvragen.</summary>
    Function KeuzelijstenAsync() As Task(Of WerkbonKeuzelijsten)

    ''' <summary>Een specifieke werkbon opvragen.</summary>
    Function HaalAsync(nummer As String) As Task(Of Werkbon)

    ''' <summary>Een lege werkbon opvragen bij de relatie met de gegeven id.</summary>
    Function NieuwAsync(relatieId As Integer) As Task(Of Werkbon)

    ''' <summary>Werkbon bewaren.</summary>
    Function BewaarAsync(werkbon As Werkbon) As Task(Of DocumentResultaat)

    ''' <summary>Voorbeeld tonen van de lijnen die naar nieuwe projectlijnen omgezet zullen worden.</summary>
    Function NaarProjectVoorbeeldAsync(werkbon As String) As Task(Of WerkbonNaarProject)

    ''' <summary>Materialen en/of uren van een werkbon naar een project overbrengen.</summary>
    Function NaarProjectAsync(werkbon As String, materiaal As Boolean, uren As Boolean) As Task(Of WerkbonNaarProject)

    ''' <summary>Info verstrekken voor bestelbon maken.</summary>
    Function TeBestellenAsync(werkbon As String) As Task(Of WerkbonTeBestellen)

    ''' <summary>Lijnen markeren als besteld.</summary>
    Function MarkeerBesteldAsync(werkbon As String, bestelbon As String, lijnen As IEnumerable(Of Integer)) As Task

    ''' <summary>Verplaatsingdoelen voor een werkbon opvragen.</summary>
    Function VerplaatsDoelenAsync(werkbon As String) As Task(Of List(Of WerkbonKort))

    ''' <summary>Materiaal- en/of urenlijnen verplaatsen naar een andere werkbon.</summary>
    Function VerplaatsLijnenAsync(van As String, naar As String, materiaal As IEnumerable(Of Integer), uren As IEnumerable(Of Integer)) As Task(Of String)

    ''' <summary>De titels van de extra velden aanvragen.</summary>
    Function ExtraVeldNamenAsync() As Task(Of String())

    ''' <summary>De titels van de extra velden bewaren.</summary>
    Function BewaarExtraVeldNamenAsync(namen As String()) As Task

    ''' <summary>De foto's van een werkbon opvragen.</summary>
    Function FotosAsync(werkbon As String) As Task(Of List(Of WerkbonFoto))

    ''' <summary>De inhoud van een foto ophalen.</summary>
    Function FotoAsync(werkbon As String, volgnr As Integer) As Task(Of Byte())

    ''' <summary>Een foto toevoegen en de bestandsnaam ervan opvragen.</summary>
    Function FotoToevoegenAsync(werkbon As String, bestandsnaam As String, inhoud As Byte()) As Task(Of String)

    ''' <summary>Een foto verwijderen uit een werkbon.</summary>
    Function FotoVerwijderenAsync(werkbon As String, volgnr As Integer) As Task

    ''' <summary>Een voorstel opvragen om na te gaan welke documentsoorten en -nummers de gebruiker wil aanmaken.</summary>
    Function KopieVoorstelAsync(werkbon As String) As Task(Of WerkbonKopieVoorstel)

    ''' <summary>Een werkbon omzetten naar nieuwe documenten, waaronder offerte, order, factuur.</summary>
    Function KopieerAsync(werkbon As String, kopie As WerkbonKopie) As Task(Of DocumentResultaat)

End Interface

End Namespace
