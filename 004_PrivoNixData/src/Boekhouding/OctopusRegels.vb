' Turns a sales invoice and its lines into a booking for the external bookkeeping service, and
' writes bookings and new customers as JSON. Controleer collects every reason an invoice cannot be
' booked. An invoice it accepts has the line codes and valid accounts that Rekening and
' MaakBoeking read. MaakBoeking builds each booking line from three helpers: an account from
' RekeningSleutel or the line's own number, a VAT key from BtwCodeVoor and a VAT amount from
' BtwBedrag. It then pushes any gap with the invoice total onto the last line, and BoekingJson
' serialises the result. RelatieJson, LandIso and RelatieBtwType describe a customer, BoekjaarVoor
' picks the bookyear and period for a date, and the only shared state is the read-only culture and
' account-key table.
Imports System.Globalization
Imports System.Collections.Generic
Imports System.Linq

Namespace Boekhouding
    ''' <summary>
    ''' Groups the mapping rules between invoice data and the bookkeeping service's keys. The rules
    ''' for account keys, VAT keys and VAT amounts all switch on the same btw-type and btw-code
    ''' integers.
    ''' </summary>
    Public NotInheritable Class OctopusRegels
        ''' <summary>
        ''' Invariant culture keeps account-number parsing independent of the machine's regional
        ''' settings.
        ''' </summary>
        Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

        ''' <summary>
        ''' De Octopus-rekeningsleutels, elk met de sleutel van het veld waarin de
        ''' rekening ingesteld wordt.
        ''' </summary>
        Public Shared ReadOnly RekeningVelden As IReadOnlyList(Of (Sleutel As String, Naampatroon As String)) =
            {
                ("ACC_VK_MC", "rek.Medecontractant"), ("ACC_VK_IC", "rek.ICGoederen"), ("ACC_VK_IC_D", "rek.ICDiensten"), ("ACC_VK_EC", "rek.ExtraCommunautair"), ("ACC_VK_6", "rek.Btw6"), ("ACC_VK_12", "rek.Btw12"), ("ACC_VK_21", "rek.Btw21"), ("ACC_VK_RECUPEL", "rek.Recupel"), ("ACC_VK_AUVIBEL", "rek.Auvibel"), ("ACC_VK_BEBAT", "rek.Bebat"), ("ACC_VK_Default", "rek.Standaard")
            }.ToList()

        ''' <summary>
        ''' No instances: every member is Shared and keeps no state between calls.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Enkel de cijfers van <paramref name="s"/>, in volgorde.
        ''' </summary>
        Public Shared Function Cijfers(ByVal s As String) As String
            ' Null becomes empty, and only ASCII 0–9 survive, so "BE 0123.456" gives "0123456".
            Return New String((If(s, "")).Where(Function(c) c >= "0"c AndAlso c <= "9"c).ToArray())
        End Function

        ''' <summary>Octopus' landcode (ISO alpha-2) bij het landid van een relatie.</summary>
        Public Shared Function LandIso(ByVal land As Integer?) As String
            ' A missing land id is treated as 1, and any id outside 1–11 also falls back to "BE",
            ' so the result is never empty.
            Select Case If(land, 1)
                Case 1
                    Return "BE"
                Case 2
                    Return "NL"
                Case 3
                    Return "FR"
                Case 4
                    Return "DE"
                Case 5
                    Return "LU"
                Case 6
                    Return "GB"
                Case 7
                    Return "ES"
                Case 8
                    Return "PL"
                Case 9
                    Return "IT"
                Case 10
                    Return "US"
                Case 11
                    Return "AT"
                Case Else
                    Return "BE"
            End Select
        End Function

        ''' <summary>
        ''' De boekhoudrekening voor een factuurlijn, als Octopus' rekeningsleutel
        ''' (<c>ACC_VK_*</c>): volgens het btw-type en, voor de overige types, de btw-code.
        ''' </summary>
        Public Shared Function RekeningSleutel(ByVal btwCode As Integer, ByVal btwType As Integer) As String
            ' The btw-type wins over the btw-code: type 3 gives ACC_VK_MC whatever the code. Only
            ' unlisted types fall through to the rate, so type 1 with code 4 gives ACC_VK_12.
            ' Types 12 and 21 also fall through here, although BtwCodeOpType gives them their own
            ' codes.
            Select Case btwType
                Case 3 : Return "ACC_VK_MC"
                Case 5, 11, 14, 15, 16, 17, 18 : Return "ACC_VK_IC"
                Case 6 : Return "ACC_VK_EC"
                Case 10, 20 : Return "ACC_VK_IC_D"
                Case Else
                    Select Case btwCode
                        Case 2 : Return "ACC_VK_6"
                        Case 4 : Return "ACC_VK_12"
                        Case 5 : Return "ACC_VK_21"
                    End Select

                    ' Reached for any btw-code other than 2, 4 or 5, including 0 when the code was
                    ' missing. Every key this function returns is listed in RekeningVelden, so the
                    ' First lookup in Controleer always finds it.
                    Return "ACC_VK_Default"
            End Select
        End Function

        ''' <summary>
        ''' De <c>vat_type</c>-rekencode (MC, VCMD, CM, EX, VR) voor een btw-type, of
        ''' leeg als er geen aparte code is.
        ''' </summary>
        Public Shared Function BtwCodeOpType(ByVal btwType As Integer) As String
            ' An empty result makes BtwCodeVoor fall back to the rate code from BtwCodeOpCode.
            Select Case btwType
                Case 3 : Return "MC"
                Case 11, 20, 21 : Return "VCMD"
                Case 5, 14, 15, 16, 17, 18 : Return "CM"
                Case 6 : Return "EX"
                Case 12 : Return "VR"
                Case Else : Return ""
            End Select
        End Function

        ''' <summary>
        ''' Maps btw-codes 2, 4 and 5 to the rate keys "06", "12" and "21", the same codes BtwBedrag
        ''' charges at 6, 12 and 21 percent; anything else gives "00".
        ''' </summary>
        Public Shared Function BtwCodeOpCode(ByVal btwCode As Integer) As String
            Select Case btwCode
                Case 2 : Return "06"
                Case 4 : Return "12"
                Case 5 : Return "21"
                Case Else : Return "00"
            End Select
        End Function

        ''' <summary>
        ''' Picks the VAT key for a booking line: the type-based code first, then the rate code,
        ''' optionally checked against the service's list of known codes.
        ''' </summary>
        Public Shared Function BtwCodeVoor(ByVal btwCode As Integer,
                                        ByVal btwType As Integer,
                                        ByVal octopusCodes As IList(Of String)) As String
            Dim taltenixCode = BtwCodeOpType(btwType)
            ' Without a list the candidate is returned unchecked: type 5 gives "CM", and type 1
            ' with code 4 gives "12".
            If octopusCodes Is Nothing Then Return If(taltenixCode <> "", taltenixCode, BtwCodeOpCode(btwCode))

            ' Matches ignore case and surrounding spaces but return the list's own entry, so for
            ' the list {" cm", "21"} and type 5 the result is " cm" as stored.
            Dim opOcto = Function(c As String) octopusCodes.FirstOrDefault(Function(v) v IsNot Nothing AndAlso String.Equals(v.Trim(), c, StringComparison.OrdinalIgnoreCase))
            Dim code As String = If(taltenixCode <> "", opOcto(taltenixCode), Nothing)
            ' Also runs when a type code exists but is absent from the list. For type 12, code 5
            ' and a list without "VR", the result is "21" if listed, else "00", which is returned
            ' even when the list lacks it.
            If code Is Nothing Then code = opOcto(BtwCodeOpCode(btwCode))
            Return If(code, "00")
        End Function

        ''' <summary>
        ''' VAT on a base amount for btw-codes 2, 4 and 5 at 6, 12 and 21 percent; every other code,
        ''' including 0, gives zero.
        ''' </summary>
        Public Shared Function BtwBedrag(ByVal btwCode As Integer,
                                        ByVal basis As Decimal) As Decimal
            Select Case btwCode
                Case 2
                    ' Decimal.Round without a mode rounds half to even: 12.50 at 21 percent is
                    ' 2.625 and becomes 2.62, not 2.63.
                    Return Decimal.Round(basis * 6 / 100, 2)
                Case 4
                    Return Decimal.Round(basis * 12 / 100, 2)
                Case 5
                    Return Decimal.Round(basis * 21 / 100, 2)
                Case Else
                    Return 0
            End Select
        End Function

        ''' <summary>
        ''' Reden waarom de factuur niet naar Octopus geboekt kan worden, of leeg als
        ''' geen reden is gevonden.
        ''' </summary>
        Public Shared Function Controleer(ByVal f As OctopusFactuur,
                                          ByVal inst As OctopusInstellingen) As String
            ' Each failed check adds a reason instead of returning, so the caller sees all
            ' problems at once.
            Dim reden As New List(Of String)

            If f.Doorgeboekt Then reden.Add("staat al als doorgeboekt in TALTENIX (Exported?): Octopus aanvaardt dubbele boekingen")
            If Not f.Actief Then reden.Add("de factuur is niet actief in TALTENIX")
            If Not f.RelatieBestaat OrElse f.Naam.Trim() = "" OrElse f.RelatieId = 0 Then reden.Add("geen klant gekoppeld")
            If f.BtwType.GetValueOrDefault() = 0 Then reden.Add("geen btw-type voor factuur")
            If f.BtwCode.GetValueOrDefault() = 0 Then reden.Add("geen btw-code voor factuur")
            If Not f.Datum.HasValue Then reden.Add("geen factuurdatum")
            If f.Soort <> 1 AndAlso f.Soort <> 2 Then reden.Add($"type {f.Soort} is geen factuur of creditnota")
            ' Soort 2 gets the credit-note message; any other Soort, even an invalid one already
            ' reported, gets the invoice message.
            If inst.DagboekVoor(f.Soort).Trim() = "" Then reden.Add(If(f.Soort = 2, "geen verkoopdagboek voor creditnota's ingesteld", "geen verkoopdagboek voor facturen ingesteld"))

            If f.Lijnen.Count = 0 Then reden.Add("geen factuurlijnen met een bedrag (niets te boeken)")
            If f.Lijnen.Any(Function(l) Not l.BtwCode.HasValue OrElse Not l.BtwType.HasValue) Then reden.Add("factuurlijn zonder btw-code of btw-type")

            If inst.RekeningUitLijn Then
                ' The digit check runs only when every line has a six-character account. A single
                ' bad length therefore hides non-numeric accounts until it is corrected.
                If f.Lijnen.Any(Function(l) String.IsNullOrWhiteSpace(l.Rekening) OrElse l.Rekening.Length <> 6) Then
                    reden.Add("er zijn factuurlijnen met een ontbrekend of ongeldig rekeningnummer (moet 6 karakters zijn)")
                ElseIf f.Lijnen.Any(Function(l) Not Integer.TryParse(l.Rekening, NumberStyles.None, Inv, New Integer)) Then
                    reden.Add("er zijn factuurlijnen met een rekeningnummer dat geen getal is")
                End If
            Else
                ' Lines without codes are skipped here because the check above already reported
                ' them.
                For Each l As OctopusLijn In f.Lijnen.Where(Function(x) x.BtwCode.HasValue AndAlso x.BtwType.HasValue)
                    Dim sleutel = RekeningSleutel(l.BtwCode.Value, l.BtwType.Value)
                    Dim rek As Integer? = Nothing
                    ' A missing key, a null entry and a zero or negative account all count as not
                    ' set.
                    If Not inst.Rekeningen.TryGetValue(sleutel, rek) OrElse rek.GetValueOrDefault() <= 0 Then
                        Dim veldnaam = RekeningVelden.First(Function(x) x.Sleutel = sleutel).Naampatroon
                        ' The message prefers the label of the settings field whose key equals the
                        ' field name, and otherwise shows the field name itself, such as
                        ' "rek.Btw21".
                        Dim naam = Stekkers.Rekeningvelden().FirstOrDefault(Function(v) v.Sleutel = veldnaam)?.Label
                        Dim boodschap = $"geen geldige rekening ingesteld bij ‘{(If(naam, veldnaam))}’"
                        ' Several lines sharing one account key produce a single message.
                        If Not reden.Contains(boodschap) Then reden.Add(boodschap)
                    End If
                Next
            End If

            If reden.Count = 0 Then Return ""

            Dim tekst = String.Join("; ", reden)
            ' Reasons are joined with "; ", the first letter is capitalised and a period is added:
            ' "Geen btw-code voor factuur; geen factuurdatum."
            Return Char.ToUpperInvariant(tekst(0)) & tekst.Substring(1) & "."
        End Function

        ''' <summary>
        ''' De rekening van een factuurlijn: als getal uit de lijn (met
        ''' <paramref name="inst"/>.<see cref="OctopusInstellingen.RekeningUitLijn"/>) of
        ''' de ingestelde rekening bij Octopus' rekeningsleutel.
        ''' </summary>
        Public Shared Function Rekening(ByVal l As OctopusLijn,
                                         ByVal inst As OctopusInstellingen) As Integer
            ' Parse with NumberStyles.None throws on anything but digits. Controleer reports such
            ' lines, so a line from an accepted invoice parses here.
            If inst.RekeningUitLijn Then
                Return Integer.Parse(l.Rekening, NumberStyles.None, Inv)
            End If
            Dim rek As Integer? = Nothing
            ' A key with no configured account, or with a null entry, yields 0 rather than an
            ' error.
            inst.Rekeningen.TryGetValue(RekeningSleutel(l.BtwCode.GetValueOrDefault(), l.BtwType.GetValueOrDefault()), rek)
            Return rek.GetValueOrDefault()
        End Function

        ''' <summary>
        ''' Bouwt een <see cref="OctopusVerkoopboeking"/> van een factuur; een verschil
        ''' met het factuurtotaal wordt op de laatste lijn afgerond.
        ''' </summary>
        Public Shared Function MaakBoeking(ByVal f As OctopusFactuur,
                                           ByVal inst As OctopusInstellingen,
                                           ByVal boekjaarId As Integer,
                                           ByVal periode As Integer,
                                           ByVal volgnummer As Integer,
                                           ByVal relatieId As Integer,
                                           ByVal externRelatieId As Integer,
                                           ByVal btwCodes As IList(Of String),
                                           ByVal pdf As Byte()) As OctopusVerkoopboeking
            ' Soort 1 keeps the invoice total's sign, and any other Soort is negated. A missing
            ' due date becomes Date.MinValue and a missing invoice date the Date default.
            Dim b As New OctopusVerkoopboeking With {
                .BoekjaarId = boekjaarId,
                .Periode = periode,
                .Volgnummer = volgnummer,
                .Dagboek = inst.DagboekVoor(f.Soort),
                .RelatieId = relatieId,
                .ExternRelatieId = externRelatieId,
                .Documentdatum = f.Datum.GetValueOrDefault(),
                .Vervaldatum = f.Vervaldatum.GetValueOrDefault(Date.MinValue),
                .Commentaar = $"Factuur {f.Id}",
                .Referentie = f.Id,
                .Bedrag = If(f.Soort = 1, f.Totaal, -f.Totaal)
            }

            ' Sum of base plus computed VAT over all lines, compared with the header amount
            ' afterwards.
            Dim totaal As Decimal = 0
            For Each l As OctopusLijn In f.Lijnen
                Dim basis = l.Bedrag
                ' VAT is recomputed per line from base and btw-code, not taken from the invoice,
                ' so per-line rounding can make the sum differ from the total.
                Dim btw = BtwBedrag(l.BtwCode.GetValueOrDefault(), basis)
                Dim rek = Rekening(l, inst)
                b.Lijnen.Add(New OctopusBoeklijn With {
                    .Rekening = rek,
                    .BtwCode = BtwCodeVoor(l.BtwCode.GetValueOrDefault(), l.BtwType.GetValueOrDefault(), btwCodes),
                    .Commentaar = $"Account = {rek} | Factuur {f.Id} | vat_type={l.BtwType.GetValueOrDefault()} | vat_code={l.BtwCode.GetValueOrDefault()}",
                    .Basis = basis,
                    .Btw = btw,
                    .Bron = l
                })
                totaal += basis + btw
            Next

            ' de foutmarge
            Dim afr As Decimal = Math.Abs(b.Bedrag) - Math.Abs(totaal)
            ' The gap is measured on magnitudes, so invoices and credit notes take the same path;
            ' with no lines there is nothing to adjust.
            If b.Lijnen.Count > 0 AndAlso afr <> 0 Then
                ' For a negative line total the sign flips, so the adjustment moves in the total's
                ' direction: header -121.01 against lines -121.00 gives afr 0.01, flipped to
                ' -0.01.
                If totaal < 0 Then afr = -afr
                Dim laatste = b.Lijnen(b.Lijnen.Count - 1)
                Dim oud = laatste.Basis
                laatste.Basis = Math.Round(laatste.Basis + afr, 2, MidpointRounding.AwayFromZero)
                ' Afronding is the change actually applied after rounding to cents: an afr of
                ' 0.004 on a base of 100.00 rounds back to 100.00 and records 0.
                b.Afronding = laatste.Basis - oud
            End If

            ' An empty array is treated like no pdf, so the booking gets no attachment name
            ' either.
            If pdf IsNot Nothing AndAlso pdf.Length > 0 Then
                b.Pdf = pdf
                b.PdfNaam = $"{f.Id}.pdf"
            End If

            Return b
        End Function

        ''' <summary>
        ''' De <c>buySellBookingServiceData</c>-JSON voor een te boeken factuur.
        ''' Met <paramref name="voorLogboek"/> wordt de pdf vervangen door een vermelding
        ''' van zijn grootte.
        ''' </summary>
        Public Shared Function BoekingJson(ByVal b As OctopusVerkoopboeking,
                                           ByVal voorLogboek As Boolean) As String
            ' Each Begin is closed by an Einde and each BeginLijst by an EindeLijst in nesting
            ' order, including the one-line chains for bookyearKey and relationKey.
            Dim j As New OctopusJson()
            j.Begin()

            ' bijlagen
            j.Name("attachments").BeginLijst()
            ' The attachments array is always written, and stays empty when the booking has no
            ' pdf.
            If b.Pdf IsNot Nothing AndAlso b.Pdf.Length > 0 Then
                j.Begin()
                j.Name("fileName").Tekst(b.PdfNaam)
                ' In log form a 2048-byte pdf appears as "[PDF 2048 bytes]" instead of its base64
                ' text.
                j.Name("fileData").Tekst(If(voorLogboek, $"[PDF {b.Pdf.Length} bytes]", Convert.ToBase64String(b.Pdf)))
                j.Einde()
            End If
            j.EindeLijst()

            j.Name("buySellBookingServiceData").Begin()
            j.Name("bookyearKey").Begin().Name("id").Getal(b.BoekjaarId).Einde()
            j.Name("journalKey").Tekst(b.Dagboek)
            j.Name("documentSequenceNr").Getal(b.Volgnummer)
            j.Name("relationIdentificationServiceData").Begin()
            j.Name("relationKey").Begin().Name("id").Getal(b.RelatieId).Einde()
            j.Name("externalRelationId").Getal(b.ExternRelatieId)
            j.Einde()
            j.Name("bookyearPeriodeNr").Getal(b.Periode)
            j.Name("documentDate").Datum(b.Documentdatum)
            j.Name("expiryDate").Datum(b.Vervaldatum)
            j.Name("comment").Tekst(b.Commentaar)
            j.Name("orderReference").Tekst(b.Referentie)
            ' Both the order reference and the reference carry the invoice Id.
            j.Name("reference").Tekst(b.Referentie)
            j.Name("amount").Dec(b.Bedrag)
            j.Name("currencyCode").Tekst("EUR")
            j.Name("exchangeRate").Dec(1)

            j.Name("bookingLines").BeginLijst()
            ' Lines are written in list order, so the line that absorbed the rounding stays last.
            For Each l As OctopusBoeklijn In b.Lijnen
                j.Begin()
                j.Name("accountCode").Null()
                j.Name("accountKey").Getal(l.Rekening)
                j.Name("vatCodeKey").Tekst(l.BtwCode)
                j.Name("comment").Tekst(l.Commentaar)
                j.Name("baseAmount").Dec(l.Basis)
                j.Name("vatAmount").Dec(l.Btw)
                j.Name("totalAmount").Dec(0)
                j.Name("vatRecupPercentage").Dec(100)
                j.Name("vatRecupPercentageSpecified").Bool(False)
                j.Einde()
            Next
            j.EindeLijst()

            j.Einde() ' buySellBookingServiceData
            j.Einde() ' wortel
            Return j.ToString()
        End Function

        ''' <summary>
        ''' Het btw-type (Octopus' <c>vatType</c>) voor een relatie, afgeleid van
        ''' haar btw-nummer.
        ''' </summary>
        Public Shared Function RelatieBtwType(ByVal btw As String) As Integer
            ' Null, blank, or anything shorter than four characters gives 9.
            If String.IsNullOrWhiteSpace(btw) Then Return 9
            If btw.Length < 4 Then Return 9
            ' A case-sensitive "BE" prefix with more than four characters gives 1: "BE0123456789"
            ' gives 1, while "BE12", "be0123456789" and "NL123" give 2.
            Return If(btw.StartsWith("BE", StringComparison.Ordinal) AndAlso btw.Length > 4, 1, 2)
        End Function

        ''' <summary>
        ''' De <c>corporationDTO</c>-JSON voor een nieuwe klant.
        ''' </summary>
        Public Shared Function RelatieJson(ByVal naam As String,
                                           ByVal btw As String,
                                           ByVal straat As String,
                                           ByVal postcode As String,
                                           ByVal gemeente As String,
                                           ByVal landIso As String,
                                           ByVal email As String,
                                           ByVal externRelatieId As Integer) As String
            Dim j As New OctopusJson()
            j.Begin()
            ' The customer is identified only by the external id, with relationKey written as
            ' null.
            j.Name("relationIdentificationServiceData").Begin().Name("relationKey").Null().Name("externalRelationId").Getal(externRelatieId).Einde()
            j.Name("name").Tekst(naam)
            j.Name("firstName").Null()
            j.Name("client").Bool(True)
            j.Name("supplier").Bool(False)
            j.Name("vatNr").Tekst(btw)
            j.Name("streetAndNr").Tekst(straat)
            j.Name("postalCode").Tekst(postcode)
            j.Name("city").Tekst(gemeente)
            j.Name("country").Tekst(landIso)
            For Each x In {"deliveryStreetAndNr", "deliveryPostalCode", "deliveryCity", "deliveryCountry", "telephone"}
                j.Name(x).Null()
            Next
            j.Name("email").Tekst(email)
            For Each x In {"fax", "mobile", "url", "bankAccountNr", "ibanAccountNr", "bicCode"}
                j.Name(x).Null()
            Next
            j.Name("financialDiscount").Bool(False)
            j.Name("profession").Null()
            j.Name("contactPerson").Null()
            j.Name("corporationType").Getal(0)
            j.Name("currencyCode").Tekst("EUR")
            j.Name("remarks").Null()
            ' vatType is derived by RelatieBtwType from the same text written as vatNr, so the two
            ' always agree.
            j.Name("vatType").Getal(RelatieBtwType(btw))
            j.Name("expirationType").Getal(0)
            j.Name("expirationDays").Getal(0)
            For Each x In {"searchField1", "searchField2", "externCustomerNr", "sddReference"}
                j.Name(x).Null()
            Next
            j.Name("sddSeqtype").Getal(0)
            j.Name("sddMandateType").Getal(0)
            ' No mandate date is written as Date.MinValue, the same default a booking uses for a
            ' missing due date.
            j.Name("sddSignatureDate").Datum(Date.MinValue)
            j.Name("sddActive").Bool(False)
            j.Name("factLanguage").Getal(0)
            j.Name("active").Bool(True)
            j.Name("supplierPaymentMethod").Getal(0)
            j.Einde()
            Return j.ToString()
        End Function

        ''' <summary>
        ''' Het boekjaar en de periode waarin <paramref name="datum"/> valt; buiten alle
        ''' periodes wordt de laatste periode (van het laatste boekjaar) genomen.
        ''' </summary>
        Public Shared Function BoekjaarVoor(ByVal boekjaren As IList(Of OctopusBoekjaar),
                                         ByVal datum As Date) As (BoekjaarId As Integer, Periode As Integer)
            ' A null or empty list throws instead of yielding a default year and period.
            If boekjaren Is Nothing OrElse boekjaren.Count = 0 Then Throw New InvalidOperationException("Geen boekjaren gevonden in Octopus.")
            For Each b As OctopusBoekjaar In boekjaren
                For Each p In b.Periodes
                    ' Bounds are inclusive and the first matching period in list order wins, so
                    ' overlapping periods resolve to the one listed first.
                    If datum >= p.vanaf AndAlso datum <= p.tot Then Return (b.Id, p.teller)
                Next
            Next
            ' A date outside every period goes to the bookyear with the highest Id, whatever its
            ' dates, and to its highest period number.
            Dim laatste = boekjaren.OrderByDescending(Function(x) x.Id).First()
            ' A bookyear without periods yields period 0.
            If laatste.Periodes.Count = 0 Then Return (laatste.Id, 0)
            Return (laatste.Id, laatste.Periodes.Max(Function(p) p.teller))
        End Function
    End Class
End Namespace
