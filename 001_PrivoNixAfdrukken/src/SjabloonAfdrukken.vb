' Supplies the building blocks for printing documents through an HTML template. For each document
' kind, a layout key selects the tables: Tabel picks the header table, and KopSql and LijnenSql
' build the header and line queries from it, filtered on @nummer (and on @type for invoices).
' House-style settings stored as JSON become Huisstijl objects or a one-line summary, and company
' rows become address lines or choice records. Per-language labels and titles, keyed by the
' document's language number, sit beside helpers that turn plain text into HTML, CSS string
' content or an image MIME type. The Uitleg dictionary describes every template field for the
' user.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports Dapper
Imports Microsoft.Data.SqlClient

''' <summary>
''' Afdrukken volgens een html-sjabloon met velden: de huisstijlen, de uitleg bij de velden, de standaard
''' sjabloon, de labels in de taal van het document en de SQL voor de kop en de lijnen van een document.
''' </summary>
Partial Public Class SjabloonAfdrukken
    Implements IAfdrukken, IHuisstijlen

    ''' <summary>
    ''' Besides running queries, the database object supplies the Sys prefix that LijnenSql places
    ''' in front of the vat_code table, which is not under the TALTENIX schema.
    ''' </summary>
    Private ReadOnly _db As PrivoNix.Data.TaltenixDatabase
    Private ReadOnly _crystal As IAfdrukken

    ' De huisstijl en de historiek ervan in de database.
    Private Const MaakTabel As String = "
IF OBJECT_ID(N'TALTENIX.erp_huisstijl', N'U') IS NULL
CREATE TABLE TALTENIX.erp_huisstijl (
    soort nvarchar(40) NOT NULL CONSTRAINT PK_erp_huisstijl PRIMARY KEY,
    instellingen nvarchar(max) NOT NULL, ts_modif datetime NULL, user_modif nvarchar(15) NULL);
