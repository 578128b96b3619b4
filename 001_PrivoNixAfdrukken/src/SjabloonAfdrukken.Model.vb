' Builds the Scriban model and a plain title for one printable document, such as an invoice,
' credit note, work order or purchase order, by reading its header, lines, hours and company data
' from SQL Server through Dapper. ModelAsync runs these queries in sequence on the caller's open
' connection. It then turns each row into HTML-encoded strings for the template. It also works out
' VAT rows and totals, adds labels in the document's language, and merges in house-style settings.
' The result is a ScriptObject tree whose keys (labels, stijl, bedrijf, klant, document, kop,
' kolommen, lijnen, uren, btw, totaal, qr) are what the templates read.
Imports System.Globalization
Imports System.Linq
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports PrivoNix.Data
Imports PrivoNix.Documenten
Imports Dapper
Imports Microsoft.Data.SqlClient

Partial Public Class SjabloonAfdrukken
    Implements IAfdrukken, IHuisstijlen

#Region "Opbouw van het model"

    ''' <summary>
    ''' Bouwt het Scriban-model voor een document: kop, lijnen, uren, totalen, labels en huisstijl.
    ''' Geeft ook een titel terug (nummer, documenttitel en naam).
    ''' </summary>
    Private Async Function ModelAsync(conn As SqlConnection, soortDoc As DocumentSoort, nummer As String, stijl As Huisstijl,
                                      Optional prijzenVerbergen As Boolean = False,
                                      Optional codeLeverancier As Boolean = False) As Task(Of (model As Scriban.Runtime.ScriptObject, titel As String))

        ' The layout type decides everything that follows. An unknown document kind returns a
        ' Nothing model with an empty title, so callers must check the model before rendering.
        Dim layout = Layoutsoorten.Van(soortDoc)
        If layout Is Nothing Then Return (Nothing, "")
        ' Credit notes are stored under type 2 and all other documents under type 1. This value
        ' becomes the @type parameter of the header and line queries, so both must use the same
        ' number.
        Dim creditnota = (soortDoc = DocumentSoort.CreditFactuur)
        Dim soortNum = If(creditnota, 2, 1)

        ' Only the layout key decides the invoice, work-order and purchase-order branches. Any
        ' other key, such as a quotation, takes the generic totals path further down.
        Dim isFactuur = (layout.Sleutel = "factuur")
        Dim isWerkbon = (layout.Sleutel = "werkbon")
        Dim isBestelbon = (layout.Sleutel = "bestelbon")

        ' A missing header, for example a wrong number or a number stored under the other type,
        ' ends the method with the same empty result as an unknown layout.
        Dim kop = Await conn.QuerySingleOrDefaultAsync(Of DocKop)(KopSql(layout.Sleutel), New With {.nummer = nummer, .type = soortNum})
        If kop Is Nothing Then Return (Nothing, "")
        ' The header's language code is normalised through OfNederlands. The result drives
        ' translated labels, hour descriptions, the payment term and the model's language code.
        Dim taal = PrivoNix.Documenten.Documenttaal.OfNederlands(kop.language)
        Dim cult = PrivoNix.Documenten.Documenttaal.Cultuur(taal)

        ' Label van de betalingstermijn in de taal van het document.
        kop.payment_term = Await PrivoNix.Data.Afdrukken.SqlVersturen.BetalingstermijnInTaalAsync(conn, _db.Sys, kop.payment_term, taal)

        ' Lokale formatterfuncties; een lege datum wordt een lege tekst.
        Dim f = Function(n As Double) HtmlEncodeOrEmpty(FormatNumber(n, 2, , , TriState.True))
        ' getal and f format the same way, with two decimals and a leading zero. fp leaves the
        ' leading-digit setting at its default. All three format with FormatNumber, which follows
        ' the current thread culture rather than the document language.
        Dim getal = Function(n As Double) HtmlEncodeOrEmpty(FormatNumber(n, 2, , , TriState.True))
        Dim fp = Function(n As Double) HtmlEncodeOrEmpty(FormatNumber(n, 2))
        ' Dates always come out as dd-MM-yyyy with the invariant culture, and times as HH:mm. A
        ' Nothing value gives an empty string, which later hides header fields that are empty.
        Dim d = Function(dt As Date?) If(dt.HasValue, HtmlEncodeOrEmpty(dt.Value.ToString("dd-MM-yyyy", CultureInfo.InvariantCulture)), "")
        Dim uur = Function(dt As Date?) If(dt.HasValue, dt.Value.ToString("HH:mm", CultureInfo.InvariantCulture), "")

        ' Documentlijnen volgens de lay-outsoort.
        Dim sqlLijnen As String = LijnenSql(layout.Sleutel)
        ' The rows are materialised into a list, so the loop below can go through them after the
        ' connection has moved on to the hours and team queries.
        Dim lijnenLijst = (Await conn.QueryAsync(Of DocLijn)(sqlLijnen, New With {.nummer = nummer, .type = soortNum})).
            ToList()

        ' Geregistreerde uren - alleen voor een werkbon.
        Dim urenLijst = If(isWerkbon,
             (Await conn.QueryAsync(Of DocUur)(
                 UrenSql(taal),
                 New With {.nummer = nummer})).ToList(),
             New List(Of DocUur))

        ' Teamleden en handtekening - alleen voor een werkbon.
        ' Enkel PNG- of JPEG-handtekeningen worden getoond.
        Dim technieker As String = ""
        ' Both values stay empty for documents that are not work orders. The template then gets
        ' empty strings for technician and signature instead of missing keys.
        Dim handtekeningImg As String = ""
        If isWerkbon Then
            ' Team members without a name are filtered out in SQL. Order follows seq_nr, with NULL
            ' treated as 0, then the identity column, so the technician text is stable between
            ' prints.
            Dim teamNamen = Await conn.QueryAsync(Of String)(
                vbLf & "SELECT e.name FROM TALTENIX.workdoc_employee AS we INNER JOIN TALTENIX.employee AS e ON e.id = we.employee_id" & vbLf &
                "WHERE we.workdoc_id = @nummer AND ISNULL(e.name, N'') <> N'' ORDER BY ISNULL(we.seq_nr, 0), we.id_identity",
                New With {.nummer = nummer})
            ' Names are joined with a comma and a space. For example, two members give "Name A,
            ' Name B", and no members give an empty string.
            technieker = String.Join(", ", teamNamen)
            Dim handtekeningBytes = Await conn.ExecuteScalarAsync(Of Byte())(
                "SELECT signature FROM TALTENIX.workdoc WHERE id = @nummer",
                New With {.nummer = nummer})
            ' A signature must be longer than 8 bytes and begin with a PNG or JPEG signature. Any
            ' other blob is left out, so the template shows no image instead of a broken one.
            If handtekeningBytes IsNot Nothing AndAlso handtekeningBytes.Length > 8 Then
                If (handtekeningBytes(0) = &H89 AndAlso handtekeningBytes(1) = &H50) OrElse
                   (handtekeningBytes(0) = &HFF AndAlso handtekeningBytes(1) = &HD8) Then
                    ' The bytes are embedded as a data URI, so the HTML needs no separate file or
                    ' request for the signature.
                    handtekeningImg = $"data:{Mime(handtekeningBytes)};base64,{Convert.ToBase64String(handtekeningBytes)}"
                End If
            End If
        End If

        ' Ons klantnummer in de boeken van de leverancier (alleen bestellingen).
        Dim onsKlantnummer As String = ""
        ' Our customer number with the supplier is looked up only for purchase orders that have a
        ' linked relation. A relation id of 0 skips the query.
        If isBestelbon AndAlso kop.relation_id <> 0 Then
            ' The OBJECT_ID guard lets this run on databases where the coupling table does not
            ' exist. In that case, and when no row matches, the scalar is Nothing and becomes an
            ' empty string.
            Dim klantnr As String = Await conn.ExecuteScalarAsync(Of String)(
                "IF OBJECT_ID(N'TALTENIX.erp_leverancier_koppeling', N'U') IS NOT NULL " &
                "SELECT klantnummer FROM TALTENIX.erp_leverancier_koppeling WHERE leverancier_id = @id",
                New With {.id = kop.relation_id})
            If klantnr Is Nothing Then klantnr = ""
            onsKlantnummer = klantnr.Trim()
        End If

        ' Eigen gegevens van het vestigingsbedrijf.
        Dim bedrijf = Await BedrijfGegevensAsync(conn, kop.bedrijf_id, True)

        ' Logo: het logo van de vestiging, anders dat van de huisstijl.
        Dim logoData As Byte() = stijl.Logo
        ' A house style without per-company entries is treated as an empty list, so the lookup
        ' below needs no null check.
        Dim perBedrijf = If(stijl.PerBedrijf, New List(Of LayoutBedrijf))
        Dim perVestiging = perBedrijf.FirstOrDefault(Function(pb) pb.BedrijfId = kop.bedrijf_id)
        ' A per-branch logo replaces the house-style logo only when it has bytes. An empty array
        ' keeps the shared logo.
        If perVestiging IsNot Nothing AndAlso perVestiging.Logo IsNot Nothing AndAlso perVestiging.Logo.Length > 0 Then
            logoData = perVestiging.Logo
        End If

        ' This row carries what the shared invoice helpers need. te_betalen is the booked incl
        ' amount minus what is already paid, and it feeds both VermeldingenAsync and QrAsync.
        Dim factuur = New CrystalAfdrukken.FactuurRij With {
            .id = kop.id, .name = kop.name, .language = taal, .vat = kop.vat, .vat_type = kop.vat_type, .vat_code = kop.vat_code, .country = kop.country, .printed = kop.printed,
            .te_betalen = kop.incl - kop.betaald, .ogm = kop.ogm}

        ' Documentvermeldingen (alleen facturen).
        Dim vermeldingen As String = If(isFactuur, Await CrystalAfdrukken.VermeldingenAsync(conn, factuur, soortNum), "")

        ' Vertaalde teksten en de titel van het document.
        Dim g = Function(id As Integer) HtmlEncodeOrEmpty(TaltenixTeksten.Tekst(id, taal))
        ' The title text id depends on the layout key, whether the document is a credit note, and
        ' the terugname flag. It is stored as the "titel" label, which the document title and the
        ' returned file title both reuse.
        Dim titelNr = TitelId(layout.Sleutel, creditnota, kop.terugname)

        ' Labels in de taal van het document.
        Dim labels As New Scriban.Runtime.ScriptObject
        ' Each default label is fetched by numeric text id in the document language and
        ' HTML-encoded. Keys not added here are read through the same dictionary and can only come
        ' from EigenLabels.
        labels.Add("titel", g(titelNr))
        labels.Add("datum", g(138))
        labels.Add("vervaldag", g(1230))
        labels.Add("onze_ref", g(1724))
        labels.Add("uw_ref", g(1727))
        labels.Add("klantnummer", g(1746))
        labels.Add("btw_nummer", g(117))
        labels.Add("artikel", g(800))
        labels.Add("omschrijving", g(260))
        labels.Add("aantal", g(2339))
        labels.Add("eenheid", g(1726))
        labels.Add("eenheidsprijs", g(4262))
        labels.Add("korting", g(207))
        labels.Add("btw", g(1756))
        labels.Add("totaal_excl", g(1752))
        labels.Add("totaal_btw", g(1736))
        labels.Add("totaal", g(1185))
        labels.Add("reeds_betaald", g(1744))
        labels.Add("betalingstermijn", g(836))
        labels.Add("project", g(1124))
        labels.Add("projectadres", g(284))
        labels.Add("basis", g(247))
        labels.Add("btw_bedrag", g(118))
        labels.Add("btw_tarief", g(120))
        labels.Add("leverdatum", g(583))
        labels.Add("einddatum", g(4226))
        labels.Add("opmerking", g(4284))
        labels.Add("werkuren", g(3237))
        labels.Add("materialen", g(3582))
        labels.Add("handtekening", g(3591))
        labels.Add("werkbeschrijving", g(2288))
        labels.Add("bezoekdatum", g(3673))

        ' Eigen labels overschrijven de standaardlabels.
        For Each lab In EigenLabels(taal)
            ' Custom labels are assigned by indexer, not Add. They can replace a default key or
            ' add new keys such as the extra header labels used further down.
            labels(lab.Key) = HtmlEncodeOrEmpty(lab.Value)
        Next
        ' Vrije documenttitel voor deze layoutsoort overschrijft de gegenereerde titel.
        Dim titelEigen = EigenTitel(layout.Sleutel, taal, kop.terugname)
        ' A free title takes priority over both the generated title and any custom "titel" label,
        ' because it is applied last.
        If titelEigen <> "" Then labels("titel") = HtmlEncodeOrEmpty(titelEigen)

        ' Lay-out zonder totalen.
        Dim zonderTotalen = Not layout.Totalen

        ' Lijnen voor het sjabloon.
        Dim lijnen As New Scriban.Runtime.ScriptArray()
        ' lijnenSom adds up every line amount, text lines included. basisPerPct keeps the base per
        ' VAT percentage for invoices, in ascending order because the dictionary is sorted.
        ' prijsLijnen and tarief feed the generic totals calculation.
        Dim lijnenSom As Double = 0
        Dim basisPerPct As New SortedDictionary(Of Double, Double)
        Dim prijsLijnen As New List(Of DocumentLijn)
        ' Maps VAT code to percentage. If two rows use the same code with different percentages,
        ' the last one read wins.
        Dim tarief As New Dictionary(Of Integer, Double)

        ' Leverancierscode in de artikelkolom wanneer er geen aparte kolom voor is.
        Dim leverancierscodeInArtikel As Boolean
        ' The supplier code moves into the article column only when the caller asks for it on a
        ' purchase order and the layout has no separate ref_leverancier column.
        If isBestelbon AndAlso codeLeverancier Then
            Dim apartKolom As Boolean = Layoutsoorten.Kolommen(stijl, layout).Any(
                Function(c) c.Sleutel = "ref_leverancier")
            leverancierscodeInArtikel = Not apartKolom
        Else
            leverancierscodeInArtikel = False
        End If

        Dim lijnTekst As Boolean
        ' Example for a purchase order: quantity 1, price 0, no article or supplier code gives a
        ' text line. The same row with article code "A1" stays a priced line showing zeros. By
        ' default, price 0 and levy 0 with quantity 2 and an article code is not a text line
        ' either.
        For Each row In lijnenLijst
            ' Een lijn is een tekstlijn:
            ' Bestelbon: aantal = 0 en eenheidsprijs = 0, of eenheidsprijs = 0 zonder artikel- en
            '   leverancierscode en met een aantal van hoogstens 1.
            ' Lay-out zonder totalen: aantal = 0 en eenheidsprijs = 0.
            ' Anders: eenheidsprijs = 0 en heffing = 0, met aantal = 0 of zonder artikelcode.
            lijnTekst = If(isBestelbon, row.quantity = 0 AndAlso row.unit_price = 0 OrElse row.unit_price = 0 AndAlso row.call_id.Trim() = "" AndAlso row.ref_leverancier.Trim() = "" AndAlso row.quantity <= 1,
                                If(zonderTotalen, row.quantity = 0 AndAlso row.unit_price = 0,
                                     row.unit_price = 0 AndAlso row.heffing = 0 AndAlso (row.quantity = 0 OrElse row.call_id.Trim() = "")))
            ' Tekstlijnen zonder omschrijving en zonder artikelcode worden overgeslagen.
            If lijnTekst AndAlso row.descr.Trim() = "" AndAlso row.call_id = "" Then Continue For
            ' Price and levy are rounded to cents separately, then added. For example, quantity 2
            ' at 10.125 gives 20.25, and a levy of 0.50 gives 1.00, so the line amount is 21.25.
            Dim bedrag = Math.Round(row.quantity * row.unit_price, 2, MidpointRounding.AwayFromZero) +
                         Math.Round(row.quantity * row.heffing, 2, MidpointRounding.AwayFromZero)
            lijnenSom += bedrag
            If Not lijnTekst Then
                ' Only priced lines add to the per-rate base. Text lines still count in lijnenSom,
                ' but their amount is usually zero because their price is zero.
                Dim basis As Double = 0 : basisPerPct.TryGetValue(row.pct, basis) : basisPerPct(row.pct) = basis + bedrag
                prijsLijnen.Add(New DocumentLijn With {.Aantal = row.quantity, .Eenheidsprijs = row.unit_price,
                                                      .Bijdragen = row.heffing, .BtwCode = row.vat_code})
                tarief(row.vat_code) = row.pct
            End If
            Dim lijnObj As New Scriban.Runtime.ScriptObject
            lijnObj.Add("tekst", lijnTekst)
            ' Artikelcode: de leverancierscode indien die in de artikelkolom hoort.
            lijnObj.Add("artikel", HtmlEncodeOrEmpty(If(leverancierscodeInArtikel AndAlso row.ref_leverancier.Trim() <> "", row.ref_leverancier.Trim(), row.call_id)))
            lijnObj.Add("omschrijving", Meerdere(row.descr.TrimEnd()))
            lijnObj.Add("aantal", If(lijnTekst, "", getal(row.quantity)))
            lijnObj.Add("eenheid", If(lijnTekst, "", HtmlEncodeOrEmpty(row.unit)))
            ' The unit price shown includes the levy per unit, so that quantity times the shown
            ' price matches the line total.
            lijnObj.Add("eenheidsprijs", If(lijnTekst, "", fp(row.unit_price + row.heffing)))
            ' The discount cell stays empty for text lines and for a discount of 0. For example,
            ' 10 gives "10.00 %", using the current culture's decimal separator.
            lijnObj.Add("korting", If(lijnTekst OrElse row.discount = 0, "", $"{getal(row.discount)} %"))
            lijnObj.Add("btw", If(lijnTekst, "", $"{getal(row.pct)} %"))
            lijnObj.Add("totaal", If(lijnTekst, "", f(bedrag)))
            lijnObj.Add("plaats", HtmlEncodeOrEmpty(row.plaats))
            lijnObj.Add("leverdatum", d(row.leverdatum))
            ' Bestelbon: leverancierscode en brutoprijs.
            If isBestelbon Then
                lijnObj("ref_leverancier") = HtmlEncodeOrEmpty(row.ref_leverancier.Trim())
                ' The gross price falls back to the net unit price when brutoprijs is 0, so a
                ' purchase line never shows an empty gross price while it has a price.
                lijnObj("brutoprijs") = If(lijnTekst, "", fp(If(row.brutoprijs <> 0, row.brutoprijs, row.unit_price)))
            End If
            lijnen.Add(lijnObj)
        Next

        ' Geregistreerde uren.
        Dim urenData As New Scriban.Runtime.ScriptArray()
        ' Hour rows with an amount become one-unit document lines at that amount. They are
        ' totalled on their own so that the customer discount does not apply to them.
        Dim uur_documentLijnen As New List(Of DocumentLijn)
        For Each row In urenLijst
            ' The time range is filled in only when both start and end are present. The note is
            ' added under the description on its own line.
            Dim periode As String = If(row.van.HasValue AndAlso row.tot.HasValue,
                                       $"{uur.Invoke(row.van)} – {uur.Invoke(row.tot)}", "")
            Dim omschr As String = row.omschrijving & If(row.toelichting.Trim() <> "", vbLf & row.toelichting.Trim(), "")
            urenData.Add(New Scriban.Runtime.ScriptObject From {
            {"datum", d(row.datum)}, {"medewerker", HtmlEncodeOrEmpty(row.medewerker)},
            {"omschrijving", Meerdere(omschr)}, {"van_tot", periode},
            {"uren", getal(row.uren)}, {"km", If(row.km = 0, "", getal(row.km))},
            {"bedrag", f(row.bedrag)}})
            If row.bedrag <> 0 Then
                uur_documentLijnen.Add(New DocumentLijn With {.Aantal = 1, .Eenheidsprijs = row.bedrag, .BtwCode = row.vat_code})
                tarief(row.vat_code) = row.pct
            End If
        Next

        ' Built from the tarief map after both loops, so VAT codes from lines and from hours are
        ' both available to the generic calculation.
        Dim btwRijen As New Scriban.Runtime.ScriptArray()
        Dim btwCodes = tarief.Select(Function(c) New BtwCode With {.Code = c.Key, .Percentage = c.Value}).ToList()

        Dim totaalExcl As Double
        Dim totaalIncl As Double
        Dim betaald As Double
        ' Invoices use the booked excl, incl and paid amounts from the header. The VAT rows below
        ' are for display only and are not added up into those totals.
        If isFactuur Then
            ' Factuur: de totalen komen uit de geboekte factuur; de btw-rijen worden per tarief afgeleid.
            Dim kortFactor As Double = (1 - kop.customer_discount / 100) * (1 - kop.payment_discount / 100)
            ' Example at 21% with a base of 1000, customer discount 5 and payment discount 2: the
            ' shown base is 950.00. The VAT is 1000 × 0.95 × 0.98 × 21 / 100 = 195.51, so the VAT
            ' is taken after both discounts but the base only after the customer discount.
            For Each entry In basisPerPct
                Dim basis = Math.Round(entry.Value * (1 - kop.customer_discount / 100), 2, MidpointRounding.AwayFromZero)
                Dim btwRij As New Scriban.Runtime.ScriptObject
                btwRij.Add("tarief", $"{getal(entry.Key)} %")
                btwRij.Add("basis", f(basis))
                btwRij.Add("bedrag", f(Math.Round(entry.Value * kortFactor * entry.Key / 100,
                                                  2, MidpointRounding.AwayFromZero)))
                btwRijen.Add(btwRij)
            Next
            totaalExcl = kop.excl
            totaalIncl = kop.incl
            betaald = kop.betaald
        ElseIf isBestelbon Then
            ' Bestelbon: enkel de som van de lijnen, zonder btw.
            totaalExcl = Math.Round(lijnenSom, 2, MidpointRounding.AwayFromZero)
            ' Purchase orders carry no VAT, so excl and incl are equal. The VAT total in the model
            ' then comes out as 0.00.
            totaalIncl = totaalExcl
        Else
            ' Andere documenten: totalen berekend uit de lijnen en de uren.
            Dim lijnenTotaal = PrivoNix.Documenten.Rekenen.Totalen(prijsLijnen, btwCodes, kop.customer_discount)
            Dim urenTotaal = PrivoNix.Documenten.Rekenen.Totalen(uur_documentLijnen, btwCodes, 0)
            ' Rows from lines and hours are grouped by percentage, so two VAT codes with the same
            ' rate merge into one table row. The rows are sorted by rate in ascending order.
            For Each br In lijnenTotaal.PerTarief.Concat(urenTotaal.PerTarief).GroupBy(Function(r) r.Percentage).OrderBy(Function(gr) gr.Key)
                Dim btwRij As New Scriban.Runtime.ScriptObject
                btwRij.Add("tarief", $"{getal(br.Key)} %")
                btwRij.Add("basis", f(br.Sum(Function(r) r.Basis)))
                btwRij.Add("bedrag", f(br.Sum(Function(r) r.Btw)))
                btwRijen.Add(btwRij)
            Next
            ' Line totals get the customer discount and hour totals get none, because they are
            ' passed with a discount of 0.
            totaalExcl = lijnenTotaal.Excl + urenTotaal.Excl
            totaalIncl = lijnenTotaal.Incl + urenTotaal.Incl
            ' After this line the hours amounts are part of lijnenSom. The customer discount in
            ' the totals subtracts them again.
            lijnenSom += uur_documentLijnen.Sum(Function(r) r.Eenheidsprijs)
        End If

        ' betaald stays 0 outside invoices, so for other documents the amount due equals the
        ' rounded incl total.
        Dim teBetalen As Double = Math.Round(totaalIncl - betaald, 2, MidpointRounding.AwayFromZero)

        ' SEPA-QR-betalingscode: alleen op facturen met een te betalen bedrag,
        ' indien de huisstijl die activeert.
        Dim qrUri As String = ""
        ' The QR code needs all of these: an invoice that is not a credit note, visible prices,
        ' the house-style switch, a positive amount due and a first bank account. Any failing
        ' condition leaves qr as an empty string.
        If isFactuur AndAlso stijl.Betaalcode AndAlso Not creditnota AndAlso Not prijzenVerbergen AndAlso
           teBetalen > 0 AndAlso bedrijf.bank1 <> "" Then
            Dim qrTekst = Await CrystalAfdrukken.QrAsync(conn, factuur, True, bedrijf.name, bedrijf.bank1)
            If qrTekst <> "" Then
                ' The payment text from QrAsync is encoded at error-correction level M and
                ' rendered as a PNG at 8 pixels per module, then embedded as a data URI.
                Using qg As New QRCoder.QRCodeGenerator()
                    Using qd = qg.CreateQrCode(qrTekst, QRCoder.QRCodeGenerator.ECCLevel.M)
                        qrUri = "data:image/png;base64," & Convert.ToBase64String(New QRCoder.PngByteQRCode(qd).GetGraphic(8))
                    End Using
                End Using
            End If
        End If

        ' Adres van de klant: straat en postcode met gemeente; een landprefix vóór de postcode wordt weggelaten.
        Dim stripLandcode = Function(z As String) If(z.Length > 2 AndAlso Char.IsLetter(z(0)) _
                                    AndAlso Char.IsLetter(z(1)), z.Substring(2).TrimStart("-"c, " "c), z)
        ' stripLandcode drops two leading letters and any following dashes or spaces. "BE-2000"
        ' becomes "2000" and "NL 1234" becomes "1234", while "B2000" and two-character codes stay
        ' as they are. Empty address parts are dropped before joining.
        Dim klantAdres = New String() {kop.street, Trim(stripLandcode(kop.zipcode) & " " & kop.city)}.
                    Where(Function(x) x.Trim() <> "")
        Dim adresBedrijf = BedrijfAdres(bedrijf)
        Dim voetBedrijven As New Scriban.Runtime.ScriptArray()
        ' Ontwerp: een onbekend ontwerp valt terug op "modern".
        Dim ontwerp As String = If(Huisstijl.Ontwerpen.Any(Function(o) o.Sleutel = stijl.Ontwerp), stijl.Ontwerp, "modern")
        Dim heeftBriefpapier As Boolean = (ontwerp = "briefpapier" AndAlso stijl.Briefpapier IsNot Nothing AndAlso stijl.Briefpapier.Length > 0)
        If stijl.Bedrijfsgegevens Then
            ' The first footer line is the company name followed by its address parts, joined with
            ' " · " and with empty parts skipped.
            voetBedrijven.Add(String.Join("  ·  ", New String() {bedrijf.name}.Concat(adresBedrijf).Where(Function(x) x <> "")))
            ' The second footer line holds VAT number, bank accounts, phone, email and website,
            ' again skipping blanks. It is added only when at least one of them has a value.
            Dim voetIds As String = String.Join("  ·  ", New String() {
                      If(bedrijf.vat <> "", $"{TaltenixTeksten.Tekst(117, taal)} {bedrijf.vat}", ""),
                      If(bedrijf.bank1 <> "", $"IBAN {bedrijf.bank1}" & If(bedrijf.bic <> "", $" (BIC {bedrijf.bic})", ""), ""),
                      If(bedrijf.bank2 <> "", $"IBAN {bedrijf.bank2}", ""),
                      bedrijf.tel, bedrijf.email, bedrijf.website
                      }.Where(Function(x) x.Trim() <> ""))
            If voetIds <> "" Then voetBedrijven.Add(voetIds)
        End If

        ' Kopvelden.
        Dim contactNaam As String = Trim($"{kop.title} {kop.contact_name}")
        ' The relation's own reference wins. Otherwise the numeric id is used, and an id of 0
        ' gives an empty customer number.
        Dim nummerRelatie As String = If(kop.relation_ref = "", If(kop.relation_id = 0, "", kop.relation_id.ToString(CultureInfo.InvariantCulture)), kop.relation_ref)
        ' Example: project P12 with name Renovatie gives "P12 – Renovatie". Without a name it
        ' gives just "P12".
        Dim project As String = Trim($"{kop.project_id}{If(kop.project_name = "", "", $" – {kop.project_name}")}")
        Dim projectAdres As String = PlatteTekst(kop.project_address)
        ' Afspraak (werkbon): datum en tijdvenster.
        Dim afspraak As String = ""
        ' An appointment is shown only when its start has a time of day other than midnight. The
        ' date part comes from kop.datum, not from the start value.
        If isWerkbon AndAlso kop.afspraak_van.HasValue AndAlso kop.afspraak_van.Value.TimeOfDay <> TimeSpan.Zero Then
            Dim van As String = d(kop.datum) & " " & uur.Invoke(kop.afspraak_van)
            ' The end time is added only when it is later than the start. For example, 09:00 to
            ' 11:30 gives "<date> 09:00–11:30", while an end before the start shows the start
            ' alone.
            Dim tot As String = If(kop.afspraak_tot.HasValue AndAlso kop.afspraak_tot.Value.TimeOfDay > kop.afspraak_van.Value.TimeOfDay, $"–{uur.Invoke(kop.afspraak_tot)}", "")
            afspraak = Trim(van & tot)
        End If
        ' Op een werkbon heet de datum "bezoekdatum".
        Dim kopvalden As New Dictionary(Of String, (label As String, waarde As String)) From {
                {"datum", (CStr(labels(If(isWerkbon, "bezoekdatum", "datum"))), d(kop.datum))},
                {"vervaldag", (CStr(labels("vervaldag")), If(isFactuur AndAlso Not creditnota, d(kop.vervaldag), ""))},
                {"geldig_tot", (CStr(labels("geldig_tot")), d(kop.vervaldag))},
                {"leverdatum", (CStr(labels("leverdatum")), d(kop.leverdatum))},
                {"klantnummer", (CStr(labels("klantnummer")), HtmlEncodeOrEmpty(nummerRelatie))},
                {"uw_ref", (CStr(labels("uw_ref")), HtmlEncodeOrEmpty(kop.ref_cust))},
                {"onze_ref", (CStr(labels("onze_ref")), HtmlEncodeOrEmpty(kop.ref))},
                {"project", (CStr(labels("project")), HtmlEncodeOrEmpty(project))},
                {"projectadres", (CStr(labels("projectadres")), Meerdere(projectAdres))},
                {"betalingstermijn", (CStr(labels("betalingstermijn")), HtmlEncodeOrEmpty(kop.payment_term))},
                {"contact", (CStr(labels("contact")), HtmlEncodeOrEmpty(contactNaam))},
                {"btw_klant", (CStr(labels("btw_nummer")), HtmlEncodeOrEmpty(kop.vat))},
                {"opmerking", (CStr(labels("opmerking")), Meerdere(kop.opmerking_kop))},
                {"afspraak", (CStr(labels("afspraak")), HtmlEncodeOrEmpty(afspraak))},
                {"technieker", (CStr(labels("technieker")), HtmlEncodeOrEmpty(technieker))},
                {"einddatum", (CStr(labels("einddatum")), d(kop.einddatum))}}
        ' Purchase orders replace the customer number with our number at the supplier and add
        ' delivery and order fields. The labels for these come only from the custom labels.
        If isBestelbon Then
            kopvalden("klantnummer") = (CStr(labels("ons_klantnummer")), HtmlEncodeOrEmpty(onsKlantnummer))
            kopvalden("leveradres") = (CStr(labels("leveradres")), Meerdere(projectAdres))
            kopvalden("besteld_door") = (CStr(labels("besteld_door")), HtmlEncodeOrEmpty(kop.besteld_door))
            kopvalden("leveranciersnummer") = (CStr(labels("leveranciersnummer")), HtmlEncodeOrEmpty(kop.leveranciersnummer))
        End If
        Dim kop_Lijst As New Scriban.Runtime.ScriptArray()
        ' Header fields follow the order and selection that Kopvelden returns. Keys with no entry
        ' or with an empty value are left out, so empty fields never reach the template.
        For Each k In Layoutsoorten.Kopvelden(stijl, layout)
            Dim val As (label As String, waarde As String) = Nothing
            If kopvalden.TryGetValue(k, val) AndAlso val.waarde <> "" Then
                kop_Lijst.Add(New Scriban.Runtime.ScriptObject From {
                    {"sleutel", k}, {"label", val.label}, {"waarde", val.waarde}})
            End If
        Next

        ' Lijnkolommen volgens de huisstijl en de lay-outsoort.
        Dim kolommen = Layoutsoorten.Kolommen(stijl, layout)
        ' Hiding prices removes every price-related column from this list. kolomZichtbaar and the
        ' column counts below then see the reduced set.
        If prijzenVerbergen Then
            kolommen.RemoveAll(Function(c) c.Sleutel = "eenheidsprijs" OrElse c.Sleutel = "brutoprijs" OrElse
                                c.Sleutel = "korting" OrElse c.Sleutel = "btw" OrElse c.Sleutel = "totaal")
        End If
        ' De omschrijving vangt de resterende breedte op; enkel wanneer andere kolommen een
        ' breedte hebben, krijgen de kolommen vaste breedtes.
        Dim vasteBreedtes As Boolean = kolommen.Any(Function(c) c.Breedte > 0 AndAlso c.Sleutel <> "omschrijving")
        ' Example: article set to 25 mm and quantity to 0 means fixed widths are on, so quantity
        ' gets StandaardBreedte. The description always gets an empty width and fills the
        ' remaining space.
        Dim kolomLijst As New Scriban.Runtime.ScriptArray()
        For Each k In kolommen
            Dim onderdeel As LayoutOnderdeel = layout.Kolom(k.Sleutel)
            ' Een lege breedte krijgt een standaardbreedte zodra er vaste breedtes zijn.
            Dim kolombreedte As Double = If(k.Sleutel = "omschrijving", 0.0,
                                               If(k.Breedte > 0, k.Breedte, If(vasteBreedtes, StandaardBreedte(k.Sleutel), 0.0)))
            Dim labelsleutel As String = If(k.Sleutel = "totaal", "totaal", k.Sleutel)
            ' Eigen kolomtitel in de taal; anders het label, anders de naam van de kolom.
            Dim titel As Object = Nothing
            ' A column title in the document language wins. Next comes a label with the column
            ' key, and last the layout part's name.
            Dim kolomTitel = k.TitelIn(taal).Trim()
            If kolomTitel <> "" Then
                titel = HtmlEncodeOrEmpty(kolomTitel)
            ElseIf Not CType(labels, IDictionary(Of String, Object)).TryGetValue(labelsleutel, titel) Then
                titel = HtmlEncodeOrEmpty(onderdeel.Naam)
            End If
            kolomLijst.Add(New Scriban.Runtime.ScriptObject From {
                {"sleutel", k.Sleutel}, {"titel", titel}, {"rechts", onderdeel.Rechts},
                {"breedte", If(kolombreedte > 0, $"{kolombreedte.ToString("0.#", CultureInfo.InvariantCulture)}mm", "")}})
        Next

        ' Visibility is checked against the columns as filtered for hidden prices. It drives the
        ' template's kolom_* flags.
        Dim kolomZichtbaar = Function(sleutel As String) kolommen.Any(Function(c) c.Sleutel = sleutel)
        ' A house-style setting for totals overrides the layout default. Hiding prices always
        ' turns totals off.
        Dim metTotalen = If(stijl.Totalen.HasValue, stijl.Totalen.Value, layout.Totalen) AndAlso Not prijzenVerbergen

        Dim model As New Scriban.Runtime.ScriptObject
        ' Language codes 2, 3 and 4 map to fr, en and de. Every other value becomes nl.
        model.Add("taal", If(taal = 2, "fr",
                                    If(taal = 3, "en",
                                       If(taal = 4, "de", "nl"))))
        ' The colour must match #RRGGBB or the default is used. Quotes and semicolons are removed
        ' from the font name so it cannot break out of the CSS declaration. Logo height is clamped
        ' between 8 and 50 and margins between 0 and 80 or 60.
        model.Add("labels", labels)    ' alle vertaalde woorden voor de labels
        ' Huisstijl.
        model.Add("stijl", New Scriban.Runtime.ScriptObject From {
            {"kleur", If(System.Text.RegularExpressions.Regex.IsMatch(stijl.Kleur, "^#[0-9A-Fa-f]{6}$"),
                         stijl.Kleur, "#1F4E79")},
            {"lettertype", stijl.Lettertype.Replace("""", "").Replace(";", "")},
            {"lettergrootte", stijl.Lettergrootte.ToString("0.#", CultureInfo.InvariantCulture)},
            {"logo", If(logoData Is Nothing OrElse logoData.Length = 0, "",
                        $"data:{Mime(logoData)};base64,{Convert.ToBase64String(logoData)}")},
            {"logo_rechts", (stijl.LogoPositie = "rechts")},
            {"logo_hoogte", Math.Max(8, Math.Min(50, stijl.LogoHoogte))},
            {"kolom_artikel", kolomZichtbaar.Invoke("artikel")},
            {"kolom_eenheid", kolomZichtbaar.Invoke("eenheid")},
            {"kolom_eenheidsprijs", kolomZichtbaar.Invoke("eenheidsprijs")},
            {"kolom_korting", kolomZichtbaar.Invoke("korting")},
            {"kolom_btw", kolomZichtbaar.Invoke("btw")},
            {"aanhef", ""}, {"slottekst", ""},
            {"voet_css", ""}, {"voet_html", ""},
            {"kolommen", kolommen.Count},
            {"kolommen_tekst", kolommen.Count - If(kolomZichtbaar.Invoke("artikel"), 1, 0)},
            {"tekst_artikel", (kolommen.Count > 1 AndAlso kolommen(0).Sleutel = "artikel")},
            {"vaste_breedtes", vasteBreedtes}, {"totalen", metTotalen},
            {"btw_tabel", CBool(layout.Btw AndAlso If(stijl.BtwTabel, True))},
            {"handtekening", CBool(If(stijl.Handtekening, layout.Handtekening))},
            {"uren", CBool(layout.Uren AndAlso If(stijl.Uren, True))},
            {"marge_boven", Math.Max(0, Math.Min(80, stijl.MargeBoven))},
            {"marge_rechts", Math.Max(0, Math.Min(60, stijl.MargeRechts))},
            {"marge_onder", Math.Max(0, Math.Min(80, stijl.MargeOnder))},
            {"marge_links", Math.Max(0, Math.Min(60, stijl.MargeLinks))},
            {"ontwerp", ontwerp},
            {"briefpapier", If(heeftBriefpapier,
                              $"data:{Mime(stijl.Briefpapier)};base64,{Convert.ToBase64String(stijl.Briefpapier)}", "")},
            {"briefpapier_boven", Math.Max(10, Math.Min(120, stijl.BriefpapierBoven))},
            {"briefpapier_onder", Math.Max(10, Math.Min(80, stijl.BriefpapierOnder))}})
        ' Holds the plain footer lines built above. They are left unencoded here, unlike the other
        ' company fields.
        model.Add("_voet_bedrijf", voetBedrijven)
        ' The company-number field prefers the commercial register and falls back to the
        ' registration number when that is blank.
        model.Add("bedrijf", New Scriban.Runtime.ScriptObject From {
            {"id", kop.bedrijf_id}, {"naam", HtmlEncodeOrEmpty(bedrijf.name)},
            {"adres", String.Join("<br>", adresBedrijf.Select(Function(x) HtmlEncodeOrEmpty(x)))},
            {"btw", HtmlEncodeOrEmpty(bedrijf.vat)}, {"rekening", HtmlEncodeOrEmpty(bedrijf.bank1)}, {"bic", HtmlEncodeOrEmpty(bedrijf.bic)},
            {"rekening2", HtmlEncodeOrEmpty(bedrijf.bank2)}, {"tel", HtmlEncodeOrEmpty(bedrijf.tel)}, {"fax", HtmlEncodeOrEmpty(bedrijf.fax)},
            {"email", HtmlEncodeOrEmpty(bedrijf.email)}, {"website", HtmlEncodeOrEmpty(bedrijf.website)},
            {"kbo", HtmlEncodeOrEmpty(bedrijf.commer_register)}, {"registratienummer", HtmlEncodeOrEmpty(bedrijf.registrationnr)},
            {"ondernemingsnummer", HtmlEncodeOrEmpty(If(bedrijf.commer_register.Trim() <> "", bedrijf.commer_register, bedrijf.registrationnr))}})
        model.Add("klant", New Scriban.Runtime.ScriptObject From {
            {"naam", HtmlEncodeOrEmpty(kop.name)}, {"tav", HtmlEncodeOrEmpty(contactNaam)},
            {"adres", String.Join("<br>", klantAdres.Select(Function(x) HtmlEncodeOrEmpty(x)))},
            {"btw", HtmlEncodeOrEmpty(kop.vat)}, {"nummer", HtmlEncodeOrEmpty(nummerRelatie)}})
        ' kopie is true only for invoices already marked as printed. geldig_tot is filled only for
        ' quotations.
        model.Add("document", New Scriban.Runtime.ScriptObject From {
            {"soort", layout.Sleutel}, {"titel", labels("titel")}, {"nummer", HtmlEncodeOrEmpty(kop.id)},
            {"credit", creditnota}, {"kopie", isFactuur AndAlso kop.printed},
            {"datum", d(kop.datum)},
            {"vervaldag", If(isFactuur AndAlso Not creditnota, d(kop.vervaldag), "")},
            {"geldig_tot", If(layout.Sleutel = "verkoopofferte", d(kop.vervaldag), "")},
            {"leverdatum", d(kop.leverdatum)},
            {"onze_ref", HtmlEncodeOrEmpty(kop.ref)}, {"uw_ref", HtmlEncodeOrEmpty(kop.ref_cust)}, {"project", HtmlEncodeOrEmpty(project)},
            {"projectadres", Meerdere(projectAdres)}, {"betalingstermijn", HtmlEncodeOrEmpty(kop.payment_term)},
            {"ogm", HtmlEncodeOrEmpty(If(kop.ogm <> "", $"+++{kop.ogm}+++", ""))},
            {"vermeldingen", Meerdere(vermeldingen)},
            {"opmerking_kop", Meerdere(kop.opmerking_kop)},
            {"afspraak", HtmlEncodeOrEmpty(afspraak)}, {"technieker", HtmlEncodeOrEmpty(technieker)}, {"einddatum", d(kop.einddatum)},
            {"werkbeschrijving", Meerdere(PlatteTekst(kop.werkbeschrijving))},
            {"opmerking", Meerdere(PlatteTekst(kop.opmerking))},
            {"handtekening", handtekeningImg}, {"handtekening_naam", HtmlEncodeOrEmpty(kop.handtekening_naam)},
            {"prijzen", Not prijzenVerbergen}})
        model.Add("kop", kop_Lijst)
        model.Add("kolommen", kolomLijst)
        model.Add("lijnen", lijnen)
        model.Add("uren", urenData)
        model.Add("btw", btwRijen)
        ' The customer discount is taken on lijnenSom minus the hour amounts. For example, 1200 in
        ' lines including 200 of hours at 5% gives 50.00.
        model.Add("totaal", New Scriban.Runtime.ScriptObject From {
            {"lijnen", f(lijnenSom)},
            {"klantkorting", If(kop.customer_discount <> 0 AndAlso Not isBestelbon,
                                f(Math.Round((lijnenSom - uur_documentLijnen.Sum(Function(r) r.Eenheidsprijs)) * kop.customer_discount / 100, 2, MidpointRounding.AwayFromZero)), "")},
            {"klantkorting_pct", $"{getal(kop.customer_discount)} %"},
            {"betalingskorting", If(kop.payment_discount <> 0 AndAlso isFactuur,
                                    $"{labels("betalingskorting").ToString().Replace("{0}", kop.delay.ToString(CultureInfo.InvariantCulture))}: {getal(kop.payment_discount)} %", "")},
            {"betalingsdagen", kop.delay},
            {"excl", f(totaalExcl)}, {"btw", f(totaalIncl - totaalExcl)}, {"incl", f(totaalIncl)},
            {"betaald", If(betaald = 0, "", f(betaald))}, {"te_betalen", f(teBetalen)}
        })
        model.Add("qr", qrUri)

        ' Bestelbon: leveranciers- en leveringsgegevens.
        If isBestelbon Then
            ' De leverancier krijgt de gegevens van de relatie en ons klantnummer.
            Dim leverancier = New Scriban.Runtime.ScriptObject
            ' The supplier starts as a copy of the customer entries, then its customer number is
            ' replaced by ours and the supplier number is added.
            For Each s In CType(model("klant"), Scriban.Runtime.ScriptObject)
                leverancier(s.Key) = s.Value
            Next
            leverancier("klantnummer") = HtmlEncodeOrEmpty(onsKlantnummer)
            leverancier("leveranciersnummer") = HtmlEncodeOrEmpty(kop.leveranciersnummer)
            model("leverancier") = leverancier
            ' The same delivery and number fields are also set on the document object, so
            ' templates can reach them from either place.
            With CType(model("document"), Scriban.Runtime.ScriptObject)
                ' Inclusief onze leveringsgegevens voor de leverancier.
                .Item("leveradres") = Meerdere(projectAdres)
                .Item("besteld_door") = HtmlEncodeOrEmpty(kop.besteld_door)
                .Item("klantnummer") = HtmlEncodeOrEmpty(onsKlantnummer)
                .Item("leveranciersnummer") = HtmlEncodeOrEmpty(kop.leveranciersnummer)
            End With
        End If

        ' Labels are HTML-encoded, so the title is decoded back to plain text before building
        ' "id-title-name" for the caller.
        Dim titelPlat As String = System.Net.WebUtility.HtmlDecode(CStr(labels("titel")))
        Return (model, $"{kop.id}-{titelPlat}-{kop.name}")
    End Function

#End Region

End Class
