' Builds, for each import target, the list of fields a column can be mapped to, each described as
' an ImportVeld with a key, label, kind, normalized synonyms, and required or key flags. Voor
' picks the builder by target string: Relatie and Werkbon return fixed lists, and EigenVelden adds
' fields taken from a user-defined table. Every entry goes through the factory V, which derives
' the group from a dotted key and extends the synonym list. KlantVelden is the block used to find
' the owning relation, shared by work orders and by tables linked to a relation. No state is kept:
' every call builds new lists.
Namespace Importeren

''' <summary>
''' De lijst 'velden' van een import: per doel wat je kan importeren, met het label, de soort,
''' de synoniemen om kolommen te herkennen en of het veld verplicht is of als sleutel kan dienen.
''' </summary>
Public NotInheritable Class ImportVelden

    ''' <summary>
    ''' Private constructor so the class is only used through its shared functions.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Creates one field description; the synonyms come in as a single pipe-separated string and
    ''' the kind defaults to "tekst".
    ''' </summary>
    Private Shared Function V(sleutel As String, label As String, Optional soort As String = "tekst", Optional synoniemen As String = "", Optional verplicht As Boolean = False, Optional kanSleutel As Boolean = False, Optional uitleg As String = "") As ImportVeld
        ' Only the first dot splits the key: "contact.naam" gives group "contact" and field part
        ' "naam", and "klantnummer" gives group "" and field part "klantnummer".
        Dim groep = If(sleutel.Contains("."c), sleutel.Substring(0, sleutel.IndexOf("."c)), "")
        Dim soortVeld = If(sleutel.Contains("."c), sleutel.Substring(sleutel.IndexOf("."c) + 1), sleutel)

        ' RemoveEmptyEntries drops empty pieces, so the default "" or a doubled "||" yields no
        ' synonyms rather than empty ones.
        Dim synoniemenLijst = synoniemen.Split({"|"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(x) ImportRegels.Normaal(x)).ToList()
        ' Ook het label en de sleutel zelf gelden als benadering van de kolom,
        ' behalve voor 'id' en 'nummer'.
        If Not soortVeld.Equals("id") AndAlso Not soortVeld.Equals("nummer") Then
            ' The comparison is an exact, case-sensitive match on the field part only, so
            ' "klantid" or "projectkoppeling" still get their label and key added; the id and
            ' nummer fields get no synonyms beyond their own list.
            synoniemenLijst.Add(ImportRegels.Normaal(label))
            synoniemenLijst.Add(ImportRegels.Normaal(soortVeld))
        End If

        ' Entries that normalize to an empty string are dropped, and Distinct removes repeats
        ' while keeping the first order. For example, "klantnummer" is both listed and the field
        ' part, but Normaal gives the same text twice, so it appears once.
        Return New ImportVeld With {
            .Sleutel = sleutel,
            .Label = label,
            .Groep = groep,
            .Soort = soort,
            .Verplicht = verplicht,
            .KanSleutel = kanSleutel,
            .Synoniemen = synoniemenLijst.Where(Function(x) x <> "").Distinct().ToList(),
            .Uitleg = uitleg}
    End Function

    ''' <summary>De velden om de relatie te vinden waaraan een rij hangt. Klantnummer,
    ''' btw-nummer, e-mail, id en naam zijn equivalent: één is genoeg.</summary>
    Private Shared Function KlantVelden(verplicht As Boolean) As IEnumerable(Of ImportVeld)
        ' The same explanation goes on all five fields because any one of them is enough to locate
        ' the relation.
        Dim klantUitleg =
            "Om de klant te vinden. Eén is genoeg: klantnummer, btw-nummer, e-mail, TALTENIX-id of de naam (precies)."
        ' These keys carry no dot, so their group is empty, and none of them is marked as usable
        ' for matching existing rows.
        Return New ImportVeld() {
            V("klantnummer", "Klant: klantnummer", synoniemen:=
                "klantnummer|klant nummer|klantnr|klant klantnummer|klant nr|klant ref|customer number|customer id|customer customer number|klant id extern|debiteur|klantcode|klant code",
                uitleg:=klantUitleg),
            V("klantbtw", "Klant: btw-nummer", synoniemen:=
                "klant btw|klant btw nummer|klant vat|customer vat|customer vat number|klant ondernemingsnummer|btw|btw nummer|vat|vat number",
                uitleg:=klantUitleg),
            V("klantemail", "Klant: e-mail", synoniemen:=
                "klant email|klant e mail|klant mail|customer email|customer mail",
                uitleg:=klantUitleg),
            V("klantid", "Klant: TALTENIX-id",
                synoniemen:="klant taltenix id|relatie id|relation id|taltenix id", uitleg:=klantUitleg),
            V("klantnaam", "Klant: naam", synoniemen:=
                "klant naam|klantnaam|klant|customer|customer name|klant bedrijfsnaam|klant firma|bedrijf|company",
                uitleg:=klantUitleg)
        }
    End Function

    ''' <summary>De velden voor dit doel ('relatie', 'werkbon', of 'eigen').</summary>
    Public Shared Function Voor(doel As String, Optional eigen As Eigen.EigenTabel = Nothing) As List(Of ImportVeld)
        ' The target must match one of the three strings exactly; any other value returns an empty
        ' list rather than raising an error.
        Select Case doel
            Case "relatie"
                Return Relatie()
            Case "werkbon"
                Return Werkbon()
            Case "eigen"
                ' The table may be Nothing here, in which case EigenVelden returns only the row-id
                ' field.
                Return EigenVelden(eigen)
            Case Else
                Return New List(Of ImportVeld)
        End Select
    End Function

    ''' <summary>
    ''' De relatie: alle kolommen vullen de bestaande relatie
    ''' (contact/adres/btw naast de relatie).
    ''' </summary>
    Private Shared Function Relatie() As List(Of ImportVeld)
        ' This is one flat list holding three groups: the relation itself (group ""), its contact
        ' ("contact.") and a second address ("adres."). Labels such as "Naam" repeat across
        ' groups, so only the key tells them apart. Synonyms overlap too, for example "name" sits
        ' under naam, contact.naam and adres.naam, so a synonym alone does not single out one
        ' field. The required flag on contact.naam and adres.naam marks the name within that
        ' group.
        Return New List(Of ImportVeld) From { ' — de Relatie zelf: alleen de naam is essentieel —
            V("naam", "Naam", synoniemen:=
                "name|bedrijfsnaam|bedrijf|firma|firmanaam|company|company name|relatie|relatienaam|relation name|klantnaam|customer name|raison sociale|nom|volledige naam|full name",
                verplicht:=True),
            V("titel", "Titel / rechtsvorm", synoniemen:=
                "title|aanspreking|rechtsvorm|legal form|vorm"),
            V("soort", "Soort (klant, leverancier, beide, onderaannemer)", synoniemen:=
                "type|relatietype|relation type|kind|categorie",
                uitleg:="Bv. klant, leverancier, beide of onderaannemer. Niets ingevuld = klant (bij een nieuwe relatie)."),
            V("klant", "Is klant (ja/nee)", "janee", "is klant|customer|is customer|klant ja nee"),
            V("leverancier", "Is leverancier (ja/nee)", "janee", "is leverancier|supplier|is supplier"),
            V("klantnummer", "Klantnummer", synoniemen:=
                "klantnr|klant nr|customer number|customer nr|customer id|customerid|debiteur|debiteurnummer|klantcode|klant code|ref|referentie|nummer|number|code",
                kanSleutel:=True,
                uitleg:="Leeg bij een nieuwe klant = het volgende nummer, zoals in TALTENIX."),
            V("leveranciersnummer", "Leveranciersnummer", synoniemen:=
                "leveranciernummer|leveranciersnr|leverancier nr|supplier number|supplier nr|supplier id|crediteur|crediteurnummer|leverancierscode",
                kanSleutel:=True), ' — het standaardadres —
            V("straat", "Straat en nummer", synoniemen:=
                "adres|address|street|straat en nummer|straatnaam|adresregel|adresregel 1|address line 1|address 1|rue|adresse"),
            V("postcode", "Postcode", synoniemen:=
                "zip|zipcode|zip code|postal code|postalcode|post code|code postal|cp"),
            V("gemeente", "Gemeente", synoniemen:=
                "plaats|woonplaats|stad|city|town|localite|ville|plaatsnaam"),
            V("land", "Land", synoniemen:=
                "country|pays|landcode|country code|countrycode",
                uitleg:="De landcode (BE, NL, FR, …) of de naam van het land. Niets ingevuld = het land van het bedrijf."),
            V("telefoon", "Telefoon", synoniemen:=
                "tel|tel1|phone|telephone|telefoonnummer|phone number|telephone number|vast"),
            V("telefoon2", "Telefoon 2", synoniemen:="tel2|phone 2|telefoon 2|fax"),
            V("gsm", "Gsm", synoniemen:=
                "mobiel|mobile|mobile phone|cell|cellphone|gsm nummer|portable|mobiele telefoon"),
            V("email", "E-mail", synoniemen:=
                "e mail|mail|emailadres|e mailadres|email address|mailadres|courriel", kanSleutel:=True),
            V("website", "Website", synoniemen:=
                "web|url|internet|site|www|homepage"), ' — het btw-nummer (en wat eraan vastzit) —
            V("btw", "Btw-nummer", synoniemen:=
                "btw nummer|btwnr|btw nr|vat|vat number|vatnumber|vat nr|vat id|ondernemingsnummer|kbo|kbo nummer|enterprise number|tva|numero tva|n tva", kanSleutel:=True,
                uitleg:="Met of zonder landcode, punten of spaties. Een Belgisch nummer wordt nagekeken; een nieuw btw-nummer dat al bestaat bij een andere relatie, geeft een fout."),
            V("btwtype", "Btw-type", synoniemen:=
                "btw type|vat type|vat regime|btw regime|btwregime|btw stelsel",
                uitleg:="De naam (Normaal, Medecontractant, Intracommunautair, …) of het nummer van TALTENIX. Niets ingevuld bij een nieuwe relatie: Normaal als er een btw-nummer is."),
            V("btwtarief", "Btw-tarief (%)", "getal", "btw tarief|btw percentage|vat rate|vat percentage|btw pct|tarief"), ' — de rest —
            V("taal", "Taal", synoniemen:=
                "language|langue|lang|taalcode",
                uitleg:="NL, FR, EN, DE of de naam (Nederlands, …)."),
            V("termijnklant", "Betalingstermijn klant", synoniemen:=
                "betalingstermijn|betaaltermijn|payment term|payment terms|termijn|vervaltermijn",
                uitleg:="Zoals in TALTENIX (bv. 30 dagen) of enkel het aantal dagen (30)."),
            V("termijnleverancier", "Betalingstermijn leverancier", synoniemen:=
                "betalingstermijn leverancier|payment term supplier|termijn leverancier"),
            V("gearchiveerd", "Gearchiveerd (ja/nee)", "janee", "archief|archived|inactief|inactive|niet actief"),
            V("geblokkeerd", "Geblokkeerd (ja/nee)", "janee", "blocked|blokkeren|geblokkeerd ja nee"),
            V("id", "TALTENIX-id (bestaande relatie)", synoniemen:=
                "taltenix id|relatie id|relation id",
                kanSleutel:=True,
                uitleg:="Enkel om bestaande relaties bij te werken; een nieuwe relatie krijgt altijd het volgende id."), ' — het contactpersoon van de relatie: alleen de naam is essentieel —
            V("contact.naam", "Naam", synoniemen:=
                "name|contact|contactpersoon|contactnaam|contact naam|volledige naam|full name|naam contact",
                verplicht:=True),
            V("contact.titel", "Titel", synoniemen:="title|aanspreking|salutation"),
            V("contact.functie", "Functie", synoniemen:=
                "function|job title|jobtitle|role|rol|fonction"),
            V("contact.afdeling", "Afdeling", synoniemen:="department|dienst|service"),
            V("contact.telefoon", "Telefoon", synoniemen:=
                "tel|phone|telephone|telefoonnummer|telefoon werk"),
            V("contact.gsm", "Gsm", synoniemen:="mobiel|mobile|cell|gsm nummer"),
            V("contact.email", "E-mail", synoniemen:="e mail|mail|emailadres|email address"),
            V("contact.taal", "Taal", synoniemen:="language|langue"),
            V("contact.opmerking", "Opmerking", synoniemen:=
                "remark|note|notes|nota|commentaar"), ' — een tweede (leverings)adres: enkel een naam is essentieel —
            V("adres.naam", "Naam", synoniemen:=
                "name|werf|werfnaam|site|locatie|naam werf",
                verplicht:=True),
            V("adres.straat", "Straat en nummer", synoniemen:="adres|address|street|straat en nummer|address line 1"),
            V("adres.extra", "Extra adresregel", synoniemen:="adresregel 2|address line 2|address 2|extra"),
            V("adres.postcode", "Postcode", synoniemen:="zip|zipcode|postal code|post code"),
            V("adres.gemeente", "Gemeente", synoniemen:="plaats|stad|city|town"),
            V("adres.land", "Land", synoniemen:="country|landcode"),
            V("adres.telefoon", "Telefoon", synoniemen:="tel|phone|telephone"),
            V("adres.email", "E-mail", synoniemen:="e mail|mail"),
            V("adres.opmerking", "Opmerking voor de levering", synoniemen:=
                "opmerking|remark|note|instructies|delivery remark"),
            V("adres.standaard", "Standaardadres (ja/nee)", "janee", "standaard|default|is default|hoofdadres")
        }
    End Function

    ''' <summary>
    ''' De velden voor een werkbon: de werkbon zelf, de klant waaraan ze hangt en haar lijnen.
    ''' </summary>
    Private Shared Function Werkbon() As List(Of ImportVeld)
        ' The reference field also accepts the generic synonym "id". The nummer field, because its
        ' field part is "nummer", gets neither its label nor its key as synonyms, so it only
        ' matches the spellings listed here.
        Dim velden As New List(Of ImportVeld) From {
            V("referentie", "Uw referentie (bv. ticketnummer)", synoniemen:=
                "referentie|uw referentie|ref|reference|ticket|ticketnummer|ticket nummer|ticket id|ticketid|" &
                "oproep|oproepnummer|call|call id|callid|extern nummer|externe referentie|external id|external reference|id",
                kanSleutel:=True,
                uitleg:="Het nummer in het systeem van de klant. Als sleutel: een tweede bestand met dezelfde referentie voor dezelfde klant werkt de werkbon bij in plaats van een nieuwe te maken."),
            V("nummer", "Werkbonnummer (bestaande werkbon)", synoniemen:=
                "werkbonnummer|werkbon nummer|werkbon|workdoc|onze werkbon",
                kanSleutel:=True,
                uitleg:="Enkel om bestaande werkbonnen bij te werken; een nieuwe werkbon krijgt altijd het volgende nummer.")
        }
        ' The customer lookup fields come after the two key fields and before the work-order and
        ' line fields; the list order is the order it is built in.
        velden.AddRange(KlantVelden(verplicht:=True))
        ' — de werkbon zelf en de werkbonlijnen —
        velden.AddRange({
            V("datum", "Datum", "datum", "date|aangemaakt|created|created at|gemeld op|melddatum|uitvoeringsdatum|datum uitvoering|planned date",
                uitleg:="Niets ingevuld = vandaag."),
            V("omschrijving", "Omschrijving der werken", synoniemen:=
                "beschrijving|description|werkomschrijving|omschrijving der werken|werkbeschrijving|probleem|problem|melding|onderwerp|subject|titel|title|opdracht|klacht|vraag"),
            V("opmerking", "Opmerking", synoniemen:=
                "remark|notes|note|nota|comment|commentaar|opmerkingen"),
            V("interneopmerking", "Interne opmerking", synoniemen:=
                "interne opmerking|intern|internal|internal note|interne nota"),
            V("onzereferentie", "Onze referentie", synoniemen:=
                "onze referentie|our reference|onze ref"),
            V("contactpersoon", "Contactpersoon", synoniemen:=
                "contact|contact naam|contactnaam|aanvrager|melder|requester|reporter|gemeld door"),
            V("email", "E-mail (voor de werkbon)", synoniemen:=
                "e mail|mail|contact email|contact mail|requester email"),
            V("afspraakvan", "Afspraak van (uur)", "uur", "van|afspraak van|start|starttijd|start time|from|begin|beginuur|afspraak"),
            V("afspraaktot", "Afspraak tot (uur)", "uur", "tot|afspraak tot|einde|eindtijd|end time|to|einduur"),
            V("status", "Status", synoniemen:=
                "state|toestand",
                uitleg:="De naam van de status zoals in TALTENIX, of het nummer."),
            V("technieker", "Technieker(s)", synoniemen:=
                "techniekers|monteur|monteurs|uitvoerder|technician|technicians|employee|werknemer|werknemers|medewerker",
                uitleg:="De naam zoals bij de werknemers in TALTENIX, of het nummer. Meerdere gescheiden door , of ;."),
            V("inaanvraag", "In aanvraag (ja/nee)", "janee", "in aanvraag|aanvraag|requested"),
            V("gepland", "Gepland (ja/nee)", "janee", "planned|ingepland"),
            V("leveringsadres", "Leveringsadres (naam)", synoniemen:=
                "werf|werfadres|adres naam|site|locatie|delivery address",
                uitleg:="De naam van een leveringsadres van de klant. Niets ingevuld = het standaardadres van de klant."),
            V("project", "Project (nummer)", synoniemen:=
                "projectnummer|project nummer|project id|projectid|project nr"),
            V("extra1", "Extra veld 1", synoniemen:="param1"),
            V("extra2", "Extra veld 2", synoniemen:="param2"),
            V("extra3", "Extra veld 3", synoniemen:="param3"),
            V("lijn.artikelcode", "Artikelcode", synoniemen:=
                "artikel|code|artikelnummer|artikel nummer|article|article code|sku|item|item code|itemcode|product code|ref",
                uitleg:="De artikelcode zoals in TALTENIX: dan komen omschrijving, eenheid en prijs van het artikel (de prijsbepaling van de klant). Onbekend = een vrije lijn."),
            V("lijn.omschrijving", "Omschrijving", synoniemen:="description|tekst|text|naam|name|product"),
            V("lijn.aantal", "Aantal", "getal", "hoeveelheid|qty|quantity|amount|stuks"),
            V("lijn.eenheid", "Eenheid", synoniemen:="unit|eh|uom"),
            V("lijn.prijs", "Eenheidsprijs (excl. btw)", "getal", "prijs|eenheidsprijs|price|unit price|unitprice|verkoopprijs",
                uitleg:="Enkel als je de prijs uit het bestand wil; anders de prijs van het artikel.")
        })
        ' The result runs as: reference and number, the five customer fields, the header fields,
        ' then the fields with group "lijn" that describe one line each. Note that "ref" is a
        ' synonym of both referentie and lijn.artikelcode.
        Return velden
    End Function

    ''' <summary>
    ''' Builds the fields for a user-defined table: first a row id, then fields that depend on what
    ''' the table is linked to, then one field per column of the table.
    ''' </summary>
    Private Shared Function EigenVelden(t As Eigen.EigenTabel) As List(Of ImportVeld)
        ' With field part "id", this field matches only the explicit synonym "rij id" and not its
        ' label.
        Dim velden As New List(Of ImportVeld) From {
            V("id", "Rij-id (bestaande rij)", synoniemen:="rij id", kanSleutel:=True,
                uitleg:="Enkel om bestaande rijen bij te werken.")
        }
        ' Without a table, only the row-id field is offered.
        If t Is Nothing Then Return velden
        ' — wat de koppeling van de tabel meebrengt: de relatie bereikbaar zoals bij een werkbon —
        If t.Koppeling = "relatie" Then velden.AddRange(KlantVelden(verplicht:=True))
        ' A table linked to a project gets one extra field that names the project by number.
        If t.Koppeling = "project" Then
            velden.Add(V("projectkoppeling", "Project (nummer)", synoniemen:="project|projectnummer|project nummer|project id",
                uitleg:="Het project waaraan de rij hangt."))
        End If
        ' — de velden van de tabel: de sleutel is een synoniem, het label komt er in V bij —
        For Each veld In t.Velden
            ' The table's field kinds fold into the four import kinds: "getal" and "bedrag" both
            ' become "getal", and every other kind, including keuze, klant and project, is read as
            ' "tekst".
            Dim soort = "tekst"
            Select Case veld.Soort
                Case "getal", "bedrag" : soort = "getal"
                Case "datum" : soort = "datum"
                Case "janee" : soort = "janee"
            End Select
            Dim uitleg = ""
            ' For a choice field, the explanation lists the allowed values; with KeuzeLijst
            ' {"A","B"} it reads the translated prefix followed by "A, B.".
            If veld.Soort = "keuze" Then uitleg = VertaalFuncties.Vt("Een van: ") & String.Join(", ", veld.KeuzeLijst) & "."
            ' Only one of these three checks can match, since each compares the same Soort to a
            ' different value.
            If veld.Soort = "klant" Then uitleg = "Het klantnummer (of het TALTENIX-id) van de relatie."
            If veld.Soort = "project" Then uitleg = "Het nummer van het project."
            ' The "v_" prefix keeps table fields apart from fixed keys such as "id" or
            ' "klantnummer". Every table field may serve as a match key. With Sleutel "kleur" and
            ' Label "Kleur", the key is "v_kleur" and the synonyms are the normalized "kleur",
            ' "Kleur" and "v_kleur", with duplicates then removed.
            velden.Add(V("v_" & veld.Sleutel, veld.Label, soort, veld.Sleutel,
                veld.Verplicht, kanSleutel:=True, uitleg:=uitleg))
        Next
        ' The order is the row id, then any link fields, then the table fields in the table's own
        ' order.
        Return velden
    End Function

End Class

End Namespace
