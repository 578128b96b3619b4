' Builds the JSON bodies sent to Exact Online for one sales invoice or credit note: the customer
' account, the document and its attachment, the sales invoice, the sales entry and the "processed"
' marker. LeesAsync must run first. It reads the invoice from the database, groups its lines per
' VAT code and type, and fills each group's Exact VAT code and GL account from the mapping table
' or from the fixed tables below. It also loads the relation, its country texts and the payment
' code. MaakKlant, MaakFactuur and MaakBoeking then read only that ExactVerkoopData, and
' MaakFactuur and MaakBoeking also take the account and document identifiers the caller received
' from earlier requests. Toonbaar makes a display copy of any payload.
Imports System.Globalization
Imports System.Text.Json.Nodes
Imports System.Threading
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Boekhouding

    ''' <summary>
    ''' Voorbereiding van ERP-facturen voor Exact Online.
    ''' De klantcode komt uit de referentie van de factuur-relatie.
    ''' </summary>
    Public NotInheritable Class ExactVerkoop
        ''' <summary>
        ''' The private constructor keeps the class from being instantiated, so every member is used
        ''' through the class name.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Sent unchanged as the Category of every document built by MaakDocument.
        ''' </summary>
        Public Const Documentcategorie As String = "90f98168-38ec-4ef7-876f-1eb5d3ba1863"
        ''' <summary>
        ''' LeesAsync checks inst.Divisie against this list with an exact string match; only these
        ''' divisions get the project address text on sales entry lines.
        ''' </summary>
        Public Shared ReadOnly ProjectadresDivisies() As String = {"1029417", "1029411", "1109349", "1029408", "1010889"}

        ''' <summary>
        ''' Used for the yyyy-MM-dd dates in D and for the line numbers in MaakBoeking, so the
        ''' output does not depend on the machine's regional settings.
        ''' </summary>
        Private Shared ReadOnly Iso As CultureInfo = CultureInfo.InvariantCulture
        ''' <summary>
        ''' Used only by MaakKlant to decide whether an e-mail address is sent at all.
        ''' </summary>
        Private Shared ReadOnly EmailPatroon As New System.Text.RegularExpressions.Regex("^([\w\.\-]+)@([\w\-]+)((\.(\w){2,})+)$")

#Region "BtwCodeExact -> rapportering"

        ''' <summary>
        ''' Turns a Taltenix VAT code and type into a one-character reporting code that Grootboek
        ''' maps to an account. An unknown vatCode keeps the starting value "5". Example: BtwCode(4,
        ''' 6) first gives "3" and then the type changes it to "B", so Grootboek picks
        ''' Rekening("IC").
        ''' </summary>
        Public Shared Function BtwCode(vatCode As Integer, vatType As Integer) As String

            ' Naar referentiecodes in BTW-aangifte
            Dim code As String = "5"

            Select Case vatCode
                Case 1
                    code = "0"       '   Geen BTW
                Case 2
                    code = "1"    '   6 %
                Case 4
                    code = "3"    '   12 %
                Case 5
                    code = "5"    '   21 %
            End Select

            ' The type is checked second, so any listed type except 4, 7, 8 and 9 overrides the
            ' result of the rate switch; types 4, 7, 8, 9 and unlisted types keep the rate-based
            ' code.
            Select Case vatType
                Case 3     '   Automatisch  --> VAT
                    code = "A"
                Case 5, 10
                    code = "0"
                Case 6, 12  '   Intracomm.
                    code = "B"
                Case 11  '   KMO
                    code = "F"
                Case 21  '   OSS
                    code = "E"
                Case 4
                    '   n.v.t.
                Case 7
                    '   n.v.t.
                Case 8
                    '   n.v.t.
                Case 9
                    '   n.v.t.
            End Select

            Return code
        End Function

        ''' <summary>
        ''' Picks the settings account for a code from BtwCode. Any code not listed, such as "0",
        ''' falls back to the "Standaard" account. LeesAsync uses this only when VAT mapping is
        ''' switched off.
        ''' </summary>
        Public Shared Function Grootboek(inst As ExactInstellingen, code As String) As String
            Select Case code
                Case "A"
                    Return inst.Rekening("MC")
                Case "F"   ' Kmo-regeling
                    Return inst.Rekening("ICD")
                Case "B"   ' Intracom.
                    Return inst.Rekening("IC")
                Case "E"   ' OSS
                    Return inst.Rekening("EC")
                Case "1"    '   6 %
                    Return inst.Rekening("6")
                Case "3"    '    12 %
                    Return inst.Rekening("12")
                Case "5"    '   21 %
                    Return inst.Rekening("21")
                Case Else
                    Return inst.Rekening("Standaard")
            End Select
        End Function

#End Region

#Region "BetalingscodesExact"

        ''' <summary>
        ''' The identifier is trimmed first, so " 2 " gives "7". Null, empty and unknown identifiers
        ''' all end in the Case Else and give "3-".
        ''' </summary>
        Public Shared Function BetaalcodeFactuur(id As String) As String
            Select Case (If(id, "").Trim())
                Case "1", "11", "12"
                    Return "0"
                Case "2"
                    Return "7"
                Case "3"
                    Return "14"
                Case "4"
                    Return "3-"
                Case "5"
                    Return "3+"
                Case "6"
                    Return "60"
                Case "7"
                    Return "E6"
                Case "8"
                    Return "90"
                Case "9"
                    Return "E9"
                Case "10"
                    Return "45"
                Case "13"
                    Return "10"
                Case Else
                    Return "3-"
            End Select
        End Function

        ''' <summary>
        ''' Maak betaalcode, onderscheid tussen factuur en (af)boeking
        ''' </summary>
        Public Shared Function BetaalcodeBoeking(waarde As String) As String
            ' Only "23" behaves differently from BetaalcodeFactuur: here it gives "0", while
            ' BetaalcodeFactuur("23") falls through to "3-". Every other value is passed on
            ' unchanged.
            Select Case (If(waarde, "").Trim())
                Case "1", "11", "12", "23"
                    Return "0"
                Case Else
                    Return BetaalcodeFactuur(waarde)
            End Select
        End Function

        ''' <summary>
        ''' Same mapping as BetaalcodeFactuur, but keyed on the relation's integer term and with a
        ''' default of "0" instead of "3-". A term of 11 or 0 therefore gives "0".
        ''' </summary>
        Public Shared Function BetaalcodeKlant(termijn As Integer) As String
            Dim betaling As String

            Select Case termijn
                Case 2
                    betaling = "7"
                Case 3
                    betaling = "14"
                Case 4
                    betaling = "3-"
                Case 5
                    betaling = "3+"
                Case 6
                    betaling = "60"
                Case 7
                    betaling = "E6"
                Case 8
                    betaling = "90"
                Case 9
                    betaling = "E9"
                Case 10
                    betaling = "45"
                Case 13
                    betaling = "10"
                Case Else
                    betaling = "0"
            End Select

            Return betaling
        End Function
#End Region


        ''' <summary>
        ''' Blank or whitespace-only text becomes JSON null, so Exact receives no empty strings for
        ''' the customer fields.
        ''' </summary>
        Private Shared Function Veilig(s As String) As JsonNode
            Return If(String.IsNullOrWhiteSpace(s), Nothing, JsonValue.Create(s))
        End Function

        ''' <summary>
        ''' Unlike Veilig, only Nothing becomes null; an empty string is still sent as "".
        ''' </summary>
        Private Shared Function Waarde(s As String) As JsonNode
            Return If(s Is Nothing, Nothing, JsonValue.Create(s))
        End Function

        ''' <summary>
        ''' Right-aligns the result of ExactJson.Cijfers in 18 characters by padding spaces on the
        ''' left. A longer result is not shortened.
        ''' </summary>
        Public Shared Function Klantcode(ref As String) As String
            Return ExactJson.Cijfers(ref).PadLeft(18)
        End Function

        ''' <summary>
        ''' Builds the account body from v.Klant, v.LandIso and v.Landnaam. The relation must have
        ''' been loaded by LeesAsync, because rel is used without a null check.
        ''' </summary>
        Public Shared Function MaakKlant(v As ExactVerkoopData, nieuw As Boolean) As JsonObject

            Dim rel = v.Klant
            Dim o As New JsonObject From {{"Name", Veilig(rel.Naam)}, {"City", Veilig(rel.Gemeente)}}

            ' Only a new account gets a Code. For an existing account the code is left out, so it
            ' is not changed.
            If nieuw Then
                o.Add("Code", Veilig(ExactJson.Cijfers(rel.Ref)))
            End If

            o.Add("Status", "C")       '[ ] = None [A] = Active [I] = Inactive [P] = Prospect [C] = Customer [S] = Suspect [M] = Former suspect [E] = Former customer
            o.Add("Type", "A")           'Type of the account: [ ] None [S] Supplier [C] Customer [A] Supplier and customer

            o.Add("Phone", Veilig(rel.Tel))
            o.Add("Fax", Veilig(rel.Fax))
            ' Only addresses matching the pattern are sent; anything else becomes null. A domain
            ' ending needs at least two characters.
            o.Add("Email", If(EmailPatroon.IsMatch(If(rel.Email, "")), Veilig(rel.Email), Nothing))

            ' Postcode aanpassen, land ligt vast
            Dim postcode As String = rel.Postcode
            ' Every occurrence of the prefix is removed, not only a leading one: "BE2000" becomes
            ' "2000". A null postcode stays null and is sent as null.
            If postcode IsNot Nothing Then
                If rel.Land = 1 Then
                    ' Exact valideert op de prefix
                    postcode = postcode.Replace("BE", "")
                Else
                    ' For other countries the ISO code from LandIso is removed, for example
                    ' "NL1234AB" becomes "1234AB" when LandIso is "NL". With no ISO code the
                    ' postcode is sent as it is.
                    If v.LandIso <> "" Then postcode = postcode.Replace(v.LandIso, "")
                End If
            End If

            o.Add("Postcode", Veilig(postcode))
            o.Add("Country", Veilig(v.LandIso))   'Land ISO-code: BE, NL,...

            o.Add("PaymentConditionSales", BetaalcodeKlant(rel.Betaaltermijn))
            o.Add("CountryName", Veilig(v.Landnaam))

            ' A number of six characters or more is sent with dots and spaces removed, for example
            ' "BE 0123.456.789" becomes "BE0123456789".
            If rel.Btw Is Nothing OrElse rel.Btw.Length < 6 Then
                o.Add("VATNumber", Nothing)
            Else
                o.Add("VATNumber", Veilig(rel.Btw.Replace(".", "").Replace(" ", "")))
            End If     'Btw-nummer: Len<6 --> Niets!

            ' Relation VAT types 0 and 1 send null, 4 sends "E", 12 sends "N", and every other
            ' type sends "L".
            Select Case rel.BtwType
                Case 0, 1
                    o.Add("VATLiability", Nothing)
                '[ ] = None [V] = Default VAT legislation [E] = Exempt [0] = Zero rate VAT [S] = Reduced VAT Belgium [M] = Middle rate VAT Belgium 
                '[N] = VAT number not available [P] = Serviceprovision [U] = EU custom VAT [L] = Low VAT non deductible [A] = No VAT 
                '[B] = VAT 21% BE private [C] = VAT 12% NL private [D] = VAT 16% LU private 
                Case 4
                    o.Add("VATLiability", "E")      'btw type Ontheffing
                Case 12
                    o.Add("VATLiability", "N")               'Intracomm.
                Case Else
                    o.Add("VATLiability", "L")
            End Select

            ' CRLF or LF separates address lines, and lines after the third are dropped. A null
            ' street gives one empty entry, which Veilig sends as null.
            Dim straat = If(rel.Straat, "").Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None)

            ' Adres (extra lijnen, max 3)
            If straat.Length > 0 Then o.Add("AddressLine1", Veilig(straat(0)))
            If straat.Length > 1 Then o.Add("AddressLine2", Veilig(straat(1)))
            If straat.Length > 2 Then o.Add("AddressLine3", Veilig(straat(2)))

            Return o
        End Function


        ''' <summary>
        ''' The Account is the identifier the caller got back for the customer. The invoice number
        ''' is sent both as text in the Subject and, after ExactJson.Cijfers, as SalesInvoiceNumber.
        ''' </summary>
        Public Shared Function MaakDocument(v As ExactVerkoopData, klant As String) As JsonObject

            Return New JsonObject From {
                {"Account", klant},
                {"CategoryDescription", "Customers"},
                {"Subject", "Invoice: " & v.Factuur.Id},
                {"AccountName", Waarde(v.Factuur.Naam)},
                {"Type", 10},
                {"Category", Documentcategorie},
                {"SalesInvoiceNumber", ExactJson.Cijfers(v.Factuur.Id)}
                }

        End Function


        ''' <summary>
        ''' With no bytes the attachment is sent as an empty string instead of null. Toonbaar later
        ''' replaces this Base64 text for display.
        ''' </summary>
        Public Shared Function MaakBijlage(document As String, bestandsnaam As String, bytes() As Byte) As JsonObject

            Return New JsonObject From {{"Document", document}, {"FileName", bestandsnaam}, {"Attachment", If(bytes Is Nothing, "", System.Convert.ToBase64String(bytes))}}

        End Function

        ''' <summary>
        ''' A missing date becomes the default Date value and is formatted as "0001-01-01" instead
        ''' of being left out.
        ''' </summary>
        Private Shared Function D(x As Date?) As String
            Return x.GetValueOrDefault.ToString("yyyy-MM-dd", Iso)
        End Function

        ''' <summary>
        ''' Uses the same customer identifier for DeliverTo, OrderedBy and InvoiceTo. The Journal
        ''' comes from the settings indexer, keyed by the invoice kind.
        ''' </summary>
        Public Shared Function MaakFactuur(v As ExactVerkoopData, inst As ExactInstellingen, klant As String, document As String) As JsonObject

            Dim f = v.Factuur

            Dim o As JsonObject = New JsonObject From {
                {"Currency", "EUR"},
                {"DeliverTo", klant},
                {"OrderedBy", klant},
                {"Description", f.Id},
                {"Document", Waarde(document)},
                {"DueDate", D(f.Vervaldatum)},
                {"InvoiceTo", klant},               'Customer
                {"Journal", inst(f.Soort)},
                {"InvoiceNumber", ExactJson.Cijfers(f.Id)},  'ID van de factuur als nummer
                {"InvoiceToContactPersonFullName", Waarde(f.Contact)},
                {"InvoiceToName", Waarde(f.Naam)},
                {"InvoiceDate", D(f.Datum)},
                {"PaymentCondition", v.Betaalcode},
                {"OrderDate", D(f.Datum)},
                {"OrderNumber", ExactJson.Cijfers(f.Id)},
                {"PaymentReference", Waarde(f.Ogm)}
            }

            ' Factuur of credit?  8020 = Factuur, 8021 = Credit
            If f.Soort = 1 Then o.Add("Type", 8020)
            ' An invoice kind other than 1 or 2 gets no Type, but it is still treated as a credit
            ' by the sign below.
            If f.Soort = 2 Then o.Add("Type", 8021)

            o.Add("YourRef", Waarde(f.RefKlant))
            o.Add("Remarks", Waarde(f.Ref))         ' extra referentie
            o.Add("Status", 50)

            ' Bedragen drukken af op hetzelfde teken als het voorteken van de lijnen
            Dim teken As Double = If(f.Soort = 1, 1, -1)

            ' Lines are added group by group, with each group's tax lines placed directly after
            ' its main line.
            Dim lines As JsonArray = New JsonArray

            ' Lijnen toevoegen
            For Each groep In v.Groepen

                ' Per btw-groep
                lines.Add(Lijn(inst, f, teken, groep.Bedrag, groep.ExactCode, groep.ExactGl, True))

                ' Extra taks-lijnen
                If inst.TaksenApart AndAlso groep.Taks <> 0 Then
                    ' A tax line is only added for a nonzero amount, so zero taxes produce no
                    ' line.
                    Dim taksItems() As (Naam As String, Bedrag As Double) = {("Auvibel", groep.Auvibel), ("Bebat", groep.Bebat), ("Recupel", groep.Recupel)}
                    ' Tax lines always come in the order Auvibel, Bebat, Recupel.
                    For Each taks In taksItems
                        If taks.Bedrag <> 0 Then lines.Add(Takslijn(inst, f, teken, groep, taks.Naam, taks.Bedrag))
                    Next
                End If
            Next

            o.Add("SalesInvoiceLines", lines)
            Return o

        End Function

        ''' <summary>
        ''' Rounds to four decimals and keeps UnitPrice positive by moving the sign into Quantity.
        ''' On an invoice (teken 1), -12.34567 gives Quantity -1 and UnitPrice 12.3457. On a credit
        ''' (teken -1), 50 gives Quantity -1 and UnitPrice 50, and -50 gives Quantity 1.
        ''' </summary>
        Private Shared Sub ZetAantal(o As JsonObject, bedrag As Double, teken As Double)
            Dim bed As Double = Math.Round(bedrag, 4, MidpointRounding.AwayFromZero)

            If bed < 0 Then
                o.Add("Quantity", -1 * teken)
                o.Add("UnitPrice", bed * -1)
            Else
                o.Add("Quantity", 1 * teken)
                o.Add("UnitPrice", bed)
            End If

        End Sub


        ''' <summary>
        ''' Maak 1 factuurlijn in json formaat
        ''' </summary>
        ''' <param name="inst">Instellingen</param>
        ''' <param name="f">Factuur</param>
        ''' <param name="teken">1 voor Factuur, -1 voor credit</param>
        ''' <param name="bedrag">Het te factureren bedrag</param>
        ''' <param name="code">De exact-btw-code</param>
        ''' <param name="gl">De rekening waarop geboekt wordt</param>
        ''' <returns>Een deel van het factuur-object</returns>
        Private Shared Function Lijn(inst As ExactInstellingen, f As ExactFactuur, teken As Double, bedrag As Double, code As String, gl As String, metTekst As Boolean) As JsonObject

            ' The line text is always the invoice reference; the metTekst argument does not change
            ' the output.
            Dim o As JsonObject = New JsonObject From {
                {"ItemCode", "Default"},
                {"Item", inst.Artikel}
            }

            ZetAantal(o, bedrag, teken)

            o.Add("VATCode", code)
            o.Add("GLAccount", gl)

            o.Add("Description", Waarde(f.Ref))

            Return o
        End Function


        ''' <summary>
        ''' The tax account starts as inst.Rekening with the tax name, for example
        ''' Rekening("Recupel").
        ''' </summary>
        Private Shared Function Takslijn(inst As ExactInstellingen, f As ExactFactuur, teken As Double, g As ExactBtwGroep, taks As String, bedrag As Double) As JsonObject

            Dim o As JsonObject = New JsonObject

            o.Add("ItemCode", "Default")
            o.Add("Item", inst.Artikel)
            o.Add("GLAccount", inst.Rekening(taks))

            ZetAantal(o, bedrag, teken)

            ' With mapping on, the tax line uses the group's mapped VAT code, its GL replaces the
            ' tax account, and no Description is added. Without mapping the code is computed again
            ' from the raw Taltenix code and type, and the tax account stays.
            If inst.BtwMapping Then
                o.Add("VATCode", g.ExactCode)
                o("GLAccount") = g.ExactGl
            Else
                o.Add("VATCode", BtwCode(g.BtwCode, g.BtwType))
                o.Add("Description", Waarde(f.Ref))
            End If

            Return o
        End Function


        ''' <summary>
        ''' Only the invoice identifier and its date are sent. The date follows the same
        ''' "0001-01-01" rule as D.
        ''' </summary>
        Public Shared Function MaakVerwerkt(factuurId As String, v As ExactVerkoopData) As JsonObject
            Return New JsonObject From {{"InvoiceID", factuurId}, {"InvoiceDate", D(v.Factuur.Datum)}}
        End Function


        ''' <summary>
        ''' Maak boekingsvoorstel lijn per lijn
        ''' </summary>
        Public Shared Function MaakBoeking(v As ExactVerkoopData, inst As ExactInstellingen, klant As String, document As String) As JsonObject

            ' Unlike MaakFactuur, the sales entry needs no tax lines or sign in Quantity. Each VAT
            ' group becomes one line with a signed amount.
            Dim f = v.Factuur

            ' YourRef here is the invoice Id, while MaakFactuur sends the customer's reference
            ' f.RefKlant.
            Dim boeking As New JsonObject From {
                {"Journal", inst(f.Soort)},
                {"Type", If(f.Soort = 1, "20", "21")},     'Facturen = 20, Creditnota's = 21
                {"Document", Waarde(document)},
                {"Customer", klant},                  'Customer
                {"Description", f.Id},
                {"DueDate", D(f.Vervaldatum)},
                {"EntryDate", D(f.Datum)},
                {"EntryNumber", ExactJson.Cijfers(f.Id)},
                {"InvoiceNumber", ExactJson.Cijfers(f.Id)},
                {"OrderNumber", ExactJson.Cijfers(f.Id)},
                {"PaymentCondition", v.Betaalcode},
                {"PaymentReference", Waarde(f.Ogm)},
                {"YourRef", f.Id}
            }

            Dim lines As JsonArray = New JsonArray

            Dim i As Integer = 0
            ' Lijnen toevoegen
            For Each groep In v.Groepen

                ' Line numbers start at 1 and follow the order of v.Groepen.
                i += 1
                Dim line As JsonObject = New JsonObject

                ' Rounds to four decimals, the same as ZetAantal, so an invoice and an entry built
                ' from the same data carry equal amounts.
                Dim bedrag As Double = Math.Round(groep.Bedrag, 4, MidpointRounding.AwayFromZero)

                ' Every kind except 1 is negated, so a credit group of 100 is posted as -100.
                line.Add("AmountFC", CType(If(f.Soort = 1, bedrag, bedrag * -1), JsonNode))

                ' The line text is v.Lijntekst followed by a space and the line number, for
                ' example "Main street 1 2" for the second group.
                line.Add("Description", CType(v.Lijntekst & " " & i.ToString(Iso), JsonNode))
                line.Add("VATCode", CType(groep.ExactCode, JsonNode))
                line.Add("GLAccount", CType(groep.ExactGl, JsonNode))
                line.Add("Quantity", "1")
                lines.Add(line)
            Next

            boeking.Add("SalesEntryLines", lines)
            Return boeking
        End Function

        Public Shared Function Toonbaar(o As JsonObject, beschrijving As String) As JsonObject
            ' Round-tripping through text gives an independent copy, so the payload that is
            ' actually sent keeps its Base64 attachment.
            Dim toon = CType(JsonNode.Parse(o.ToJsonString()), JsonObject)
            ' beschrijving --> Omschrijving bestand voor gebruiker
            If toon.ContainsKey("Attachment") Then toon("Attachment") = beschrijving
            Return toon
        End Function


        ''' <summary>
        ''' Controleert of een string een guid is.
        ''' </summary>
        Public Shared Function IsGuid(s As String) As Boolean
            ' Surrounding whitespace is ignored, and null is treated as an empty string and gives
            ' False.
            Dim g As Guid
            Return Guid.TryParse((If(s, "")).Trim(), g)
        End Function

        ''' <summary>
        ''' Returns Nothing when no invoice has this id and kind. A missing type in the database
        ''' counts as kind 1 in both the header and the line queries.
        ''' </summary>
        Public Shared Async Function LeesAsync(db As TaltenixDatabase, id As String, soort As Integer, inst As ExactInstellingen, annuleer As CancellationToken) As Task(Of ExactVerkoopData)
            Using conn As SqlConnection = Await db.OpenAsync(annuleer)
                Dim f = Await conn.QueryFirstOrDefaultAsync(Of ExactFactuur)(New CommandDefinition("
SELECT i.id AS Id, ISNULL(i.type, 1) AS Soort, i.[date] AS Datum, i.date_expiration AS Vervaldatum, ISNULL(i.relation_id, 0) AS RelatieId,
       i.name AS Naam, i.contact_name AS Contact, i.payment_term AS Betaaltermijn, i.OGM AS Ogm, i.ref_cust AS RefKlant, i.ref AS Ref,
       i.param1 AS Param1, ISNULL(i.project_address, 0) AS Projectadres,
       CAST(ISNULL(i.total_price_vat_excl, 0) AS float) AS TotaalExcl, CAST(ISNULL(i.total_price, 0) AS float) AS TotaalIncl
FROM TALTENIX.invoice AS i WHERE i.id = @id AND ISNULL(i.type, 1) = @soort",
                    New With {.id = id, .soort = soort}, cancellationToken:=annuleer))
                If f Is Nothing Then Return Nothing

                Dim data As New ExactVerkoopData With {.Factuur = f}
                ' Empty when the line total matches the header total, otherwise a message for the
                ' user. LeesAsync does not stop on a mismatch; it only stores the message.
                data.Reden = Await RedenAsync(conn, f, annuleer)

                ' Taxes get their own amounts only when they are sent apart and no sales entry is
                ' made. In that case Bedrag excludes the taxes, and both sums keep four decimals.
                ' In the other case Bedrag includes the taxes and is rounded to cents, the same
                ' way RedenAsync totals the lines.
                If inst.TaksenApart AndAlso Not inst.Verkoopboeking Then
                    ' Aangroeperen op btw-groep + individuele taks
                    data.Groepen = (Await conn.QueryAsync(Of ExactBtwGroep)(New CommandDefinition("
select ISNULL(vat_code, 0) AS BtwCode, ISNULL(vat_type, 0) AS BtwType, round(sum(isnull(quantity, 0)*(isnull(unit_price, 0)))*100,2)/100 as Bedrag
, sum(round((isnull(quantity, 0) * (isnull(recupel_excl, 0) + isnull(auvibel, 0) + isnull(bebat, 0))) * 100, 2) / 100) as Taks
, sum(round((isnull(quantity, 0) * (isnull(recupel_excl, 0))) * 100, 2) / 100) as Recupel
, sum(round((isnull(quantity, 0) * (isnull(auvibel, 0))) * 100, 2) / 100) as Auvibel
, sum(round((isnull(quantity, 0) * (isnull(bebat, 0))) * 100, 2) / 100) as Bebat
from TALTENIX.invoice_line where [type] = @soort and invoice_id = @id group by vat_code,vat_type",
                        New With {.id = id, .soort = soort}, cancellationToken:=annuleer))).ToList()
                Else
                    ' Aangroeperen op btw-groep
                    data.Groepen = (Await conn.QueryAsync(Of ExactBtwGroep)(New CommandDefinition("
select ISNULL(vat_code, 0) AS BtwCode, ISNULL(vat_type, 0) AS BtwType,
round(sum(isnull(quantity, 0)*(isnull(unit_price, 0)))*100,0)/100 + round(sum(isnull(quantity, 0) * (isnull(recupel_excl, 0) + isnull(auvibel, 0) + isnull(bebat, 0)))*100,0)/100 as Bedrag
from TALTENIX.invoice_line where [type] = @soort and invoice_id = @id group by vat_code,vat_type",
                        New With {.id = id, .soort = soort}, cancellationToken:=annuleer))).ToList()
                End If

                ' The table's existence is checked once per invoice, not once per group. When
                ' mapping is off the query is skipped and the flag is False.
                Dim mappingTabelBestaat = If(inst.BtwMapping, (Await conn.ExecuteScalarAsync(Of Integer)("SELECT CASE WHEN OBJECT_ID(N'TALTENIX.ExactVatMapping', N'U') IS NULL THEN 0 ELSE 1 END")) = 1, False)

                ' Exact codes bepalen
                For Each g In data.Groepen
                    If inst.BtwMapping Then
                        Dim m = If(mappingTabelBestaat, Await MappingAsync(conn, g.BtwCode, g.BtwType), Nothing)
                        ' With no mapping table, m is the default tuple, so its first item is
                        ' Nothing and the group falls back to code "5" and the "Standaard"
                        ' account, just as when no mapping row matches.
                        If m.Item1 Is Nothing Then
                            g.ExactCode = "5"
                            g.ExactGl = inst.Rekening("Standaard")
                        Else
                            g.ExactCode = m.Item1
                            g.ExactGl = m.Item2
                        End If
                    Else
                        ' The GL account follows from the computed code, so these two calls must
                        ' stay in this order.
                        g.ExactCode = BtwCode(g.BtwCode, g.BtwType)
                        g.ExactGl = Grootboek(inst, g.ExactCode)
                    End If
                Next

                ' Klant uit relatie
                If f.RelatieId <> 0 Then
                    ' A relation id of 0, which is also what a missing one becomes, leaves Klant
                    ' unset; MaakKlant cannot be used for such an invoice.
                    data.Klant = Await conn.QueryFirstOrDefaultAsync(Of ExactKlant)(New CommandDefinition("
SELECT id AS Id, ref AS Ref, name AS Naam, city AS Gemeente, tel1 AS Tel, fax AS Fax, email AS Email, zipcode AS Postcode,
       ISNULL(country, 0) AS Land, ISNULL(payment_term, 0) AS Betaaltermijn, vat AS Btw, ISNULL(vat_type, 0) AS BtwType, street AS Straat
FROM TALTENIX.relation WHERE id = @id",
                        New With {.id = f.RelatieId}, cancellationToken:=annuleer))

                    If data.Klant IsNot Nothing Then
                        ' Both country texts are looked up by the relation's country value and
                        ' fall back to an empty string when no row matches.
                        data.LandIso = If(Await conn.ExecuteScalarAsync(Of String)($"SELECT TOP (1) ISNULL(descr_l1, N'') FROM {db.SchemaPrefix}code WHERE code = 9 AND [value] = @land", New With {.land = data.Klant.Land}), "")
                        data.Landnaam = If(Await conn.ExecuteScalarAsync(Of String)($"SELECT TOP (1) ISNULL(descr_l1, N'') FROM {db.SchemaPrefix}code WHERE code = 6 AND [value] = @land", New With {.land = data.Klant.Land}), "")
                    End If
                End If

                ' The invoice's payment term text is matched against a description column, not
                ' against an identifier.
                Dim pt = If(f.Betaaltermijn, "")
                If inst.Verkoopboeking Then
                    Dim betalingscode = Await conn.ExecuteScalarAsync(Of String)($"SELECT TOP (1) ISNULL(CAST([value] AS nvarchar(20)), N'') FROM {db.SchemaPrefix}code WHERE descr_l1 = @pt", New With {.pt = pt})
                    ' When no code row matches, "0" goes through BetaalcodeBoeking to
                    ' BetaalcodeFactuur and becomes "3-", not "0".
                    data.Betaalcode = BetaalcodeBoeking(If(betalingscode, "0"))

                    ' Lijntekst - enkel indien het divisienr in de lijst aanwezig is
                    If ProjectadresDivisies.Contains(inst.Divisie) AndAlso f.Projectadres <> 0 Then
                        ' A missing text row gives an empty string, so the split below always has
                        ' a first element.
                        Dim adres = If(Await conn.ExecuteScalarAsync(Of String)("SELECT TOP (1) ISNULL(CAST(txt AS nvarchar(max)), N'') FROM TALTENIX.txt WHERE txt_id = @t", New With {.t = f.Projectadres}), "")
                        Dim line1 = adres.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None)(0)
                        If line1 = "" Then line1 = adres.Split(New String() {vbLf}, StringSplitOptions.None)(0)
                        ' Only a non-empty first line replaces Lijntekst. Otherwise the value
                        ' already in data stays.
                        If line1.Length > 0 Then data.Lijntekst = line1
                    End If
                Else
                    Dim betaling = Await conn.ExecuteScalarAsync(Of String)($"SELECT TOP (1) ISNULL(CAST(id AS nvarchar(20)), N'') FROM {db.SchemaPrefix}payment WHERE descr_l1 = @pt", New With {.pt = pt})
                    ' A term with no matching payment row becomes "", which BetaalcodeFactuur
                    ' turns into "3-".
                    data.Betaalcode = BetaalcodeFactuur(If(betaling, ""))
                End If

                Return data
            End Using
        End Function

        ''' <summary>
        ''' Compares the header total excluding VAT with the line sum, computed per VAT group and
        ''' rounded to cents just as in LeesAsync.
        ''' </summary>
        Private Shared Async Function RedenAsync(conn As SqlConnection, f As ExactFactuur, annuleer As CancellationToken) As Task(Of String)
            Dim totalen = Await conn.QueryFirstOrDefaultAsync(Of (Totaal_Excl As Double, Aantal_Lijnen As Integer, lijnsom As Double))(New CommandDefinition("
select cast(isnull(i.total_price_vat_excl, 0) as float) as totaal_excl,
(select count(*) from TALTENIX.invoice_line l where l.[type] = i.[type] and l.invoice_id = i.id) as aantal_lijnen,
cast(isnull((select sum(g.amount) from (select round(sum(isnull(l.quantity, 0)*(isnull(l.unit_price, 0)))*100,0)/100 + round(sum(isnull(l.quantity, 0) * (isnull(l.recupel_excl, 0) + isnull(l.auvibel, 0) + isnull(l.bebat, 0)))*100,0)/100 as amount
    from TALTENIX.invoice_line l where l.[type] = i.[type] and l.invoice_id = i.id group by l.vat_code, l.vat_type) g), 0) as float) as lijnsom
from TALTENIX.invoice i where ISNULL(i.[type], 1) = @type and i.id = @id",
                New With {.id = f.Id, .[type] = f.Soort}, cancellationToken:=annuleer))

            ' The tolerance is one cent per line, with a minimum of five cents: 3 lines allow 0.05
            ' and 12 lines allow 0.12.
            Dim marge = Math.Max(0.05, 0.01 * totalen.Aantal_Lijnen)
            If Math.Abs(totalen.Totaal_Excl - totalen.lijnsom) > marge Then
                Return $"som van de lijnen ({totalen.lijnsom:0.00}) verschilt van het factuurtotaal excl. btw in Taltenix ({totalen.Totaal_Excl:0.00}). Factuur nakijken (lijnen, korting op factuurniveau) en opnieuw berekenen in Taltenix."
            End If
            Return ""
        End Function

        Private Shared Async Function MappingAsync(conn As SqlConnection, code As Integer, [type] As Integer) As Task(Of (String, String))
            ' Rows whose Taltenix code or type is NULL act as wildcards. The ORDER BY takes an
            ' exact code+type match first, then a type-only match, then a code-only match, and a
            ' row with both columns NULL last.
            Dim resultaat = Await conn.QueryFirstOrDefaultAsync(Of (Code As String, GL As String))("
select TOP 1 exact_VatCode, exact_gl_guid from [TALTENIX].[ExactVatMapping] where (vat_codeTaltenix = @c OR vat_codeTaltenix IS NULL)
          AND (vat_typeTaltenix = @t OR vat_typeTaltenix IS NULL)
         ORDER BY
            CASE
                WHEN vat_codeTaltenix = @c AND vat_typeTaltenix = @t THEN 1
                WHEN vat_typeTaltenix = @t THEN 2
                WHEN vat_codeTaltenix = @c THEN 3
                ELSE 4
            END", New With {.c = code, .t = [type]})
            ' No row, or a row with a null Exact code, both give (Nothing, Nothing), which
            ' LeesAsync treats as "no mapping".
            If resultaat.Code Is Nothing Then Return (Nothing, Nothing)
            ' A matched row without a GL gives an empty string for the account.
            Return (resultaat.Code, If(resultaat.GL, ""))   ' Exact gl is optioneel
        End Function

    End Class

End Namespace
