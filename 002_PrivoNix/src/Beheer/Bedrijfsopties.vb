Namespace Beheer

''' <summary>
''' De opties van TALTENIX (Instellingen › Opties) die de ERP toont en bewaart: kolommen van [system]
''' in de systeemdatabank (Systeem, voor alle bedrijven) en in de bedrijfsdatabank (Bedrijf), en
''' sleutels van TALTENIX.settings (Setting). Een optie wordt gevonden op haar Id (opslag:sleutel),
''' de sleutel waaronder IBedrijfsinstellingen de waarden leest en bewaart.
''' </summary>
Public NotInheritable Class Bedrijfsopties

    ''' <summary>
    ''' The constructor is private, so no instance can be made from outside; everything is reached
    ''' through the shared members, which work on the one list that Maak builds.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' These four constants are the tab titles. Tabbladen takes its order from the first option on
    ''' each tab, so the order of the entries in Maak sets the tab order: Bedrijfsgegevens,
    ''' Standaardwaarden, Verkoop, then Aankoop en voorraad.
    ''' </summary>
    Private Const Gegevens As String = "Bedrijfsgegevens"
    Private Const Standaard As String = "Standaardwaarden"
    Private Const Verkoop As String = "Verkoop"
    Private Const Aankoop As String = "Aankoop en voorraad"

    ''' <summary>Alle opties, in de volgorde van de tabbladen en groepen.</summary>
    Public Shared ReadOnly Property Alle As IReadOnlyList(Of Optie) = Maak()

    ''' <summary>De tabbladen, in de volgorde waarin hun eerste optie voorkomt.</summary>
    Public Shared ReadOnly Property Tabbladen As IReadOnlyList(Of String) = Alle.Select(Function(o) o.Tabblad).Distinct().ToList()

    ''' <summary>De optie met dit Id (hoofdletters tellen niet), of Nothing.</summary>
    Public Shared Function Zoek(id As String) As Optie
        ' Each call scans the whole list in order, and the first match wins. If two options ever
        ' shared an Id, the later one could never be found. No match, for example an unknown Id,
        ' gives Nothing rather than an error.
        Return Alle.FirstOrDefault(Function(o) String.Equals(o.Id, id, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>Het vinkje waarvan de optie afhangt (haar AlleenAls), of Nothing.</summary>
    Public Shared Function Afhankelijk(o As Optie) As Optie
        ' In VB, = treats Nothing as equal to "", so a null AlleenAls also returns Nothing without
        ' a lookup. No entry in Maak passes alleenAls, so for every option in Alle this returns
        ' Nothing. If an AlleenAls names an Id that Zoek cannot find, the result is also Nothing,
        ' just as it is for an option with no dependency.
        If o Is Nothing OrElse o.AlleenAls = "" Then Return Nothing
        Return Zoek(o.AlleenAls)
    End Function

    ''' <summary>
    ''' Every option in Alle is built through this one factory. The optional parameters let each
    ''' entry give only what differs from the defaults: no explanation, no list, an empty default
    ''' and shown in the ERP. Callers may pass the optional values by position. The vat_code entry
    ''' gives its explanation, the list "BtwCode" and the default "1" in that order, so adding a new
    ''' parameter ahead of these would shift them.
    ''' </summary>
    Private Shared Function Nieuw(tab As String, groep As String, opslag As Optieopslag, sleutel As String, soort As Optiesoort, titel As String,
                                  Optional uitleg As String = "", Optional lijst As String = "", Optional standaardwaarde As String = "",
                                  Optional alleenAls As String = "", Optional inErp As Boolean = True) As Optie
        ' A yes/no option without a stored value reads as "0".
        If soort = Optiesoort.Vinkje AndAlso standaardwaarde = "" Then standaardwaarde = "0"
        ' Each parameter goes straight to the Optie property of the same meaning, except that
        ' standaardwaarde becomes Standaard. A Vinkje built with standaardwaarde:="1" keeps "1".
        ' One built without it ends up with "0" from the step above, because the "" test also
        ' matches Nothing.
        Return New Optie With {.Tabblad = tab, .Groep = groep, .Opslag = opslag, .Sleutel = sleutel, .Soort = soort, .Titel = titel,
                               .Uitleg = uitleg, .Lijst = lijst, .Standaard = standaardwaarde, .AlleenAls = alleenAls, .InErp = inErp}
    End Function

    ''' <summary>
    ''' Alle is filled from this list, and Tabbladen is then derived from Alle. Shared property
    ''' initialisers run in the order they are declared, so Alle must stay declared before
    ''' Tabbladen. Otherwise Tabbladen would read Alle while it is still Nothing and fail when the
    ''' type is first used.
    ''' </summary>
    Private Shared Function Maak() As List(Of Optie)
        ' Short aliases keep each entry on one line. Optieopslag.Setting is written out in full
        ' because only UsePricingForSalesPrice uses it.
        Dim b = Optieopslag.Bedrijf, s = Optieopslag.Systeem
        ' Only the three most common kinds get aliases. Getal is used for the two amounts,
        ' chemistry_allowance and yearly_updatable_transportcost. Geheel is used for the two
        ' ledger accounts and for order_delivery_days.
        Dim vink = Optiesoort.Vinkje, tekst = Optiesoort.Tekst, keuze = Optiesoort.Keuzelijst
        ' The list order is the display order, both across tabs and across groups within a tab.
        ' For example, Bedrijfsgegevens holds 10 options and Standaardwaarden 11. Every Keuzelijst
        ' entry names the list it draws from through lijst, and all of them except
        ' Standaardcatalogus also give a default value. The two "Prijzen afronden op 2 decimalen"
        ' entries share a title but not a key, so Zoek still tells them apart. Only
        ' fl_invoice_accountrequired is marked inErp:=False.
        Return New List(Of Optie) From {
            Nieuw(Gegevens, "Bedrijf", b, "name", tekst, "Naam"),
            Nieuw(Gegevens, "Bedrijf", b, "street", tekst, "Straat"),
            Nieuw(Gegevens, "Bedrijf", b, "zipcode", tekst, "Postcode"),
            Nieuw(Gegevens, "Bedrijf", b, "city", tekst, "Gemeente"),
            Nieuw(Gegevens, "Bedrijf", b, "vat", tekst, "Btw-nummer"),
            Nieuw(Gegevens, "Bedrijf", b, "registrationnr", tekst, "Registratienummer"),
            Nieuw(Gegevens, "Bedrijf", b, "tel", tekst, "Telefoon"),
            Nieuw(Gegevens, "Bedrijf", b, "email", tekst, "E-mail"),
            Nieuw(Gegevens, "Bedrijf", b, "bankrelation1", tekst, "Bankrekening 1", "Nodig voor de QR-betaalcode op de factuur."),
            Nieuw(Gegevens, "Bedrijf", b, "peppol_companyID", tekst, "Peppol-id", "Het adres waaronder het bedrijf op Peppol facturen ontvangt."),
            Nieuw(Standaard, "Nieuwe relaties", s, "country", keuze, "Land", lijst:="Land", standaardwaarde:="1"),
            Nieuw(Standaard, "Nieuwe relaties", s, "language", keuze, "Taal", lijst:="Taal", standaardwaarde:="1"),
            Nieuw(Standaard, "Nieuwe relaties", s, "currency", keuze, "Munt", lijst:="Munt", standaardwaarde:="1"),
            Nieuw(Standaard, "Nieuwe relaties", s, "vat_code", keuze, "Btw-tarief", "Ook het tarief van nieuwe artikels en documenten.", "BtwCode", "1"),
            Nieuw(Standaard, "Nieuwe relaties", s, "vat_type", keuze, "Btw-regime", lijst:="BtwType", standaardwaarde:="1"),
            Nieuw(Standaard, "Nieuwe relaties", s, "payment_term", keuze, "Betalingstermijn klanten", lijst:="Betalingstermijn", standaardwaarde:="4"),
            Nieuw(Standaard, "Nieuwe relaties", s, "payment_term_supplier", keuze, "Betalingstermijn leveranciers", lijst:="Betalingstermijn", standaardwaarde:="6"),
            Nieuw(Standaard, "Nieuwe relaties", s, "price_type", keuze, "Prijsbepaling", lijst:="Prijsbepaling", standaardwaarde:="1"),
            Nieuw(Standaard, "Nieuwe relaties", s, "reduction_group", keuze, "Kortinggroep", lijst:="Kortinggroep", standaardwaarde:="0"),
            Nieuw(Standaard, "Nieuwe relaties", s, "chemistry_allowance", Optiesoort.Getal, "Chemietoeslag"),
            Nieuw(Standaard, "Offertes", s, "yearly_updatable_transportcost", Optiesoort.Getal, "Transportkost", "Het bedrag dat nieuwe offertes als transportkost voorstellen."),
            Nieuw(Verkoop, "Facturen", b, "fl_invoice_vatrequired", vink, "Btw-nummer verplicht", "Een factuur voor een btw-plichtige klant (Normaal of Medecontractant) kan niet bewaard worden zonder btw-nummer. Particulieren wel."),
            Nieuw(Verkoop, "Facturen", b, "fl_invoice_customerrefrequired", vink, "Referentie van de klant verplicht"),
            Nieuw(Verkoop, "Facturen", b, "fl_invoice_descrmax", vink, "Lange omschrijving op de factuurlijnen"),
            Nieuw(Verkoop, "Facturen", b, "fl_invoice_roundTo2Decimals", vink, "Prijzen afronden op 2 decimalen", "Bij het aanzetten wordt de datum bewaard; vroegere facturen blijven zoals ze zijn."),
            Nieuw(Verkoop, "Facturen", b, "fl_invoice_setflsentmanually", vink, "Facturen zelf als verstuurd aanduiden", "Uit: een verstuurde factuur wordt vanzelf als verstuurd aangeduid."),
            Nieuw(Verkoop, "Facturen", b, "fl_invoice_printQRpaymentcode", vink, "QR-betaalcode op de factuur", "Vraagt de naam van het bedrijf en bankrekening 1."),
            Nieuw(Verkoop, "Facturen", b, "fl_invoice_accountrequired", vink, "Grootboekrekening verplicht in de lijnen", "Ook TALTENIX controleert dit niet bij het bewaren; de ERP neemt de grootboekrekening altijd over van het artikel.", inErp:=False),
            Nieuw(Verkoop, "Facturen", b, "fl_invoice_remarknotpassing", vink, "Opmerkingen niet meenemen naar de volgende factuur", "Uit: een nieuwe factuur krijgt de laatst gekozen factuurmededelingen. Aan: de opmerkingen blijven leeg."),
            Nieuw(Verkoop, "Facturen", b, "fl_multiple_invoices", vink, "Meerdere facturatiebedrijven"),
            Nieuw(Verkoop, "Leveringsbonnen", b, "fl_delivery_copyourref", vink, "Onze referentie overnemen naar de factuur"),
            Nieuw(Verkoop, "Leveringsbonnen", b, "fl_delivery_transferinvoiceid", vink, "Nummer van de bon overnemen naar de factuur"),
            Nieuw(Verkoop, "Leveringsbonnen", b, "fl_delivery_copystate", vink, "Status overnemen naar de factuur"),
            Nieuw(Verkoop, "Leveringsbonnen", b, "fl_delivery_roundTo2Decimals", vink, "Prijzen afronden op 2 decimalen", "Bij het aanzetten wordt de datum bewaard; vroegere bonnen blijven zoals ze zijn."),
            Nieuw(Verkoop, "Leveringsbonnen", b, "fl_delivery_printpictures", vink, "Afbeeldingen afdrukken"),
            Nieuw(Verkoop, "Leveringsbonnen", b, "fl_delivery_remarknotpassing", vink, "Opmerkingen niet meenemen naar de volgende bon", "Uit: een nieuwe bon krijgt de laatst gekozen mededelingen. Aan: de opmerkingen blijven leeg."),
            Nieuw(Verkoop, "Leveringsbonnen", b, "fl_delivery_statetomemo", vink, "Statuswijziging bijhouden in memo", "Bij een andere status komt er een regel in het memo."),
            Nieuw(Verkoop, "Offertes en orders", b, "fl_salesestimate_transferinvoiceid", vink, "Nummer van de verkoopofferte overnemen naar de factuur"),
            Nieuw(Verkoop, "Offertes en orders", b, "fl_salesestimate_remarknotpassing", vink, "Opmerkingen niet meenemen naar de volgende verkoopofferte", "Uit: een nieuwe offerte krijgt de laatst gekozen mededelingen. Aan: de opmerkingen blijven leeg."),
            Nieuw(Verkoop, "Offertes en orders", b, "fl_estimate_statetomemo", vink, "Statuswijziging van offertes bijhouden in memo"),
            Nieuw(Verkoop, "Offertes en orders", b, "fl_ordercustomer_transferordercustomerid", vink, "Nummer van de orderbevestiging overnemen naar de factuur"),
            Nieuw(Verkoop, "Offertes en orders", Optieopslag.Setting, "UsePricingForSalesPrice", vink, "Prijsafspraken bepalen de verkoopprijs van offertes"),
            Nieuw(Aankoop, "Aankoopfacturen", b, "fl_purchase_checktotalaccountlines", vink, "Totaal van de boekingslijnen nakijken"),
            Nieuw(Aankoop, "Aankoopfacturen", b, "fl_purchase_suprefrequired", vink, "Referentie van de leverancier verplicht"),
            Nieuw(Aankoop, "Aankoopfacturen", b, "fl_purchase_shortinput", vink, "Verkorte ingave"),
            Nieuw(Aankoop, "Aankoopfacturen", b, "acc_ledger_invoice", Optiesoort.Geheel, "Grootboekrekening aankoopfacturen"),
            Nieuw(Aankoop, "Aankoopfacturen", b, "acc_ledger_creditnote", Optiesoort.Geheel, "Grootboekrekening creditnota's"),
            Nieuw(Aankoop, "Bestelbonnen", b, "fl_order_remarkrequired", vink, "Opmerking verplicht"),
            Nieuw(Aankoop, "Bestelbonnen", b, "order_delivery_days", Optiesoort.Geheel, "Levertermijn (dagen)", "De verwachte leverdatum van een nieuwe bestelbon."),
            Nieuw(Aankoop, "Bestelbonnen", b, "order_deliveryaddress_name", tekst, "Leveradres: naam"),
            Nieuw(Aankoop, "Bestelbonnen", b, "order_deliveryaddress_street", tekst, "Leveradres: straat"),
            Nieuw(Aankoop, "Bestelbonnen", b, "order_deliveryaddress_zipcode", tekst, "Leveradres: postcode"),
            Nieuw(Aankoop, "Bestelbonnen", b, "order_deliveryaddress_city", tekst, "Leveradres: gemeente"),
            Nieuw(Aankoop, "Voorraad", b, "fl_stock_minmaxperlocation", vink, "Minimum en maximum per locatie", "Uit: één minimum en maximum per artikel voor de hele voorraad."),
            Nieuw(Aankoop, "Voorraad", b, "default_catalog", keuze, "Standaardcatalogus", lijst:="Catalogus")}
    End Function

End Class

End Namespace
