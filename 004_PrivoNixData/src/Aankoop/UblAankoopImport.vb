' Turns UBL invoice and credit note XML files into purchase documents with lines in SQL Server,
' using XmlDocument for parsing and Dapper for every query. Parsing happens first and outside the
' database: LeesKop and LeesLijnen fill the private Kop and Lijn classes through helpers such as
' Verplicht, Optioneel, Getal and Datum, which raise UblFout on bad input, and the public entry
' points turn that into a message rather than an exception. SchrijfAsync then writes in one
' transaction. It checks for an earlier import, finds or creates the supplier, picks the ledger
' and journal, and inserts the header, the item lines and the document-level allowance and charge
' lines, in that order. Journal and supplier numbers are read under update locks, and
' ImporteerAsync retries the whole transaction up to five times on a key conflict. LijstAsync
' reads only a few header fields per file but reuses the same duplicate check and supplier lookup,
' so its answers match what an import would do.
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports System.Xml
Imports PrivoNix.Aankoop
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Aankoop
    ''' <summary>
    ''' Importeert een UBL-aankoopfactuur (Factuur of Creditnota, in Peppol BIS Billing 3.0) in een
    ''' aankoopdocument (TALTENIX.purchase) met de bijbehorende lijnen.
    ''' 
    ''' <see cref="LijstAsync"/> somt de XML-bestanden in een invoermap op, met een eventueel bestaand journaal
    ''' en de gevonden leverancier. <see cref="ImporteerAsync"/> leest één bestand en schrijft het aankoopdocument
    ''' in één transactie weg; een onbekende leverancier wordt aangemaakt. Het dagboek en het journaalnummer
    ''' komen uit de bestandsnaam (volgens <see cref="UblImportOpties"/>) of anders uit de instellingen.
    ''' 
    ''' Voor de documentatie van de standaard:
    ''' https://docs.peppol.eu/poacc/billing/3.0/syntax
    ''' </summary>
    Friend NotInheritable Class UblAankoopImport
        ''' <summary>
        ''' Map waarin een geïmporteerde UBL-aankoop na verwerking geplaatst wordt
        ''' (ondermap van de invoermap). Oproepers die de invoermap scannen moeten die uitsluiten.
        ''' </summary>
        Public Const VerwerktMap = "verwerkt"

        ''' <summary>
        ''' Every XPath below uses the prefixes cac and cbc, which Namespaces binds to these two UBL
        ''' namespaces. The root element's own namespace is never registered, which is why root
        ''' children are matched by LocalName instead of by XPath.
        ''' </summary>
        Private Const CbcNs = "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"
        Private Const CacNs = "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2"

        ' Codes uit de code-tabel.
        ' code voor munten
        Private Const CodeMunt = 2
        ' code voor landen
        Private Const CodeLand = 9
        ''' <summary>
        ''' Code group used in SchrijfAsync: its value column is matched against the ledger code
        ''' read from invoice_companies or system, and its descr_l1 becomes the ledger text stored
        ''' on the purchase.
        ''' </summary>
        Private Const CodeAankoopdagboek = 90

        ' tekst voor transportkosten in de XML.
        Private Const TekstTransport = "Transportkosten"

        ''' <summary>
        ''' Written into user_crea of every line that LijnAsync inserts, while user_modif gets the
        ''' actual user.
        ''' </summary>
        Private Const LijnGebruiker = "Peppol import"

        ''' <summary>
        ''' Supplies connections, the schema prefix for the code and vat_code tables, and the user
        ''' name in Gebruiker, which takes precedence over _wie when rows are stamped.
        ''' </summary>
        Private ReadOnly _db As TaltenixDatabase
        ''' <summary>
        ''' Fallback user for the user_crea and user_modif stamps when _db.Gebruiker is blank, and
        ''' always the value stored in the purchase resource_1 column, cut to 25 characters.
        ''' </summary>
        Private ReadOnly _wie As String

        ''' <summary>
        ''' Used by Getal when a number has both separators and by Datum as the fallback date
        ''' format; nl-BE reads a comma as the decimal separator and a period as the thousands
        ''' separator.
        ''' </summary>
        Private Shared ReadOnly Belgisch As CultureInfo = CultureInfo.GetCultureInfo("nl-BE")

        ''' <summary>
        ''' Keeps only the database wrapper and the user name, so one instance can serve listing and
        ''' several imports.
        ''' </summary>
        Public Sub New(db As TaltenixDatabase, wie As String)
            Me._db = db
            Me._wie = wie
        End Sub

        ''' <summary>
        ''' Leest de lijstgegevens van een UBL-aankoop. Een lees- of vormfout komt in het veld Fout terecht.
        ''' </summary>
        Private Shared Function Lees(pad As String) As UblAankoop
            ' DocumentId is the file name without extension, so a listing entry has an identifier
            ' even when its XML cannot be read.
            Dim doc = New UblAankoop() With {.Pad = pad, .DocumentId = Path.GetFileNameWithoutExtension(pad)}
            Dim xml As XmlDocument
            Try
                ' Only the three exception types caught below are turned into Fout; any other load
                ' exception escapes to the caller.
                xml = LaadXml(pad)
            Catch ex As Exception When TypeOf ex Is XmlException OrElse TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                doc.Fout = "Het XML-bestand kan niet gelezen worden: " & ex.Message
                Return doc
            End Try

            ' From here on only UblFout, raised by Verplicht, is caught. Amounts and the date are
            ' kept as raw text without Getal or Datum, so a malformed number does not mark the
            ' file as faulty in the listing.
            Try
                Dim ns = Namespaces(xml)
                Dim root = xml.DocumentElement

                ' Any root that is not an Invoice is treated as a credit note, whatever its name.
                Dim factuur = IsFactuurRoot(root)

                doc.IsCreditnota = Not factuur

                Dim landEntiteit = ""
                Dim landAnders = ""

                ' Each recognised child overwrites the previous value, so when an element repeats,
                ' the listing shows its last occurrence in document order.
                For Each kind In Kinderen(root)
                    Select Case kind.LocalName
                        ' Self-billing is detected by a substring of the profile text, not by an
                        ' exact profile match.
                        Case "ProfileID" : doc.IsSelfBilling = kind.InnerText.Contains("poacc:selfbilling")
                        Case "ID" : doc.Factuurnummer = kind.InnerText
                        Case "IssueDate" : doc.Datum = kind.InnerText
                        Case "AccountingSupplierParty"
                            doc.Leverancier = PartijNaam(kind, ns)
                            ' A PartyTaxScheme CompanyID is used as it is. Otherwise the
                            ' EndpointID is used, and if it starts with a digit the supplier
                            ' country is put in front, so endpoint 0123456789 with country BE
                            ' becomes BE0123456789.
                            Dim partyTaxScheme = kind.SelectSingleNode("cac:Party/cac:PartyTaxScheme/cbc:CompanyID", ns)
                            Dim b As String
                            If partyTaxScheme IsNot Nothing Then
                                b = partyTaxScheme.InnerText
                            Else
                                b = Verplicht(kind, "cac:Party/cbc:EndpointID", ns).InnerText
                                If b <> "" AndAlso Char.IsDigit(b(0)) Then
                                    ' Optioneel yields "" when the supplier country is absent, so
                                    ' the digits then stay unprefixed, whereas LeesKop requires
                                    ' the country.
                                    b = Optioneel(kind, "cac:Party/cac:PostalAddress/cac:Country/cbc:IdentificationCode", ns) & b
                                End If
                            End If
                            doc.LeverancierBtw = b

                        Case "AccountingCustomerParty"
                            ' The customer country is required here; if it is missing, the whole
                            ' file is listed with an error.
                            landEntiteit = Verplicht(kind, "cac:Party/cac:PostalAddress/cac:Country/cbc:IdentificationCode", ns).InnerText
                            ' With "" as the second country, only scheme-0208 identifiers get the
                            ' customer country in front; LeesKop passes the country for both.
                            landAnders = KlantBtw(kind, ns, landEntiteit, "")

                        Case "TaxTotal"
                            doc.Btw = Verplicht(kind, "cbc:TaxAmount", ns).InnerText

                        Case "LegalMonetaryTotal"
                            doc.Excl = Verplicht(kind, "cbc:TaxExclusiveAmount", ns).InnerText
                            doc.Incl = Verplicht(kind, "cbc:TaxInclusiveAmount", ns).InnerText
                    End Select
                Next
                ' Set after the loop, so KlantBtw stays empty when the loop ended with a UblFout.
                doc.KlantBtw = landAnders
            Catch ex As UblFout
                ' The message names the missing path, for example
                ' AccountingSupplierParty/cac:Party/cbc:EndpointID.
                doc.Fout = ex.Message
            End Try
            Return doc
        End Function

        ''' <summary>
        ''' Het btw-nummer van de klant (AccountingCustomerParty), met de landcode waar het schema dat vraagt.
        ''' </summary>
        Private Shared Function KlantBtw(kind As XmlNode, ns As XmlNamespaceManager, landEntiteit As String, landAnders As String) As String
            ' Candidates are tried in a fixed order: legal-entity CompanyID, PartyTaxScheme
            ' CompanyID, EndpointID, then PartyIdentification ID. The first one present decides,
            ' even if its text is empty.
            Dim rechtspersoon = kind.SelectSingleNode("cac:Party/cac:PartyLegalEntity/cbc:CompanyID", ns)
            If rechtspersoon IsNot Nothing Then
                ' Only scheme 0208 gets landEntiteit in front: with BE and 0123456789 the result
                ' is BE0123456789. Any other scheme, or none, returns the text unchanged.
                Return If(SchemeId(rechtspersoon) = "0208", landEntiteit & rechtspersoon.InnerText, rechtspersoon.InnerText)
            End If

            Dim partyTaxScheme = kind.SelectSingleNode("cac:Party/cac:PartyTaxScheme/cbc:CompanyID", ns)
            If partyTaxScheme IsNot Nothing Then
                Dim schema = kind.SelectSingleNode("cac:Party/cac:PartyTaxScheme/cac:TaxScheme/cbc:ID", ns)
                ' Here the scheme comes from the TaxScheme/cbc:ID element rather than a schemeID
                ' attribute, and the prefix is landAnders, which is "" when Lees calls this.
                Return If(If(schema IsNot Nothing, schema.InnerText, "") = "0208", landAnders & partyTaxScheme.InnerText, partyTaxScheme.InnerText)
            End If

            Dim endpoint = kind.SelectSingleNode("cac:Party/cbc:EndpointID", ns)
            If endpoint IsNot Nothing Then
                ' For the endpoint the prefix rule is reversed: scheme 9925 keeps the text as it
                ' is, and every other scheme, including a missing one, gets landAnders in front.
                Return If(SchemeId(endpoint) = "9925", endpoint.InnerText, landAnders & endpoint.InnerText)
            End If

            Dim identificatie = kind.SelectSingleNode("cac:Party/cac:PartyIdentification/cbc:ID", ns)
            If identificatie IsNot Nothing Then
                Return If(SchemeId(identificatie) = "0208", landEntiteit & identificatie.InnerText, identificatie.InnerText)
            End If

            ' A party without any identifier gives "", and SchrijfAsync uses that value as it is
            ' for the invoice-company lookup.
            Return ""
        End Function

        ''' <summary>
        ''' Bepaalt het btw-nummer zoals de <see cref="LeverancierVoorBtwAsync"/> het herkent.
        ''' </summary>
        Private Shared Function LeverancierBtwZoalsImport(doc As XmlDocument) As String
            ' Only the first AccountingSupplierParty counts, because the loop returns from inside.
            ' Unlike Lees, this requires the supplier country even when a PartyTaxScheme CompanyID
            ' makes it unused; LijstAsync catches the resulting UblFout and reports supplier 0.
            Dim ns = Namespaces(doc)
            For Each kind In Kinderen(doc.DocumentElement)
                If kind.LocalName <> "AccountingSupplierParty" Then
                    Continue For
                End If

                Dim landcode = Verplicht(kind, "cac:Party/cac:PostalAddress/cac:Country/cbc:IdentificationCode", ns).InnerText

                Dim partyTaxScheme = kind.SelectSingleNode("cac:Party/cac:PartyTaxScheme/cbc:CompanyID", ns)
                If partyTaxScheme IsNot Nothing Then
                    Return partyTaxScheme.InnerText
                Else
                    ' A digit-first endpoint gets the country prefix, which matches how LeesKop
                    ' fills Kop.LeverancierBtw before SchrijfAsync looks the supplier up.
                    Dim btwnr = Verplicht(kind, "cac:Party/cbc:EndpointID", ns).InnerText
                    If btwnr <> "" AndAlso Char.IsDigit(btwnr(0)) Then
                        btwnr = landcode & btwnr
                    End If
                    Return btwnr
                End If
            Next
            ' A document without a supplier party yields "", which LeverancierVoorBtwAsync maps to
            ' 0.
            Return ""
        End Function

        ''' <summary>
        ''' Een deel van de bestandsnaam, van positie <paramref name="van"/> tot <paramref name="tot"/> (vanaf 1).
        ''' </summary>
        Private Shared Function Mid(naam As String, van As Integer, tot As Integer, wat As String) As String
            ' Within this class the name Mid refers to this function, not the Visual Basic string
            ' function. Positions are 1-based and inclusive: on AB1234.xml, van 3 and tot 6 give
            ' lengte 4 and the text 1234. A tot of van - 1 gives "", and anything lower throws.
            Dim lengte = tot - van + 1
            If van < 1 OrElse lengte < 0 Then
                Throw New UblFout($"Ongeldige posities voor het {wat} in de bestandsnaam ({van} tot {tot}).")
            End If

            ' A start past the end yields "" rather than an error, and an end past the end is
            ' clipped: van 7 and tot 20 on AB1234.xml return .xml.
            If van > naam.Length Then
                Return ""
            End If
            Return naam.Substring(van - 1, Math.Min(lengte, naam.Length - van + 1))
        End Function

        ''' <summary>
        ''' Haalt de kopgegevens uit het UBL-document: nummer, datums, munt, leverancier, klant, betaling,
        ''' kortingen en toeslagen, btw en totalen.
        ''' </summary>
        Private Function LeesKop(doc As XmlDocument) As Kop
            ' Walks the root's children once, filling a Kop whose values later feed SchrijfAsync,
            ' on every retry.
            Dim ns = Namespaces(doc)

            ' The root type decides whether LeesLijnen reads InvoicedQuantity or CreditedQuantity,
            ' and whether the purchase gets type 1 or 2.
            Dim r = New Kop() With {.IsFactuur = IsFactuurRoot(doc.DocumentElement)}

            ' IssueDate is the only header element whose absence is checked after the loop; the
            ' other required parts are enforced by Verplicht where they appear.
            Dim datumGevonden = False
            ' The supplier and customer branches share landna, so after the loop it holds the
            ' country of whichever party element came last.
            Dim landna As String = ""

            For Each kind In Kinderen(doc.DocumentElement)
                Select Case kind.LocalName
                    Case "ID" : r.Documentnummer = kind.InnerText

                    Case "IssueDate"
                        ' Datum accepts yyyy-MM-dd or a Belgian-format date and otherwise throws
                        ' UblFout, which stops the import.
                        r.Factuurdatum = Datum(kind.InnerText)
                        datumGevonden = True
                    ' DueDate is optional; without it Vervaldatum stays Nothing, and SchrijfAsync
                    ' uses the issue date plus 30 days.
                    Case "DueDate" : r.Vervaldatum = Datum(kind.InnerText)

                    Case "DocumentCurrencyCode" : r.Munt = kind.InnerText

                    Case "AdditionalDocumentReference"
                        ' Een verwijzing naar het document zelf telt niet als bijlage.
                        Dim id = Verplicht(kind, "cbc:ID", ns).InnerText
                        ' The comparison ignores case and depends on cbc:ID coming before the
                        ' references. Only the count matters, because SchrijfAsync stores only
                        ' whether it is above zero.
                        If Not (String.Equals(id.ToUpperInvariant(),
                           r.Documentnummer.ToUpperInvariant(), StringComparison.Ordinal)) Then
                            r.Bijlagen += 1
                        End If

                    Case "AccountingSupplierParty"
                        r.LeverancierNaam = PartijNaam(kind, ns)

                        r.LeverancierStraat = Optioneel(kind, "cac:Party/cac:PostalAddress/cbc:StreetName", ns)
                        r.LeverancierPostcode = Optioneel(kind, "cac:Party/cac:PostalAddress/cbc:PostalZone", ns)
                        r.LeverancierGemeente = Optioneel(kind, "cac:Party/cac:PostalAddress/cbc:CityName", ns)

                        ' Unlike the street, postcode and city, the supplier country is mandatory,
                        ' because it feeds both the VAT prefix and the country lookup.
                        landna = Verplicht(kind, "cac:Party/cac:PostalAddress/cac:Country/cbc:IdentificationCode", ns).InnerText
                        r.LeverancierLand = landna

                        Dim partyTaxScheme = kind.SelectSingleNode("cac:Party/cac:PartyTaxScheme/cbc:CompanyID", ns)
                        ' Same supplier VAT rule as in Lees and LeverancierBtwZoalsImport, with
                        ' the required country read just above as the prefix.
                        If partyTaxScheme IsNot Nothing Then
                            r.LeverancierBtw = partyTaxScheme.InnerText
                        Else
                            Dim b = Verplicht(kind, "cac:Party/cbc:EndpointID", ns).InnerText
                            If b <> "" AndAlso Char.IsDigit(b(0)) Then
                                b = landna & b
                            End If
                            r.LeverancierBtw = b
                        End If

                        r.LeverancierEmail = Optioneel(kind, "cac:Party/cac:Contact/cbc:ElectronicMail", ns)

                    Case "AccountingCustomerParty"
                        ' This overwrites landna; because the UBL schema places the customer after
                        ' the supplier, LandNaKop ends up as the customer country.
                        landna = Verplicht(kind, "cac:Party/cac:PostalAddress/cac:Country/cbc:IdentificationCode", ns).InnerText
                        ' The customer country serves as both prefixes, so any non-9925 endpoint
                        ' and any 0208 identifier get it.
                        r.KlantBtw = KlantBtw(kind, ns, landna, landna)

                    Case "PaymentMeans"
                        ' The OGM is taken only when a PaymentID exists and the means code is not
                        ' 49. It is cut to 50 characters, and each PaymentMeans element overwrites
                        ' the previous one.
                        If kind.SelectSingleNode("cbc:PaymentID", ns) IsNot Nothing Then
                            If Verplicht(kind, "cbc:PaymentMeansCode", ns).InnerText <> "49" Then
                                Dim ogm = kind.SelectSingleNode("cbc:PaymentID", ns).InnerText
                                r.Ogm = If(ogm.Length <= 50, ogm, ogm.Substring(0, 50))
                            Else
                                r.Ogm = ""
                            End If
                        Else
                            r.Ogm = ""
                        End If

                    Case "AllowanceCharge" ' kortingen en toeslagen
                        Dim st = New Toeslag()
                        ' ChargeIndicator false means an allowance and true a charge; a value
                        ' XmlBoolean does not know stops the import.
                        If Not XmlBoolean(Verplicht(kind, "cbc:ChargeIndicator", ns).InnerText.Trim()) Then
                            ' korting
                            st.Reden = Verplicht(kind, "cbc:AllowanceChargeReason", ns).InnerText.Trim()
                            st.Bedrag = Getal(Verplicht(kind, "cbc:Amount", ns).InnerText)
                            st.Percentage = Getal(Verplicht(kind, "cac:TaxCategory/cbc:Percent", ns).InnerText)
                            st.Aantal = -1
                            r.Kortingen.Add(st)
                        Else
                            ' toeslag
                            Dim a = kind.SelectSingleNode("cbc:AllowanceChargeReason", ns)
                            If a IsNot Nothing Then
                                st.Reden = a.InnerText.Trim()
                            ElseIf Verplicht(kind, "cbc:AllowanceChargeReasonCode", ns).InnerText = "FC" Then
                                st.Reden = TekstTransport
                            Else
                                st.Reden = ""
                            End If

                            st.Bedrag = Getal(Verplicht(kind, "cbc:Amount", ns).InnerText)
                            st.Percentage = Getal(Verplicht(kind, "cac:TaxCategory/cbc:Percent", ns).InnerText)
                            ' Aantal 1 makes the charge line add its amount.
                            st.Aantal = 1
                            r.Toeslagen.Add(st)
                        End If

                    ' Each TaxTotal overwrites the amount, so with several the last one wins. The
                    ' percentage comes from the first TaxSubtotal only, so the header VAT code
                    ' reflects a single rate.
                    Case "TaxTotal"
                        ' btwBedrag, btwPercentage
                        r.BtwBedrag = Getal(Verplicht(kind, "cbc:TaxAmount", ns).InnerText)

                        Dim categorie = kind.SelectSingleNode("cac:TaxSubtotal/cac:TaxCategory/cbc:ID", ns)
                        If categorie IsNot Nothing Then
                            Select Case categorie.InnerText
                                ' Categories E, Z, G and O store 0 without needing cbc:Percent;
                                ' any other category must carry a percent.
                                Case "E", "Z", "G", "O"
                                    r.BtwPercentage = 0
                                Case Else
                                    r.BtwPercentage = Getal(Verplicht(kind, "cac:TaxSubtotal/cac:TaxCategory/cbc:Percent", ns).InnerText)
                            End Select
                        End If

                    Case "LegalMonetaryTotal"
                        ' Both totals are required and parsed with Getal, so a bad amount stops
                        ' the import here.
                        r.TotaalExcl = Getal(Verplicht(kind, "cbc:TaxExclusiveAmount", ns).InnerText)
                        r.TotaalIncl = Getal(Verplicht(kind, "cbc:TaxInclusiveAmount", ns).InnerText)
                        ' wordt niet bewaard, maar moet aanwezig en geldig zijn.
                        Getal(Verplicht(kind, "cbc:PayableAmount", ns).InnerText)

                End Select

            Next

            ' A document without IssueDate is refused before anything is written.
            If Not datumGevonden Then
                Throw New UblFout("Het UBL-bestand heeft geen factuurdatum (cbc:IssueDate).")
            End If

            ' Kept for SchrijfAsync, which takes the VAT country from this value rather than from
            ' the supplier address.
            r.LandNaKop = landna

            Return r
        End Function

        ''' <summary>
        ''' Leest alle factuurlijnen uit het UBL.
        ''' </summary>
        Private Function LeesLijnen(doc As XmlDocument, k As Kop) As List(Of Lijn)
            ' Builds one Lijn per line element, converting discounts and levies to per-piece
            ' values that SchrijfAsync writes unchanged.
            Dim ns = Namespaces(doc)
            Dim r As New List(Of Lijn)()
            For Each kind In Kinderen(doc.DocumentElement)
                ' Lines are recognised only by local name, so both line kinds are accepted
                ' whatever the root type.
                If kind.LocalName <> "InvoiceLine" AndAlso kind.LocalName <> "CreditNoteLine" Then
                    Continue For
                End If

                Dim l As Lijn = New Lijn()
                ' The quantity element follows the root type, so an Invoice whose lines use
                ' CreditedQuantity fails with a missing-element message.
                Dim aantalNaam = If(k.IsFactuur, "cbc:InvoicedQuantity", "cbc:CreditedQuantity")
                l.Aantal = Getal(Verplicht(kind, aantalNaam, ns).InnerText)

                ' BaseQuantity: aantal basis-units waarop de eenheidsprijs slaat
                Dim hoeveelBasis = 0.0R

                ' Each line-level AllowanceCharge is checked for a levy reason and for a discount.
                ' With several of them, each overwrites Kortingsbedrag, so the last element
                ' decides the line discount, while each levy keeps the last amount found for it.
                For Each acr As XmlNode In kind.SelectNodes("cac:AllowanceCharge", ns)
                    ' bijdragen
                    Dim redenNode = acr.SelectSingleNode("cbc:AllowanceChargeReason", ns)
                    If redenNode IsNot Nothing Then
                        ' Reasons are compared trimmed and upper-cased. An exact match on one of
                        ' the three levy names wins; otherwise substring matches are tried in the
                        ' order of the Case Else branch.
                        Dim n = redenNode.InnerText.Trim().ToUpperInvariant()

                        Select Case n
                            Case "AUVIBEL"
                                ' Unlike Getal, GetalMetScheiding treats a comma only as a decimal
                                ' separator and throws on blank text.
                                l.Auvibel = GetalMetScheiding(Verplicht(acr, "cbc:Amount", ns).InnerText)
                            Case "BEBAT"
                                l.Bebat = GetalMetScheiding(Verplicht(acr, "cbc:Amount", ns).InnerText)
                            Case "RECUPEL"
                                l.Recupel = GetalMetScheiding(Verplicht(acr, "cbc:Amount", ns).InnerText)
                            Case Else
                                If n.Contains("RECUPEL") Then
                                    l.Recupel = GetalMetScheiding(Verplicht(acr, "cbc:Amount", ns).InnerText)
                                ElseIf n.Contains("AUVIBEL") Then
                                    l.Auvibel = GetalMetScheiding(Verplicht(acr, "cbc:Amount", ns).InnerText)
                                ElseIf n.Contains("BEBAT") Then
                                    l.Bebat = GetalMetScheiding(Verplicht(acr, "cbc:Amount", ns).InnerText)
                                End If
                        End Select
                    End If

                    ' AllowanceChargeReasonCode
                    Dim redenCodeNode = acr.SelectSingleNode("cbc:AllowanceChargeReasonCode", ns)
                    ' A reason code sets the discount only when it parses as a whole number in the
                    ' list: 95 takes the amount, 95.5 maps to -1 and gives 0. A value too large
                    ' for Integer makes CInt throw OverflowException, which ImporteerAsync reports
                    ' as an error.
                    If redenCodeNode IsNot Nothing Then
                        Dim code As Double
                        ' Een gekende kortingscode: het bedrag is een korting.
                        If Double.TryParse(redenCodeNode.InnerText.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, code) AndAlso
                           New Integer() {41, 42, 60, 62, 63, 64, 65, 66, 67, 68, 70, 71, 88, 95, 100, 102, 103, 104, 105}.Contains(
                               CInt(If(code = Math.Floor(code), code, -1))) Then
                            l.Kortingsbedrag = GetalMetScheiding(Verplicht(acr, "cbc:Amount", ns).InnerText)
                        Else
                            l.Kortingsbedrag = 0.0R
                        End If
                    Else
                        ' Als geen reden-code, gebruik dan de indicator.
                        Dim indicatorNode = acr.SelectSingleNode("cbc:ChargeIndicator", ns)
                        If indicatorNode IsNot Nothing Then
                            If Not VbBoolean(indicatorNode.InnerText) Then
                                l.Kortingsbedrag = GetalMetScheiding(Verplicht(acr, "cbc:Amount", ns).InnerText)
                            Else
                                l.Kortingsbedrag = -1R * GetalMetScheiding(Verplicht(acr, "cbc:Amount", ns).InnerText)
                            End If
                        Else
                            l.Kortingsbedrag = 0.0R
                        End If
                    End If

                Next

                ' omschrijving
                Dim description = kind.SelectSingleNode("cac:Item/cbc:Description", ns)
                ' The description is optional. The name is required; it becomes the code when
                ' there is no seller item id, and the line text when the description is empty.
                l.Omschrijving = If(description IsNot Nothing, description.InnerText.Trim(), "")

                ' naam
                l.Naam = Verplicht(kind, "cac:Item/cbc:Name", ns).InnerText.Trim()

                ' code
                Dim codeNode = kind.SelectSingleNode("cac:Item/cac:SellersItemIdentification/cbc:ID", ns)
                l.Code = If(codeNode IsNot Nothing, codeNode.InnerText.Trim(), l.Naam)

                ' btw-percentage 
                Dim btwPercentageNodeText = Verplicht(kind, "cac:Item/cac:ClassifiedTaxCategory/cbc:ID", ns).InnerText
                ' Same zero-rate categories as on the header; any other category requires
                ' cbc:Percent.
                Select Case btwPercentageNodeText
                    Case "E", "Z", "G", "O"
                        l.BtwPercentage = 0
                    Case Else
                        l.BtwPercentage = Getal(Verplicht(kind, "cac:Item/cac:ClassifiedTaxCategory/cbc:Percent", ns).InnerText)
                End Select

                ' eenheidsprijs
                Dim prijsnode = kind.SelectSingleNode("cac:Price/cbc:PriceAmount", ns)
                ' PriceAmount applies to BaseQuantity units, which default to 1: PriceAmount 25
                ' with BaseQuantity 10 gives a unit price of 2.5.
                If prijsnode IsNot Nothing Then
                    l.Eenheidsprijs = Getal(prijsnode.InnerText)
                    Dim basisnode = kind.SelectSingleNode("cac:Price/cbc:BaseQuantity", ns)
                    hoeveelBasis = If(basisnode IsNot Nothing, Getal(basisnode.InnerText), 1)
                Else
                    ' ontbrekende eenheidsprijs: LineExtensionAmount / aantal.
                    Dim totaal = Getal(Verplicht(kind, "cbc:LineExtensionAmount", ns).InnerText)
                    ' Without a price, the line total is divided by the quantity, so 100 over 4
                    ' gives 25. Quantity 0 makes Deel throw, and because hoeveelBasis stays 0 no
                    ' second division follows.
                    l.Eenheidsprijs = Deel(totaal, l.Aantal)
                End If

                ' de eenheidsprijs over het aantal basis-units verdelen
                If hoeveelBasis <> 0 Then
                    ' A BaseQuantity of 0 skips the division and leaves the price as given.
                    l.Eenheidsprijs /= hoeveelBasis
                End If

                ' The discount becomes a per-piece amount and then a percentage of the unit price:
                ' 10 on quantity 4 is 2.5 per piece, which on a unit price of 25 gives Korting 10,
                ' rounded to four decimals. A zero unit price gives Korting 0.
                If l.Kortingsbedrag <> 0 Then
                    ' kortingsbedrag per stuk.
                    l.Kortingsbedrag = Deel(l.Kortingsbedrag, l.Aantal)

                    l.Korting = If(l.Eenheidsprijs <> 0, Math.Round(l.Kortingsbedrag / l.Eenheidsprijs * 100, 4), 0)
                End If
                r.Add(l)
            Next
            Return r
        End Function

        ''' <summary>
        ''' Laadt het XML-bestand en beveiligt het tegen XXE- / DTD-aanvallen.
        ''' </summary>
        Private Shared Function LaadXml(pad As String) As XmlDocument
            ' With DTD processing prohibited, a file containing a DOCTYPE raises XmlException,
            ' which every caller of this function catches. With no resolver, no external entity is
            ' fetched while reading.
            Dim instellingen As New XmlReaderSettings With {
                .DtdProcessing = DtdProcessing.Prohibit,
                .XmlResolver = Nothing
            }
            ' The document's resolver is also Nothing, so neither the reader nor the document
            ' resolves external references.
            Dim doc = New XmlDocument() With {.XmlResolver = Nothing}
            ' The reader is disposed right after loading, so the file is not held open while it is
            ' processed.
            Using leeskop = XmlReader.Create(pad, instellingen)
                doc.Load(leeskop)
            End Using
            Return doc
        End Function

        ''' <summary>
        ''' Creates a new manager on each call, tied to the document's name table. Only cac and cbc
        ''' are registered, so XPath is only used below root children.
        ''' </summary>
        Private Shared Function Namespaces(doc As XmlDocument) As XmlNamespaceManager
            Dim r = New XmlNamespaceManager(doc.NameTable)
            r.AddNamespace("cac", CacNs)
            r.AddNamespace("cbc", CbcNs)
            Return r
        End Function

        ''' <summary>
        ''' True for an unprefixed Invoice root or any prefixed name containing :Invoice; any other
        ''' root, a CreditNote included, gives False.
        ''' </summary>
        Private Shared Function IsFactuurRoot(root As XmlElement) As Boolean
            Return root.Name = "Invoice" OrElse root.Name.Contains(":Invoice")
        End Function

        ''' <summary>
        ''' De naam van een partij in een AccountingSupplierParty / AccountingCustomerParty.
        ''' </summary>
        Private Shared Function PartijNaam(kind As XmlNode, ns As XmlNamespaceManager) As String
            ' PartyName/Name comes first and the legal RegistrationName is the fallback. A party
            ' with neither gets "" instead of an error.
            Dim naam = kind.SelectSingleNode("cac:Party/cac:PartyName/cbc:Name", ns)
            If naam Is Nothing Then
                naam = kind.SelectSingleNode("cac:Party/cac:PartyLegalEntity/cbc:RegistrationName", ns)
                Return If(naam IsNot Nothing, naam.InnerText, "")
            End If
            Return naam.InnerText
        End Function

        ''' <summary>
        ''' The null-conditional covers nodes without an attribute collection. A missing schemeID
        ''' gives "", which equals neither 0208 nor 9925 in KlantBtw.
        ''' </summary>
        Private Shared Function SchemeId(n As XmlNode) As String
            Dim a = n.Attributes?("schemeID")
            Return If(a Is Nothing, "", a.Value)
        End Function

        ''' <summary>
        ''' Geeft een verplichte subnode terug, en gooit een <see cref="UblFout"/> als hij ontbreekt.
        ''' </summary>
        Private Shared Function Verplicht(kind As XmlNode, xpad As String, ns As XmlNamespaceManager) As XmlNode
            ' When the path occurs more than once, only the first match is returned.
            Dim n = kind.SelectSingleNode(xpad, ns)
            If n Is Nothing Then
                ' The message joins the parent's local name and the XPath, such as
                ' TaxTotal/cbc:TaxAmount, so the user can see which element is missing.
                Throw New UblFout($"Het UBL-bestand mist {kind.LocalName}/{xpad}.")
            End If
            Return n
        End Function

        ''' <summary>
        ''' De inhoud van een subnode, ofwel "" als hij ontbreekt.
        ''' </summary>
        Private Shared Function Optioneel(kind As XmlNode, xpad As String, ns As XmlNamespaceManager) As String
            ' Used for fields that may be absent; an element that exists but is empty also gives
            ' "".
            Dim n = kind.SelectSingleNode(xpad, ns)
            Return If(n Is Nothing, "", n.InnerText)
        End Function

        ''' <summary>
        ''' Een getal uit het UBL. Met zowel een punt als een komma wordt het Belgische formaat gebruikt;
        ''' anders geldt een punt of een komma als decimaalteken.
        ''' </summary>
        Private Shared Function Getal(s As String) As Double
            ' Null, blank text and a lone minus sign all count as 0 rather than an error.
            Dim t = (If(s, "")).Trim()

            If t = "" OrElse t = "-" Then
                Return 0R
            End If

            ' beide scheidtekens? dan in het Belgische formaat parsen.
            If t.Contains("."c) AndAlso t.Contains(","c) Then
                Dim d As Double
                If Not Double.TryParse(t, NumberStyles.Any, Belgisch, d) Then
                    Throw New UblFout($"Ongeldig getal in het UBL-bestand: '{s}'.")
                End If
                Return d
            End If

            ' anders is een komma ook een decimaalteken.
            Dim x As Double
            ' Otherwise a comma becomes a period and the invariant culture parses the text: 12,5
            ' gives 12.5, and 1,234 gives 1.234, not 1234.
            If Double.TryParse(t.Replace(","c, "."c), NumberStyles.Float, CultureInfo.InvariantCulture, x) Then
                Return x
            End If

            ' NumberStyles.Float accepts no thousands separators, so text still unparsed here
            ' stops the import through UblFout.
            Throw New UblFout($"Ongeldig getal in het UBL-bestand: '{s}'.")
        End Function

        ''' <summary>
        ''' Een getal met een punt of een komma als decimaalteken.
        ''' </summary>
        Private Shared Function GetalMetScheiding(s As String) As Double
            ' Unlike Getal, blank text throws instead of giving 0, and there is no Belgian-format
            ' branch.
            Dim t = (If(s, "")).Trim()
            Dim d As Double
            If Double.TryParse(t.Replace(","c, "."c), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then
                Return d
            Else
                Throw New UblFout($"Ongeldig getal in het UBL-bestand: '{s}'.")
            End If
        End Function

        ''' <summary>
        ''' Een booleaanse waarde uit het UBL. Bij een onbekende waarde wordt een fout gegooid.
        ''' </summary>
        Private Shared Function XmlBoolean(s As String) As Boolean
            ' Accepts English, French and numeric spellings in any case; anything else, blank text
            ' included, throws.
            Select Case s.Trim().ToLowerInvariant()
                Case "true", "vrai", "1", "-1", "oui", "yes" : Return True
                Case "false", "faux", "0", "non", "no" : Return False
                Case Else : Throw New UblFout($"Ongeldige booleaanse waarde in het UBL-bestand: '{s}'.")
            End Select
        End Function

        ''' <summary>
        ''' true en false (ongeacht hoofdletters), of een getal: 0 is onwaar, elk ander getal waar.
        ''' </summary>
        Private Shared Function VbBoolean(s As String) As Boolean
            ' Looser than XmlBoolean: any number is accepted, with 0 meaning False and every other
            ' value, such as 2 or -1, meaning True. Text that is neither throws.
            Dim t = s.Trim()
            If t.Equals("true", StringComparison.OrdinalIgnoreCase) Then
                Return True
            ElseIf t.Equals("false", StringComparison.OrdinalIgnoreCase) Then
                Return False
            Else
                Dim vb As Double
                If Double.TryParse(t.Replace(","c, "."c), System.Globalization.NumberStyles.Float,
                                   System.Globalization.CultureInfo.InvariantCulture, vb) Then
                    Return vb <> 0R
                Else
                    Throw New UblFout($"Ongeldige booleaanse waarde in het UBL-bestand: '{s}'.")
                End If
            End If
        End Function

        ''' <summary>
        ''' Een datum in het xml-formaat (jjjj-mm-dd) of anders in het Belgische formaat.
        ''' Gooit een <see cref="UblFout"/> bij een ongeldige datum.
        ''' </summary>
        Private Shared Function Datum(s As String) As DateTime
            ' Eerst: xml-formaat (jjjj-mm-dd).
            Dim d As DateTime
            ' Strict yyyy-MM-dd is tried first, so UBL dates never depend on culture rules; the
            ' Belgian fallback drops any time part.
            If DateTime.TryParseExact(s.Trim(), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
                Return d
            ElseIf DateTime.TryParse(s.Trim(), Belgisch, DateTimeStyles.None, d) Then
                Return d.Date
            Else
                Throw New UblFout($"Ongeldige datum in het UBL-bestand: '{s}'.")
            End If
        End Function

        ''' <summary>
        ''' Veilige deling: <see cref="UblFout"/> bij een aantal van nul.
        ''' </summary>
        Private Shared Function Deel(a As Double, b As Double) As Double
            ' Only line divisions by quantity call this, which is why the message mentions
            ' quantity 0.
            If b = 0R Then
                Throw New UblFout($"Een factuurlijn heeft aantal 0 (delen door nul).")
            End If
            Return a / b
        End Function

        ''' <summary>
        ''' Rondt af op twee decimalen (halve waarden naar boven).
        ''' </summary>
        Private Shared Function RondAf(x As Double) As Double
            ' Rounds through Decimal to four places, then adds 0.5 and floors, so halves go toward
            ' positive infinity: 11.115 gives 11.12, and -12.345 gives -12.34.
            Return CDbl(Math.Floor(Math.Round(CDec(x), 4) * 100 + 0.5D) / 100)
        End Function

        ''' <summary>
        ''' Getrimde tekst, afgekapt op <paramref name="n"/> tekens.
        ''' </summary>
        Private Shared Function Kort(s As String, n As Integer) As String
            ' Trims before cutting, unlike Links, which keeps surrounding spaces.
            Return Links(If(s, "").Trim(), n)
        End Function

        ''' <summary>
        ''' De eerste <paramref name="n"/> tekens van de tekst.
        ''' </summary>
        Private Shared Function Links(s As String, n As Integer) As String
            ' Null becomes "", and text of n characters or fewer is returned unchanged.
            s = If(s, "")
            Return If(s.Length <= n, s, s.Substring(0, n))
        End Function

        ''' <summary>
        ''' Een foutbericht over een ontbrekend of ongeldig element in het UBL-bestand.
        ''' </summary>
        Private Class UblFout
            Inherits Exception
            ''' <summary>
            ''' Carries only the message; Lees, LijstAsync and ImporteerAsync catch this type and
            ''' show ex.Message as the error text.
            ''' </summary>
            Public Sub New(boodschap As String)
                MyBase.New(boodschap)
            End Sub
        End Class

        ''' <summary>
        ''' De kopgegevens van de te importeren factuur / creditnota.
        ''' </summary>
        Private Class Kop
            ''' <summary>
            ''' LeesKop fills it once and later code only reads it, including on each transaction
            ''' retry in ImporteerAsync.
            ''' </summary>
            Public IsFactuur As Boolean
            Public Documentnummer As String = ""
            Public Factuurdatum As Date
            ''' <summary>
            ''' Nothing when the UBL has no DueDate.
            ''' </summary>
            Public Vervaldatum As Date?

            Public Munt As String = ""
            ''' <summary>
            ''' Counts AdditionalDocumentReference entries other than the document itself; only
            ''' whether it is above zero is stored.
            ''' </summary>
            Public Bijlagen As Integer

            Public LeverancierNaam As String = ""
            Public LeverancierStraat As String = ""
            Public LeverancierPostcode As String = ""
            Public LeverancierGemeente As String = ""
            Public LeverancierLand As String = ""
            Public LeverancierBtw As String = ""
            Public LeverancierEmail As String = ""

            ''' <summary>
            ''' Country of the party element read last; it drives the VAT country lookup.
            ''' </summary>
            Public LandNaKop As String = ""

            Public KlantBtw As String = ""
            Public Ogm As String = ""
            ''' <summary>
            ''' Only the last allowance's Bedrag sets the header discount, but every allowance and
            ''' charge with a reason becomes a line.
            ''' </summary>
            Public Kortingen As New List(Of Toeslag)()
            Public Toeslagen As New List(Of Toeslag)()

            Public BtwBedrag As Double
            Public BtwPercentage As Double
            Public TotaalExcl As Double
            Public TotaalIncl As Double
        End Class

        ''' <summary>
        ''' Een korting of toeslag op documentniveau.
        ''' </summary>
        Private Class Toeslag
            ''' <summary>
            ''' SchrijfAsync skips an entry with an empty Reden when writing lines.
            ''' </summary>
            Public Reden As String = ""
            Public Bedrag As Double
            Public Percentage As Double
            ''' <summary>
            ''' -1 for allowances and 1 for charges; it is written as the extra line's quantity, so
            ''' allowances come out negative.
            ''' </summary>
            Public Aantal As Double
        End Class

        ''' <summary>
        ''' Een factuurlijn.
        ''' </summary>
        Private Class Lijn
            ''' <summary>
            ''' Read from InvoicedQuantity or CreditedQuantity, and used to spread the discount and
            ''' levies per piece.
            ''' </summary>
            Public Aantal As Double
            Public Auvibel As Double
            Public Bebat As Double
            Public Recupel As Double
            ''' <summary>
            ''' Holds the whole-line discount while parsing and the per-piece discount afterwards;
            ''' negative for charges found through ChargeIndicator.
            ''' </summary>
            Public Kortingsbedrag As Double
            ''' <summary>
            ''' Discount as a percentage of Eenheidsprijs, with four decimals; nonzero only when
            ''' both the discount and the price are.
            ''' </summary>
            Public Korting As Double
            ''' <summary>
            ''' Price per single unit, after dividing by BaseQuantity.
            ''' </summary>
            Public Eenheidsprijs As Double
            Public Omschrijving As String = ""
            Public Naam As String = ""
            Public Code As String = ""
            Public BtwPercentage As Double
        End Class

        ''' <summary>
        ''' Somt de XML-bestanden in de invoermap op, met een eventueel bestaand journaal en de gevonden leverancier.
        ''' </summary>
        Public Async Function LijstAsync(map As String, annuleer As CancellationToken) As Task(Of List(Of UblAankoop))
            ' A blank or missing folder gives an empty list rather than an error.
            Dim resultaat = New List(Of UblAankoop)()
            If String.IsNullOrWhiteSpace(map) OrElse Not Directory.Exists(map) Then
                Return resultaat
            End If

            ' The extra EndsWith filter is needed because a three-letter extension pattern in
            ' Directory.GetFiles also matches longer extensions starting with it. Only the top
            ' folder is read, so the processed subfolder is never listed, and sorting by name
            ' gives a stable order regardless of case.
            Dim bestanden = Directory.GetFiles(map, "*.xml", SearchOption.TopDirectoryOnly).
                Where(Function(f) f.EndsWith(".xml", StringComparison.OrdinalIgnoreCase)).
                OrderBy(Function(f) Path.GetFileName(f), StringComparer.OrdinalIgnoreCase).
                ToList()

            ' One connection serves every file, and the queries run without a transaction, so the
            ' duplicate check takes no locks here.
            Using conn = Await _db.OpenAsync(annuleer)
                For Each bestand In bestanden
                    ' Cancellation is checked between files, not during one file's queries.
                    annuleer.ThrowIfCancellationRequested()
                    Dim doc = Lees(bestand)
                    ' Files that could not be read or lack a required header element are still
                    ' returned, with Fout set and no database lookups.
                    If doc.Fout = "" Then
                        ' Uses the number and VAT that Lees read, the same VAT that ImporteerAsync
                        ' passes as lijstBtw, so both report the same earlier import.
                        doc.Journaal = Await AlGeimporteerdAsync(conn, Nothing, doc.Factuurnummer, doc.LeverancierBtw)
                        Try
                            ' The file is loaded again because Lees does not return the
                            ' XmlDocument. The supplier is looked up with the VAT as LeesKop would
                            ' compute it, so the listing names the supplier an import would use.
                            Dim xml = LaadXml(bestand)
                            doc.LeverancierId = Await LeverancierVoorBtwAsync(conn, Nothing, LeverancierBtwZoalsImport(xml))
                        Catch ex As Exception When TypeOf ex Is UblFout OrElse TypeOf ex Is XmlException
                            ' A missing supplier country or a failed second load only sets the
                            ' supplier id to 0; the entry itself is kept.
                            doc.LeverancierId = 0
                        End Try
                    End If
                    resultaat.Add(doc)
                Next
            End Using
            Return resultaat
        End Function

        ''' <summary>
        ''' Het journaal van een eerder geïmporteerde factuur met dit nummer van deze leverancier, of "".
        ''' </summary>
        Private Shared Async Function AlGeimporteerdAsync(conn As SqlConnection, tx As SqlTransaction, factuurnummer As String, leverancierBtw As String) As Task(Of String)
            ' Dots, spaces and every "BE" in the number are removed, as is done on the column side,
            ' so "BE0123.456.789" and "0123456789" compare equal.
            Dim btw = If(leverancierBtw, "").Trim().Replace(".", "").Replace(" ", "").Replace("BE", "")
            ' Inside a transaction the read takes update and range locks held until commit, so a
            ' second import of the same invoice waits until the first has inserted its row or
            ' rolled back. Outside a transaction, as in LijstAsync, no hint is added.
            Dim slot = If(tx Is Nothing, "", " WITH (UPDLOCK, HOLDLOCK)")
            ' Only the first matching row by id counts, and a null journal reads as "", so the
            ' result is "" both when nothing matches and when the match has no journal.
            Dim journaal = Await conn.ExecuteScalarAsync(Of String)(
                $"SELECT TOP (1) ISNULL(acc_journal, N'') FROM TALTENIX.purchase{slot} " &
                "WHERE invoice_id = @factuurnummer AND REPLACE(REPLACE(REPLACE(supplier_vat, '.', ''), ' ', ''), 'BE', '') = @btw ORDER BY id",
                New With {.factuurnummer = If(factuurnummer, ""), .btw = btw}, tx)
            Return If(journaal, "")
        End Function

        ''' <summary>
        ''' Importeert één UBL-bestand in een transactie; bij een sleutelconflict wordt tot vijf keer opnieuw geprobeerd.
        ''' </summary>
        Public Async Function ImporteerAsync(pad As String, opties As UblImportOpties) As Task(Of UblImportResultaat)
            Dim resultaat = New UblImportResultaat()
            ' Null options are replaced by a new UblImportOpties, and the path is trimmed before
            ' File.Exists.
            opties = If(opties, New UblImportOpties())
            pad = If(pad, "").Trim()
            Dim kop As Kop
            Dim lijnen As List(Of Lijn)
            Dim lijstBtw As String
            Dim dagboekUitNaam As String = Nothing
            Dim journaalUitNaam As String = Nothing
            ' All parsing happens once, before any connection is opened; each retry below reuses
            ' kop and lijnen.
            Try
                If Not File.Exists(pad) Then
                    Throw New UblFout($"Het bestand {pad} bestaat niet.")
                End If
                Dim xml = LaadXml(pad)
                kop = LeesKop(xml)
                lijnen = LeesLijnen(xml, kop)
                ' Lees rereads the file only to get the supplier VAT as the listing computed it;
                ' the duplicate check uses that value, not kop.LeverancierBtw.
                Dim lijst = Lees(pad)
                lijstBtw = lijst.LeverancierBtw
                Dim naam = Path.GetFileName(pad)
                ' File-name positions are checked here, so invalid positions end the import before
                ' anything is written.
                If opties.DagboekUitNaam Then
                    dagboekUitNaam = Mid(naam, opties.DagboekVan, opties.DagboekTot, "dagboek")
                End If
                If opties.JournaalUitNaam Then
                    journaalUitNaam = Mid(naam, opties.JournaalVan, opties.JournaalTot, "journaalnummer")
                End If
            Catch ex As Exception When TypeOf ex Is UblFout OrElse TypeOf ex Is XmlException OrElse TypeOf ex Is IOException OrElse
                                       TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
                ' Parse and file errors become the result's Fout. The listed types cover UblFout,
                ' XML and file access, and number conversions such as the CInt in LeesLijnen.
                resultaat.Fout = ex.Message
                Return resultaat
            End Try

            ' Each attempt opens a new connection and transaction; only a key conflict leads to
            ' another attempt.
            For poging = 1 To 5
                Using conn = Await _db.OpenAsync(Nothing)
                    Using tx = conn.BeginTransaction()
                        Try
                            Dim r = Await SchrijfAsync(conn, tx, pad, kop, lijnen, lijstBtw, dagboekUitNaam, journaalUitNaam)
                            ' SchrijfAsync reports a refusal, such as an earlier import, through
                            ' Fout; the rollback discards anything it wrote, and the result, with
                            ' the existing journal, is returned.
                            If r.Fout = "" Then
                                tx.Commit()
                            Else
                                tx.Rollback()
                            End If
                            Return r
                        Catch ex As SqlException When Nummering.IsSleutelconflict(ex)
                            tx.Rollback()
                        Catch ex As Exception When TypeOf ex Is UblFout OrElse TypeOf ex Is SqlException
                            tx.Rollback()
                            resultaat.Fout = ex.Message
                            Return resultaat
                        End Try
                    End Using
                End Using
            Next

            ' Reached only when all five attempts hit a key conflict.
            resultaat.Fout = "Geen vrij nummer gevonden na 5 pogingen (TALTENIX maakt gelijktijdig aankoopfacturen of relaties aan)."
            Return resultaat
        End Function

        ''' <summary>
        ''' Schrijft de leverancier, het aankoopdocument en de lijnen weg binnen de gegeven transactie.
        ''' </summary>
        Private Async Function SchrijfAsync(conn As SqlConnection, tx As SqlTransaction, pad As String, k As Kop, lijnen As List(Of Lijn),
                                            lijstBtw As String, dagboekUitNaam As String, journaalUitNaam As String) As Task(Of UblImportResultaat)
            Dim resultaat = New UblImportResultaat()

            ' Checked first and under locks, so two concurrent imports of the same invoice cannot
            ' both pass; lijstBtw keeps this check in line with LijstAsync.
            Dim bestaandJournaal = Await AlGeimporteerdAsync(conn, tx, k.Documentnummer, lijstBtw)
            If bestaandJournaal <> "" Then
                resultaat.Fout = $"Factuur {k.Documentnummer} van deze leverancier is al geïmporteerd (journaal {bestaandJournaal})."
                resultaat.Journaal = bestaandJournaal
                Return resultaat
            End If

            ' leverancier
            Dim leverancierId = Await LeverancierVoorBtwAsync(conn, tx, k.LeverancierBtw.Trim())
            ' straat and naam start from the XML but are replaced by the stored values when the
            ' supplier already exists. City, postcode and country on the purchase always come from
            ' the XML.
            Dim straat = k.LeverancierStraat
            Dim naam = k.LeverancierNaam
            ' Turns the country code into its code-table value, or 0 when unknown.
            Dim land = Await LandAsync(conn, tx, k.LeverancierLand)
            ' The postcode is stored with the country in front and cut to 15 characters: BE and
            ' 9000 give BE9000.
            Dim postcode = Kort(k.LeverancierLand.Trim() & k.LeverancierPostcode.Trim(), 15)
            Dim leveranciersnummer As String

            ' 0 means LeverancierVoorBtwAsync found no supplier, so a new relation is created as a
            ' supplier.
            If leverancierId = 0 Then
                Dim btw = k.LeverancierBtw
                ' A VAT that does not start with BE and is empty or digit-first gets the supplier
                ' country in front: NL and 123456789 give NL123456789, and an empty VAT becomes
                ' just the country code.
                If Not btw.StartsWith("BE", StringComparison.Ordinal) AndAlso (btw = "" OrElse Char.IsDigit(btw(0))) Then
                    btw = k.LeverancierLand & btw
                End If
                ' If another session takes the same id or number, the insert fails, and
                ' ImporteerAsync retries when that counts as a key conflict.
                leveranciersnummer = Await VolgendLeveranciersnummerAsync(conn, tx)
                leverancierId = Await Nummering.MaxPlusEenAsync(conn, tx, "TALTENIX.relation", "id", 100, "", Nothing)
                ' Each text is cut to its column size, and the user stamp prefers the database
                ' user over _wie.
                Await conn.ExecuteAsync(
                    vbLf & "INSERT INTO TALTENIX.relation (id, vat, name, street, city, zipcode, country, tel1, email, ref_supp, tp_supplier, archive, ts_crea, user_crea, ts_modif, user_modif)" &
                    vbLf & "VALUES (@leverancierId, @btw, @naam, @straat, @gemeente, @postcode, @land, N'', @email, @ref, 1, 0, GETDATE(), @wie, GETDATE(), @wie)",
                    New With {
                        .leverancierId = leverancierId,
                        .btw = Kort(btw, 20),
                        .naam = Kort(k.LeverancierNaam, 100),
                        .straat = Kort(k.LeverancierStraat, 255),
                        .gemeente = Links(k.LeverancierGemeente, 35),
                        .postcode = postcode,
                        .land = land,
                        .email = Links(k.LeverancierEmail, 50),
                        .ref = leveranciersnummer,
                        .wie = Kort(If(String.IsNullOrWhiteSpace(_db.Gebruiker), _wie, _db.Gebruiker), 15)
                    }, tx)
                resultaat.Meldingen.Add($"Nieuwe leverancier aangemaakt: {Kort(k.LeverancierNaam, 100)} ({btw}), leveranciersnummer {leveranciersnummer}.")
            Else
                ' The existing row is read with an update lock, so concurrent imports cannot give
                ' the same relation a supplier number twice.
                Dim bestaand = Await conn.QueryFirstAsync(Of (String, String, String))(
                    "SELECT ISNULL(street, N''), ISNULL(ref_supp, N''), ISNULL(name, N'') FROM TALTENIX.relation WITH (UPDLOCK) WHERE id = @leverancierId",
                    New With {.leverancierId = leverancierId}, tx)
                straat = bestaand.Item1
                leveranciersnummer = bestaand.Item2
                naam = bestaand.Item3
                ' A relation without a supplier number gets one and is flagged as supplier, so the
                ' purchase always carries a supplier reference.
                If leveranciersnummer = "" Then
                    leveranciersnummer = Await VolgendLeveranciersnummerAsync(conn, tx)
                    Await conn.ExecuteAsync(
                        "UPDATE TALTENIX.relation SET ref_supp = @ref, tp_supplier = 1, ts_modif = GETDATE(), user_modif = @wie WHERE id = @leverancierId",
                        New With {
                            .ref = leveranciersnummer,
                            .wie = Kort(If(String.IsNullOrWhiteSpace(_db.Gebruiker), _wie, _db.Gebruiker), 15),
                            .leverancierId = leverancierId
                        }, tx)
                    resultaat.Meldingen.Add($"Leverancier {naam} kreeg leveranciersnummer {leveranciersnummer}.")
                End If
            End If

            ' dagboek en journaal
            Dim soort = If(k.IsFactuur, 1, 2)
            ' The ledger and journal from the file name take precedence; empty or missing values
            ' fall back to the lookups below. soort stores 1 for invoices and 2 for credit notes
            ' in the type column.
            Dim dagboek = If(dagboekUitNaam, "")
            Dim journaal = If(journaalUitNaam, "")

            ' With several invoicing companies the ledger follows the customer VAT; otherwise the
            ' single set of ledgers in the system table is used.
            Dim meerdereBedrijven = Await conn.ExecuteScalarAsync(Of Boolean)(
                "SELECT TOP (1) CAST(ISNULL(fl_multiple_invoices, 0) AS bit) FROM TALTENIX.[system]", Nothing, tx)
            Dim bedrijfId = 0

            If dagboek = "" Then
                Dim dagboeken As (Integer, Integer, Integer)
                If meerdereBedrijven Then
                    ' Normalised like the vat column in the query, so BE0123.456.789 and
                    ' 0123456789 both become 0123456789.
                    Dim klantBtw = k.KlantBtw.Replace(".", "").Replace(" ", "").Replace("BE", "")
                    dagboeken = Await conn.QueryFirstOrDefaultAsync(Of (Integer, Integer, Integer))(
                        vbLf & "SELECT TOP (1) id, ISNULL(acc_ledger_invoice, 0), ISNULL(acc_ledger_creditnote, 0) FROM TALTENIX.invoice_companies" &
                        vbLf & "WHERE REPLACE(REPLACE(REPLACE(vat, '.', ''), ' ', ''), 'BE', '') = @klantBtw ORDER BY id",
                        New With {.klantBtw = klantBtw}, tx)
                    ' QueryFirstOrDefaultAsync on a value tuple returns (0, 0, 0) when no company
                    ' matches, so both ledger codes are 0 as well.
                    bedrijfId = dagboeken.Item1
                    If bedrijfId = 0 Then
                        resultaat.Meldingen.Add($"Geen facturatiebedrijf gevonden met btw-nummer {k.KlantBtw}: geen aankoopdagboek.")
                    End If
                Else
                    ' In single-company mode bedrijfId stays 0, and the Peppol sync date then goes
                    ' to the system table.
                    dagboeken = Await conn.QueryFirstOrDefaultAsync(Of (Integer, Integer, Integer))(
                        "SELECT TOP (1) 0, ISNULL(acc_ledger_invoice, 0), ISNULL(acc_ledger_creditnote, 0) FROM TALTENIX.[system]", Nothing, tx)
                End If
                ' The ledger code is turned into its text through the code table, and that text is
                ' what acc_ledger stores.
                Dim dagboekCode = If(k.IsFactuur, dagboeken.Item2, dagboeken.Item3)
                dagboek = If(Await conn.ExecuteScalarAsync(Of String)(
                    $"SELECT descr_l1 FROM {_db.SchemaPrefix}code WHERE code = @c AND value = @code",
                    New With {.c = CodeAankoopdagboek, .code = dagboekCode}, tx), "")
                ' A missing ledger does not stop the import; the purchase is written with an empty
                ' ledger and a message.
                If dagboek = "" Then
                    resultaat.Meldingen.Add($"Geen aankoopdagboek voor {If(k.IsFactuur, "facturen", "creditnota's")} ingesteld: de factuur staat zonder dagboek.")
                End If
            End If

            ' The next journal number derives from the highest journal for the same type and
            ' ledger, read with range locks so no concurrent import takes the same one before
            ' commit. Journaalnummer.Volgende receives "" when there is none.
            If journaal = "" Then
                Dim laatste = Await conn.ExecuteScalarAsync(Of String)(
                    "SELECT MAX(acc_journal) FROM TALTENIX.purchase WITH (UPDLOCK, HOLDLOCK) WHERE type = @soort AND acc_ledger = @dagboek",
                    New With {.soort = soort, .dagboek = dagboek.Trim()}, tx)
                journaal = Journaalnummer.Volgende(If(laatste, ""), Date.MinValue)
            End If

            ' munt en btw
            Dim munt = Await conn.ExecuteScalarAsync(Of Integer?)(
                $"SELECT TOP (1) value FROM {_db.SchemaPrefix}code WHERE code = @c AND UPPER(descr_l1) = @munt",
                New With {.c = CodeMunt, .munt = k.Munt.ToUpperInvariant()}, tx)
            ' The currency looked up just above is matched in upper case against descr_l1, and at
            ' insert time 1 replaces a missing or 0 value. The VAT country comes from LandNaKop,
            ' not from the supplier address.
            Dim landBtw = Await LandAsync(conn, tx, k.LandNaKop)
            ' The header VAT code matches the country and the single header percentage without a
            ' date check, or is 0 when none matches; lines use LijnBtwCodeAsync, which also checks
            ' validity dates.
            Dim btwCode = (Await conn.ExecuteScalarAsync(Of Integer?)(
                $"SELECT TOP (1) id FROM {_db.SchemaPrefix}vat_code WHERE country = @landBtw AND percentage = @p ORDER BY id",
                New With {.landBtw = landBtw, .p = k.BtwPercentage}, tx)).GetValueOrDefault()

            ' korting op documentniveau
            Dim korting = If(k.Kortingen.Count > 0, k.Kortingen(k.Kortingen.Count - 1).Bedrag, 0R)
            ' Only the last document-level allowance sets the header discount. Its share of the
            ' net total, rounded to two decimals away from zero, becomes the payment discount: 50
            ' on 1000 gives 5 and a net of 950.
            Dim kortingPct = 0R
            Dim netto = k.TotaalExcl
            ' A zero net total leaves the percentage at 0 and the net unchanged, which avoids
            ' dividing by zero.
            If korting <> 0 AndAlso k.TotaalExcl <> 0 Then
                kortingPct = Math.Round(korting / k.TotaalExcl * 100, 2, MidpointRounding.AwayFromZero)
                netto = k.TotaalExcl - korting
            End If

            ' Without a DueDate the due date is 30 days after the issue date.
            Dim vervaldatum = If(k.Vervaldatum, k.Factuurdatum.AddDays(30))

            ' plaats van het bestand na verwerking
            Dim verwerkt = Path.Combine(Path.GetDirectoryName(pad), VerwerktMap, Path.GetFileName(pad))
            ' Only the target path in the processed subfolder is computed here; nothing is moved.
            ' When the name is taken, a counter is added: invoice.xml becomes invoice (2).xml,
            ' then invoice (3).xml.
            Dim volgnummer = 1
            While File.Exists(verwerkt)
                volgnummer += 1
                verwerkt = Path.Combine(Path.GetDirectoryName(pad), VerwerktMap, $"{Path.GetFileNameWithoutExtension(pad)} ({volgnummer}){Path.GetExtension(pad)}")
            End While
            resultaat.VerwerktPad = verwerkt
            ' The stored location is cut to 255 characters, while VerwerktPad in the result keeps
            ' the full path.
            Dim ublLoc = Kort(verwerkt, 255)

            ' aankoopdocument
            Dim aankoopId = Await Nummering.MaxPlusEenAsync(conn, tx, "TALTENIX.purchase", "id", 100, "", Nothing)
            ' Most flags and texts are fixed constants. The incl total also fills order_price,
            ' order_price_saldo and total_purchase, the excl total also fills total_to_book, and
            ' mvh holds the net after the header discount.
            Await conn.ExecuteAsync(
                vbLf & "INSERT INTO TALTENIX.purchase (" &
                vbLf & "    id, type, fl_active, acc_journal, acc_ledger, cur, customer_id, date_end, date_expiration, disc_amount, payment_discount, mvh," &
                vbLf & "    date_transcript, dossier_id, fl_approve_accountancy, fl_approve_payment, fl_deduction_obligation, fl_finished, fl_has_attachments," &
                vbLf & "    fl_manual_booking, fl_paid, fl_transfered, fl_transfered_accountancy, fl_project_manager, invoice_book_date, invoice_date, invoice_id," &
                vbLf & "    ogm, order_price, order_price_paid, order_price_saldo, order_to_pay, payment_ref, payment_remark, project_id, project_name," &
                vbLf & "    remark1, remark2, resource_1, resource_2, scanned_invoice_loc, status, supplier_city, supplier_country, supplier_id, supplier_name," &
                vbLf & "    supplier_ref, supplier_street, supplier_title, supplier_vat, supplier_zipcode, total_price_excl, total_price_incl, total_purchase," &
                vbLf & "    total_to_book, ubl_loc, vat_amount, vat_code, vat_type, workdoc_id, workdoc_remark, ts_crea, user_crea, ts_modif, user_modif)" &
                vbLf & "VALUES (" &
                vbLf & "    @id, @soort, 1, @journaal, @dagboek, @munt, 0, @datum, @vervaldatum, @korting, @betalingskorting, @mvh," &
                vbLf & "    CAST(GETDATE() AS date), N'', 0, 0, 0, 0, @bijlagen," &
                vbLf & "    0, 0, 0, 0, 1, CAST(GETDATE() AS date), @datum, @factuurnummer," &
                vbLf & "    @ogm, @incl, 0, @incl, 0, N'', N'', N'', N''," &
                vbLf & "    N'', N'', @resource, N'', N'', 0, @gemeente, @land, @leverancierId, @naam," &
                vbLf & "    @ref, @straat, N'', @btw, @postcode, @excl, @incl, @incl," &
                vbLf & "    @excl, @ublLoc, @btwBedrag, @btwCode, 2, N'', N'', GETDATE(), @wie, GETDATE(), @wie)",
                New With {
                    .id = aankoopId,
                    .soort = soort,
                    .journaal = journaal,
                    .dagboek = dagboek,
                    .munt = If(munt.GetValueOrDefault() = 0, 1, munt.Value),
                    .datum = k.Factuurdatum,
                    .vervaldatum = vervaldatum,
                    .korting = korting,
                    .betalingskorting = kortingPct,
                    .mvh = netto,
                    .bijlagen = k.Bijlagen > 0,
                    .factuurnummer = k.Documentnummer,
                    .ogm = k.Ogm,
                    .incl = k.TotaalIncl,
                    .excl = k.TotaalExcl,
                    .resource = Kort(_wie, 25),
                    .gemeente = Links(k.LeverancierGemeente, 35),
                    .land = land,
                    .leverancierId = leverancierId,
                    .naam = Kort(naam, 100),
                    .ref = Links(leveranciersnummer, 15),
                    .straat = Kort(straat, 255),
                    .btw = Kort(k.LeverancierBtw, 20),
                    .postcode = postcode,
                    .ublLoc = ublLoc,
                    .btwBedrag = k.BtwBedrag,
                    .btwCode = btwCode,
                    .wie = Kort(If(String.IsNullOrWhiteSpace(_db.Gebruiker), _wie, _db.Gebruiker), 15)
                }, tx)

            ' lijnen
            Dim seq = 0
            ' Every line gets tomorrow as its delivery date.
            Dim leverdatum = Date.Today.AddDays(1)
            For Each lijn In lijnen
                seq += 1
                ' The cost price subtracts the per-piece discount only when a discount percentage
                ' was computed, which also needs a nonzero unit price.
                Dim kostprijs = If(lijn.Korting <> 0, lijn.Eenheidsprijs - lijn.Kortingsbedrag, lijn.Eenheidsprijs)
                Dim verschil As Double
                ' verschil is the discount relative to the net price, in percent: price 25 and
                ' discount 2.5 give 2.5 / 22.5 * 100 = 11.111, stored as 11.11 by RondAf. A net of
                ' zero means price and discount are equal, which gives 100.
                If lijn.Eenheidsprijs - lijn.Kortingsbedrag <> 0 Then
                    verschil = RondAf(lijn.Kortingsbedrag / (lijn.Eenheidsprijs - lijn.Kortingsbedrag) * 100)
                Else
                    verschil = If(lijn.Eenheidsprijs = lijn.Kortingsbedrag, 100, 0)
                End If
                ' Levies are spread per piece, so a levy of 3 on 6 pieces gives 0.5. Each line's
                ' VAT code comes from its own percentage, the VAT country and the issue date.
                Await LijnAsync(conn, tx, aankoopId, seq, lijn.Code, lijn.Eenheidsprijs, kostprijs, lijn.Korting,
                                Kort(If(lijn.Omschrijving = "", lijn.Naam, lijn.Omschrijving), 255), verschil, lijn.Aantal,
                                If(lijn.Aantal <> 0 AndAlso lijn.Auvibel <> 0, lijn.Auvibel / lijn.Aantal, 0R),
                                If(lijn.Aantal <> 0 AndAlso lijn.Bebat <> 0, lijn.Bebat / lijn.Aantal, 0R),
                                If(lijn.Aantal <> 0 AndAlso lijn.Recupel <> 0, lijn.Recupel / lijn.Aantal, 0R),
                                Await LijnBtwCodeAsync(conn, tx, k.Factuurdatum, landBtw, lijn.BtwPercentage), leverdatum)
            Next

            ' kortingen en toeslagen als lijnen
            For Each t In k.Kortingen.Concat(k.Toeslagen)
                ' Allowances are written before charges and continue the same seq numbering.
                ' Entries without a reason are left out, and each line uses its amount as both
                ' price and cost, with quantity -1 or 1.
                If t.Reden = "" Then
                    Continue For
                End If
                seq += 1
                Await LijnAsync(conn, tx, aankoopId, seq, "", t.Bedrag, t.Bedrag, 0, Kort(t.Reden, 255), 0, t.Aantal, 0, 0, 0,
                                Await LijnBtwCodeAsync(conn, tx, k.Factuurdatum, landBtw, t.Percentage), leverdatum)
            Next

            ' laatste Peppol-synchronisatie
            Dim vandaag = Date.Today.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            ' The sync date is stored as yyyy-MM-dd text: on the matched invoicing company in
            ' multi-company mode, not at all when none matched, and otherwise on the system table.
            If meerdereBedrijven Then
                If bedrijfId <> 0 Then
                    Await conn.ExecuteAsync(
                        "UPDATE TALTENIX.invoice_companies SET last_peppol_sync_date = @vandaag WHERE id = @facturatiebedrijf",
                        New With {.vandaag = vandaag, .facturatiebedrijf = bedrijfId}, tx)
                End If
            Else
                Await conn.ExecuteAsync(
                    "UPDATE TALTENIX.[system] SET last_peppol_sync_date = @vandaag, ts_modif = GETDATE(), user_modif = @wie",
                    New With {.vandaag = vandaag, .wie = Kort(If(String.IsNullOrWhiteSpace(_db.Gebruiker), _wie, _db.Gebruiker), 15)}, tx)
            End If

            ' On success the caller gets the new id and the ledger and journal actually used,
            ' whether they came from the file name or from the lookups.
            resultaat.AankoopId = aankoopId
            resultaat.Dagboek = dagboek
            resultaat.Journaal = journaal
            Return resultaat
        End Function

        ''' <summary>
        ''' Voegt één lijn toe aan het aankoopdocument.
        ''' </summary>
        Private Async Function LijnAsync(conn As SqlConnection, tx As SqlTransaction, aankoop As Integer, seq As Integer, code As String,
                                         prijs As Double, kostprijs As Double, korting As Double, omschrijving As String, verschil As Double,
                                         aantal As Double, auvibel As Double, bebat As Double, recupel As Double, btwCode As Integer,
                                         leverdatum As Date) As Task
            ' The code goes into call_id, cut to 50 characters, and the price into catalog_price,
            ' orderprice and unit_price. The quantity fills quantity, quantity_current_delivery
            ' and quantity_to_book, while the delivered and surplus counts start at 0.
            Await conn.ExecuteAsync(
                vbLf & "INSERT INTO TALTENIX.purchase_order_line (" &
                vbLf & "    purchase_id, seq_nr, invoice_id, order_seq_nr, account, art_id, art_type, auvibel, backorder, bebat, call_id, catalog_price," &
                vbLf & "    delivery_date, discount, costprice, descr, orderprice, difference, quantity, quantity_current_delivery, quantity_delivered," &
                vbLf & "    quantity_last_delivery, quantity_surplus, quantity_to_book, recupel_excl, reduction_group, type, unit, unit_price, user_crea," &
                vbLf & "    vat_code, vat_type, ts_modif, user_modif)" &
                vbLf & "VALUES (" &
                vbLf & "    @aankoop, @seq, N'', 0, N'', 0, 0, @auvibel, 0, @bebat, @code, @prijs," &
                vbLf & "    @leverdatum, @korting, @kostprijs, @omschrijving, @prijs, @verschil, @aantal, @aantal, 0," &
                vbLf & "    0, 0, @aantal, @recupel, 0, 1, N'', @prijs, @lijnGebruiker," &
                vbLf & "    @btwCode, 2, GETDATE(), @wie)",
                New With {
                    .aankoop = aankoop,
                    .seq = seq,
                    .auvibel = auvibel,
                    .bebat = bebat,
                    .code = Links(code, 50),
                    .prijs = prijs,
                    .leverdatum = leverdatum,
                    .korting = korting,
                    .kostprijs = kostprijs,
                    .omschrijving = omschrijving,
                    .verschil = verschil,
                    .aantal = aantal,
                    .recupel = recupel,
                    .lijnGebruiker = LijnGebruiker,
                    .btwCode = btwCode,
                    .wie = Kort(If(String.IsNullOrWhiteSpace(_db.Gebruiker), _wie, _db.Gebruiker), 15)
                }, tx)
        End Function

        ''' <summary>
        ''' De btw-code die op de datum geldt voor dit land en percentage, of 0.
        ''' </summary>
        Private Async Function LijnBtwCodeAsync(conn As SqlConnection, tx As SqlTransaction, datum As Date, land As Integer, percentage As Double) As Task(Of Integer)
            ' The date must fall within the code's validity range, inclusive at both ends. Among
            ' several matches the lowest id wins, and no match gives 0.
            Return (Await conn.ExecuteScalarAsync(Of Integer?)(
                $"SELECT TOP (1) id FROM {_db.SchemaPrefix}vat_code WHERE date_valid_from <= @datum AND date_valid_until >= @datum AND country = @land AND percentage = @percentage ORDER BY id",
                New With {.datum = datum, .land = land, .percentage = percentage}, tx)).GetValueOrDefault()
        End Function

        ''' <summary>
        ''' De waarde van een landcode in de code-tabel, of 0.
        ''' </summary>
        Private Async Function LandAsync(conn As SqlConnection, tx As SqlTransaction, landcode As String) As Task(Of Integer)
            ' Matches descr_l1 exactly against the country code from the UBL; null becomes "", and
            ' an unknown country gives 0.
            Return (Await conn.ExecuteScalarAsync(Of Integer?)(
                $"SELECT TOP (1) value FROM {_db.SchemaPrefix}code WHERE code = @c AND descr_l1 = @landcode",
                New With {.c = CodeLand, .landcode = If(landcode, "")}, tx)).GetValueOrDefault()
        End Function

        ''' <summary>
        ''' Het volgende vrije leveranciersnummer.
        ''' </summary>
        Private Shared Async Function VolgendLeveranciersnummerAsync(conn As SqlConnection, tx As SqlTransaction) As Task(Of String)
            ' Update and range locks keep the chosen number reserved until commit, so two imports
            ' creating suppliers at the same time cannot pick the same one.
            Dim hoogste = Await conn.ExecuteScalarAsync(Of String)(
                "SELECT TOP (1) ref_supp FROM TALTENIX.relation WITH (UPDLOCK, HOLDLOCK) WHERE ISNULL(ref_supp, N'') <> N'' ORDER BY LEN(ref_supp) DESC, ref_supp DESC", Nothing, tx)
            ' The longest number comes first, so "10" sorts above "9". When there is no supplier
            ' number yet, "0" is passed.
            Return Relaties.Klantnummer.Volgende(If(hoogste, "0"))
        End Function

        ''' <summary>
        ''' Zoekt de leverancier met dit btw-nummer, met steeds strengere voorwaarden tot er precies één overblijft; 0 als er geen is.
        ''' </summary>
        Friend Shared Async Function LeverancierVoorBtwAsync(conn As SqlConnection, tx As SqlTransaction, btw As String) As Task(Of Integer)
            ' Dots, BE and spaces are removed, so BE 0123.456.789 and 0123456789 both match the
            ' same normalised vat column. Blank input gives 0 without any query.
            Dim v = If(btw, "").Trim().Replace(".", "").Replace("BE", "").Replace(" ", "")
            If v = "" Then
                Return 0
            End If

            ' Each filter is tried on its own, not added to the previous ones: first any active
            ' relation, then one with orders, then one flagged as supplier, then one with a
            ' supplier number.
            Dim filters = {
                "",
                " AND 0 < (SELECT COUNT(*) FROM TALTENIX.[order] WHERE relation_id = r.id)",
                " AND ISNULL(r.tp_supplier, 0) <> 0",
                " AND ISNULL(r.ref_supp, N'') <> N''"
            }
            For Each filter As String In filters
                ' TOP (2) is enough to tell exactly one match from several, and archived relations
                ' are always excluded.
                Dim ids = (Await conn.QueryAsync(Of Integer)(
                    "SELECT TOP (2) r.id FROM TALTENIX.relation r WHERE ISNULL(r.archive, 0) = 0 AND REPLACE(REPLACE(REPLACE(r.vat, '.', ''), ' ', ''), 'BE', '') = @v" & filter,
                    New With {.v = v}, tx)).ToList()
                ' The first filter that leaves exactly one relation decides: if two relations
                ' share a VAT and only one has orders, the second filter returns that one.
                If ids.Count = 1 Then
                    Return ids(0)
                End If
            Next

            ' When no filter isolates a single relation, the lowest id wins among relations that
            ' are suppliers, have a supplier number and have orders or purchases. If none
            ' qualifies the result is 0, and SchrijfAsync then creates a new supplier.
            Return (Await conn.ExecuteScalarAsync(Of Integer?)(
                "SELECT TOP (1) r.id FROM TALTENIX.relation r WHERE ISNULL(r.archive, 0) = 0 AND REPLACE(REPLACE(REPLACE(r.vat, '.', ''), ' ', ''), 'BE', '') = @v" &
                vbLf & "  AND ISNULL(r.tp_supplier, 0) <> 0 AND ISNULL(r.ref_supp, N'') <> N''" &
                vbLf & "  AND (0 < (SELECT COUNT(*) FROM TALTENIX.[order] WHERE relation_id = r.id) OR 0 < (SELECT COUNT(*) FROM TALTENIX.purchase WHERE supplier_id = r.id))" &
                vbLf & "ORDER BY r.id",
                New With {.v = v}, tx)).GetValueOrDefault()
        End Function

        ''' <summary>
        ''' De kindelementen van een node.
        ''' </summary>
        Private Shared Iterator Function Kinderen(el As XmlNode) As IEnumerable(Of XmlNode)
            ' Only element nodes are yielded, so whitespace, comments and text between UBL
            ' elements never reach the Select Case on LocalName.
            For Each kind As XmlNode In el.ChildNodes
                If kind.NodeType = XmlNodeType.Element Then
                    Yield kind
                End If
            Next
        End Function
    End Class
End Namespace