IF OBJECT_ID(N'TALTENIX.erp_huisstijl_historiek', N'U') IS NULL
CREATE TABLE TALTENIX.erp_huisstijl_historiek (
    id int IDENTITY(1, 1) NOT NULL CONSTRAINT PK_erp_huisstijl_historiek PRIMARY KEY,
    soort nvarchar(40) NOT NULL, instellingen nvarchar(max) NOT NULL, ts datetime NOT NULL, user_modif nvarchar(15) NULL);"

    Private Const Versies As Integer = 30

    ''' <summary>De kolommen van de bedrijfsgegevens.</summary>
    Private Const BedrijfKolommen As String = "ISNULL(name, N'') AS name, ISNULL(street, N'') AS street, ISNULL(zipcode, N'') AS zipcode, ISNULL(city, N'') AS city,
       ISNULL(tel, N'') AS tel, ISNULL(fax, N'') AS fax, ISNULL(email, N'') AS email, ISNULL(website, N'') AS website, ISNULL(bankrelation1, N'') AS bank1,
       ISNULL(bankrelation2, N'') AS bank2, ISNULL(registrationnr, N'') AS registrationnr, ISNULL(commer_register, N'') AS commer_register"

    ''' <summary>De uitleg bij elk veld van het sjabloon.</summary>
    Private Shared ReadOnly Uitleg As New Dictionary(Of String, String) From {
        {"document.titel", "Factuur of Creditnota, in de taal van de factuur"},
        {"document.nummer", "Nummer van de factuur"},
        {"taal", "Taal van het document: nl, fr, en of de (bv. {{ if taal == ""fr"" }}…{{ end }})"},
        {"document.datum", "Factuurdatum"},
        {"document.vervaldag", "Vervaldag (leeg op een creditnota)"},
        {"document.onze_ref", "Onze referentie"},
        {"document.uw_ref", "Referentie van de klant"},
        {"document.project", "Project: nummer en naam"},
        {"document.projectadres", "Adres van het project"},
        {"document.betalingstermijn", "Betalingstermijn (bv. 30 dagen)"},
        {"document.ogm", "Gestructureerde mededeling (+++…+++)"},
        {"document.vermeldingen", "Wettelijke vermeldingen (medecontractant, intracommunautair, 6 %)"},
        {"document.credit", "Waar op een creditnota (voor {{ if document.credit }})"},
        {"document.kopie", "Waar als de factuur al eens afgedrukt is"},
        {"klant.naam", "Naam van de klant"},
        {"klant.tav", "Ter attentie van (titel en contactpersoon)"},
        {"klant.adres", "Adres van de klant (meerdere regels)"},
        {"klant.btw", "Btw-nummer van de klant"},
        {"klant.nummer", "Klantnummer"},
        {"bedrijf.naam", "Naam van je bedrijf (het facturatiebedrijf van het document)"},
        {"bedrijf.adres", "Adres van je bedrijf"},
        {"bedrijf.btw", "Btw-nummer van je bedrijf"},
        {"bedrijf.rekening", "Rekeningnummer (IBAN), ook in de betaalcode"},
        {"bedrijf.tel", "Telefoon"},
        {"bedrijf.email", "E-mail"},
        {"bedrijf.website", "Website"},
        {"bedrijf.ondernemingsnummer", "Ondernemingsnummer (KBO; anders het registratienummer)"},
        {"bedrijf.kbo", "KBO-nummer"},
        {"bedrijf.registratienummer", "Registratienummer"},
        {"bedrijf.bic", "BIC van de rekening (in te vullen bij Lay-outs)"},
        {"bedrijf.rekening2", "Tweede rekeningnummer"},
        {"bedrijf.fax", "Fax"},
        {"bedrijf.id", "Nummer van het facturatiebedrijf (0 = geen)"},
        {"totaal.lijnen", "Som van de lijnen"},
        {"totaal.klantkorting", "Klantkorting (bedrag; leeg = geen)"},
        {"totaal.excl", "Totaal excl. btw"},
        {"totaal.btw", "Totaal btw"},
        {"totaal.incl", "Totaal incl. btw"},
        {"totaal.betaald", "Al betaald (leeg = niets)"},
        {"totaal.te_betalen", "Te betalen"},
        {"totaal.betalingskorting", "Tekst over de korting bij snelle betaling"},
        {"l.tekst", "Waar bij een tekstlijn (zonder aantal en bedrag)"},
        {"l.artikel", "Artikelnummer"},
        {"l.omschrijving", "Omschrijving"},
        {"l.aantal", "Aantal"},
        {"l.eenheid", "Eenheid"},
        {"l.eenheidsprijs", "Eenheidsprijs (met bijdragen)"},
        {"l.korting", "Korting op de lijn"},
        {"l.btw", "Btw-tarief"},
        {"l.totaal", "Totaal van de lijn"},
        {"b.tarief", "Btw-tarief"},
        {"b.basis", "Maatstaf van heffing"},
        {"b.bedrag", "Btw-bedrag"},
        {"qr", "Betaalcode (afbeelding; leeg = geen)"},
        {"stijl.ontwerp", "Het gekozen ontwerp (modern, klassiek, compact, briefpapier)"},
        {"document.soort", "factuur, leveringsbon, werkbon, verkoopofferte, orderbevestiging, werkvoorbereiding of bestelbon"},
        {"document.leveradres", "Bestelbon: waar de leverancier moet leveren"},
        {"document.besteld_door", "Bestelbon: wie bestelde"},
        {"document.klantnummer", "Bestelbon: ons klantnummer bij de leverancier (leverancierskoppeling)"},
        {"document.leveranciersnummer", "Bestelbon: ons nummer voor de leverancier (leveranciersnummer)"},
        {"leverancier.naam", "Naam van de leverancier"},
        {"leverancier.adres", "Adres van de leverancier (meerdere regels)"},
        {"leverancier.tav", "Ter attentie van (contactpersoon bij de leverancier)"},
        {"leverancier.btw", "Btw-nummer van de leverancier"},
        {"leverancier.klantnummer", "Ons klantnummer bij de leverancier"},
        {"leverancier.leveranciersnummer", "Ons nummer voor de leverancier"},
        {"l.ref_leverancier", "Bestelbon: code van het artikel bij de leverancier"},
        {"l.brutoprijs", "Bestelbon: brutoprijs (catalogusprijs vóór korting)"},
        {"document.geldig_tot", "Offerte: geldig tot"},
        {"document.leverdatum", "Leverdatum (offerte, order)"},
        {"document.afspraak", "Werkbon: dag en uur van de afspraak"},
        {"document.technieker", "Werkbon: de techniekers"},
        {"document.einddatum", "Werkbon: einde der werken"},
        {"document.werkbeschrijving", "Werkbon: omschrijving der werken"},
        {"document.opmerking", "Werkbon: opmerkingen"},
        {"document.opmerking_kop", "Opmerking 1 en 2 van het document"},
        {"document.handtekening", "Werkbon: handtekening van de klant (afbeelding; leeg = geen)"},
        {"document.handtekening_naam", "Werkbon: naam van wie tekende"},
        {"document.prijzen", "Onwaar als de gebruiker 'prijzen verbergen' koos"},
        {"l.plaats", "Locatie en plaats in het magazijn"},
        {"l.leverdatum", "Leverdatum van de lijn"},
        {"k.sleutel", "Welke kolom (artikel, omschrijving, …): de waarde in de lijn is l[k.sleutel]"},
        {"k.titel", "Titel boven de kolom"},
        {"k.breedte", "Breedte (bv. 22mm; leeg = vanzelf)"},
        {"k.rechts", "Waar bij bedragen en aantallen"},
        {"v.label", "Naam van het veld in de kop"},
        {"v.waarde", "Waarde van het veld in de kop"},
        {"u.datum", "Datum"},
        {"u.medewerker", "Wie"},
        {"u.omschrijving", "Wat (met de lange omschrijving als die mee moet)"},
        {"u.van_tot", "Van – tot"},
        {"u.uren", "Uren"},
        {"u.km", "Km"}
    }

    Public Sub New(db As PrivoNix.Data.TaltenixDatabase, crystal As IAfdrukken)
        _db = db
        _crystal = crystal
    End Sub

    ''' <summary>De JSON-string uit de database tot een Huisstijl maken.</summary>
    Private Shared Function UitJson(json As String) As Huisstijl
        ' Blank or whitespace-only JSON gives a default Huisstijl instead of an error.
        If String.IsNullOrWhiteSpace(json) Then Return New Huisstijl
        ' A JSON literal null makes Deserialize return Nothing, which is also replaced by a
        ' default Huisstijl; malformed JSON is not caught here, unlike in Samenvatting.
        Return If(System.Text.Json.JsonSerializer.Deserialize(Of Huisstijl)(json), New Huisstijl)
    End Function

    ''' <summary>De sleutel van de lay-outsoort van het document.</summary>
    Public Shared Function Sleutelnaam(soort As DocumentSoort) As String
        ' When Layoutsoorten.Van has no entry for the kind, the null-conditional gives Nothing and
        ' the result becomes an empty string.
        Return If(Layoutsoorten.Van(soort)?.Sleutel, "")
    End Function

    ''' <summary>Een korte tekst die de huisstijl samenvat.</summary>
    Private Shared Function Samenvatting(json As String) As String
        Dim h As Huisstijl
        ' Any deserialization failure yields an empty summary rather than an exception, so one bad
        ' stored row cannot stop a list of summaries.
        Try
            h = System.Text.Json.JsonSerializer.Deserialize(Of Huisstijl)(json)
        Catch
            Return ""
        End Try
        If h Is Nothing Then Return ""

        ' bv. "niet in gebruik, Klassiek, zwart, zonder logo, eigen sjabloon"
        Dim ontwerp = Huisstijl.Ontwerpen.FirstOrDefault(Function(t) t.Item1 = h.Ontwerp).Item2

        ' Empty parts are dropped; in VB, Nothing compares equal to "", so a missing Kleur is
        ' dropped too. For example, Gebruiken True, Kleur "zwart", no logo and a blank Sjabloon
        ' give "in gebruik, Klassiek, zwart, zonder logo".
        Return String.Join(", ", {If(h.Gebruiken, "in gebruik", "niet in gebruik"), If(ontwerp, "Modern"), h.Kleur, If(h.Logo IsNot Nothing, "met logo", "zonder logo"), If(String.IsNullOrWhiteSpace(h.Sjabloon), "", "eigen sjabloon")}.Where(Function(x) x <> ""))
    End Function

    Public Function RecenteDocumentenAsync(soort As String, aantal As Integer, Optional bedrijfId As Integer = -1) As Task(Of List(Of LayoutDocumentKeuze)) Implements IHuisstijlen.RecenteDocumentenAsync
        ' Forwards all three arguments unchanged to RecenteMetKlantAsync, so the default bedrijfId
        ' of -1 reaches it as is.
        Return RecenteMetKlantAsync(soort, aantal, bedrijfId)
    End Function

    Private Shared Function Keuze(id As Integer, bedrijf As Bedrijf) As LayoutBedrijfKeuze
        ' Trim is called without a null check, so each trimmed field must be non-Nothing;
        ' BedrijfKolommen returns empty strings instead of NULL for most of them. The address is
        ' the BedrijfAdres lines joined with ", ", e.g. "Kerkstraat 1, 9000 Gent"; Bic is copied
        ' untrimmed.
        Return New LayoutBedrijfKeuze With {
            .Id = id,
            .Naam = bedrijf.name.Trim(),
            .Adres = String.Join(", ", BedrijfAdres(bedrijf)),
            .Btw = bedrijf.vat.Trim(),
            .Kbo = bedrijf.commer_register.Trim(),
            .Iban = bedrijf.bank1.Trim(),
            .Iban2 = bedrijf.bank2.Trim(),
            .Tel = bedrijf.tel.Trim(),
            .Email = bedrijf.email.Trim(),
            .Website = bedrijf.website.Trim(),
            .Bic = bedrijf.bic}
    End Function

    Public Shared Function BicSleutel(iban As String) As String
        ' Passes the IBAN unchanged to the Betaalbestand helper and returns its key.
        Return PrivoNix.Aankoop.Betaalbestand.BicSleutel(iban)
    End Function

    Public Function StandaardSjabloon(soort As String) As String Implements IHuisstijlen.StandaardSjabloon
        ' The soort argument is not used: every kind gets the same embedded HTML resource, read as
        ' UTF-8, and both the stream and the reader are disposed by the Using blocks.
        Using stream As Stream = GetType(SjabloonAfdrukken).Assembly.GetManifestResourceStream("PrivoNix.Afdrukken.document.html")
            Using reader As New StreamReader(stream, Encoding.UTF8)
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function

    Friend Shared Function BedrijfAdres(bedrijf As Bedrijf) As List(Of String)
        ' A Nothing zipcode becomes an empty string, so the prefix check below never sees Nothing.
        Dim postcode As String = If(bedrijf.zipcode, "").Trim()
        ' A leading two-letter country prefix is removed only when more follows it: "BE-9000"
        ' becomes "9000" and "NL 1234 AB" becomes "1234 AB", while a bare "AB" stays as it is.
        If postcode.Length > 2 AndAlso Char.IsLetter(postcode(0)) AndAlso Char.IsLetter(postcode(1)) Then
            postcode = postcode.Substring(2).TrimStart(New Char() {"-"c, " "c})
        End If
        ' The VB Trim around the second line removes the stray space when the postcode or the city
        ' is missing, so "9000" with no city gives "9000".
        Dim regels As String() = {If(bedrijf.street, "").Trim(), Trim(postcode & " " & If(bedrijf.city, "").Trim())}
        ' Blank lines are dropped, so a company with no street, postcode or city gives an empty
        ' list, not empty strings.
        Return regels.Where(Function(x) x <> "").ToList()
    End Function

    Private Shared Function EigenTitel(sleutel As String, taal As Integer, terugname As Boolean) As String
        ' Language numbers follow EigenLabels, where 2 is French and 4 is German; only the
        ' combinations listed below have their own title.
        Select Case taal
            Case 2
                ' A return delivery (terugname) gets no own French title, whereas a bestelbon gets
                ' one whether or not it is a return.
                If sleutel = "leveringsbon" AndAlso Not terugname Then Return "Bon de livraison"
                If sleutel = "bestelbon" Then Return "Bon de commande"
            Case 4
                If sleutel = "leveringsbon" AndAlso Not terugname Then Return "Lieferschein"
                If sleutel = "werkbon" Then Return "Arbeitsschein"
                If sleutel = "werkvoorbereiding" Then Return "Arbeitsvorbereitung"
        End Select
        ' An empty string means no own title for this key and language, e.g. language 3 with any
        ' key, or language 2 with werkbon.
        Return ""
    End Function

    Private Shared Function EigenLabels(taal As Integer) As Dictionary(Of String, String)
        ' A new dictionary is built on every call, so a caller can change the labels it gets
        ' without affecting later calls.
        Select Case taal
            Case 2
                ' The betalingskorting text keeps a {0} placeholder for the number of days;
                ' formatted with 8 it reads "Escompte en cas de paiement dans les 8 jours".
                Return New Dictionary(Of String, String) From {
                    {"te_betalen", "À payer"}, {"pagina", "Page"}, {"mededeling", "Communication"}, {"kopie", "COPIE"},
                    {"tav", "À l'att. de"}, {"betaalcode", "Scannez pour payer"}, {"subtotaal", "Sous-total"},
                    {"betalingskorting", "Escompte en cas de paiement dans les {0} jours"}, {"geldig_tot", "Valable jusqu'au"},
                    {"afspraak", "Rendez-vous"}, {"technieker", "Technicien(s)"}, {"contact", "Personne de contact"},
                    {"medewerker", "Collaborateur"}, {"uren", "Heures"}, {"km", "Km"}, {"van_tot", "De – à"},
                    {"plaats", "Emplacement"}, {"leveradres", "Adresse de livraison"}, {"ons_klantnummer", "Notre n° client"},
                    {"ref_leverancier", "Votre code"}, {"brutoprijs", "Prix brut"}, {"besteld_door", "Commandé par"},
                    {"leveranciersnummer", "N° fournisseur"}}
            Case 3
                Return New Dictionary(Of String, String) From {
                    {"te_betalen", "To pay"}, {"pagina", "Page"}, {"mededeling", "Reference"}, {"kopie", "COPY"},
                    {"tav", "Attn."}, {"betaalcode", "Scan to pay"}, {"subtotaal", "Subtotal"},
                    {"betalingskorting", "Discount for payment within {0} days"}, {"geldig_tot", "Valid until"},
                    {"afspraak", "Appointment"}, {"technieker", "Technician(s)"}, {"contact", "Contact person"},
                    {"medewerker", "Employee"}, {"uren", "Hours"}, {"km", "Km"}, {"van_tot", "From – to"},
                    {"plaats", "Location"}, {"leveradres", "Delivery address"}, {"ons_klantnummer", "Our customer no."},
                    {"ref_leverancier", "Your code"}, {"brutoprijs", "Gross price"}, {"besteld_door", "Ordered by"},
                    {"leveranciersnummer", "Supplier no."}}
            Case 4
                ' Only the German set has a handtekening entry, and only the Dutch set has
                ' btw_bedrag, so a lookup of either key must cope with its absence in the other
                ' languages.
                Return New Dictionary(Of String, String) From {
                    {"handtekening", "Name + Unterschrift"}, {"te_betalen", "Zu zahlen"}, {"pagina", "Seite"},
                    {"mededeling", "Verwendungszweck"}, {"kopie", "KOPIE"}, {"tav", "z. H."},
                    {"betaalcode", "Zum Bezahlen scannen"}, {"subtotaal", "Zwischensumme"},
                    {"betalingskorting", "Skonto bei Zahlung innerhalb von {0} Tagen"}, {"geldig_tot", "Gültig bis"},
                    {"afspraak", "Termin"}, {"technieker", "Techniker"}, {"contact", "Ansprechpartner"},
                    {"medewerker", "Mitarbeiter"}, {"uren", "Stunden"}, {"km", "Km"}, {"van_tot", "Von – bis"},
                    {"plaats", "Lagerplatz"}, {"leveradres", "Lieferadresse"}, {"ons_klantnummer", "Unsere Kundennr."},
                    {"ref_leverancier", "Ihre Art.-Nr."}, {"brutoprijs", "Bruttopreis"}, {"besteld_door", "Bestellt von"},
                    {"leveranciersnummer", "Lieferantennr."}}
            Case Else
                ' Language 1, and any number not handled above such as 0 or 5, gets the Dutch
                ' labels; KopSql turns a NULL or 0 document language into 1, so such documents
                ' land here.
                Return New Dictionary(Of String, String) From {
                    {"btw_bedrag", "BTW-bedrag"}, {"te_betalen", "Te betalen"}, {"pagina", "Pagina"},
                    {"mededeling", "Mededeling"}, {"kopie", "KOPIE"}, {"tav", "T.a.v."},
                    {"betaalcode", "Scan om te betalen"}, {"subtotaal", "Subtotaal"},
                    {"betalingskorting", "Korting bij betaling binnen {0} dagen"}, {"geldig_tot", "Geldig tot"},
                    {"afspraak", "Afspraak"}, {"technieker", "Technieker(s)"}, {"contact", "Contactpersoon"},
                    {"medewerker", "Medewerker"}, {"uren", "Uren"}, {"km", "Km"}, {"van_tot", "Van – tot"},
                    {"plaats", "Plaats"}, {"leveradres", "Leveradres"}, {"ons_klantnummer", "Ons klantnummer"},
                    {"ref_leverancier", "Uw code"}, {"brutoprijs", "Brutoprijs"}, {"besteld_door", "Besteld door"},
                    {"leveranciersnummer", "Leveranciersnummer"}}
        End Select
    End Function

    Private Shared Function HtmlEncodeOrEmpty(s As String) As String
        ' Nothing is encoded as an empty string instead of failing.
        Return WebUtility.HtmlEncode(If(s, ""))
    End Function

    ''' <summary>Tekst als html: html blijft html, gewone tekst wordt gecodeerd met een regeleinde per regel.</summary>
    Public Shared Function AlsHtml(tekst As String) As String
        ' Surrounding whitespace is removed first, so text of only spaces or line breaks gives "".
        Dim t As String = If(tekst, "").Trim()
        If t = "" Then
            Return ""
        ElseIf Regex.IsMatch(t, "<(p|div|br|b|strong|i|em|u|span|ul|ol|li|h[1-6]|font|a|img|table)\b", RegexOptions.IgnoreCase) Then
            ' Recognised HTML is returned unencoded, exactly as stored apart from trimming.
            Return t
        Else
            Return Meerdere(t)
        End If
    End Function

    ''' <summary>
    ''' Encoding happens before the &lt;br&gt; tags are inserted, so the inserted tags themselves
    ''' stay unencoded.
    ''' </summary>
    Private Shared Function Meerdere(s As String) As String
        ' CRLF is replaced before LF and CR on their own, so a Windows line end gives one <br>
        ' instead of two. For example, "a < b" + CRLF + "c" becomes "a &lt; b<br>c".
        Return HtmlEncodeOrEmpty(If(s, "").Trim()).Replace(vbCrLf, "<br>").Replace(vbLf, "<br>").Replace(vbCr, "<br>")
    End Function

    Private Shared Function CssTekst(s As String) As String
        ' Escapes text for a double-quoted CSS string. The backslash is doubled first, so the
        ' backslashes added by the later escapes stay single. A "<" becomes the CSS escape \3C and
        ' a line feed becomes \A, each followed by a space that ends the hex escape; for example
        ' a"b, a line feed and c gives a\"b\A c.
        Return s.Replace("\", "\\").Replace("""", "\""").Replace("<", "\3C ").Replace(vbLf, "\A ")
    End Function

    Private Shared Function Mime(bytes As Byte()) As String
        ' Arrays of 4 bytes or fewer skip every check and end as image/png.
        If bytes.Length > 4 AndAlso bytes(0) = 137 AndAlso bytes(1) = 80 Then
            Return "image/png"
        ElseIf bytes.Length > 4 AndAlso bytes(0) = 255 AndAlso bytes(1) = 216 Then
            Return "image/jpeg"
        ElseIf bytes.Length > 4 AndAlso bytes(0) = 60 Then
            Return "image/svg+xml"
        Else
            ' Any content that matches none of the checks is labelled image/png.
            Return "image/png"
        End If
    End Function

    Private Shared Function Tabel(sleutel As String) As String
        ' KopSql and LijnenSql compare against these exact returned names, so renaming one here
        ' also changes which columns and joins those queries use.
        Select Case sleutel
            Case "factuur"
                Return "invoice"
            Case "leveringsbon"
                Return "delivery"
            Case "werkbon"
                Return "workdoc"
            Case "verkoopofferte"
                Return "sales_estimate"
            Case "bestelbon"
                ' ORDER is a reserved word in T-SQL, so this table name must stay in square
                ' brackets to be usable in the FROM clause.
                Return "[order]"
            Case Else
                ' orderbevestiging, werkvoorbereiding and any unknown key all read from
                ' order_customer.
                Return "order_customer"
        End Select
    End Function

    Private Shared Function TitelId(sleutel As String, credit As Boolean, terugname As Boolean) As Integer
        ' The credit flag matters only for factuur and the terugname flag only for leveringsbon;
        ' the other kinds always give one fixed number.
        Select Case sleutel
            Case "factuur"
                Return If(credit, 414, 933)
            Case "leveringsbon"
                Return If(terugname, 2918, 1021)
            Case "werkbon"
                Return 2291
            Case "verkoopofferte"
                Return 1634
            Case "orderbevestiging"
                Return 1632
            Case "bestelbon"
                Return 1623
            Case Else
                ' werkvoorbereiding and any other unlisted key all fall into this branch.
                Return 2699
        End Select
    End Function

    Private Shared Function KopSql(sleutel As String) As String
        Dim tabelNaam As String = Tabel(sleutel)
        Dim isFactuur As Boolean = sleutel = "factuur"
        Dim isWerkbon As Boolean = sleutel = "werkbon"
        Dim isBestelbon As Boolean = sleutel = "bestelbon"
        ' Only these tables have a VAT-exclusive total; for the other kinds the excl column is the
        ' constant 0.
        Dim heeftExcl As Boolean = tabelNaam = "invoice" OrElse tabelNaam = "delivery" OrElse tabelNaam = "order_customer"
        ' bestelbon is tested by key because its table name is the bracketed "[order]".
        Dim heeftLeverdatum As Boolean = tabelNaam = "sales_estimate" OrElse tabelNaam = "order_customer" OrElse isBestelbon
        ' Columns that a table lacks are filled with typed constants, so the header query returns
        ' the same columns, with the same types, for every kind.
        Dim geenDatum As String = "CAST(NULL AS datetime)"
        ' Placeholders {0} to {19} are filled only from fixed fragments and from the table name
        ' given by Tabel; the document itself is chosen through @nummer, and for factuur also
        ' through @type, which the caller must then supply.
        Return String.Format("
SELECT d.id, ISNULL(d.name, N'') AS name, ISNULL(d.title, N'') AS title, ISNULL(d.contact_name, N'') AS contact_name, ISNULL(d.street, N'') AS street,
       ISNULL(d.zipcode, N'') AS zipcode, ISNULL(d.city, N'') AS city, ISNULL(d.vat, N'') AS vat, ISNULL(NULLIF(d.language, 0), 1) AS language,
       d.date AS datum, d.date_expiration AS vervaldag, {0} AS leverdatum,
       ISNULL(d.ref, N'') AS ref, ISNULL(d.ref_cust, N'') AS ref_cust, ISNULL(d.relation_ref, N'') AS relation_ref,
       ISNULL(d.relation_id, 0) AS relation_id, ISNULL(d.project_id, N'') AS project_id, ISNULL(d.project_name, N'') AS project_name,
       ISNULL(CAST(pa.txt AS nvarchar(max)), N'') AS project_address, ISNULL(d.payment_term, N'') AS payment_term,
       {1} AS ogm,
       ISNULL(d.customer_discount, 0) AS customer_discount, ISNULL(d.payment_discount, 0) AS payment_discount, ISNULL(d.delay, 0) AS delay,
       {2} AS excl, ISNULL(d.total_price, 0) AS incl, ISNULL(d.total_paid, 0) AS betaald,
       {3} AS printed,
       {4} AS bedrijf_id,
       ISNULL(d.vat_type, 0) AS vat_type, ISNULL(d.vat_code, 0) AS vat_code, ISNULL(NULLIF(d.country, 0), 1) AS country,
       {5} AS terugname,
       {6} AS opmerking_kop,
       {7} AS afspraak_van, {8} AS afspraak_tot,
       {9} AS einddatum,
       {10} AS werkbeschrijving,
       {11} AS opmerking,
       {12} AS handtekening_naam,
       {13} AS leveranciersnummer,
       {14} AS besteld_door
FROM TALTENIX.{15} AS d
LEFT JOIN TALTENIX.txt AS pa ON pa.txt_id = d.project_address AND d.project_address > 0
{16}
{17}
{18}
WHERE d.id = @nummer{19}",
            If(heeftLeverdatum, "d.delivery_date", geenDatum),
            If(isFactuur, "ISNULL(d.OGM, N'')", "N''"),
            If(heeftExcl, "ISNULL(d.total_price_vat_excl, 0)", "0"),
            If(isFactuur, "CAST(ISNULL(d.fl_printed, 0) AS bit)", "CAST(0 AS bit)"),
            If(isFactuur, "ISNULL(d.invoice_company, 0)", "ISNULL(p.invoice_company, 0)"),
            If(tabelNaam = "delivery", "CAST(ISNULL(d.fl_returnmentDoc, 0) AS bit)", "CAST(0 AS bit)"),
            If(isWerkbon, "N''", "LTRIM(RTRIM(ISNULL(d.remark1, N'') + CASE WHEN ISNULL(d.remark2, N'') <> N'' THEN NCHAR(10) + d.remark2 ELSE N'' END))"),
            If(isWerkbon, "d.appointment_time", geenDatum),
            If(isWerkbon, "d.appointment_time_to", geenDatum),
            If(isWerkbon, "d.date_end", geenDatum),
            If(isWerkbon, "ISNULL(CAST(wd.txt AS nvarchar(max)), N'')", "N''"),
            If(isWerkbon, "ISNULL(CAST(wr.txt AS nvarchar(max)), N'')", "N''"),
            If(isWerkbon, "ISNULL(d.signature_name, N'')", "N''"),
            If(isBestelbon, "ISNULL(rl.ref_supp, N'')", "N''"),
            If(isBestelbon, "COALESCE(NULLIF(LTRIM(RTRIM(d.resource_1)), N''), d.user_crea, N'')", "N''"),
            tabelNaam,
            If(isFactuur, "", "LEFT JOIN TALTENIX.project AS p ON p.id = d.project_id AND ISNULL(d.project_id, N'') <> N''"),
            If(isBestelbon, "LEFT JOIN TALTENIX.relation AS rl ON rl.id = d.relation_id", ""),
            If(isWerkbon, "LEFT JOIN TALTENIX.txt AS wd ON wd.txt_id = d.workdescr AND d.workdescr > 0 LEFT JOIN TALTENIX.txt AS wr ON wr.txt_id = d.remark AND d.remark > 0", ""),
            If(isFactuur, " AND d.type = @type", ""))
    End Function

    ''' <summary>
    ''' This is an instance method, unlike KopSql, because it needs the database's Sys prefix for
    ''' the vat_code join.
    ''' </summary>
    Private Function LijnenSql(sleutel As String) As String
        Dim tabelNaam As String = Tabel(sleutel)
        Dim isBestelbon As Boolean = sleutel = "bestelbon"
        ' Each header table maps to its line table; for bestelbon the header "[order]" reads
        ' order_line, and every other order_customer kind reads order_line_customer.
        Dim lijnTabel As String = If(tabelNaam = "invoice", "invoice_line", If(tabelNaam = "delivery", "delivery_line", If(tabelNaam = "sales_estimate", "sales_estimate_line", If(tabelNaam = "workdoc", "workdoc_material", If(isBestelbon, "order_line", "order_line_customer")))))
        ' Invoice lines are filtered on @type as well, werkbon material lines link through
        ' workdoc_id, and every other line table links through invoice_id.
        Dim voorwaarde As String = If(tabelNaam = "invoice", "l.invoice_id = @nummer AND l.type = @type", If(tabelNaam = "workdoc", "l.workdoc_id = @nummer", "l.invoice_id = @nummer"))
        ' The place is the location name, followed by " / " and the position when one is set:
        ' "Magazijn A" and "R3" give "Magazijn A / R3".
        Dim heeftPlaats As Boolean = tabelNaam = "delivery" OrElse tabelNaam = "order_customer" OrElse tabelNaam = "workdoc"
        Dim heeftLeverdatum As Boolean = tabelNaam <> "invoice"
        ' For werkbon and leveringsbon, an empty or NULL call_id falls back to the line's ref; the
        ' other kinds return call_id or an empty string.
        Dim artikel As String = If(tabelNaam = "workdoc" OrElse tabelNaam = "delivery", "COALESCE(NULLIF(l.call_id, N''), NULLIF(l.ref, N''), N'')", "ISNULL(l.call_id, N'')")
        ' A bestelbon prices its lines at cost price, while the other kinds use the selling unit
        ' price.
        Dim prijs As String = If(isBestelbon, "ISNULL(l.costprice, 0)", "ISNULL(l.unit_price, 0)")
        ' The levy is the sum of the three levy columns, each counted as 0 when NULL, except for a
        ' bestelbon, where it is always 0.
        Dim heffing As String = If(isBestelbon, "CAST(0 AS float)", "ISNULL(l.auvibel, 0) + ISNULL(l.bebat, 0) + ISNULL(l.recupel_excl, 0)")
        ' Lines come back in seq_nr order; a document with no lines gives an empty result, not an
        ' error.
        Return String.Format("
SELECT {0} AS call_id, ISNULL(CAST(l.descr AS nvarchar(max)), N'') AS descr, ISNULL(l.quantity, 0) AS quantity, ISNULL(l.unit, N'') AS unit,
       {1} AS unit_price, ISNULL(l.discount, 0) AS discount,
       {2} AS heffing, ISNULL(l.vat_code, 0) AS vat_code, ISNULL(v.percentage, 0) AS pct,
       {3} AS leverdatum,
       {4} AS plaats,
       {5} AS ref_leverancier,
       {6} AS brutoprijs
FROM TALTENIX.{7} AS l LEFT JOIN {8}vat_code AS v ON v.id = l.vat_code
{9}
WHERE {10} ORDER BY l.seq_nr",
            artikel,
            prijs,
            heffing,
            If(heeftLeverdatum, "l.delivery_date", "CAST(NULL AS datetime)"),
            If(heeftPlaats, "LTRIM(RTRIM(ISNULL(loc.location, N'') + CASE WHEN ISNULL(l.position, N'') <> N'' THEN N' / ' + l.position ELSE N'' END))", "N''"),
            If(isBestelbon, "ISNULL(l.ref_supplier, N'')", "N''"),
            If(isBestelbon, "CAST(ISNULL(l.catalog_price, 0) AS float)", "CAST(0 AS float)"),
            lijnTabel,
            _db.Sys,
            If(heeftPlaats, "LEFT JOIN TALTENIX.location AS loc ON loc.id = l.location_id", ""),
            voorwaarde)
    End Function

End Class
