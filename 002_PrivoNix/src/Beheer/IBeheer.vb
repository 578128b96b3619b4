Imports System.Threading
Imports PrivoNix.Relaties

Namespace Beheer
''' <summary>
''' Optional annuleer parameters default to Nothing, which for a CancellationToken is
''' CancellationToken.None, so those calls cannot be cancelled unless a token is passed. HaalAsync
''' finds a fiche by id alone, whatever groups it belongs to. Composition lines are addressed by
''' elementId plus the type and id they were added with. LijnToevoegenAsync sets the first aantal,
''' LijnWijzigenAsync changes it afterwards, and LijnVerwijderenAsync takes that same pair.
''' Catalogue material cost prices change only when KostprijsHerberekenenAsync runs, so edited
''' prices stay as they were until then.
''' </summary>
Public Interface IBeheer

    ''' <summary>
    ''' Zoekt bestaande <paramref name="soort"/> met <see cref="BeheerFilter"/> <paramref name="filter"/> 
    ''' en geeft lijst van het type <see cref="BeheerRij" /> terug.
    ''' </summary>
    ''' <param name="soort">Type object dat gezocht wordt</param>
    ''' <param name="filter">Zoekvoorwaarden</param>
    Function ZoekAsync(soort As BeheerSoort, filter As BeheerFilter, Optional annuleer As CancellationToken = Nothing) As Task(Of List(Of BeheerRij))

    ''' <summary>De beschikbare keuzelijsten voor <see cref="ZoekAsync"/> en de formulieren.</summary>
    Function KeuzelijstenAsync() As Task(Of BeheerKeuzelijsten)

    ''' <summary>De groepen voor een nieuwe fiche, van een type en eventuele catalogus.</summary>
    Function GroepenAsync(type As Integer, catalogusId As Integer) As Task(Of List(Of Keuze))

    ''' <summary>
    ''' Haalt een object op van beheersoort <paramref name="soort"/> met een specifieke id, 
    ''' onafhankelijk van onder welke groep(en) het een onderdeel uitmaakt.
    ''' </summary>
    Function HaalAsync(soort As BeheerSoort, id As Integer) As Task(Of BeheerFiche)

    ''' <summary>
    ''' Begint een nieuwe fiche van beheersoort <paramref name="soort"/>, optioneel in groep 
    ''' <paramref name="groepId"/> en catalogus <paramref name="catalogusId"/> voor groeptype 
    ''' <paramref name="groepType"/>.
    ''' </summary>
    Function NieuwAsync(soort As BeheerSoort, groepId As Integer, catalogusId As Integer, groepType As Integer) As Task(Of BeheerFiche)

    ''' <summary>
    ''' Bewaart de <paramref name="fiche"/> van het formulier <paramref name="soort"/>
    ''' </summary>
    ''' <param name="soort">Het type formulier</param>
    ''' <param name="fiche">Het bij te werken formulier</param>
    ''' <returns>Foutmelding of lege string.</returns>
    Function BewaarAsync(soort As BeheerSoort, fiche As BeheerFiche) As Task(Of BewaarResultaat)

    ''' <summary>
    ''' Verwijdert de fiche <paramref name="id"/> van het formulier <paramref name="soort"/>.
    ''' </summary>
    ''' <param name="soort">Het type formulier</param>
    ''' <returns>Eventuele foutmeldingen.</returns>
    Function VerwijderAsync(soort As BeheerSoort, id As Integer) As Task(Of BewaarResultaat)

    'samenstelling
    ''' <summary>De lijnen van element <paramref name="elementId"/>.</summary>
    Function SamenstellingAsync(elementId As Integer) As Task(Of List(Of ElementLijn))

    ''' <summary>De mogelijke hoofdelementen voor het toevoegen van een lijn, van enig type.</summary>
    Function ElementKandidatenAsync(tekst As String, Optional annuleer As CancellationToken = Nothing) As Task(Of List(Of ElementKandidaat))

    ''' <summary>Het opgevraagde type, gefilterd op groepId en tekst, met een maximum.</summary>
    Function BibliotheekAsync(type As Integer, groepId As Integer, tekst As String, maximum As Integer, Optional annuleer As CancellationToken = Nothing) As Task(Of List(Of ElementKandidaat))

    ''' <summary>De namen van de gevraagde groepen.</summary>
    Function GroepNamenAsync(ids As IEnumerable(Of Integer)) As Task(Of Dictionary(Of Integer, String))

    ''' <summary>
    ''' Voegt type + id aan element toe.
    ''' Eens toegevoegd kan u de hoeveelheid van de lijn wijzigen. 
    ''' </summary>
    Function LijnToevoegenAsync(elementId As Integer, type As Integer, id As Integer, aantal As Double) As Task(Of BewaarResultaat)

    ''' <summary>
    ''' Werkt de lijnen van element <paramref name="elementId"/> bij met de eigenschappen van <paramref name="lijn"/>.
    ''' </summary>
    Function LijnWijzigenAsync(elementId As Integer, lijn As ElementLijn) As Task(Of BewaarResultaat)

    ''' <summary>
    ''' Verwijdert de lijn type <paramref name="type"/> en id <paramref name="id"/> uit element <paramref name="elementId"/>.
    ''' </summary>
    Function LijnVerwijderenAsync(elementId As Integer, type As Integer, id As Integer) As Task(Of BewaarResultaat)

    'elementen
    ''' <summary>
    ''' Geeft de berekende kostprijs terug en bewaart ze eventueel in het element. 
    ''' Pas na berekenen zullen gewijzigde materiaal-kostprijzen aangepast zijn in de catalogus.
    ''' </summary>
    Function KostprijsHerberekenenAsync(elementId As Integer) As Task(Of BewaarResultaat)

    ''' <summary>
    ''' Overschrijft de verkoopprijzen in ARTIKELS van element <paramref name="elementId"/>.
    ''' </summary>
    Function VerkoopprijzenUitLijnenAsync(elementId As Integer) As Task(Of BewaarResultaat)

End Interface
End Namespace
