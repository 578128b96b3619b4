' Builds a Peppol UBL Order document as an XML string from a purchase order (Bestelbon) and two
' parties, and holds the SQL that creates the supplier-link and confirmation-audit tables and
' reads the link settings. ZetEndpoint has to run on a Partij before MaakUblOrder, because
' PartijXml writes an EndpointID only when EndpointId is already filled. MaakUblOrder builds the
' root element and calls PartijXml for buyer and seller, LeveringXml for the delivery block and
' Eenheidscode for each line. It also declares regexes for dates and numbers, plus a keyword list
' for delivery wording.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports PrivoNix.Aankoop
Imports Dapper

Namespace Aankoop

    ''' <summary>SQL-gestuurde orderkoppeling. Configuratie =
    ''' TALTENIX.erp_leverancier_koppeling, bevestigingen = TALTENIX.erp_bestel_bevestiging
    ''' (audit). UBL-opbouw UIT, parse/match volgen.</summary>
    Partial Public Class SqlOrderkoppeling
        Implements IOrderkoppeling

        ''' <summary>
        ''' Supplies the current user name that Wie reads.
        ''' </summary>
        Private ReadOnly _db As TaltenixDatabase

        ''' <summary>
        ''' The handle is stored without a check, so a Nothing db fails only when Wie is read.
        ''' </summary>
        Public Sub New(db As TaltenixDatabase)
            _db = db
        End Sub

        ''' <summary>
        ''' The user name, cut to 15 characters to fit the nvarchar(15) user_crea and user_modif
        ''' columns. A 20-character name keeps its first 15; Nothing becomes "".
        ''' </summary>
        Private ReadOnly Property Wie As String
            Get
                Return Left(If(_db.Gebruiker, ""), 15)
            End Get
        End Property

        ''' <summary>
        ''' The script can be run repeatedly: each CREATE is guarded by an OBJECT_ID or sys.indexes
        ''' check, so existing tables and the index are left alone. The link table has one row per
        ''' supplier (leverancier_id is the key). Confirmations get an identity id and are indexed
        ''' on order_id for lookups per order.
        ''' </summary>
        Private Const MaakTabellen As String = "
IF OBJECT_ID(N'TALTENIX.erp_leverancier_koppeling', N'U') IS NULL
CREATE TABLE TALTENIX.erp_leverancier_koppeling (
    leverancier_id int NOT NULL CONSTRAINT PK_erp_leverancier_koppeling PRIMARY KEY,
    kanaal tinyint NOT NULL, email nvarchar(200) NULL, klantnummer nvarchar(50) NULL, peppol_id nvarchar(100) NULL,
    bevestigingsadres nvarchar(200) NULL, status_na_bevestiging int NOT NULL CONSTRAINT DF_erp_lk_status DEFAULT 0, opmerking nvarchar(500) NULL,
    ts_crea datetime NULL, user_crea nvarchar(15) NULL, ts_modif datetime NULL, user_modif nvarchar(15) NULL);
IF OBJECT_ID(N'TALTENIX.erp_bestel_bevestiging', N'U') IS NULL
CREATE TABLE TALTENIX.erp_bestel_bevestiging (
    id int IDENTITY(1, 1) NOT NULL CONSTRAINT PK_erp_bestel_bevestiging PRIMARY KEY,
    order_id nvarchar(30) NOT NULL, leverancier_id int NOT NULL, ontvangen datetime NOT NULL, soort nvarchar(10) NOT NULL,
    bestandsnaam nvarchar(260) NULL, nummer_leverancier nvarchar(100) NULL, antwoord tinyint NOT NULL, leverdatum date NULL,
    samenvatting nvarchar(2000) NULL, bestand varbinary(max) NULL, user_crea nvarchar(15) NULL);
IF NOT EXISTS (SELECT 1 FROM sys.indexes WHERE name = N'IX_erp_bestel_bevestiging_order')
    CREATE INDEX IX_erp_bestel_bevestiging_order ON TALTENIX.erp_bestel_bevestiging (order_id);"

        ''' <summary>
        ''' The column aliases match property names for Dapper mapping. The LEFT JOIN keeps link
        ''' rows whose relation no longer exists and labels them "(verwijderd)". ISNULL turns absent
        ''' text into "", and kanaal is cast from tinyint to int. GewijzigdOp falls back to ts_crea,
        ''' and GewijzigdDoor to user_crea, when no modification is recorded. With no WHERE clause,
        ''' every link row is returned.
        ''' </summary>
        Private Const KoppelingSql As String = "
