Namespace Afdrukken
''' <summary>
''' No value is explicit. Leveringsbon = 0, Factuur = 1, and so on in declaration order, up to
''' Transport = 19. Inserting or moving a member renumbers every one after it, and an unset value
''' means Leveringsbon.
''' </summary>
Public Enum DocumentSoort

    ' Commercieel

    Leveringsbon

    Factuur

    Creditnota

    ' Onderhoud

    '''<summary>
    '''Werkbon (wordt gecompleteerd met historiek-tenaamstelling)
    '''</summary>
    Werkbon

    Aanmaning

    ' Offertes

    ''' <summary>
    ''' Voor commerciële offertes en onderhoudsformulen van meer dan 1 blad met detailsrubriek
    ''' </summary>
    Verkoopofferte

    ' Aankoop

    ''' <summary>
    ''' Bestelbon voor bevestiging of formele bestelling aan leverancier.
    ''' </summary>
    Bestelbon

    ' Projectvoorbereiding

    ''' <summary>
    ''' Formele offerte voor projecten zonder detailsrubriek, enkel samengevat per element.
    ''' </summary>
    GroteOfferte

    Orderbevestiging

    Werkvoorbereiding

    '''<summary>
    '''Rendez-vous-briefje voor een klant-afspraak.
    '''</summary>
    AfspraakKlant

    ''' <summary>
    ''' Rendez-vous-briefje voor een technieker.
    ''' </summary>
    AfspraakTechnieker

    ' Projectverloop

    ''' <summary>
    ''' Periodieke vorderingstaat over alle posten van een werfdossier.
    ''' </summary>
    Vorderingsstaat

    ''' <summary>
    ''' Schuldt de klant een bedrag op een bepaalde vordering.
    ''' </summary>
    ''' <remarks>Factureren kan pas op vraag van klant.</remarks>
    Schuldvordering

    ''' <summary>
    ''' Voorblad bij de <see cref="Schuldvordering"/>, met overzicht van vorderingsprocent.
    ''' </summary>
    VorderingVoorblad

    VorderingTotaal

    VorderingTotaalAlle

    ''' <summary>
    ''' A member added anywhere but after Transport changes the numbers of all that follow.
    ''' </summary>
    Verletstaat

    ' Aankoop

    ''' <summary>
    ''' Informele prijsaanvraag: zonder regels, voor tijdelijke toestand.
    ''' </summary>
    Prijsaanvraag

    ''' <summary>
    ''' Overzichtsfiche van aangekochte en opgemeten artikels
    ''' </summary>
    Transport
    Bon
    Opdracht
    Ontvangstbewijs
    LeverbaarOverzicht
    IntracursusOrderbevestiging
    IntracursusOrderbevestigingE
    Offerteaanvraag
    ' Andere namen voor dezelfde soort
    Delivery = Leveringsbon
    VerkoopLeveringsbon = Leveringsbon
    Levering = Leveringsbon
    VerkoopFactuur = Factuur
    FactuurUit = Factuur
    CreditFactuur = Creditnota
    Factuur_credit = Creditnota
    VerkoopKrediet = Creditnota
    FactuurIn = Creditnota
    Ontvangen_factuur = Creditnota
    WerkDocument = Werkbon
    OpdrachtWerkbon = Werkbon
    Herinnering = Aanmaning
    OfferteOnderhoud = Verkoopofferte
    VerkoopBestelbon = Verkoopofferte
    AankoopBestelbon = Bestelbon
    Aankooporder = Bestelbon
    OrderLeverancier = Bestelbon
    Offerte = GroteOfferte
    Offerte_extern = GroteOfferte
    Klantorder = Orderbevestiging
    OrderKlant = Orderbevestiging
    OrderCustomer = Orderbevestiging
    OrderFactuur = Orderbevestiging
    VerkoopOrderbevestiging = Orderbevestiging
    Afspraak = AfspraakKlant
    Afspraakbevestiging = AfspraakKlant
    AfspraakMail = AfspraakKlant
    AfspraakMailTechnieker = AfspraakTechnieker
    WerkbonTechnieker = AfspraakTechnieker
    Vorderingsdetailstaat = Vorderingsstaat
    Voorblad = VorderingVoorblad
    Vorderingsvoorblad = VorderingVoorblad
    TotaalHuidige = VorderingTotaal
    Vorderingstotaaloverzicht = VorderingTotaal
    TotaalAlle = VorderingTotaalAlle
    Vorderingstotaaloverzicht_alle = VorderingTotaalAlle
    Prijsopvraag = Prijsaanvraag
    PrijaanvraagVoorstel = Prijsaanvraag
    Pakbon = Bestelbon
    Order = Bestelbon
End Enum
End Namespace
