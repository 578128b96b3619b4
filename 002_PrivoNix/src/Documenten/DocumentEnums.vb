' Enumerations for the document module: folder kinds, number series, conversion targets, list
' filters, price modes, line kinds and stock documents. Most enums add alias members that reuse an
' existing value, so several names compare equal and cast to the same integer. Code that turns a
' value back into a name cannot rely on which alias Enum.ToString returns.
Namespace Documenten

''' <summary>Soort map.</summary>
Public Enum Mapsoort
    Dossier = 0
    Relatie = 1
    Project = 2
    Werkbon = 3
    Onderhoud = 4
    Werknemer = 5
    Materieel = 6
    Leveringen = 7
    ''' <summary>
    ''' Aliases start here. Dossiers equals Dossier (0), so storing either name writes the same
    ''' integer.
    ''' </summary>
    Dossiers = Dossier
    Relaties = Relatie
    Projecten = Project
    Werkbonnen = Werkbon
    Onderhoudscontracten = Onderhoud
    Werknemers = Werknemer
End Enum

''' <summary>Nummerreeksen van de documenten.</summary>
Public Enum Nummerreeks
    Leveringsbon = 0
    Factuur = 1
    Creditnota = 2
    Werkbon = 3
    Verkoopofferte = 4
    Orderbevestiging = 5
    Werkvoorbereiding = 6
    Bestelbon = 7
    Dossier = 8
    ''' <summary>
    ''' Each alias below shares the integer of the member it names. For example, FactuurVerkoop,
    ''' DebiteurenFactuur and Facturen all store 1, the same as Factuur.
    ''' </summary>
    FactuurVerkoop = Factuur
    DebiteurenFactuur = Factuur
    Facturen = Factuur
    CreditnotaVerkoop = Creditnota
    DebiteurenCreditnota = Creditnota
    Creditfacturen = Creditnota
    WerkbonStandaard = Werkbon
    Werkbonnen = Werkbon
    Prijsofferte = Verkoopofferte
    Offertes = Verkoopofferte
    Orderbevestigingen = Orderbevestiging
    Jobopvolging = Werkvoorbereiding
    WaardeVoorstel = Werkvoorbereiding
    Werkvoorbereidingen = Werkvoorbereiding
End Enum

''' <summary>Doel van gedeeltelijke of definitieve kloning.</summary>
Public Enum OfferteDoel
    ''' <summary>
    ''' Numbering starts at 1 and jumps to 9 for Werkbon, so the default value 0 matches no member.
    ''' </summary>
    Orderbevestiging = 1
    Leveringsbon = 2
    Factuur = 3
    Werkbon = 9
End Enum

''' <summary>Filter op offertes.</summary>
Public Enum OfferteFilter
    Open = 0
    Omgezet = 1
    Alle = 2
End Enum

''' <summary>Filter op orderbevestigingen.</summary>
Public Enum OrderbevestigingFilter
    Open = 0
    Afgewerkt = 1
    Alle = 2
    LeverdatumVoorbij = 3
    ''' <summary>
    ''' TeLaat is another name for LeverdatumVoorbij, and both are 3.
    ''' </summary>
    TeLaat = LeverdatumVoorbij
End Enum

''' <summary>Wijze van prijsberekening.</summary>
Public Enum PrijsWijze
    KostprijsPlusMarge = 0
    Groepstoeslag = 1
    Verkoopprijs = 2
    Adviesprijs = 3
    Kostprijs = KostprijsPlusMarge
    KostprijsMarge = KostprijsPlusMarge
    Factor = KostprijsPlusMarge
    LijnGebruikenMaar = KostprijsPlusMarge
    VolgensContractprijs = KostprijsPlusMarge
    KostprijsGroepstoeslag = Groepstoeslag
    ArtikelgroepToeslag = Groepstoeslag
    VolgensKortingsgroep = Groepstoeslag
    PrijsVolgensType = Groepstoeslag
    Speciaal = Verkoopprijs
    Prijslijst = Verkoopprijs
    Jaarkorting = Verkoopprijs
    Lijnkorting = Verkoopprijs
    PrijsVolgensKlant = Verkoopprijs
    VanKlant = Verkoopprijs
    Geen = Adviesprijs
    PrijsVolgensStandaard = Adviesprijs
End Enum

''' <summary>Soort regielijn.</summary>
Public Enum RegieSoort
    ''' <summary>
    ''' Starts at 1, so an uninitialised RegieSoort holds 0, which matches no named member.
    ''' </summary>
    Kost = 1
    Uren = 2
    Verplaatsing = 3
    Fatso = Kost
    Staff = Uren
    StaffKm = Verplaatsing
    Verplaatsingen = Verplaatsing
End Enum

''' <summary>Voorraaddocumenten.</summary>
Public Enum VoorraadDocument
    ''' <summary>
    ''' Values are not in declaration order (7, 3, 9), so sorting by value puts Leveringsbon first.
    ''' </summary>
    Werkbon = 7
    Leveringsbon = 3
    Terugneming = 9
    Uitvoerdoc = Werkbon
    PickLijst = Leveringsbon
End Enum

''' <summary>Filter op werkbonnen.</summary>
Public Enum WerkbonFilter
    Open = 0
    TeFactureren = 1
    Alle = 2
    Openstaand = Open
    Afgewerkt = TeFactureren
    AfgewerktNogTeFactureren = TeFactureren
End Enum

End Namespace