SELECT k.leverancier_id AS LeverancierId, ISNULL(r.name, N'(verwijderd)') AS Leverancier, CAST(k.kanaal AS int) AS Kanaal, ISNULL(k.email, N'') AS Email,
       ISNULL(k.klantnummer, N'') AS Klantnummer, ISNULL(k.peppol_id, N'') AS PeppolId, ISNULL(k.bevestigingsadres, N'') AS Bevestigingsadres,
       k.status_na_bevestiging AS StatusNaBevestiging, ISNULL(k.opmerking, N'') AS Opmerking, ISNULL(k.ts_modif, k.ts_crea) AS GewijzigdOp,
       ISNULL(ISNULL(k.user_modif, k.user_crea), N'') AS GewijzigdDoor
FROM TALTENIX.erp_leverancier_koppeling AS k LEFT JOIN TALTENIX.relation AS r ON r.id = k.leverancier_id"

#Region "UBL-opbouw (PINT BE)"

        ''' <summary>
        ''' The root Order lives in this namespace; the cac and cbc prefixes are declared on the
        ''' root so child elements do not repeat xmlns attributes.
        ''' </summary>
        Private Shared ReadOnly Ubl As XNamespace = "urn:oasis:names:specification:ubl:schema:xsd:Order-2"
        Private Shared ReadOnly Cac As XNamespace = "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2"
        Private Shared ReadOnly Cbc As XNamespace = "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"
        ''' <summary>
        ''' Invariant culture keeps "." as the decimal separator and yyyy-MM-dd dates independent of
        ''' the machine's locale.
        ''' </summary>
        Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

        ''' <summary>Peppol-endpoint van een partij: transportwaarden rechtstreeks
        ''' uit peppol_id, anders afgeleid uit GLN (meest betrouwbaar) of uit het
        ''' BTW-nummer.</summary>
        Public Shared Sub ZetEndpoint(p As Partij, peppolId As String, gln As String, schema As String)
            ' A Nothing peppolId equals "" in VB and skips this branch. The split is at the first
            ' colon only, so "X:Y:Z" gives schema "X" and id "Y:Z".
            If peppolId <> "" AndAlso peppolId.Contains(":"c) Then
                p.EndpointSchema = peppolId.Substring(0, peppolId.IndexOf(":"c))
                p.EndpointId = peppolId.Substring(peppolId.IndexOf(":"c) + 1)
                Return
            End If
            ' Every non-digit is removed first, so spaces or dashes in a GLN are tolerated; 12 or
            ' 14 digits fall through to the VAT route.
            Dim glnCijfers As String = Regex.Replace(If(gln, ""), "\D", "")
            If glnCijfers.Length = 13 Then
                p.EndpointSchema = "0088"
                p.EndpointId = glnCijfers
                Return
            End If
            ' Whitespace and dots are removed and the text is upper-cased, so "be 0123.456.789"
            ' becomes "BE0123456789".
            Dim btw As String = Regex.Replace(If(p.Btw, ""), "[\s.]", "").ToUpperInvariant()
            If btw.StartsWith("BE") Then
                Dim cijfers As String = Regex.Replace(btw, "\D", "")
                ' A 9-digit Belgian number gets a leading zero, e.g. "BE123456789" gives
                ' "0123456789". Any length other than 10 after this sets nothing.
                If cijfers.Length = 9 Then cijfers = "0" & cijfers
                If cijfers.Length = 10 Then
                    ' Scheme 9925 is used only when the caller passes it, and its ID keeps the BE
                    ' prefix; any other schema value gives 0208 with the bare ten digits.
                    p.EndpointSchema = If(schema = "9925", "9925", "0208")
                    p.EndpointId = If(p.EndpointSchema = "9925", "BE" & cijfers, cijfers)
                End If
            ElseIf btw.Length > 4 AndAlso {"DE", "LU", "NL"}.Contains(btw.Substring(0, 2)) Then
                ' A foreign number takes its country's VAT scheme, as in UblFactuur: DE 9930,
                ' LU 9938, NL 9944. Another country sets nothing.
                p.EndpointSchema = If(btw.StartsWith("DE"), "9930", If(btw.StartsWith("LU"), "9938", "9944"))
                ' The whole normalized number, prefix included, becomes the ID. When no branch
                ' matches, the EndpointSchema and EndpointId already on p are left as they were.
                p.EndpointId = btw
            End If
        End Sub

        ''' <summary>De UBL Order-xml voor een bestelbon; de automatische btw gaat
        ''' mee als regel per lijn (TaxCategory ``S``). Niets wordt verzonden.</summary>
        Public Shared Function MaakUblOrder(b As Bestelbon, koper As Partij, leverancier As Partij) As String
            ' Helper for cbc amount elements: currencyID is fixed to EUR and the value is rounded
            ' to cents (Math.Round rounds half to even by default) and written with a dot.
            Dim bedrag = Function(naam As String, v As Double) New XElement(Cbc + naam,
                New XAttribute("currencyID", "EUR"), Math.Round(v, 2).ToString("0.00", Inv))
            ' Each line is rounded to cents before summing, so the total equals the sum of the
            ' LineExtensionAmount values written per line. Two lines of 1 × 1.004 give 1.00 each
            ' and 2.00 in total, while rounding the raw 2.008 would give 2.01. No VAT is added, so
            ' PayableAmount repeats this subtotal. With no lines the total is 0.00.
            Dim subtotaal As Double = b.Lijnen.Sum(Function(l) Math.Round(l.Besteld * l.Aankoopprijs, 2))
            ' Blank remarks are dropped and the others are trimmed and joined with one space; if
            ' both are blank the Note element is omitted. Below, a missing Datum makes IssueDate
            ' today, quantities and VAT percentages keep up to two decimals ("0.##"), and prices
            ' always show two.
            Dim opmerking As String = String.Join(" ", {b.Opmerking1, b.Opmerking2}.
                Where(Function(x) Not String.IsNullOrWhiteSpace(x)).
                Select(Function(x) x.Trim()))
            ' Child order follows the UBL schema sequence, so do not reorder elements. Nothing
            ' children are skipped by LINQ to XML, and in VB a Nothing string equals "", so an
            ' optional field (a note, a line's remark, ...) that is missing or empty is left out.
            ' CustomerReference prefers Referentie and only falls back to ProjectId.
            Dim xml As XDocument = New XDocument(New XDeclaration("1.0", "UTF-8", Nothing),
                New XElement(Ubl + "Order",
                    New XAttribute(XNamespace.Xmlns + "cac", Cac.NamespaceName),
                    New XAttribute(XNamespace.Xmlns + "cbc", Cbc.NamespaceName),
                    New XElement(Cbc + "CustomizationID", "urn:fdc:peppol.eu:poacc:trns:order:3"),
                    New XElement(Cbc + "ProfileID", "urn:fdc:peppol.eu:poacc:bis:ordering:3"),
                    New XElement(Cbc + "ID", b.Nummer),
                    New XElement(Cbc + "IssueDate", If(b.Datum, Date.Today).ToString("yyyy-MM-dd", Inv)),
                    New XElement(Cbc + "OrderTypeCode", "220"),
                    If(opmerking <> "", New XElement(Cbc + "Note", opmerking), Nothing),
                    New XElement(Cbc + "DocumentCurrencyCode", "EUR"),
                    If(b.Referentie <> "" OrElse b.ProjectId <> "",
                       New XElement(Cbc + "CustomerReference", If(b.Referentie <> "", b.Referentie, b.ProjectId)), Nothing),
                    If(b.ProjectId <> "",
                       New XElement(Cac + "OriginatorDocumentReference", New XElement(Cbc + "ID", b.ProjectId)), Nothing),
                    New XElement(Cac + "BuyerCustomerParty", PartijXml(koper, b.Contactpersoon)),
                    New XElement(Cac + "SellerSupplierParty", PartijXml(leverancier, "")),
                    LeveringXml(b.Leveradres, b.Leverdatum),
                    New XElement(Cac + "AnticipatedMonetaryTotal",
                        bedrag("LineExtensionAmount", subtotaal),
                        bedrag("PayableAmount", subtotaal)),
                    b.Lijnen.Select(Function(l) New XElement(Cac + "OrderLine",
                        New XElement(Cbc + "ID", CStr(l.SeqNr)),
                        bedrag("LineExtensionAmount", Math.Round(l.Besteld * l.Aankoopprijs, 2)),
                        If(l.Opmerking <> "", New XElement(Cbc + "Note", l.Opmerking), Nothing),
                        New XElement(Cac + "Item",
                            New XElement(Cbc + "Name", l.Omschrijving),
                            New XElement(Cac + "ClassifiedTaxCategory",
                                New XElement(Cbc + "ID", "S"),
                                New XElement(Cbc + "Percent", l.BtwPercent.ToString("0.##", Inv)),
                                New XElement(Cac + "TaxScheme", New XElement(Cbc + "ID", "VAT")))),
                        New XElement(Cac + "Price", New XElement(Cbc + "PriceAmount", l.Aankoopprijs.ToString("0.00", Inv))),
                        New XElement(Cac + "Delivery",
                            New XElement(Cbc + "Quantity", l.Besteld.ToString("0.##", Inv)),
                            New XElement(Cbc + "UnitCode", Eenheidscode(l.Eenheid)),
                            If(l.Leverdatum.HasValue,
                               New XElement(Cac + "RequestedDeliveryPeriod",
                                   New XElement(Cbc + "StartDate", l.Leverdatum.Value.ToString("yyyy-MM-dd", Inv)),
                                   New XElement(Cbc + "EndDate", l.Leverdatum.Value.ToString("yyyy-MM-dd", Inv))), Nothing))))))
            ' The document is saved into a Utf8Writer and its text is returned; Using disposes the
            ' writer after ToString has been read.
            Using writer As New Utf8Writer()
                xml.Save(writer)
                Return writer.ToString()
            End Using
        End Function

        ''' <summary>
        ''' Elements are written in UBL schema order. PartyIdentification, the address parts and
        ''' PartyTaxScheme each appear only when their source value is non-empty. Country is always
        ''' written from p.Land, and the VAT number is normalized the same way as in ZetEndpoint.
        ''' The postcode prefix strip only removes two uppercase letters, so a lowercase prefix
        ''' stays.
        ''' </summary>
        Private Shared Function PartijXml(p As Partij, contact As String) As XElement
            ' straat: alle regels op één regel
            Dim straat As String = (If(p.Straat, "")).Replace(vbCr, " ").Replace(vbLf, " ").Trim()
            ' The stored postcode starts with its country ("BE9000"); PostalZone takes the rest.
            ' Naam fills both PartyName and RegistrationName. Contact is written only when at
            ' least one of contact, phone or e-mail is present.
            Return New XElement(Cac + "Party",
                If(p.EndpointId <> "", New XElement(Cbc + "EndpointID", New XAttribute("schemeID", p.EndpointSchema), p.EndpointId), Nothing),
                If(p.Id <> "", New XElement(Cac + "PartyIdentification", New XElement(Cbc + "ID", p.Id)), Nothing),
                New XElement(Cac + "PartyName", New XElement(Cbc + "Name", p.Naam)),
                New XElement(Cac + "PostalAddress",
                    If(straat <> "", New XElement(Cbc + "StreetName", straat), Nothing),
                    If(p.Gemeente <> "", New XElement(Cbc + "CityName", p.Gemeente), Nothing),
                    If(p.Postcode <> "", New XElement(Cbc + "PostalZone", Regex.Replace(p.Postcode, "^[A-Z]{2}", "")), Nothing),
                    New XElement(Cac + "Country", New XElement(Cbc + "IdentificationCode", p.Land))),
                If(p.Btw <> "", New XElement(Cac + "PartyTaxScheme",
                    New XElement(Cbc + "CompanyID", Regex.Replace(p.Btw, "[\s.]", "").ToUpperInvariant()),
                    New XElement(Cac + "TaxScheme", New XElement(Cbc + "ID", "VAT"))), Nothing),
                New XElement(Cac + "PartyLegalEntity", New XElement(Cbc + "RegistrationName", p.Naam)),
                If(contact <> "" OrElse p.Tel <> "" OrElse p.Email <> "",
                   New XElement(Cac + "Contact",
                       If(contact <> "", New XElement(Cbc + "Name", contact), Nothing),
                       If(p.Tel <> "", New XElement(Cbc + "Telephone", p.Tel), Nothing),
                       If(p.Email <> "", New XElement(Cbc + "ElectronicMail", p.Email), Nothing)), Nothing))
        End Function

        ''' <summary>
        ''' The address is split on any line-break style, and lines are trimmed with empty ones
        ''' dropped.
        ''' </summary>
        Private Shared Function LeveringXml(adres As String, leverdatum As Date?) As XElement
            Dim regels As List(Of String) = (If(adres, "")).Split(New String() {vbCrLf, vbLf, vbCr},
                StringSplitOptions.RemoveEmptyEntries).Select(Function(r) r.Trim()).Where(Function(r) r <> "").ToList()
            ' Returning Nothing makes the caller's Delivery child vanish, because LINQ to XML
            ' skips Nothing content.
            If regels.Count = 0 AndAlso leverdatum Is Nothing Then Return Nothing
            Dim plaats As XElement = Nothing
            If regels.Count > 0 Then
                Dim postcode As String = ""
                Dim woonplaats As String = ""
                ' Only the last line is tested as "postcode city": an optional one- or two-letter
                ' prefix with an optional dash or space, 4 or 5 digits, whitespace, then the city.
                ' "B-9000 Gent" gives postcode 9000 and city Gent. A line such as "Kerkstraat 1"
                ' fails and stays a street line.
                Dim m = Regex.Match(regels.Last(), "^(?:[A-Z]{1,2}[- ]?)?(\d{4,5})\s+(.+)$")
                If m.Success Then
                    postcode = m.Groups(1).Value
                    woonplaats = m.Groups(2).Value
                    regels.RemoveAt(regels.Count - 1)
                End If
                ' The last remaining line becomes StreetName and any earlier lines are joined with
                ' ", " into AdditionalStreetName. "Firma X" / "Dorpsstraat 5" / "B-9000 Gent"
                ' gives street "Dorpsstraat 5" and additional "Firma X". The country code is
                ' always BE.
                plaats = New XElement(Cac + "DeliveryLocation", New XElement(Cac + "Address",
                    If(regels.Count > 0, New XElement(Cbc + "StreetName", regels.Last()), Nothing),
                    If(regels.Count > 1, New XElement(Cbc + "AdditionalStreetName", String.Join(", ", regels.Take(regels.Count - 1))), Nothing),
                    If(woonplaats <> "", New XElement(Cbc + "CityName", woonplaats), Nothing),
                    If(postcode <> "", New XElement(Cbc + "PostalZone", postcode), Nothing),
                    New XElement(Cac + "Country", New XElement(Cbc + "IdentificationCode", "BE"))))
            End If
            ' With only a date, plaats is Nothing and Delivery holds just the period, whose start
            ' and end are the same day.
            Return New XElement(Cac + "Delivery",
                plaats,
                If(leverdatum Is Nothing, Nothing,
                   New XElement(Cac + "RequestedDeliveryPeriod",
                       New XElement(Cbc + "StartDate", leverdatum.Value.ToString("yyyy-MM-dd", Inv)),
                       New XElement(Cbc + "EndDate", leverdatum.Value.ToString("yyyy-MM-dd", Inv)))))
        End Function

        ''' <summary>Interne eenheid → UN/ECE-eenheidscode (onbekend → “C62”,
        ''' wat in PINT geldig is).</summary>
        Public Shared Function Eenheidscode(eenheid As String) As String
            ' The input is normalized before matching: Nothing becomes "", and it is trimmed,
            ' lower-cased invariantly and stripped of trailing dots. "Kg." matches "kg" and gives
            ' KGM, while an unlisted unit such as "stuks" gives C62.
            Select Case (If(eenheid, "")).Trim().ToLowerInvariant().TrimEnd("."c)
                Case "m", "mtr", "meter", "lm", "mc", "mètre", "metre" : Return "MTR"
                Case "m2", "m²", "mtk" : Return "MTK"
                Case "m3", "m³", "mtq" : Return "MTQ"
                Case "kg", "kgm" : Return "KGM"
                Case "g", "gr" : Return "GRM"
                Case "l", "ltr", "liter", "lit", "litre" : Return "LTR"
                Case "u", "uur", "h", "hur", "heure", "hour", "uhr", "std" : Return "HUR"
                Case "km" : Return "KMT"
                Case "doos", "ds", "box" : Return "BX"
                Case "rol", "rl" : Return "RO"
                Case "pak", "pk", "pack" : Return "PK"
                Case "set" : Return "SET"
                Case "paar", "pr" : Return "PR"
                Case Else : Return "C62"
            End Select
        End Function

