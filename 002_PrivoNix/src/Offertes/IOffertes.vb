Namespace Offertes

    ''' <summary>Registratie en opvolgen van offertes.</summary>
    Public Interface IOffertes

        ''' <summary>Verkoopoffertes opzoeken.</summary>
        ''' <param name="zoek">Tekst uit het zoekveld.</param>
        ''' <param name="filter">Gekozen status- en tijdfilter.</param>
        ''' <param name="max">Maximum aantal resultaten.</param>
        ''' <param name="extra">Actieve kolomfilters en zoekterm (optioneel).</param>
        Function ZoekAsync(zoek As String, filter As OffertesFilter, max As Integer, Optional annuleer As Threading.CancellationToken = Nothing, Optional extra As Lijsten.Lijstfilter = Nothing) As Task(Of List(Of OfferteKort))

        ''' <summary>De voorstellen voor het filteren van de offertelijst.</summary>
        Function FilterKeuzesAsync(zoek As String, filter As OffertesFilter, extra As Lijsten.Lijstfilter, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of Lijsten.FilterKeuze))

        ''' <summary>Cijfers voor het overzicht in de lijst.</summary>
        Function OverzichtAsync() As Task(Of OffertesOverzicht)

        ''' <summary>Keuzelijsten voor het offertescherm.</summary>
        Function KeuzesAsync() As Task(Of OfferteKeuzes)

        ''' <summary>Een offerte ophalen.</summary>
        Function HaalAsync(id As String) As Task(Of Offerte)

        ''' <summary>Vergrendeling aanbrengen op een offerte.</summary>
        ''' <param name="overnemen">Als al een andere vergrendeling bestaat, wordt die overgenomen</param>
        Function VergrendelAsync(id As String, overnemen As Boolean) As Task(Of Vergrendeling)

        ''' <summary>De vergrendeling van een offerte opheffen.</summary>
        Function OntgrendelAsync(id As String) As Task

        ''' <summary>Bewaren van een bestaande of nieuwe offerte.</summary>
        ''' <returns>id van de offerte</returns>
        Function BewaarAsync(offerte As Offerte) As Task(Of String)

        ''' <summary>Lijst nieuwe middelen voor een lijn.</summary>
        Function NieuweMiddelenAsync(type As Integer, id As Integer, taal As Integer) As Task(Of List(Of ElementMiddel))

        ''' <summary>Een nieuwe offerte aanmaken voor een klant.</summary>
        ''' <param name="klantId">id van de klant-relatie</param>
        ''' <param name="omschrijving">Omschrijving van de nieuwe offerte.</param>
        ''' <param name="opties">Eventuele kloon- en verzoek-gegevens.</param>
        Function NieuwAsync(klantId As Integer, omschrijving As String, opties As NieuweOfferteOpties) As Task(Of String)

        ''' <summary>Nieuwe lijn aanmaken op een bepaalde offerte</summary>
        Function NieuwePostAsync(offerteId As String, type As Integer, id As Integer, Optional taal As Integer = 0) As Task(Of NieuwePost)

        ''' <summary>Het nieuwe projectnummer terugsturen na een offerte omzetten naar project</summary>
        Function NaarProjectAsync(offerteId As String) As Task(Of String)

        ''' <summary>Als een meettype bestaat, zijn id terugsturen</summary>
        Function MeettypeAsync(tekst As String) As Task(Of Integer)

        ''' <summary>Ophalen welk artikel een bepaalde code heeft in een bepaalde catalogus.</summary>
        Function ArtikelOpCodeAsync(code As String, catalogusId As Integer) As Task(Of (soort As Integer, id As Integer))

        ''' <summary>Doorboeking van lijnen vrijgeven.</summary>
        Function DoorboekingVrijgevenAsync(offerteId As String, seqNrs As IEnumerable(Of Integer)) As Task(Of Integer)

        ''' <summary>Lijnen als doorgeboekt markeren.</summary>
        Function DoorgeboektAsync(offerteId As String, seqNrs As IEnumerable(Of Integer)) As Task(Of Integer)

        ''' <summary>Lijst van begin- of eindteksten.</summary>
        ''' <param name="eind">True wil zeggen eindteksten, false is begin.</param>
        Function StandaardtekstenAsync(eind As Boolean) As Task(Of List(Of Standaardtekst))

        ''' <summary>Bestaande tekst bewaren, dan wel een nieuwe tekst bewaren.</summary>
        ''' <returns>Het id van de tekst.</returns>
        Function BewaarStandaardtekstAsync(eind As Boolean, t As Standaardtekst) As Task(Of Integer)

        ''' <summary>Een standaardtekst verwijderen.</summary>
        Function VerwijderStandaardtekstAsync(eind As Boolean, id As Integer) As Task

        ''' <summary>Verkoopprijzen van een lijst artikels opzoeken.</summary>
        ''' <param name="artikels">Soort, id en eventuele arbeid (ArbeidId)</param>
        ''' <returns>Verzameling per string in de vorm soort,id,variant</returns>
        Function VerkoopprijzenAsync(artikels As IEnumerable(Of (Soort As Integer, ID As Integer, ArbeidId As Integer)), nr As Integer) As Task(Of Dictionary(Of String, ArtikelVerkoopprijs))

        ''' <summary>Alle formules ophalen.</summary>
        Function FormulesAsync() As Task(Of List(Of OfferteFormule))

        ''' <summary>Formule toevoegen of bewaren.</summary>
        ''' <returns>Het id ervan</returns>
        Function BewaarFormuleAsync(f As OfferteFormule) As Task(Of Integer)

        ''' <summary>Formule verwijderen.</summary>
        Function VerwijderFormuleAsync(id As Integer) As Task

        ''' <summary>Talen opvragen die in deze offerte gebruikt worden.</summary>
        ''' <returns>Documenttaal en talen als code, omschrijving.</returns>
        Function TalenAsync(offerteId As String) As Task(Of (doctaal As Integer, talen As List(Of (Id As Integer, Omschrijving As String))))

        ''' <summary>De omschrijvingen van de gevraagde artikels ophalen.</summary>
        Function OmschrijvingenAsync(artikels As IEnumerable(Of (soort As Integer, ID As Integer)), taal As Integer) As Task(Of Dictionary(Of String, String))

        ''' <summary>De info van de gevraagde artikels ophalen.</summary>
        Function ArtikelInfoAsync(artikels As IEnumerable(Of (soort As Integer, ID As Integer)), taal As Integer) As Task(Of Dictionary(Of String, ArtikelInfo))

        ''' <summary>Vervangvoorstellen voor artikels opzoeken.</summary>
        ''' <returns>Per artikel een VervangVoorstel.</returns>
        ''' <param name="artikels">Soort en id van het te bekijken artikel.</param> 
        ''' <param name="wissels">Verzameling van "vroeger;door" waarin de nieuwe waarden in de plaats van de vroegere moeten komen.</param>
        Function VervangVoorstellenAsync(artikels As IEnumerable(Of (soort As Integer, id As Integer)),
                                    wissels As IList(Of (vroeger As String, door As String))) As Task(Of Dictionary(Of String, VervangVoorstel))

        ''' <summary>De omzettingen opvragen.</summary>
        Function OmzettingenAsync() As Task(Of List(Of Omzetting))

        ''' <summary>Bewaren of toevoegen van een omzetting.</summary>
        Function BewaarOmzettingAsync(o As Omzetting) As Task(Of Integer)

        ''' <summary>Een omzetting verwijderen.</summary>
        Function VerwijderOmzettingAsync(id As Integer) As Task

    End Interface

End Namespace
