' Books one accounting document from the source system as a single purchase invoice in the target
' database. BoekInAsync drives the flow: it looks for a UBL and a PDF file in the temp subfolder
' and builds an ExactAankoopFactuur from the UBL with LeesUbl, or from the booking lines with
' UitRegels. Then, inside one transaction, it resolves or creates the supplier, skips the document
' if a purchase with the same invoice number, supplier and type exists, and allocates a journal
' number. It then inserts the purchase and its lines, stores the file locations and runs the
' optional post-steps. New row ids are computed as MAX+1 under UPDLOCK/HOLDLOCK inside that
' transaction. Only after commit are the files copied under the journal name, and a failed copy
' becomes a message rather than an error.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml
Imports PrivoNix.Boekhouding
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Boekhouding

''' <summary>
''' Exact-boekstukken boeken als aankoopfactuur in Taltenix. Een boekstuk krijgt max. <b>één</b>
''' aankoopfactuur; de gekoppelde UBL (.xml) en scan (.pdf) worden enkel aan de aankoop gekoppeld.
''' Idempotent via <c>purchase.invoice_id</c> (leveranciersfactuurnummer) + <c>supplier_id</c> + <c>type</c>.
''' </summary>
Public Class ExactAankopen
    ''' <summary>
    ''' Used only by BoekInAsync to open the connection on which every insert and update of one
    ''' document runs.
    ''' </summary>
    Private ReadOnly _db As TaltenixDatabase
    ''' <summary>
    ''' Written to user_crea and user_modif of every inserted row, so it is capped at the 15
    ''' characters of those columns.
    ''' </summary>
    Private ReadOnly _wie As String

    ' UBL-namespaces.
    Const CbcNs As String = "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"
    ''' <summary>
    ''' These prefixes are registered in LeesUbl next to the "inv" prefix, which is used as a
    ''' fallback for files that put these elements in the invoice namespace.
    ''' </summary>
    Const CacNs As String = "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2"

    Public Sub New(db As TaltenixDatabase, wie As String)
        _db = db
        ' A blank or null name becomes "import"; a 20-character name keeps its first 15
        ' characters.
        _wie = Left(If(String.IsNullOrWhiteSpace(wie), "import", wie), 15) ' Varchar15
    End Sub

    ''' <summary>
    ''' Null passes through unchanged, so callers that need text wrap the result in If(..., ""); for
    ''' example Left("abcdef", 3) gives "abc" and Left("ab", 3) gives "ab".
    ''' </summary>
    Private Shared Function Left(waarde As String, n As Integer) As String
        If waarde Is Nothing Then Return Nothing
        Return If(waarde.Length > n, waarde.Substring(0, n), waarde)
    End Function

    ' ---------- Voedingsbestanden koppelen: helpers ----------

    Const NumeriekeTekens = "0123456789+-.,$\€£¥¢¤²³¹¼½¾" ' Tekens die FilterNumeriek behoudt

    ' Ondersteund bestelbonpatroon: B gevolgd door zes cijfers, bv. B250091.
    Public Shared ReadOnly BestelbonPatroon As New Text.RegularExpressions.Regex(
                              "(?<![A-Za-z0-9])B\d{6}(?!\d)",
                              Text.RegularExpressions.RegexOptions.IgnoreCase)

    ''' <summary>
    ''' Een bestelbon-nummer (B25...) uit de Exact-tekst van <paramref name="b"/> halen (boekstuk,
    ''' omschrijvingen, verwijzingen); leeg als er geen in staat.
    ''' </summary>
    Public Shared Function ZoekBestelbon(b As ExactBoekstuk) As String
        ' Enkel boekstuk-, lijn- en referentietekst.
        Dim tekst As New List(Of String)
        ' The order of this list decides which match wins: the document subject first, then for
        ' each line its subject, description and reference.
        If b.Document IsNot Nothing Then tekst.Add(b.Document.Onderwerp)
        For Each r In b.Regels
            tekst.Add(r.Onderwerp)
            tekst.Add(r.Omschrijving)
            tekst.Add(r.UwRef)
        Next

        ' Returns the first match, upper-cased: "zie b250091" gives "B250091". The lookbehind
        ' rejects "AB250091", and the lookahead rejects a seventh digit such as "B2500912".
        For Each t In tekst
            If Not String.IsNullOrEmpty(t) Then
                Dim m = BestelbonPatroon.Match(t)
                If m.Success Then Return m.Value.ToUpperInvariant()
            End If
        Next
        ' Callers test for "" rather than Nothing.
        Return ""
    End Function

    ''' <summary>
    ''' Returns the first file with the extension whose name contains the document number as a
    ''' substring, so "123" also matches "1234.xml". It returns "" when the number is empty or the
    ''' folder does not exist.
    ''' </summary>
    Public Shared Function ZoekBestand(map As String, boekstuk As String, extensie As String) As String
        If String.IsNullOrEmpty(boekstuk) OrElse Directory.Exists(map) = False Then Return ""

        Dim opties = Directory.GetFiles(map, "*" & extensie)
        For Each best In opties
            If Path.GetFileName(best).Contains(boekstuk) Then Return best
        Next
        Return ""
    End Function

    ''' <summary>Naam voor een tijdelijke kopie: boekstuk + bestandsnaam zonder ongeldige tekens.</summary>
    Public Shared Function TempNaam(boekstuk As String, bestandsnaam As String) As String
        ' Replaces / \ : * ? " < > | with "_": TempNaam("B1", "a:b.pdf") gives "B1_a_b.pdf", and a
        ' null file name gives "B1_".
        Dim veilig = System.Text.RegularExpressions.Regex.Replace(If(bestandsnaam, ""),
                                                                  "[\/\\\:\*\?\""<>\|]", "_")
        Return $"{boekstuk}_{veilig}"
    End Function

    ' ---------- UBL op basis van helpers ----------
    Private Shared Function S(n As XmlNode) As String
        ' A missing node or whitespace-only text gives "", otherwise the trimmed text.
        Return If(n Is Nothing OrElse String.IsNullOrWhiteSpace(n.InnerText), "", n.InnerText.Trim())
    End Function

    ''' <summary>
    ''' Returns the supplied default for a missing or blank node and for text that does not parse.
    ''' This lets callers use the default as a sentinel, as with -1 for LineExtensionAmount.
    ''' </summary>
    Private Shared Function Dec(n As XmlNode, standaard As Decimal) As Decimal
        If n Is Nothing OrElse String.IsNullOrWhiteSpace(n.InnerText) Then Return standaard
        Dim v As Decimal
        ' Invariant culture is tried first, so any text it accepts never reaches the
        ' current-culture attempt below.
        If Decimal.TryParse(n.InnerText.Trim(), Globalization.NumberStyles.Any,
                            Globalization.CultureInfo.InvariantCulture, v) Then Return v
        If Decimal.TryParse(n.InnerText.Trim(), v) Then Return v
        Return standaard
    End Function

    ''' <summary>
    ''' Unparseable or missing dates give Date.MinValue, which MaakAankoopAsync treats as "no date"
    ''' and replaces with today.
    ''' </summary>
    Private Shared Function Dat(n As XmlNode) As Date
        Dim v As Date
        Return If(n IsNot Nothing AndAlso Date.TryParse(n.InnerText.Trim(), v), v, Date.MinValue)
    End Function

    ''' <summary>
    ''' Case-insensitive "true", "1" or "yes" give True; anything else, including a missing node,
    ''' gives False.
    ''' </summary>
    Private Shared Function Waar(n As XmlNode) As Boolean
        Select Case S(n).ToLowerInvariant()
            Case "true", "1", "yes" : Return True
            Case Else : Return False
        End Select
    End Function

    ''' <summary>Btw-percentage uitdrukken in Taltenix's interne btw-code; onbekend → 1.</summary>
    Public Shared Function BtwCode(percentage As Integer) As Integer
        ' Only 6, 12 and 21 have their own code (2, 4 and 5); every other percentage, including 0
        ' or a rounded odd value such as 9, falls back to 1.
        Select Case percentage
            Case 6 : Return 2
            Case 12 : Return 4
            Case 21 : Return 5
            Case Else : Return 1
        End Select
    End Function

    ''' <summary>Voedings-Ubl naar Aankoopfactuur.</summary>
    Public Shared Sub LeesUbl(pad As String, p As ExactAankoopFactuur)
        ' With no resolver and DTDs prohibited, a file that contains a DTD makes Load throw.
        ' BoekInAsync calls this before it opens the transaction, so nothing has been written at
        ' that point.
        Dim doc = New XmlDocument With {.XmlResolver = Nothing}
        Using r = XmlReader.Create(pad, New XmlReaderSettings With {
                         .DtdProcessing = DtdProcessing.Prohibit, .XmlResolver = Nothing})
            doc.Load(r)
        End Using

        Dim ns As New XmlNamespaceManager(doc.NameTable)
        ns.AddNamespace("cbc", CbcNs)
        ns.AddNamespace("cac", CacNs)
        ns.AddNamespace("inv", "urn:oasis:names:specification:ubl:schema:xsd:Invoice-2") ' Namespace vis-a-vis sommige UBL creators

        ' All XPath queries below are relative to the root element, so only its direct children
        ' (or the given paths) are read.
        Dim wortel = doc.DocumentElement

        ' Kopteksten (vermindering wordt afzonderlijk onder de factuurlijnen gelezen).
        p.Factuurnummer = S(wortel.SelectSingleNode("cbc:ID", ns))
        ' A missing or unreadable IssueDate leaves Date.MinValue.
        p.Datum = Dat(wortel.SelectSingleNode("cbc:IssueDate", ns))
        ' BoekInAsync overwrites this with the header description after parsing.
        p.Omschrijving = S(wortel.SelectSingleNode("cbc:InvoiceTypeCode", ns))
        p.Lijnen = New List(Of ExactAankoopLijn)()
        ' Totals are reset here and recomputed after the lines are read.
        p.Excl = 0 : p.Incl = 0 : p.Btw = 0

        ' Betalingsvoorwaarden
        Dim betalingsvoorwaarden = If(wortel.SelectSingleNode("cac:PaymentTerms", ns), wortel.SelectSingleNode("inv:PaymentTerms", ns))
        ' The discount is set only when PaymentTerms exists; otherwise it keeps the object's
        ' current value. It ends up in disc_amount of the purchase.
        If betalingsvoorwaarden IsNot Nothing Then
            p.Korting = Dec(betalingsvoorwaarden.SelectSingleNode("cbc:Amount", ns), 0)
        End If

        ' Factuurlijnen
        Dim factuurlijnen = wortel.SelectNodes("cac:InvoiceLine", ns)
        ' The inv-prefixed lines are read only when no cac-prefixed line exists.
        If factuurlijnen.Count = 0 Then factuurlijnen = wortel.SelectNodes("inv:InvoiceLine", ns)
        For Each lijn As XmlNode In factuurlijnen
            ' Aantal
            Dim Aantal = Dec(lijn.SelectSingleNode("cbc:InvoicedQuantity", ns), 1)
            ' A missing quantity defaults to 1 and a zero quantity is forced to 1, so the division
            ' below never divides by zero.
            If Aantal = 0 Then Aantal = 1

            ' Stukprijs: LineExtensionAmount gedeeld door het aantal
            Dim excl = Dec(lijn.SelectSingleNode("cbc:LineExtensionAmount", ns), -1)
            Dim eh As Decimal
            ' -1 is the sentinel for a missing LineExtensionAmount; a negative line amount also
            ' takes the Price fallback.
            If excl >= 0 Then
                ' Excl 100 with quantity 4 gives 25, and with quantity 0.5 it gives 200.
                eh = excl / Aantal
            Else
                ' terugval: Price/PriceAmount, gedeeld door BaseQuantity (standaard 1).
                Dim prijs = Dec(lijn.SelectSingleNode("cac:Price/cbc:PriceAmount", ns),
                                 Dec(lijn.SelectSingleNode("inv:Price/cbc:PriceAmount", ns), 0))
                ' Example: PriceAmount 10 per BaseQuantity 5 with quantity 3 gives unit price 2
                ' and line total 6.
                Dim basisAantal = Dec(lijn.SelectSingleNode("cac:Price/cbc:BaseQuantity", ns),
                                 Dec(lijn.SelectSingleNode("inv:Price/cbc:BaseQuantity", ns), 1))
                ' A zero base quantity is treated as 1 to avoid dividing by zero.
                If basisAantal = 0 Then basisAantal = 1
                eh = prijs / basisAantal
                excl = eh * Aantal
            End If

            ' Btw op lijnniveau (Ubl gebruikt héél vaak lijnniveau btw)
            Dim btwBedrag = Dec(lijn.SelectSingleNode("cac:TaxTotal/cbc:TaxAmount", ns),
                                Dec(lijn.SelectSingleNode("inv:TaxTotal/cbc:TaxAmount", ns), 0))
            ' The rate is derived from amounts, because the line's percent element is not read:
            ' excl 200 with tax 42 gives 21 and code 5. A zero line total gives 0 and code 1.
            Dim btwPct As Integer = If(excl <> 0, Convert.ToInt32(Math.Round(btwBedrag / excl * 100, 0)), 0)

            ' Omschrijving: Item/Name, dan Item/Description.
            Dim titel = If(lijn.SelectSingleNode("cac:Item/cbc:Name", ns), lijn.SelectSingleNode("cac:Item/cbc:Description", ns))
            ' Precedence is cac Name, cac Description, inv Name, then inv Description; with none
            ' of them the description becomes "".
            If titel Is Nothing Then titel = lijn.SelectSingleNode("inv:Item/cbc:Name", ns)
            If titel Is Nothing Then titel = lijn.SelectSingleNode("inv:Item/cbc:Description", ns)

            ' The same unit price fills the unit, cost and order price; BtwCode comes from the
            ' rate derived above.
            p.Lijnen.Add(New ExactAankoopLijn With {
                .Omschrijving = If(titel IsNot Nothing, titel.InnerText, ""),
                .Aantal = Aantal, .Eenheidsprijs = eh, .Kostprijs = eh, .Bestelprijs = eh,
                .BtwBedrag = btwBedrag, .BtwCode = BtwCode(btwPct)})
        Next

        ' Totalen (ze gelden voor de eigenlijke factuur-lijnen).

        Dim totalen = If(wortel.SelectSingleNode("cac:LegalMonetaryTotal", ns), wortel.SelectSingleNode("inv:LegalMonetaryTotal", ns))
        If totalen IsNot Nothing Then
            ' Unit price times quantity equals LineExtensionAmount whenever that element was
            ' present.
            p.Excl = Dec(totalen.SelectSingleNode("cbc:TaxExclusiveAmount", ns), p.Lijnen.Sum(Function(x) x.Eenheidsprijs * x.Aantal)) ' TotalExclBtw
            p.Incl = Dec(totalen.SelectSingleNode("cbc:TaxInclusiveAmount", ns), p.Excl + p.Lijnen.Sum(Function(x) x.BtwBedrag)) ' TotalInclBtw
            ' Tax is always incl minus excl here, not the sum of the line tax amounts.
            p.Btw = p.Incl - p.Excl
        Else
            ' Without a monetary total block, all three totals come from the lines.
            p.Excl = p.Lijnen.Sum(Function(x) x.Eenheidsprijs * x.Aantal)
            p.Btw = p.Lijnen.Sum(Function(x) x.BtwBedrag)
            p.Incl = p.Excl + p.Btw
        End If

        ' Vermindering (percentage onbekend, enkel bedrag).
        Dim verm = wortel.SelectNodes("cac:AllowanceCharge", ns)
        ' The inv-prefixed allowances are read only when no cac-prefixed one exists.
        If verm.Count = 0 Then verm = wortel.SelectNodes("inv:AllowanceCharge", ns)
        For Each v As XmlNode In verm
            Dim bedrag As Decimal = Dec(v.SelectSingleNode("cbc:Amount", ns), 0)
            ' Only a true ChargeIndicator keeps the amount positive; Amount 10 with "false" or no
            ' indicator becomes a line of -10.
            If Not Waar(v.SelectSingleNode("cbc:ChargeIndicator", ns)) Then bedrag = -bedrag
            ' The percent is rounded to an integer before BtwCode maps it, so 21.0 gives code 5.
            Dim pct = Convert.ToInt32(Dec(v.SelectSingleNode("cac:TaxCategory/cbc:Percent", ns),
                                          Dec(v.SelectSingleNode("inv:TaxCategory/cbc:Percent", ns), 0)))
            ' Allowance lines set only the unit price; cost price, order price and tax amount keep
            ' their defaults.
            p.Lijnen.Add(New ExactAankoopLijn With {
                .Omschrijving = S(v.SelectSingleNode("cbc:AllowanceChargeReason", ns)), .Aantal = 1,
                .Eenheidsprijs = bedrag, .BtwCode = BtwCode(pct)})
        Next

        ' BoekInAsync replaces this with the type derived from the header line.
        p.Soort = 1 ' AAN

        ' Betaalgegevens
        Dim rekening As XmlNode = If(wortel.SelectSingleNode("cac:PaymentMeans/cac:PayeeFinancialAccount", ns),
                                     wortel.SelectSingleNode("inv:PaymentMeans/cac:PayeeFinancialAccount", ns))
        ' This alternative location is checked only with the cac prefix.
        If rekening Is Nothing Then rekening = wortel.SelectSingleNode("cac:CreditorFinancialAccount", ns) ' alternatieve locatie
        ' The account id is appended to any existing Betaalinfo, then a space and the BIC; a
        ' missing BIC leaves a trailing space.
        If rekening IsNot Nothing Then
            p.Betaalinfo += S(rekening.SelectSingleNode("cbc:ID", ns)) ' Rekening/betaalcode
            p.Betaalinfo += " " & S(rekening.SelectSingleNode("cac:FinancialInstitutionBranch/cac:FinancialInstitution/cbc:ID", ns)) ' BIC
        End If

        ' Fallback order is PaymentMeans/InstructionNote (cac, then inv), then PaymentTerms/Note,
        ' then PaymentNote.
        Dim mededeling As XmlNode = If(wortel.SelectSingleNode("cac:PaymentMeans/cbc:InstructionNote", ns),
                                       wortel.SelectSingleNode("inv:PaymentMeans/cbc:InstructionNote", ns)) ' OGM komt terecht als mededeling van bevel
        If mededeling Is Nothing Then mededeling = wortel.SelectSingleNode("cac:PaymentTerms/cbc:Note", ns)
        If mededeling Is Nothing Then mededeling = wortel.SelectSingleNode("cbc:PaymentNote", ns)
        ' Stored untrimmed; MaakAankoopAsync keeps its first 50 characters.
        If mededeling IsNot Nothing Then p.Ogm = mededeling.InnerText
    End Sub

    ''' <summary>Aankoopfactuur uit de Exact-boekingslijnen zelf afleiden (voor boekstukken zonder UBL): één lijn per kostenregel (rekening 6…), totaal uit rekening 440000, btw uit 494000 of regels met een btw-bedrag.</summary>
    Public Shared Function UitRegels(b As ExactBoekstuk) As ExactAankoopFactuur
        ' Expects at least one line; BoekInAsync returns early on an empty list before it gets
        ' here.
        Dim kop = b.Regels(0) ' kopregel
        ' Cost lines are those of kind 30 with a non-zero amount on an account starting with "6".
        Dim kosten = b.Regels.Where(Function(r) r.Soort = 30 AndAlso r.Bedrag.GetValueOrDefault() <> 0 AndAlso
                                                r.Rekening IsNot Nothing AndAlso r.Rekening.StartsWith("6")).ToList()
        ' Only the first line on this account counts; its absolute amount becomes the incl total.
        Dim leverancier = b.Regels.FirstOrDefault(Function(r) r.Rekening = "440000") ' crediteuren leveranciers
        ' A line counts as a tax line when it is on 494000 or carries any tax amount, so a cost
        ' line with a tax amount is included too.
        Dim btw = b.Regels.Where(Function(r) r.Rekening = "494000" OrElse r.BtwBedrag IsNot Nothing).ToList()

        Dim p As New ExactAankoopFactuur With {
            .Factuurnummer = If(kop.UwRef, ""), .Datum = kop.Datum.GetValueOrDefault(Date.MinValue), .Omschrijving = kop.Omschrijving,
            .Betaalreferentie = kop.Betaalreferentie, .Soort = 1}

        For Each r In kosten
            ' Signs are dropped; credit notes are told apart by Soort in BoekInAsync, not by
            ' negative amounts.
            Dim bedrag = Math.Abs(r.Bedrag.GetValueOrDefault())
            Dim btwBedrag = Math.Abs(r.BtwBedrag.GetValueOrDefault())
            ' The percentage is read as a fraction: 0.21 gives 21 and code 5, 0.06 gives 6 and
            ' code 2.
            Dim pct As Integer = If(r.BtwPercentage.HasValue, CInt(r.BtwPercentage.Value * 100), 0)
            ' Aantal 1: het bedrag is een totaalprijs
            p.Lijnen.Add(New ExactAankoopLijn With {
                .Omschrijving = If(String.IsNullOrWhiteSpace(r.Omschrijving), r.RekeningOmschrijving, r.Omschrijving),
                .Aantal = 1D, .Eenheidsprijs = bedrag, .Kostprijs = bedrag, .Bestelprijs = bedrag,
                .BtwBedrag = btwBedrag, .BtwCode = BtwCode(pct)})
        Next
        ' Example: a 440000 line of -121 and tax of 21 give incl 121, btw 21 and excl 100. Without
        ' that line, incl is the sum of each line's amount plus its tax.
        p.Btw = btw.Sum(Function(r) Math.Abs(r.BtwBedrag.GetValueOrDefault()))
        p.Incl = If(leverancier IsNot Nothing, Math.Abs(leverancier.Bedrag.GetValueOrDefault()), p.Lijnen.Sum(Function(l) l.Eenheidsprijs + l.BtwBedrag))
        p.Excl = p.Incl - p.Btw

        Return p
    End Function

    ''' <summary>Enkel de numerieke tekens van een btw-nummer behouden, zonder punten.</summary>
    Public Shared Function FilterNumeriek(vat As String) As String
        ' Upper-cases, keeps only NumeriekeTekens and removes dots: "BE 0123.456.789" gives
        ' "0123456789", while a comma stays in the result.
        Return New String(If(vat, "").ToUpperInvariant().
                Where(Function(c) NumeriekeTekens.IndexOf(c) >= 0).ToArray()).Replace(".", "")
    End Function

    ''' <summary>
    ''' Turns an empty string into Nothing so the insert writes NULL instead of "".
    ''' </summary>
    Private Shared Function NullIfLeeg(waarde As String) As String
        Return If(String.IsNullOrEmpty(waarde), Nothing, waarde)
    End Function

    ''' <summary>Eén Exact-boekstuk als één aankoopfactuur in Taltenix boeken, alles in één db-transactie. Met UBL: bestellijnen uit de UBL; zonder UBL: één boekingslijn. Bestaat de factuur al voor deze leverancier, dan wordt niets geboekt.</summary>
    Public Async Function BoekInAsync(b As ExactBoekstuk, map As String, opties As ExactAankoopOpties, annuleer As Threading.CancellationToken) As Task(Of BoekhoudResultaat)
        ' Ok stays False on every early return; only the successful path sets it.
        Dim uit As New BoekhoudResultaat With {.Sleutel = b.Boekstuk, .Soort = BoekhoudingSoort.AAN}
        ' An empty document makes no database call.
        If b.Regels.Count = 0 Then uit.Melding = "Geen boekingslijnen voor dit boekstuk in Exact." : Return uit
        Dim kop = b.Regels(0)

        ' Bestanden in de tijdelijke map (niet verplicht)
        Dim tijdelijk = Path.Combine(map, "temp")
        ' The UBL is looked up in the temp subfolder by the document's number, and only when the
        ' document has a Document part.
        Dim ubl = If(b.Document Is Nothing, "", ZoekBestand(tijdelijk, b.Document.Boekstuk, ".xml"))
        If b.Leverancier Is Nothing Then uit.Melding = "Leverancier niet gevonden in Exact voor dit boekstuk: overgeslagen." : Return uit
        Dim leverancier = b.Leverancier
        ' Header kind 31 gives type 2 and result kind CRE; any other kind gives type 1 and AAN.
        Dim aankoopsoort As Integer = If(kop.Soort = 31, 2, 1) ' creditnota als kop=31, anders aankoopfactuur 1.
        uit.Soort = If(aankoopsoort = 2, BoekhoudingSoort.CRE, BoekhoudingSoort.AAN)

        ' Aankoopfactuur
        Dim metUbl = ubl <> ""
        Dim p As ExactAankoopFactuur
        ' Whether a UBL was found decides both the data source and the kind of lines inserted
        ' later: order lines or one account line.
        If metUbl Then
            p = New ExactAankoopFactuur()
            LeesUbl(ubl, p)
        Else
            p = UitRegels(b)
        End If
        ' Overrides the type set by LeesUbl or UitRegels.
        p.Soort = aankoopsoort
        ' The header description replaces whatever LeesUbl or UitRegels set. Ref gets the same
        ' text, and ZalsaraAsync uses it as an order id.
        p.Omschrijving = kop.Omschrijving
        p.Ref = kop.Omschrijving

        ' Leveranciersdata noodzakelijk bij aankoopfactuur (naam of btw)
        If String.IsNullOrWhiteSpace(leverancier.Naam) AndAlso String.IsNullOrWhiteSpace(leverancier.Btw) Then _
            uit.Melding = "Supplier info ontbreekt (geen naam en geen btw-nummer in Exact).": Return uit

        ' The PDF is optional; when it is missing, scanned_invoice_loc is left untouched.
        Dim pdf = If(b.Document Is Nothing, "", ZoekBestand(tijdelijk, b.Document.Boekstuk, ".pdf"))

        ' Stays Nothing until the transaction reaches JournaalAsync; after commit it names the
        ' file copies.
        Dim bestandsnr As String = Nothing ' journaalnummer, ook de naam van de kopieën
        Dim meldingen As New List(Of String)()

        ' If an exception escapes before Commit, disposing the uncommitted transaction rolls back
        ' every insert, including a newly created supplier.
        Using verbinding = Await _db.OpenAsync(annuleer),
              tx = verbinding.BeginTransaction(IsolationLevel.ReadCommitted)

            ' The supplier is resolved first because the duplicate check keys on its id. Without a
            ' usable VAT number the id is 0, so all such invoices share supplier 0 in the check.
            Dim leveranciersnummer = Await LeverancierAsync(verbinding, tx, leverancier, meldingen)
            ' The duplicate key is invoice number, supplier and type, so the same number can be
            ' booked once as invoice and once as credit note.
            If (Await verbinding.ExecuteScalarAsync(Of Integer)(
                "SELECT COUNT(*) FROM TALTENIX.purchase WHERE invoice_id = @nr AND supplier_id = @lev AND [type] = @soort",
                New With {.nr = p.Factuurnummer, .lev = leveranciersnummer, .soort = p.Soort}, tx)) > 0 Then
                ' The rollback also discards a supplier created for this document.
                tx.Rollback() : uit.Melding = $"Factuur {p.Factuurnummer} voor supplier {leverancier.Naam} bestaat al." : Return uit
            End If

            ' The journal number is taken before the purchase insert, because that insert writes
            ' it to acc_journal.
            bestandsnr = Await JournaalAsync(verbinding, tx, b.Regels(0), opties.Prefix)
            Dim aankoopId = Await MaakAankoopAsync(verbinding, tx, p, leveranciersnummer, bestandsnr)

            ' Met UBL één bestellijn per factuurlijn, anders één boekingslijn op rekening 600000.
            If metUbl Then
                ' Includes the allowance lines LeesUbl appended, each as its own order line.
                For Each l In p.Lijnen
                    Await BestellijnAsync(verbinding, tx, aankoopId, l)
                Next
            Else
                ' The excl total is booked as debit for type 1 and as credit for type 2: a credit
                ' note with excl 100 gives credit 100 and debit 0. The full tax goes with VAT code
                ' 1.
                Await verbinding.ExecuteAsync("
INSERT INTO TALTENIX.purchase_account_line (account, art_type, credit, debet, descr, purchase_id, seq_nr, ts_crea, ts_modif, type, user_crea, user_modif, vat_amount, vat_code)
VALUES (N'600000', 1, @credit, @debet, @descr, @id, 1, GETDATE(), GETDATE(), 1, @wie, @wie, @btw, @code)",
                    New With {.credit = If(p.Soort = 2, p.Excl, 0D), .debet = If(p.Soort = 1, p.Excl, 0D),
                              .descr = If(Left(p.Omschrijving, 50), ""), .id = aankoopId, .wie = _wie, .btw = p.Btw, .code = 1}, tx)
            End If

            ' Bestandslocaties op de aankoop
            Await verbinding.ExecuteAsync(
                  "UPDATE TALTENIX.purchase SET ubl_loc = @ubl WHERE id = @id", New With {.ubl = Left(ubl, 255), .id = aankoopId}, tx)
            ' ubl_loc is always written, as "" when there is no UBL; the scan location is set only
            ' when a PDF was found.
            If pdf <> "" Then Await verbinding.ExecuteAsync(
                  "UPDATE TALTENIX.purchase SET scanned_invoice_loc = @pdf WHERE id = @id", New With {.pdf = Left(pdf, 255), .id = aankoopId}, tx)

            ' Optionele post-checks (volgordelijk: Zalsara, bestelbon)
            If opties.HoofdDivisie = "1131720" Then Await ZalsaraAsync(verbinding, tx, aankoopId, p.Ref, opties.Goedkeurder2)
            ' Runs after ZalsaraAsync; both write customer, dossier, workdoc and approve_name1, so
            ' the order-form link takes precedence when both apply.
            If opties.BestelbonKoppelen OrElse opties.HoofdDivisie = "1010889" Then
                ' Bestelbon zoeken
                Dim bon = ExactAankopen.ZoekBestelbon(b)
                ' The returned text is added as a message whether or not the order form was found.
                If bon <> "" Then meldingen.Add(Await KoppelBestelbonAsync(verbinding, tx, aankoopId, bon))
            End If
            ' Everything after this runs outside the transaction and cannot undo the booking.
            tx.Commit()
        End Using

        ' Alle volgende stappen zijn non-fatal, de aankoopfactuur staat vast.
        For Each kopie In {(ubl, ".xml"), (pdf, ".pdf")}
            ' Copies go to the main folder as journal number plus extension, overwriting an
            ' existing file. Only the listed I/O-type exceptions become messages; any other
            ' exception still escapes after the commit.
            If kopie.Item1 <> "" Then
                Try
                    File.Copy(kopie.Item1, Path.Combine(map, bestandsnr & kopie.Item2), True)
                Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is NotSupportedException
                    meldingen.Add($"kopie {bestandsnr}{kopie.Item2} niet gelukt: {ex.Message}")
                End Try
            End If
        Next

        ' Reached only after a commit, so Ok and the journal number describe a stored purchase.
        uit.Ok = True
        uit.ExternId = bestandsnr
        uit.Melding = $"Aankoop {bestandsnr} ({If(metUbl, "UBL, " & p.Lijnen.Count & " lijnen", "zonder UBL, één boekingslijn")})" & If(meldingen.Count > 0, "; " & String.Join("; ", meldingen), "")
        ' Amounts use invariant culture with two decimals: 1234.5 appears as "1234.50".
        uit.Inhoud = $"Boekstuk {kop.Boekstuknummer} ({b.Administratie}), factuur {p.Factuurnummer}, excl. {p.Excl.ToString("0.00", Globalization.CultureInfo.InvariantCulture)}, btw {p.Btw.ToString("0.00", Globalization.CultureInfo.InvariantCulture)}, incl. {p.Incl.ToString("0.00", Globalization.CultureInfo.InvariantCulture)}" & If(metUbl, $", UBL {Path.GetFileName(ubl)}", "") & If(pdf <> "", $", PDF {Path.GetFileName(pdf)}", "")

        Return uit
    End Function


    '''<summary>Journaalnummer: het Exact-boekstuknummer, of het volgende nummer voor het opgegeven prefix.</summary>
    Public Shared Async Function JournaalAsync(conn As SqlConnection, tx As SqlTransaction, tr As ExactRegel, prefix As String) As Task(Of String)
        ' With a blank prefix the document number from the header line is used as is, without any
        ' database lookup.
        If String.IsNullOrWhiteSpace(prefix) Then Return tr.Boekstuknummer
        Return Await VolgendePrefixAsync(conn, tx, prefix.Trim())
    End Function

    ''' <summary>Volgend journaalnummer voor het opgegeven prefix (prefix_volgnummer). Werd het prefix nog niet gebruikt, dan volgnummer 1.</summary>
    Public Shared Async Function VolgendePrefixAsync(conn As SqlConnection, tx As SqlTransaction, prefix As String) As Task(Of String)
        ' Enkel letters en cijfers van het prefix behouden.
        Dim kern = Regex.Replace(prefix, "[^A-Za-z0-9]", "")
        ' Only letters and digits are kept: "ab-" becomes "ab". When nothing remains, numbering
        ' falls back to the type-1 sequence.
        If kern = "" Then Return Await VolgendJournaalAsync(conn, tx)

        ' Hoogste reeds gebruikte volgnummer voor dit prefix opzoeken
        Dim huidig = Await conn.ExecuteScalarAsync(Of String)(
            "
SELECT TOP (1) acc_journal FROM TALTENIX.purchase WITH (UPDLOCK, HOLDLOCK)
WHERE acc_journal LIKE @patroon ESCAPE '\' ORDER BY LEN(acc_journal) DESC, acc_journal DESC", New With {.patroon = kern & "\_%"}, tx)

        ' With no earlier journal for this prefix, numbering starts at kern_1. The lookup sorts by
        ' length and then text so that "AB_10" ranks above "AB_9", and its locks make concurrent
        ' bookings with the same prefix wait until this transaction ends.
        If String.IsNullOrWhiteSpace(huidig) OrElse huidig = "0" Then _
               Return kern & "_1"

        ' Passes the text after the prefix and underscore to ExactJson.Cijfers; when that gives
        ' "41" for "AB_41", the result is "AB_42".
        Dim cijfers = ExactJson.Cijfers(huidig.Substring(Math.Min(huidig.Length, kern.Length + 1))) ' het volgnummer na '_'
        If cijfers = "" Then Return kern & "_1"
        Return kern & "_" & (Long.Parse(cijfers, Globalization.CultureInfo.InvariantCulture) + 1).ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Takes the text maximum of acc_journal over type-1 purchases, or "0" when there are none. Its
    ''' non-digit characters are kept in order and the number from ExactJson.Cijfers plus one is
    ''' appended; an empty digit result counts as 0.
    ''' </summary>
    Private Shared Async Function VolgendJournaalAsync(conn As SqlConnection, tx As SqlTransaction) As Task(Of String)
        Dim huidig = Await conn.ExecuteScalarAsync(Of String)(
            "SELECT ISNULL(MAX(acc_journal), N'0') FROM TALTENIX.purchase WITH (UPDLOCK, HOLDLOCK) WHERE [type] = 1", Nothing, tx)
        huidig = If(huidig, "0")
        Dim cijfers = ExactJson.Cijfers(huidig)
        Return New String(huidig.Where(Function(c) c < "0"c OrElse c > "9"c).ToArray()) & ((If(cijfers = "", 0L, Long.Parse(cijfers, Globalization.CultureInfo.InvariantCulture)) + 1).ToString(Globalization.CultureInfo.InvariantCulture))

    End Function

    ''' <summary>Leverancier op btw-nummer zoeken of aanmaken; 0 zonder bruikbaar btw-nummer.</summary>
    Private Async Function LeverancierAsync(conn As SqlConnection, tx As SqlTransaction, lev As ExactLeverancier, meldingen As List(Of String)) As Task(Of Integer)
        ' Without a VAT number no supplier is looked up or created, and 0 is returned.
        If String.IsNullOrEmpty(lev.Btw) Then Return 0
        ' Enkel de cijfers van het btw-nummer vergelijken.
        Dim cijfers = New String(lev.Btw.Where(Function(c) Char.IsDigit(c)).ToArray())

        If cijfers = "" Then Return 0

        ' Each stored VAT number goes through FilterNumeriek before comparing; the rows are
        ' ordered by id, so the lowest matching id wins.
        For Each leverancier In Await conn.QueryAsync(Of (Id As Integer, BtwNummer As String))(
                    "SELECT id, vat FROM TALTENIX.relation WHERE ISNULL(tp_supplier, 0) <> 0 AND vat IS NOT NULL ORDER BY id", Nothing, tx)
            If FilterNumeriek(leverancier.BtwNummer) = cijfers Then Return leverancier.Id
        Next

        ' Niet gevonden: nieuwe leverancier aanmaken (1 = België, 2 = buitenland)
        Dim land As Integer = If(String.IsNullOrWhiteSpace(lev.Land), 1, If({"BELGIUM", "BELGIE", "BELGIQUE", "BE"}.Contains(lev.Land.Trim().ToUpperInvariant()), 1, 2))
        Dim website As String = ""
        ' website starts empty, so for country 1 it becomes "BE" and otherwise stays ""; it is
        ' passed as the zipcode parameter.
        If land = 1 AndAlso Not website.StartsWith("BE") Then website = "BE" & website
        ' The new id is MAX+1 with UPDLOCK/HOLDLOCK held until the transaction ends. Text fields
        ' are cut to their column widths, and empty values become NULL through NullIfLeeg.
        Dim nieuwId = Await conn.ExecuteScalarAsync(Of Integer)("
DECLARE @id int = (SELECT ISNULL(MAX(id), 0) + 1 FROM TALTENIX.relation WITH (UPDLOCK, HOLDLOCK));
INSERT INTO TALTENIX.relation
(archive, bank1, bank2, bic1, cash_discount, chemistry_allowance, chemistry_allowance_amount, city, country, credit_restriction,
 currency, date, distance, email, fl_approved, fl_blocked, fl_chemistry_allowance, fl_credit_restriction, fl_outlook, fl_has_pricing,
 fl_noinvoicepdf, fl_noinvoiceubl, franco_supp_amount, iban1, id, internet, language, language_subcontract, mobile, name,
 payment_term, payment_term_supplier, price_type, pricing_salesestimate_id, reduction_group, ref, ref_supp, remark, street, tel1,
 title, tp_customer, tp_followup, tp_invoice_address, tp_other, tp_subcontract, tp_supplier, ts_crea, ts_modif, user_crea,
 user_modif, vat, vat_code, vat_code_supplier, vat_type, ventcode, zipcode, zipcode_extension)
VALUES
(0, 0, 0, '', 0, 0, 0, @city, @land, 0,
 1, GETDATE(), 0, @mail, 1, 0, 0, 0, 1, 0,
 0, 0, 0, '', @id, 0, 1, 1, '', @naam,
 4, 0, 1, 0, 0, '', NULL, '', @straat, '',
 0, 0, 0, 0, 0, 0, 1, GETDATE(), GETDATE(), @wie,
 @wie, @vat, 1, 5, @btwtype, @vent, @zip, '');
SELECT @id;",
        New With {.city = Left(NullIfLeeg(lev.Gemeente), 35), .land = land, .mail = Left(NullIfLeeg(lev.Email), 50),
                  .naam = Left(NullIfLeeg(lev.Naam), 100), .straat = Left(NullIfLeeg(lev.Adres1), 255), .wie = _wie,
                  .vat = Left(lev.Btw, 20), .btwtype = If(land = 1, 2, 5), .vent = If(land = 1, 1, 51), .zip = Left(website, 15)}, tx)
        ' The new id is reported in the result message.
        meldingen.Add($"nieuwe leverancier {nieuwId}")
        Return nieuwId
    End Function

    ''' <summary>Aankoop aanmaken, met de omschrijving in TALTENIX.txt; geeft het nieuwe id.</summary>
    Private Async Function MaakAankoopAsync(conn As SqlConnection, tx As SqlTransaction, p As ExactAankoopFactuur, levId As Integer, journaal As String) As Task(Of Integer)

        ' The description goes into its own txt row with a MAX+1 id, or a fixed placeholder when
        ' it is blank; that id is stored in purchase.remark.
        Dim txt As Integer = Await conn.ExecuteScalarAsync(Of Integer)("
DECLARE @t int = (SELECT ISNULL(MAX(txt_id), 0) + 1 FROM TALTENIX.txt WITH (UPDLOCK, HOLDLOCK));
INSERT INTO TALTENIX.txt (txt, txt_id) VALUES (@txt, @t);
SELECT @t;",
        New With {.txt = If(String.IsNullOrWhiteSpace(p.Omschrijving), "No description provided.", p.Omschrijving)}, tx)

        ' Nothing for a Date is Date.MinValue, so an invoice without a parsed date is dated today.
        Dim datum As Date = If(p.Datum <> Nothing, p.Datum.Date, Date.Today)
        ' The supplier's name, address and VAT are copied from relation at insert time. For
        ' supplier 0 without a matching relation row these subqueries yield NULL. The incl total
        ' fills the order price, balance, amount to pay and the booking totals.
        Return Await conn.ExecuteScalarAsync(Of Integer)("
DECLARE @id int = (SELECT ISNULL(MAX(id), 0) + 1 FROM TALTENIX.purchase WITH (UPDLOCK, HOLDLOCK));
INSERT INTO TALTENIX.purchase (acc_dossier_id, account_central, approve_name1, approve_name2, approve_name3,
    fl_has_attachments, fl_manual_booking, fl_transfered, remark1, remark2, workdoc_id, workdoc_remark,
    approve_remark1, approve_remark2, approve_remark3, approve1, approve2, approve3, dossier_id,
    acc_journal, acc_ledger, cur, currencies, customer_id,
    date_end, date_expiration, date_transcript, disc_amount,
    fl_active, fl_approve_accountancy, fl_approve_payment, fl_deduction_obligation,
    fl_finished, fl_paid, fl_transfered_accountancy, fl_project_manager, ic_vat, id,
    invoice_book_date, invoice_date, invoice_id,
    mc_vat, mvh, non_recup, not_submitted, ogm, order_price, order_price_paid, order_price_saldo, order_to_pay,
    payment_discount, payment_ref, payment_remark, project_id, project_name,
    rate, ref, remark, resource_1, resource_2, scanned_invoice_loc, status, supplier_id, supplier_name,
    supplier_country, supplier_city, supplier_title,
    supplier_ref, supplier_street, supplier_vat, supplier_zipcode, surplus_to_stock,
    total_price_excl, total_price_incl, total_purchase, total_to_book, transcript_amount, ts_crea, ts_modif,
    type, user_crea, user_modif, vat_amount, vat_code, vat_type)
VALUES ('', '', '', '', '',
    0, 0, 0, '', '', '', '',
    '', '', '', 0, 0, 0, '',
    @journaal, N'AAN', 1, 0, 0,
    @datum, @datum, @datum, @korting,
    1, 0, 0, 0,
    1, 0, 0, 0, 0, @id,
    @datum, @datum, @nummer,
    0, @excl, 0, 0, LEFT(@ogm, 50), @incl, 0, @incl, @incl,
    0, LEFT(@betaalref, 50), LEFT(@betaalinfo, 100), '', '',
    0, @ref, @txt, '', '', '', 0, @lev,
    (SELECT name FROM TALTENIX.relation WHERE id = @lev),
    (SELECT country FROM TALTENIX.relation WHERE id = @lev),
    (SELECT city FROM TALTENIX.relation WHERE id = @lev),
    (SELECT title FROM TALTENIX.relation WHERE id = @lev),
    (SELECT ref_supp FROM TALTENIX.relation WHERE id = @lev),
    (SELECT street FROM TALTENIX.relation WHERE id = @lev),
    (SELECT vat FROM TALTENIX.relation WHERE id = @lev),
    (SELECT zipcode FROM TALTENIX.relation WHERE id = @lev), 0,
    @excl, @incl, @incl, @incl, @incl, GETDATE(), GETDATE(),
    @soort, @wie, @wie, @btw, 1, 2);
SELECT @id;",
        New With {.journaal = Left(journaal, 50), .datum = datum,
                  .korting = p.Korting, .nummer = Left(If(p.Factuurnummer, ""), 50),
                  .excl = p.Excl, .incl = p.Incl, .ogm = If(p.Ogm, ""), .betaalref = If(p.Betaalreferentie, ""),
                  .betaalinfo = If(p.Betaalinfo, ""), .ref = Left(If(p.Ref, ""), 50),
                  .txt = txt, .lev = levId, .soort = p.Soort, .wie = _wie, .btw = p.Btw}, tx)
    End Function

    ''' <summary>Bestellijn aan de aankoop toevoegen.</summary>
    Private Async Function BestellijnAsync(conn As SqlConnection, tx As SqlTransaction, aankoopId As Integer, l As ExactAankoopLijn) As Task
        ' Amounts are sent as decimal(18,2) parameters, and the client clock supplies the delivery
        ' date.
        Dim param As New DynamicParameters()
        param.Add("id", aankoopId)
        param.Add("levering", Date.Now)
        ' An empty description becomes NULL; otherwise its first 50 characters are used.
        param.Add("descr", If(String.IsNullOrEmpty(l.Omschrijving), CObj(Nothing), Left(l.Omschrijving, 50)), DbType.String)
        param.Add("wie", _wie)
        param.Add("code", l.BtwCode)
        param.Add("kost", l.Kostprijs, DbType.Decimal, precision:=18, scale:=2)
        param.Add("bestel", l.Bestelprijs, DbType.Decimal, precision:=18, scale:=2)
        param.Add("aantal", l.Aantal, DbType.Decimal, precision:=18, scale:=2)
        param.Add("prijs", l.Eenheidsprijs, DbType.Decimal, precision:=18, scale:=2)

        ' seq_nr is the purchase's current maximum plus one, so lines are numbered 1, 2, 3 in the
        ' order of p.Lijnen. The quantity also fills the current-delivery and to-book quantities.
        Await conn.ExecuteAsync("
INSERT INTO TALTENIX.purchase_order_line
(art_id, art_type, auvibel, backorder, bebat, call_id, catalog_price,
 costprice, delivery_date, descr, difference, discount, estimate_seq_nr, invoice, location_id,
 measuring_type, order_seq_nr, ordered, orderprice, position, price_type, project_id, project_stage, purchase_id, quantity,
 quantity_current_delivery, quantity_delivered, quantity_last_delivery, quantity_surplus, quantity_to_book,
 recupel, recupel_excl, reduction_group, ref_supplier, seq_nr, st_sales_price, transfer_id, transfer_type,
 ts_crea, ts_modif, type, unit, unit_price, user_crea, user_modif, validation_type, vat_code, vat_type, weight)
VALUES
(0, 1, 0, 0, 0, NULL, 0,
 @kost, @levering, @descr, 0, 0, 0, NULL, 0,
 0, 0, 0, @bestel, N'0', 0, N'', 0, @id, @aantal,
 @aantal, 0, 0, 0, @aantal,
 N'0.00', 0, 0, N'', ISNULL((SELECT MAX(seq_nr) FROM TALTENIX.purchase_order_line WHERE purchase_id = @id), 0) + 1, 0, N'0', 0,
 GETDATE(), GETDATE(), 1, N'STUK', @prijs, @wie, @wie, 0, @code, 2, 0)", param, tx)
    End Function

    ''' <summary>Tweede goedkeurder zetten; verwijst de referentie naar een bestelbon (BB…), dan project-, klant- en dossiergegevens daarvan overnemen.</summary>
    Private Shared Async Function ZalsaraAsync(conn As SqlConnection, tx As SqlTransaction, id As Integer, ref As String, goedkeurder2 As String) As Task
        ' The second approver is set unconditionally, even when the reference is not an order
        ' form.
        Await conn.ExecuteAsync("UPDATE TALTENIX.purchase SET approve_name2 = @ap2 WHERE id = @id",
                                New With {.ap2 = Left(If(goedkeurder2, ""), 50), .id = id}, tx)

        ' Only a reference starting with "BB" that contains no space after trimming is looked up,
        ' by exact id.
        If ref Is Nothing OrElse Not ref.StartsWith("BB") OrElse ref.Trim().Contains(" ") Then Return

        ' When no order row matches, the default tuple has all fields Nothing, and the updates
        ' below still run with empty strings and customer 0.
        Dim lezen = Await conn.QueryFirstOrDefaultAsync(Of (Project As String, Werkdocument As String, Klant As Integer?, Dossier As String,
            Afdeling As String))("SELECT project_id, workdoc_id, customer_id, dossier_id, resource_1 FROM TALTENIX.[order] WHERE id = @bbn", New With {.bbn = ref}, tx)

        Dim lezenPrj = If(lezen.Project, "")
        ' A workdoc id of "0" is treated as no workdoc.
        Dim lezenWerkdoc = If(lezen.Werkdocument Is Nothing OrElse lezen.Werkdocument = "0", "", lezen.Werkdocument)
        Dim waarden = New With {.pid = lezenPrj, .cid = lezen.Klant.GetValueOrDefault(),
            .did = If(lezen.Dossier, ""), .wid = lezenWerkdoc, .mw1 = If(lezen.Afdeling, ""), .id = id}

        ' Met project ook project_id en project_name invullen.
        If lezenPrj.Length > 0 Then
            ' With a project, project_name is also filled from the project table; without one, the
            ' existing project fields are kept.
            Await conn.ExecuteAsync("UPDATE TALTENIX.purchase SET project_id = @pid, project_name = (SELECT descr FROM TALTENIX.project WHERE id = @pid),
customer_id = @cid, dossier_id = @did, workdoc_id = @wid, approve_name1 = @mw1 WHERE id = @id",
               waarden, tx)
        Else
            Await conn.ExecuteAsync("UPDATE TALTENIX.purchase SET customer_id = @cid, dossier_id = @did, workdoc_id = @wid, approve_name1 = @mw1 WHERE id = @id",
               waarden, tx)
        End If
    End Function

    Private Shared Async Function KoppelBestelbonAsync(conn As SqlConnection, tx As SqlTransaction, id As Integer, bon As String) As Task(Of String)
        ' When the order form is missing, nothing is updated and only a message is returned.
        If Await conn.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM TALTENIX.[order] WHERE id = @bbn",
                                                                  New With {.bbn = bon}, tx) = 0 Then _
               Return $"bestelbon {bon} niet gevonden in Taltenix, aankoop niet gekoppeld"

        ' Aankoop en zijn lijnen aan de bestelbon koppelen
        Await conn.ExecuteAsync("
update p set
    remark1 = o.id,
    project_id = case when len(isnull(o.project_id, '')) > 0 then o.project_id else p.project_id end,
    project_name = case when len(isnull(o.project_id, '')) > 0 then isnull(pr.descr, o.project_name) else p.project_name end,
    customer_id = isnull(o.customer_id, 0),
    dossier_id = isnull(o.dossier_id, ''),
    workdoc_id = case when isnull(o.workdoc_id, '0') = '0' then '' else o.workdoc_id end,
    approve_name1 = left(isnull(o.resource_1, ''), 50)
from TALTENIX.purchase p
inner join TALTENIX.[order] o on o.id = @bbn
left join TALTENIX.project pr on pr.id = o.project_id
where p.id = @id;
update pl set pl.project_id = p.project_id from TALTENIX.purchase_account_line pl inner join TALTENIX.purchase p on p.id = pl.purchase_id where p.id = @id and len(p.project_id) > 0;
update pl set pl.project_id = p.project_id from TALTENIX.purchase_order_line pl inner join TALTENIX.purchase p on p.id = pl.purchase_id where p.id = @id and len(p.project_id) > 0;",
                               New With {.bbn = bon, .id = id}, tx)
        ' The order id is stored in remark1, and a non-empty project id is copied to the
        ' purchase's account lines and order lines.
        Return $"gekoppeld aan bestelbon {bon}"
    End Function

End Class
End Namespace