#End Region

#Region "Matching en Ja/Nee-parser"

        ''' <summary>
        ''' Three groups capture the parts in textual order, and ".", "/" and "-" may be mixed. A
        ''' digit directly before or after the run blocks a match, so a longer digit sequence is
        ''' never cut into a date. Values are not range-checked here; "99.99.99" matches.
        ''' </summary>
        Private Shared ReadOnly DatumPatroon As New Regex("(?<!\d)(\d{1,2})[./-](\d{1,2})[./-](\d{4}|\d{2})(?!\d)",
            RegexOptions.Compiled)
        ''' <summary>
        ''' The first alternative reads Dutch notation such as "1.250,5"; it does not stop before a
        ''' dot and a digit. The second reads plain numbers with either separator, such as "12.5".
        ''' Numbers glued to letters, slashes or dashes, such as "A12", are not matched.
        ''' </summary>
        Private Shared ReadOnly GetalPatroon As New Regex("(?<![\w.,/-])-?\d{1,3}(?:\.\d{3})*(?:,\d+)?(?![\w/-]|\.\d)" &
            "|(?<![\w.,/-])-?\d+(?:[.,]\d+)?(?![\w/-])", RegexOptions.Compiled)
        ''' <summary>
        ''' Entries are lowercase and include both the accented and unaccented spelling of délai.
        ''' </summary>
        Private Shared ReadOnly LeverWoorden() As String = {"lever", "levering", "leverdatum", "leveringsdatum",
            "verwacht", "beschikbaar", "livraison", "délai", "delai", "delivery", "eta"}

#End Region

    End Class

End Namespace
