' Moves accounting data between the TALTENIX tables and the Yuki web services, in both directions.
' For sales, VerkoopAsync reads each invoice or credit note with Dapper, checks it, and turns it
' into a SalesInvoice XML element, optionally with the PDF in base64. It splits the prepared
' elements into batches with no duplicate reference, sends each batch, and maps Yuki's answer back
' onto the results by list index. For purchases, AankopenAsync pages through Yuki transactions and
' MaakAankopen groups them per document; BinnenhalenAsync then fetches each document, and
' ZetInTaltenixAsync books supplier, purchase and one booking line in a retried transaction before
' writing the file. Every remote operation first authenticates for a session string, and error
' text passes through Uitleg so the access key never shows up in a message.
Imports System.Globalization
Imports System.IO
Imports System.Net.Http
Imports System.Numerics
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Boekhouding

Namespace Boekhouding

    ''' <summary>
    ''' Yuki: verkoopfacturen en creditnota's in één zending, met de PDF als dat gevraagd is; relaties en aankopen
    ''' (met de PDF) uit Yuki.
    ''' </summary>
    Public Class YukiStekker
        Inherits StekkerBasis

        ''' <summary>
        ''' User name written to user_crea and user_modif for imported rows; ZetInTaltenixAsync
        ''' falls back to it for an empty user and cuts any user name to 15 characters.
        ''' </summary>
        Public Const ImportGebruiker As String = "import"

        ' Een aankoop uit Yuki in TALTENIX.purchase.
        Private Const AankoopSql As String =
        "
INSERT INTO TALTENIX.purchase (
    acc_dossier_id, acc_journal, acc_ledger, approve_name1, approve_name2, approve_name3, approve_remark1, approve_remark2,
    approve_remark3, approve1, approve2, approve3,
    cur, currencies, customer_id,
    date_end, date_expiration, date_transcript, disc_amount, dossier_id,
    fl_active, fl_approve_accountancy, fl_approve_payment, fl_deduction_obligation,
    fl_finished, fl_has_attachments, fl_manual_booking, fl_paid, fl_transfered, fl_transfered_accountancy, fl_project_manager, ic_vat, id,
    invoice_book_date, invoice_date, invoice_id,
    mc_vat, mvh, non_recup, not_submitted, ogm, order_price, order_price_paid, order_price_saldo, order_to_pay,
    payment_discount, payment_ref, payment_remark, project_id, project_name,
    rate, ref, remark, remark1, remark2, resource_1, resource_2, scanned_invoice_loc, status, supplier_city, supplier_country, supplier_id, supplier_name,
    supplier_ref, supplier_street, supplier_title, supplier_vat, supplier_zipcode, surplus_to_stock,
    total_price_excl, total_price_incl, total_purchase, total_to_book, transcript_amount, ts_crea, ts_modif,
    type, ubl_loc, user_crea, user_modif, vat_amount, vat_code, vat_type, workdoc_id, workdoc_remark)
VALUES (
    '', @journaal, N'AAN', '', '', '', '', '', '', '', '', '', 1, 0, 0,
    @datum, @datum, @datum, 0, '',
    1, 0, 0, 0,
    1, 0, 0, 0, 0, 0, 0, 0, @id,
    @datum, @datum, @factuurnummer,
    0, @excl, 0, 0, '', @incl, 0, @incl, @incl,
    0, '', '', '', @projectnaam,
    0, '', @txtId, '', '', '', '', '', 0,
    (SELECT city FROM TALTENIX.relation WHERE id = @leverancier), (SELECT country FROM TALTENIX.relation WHERE id = @leverancier), @leverancier, @leveranciernaam,
    (SELECT ISNULL(ref_supp, '') FROM TALTENIX.relation WHERE id = @leverancier), (SELECT street FROM TALTENIX.relation WHERE id = @leverancier),
    (SELECT title FROM TALTENIX.relation WHERE id = @leverancier), (SELECT vat FROM TALTENIX.relation WHERE id = @leverancier),
    (SELECT zipcode FROM TALTENIX.relation WHERE id = @leverancier), 0,
    @excl, @incl, @incl, @incl, 0, GETDATE(), GETDATE(),
    @soort, '', @wie, @wie, @btw, @btwCode, 2, '', '')"

        ' Eén boekingslijn per aankoop, op rekening 600000.
        Private Const BoekingslijnSql As String =
        "
INSERT INTO TALTENIX.purchase_account_line (account, art_type, credit, debet, descr, purchase_id, seq_nr, ts_crea, ts_modif, type, user_crea, user_modif, vat_amount, vat_code)
VALUES (N'600000', 1, @credit, @debet, @descr, @id, 1, GETDATE(), GETDATE(), 1, @wie, @wie, @btw, @btwCode)"

        ' Een nieuwe leverancier uit Yuki.
        Private Const LeverancierSql As String =
        "
INSERT INTO TALTENIX.relation (
    archive, bank1, bank2, bic1, cash_discount,
    chemistry_allowance, chemistry_allowance_amount, city, country, credit_restriction,
    currency, date, distance, email, fl_approved,
    fl_blocked, fl_chemistry_allowance, fl_credit_restriction, fl_outlook, fl_has_pricing,
    fl_noinvoicepdf, fl_noinvoiceubl, franco_supp_amount, iban1, id,
    internet, language, language_subcontract, mobile, name,
    payment_term, payment_term_supplier, price_type, pricing_salesestimate_id, reduction_group,
    ref, ref_supp, remark, street, tel1,
    title, tp_customer, tp_followup, tp_invoice_address, tp_other,
    tp_subcontract, tp_supplier, ts_crea, ts_modif, user_crea,
    user_modif, vat, vat_code, vat_code_supplier, vat_type,
    ventcode, zipcode, zipcode_extension)
VALUES (
    0, 0, 0, '', 0,
    0, 0, @gemeente, @land, 0,
    1, GETDATE(), 0, NULL, 1,
    0, 0, 0, 1, 0,
    0, 0, 0, '', @id,
    0, 1, 1, '', @naam,
    4, 0, 1, 0, 0,
    '', NULL, '', @straat, '',
    0, 0, 0, 0, 0,
    0, 1, GETDATE(), GETDATE(), @wie,
    @wie, @btw, 1, 5, @btwType,
    @ventcode, @postcode, '')"

        ' De kop van een factuur of creditnota, met de klant.
        Private Const KopSql As String =
        "
SELECT i.id AS Id, i.type AS Soort, ISNULL(i.name, N'') AS Naam, i.[date] AS Datum, i.date_expiration AS Vervaldatum,
       i.vat_type AS BtwType, i.vat_code AS BtwCode, r.id AS RelatieId,
       ISNULL(r.name, N'') AS RelNaam, ISNULL(r.ref, N'') AS RelRef, ISNULL(r.vat, N'') AS RelBtw, ISNULL(r.tel1, N'') AS RelTel1,
       ISNULL(r.mobile, N'') AS RelGsm, r.country AS RelLand, ISNULL(r.city, N'') AS RelGemeente, ISNULL(r.street, N'') AS RelStraat,
       ISNULL(r.zipcode, N'') AS RelPostcode, ISNULL(r.internet, N'') AS RelInternet, ISNULL(r.account1, N'') AS RelRekening
FROM TALTENIX.invoice AS i
LEFT JOIN TALTENIX.relation AS r ON r.id = i.relation_id AND ISNULL(i.relation_id, 0) <> 0
WHERE i.id = @id AND i.type = @soort AND ISNULL(i.fl_active, 0) <> 0"

        ' De lijnen met een bedrag en een aantal.
        Private Const LijnSql As String =
        "
SELECT DISTINCT COALESCE(LEFT(NULLIF(account, ''), 6), '') AS Rekening, ISNULL(vat_code, 0) AS BtwCode, ISNULL(vat_type, 0) AS BtwType,
       ISNULL((ISNULL(unit_price, 0) + ISNULL(recupel_excl, 0) + ISNULL(auvibel, 0) + ISNULL(bebat, 0)), 0) AS Ehp,
       ISNULL(quantity, 0) AS Aantal, ISNULL(call_id, '') AS Oproep, CONVERT(varchar(max), ISNULL(descr, '')) AS Omschrijving, seq_nr AS Volgnummer
FROM TALTENIX.invoice_line
WHERE invoice_id = @id AND [type] = @soort
  AND (ISNULL((ISNULL(unit_price, 0) + ISNULL(recupel_excl, 0) + ISNULL(auvibel, 0) + ISNULL(bebat, 0)), 0) <> 0
  AND ISNULL(quantity, 0) <> 0)
ORDER BY seq_nr"

        Public Sub New(ByVal ctx As StekkerContext)
            MyBase.New(ctx)
        End Sub

        ''' <summary>
        ''' Built once per instance from the shared Info, so the settings list is fixed when the
        ''' instance is created.
        ''' </summary>
        Public Overrides ReadOnly Property Beschrijving As PakketBeschrijving = Info()

        ''' <summary>
        ''' Shared, so it can be called without a context. The field keys declared here are exactly
        ''' the keys that the properties and methods below read back through Ctx.Waarde and
        ''' Ctx.Geheim.
        ''' </summary>
        Public Shared Function Info() As PakketBeschrijving
            Dim b = New PakketBeschrijving With {
                .Soort = Boekhoudpakket.Yuki,
                .Naam = "Yuki",
                .Kan = Mogelijkheden.VerkoopAankopen,
                .Uitleg =
                    "Verkoopfacturen en creditnota's in één zending naar Yuki, met de PDF als je dat wil. " &
                    "Yuki maakt de klant zelf aan uit de factuur en herkent hem aan het klantnummer. Relaties: " &
                    "de contacten uit Yuki, met het Yuki-nummer (HID) als klantnummer volgens het formaat hieronder. " &
                    "Aankopen uit Yuki (met de PDF) komen in TALTENIX met één boekingslijn op 600000. " &
                    "Openstaande posten leest Yuki niet."
            }

            ' The defaults here have to match the fallbacks used elsewhere: "1" for yuki.pdf is
            ' the value VerkoopAsync tests for, and "K00000" is the fallback RelatiesAsync passes
            ' to Klantnummerpatroon. The access key is flagged Geheim, and Sleutel reads it
            ' through Ctx.Geheim rather than Ctx.Waarde.
            b.Velden = New List(Of PakketVeld) From {
                New PakketVeld With {.Sleutel = "yuki.accesskey", .Label = "Access key (webservice)", .Geheim = True,
                    .Uitleg = "In Yuki: Instellingen › Webservices (de sleutel van de gebruiker die de koppeling doet)."},
                New PakketVeld With {.Sleutel = "yuki.administratie", .Label = "Administratie-ID",
                    .Uitleg = "Het ID (GUID) van de administratie waarin de facturen geboekt worden. " &
                              "'Verbinding testen' zegt welke er zijn."},
                New PakketVeld With {.Sleutel = "yuki.domein", .Label = "Domein-ID",
                    .Uitleg = "Nodig voor relaties en aankopen. 'Verbinding testen' zegt welke domeinen er zijn."},
                New PakketVeld With {.Sleutel = "yuki.url", .Label = "Adres van Yuki", .Uitleg = "Leeg: https://api.yukiworks.be/."},
                New PakketVeld With {.Sleutel = "yuki.pdf", .Label = "De PDF van de factuur meesturen", .JaNee = True, .Standaard = "1"},
                New PakketVeld With {.Sleutel = "yuki.klantnummerformaat", .Label = "Klantnummerformaat",
                    .Standaard = "K00000",
                    .Uitleg = "Letters en nullen, bv. K00000: Yuki-nummer 123 wordt klantnummer K00123 (zoals de oude " &
                              "tool, FormatCustNr)."}
            }
            ' Appends the shared account fields that LeesRekeningen reads back under the "rek."
            ' prefix.
            b.Velden.AddRange(Stekkers.Rekeningvelden())
            Return b
        End Function

        Private ReadOnly Property Sleutel As String
            Get
                ' Trimmed on every read, so a key pasted with spaces still works. An empty result
                ' is what Ontbreekt reports as missing, and Uitleg masks this exact text in error
                ' messages.
                Return Ctx.Geheim("yuki.accesskey").Trim()
            End Get
        End Property

        Private ReadOnly Property Administratie As String
            Get
                Return Ctx.Waarde("yuki.administratie", "").Trim()
            End Get
        End Property

        ''' <summary>
        ''' Only relations and purchases require the domain; TestAsync verifies it only when it is
        ''' filled in, and AankoopPdfAsync sets it only when present.
        ''' </summary>
        Private ReadOnly Property Domein As String
            Get
                Return Ctx.Waarde("yuki.domein", "").Trim()
            End Get
        End Property

        ''' <summary>
        ''' A fresh client per operation, with the configured address (empty when not set). Callers
        ''' still pass the service URL to AuthenticateAsync themselves, so the same client serves
        ''' both the contact and the sales service.
        ''' </summary>
        Private Function NieuweSoap() As YukiSoap
            Return New YukiSoap(Ctx.Http, Sleutel, Ctx.Log) With {.Adres = Ctx.Waarde("yuki.url", "")}
        End Function

#Region "Contacten en aankopen uit Yuki"

        ' Extra velden van een aankoop: het contact uit Yuki, het project en het documenttype.
        Public Const ExtraContact As String = "yuki.contact"
        Public Const ExtraStraat As String = "yuki.straat"
        Public Const ExtraPostcode As String = "yuki.postcode"
        Public Const ExtraGemeente As String = "yuki.gemeente"
        ''' <summary>
        ''' Holds Yuki's country text as-is; LeverancierAsync turns it into a TALTENIX country
        ''' number with LandVoor only when it creates a new supplier.
        ''' </summary>
        Public Const ExtraLand As String = "yuki.land"
        Public Const ExtraProject As String = "yuki.project"
        Public Const ExtraProjectnaam As String = "yuki.projectnaam"
        Public Const ExtraDocumenttype As String = "yuki.documenttype"

        ''' <summary>
        ''' Filtert een tekst tot alleen de cijfers. Om btw-nummers met of zonder landcode en leestekens te vergelijken.
        ''' </summary>
        Private Shared Function AlleenCijfers(ByVal s As String) As String
            ' Null becomes "", and every non-digit is dropped. For example "BE 0123.456.789" and
            ' "0123456789" both give "0123456789", so VAT numbers compare equal regardless of
            ' country prefix or punctuation. Char.IsDigit also accepts non-ASCII decimal digits.
            Return New String(If(s, "").Where(Function(c) Char.IsDigit(c)).ToArray())
        End Function

        ''' <summary>
        ''' Landcode in TALTENIX voor een landnaam: leeg en België worden 1, al de rest 2.
        ''' </summary>
        Public Shared Function LandVoor(ByVal land As String) As Integer
            ' Null, empty and whitespace-only input all count as Belgium.
            If String.IsNullOrWhiteSpace(land) Then Return 1
            Select Case land.Trim().ToUpperInvariant()
                ' Compared after trimming and invariant upper-casing, so "belgië" matches
                ' "BELGIË". Every other text, including a code such as "NL", gives 2.
                Case "BELGIUM", "BELGIE", "BELGIË", "BELGIQUE", "BE" : Return 1
                Case Else : Return 2
            End Select
        End Function

        ''' <summary>
        ''' Btw-code in TALTENIX voor een percentage uit Yuki. Een onbekend percentage krijgt code 1.
        ''' </summary>
        Public Shared Function BtwCodeVoorPercentage(ByVal percentage As String) As Integer
            ' Only exact texts match, after a comma is turned into a dot: "21,00" becomes "21.00"
            ' and gives 5, but "21.0" falls to Else and gives 1. The pairs are the reverse of
            ' BtwPercentage: code 1 for 0%, 2 for 6%, 4 for 12%, 5 for 21%.
            If String.IsNullOrEmpty(percentage) Then Return 1
            Select Case percentage.Replace(",", ".").Trim()
                Case "0", "0.00" : Return 1
                Case "6", "6.00" : Return 2
                Case "12", "12.00" : Return 4
                Case "21", "21.00" : Return 5
                Case Else : Return 1
            End Select
        End Function

        ''' <summary>
        ''' Het volgende aankoopjournaal na de hoogste huidige: de tekens die geen cijfer zijn, gevolgd door het getal
        ''' uit de cijfers plus één.
        ''' </summary>
        Public Shared Function VolgendJournaal(ByVal hoogste As String) As String
            Dim tekst As String = If(hoogste, "")
            ' Only ASCII '0' to '9' count as digits here, and they are joined no matter where they
            ' occur in the text.
            Dim cijfers As String = New String(tekst.Where(Function(c) c >= "0"c AndAlso Not (c > "9"c)).ToArray())
            Dim rest As String = New String(tekst.Where(Function(c) Not (c >= "0"c AndAlso Not (c > "9"c))).ToArray())
            ' BigInteger, so a long digit run cannot overflow. Examples: "A0099" gives rest "A"
            ' and number 99, so the result is "A100" and the leading zeros are lost; "A1B2" gives
            ' "AB13"; null or "" gives "1".
            Dim nummer As BigInteger = If(cijfers = "", BigInteger.Zero, BigInteger.Parse(cijfers, CultureInfo.InvariantCulture))
            Return rest & (nummer + BigInteger.One).ToString(CultureInfo.InvariantCulture)
        End Function

        ' Tekens die een bestandsnaam onbruikbaar maken.
        Private Shared Function VeiligeNaam(ByVal s As String) As String
            ' Replaces the characters reserved in Windows file names first, then anything the
            ' platform reports as invalid, such as control characters. For example "INV/15"
            ' becomes "INV_15". A name left empty or blank becomes "aankoop".
            Dim opgeschoond = Regex.Replace(If(s, ""), "[<>:""/\\|?*]", "_")
            Dim strip = Path.GetInvalidFileNameChars()
            opgeschoond = New String(opgeschoond.Select(Function(c) If(strip.Contains(c), "_"c, c)).ToArray())
            Return If(opgeschoond.Trim() <> "", opgeschoond, "aankoop")
        End Function

        ''' <summary>
        ''' Het pad, of (2), (3)… erachter als het bestand al bestaat, zodat een bestaand bestand niet overschreven wordt.
        ''' </summary>
        Private Shared Function VrijeNaam(ByVal pad As String) As String
            ' Tries "name (2).ext" through "name (999).ext", then falls back to a GUID suffix.
            ' Example: "F1.pdf" exists, so "F1 (2).pdf" is tried next. The check is not atomic,
            ' which is why the caller opens the file with FileMode.CreateNew: a file appearing in
            ' between makes the write fail instead of being overwritten.
            If Not File.Exists(pad) Then Return pad

            Dim map = Path.GetDirectoryName(pad)
            Dim basis = Path.GetFileNameWithoutExtension(pad)
            Dim uitbreiding = Path.GetExtension(pad)
            For teller = 2 To 999
                Dim probeer = Path.Combine(map, $"{basis} ({teller}){uitbreiding}")
                If Not File.Exists(probeer) Then Return probeer
            Next
            Return Path.Combine(map, $"{basis} ({Guid.NewGuid():N}){uitbreiding}")
        End Function

        ' Het document uit Yuki kan een PDF of een XML zijn: de inhoud beslist, niet de naam.
        Private Shared Function IsXml(ByVal b As Byte()) As Boolean
            ' The PDF signature is tested first. Otherwise at most 200 bytes are decoded as UTF-8,
            ' and a BOM and leading whitespace are trimmed. The result counts as XML when it
            ' starts with an XML declaration or contains "<Invoice" anywhere in that prefix. An
            ' empty array yields False.
            If b.Length >= 4 AndAlso Encoding.ASCII.GetString(b, 0, 4) = "%PDF" Then Return False
            Dim begin = Encoding.UTF8.GetString(b, 0, Math.Min(b.Length, 200)).TrimStart(ChrW(&HFEFF), " "c, ChrW(9), ChrW(13), ChrW(10))
            Return begin.StartsWith("<?xml", StringComparison.OrdinalIgnoreCase) OrElse begin.Contains("<Invoice")
        End Function

        ''' <summary>
        ''' Truncates to at most n characters, with null becoming "". Used to fit values into the
        ''' column widths of the INSERTs.
        ''' </summary>
        Private Shared Function Kort(ByVal s As String, ByVal n As Integer) As String
            s = If(s, "")
            Return If(s.Length <= n, s, s.Substring(0, n))
        End Function
#End Region

#Region "Contacten uit Yuki"

        ''' <summary>
        ''' De contacten uit Yuki als relaties, met het Yuki-nummer als klantnummer volgens het klantnummerformaat.
        ''' </summary>
        Public Overrides Async Function RelatiesAsync(ByVal annuleer As Threading.CancellationToken) As Task(Of List(Of PakketRelatie))
            ' Relations need the key and the domain but no administration. A missing setting
            ' throws, carrying the same Dutch message that TestAsync would return.
            Dim uit As String = Ontbreekt(administratieNodig:=False, domeinNodig:=True)
            If uit <> "" Then Throw New InvalidOperationException(uit)
            ' The format is validated before any network call, so an invalid format throws without
            ' contacting Yuki.
            Dim klantPatroon As String = Klantnummerpatroon(Ctx.Waarde("yuki.klantnummerformaat", "K00000"))
            Dim soap = NieuweSoap()

            Dim contacten As List(Of YukiContact)
            Try
                Dim sessie = Await soap.AuthenticateAsync("https://api.yukiworks.be/ws/contact.asmx", Sleutel, annuleer)
                contacten = Await soap.ContactenAsync(sessie, Domein, annuleer)
            Catch ex As Exception When Not TypeOf ex Is OperationCanceledException OrElse Not annuleer.IsCancellationRequested
                Throw New InvalidOperationException(Uitleg(ex, annuleer), ex)
            End Try

            ' A contact whose HID is not an integer gets an empty Code, because Klantnummer
            ' returns "" when parsing fails.
            Return contacten.Select(Function(c) New PakketRelatie With {
                .Code = Klantnummer(c.Hid, klantPatroon),
                .Naam = c.Naam.Trim(),
                .Btw = c.Btw.Trim(),
                .Straat = c.Straat.Trim(),
                .Postcode = c.Postcode.Trim(),
                .Gemeente = c.Gemeente.Trim(),
                .Email = c.Email.Trim(),
                .IsKlant = c.IsKlant,
                .IsLeverancier = c.IsLeverancier
            }).ToList()
        End Function

        ''' <summary>
        ''' Het patroon voor String.Format uit een klantnummerformaat als K00000: letters gevolgd door nullen.
        ''' </summary>
        Public Shared Function Klantnummerpatroon(ByVal formaat As String) As String
            ' Requires one or more ASCII letters followed only by zeros. "K00000" gives groups "K"
            ' and "00000", and the pattern "K{0:D5}". "K12", "00000" and "K-000" are all rejected.
            Dim m As Match = Regex.Match(If(formaat, "").Trim(), "^([A-Za-z]+)(0+)$")
            If Not m.Success Then
                Throw New InvalidOperationException($"Het klantnummerformaat '{formaat}' is ongeldig: gebruik letters gevolgd door nullen, bv. K00000 (tabblad Instellingen).")
            End If
            Return m.Groups(1).Value & "{0:D" & m.Groups(2).Length.ToString(CultureInfo.InvariantCulture) & "}"
        End Function

        ''' <summary>
        ''' Vertaalt een Yuki-nummer (HID) in een klantnummer volgens het patroon. Leeg als er geen nummer is.
        ''' </summary>
        Public Shared Function Klantnummer(ByVal hid As String, ByVal patroon As String) As String
            Dim nummer As Integer
            ' Invariant integer parse after trimming. With "K{0:D5}", HID "123" gives "K00123". D5
            ' is a minimum width, so 1234567 gives "K1234567". A non-numeric or empty HID gives
            ' "".
            If Not Integer.TryParse(If(hid, "").Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, nummer) Then Return ""
            Return String.Format(CultureInfo.InvariantCulture, patroon, nummer)
        End Function
#End Region

#Region "Aankopen uit Yuki"

        ''' <summary>
        ''' Aankopen uit de transacties met een document van type 2, gegroepeerd per document, de nieuwste eerst: incl
        ''' uit rekening 440000, btw uit de rekeningen 49…, excl uit de rest.
        ''' </summary>
        Public Shared Function MaakAankopen(ByVal transacties As IEnumerable(Of YukiTransactie), ByVal contacten As IList(Of YukiContact)) As List(Of PakketAankoop)
            ' The filter keeps only transactions that carry a document of type 2. Grouping is by
            ' document id, case-insensitive, with null treated as "". Groups come out newest
            ' first, ordered by the earliest date within each group.
            Dim uit As New List(Of PakketAankoop)
            For Each groep In transacties _
                .Where(Function(t) t.HeeftDocument AndAlso IsTwee(t.DocumentType)) _
                .GroupBy(Function(t) If(t.DocumentId, ""), StringComparer.OrdinalIgnoreCase) _
                .OrderByDescending(Function(g) g.Min(Function(t) t.Datum))

                ' The first transaction in the group supplies every header field: document id,
                ' reference, contact, date, description and project.
                Dim eerste = groep.First()
                ' Account 440000 is summed and negated. Example: a group with 440000 at -121, a
                ' 49… account at 21 and 600000 at 100 gives incl 121, btw 21 and excl 100. A
                ' negative incl marks a credit note.
                Dim incl = -groep.Where(Function(t) t.Rekening = "440000").Sum(Function(t) t.Bedrag)
                Dim btw = groep.Where(Function(t) t.Rekening IsNot Nothing AndAlso t.Rekening.StartsWith("49", StringComparison.Ordinal)).Sum(Function(t) t.Bedrag)
                ' In VB a Nothing string compares equal to "", so a transaction without an account
                ' counts toward excl and never toward incl or btw.
                Dim excl = groep.Where(Function(t) t.Rekening <> "440000" AndAlso (t.Rekening Is Nothing OrElse Not t.Rekening.StartsWith("49", StringComparison.Ordinal))).Sum(Function(t) t.Bedrag)
                Dim aankoop = New PakketAankoop With {
                    .ExternId = If(eerste.DocumentId, ""),
                    .Factuurnummer = If(eerste.DocumentReferentie, ""),
                    .Leverancier = (If(eerste.ContactNaam, "")).Trim(),
                    .LeverancierBtw = (If(eerste.ContactBtw, "")).Trim(),
                    .LeverancierCode = (If(eerste.ContactCode, "")).Trim(),
                    .Datum = eerste.Datum,
                    .Excl = CDbl(excl),
                    .Btw = CDbl(btw),
                    .Incl = CDbl(incl),
                    .IsCreditnota = (incl < 0),
                    .Omschrijving = (If(eerste.Omschrijving, "")).Trim(),
                    .Dagboek = "AAN",
                    .HeeftPdf = (If(eerste.DocumentId, "") <> "")
                }
                aankoop.Extra(ExtraProject) = (If(eerste.ProjectCode, "")).Trim()
                aankoop.Extra(ExtraProjectnaam) = (If(eerste.ProjectNaam, "")).Trim()
                aankoop.Extra(ExtraDocumenttype) = If(eerste.DocumentType, "")
                ' Fills the address extras and always sets ExtraContact. BinnenhalenAsync relies
                ' on that key being present to skip a second contact lookup.
                VulContact(aankoop, contacten)
                uit.Add(aankoop)
            Next
            Return uit
        End Function

        ''' <summary>
        ''' Numeric comparison, so "2", " 2 " and "2.0" all qualify. Null or non-numeric text does
        ''' not.
        ''' </summary>
        Private Shared Function IsTwee(ByVal type As String) As Boolean
            Dim dubbel As Double
            Return Double.TryParse((If(type, "")).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, dubbel) AndAlso dubbel = 2
        End Function

        ''' <summary>
        ''' Vult in de extra velden van een aankoop het adres van de leverancier zoals de contacten uit Yuki hem kennen:
        ''' op code, anders op btw-nummer, anders op naam. Zonder contact blijven de velden leeg.
        ''' </summary>
        Public Shared Sub VulContact(ByVal a As PakketAankoop, ByVal contacten As IList(Of YukiContact))
            ' Only one key is tried: the first that is filled among code, VAT number and name. A
            ' filled code with no match therefore leaves the contact empty even if the VAT number
            ' would match. The comparison is exact apart from case, with no digit normalisation.
            Dim contact As YukiContact = Nothing
            If contacten IsNot Nothing Then
                If Not String.IsNullOrWhiteSpace(a.LeverancierCode) Then
                    contact = contacten.FirstOrDefault(Function(x) x.Code.Equals(a.LeverancierCode, StringComparison.OrdinalIgnoreCase))
                ElseIf Not String.IsNullOrWhiteSpace(a.LeverancierBtw) Then
                    contact = contacten.FirstOrDefault(Function(x) x.Btw.Equals(a.LeverancierBtw, StringComparison.OrdinalIgnoreCase))
                ElseIf Not String.IsNullOrWhiteSpace(a.Leverancier) Then
                    contact = contacten.FirstOrDefault(Function(x) x.Naam.Equals(a.Leverancier, StringComparison.OrdinalIgnoreCase))
                End If
            End If
            ' "0" or "1" records whether a contact was found. The address fields are empty strings
            ' when none was found or when no list was given.
            a.Extra(ExtraContact) = If(contact Is Nothing, "0", "1")
            a.Extra(ExtraStraat) = If(contact?.Straat, "")
            a.Extra(ExtraPostcode) = If(contact?.Postcode, "")
            a.Extra(ExtraGemeente) = If(contact?.Gemeente, "")
            a.Extra(ExtraLand) = If(contact?.Land, "")
        End Sub

#End Region

#Region "Voorbereiden"

        ' De rekeningen per factuur, uit de rekeningvelden van tabblad Instellingen.
        Private Function LeesRekeningen() As Rekeningen
            ' Each account key is read as "rek." plus the name, with "700000" as the fallback for
            ' every one.
            Dim w = Function(s As String) Ctx.Waarde("rek." & s, "700000")
            Return New Rekeningen() With {
                .Medecontractant = w("Medecontractant"), .IcGoederen = w("ICGoederen"), .IcDiensten = w("ICDiensten"),
                .ExtraCommunautair = w("ExtraCommunautair"), .Btw6 = w("Btw6"), .Btw12 = w("Btw12"), .Btw21 = w("Btw21"), .Standaard = w("Standaard")
            }
        End Function

        ''' <summary>
        ''' Collects every problem rather than stopping at the first, and joins them with commas. An
        ''' empty string means the header is usable. A missing relation shows up as a null RelatieId
        ''' from the LEFT JOIN, and a null VAT type or code counts as 0.
        ''' </summary>
        Private Shared Function Controleer(ByVal k As Kop) As String
            Dim gebreken As New List(Of String)
            If String.IsNullOrWhiteSpace(k.Naam) OrElse Not k.RelatieId.HasValue Then gebreken.Add("geen klant gekoppeld")
            If k.BtwType.GetValueOrDefault() = 0 Then gebreken.Add("geen btw-type voor factuur")
            If k.BtwCode.GetValueOrDefault() = 0 Then gebreken.Add("geen btw-code voor factuur")
            Return String.Join(", ", gebreken)
        End Function

#End Region

#Region "Aan Yuki leveren"

        ''' <summary>
        ''' Dapper fills this from KopSql by column alias. Nullable members correspond to the
        ''' columns that the query does not wrap in ISNULL.
        ''' </summary>
        Private Class Kop
            Public Property Id As String = ""
            Public Property Soort As Integer
            Public Property Naam As String = ""
            Public Property Datum As DateTime?
            Public Property Vervaldatum As DateTime?
            Public Property BtwType As Integer?
            Public Property BtwCode As Integer?
            Public Property RelatieId As Integer?
            Public Property RelNaam As String = ""
            Public Property RelRef As String = ""
            Public Property RelBtw As String = ""
            Public Property RelTel1 As String = ""
            Public Property RelGsm As String = ""
            Public Property RelLand As Integer?
            Public Property RelGemeente As String = ""
            Public Property RelStraat As String = ""
            Public Property RelPostcode As String = ""
            Public Property RelInternet As String = ""
            Public Property RelRekening As String = ""
        End Class

        ''' <summary>
        ''' Filled from LijnSql by alias. Ehp is the unit price plus the three surcharge columns
        ''' summed in the query.
        ''' </summary>
        Private Class Lijn
            Public Property BtwCode As Integer
            Public Property BtwType As Integer
            Public Property Ehp As Double
            Public Property Aantal As Double
            Public Property Omschrijving As String = ""
            Public Property Volgnummer As Integer
        End Class

        ' De rekeningen per factuur, uit de rekeningvelden van tabblad Instellingen (rek.*, standaard 700000).
        Private NotInheritable Class Rekeningen
            Public Medecontractant, IcGoederen, IcDiensten, ExtraCommunautair, Btw6, Btw12, Btw21, Standaard As String

            ''' <summary>
            ''' The VAT type takes precedence, and the VAT code only decides when the type has no
            ''' entry of its own. Example: type 3 always gives Medecontractant, whatever the code,
            ''' while type 1 with code 5 gives Btw21 and with code 3 gives Standaard.
            ''' </summary>
            Public Function Voor(ByVal btwType As Integer, ByVal btwCode As Integer) As String
                Select Case btwType
                    Case 3 : Return Medecontractant
                    Case 5, 11, 14, 15, 16, 17, 18 : Return IcGoederen
                    Case 6 : Return ExtraCommunautair
                    Case 10, 20 : Return IcDiensten
                    Case Else
                        Select Case btwCode
                            Case 2 : Return Btw6
                            Case 4 : Return Btw12
                            Case 5 : Return Btw21
                            Case Else : Return Standaard
                        End Select
                End Select
            End Function
        End Class

        ''' <summary>
        ''' Used both as the namespace of every element built by E and as the default xmlns
        ''' attribute written by Wortel.
        ''' </summary>
        Public Const VerkoopNs As String = "urn:xmlns:http://www.theyukicompany.com:salesinvoices"
        Private Const XsiNs As String = "http://www.w3.org/2001/XMLSchema-instance"
        Private Shared ReadOnly Yn As XNamespace = XNamespace.Get(VerkoopNs)

        ''' <summary>
        ''' Test de verbinding: aanmelden, de administratie en, als die ingevuld is, het domein.
        ''' </summary>
        Public Overrides Async Function TestAsync(ByVal annuleer As Threading.CancellationToken) As Task(Of String)
            ' Returns a message instead of throwing, with "" meaning success. The administration
            ' is required here, while the domain is checked only when it is filled in.
            Dim uit As String = Ontbreekt(administratieNodig:=True, domeinNodig:=False)
            If uit <> "" Then Return uit

            Try
                Dim soap = NieuweSoap()
                Dim sessie As String = Await soap.AuthenticateAsync("https://api.yukiworks.be/ws/Sales.asmx", Sleutel, annuleer)
                Dim administraties As XmlElement = Await soap.AdministrationsAsync(sessie, annuleer)
                ' On a mismatch the message lists at most ten of the administrations the key can
                ' see.
                If Not YukiSoap.BevatId(administraties, Administratie) Then Return $"Aanmelden lukt, maar administratie-ID {Administratie} hoort niet bij deze access key. Administraties: {YukiSoap.Opsomming(administraties, 10)}."
                If Domein <> "" Then
                    Dim domeinen As XmlElement = Await soap.DomainsAsync(sessie, annuleer)
                    If Not YukiSoap.BevatId(domeinen, Domein) Then Return $"Aanmelden en administratie in orde, maar domein-ID {Domein} is niet gevonden. Domeinen: {YukiSoap.Opsomming(domeinen, 10)}."
                End If
                Return ""
            Catch ex As Exception When Not TypeOf ex Is OperationCanceledException OrElse Not annuleer.IsCancellationRequested
                Return Uitleg(ex, annuleer)
            End Try
        End Function

        ''' <summary>
        ''' Welke instellingen er nog ontbreken: de access key en, waar nodig, het administratie-ID en het domein-ID.
        ''' </summary>
        Private Function Ontbreekt(ByVal administratieNodig As Boolean, ByVal domeinNodig As Boolean) As String
            ' Example with the key and the administration both missing: "Vul eerst de access key
            ' en het administratie-ID in (tabblad Instellingen)."
            Dim ontbrekend As New List(Of String)
            If Sleutel = "" Then ontbrekend.Add("de access key")
            If administratieNodig AndAlso Administratie = "" Then ontbrekend.Add("het administratie-ID")
            If domeinNodig AndAlso Domein = "" Then ontbrekend.Add("het domein-ID")
            Return If(ontbrekend.Count = 0, "", $"Vul eerst {String.Join(" en ", ontbrekend)} in (tabblad Instellingen).")
        End Function

        ' Een leesbare foutmelding, zonder de access key erin.
        Private Function Uitleg(ByVal ex As Exception, ByVal annuleer As Threading.CancellationToken) As String
            Dim uit As String
            If TypeOf ex Is YukiFout Then
                uit = "Yuki: " & ex.Message
            ElseIf TypeOf ex Is HttpRequestException Then
                uit = "Yuki is niet bereikbaar: " & ex.Message
            ElseIf TypeOf ex Is Threading.Tasks.TaskCanceledException AndAlso Not annuleer.IsCancellationRequested Then
                uit = "Yuki antwoordde niet op tijd."
            Else
                uit = ex.Message
            End If
            ' Every occurrence of the key in the message is masked. The check for an empty key is
            ' needed because String.Replace throws on an empty search string.
            Return If(Sleutel <> "", uit.Replace(Sleutel, "***"), uit)
        End Function


#End Region

#Region "Sluitstuk"

        ''' <summary>
        ''' De aankopen uit Yuki vanaf een datum, met de contacten om de leverancier te herkennen.
        ''' </summary>
        Public Overrides Async Function AankopenAsync(ByVal vanaf As Date, ByVal annuleer As Threading.CancellationToken) As Task(Of List(Of PakketAankoop))
            ' Purchases need the key, the administration (for the transactions) and the domain
            ' (for the contacts).
            Dim uit As String = Ontbreekt(administratieNodig:=True, domeinNodig:=True)
            If uit <> "" Then Throw New InvalidOperationException(uit)
            Dim soap = NieuweSoap()

            Dim transacties As New List(Of YukiTransactie)
            Dim contacten As List(Of YukiContact)
            Try
                Dim sessie = Await soap.AuthenticateAsync("https://api.yukiworks.be/ws/contact.asmx", Sleutel, annuleer)
                ' The domain is set on the session before contacts and transactions are requested.
                Await soap.SetCurrentDomainAsync(sessie, Domein, annuleer)
                contacten = Await soap.ContactenAsync(sessie, Domein, annuleer)

                ' Per 1000 transacties, hoogstens 500 pagina's.
                Dim van As DateTime = DateTime.SpecifyKind(vanaf.Date, DateTimeKind.Local)
                Dim tot As DateTime = DateTime.Now
                Dim pagina As Integer = 0
                ' The page variable is an offset that grows by TransactiesPerKeer after each full
                ' page: 0, then N, then 2N. A short page ends the loop, and the loop also stops
                ' after 500 pages.
                For i = 1 To 500
                    Dim batch = Await soap.TransactiesAsync(sessie, Administratie, van, tot, pagina, annuleer)
                    transacties.AddRange(batch)
                    If batch.Count < YukiSoap.TransactiesPerKeer Then Exit For
                    pagina += YukiSoap.TransactiesPerKeer
                Next
            Catch ex As Exception When Not TypeOf ex Is OperationCanceledException OrElse Not annuleer.IsCancellationRequested
                Throw New InvalidOperationException(Uitleg(ex, annuleer), ex)
            End Try

            ' Grouping runs only after all pages are collected, so a document whose transactions
            ' span two pages still forms one purchase.
            Return MaakAankopen(transacties, contacten)
        End Function

        ''' <summary>
        ''' Haalt het document van een aankoop op uit Yuki. Nothing zonder extern ID.
        ''' </summary>
        Public Overrides Async Function AankoopPdfAsync(ByVal externId As String, ByVal annuleer As Threading.CancellationToken) As Task(Of Byte())
            Dim uit As String = Ontbreekt(administratieNodig:=False, domeinNodig:=False)
            If uit <> "" Then Throw New InvalidOperationException(uit)
            ' Returns Nothing before any network call when there is no external id.
            If String.IsNullOrWhiteSpace(externId) Then Return Nothing

            Try
                Dim soap = NieuweSoap()
                Dim sessie = Await soap.AuthenticateAsync("https://api.yukiworks.be/ws/contact.asmx", Sleutel, annuleer)
                If Domein <> "" Then Await soap.SetCurrentDomainAsync(sessie, Domein, annuleer)
                Return Await soap.DocumentAsync(sessie, externId, annuleer)
            Catch ex As Exception When Not TypeOf ex Is OperationCanceledException OrElse Not annuleer.IsCancellationRequested
                Throw New InvalidOperationException(Uitleg(ex, annuleer), ex)
            End Try
        End Function

        ''' <summary>
        ''' Haalt de gekozen aankopen binnen: het document uit Yuki in de map voor aankoopfacturen en de aankoop in TALTENIX.
        ''' </summary>
        Public Overrides Async Function BinnenhalenAsync(ByVal aankopen As IList(Of PakketAankoop), ByVal voortgang As IProgress(Of String), ByVal annuleer As Threading.CancellationToken) As Task(Of List(Of BoekhoudResultaat))
            Dim resultaten As New List(Of BoekhoudResultaat)
            ' Builds one failed result per purchase with the same message. The early exits use it
            ' so the caller always receives a result for each input.
            Dim allemaal = Function(melding As String) aankopen.Select(Function(x) New BoekhoudResultaat With {.Sleutel = x.ExternId, .Ok = False, .Melding = melding}).ToList()

            ' The folder is checked before the settings and before any network call, so a missing
            ' folder fails everything without contacting Yuki.
            Dim map As String = Await AankoopMapAsync()
            If map = "" OrElse Not Directory.Exists(map) Then
                Return allemaal($"De map voor de PDF's van aankoopfacturen bestaat niet: '{map}' (TALTENIX: system.purchase_path). Er is niets binnengehaald.")
            End If
            Dim uit As String = Ontbreekt(administratieNodig:=False, domeinNodig:=True)
            If uit <> "" Then Return allemaal(uit)
            Dim soap = NieuweSoap()

            Dim sessie As String
            Try
                sessie = Await soap.AuthenticateAsync("https://api.yukiworks.be/ws/contact.asmx", Sleutel, annuleer)
                Await soap.SetCurrentDomainAsync(sessie, Domein, annuleer)
                ' Contacts are only fetched when some purchase lacks the ExtraContact marker.
                ' Purchases made by MaakAankopen already carry it.
                If aankopen.Any(Function(x) Not x.Extra.ContainsKey(ExtraContact)) Then
                    voortgang?.Report("Contacten ophalen uit Yuki…")
                    Dim contacten = Await soap.ContactenAsync(sessie, Domein, annuleer)
                    For Each zonderContact In aankopen.Where(Function(x) Not x.Extra.ContainsKey(ExtraContact))
                        VulContact(zonderContact, contacten)
                    Next
                End If
            Catch ex As Exception When Not TypeOf ex Is OperationCanceledException OrElse Not annuleer.IsCancellationRequested
                ' Failing to log in or to fetch contacts fails every purchase with the same masked
                ' message.
                Return allemaal(Uitleg(ex, annuleer))
            End Try

            Dim nummer As Integer = 0
            For Each aankoop As PakketAankoop In aankopen
                ' Cancelling between purchases leaves the ones already committed in TALTENIX.
                annuleer.ThrowIfCancellationRequested()
                nummer += 1
                voortgang?.Report($"{nummer}/{aankopen.Count}: {aankoop.Factuurnummer} binnenhalen…")

                Dim pdf As Byte() = Nothing
                Dim pdfFout As String = ""
                ' Without an external id no fetch is attempted, and the purchase is booked with
                ' pdf left as Nothing.
                If aankoop.ExternId <> "" Then
                    Try
                        ' A failed document fetch does not stop the booking. ZetInTaltenixAsync
                        ' then gets Nothing and books without a file.
                        pdf = Await soap.DocumentAsync(sessie, aankoop.ExternId, annuleer)
                    Catch ex As Exception When Not TypeOf ex Is OperationCanceledException OrElse Not annuleer.IsCancellationRequested
                        pdfFout = Uitleg(ex, annuleer)
                    End Try
                End If

                Dim resultaat As BoekhoudResultaat
                Try
                    resultaat = Await ZetInTaltenixAsync(aankoop, pdf, map, ImportGebruiker, annuleer)
                Catch ex As Exception When Not TypeOf ex Is OperationCanceledException OrElse Not annuleer.IsCancellationRequested
                    ' Any other exception from the booking becomes a failed result for this
                    ' purchase only, and the loop continues with the next one.
                    resultaat = New BoekhoudResultaat With {.Sleutel = aankoop.ExternId, .Ok = False, .Melding = "In TALTENIX zetten lukte niet: " & ex.Message}
                End Try
                ' The fetch error is appended only to a successful booking; a failed booking keeps
                ' its own message.
                If pdfFout <> "" AndAlso resultaat.Ok Then
                    resultaat.Melding = resultaat.Melding & " (PDF niet opgehaald: " & pdfFout & ")"
                End If
                resultaten.Add(resultaat)
            Next
            Return resultaten
        End Function

        ''' <summary>
        ''' Zet een binnengehaalde aankoop in TALTENIX: de leverancier op btw-nummer (of nieuw), het volgende journaal,
        ''' één boekingslijn op 600000 en het document in de map. Een sleutelconflict probeert hij tot vijf keer opnieuw.
        ''' </summary>
        Public Async Function ZetInTaltenixAsync(ByVal a As PakketAankoop, ByVal pdf As Byte(), ByVal map As String, Optional ByVal wie As String = ImportGebruiker, Optional ByVal annuleer As Threading.CancellationToken = Nothing) As Task(Of BoekhoudResultaat)
            Dim resultaat As New BoekhoudResultaat()
            resultaat.Sleutel = a.ExternId
            Dim gebruiker As String = If(String.IsNullOrWhiteSpace(wie), ImportGebruiker, wie)
            ' The stored user name is cut to 15 characters, and an empty name becomes
            ' ImportGebruiker.
            wie = Kort(gebruiker, 15)

            Dim leverancier As String = (If(a.Leverancier, "")).Trim()
            Dim leverancierBtw As String = (If(a.LeverancierBtw, "")).Trim()
            ' Either a name or a VAT number is enough to continue. LeverancierAsync returns id 0
            ' when there is no VAT number, so a name-only purchase is booked with supplier_id 0.
            If leverancier = "" AndAlso leverancierBtw = "" Then
                resultaat.Melding = "Geen leverancier: naam en btw-nummer zijn leeg in Yuki."
                Return resultaat
            End If
            ' Returns "" for a missing dictionary, a missing key or a null value, so the SQL
            ' parameters below never receive Nothing.
            Dim extra = Function(sleutel As String)
                            Dim waarde As String = Nothing
                            If a.Extra Is Nothing OrElse Not a.Extra.TryGetValue(sleutel, waarde) Then Return ""
                            Return If(waarde, "")
                        End Function
            Dim factuurnummer As String = (If(a.Factuurnummer, "")).Trim()
            Dim omschrijving As String = (If(a.Omschrijving, "")).Trim()
            Dim excl As Decimal = CDec(a.Excl), btw As Decimal = CDec(a.Btw), incl As Decimal = CDec(a.Incl)
            ' btw-code: het percentage uit de bedragen van Yuki.
            Dim percentage As Decimal = 0D
            ' The percentage is derived from the amounts. Example: excl 100 and btw 21 give 21,
            ' formatted "21", which is code 5. Excl 100 and btw 20.5 give "20.5", which is code 1.
            ' When excl is zero or negative, as with a credit note, the percentage stays 0 and the
            ' code becomes 1.
            If excl > 0 Then percentage = Math.Round(btw / excl * 100D, 2)
            Dim btwCode As Integer = BtwCodeVoorPercentage(percentage.ToString("0.##", CultureInfo.InvariantCulture))
            ' A non-negative incl is type 1 (purchase), a negative one is type 2 (credit note).
            ' The booking line uses the same value to choose debet or credit.
            Dim creditnota As Integer = If(incl >= 0, 1, 2)
            ' A missing date or the default Date value falls back to today; the time part is
            ' always dropped.
            Dim datum As Date = If(a.Datum.HasValue AndAlso a.Datum.Value <> Nothing, a.Datum.Value, Date.Today).Date
            Dim aankoopId As Integer = 0
            Dim journaal As String = ""
            Dim leverancierResultaat As (Id As Integer, Nieuw As Boolean) = (0, False)
            ' Each attempt opens its own connection and transaction. A key conflict rolls back and
            ' resets aankoopId so the loop tries again, and a commit leaves through Exit For. Any
            ' other exception escapes, and disposing the transaction undoes the uncommitted work.
            For poging = 1 To 5
                Using db = Await Ctx.Db.OpenAsync(annuleer)
                    Using tx = db.BeginTransaction()
                        Try
                            leverancierResultaat = Await LeverancierAsync(db, tx, leverancier, leverancierBtw, a.LeverancierId, extra(ExtraStraat), extra(ExtraPostcode), extra(ExtraGemeente), extra(ExtraLand), wie)
                            ' The duplicate check runs inside the transaction, before any number
                            ' is allocated. A hit returns a result with Ok left False that names
                            ' the existing journal, or "?" when that journal is empty.
                            Dim dubbel = Await db.ExecuteScalarAsync(Of String)("SELECT TOP (1) ISNULL(acc_journal, N'') FROM TALTENIX.purchase WHERE supplier_id = @leverancier AND invoice_id = @factuurnummer ORDER BY id", New With {.leverancier = leverancierResultaat.Item1, .factuurnummer = factuurnummer}, tx)
                            If dubbel IsNot Nothing Then
                                tx.Rollback()
                                resultaat.Melding = $"Staat al in TALTENIX (journaal {If(dubbel = "", "?", dubbel)})."
                                Return resultaat
                            End If
                            ' The description text is saved first, with a placeholder when it is
                            ' empty. Its id goes into the purchase's remark column, and because
                            ' the save shares the transaction, a rollback removes the text as
                            ' well.
                            Dim tekstId As Integer = Await Teksten.BewaarAsync(db, tx, 0, If(omschrijving = "", "No description provided.", omschrijving), wie)
                            ' UPDLOCK with HOLDLOCK keeps the range of type-1 rows locked until
                            ' commit, so two importers cannot read the same maximum journal. Only
                            ' type-1 rows are read.
                            Dim hoogste As String = Await db.ExecuteScalarAsync(Of String)("SELECT ISNULL(MAX(acc_journal), N'0') FROM TALTENIX.purchase WITH (UPDLOCK, HOLDLOCK) WHERE [type] = 1", transaction:=tx)
                            journaal = VolgendJournaal(hoogste)
                            ' The id is allocated inside the same transaction. A concurrent insert
                            ' that takes the same id surfaces as a key conflict, which the Catch
                            ' below retries.
                            aankoopId = Await Nummering.MaxPlusEenAsync(db, tx, "TALTENIX.purchase", "id", 1, "", Nothing)
                            ' The Kort lengths keep each value within the width of its column.
                            Await db.ExecuteAsync(AankoopSql, New With {
                                .journaal = journaal, .datum = datum, .id = aankoopId, .factuurnummer = Kort(factuurnummer, 50),
                                .excl = excl, .incl = incl, .projectnaam = Kort(extra(ExtraProjectnaam).Trim(), 100),
                                .txtId = tekstId, .leverancier = leverancierResultaat.Item1, .leveranciernaam = Kort(leverancier, 100),
                                .soort = creditnota, .wie = wie, .btw = btw, .btwCode = btwCode
                            }, tx)
                            ' One line on account 600000: excl goes to debet for a purchase or to
                            ' credit for a credit note, and the other side is zero.
                            Await db.ExecuteAsync(BoekingslijnSql, New With {
                                .credit = If(creditnota = 2, excl, Decimal.Zero), .debet = If(creditnota = 1, excl, Decimal.Zero),
                                .descr = Kort(omschrijving, 50), .id = aankoopId, .wie = wie, .btw = btw, .btwCode = btwCode
                            }, tx)
                            tx.Commit()
                            Exit For
                        Catch ex As SqlException When Nummering.IsSleutelconflict(ex)
                            tx.Rollback()
                            aankoopId = 0
                        End Try
                    End Using
                End Using
            Next
            ' After the loop, a zero id means no attempt committed. The duplicate and no-supplier
            ' cases have already returned before this point.
            If aankoopId = 0 Then
                resultaat.Melding = "Geen vrij nummer gevonden na 5 pogingen (TALTENIX maakt gelijktijdig aankopen of relaties aan)."
                Return resultaat
            End If

            ' Het document in de map, onder het factuurnummer (of het extern ID), zonder een bestaand bestand te overschrijven.
            Dim bestand As String = "", pdfFout As String = ""
            ' The file is written only after the commit, so a file problem never undoes the
            ' booking; it only adds a note to the message.
            If pdf Is Nothing OrElse pdf.Length = 0 Then
                pdfFout = "zonder PDF (Yuki gaf er geen)"
            Else
                Try
                    ' The file is named after the invoice number, or after the external id when
                    ' the number is blank.
                    Dim naam = If(String.IsNullOrWhiteSpace(a.Factuurnummer), a.ExternId, a.Factuurnummer)
                    bestand = VrijeNaam(Path.Combine(map, VeiligeNaam(naam) & If(IsXml(pdf), ".xml", ".pdf")))
                    ' An over-long path is raised as an IOException so that it ends up in the same
                    ' Catch as the other file errors.
                    If bestand.Length > 255 Then Throw New IOException($"het pad is langer dan 255 tekens ({bestand.Length})")
                    ' CreateNew fails instead of overwriting if a file appeared after VrijeNaam
                    ' chose the name.
                    Using dst As New FileStream(bestand, FileMode.CreateNew, FileAccess.Write)
                        Await dst.WriteAsync(pdf, 0, pdf.Length, annuleer)
                    End Using
                    ' The path is stored with a separate connection and no transaction, because
                    ' the purchase is already committed.
                    Using db = Await Ctx.Db.OpenAsync(annuleer)
                        Await db.ExecuteAsync("UPDATE TALTENIX.purchase SET scanned_invoice_loc = @bestand WHERE id = @aankoopId", New With {.bestand = bestand, .aankoopId = aankoopId})
                    End Using
                Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is SqlException
                    pdfFout = "zonder PDF: " & ex.Message
                    bestand = ""
                End Try
            End If

            ' The booking counts as successful even without a file. ExternId carries the new
            ' journal.
            resultaat.Ok = True
            resultaat.ExternId = journaal
            ' Example result: "In TALTENIX als journaal 101, nieuwe leverancier, zonder PDF (Yuki
            ' gaf er geen)".
            resultaat.Melding = $"In TALTENIX als journaal {journaal}" & If(leverancierResultaat.Item2, ", nieuwe leverancier", "") & If(leverancierResultaat.Item1 = 0, ", zonder leverancier (geen btw-nummer in Yuki)", "") & If(pdfFout <> "", ", " & pdfFout, "")
            resultaat.Inhoud = String.Format(CultureInfo.InvariantCulture,
                "purchase {0}: type {1}, journaal {2}, dagboek AAN, leverancier {3}{4}, excl {5}, btw {6} (btw-code {7}), incl {8}, boekingslijn 600000, bestand {9}",
                aankoopId, creditnota, journaal, leverancierResultaat.Item1, If(leverancierResultaat.Item2, " (nieuw)", ""),
                excl, btw, btwCode, incl, If(bestand = "", "geen", Path.GetFileName(bestand)))
            Return resultaat
        End Function

        ''' <summary>
        ''' Matches by the digits of the VAT number against every supplier relation that has a VAT
        ''' number, comparing in memory in id order so the lowest id wins. A VAT number without any
        ''' digits skips straight to creating a new relation.
        ''' </summary>
        Private Shared Async Function LeverancierAsync(ByVal conn As SqlConnection, ByVal tx As SqlTransaction, ByVal naam As String, ByVal btwNummer As String, ByVal kaderId As Integer, ByVal straat As String, ByVal postcode As String, ByVal gemeente As String, ByVal land As String, ByVal wie As String) As Task(Of (Id As Integer, Nieuw As Boolean))
            ' De leverancier in TALTENIX op de cijfers van het btw-nummer, anders het kaderId, anders een nieuwe.
            ' Zonder btw-nummer geen leverancier.
            If btwNummer = "" Then Return (0, False)
            Dim gezocht As String = AlleenCijfers(btwNummer)
            If gezocht <> "" Then
                For Each rij In Await conn.QueryAsync(Of (Id As Integer, Btw As String))("SELECT id, ISNULL(vat, N'') FROM TALTENIX.relation WHERE ISNULL(tp_supplier, 0) <> 0 AND ISNULL(vat, N'') <> N'' ORDER BY id", transaction:=tx)
                    If AlleenCijfers(rij.Btw) = gezocht Then Return (rij.Id, False)
                Next
                ' The id passed in is only a fallback after no supplier matched. It is accepted
                ' when that relation's VAT digits are equal, whether or not it is flagged as a
                ' supplier.
                If kaderId > 0 Then
                    Dim kader = Await conn.ExecuteScalarAsync(Of String)("SELECT ISNULL(vat, N'') FROM TALTENIX.relation WHERE id = @kaderId", New With {.kaderId = kaderId}, tx)
                    If kader IsNot Nothing AndAlso AlleenCijfers(kader) = gezocht Then Return (kaderId, False)
                End If
            End If

            Dim landId As Integer = LandVoor(land), postcodeMetLand As String = If(postcode, "")
            ' A Belgian postcode gets a "BE" prefix unless it already has one: "9000" becomes
            ' "BE9000". Foreign postcodes stay as they are.
            If landId = 1 AndAlso Not postcodeMetLand.StartsWith("BE", StringComparison.Ordinal) Then postcodeMetLand = "BE" & postcodeMetLand
            ' A key conflict here is not caught locally; it propagates to the retry loop in
            ' ZetInTaltenixAsync.
            Dim nieuwId As Integer = Await Nummering.MaxPlusEenAsync(conn, tx, "TALTENIX.relation", "id", 1, "", Nothing)
            ' Belgium gets VAT type 2 and vent code 1, while every other country gets 5 and 51.
            ' The postcode, after the prefix, is cut to 15 characters.
            Await conn.ExecuteAsync(LeverancierSql, New With {
                .id = nieuwId, .gemeente = Kort(gemeente, 35), .land = landId, .naam = Kort(naam, 100),
                .straat = Kort(straat, 255), .wie = wie, .btw = Kort(btwNummer, 20),
                .btwType = If(landId = 1, 2, 5), .ventcode = If(landId = 1, 1, 51), .postcode = Kort(postcodeMetLand, 15)
            }, tx)
            Return (nieuwId, True)
        End Function

        ''' <summary>
        ''' Maakt de verkoopfacturen en creditnota's klaar, stuurt ze in zendingen naar Yuki en verwerkt het antwoord.
        ''' Bij een proef wordt niets verstuurd.
        ''' </summary>
        Public Overrides Async Function VerkoopAsync(ByVal documenten As IList(Of Documentsleutel), ByVal proef As Boolean, ByVal voortgang As IProgress(Of String), ByVal annuleer As Threading.CancellationToken) As Task(Of List(Of BoekhoudResultaat))
            ' One result per document, in the same order. Klaar.Index points into this list, and a
            ' document that fails preparation keeps Ok False with its message.
            Dim resultaten = documenten.Select(Function(d) New BoekhoudResultaat() With {.Sleutel = d.Id, .Soort = d.Soort}).ToList()
            Dim klaarLijst As New List(Of Klaar)
            Dim rekeningPlan As Rekeningen = LeesRekeningen()
            ' Only the exact value "1" enables the PDF.
            Dim metPdf As Boolean = (Ctx.Waarde("yuki.pdf", "1") = "1")

            Dim pdfFout As New Dictionary(Of Integer, String)
            ' A single connection serves the whole preparation loop and is closed before any
            ' network call.
            Using conn = Await Ctx.Db.OpenAsync(annuleer)
                For i = 0 To documenten.Count - 1
                    annuleer.ThrowIfCancellationRequested()

                    Dim doc = documenten(i), resultaat = resultaten(i)
                    voortgang?.Report($"{i + 1}/{documenten.Count}: {doc} klaarmaken…")

                    Dim factuurKop As Kop = Await conn.QueryFirstOrDefaultAsync(Of Kop)(New CommandDefinition(KopSql, New With {.id = doc.Id, .soort = doc.Soort}, cancellationToken:=annuleer))
                    If factuurKop Is Nothing Then
                        resultaat.Melding = "Niet gevonden in TALTENIX (of niet actief)."
                        Continue For
                    End If
                    Dim gebrek As String = Controleer(factuurKop)
                    If gebrek <> "" Then
                        resultaat.Melding = gebrek
                        Continue For
                    End If
                    Dim lijnen As List(Of Lijn) = (Await conn.QueryAsync(Of Lijn)(New CommandDefinition(LijnSql, New With {.id = factuurKop.Id, .soort = doc.Soort}, cancellationToken:=annuleer))).ToList()

                    Dim pdf As Byte() = Nothing
                    If metPdf Then
                        Try
                            ' A failed PDF does not stop the document: it is sent without one, and
                            ' the reason is kept by index for pdfNoot.
                            pdf = Await Ctx.FactuurPdfAsync(factuurKop.Id.Trim(), doc.Soort)
                            If pdf Is Nothing OrElse pdf.Length = 0 Then
                                pdf = Nothing
                                pdfFout(i) = "zonder PDF (de PDF maken lukte niet)"
                            End If
                        Catch ex As Exception
                            pdfFout(i) = "zonder PDF: " & ex.Message
                            Ctx.Log.Invoke($"Yuki: PDF van {doc} lukte niet: {ex.GetType().Name}")
                        End Try
                    End If

                    Dim element As XElement
                    Try
                        element = SalesInvoice(factuurKop, lijnen, pdf, rekeningPlan)
                        ' Serialising once with character checking raises the ArgumentException
                        ' for invalid XML characters here, per document, instead of while sending
                        ' a batch. The text itself is discarded.
                        Tekst(element, False)
                    Catch ex As ArgumentException
                        resultaat.Melding = "De factuur bevat een teken dat niet in XML mag: " & ex.Message
                        Continue For
                    End Try

                    ' The log copy shows only the PDF size. Verwerk later appends Yuki's answer to
                    ' it.
                    Dim log As String = LogXml(element)
                    resultaat.Inhoud = log
                    klaarLijst.Add(New Klaar() With {.Index = i, .Referentie = factuurKop.Id.Trim(), .Element = element, .Log = log})
                Next
            End Using
            ' Returns the PDF note for a document index, or "" when that document has none.
            Dim pdfNoot = Function(i As Integer) If(pdfFout.ContainsKey(i), " (" & pdfFout(i) & ")", "")

            ' A trial run returns before the settings check and before logging in, so it works
            ' even without an access key.
            If proef Then
                For Each k In klaarLijst
                    Dim invoer = resultaten(k.Index)
                    invoer.Ok = True
                    invoer.Proef = True
                    invoer.Melding = "Proef: klaargemaakt, niet verstuurd" & pdfNoot(k.Index)
                Next
                Return resultaten
            End If
            ' With nothing prepared there is no login at all.
            If klaarLijst.Count = 0 Then Return resultaten

            Dim fout As String = Ontbreekt(administratieNodig:=True, domeinNodig:=False)
            If fout <> "" Then
                For Each k In klaarLijst : resultaten(k.Index).Melding = fout : Next
                Return resultaten
            End If
            Dim soap As YukiSoap = NieuweSoap()
            Dim sessie As String
            Try
                voortgang?.Report("Aanmelden bij Yuki…")
                sessie = Await soap.AuthenticateAsync("https://api.yukiworks.be/ws/Sales.asmx", Sleutel, annuleer)
            Catch ex As Exception When Not TypeOf ex Is OperationCanceledException OrElse Not annuleer.IsCancellationRequested
                Dim reden As String = Uitleg(ex, annuleer)
                ' A login failure marks only the prepared documents. The others keep the message
                ' from preparation.
                For Each k In klaarLijst : resultaten(k.Index).Melding = "Aanmelden bij Yuki lukte niet: " & reden & " Er is niets verstuurd." : Next
                Return resultaten
            End Try

            ' Each batch is sent and processed on its own, so one failing batch does not stop the
            ' ones after it.
            For Each zending In Zendingen(klaarLijst)
                Dim bericht As String = Tekst(Wortel(zending.Select(Function(k) k.Element).ToArray()), False)
                Try
                    voortgang?.Report($"{zending.Count} {If(zending.Count = 1, "document", "documenten")} naar Yuki sturen…")

                    Dim antwoord As XmlElement = Await soap.ProcessSalesInvoicesAsync(sessie, Administratie, bericht, annuleer)
                    Verwerk(antwoord, zending, resultaten, pdfNoot)
                Catch ex As Exception When Not TypeOf ex Is OperationCanceledException OrElse Not annuleer.IsCancellationRequested
                    Dim reden As String = Uitleg(ex, annuleer)
                    ' A failed send marks every document in that batch as not booked, with the
                    ' masked reason.
                    For Each k In zending : resultaten(k.Index).Ok = False : resultaten(k.Index).Melding = "Versturen naar Yuki lukte niet: " & reden & " Niet aangevinkt als doorgeboekt." : Next
                End Try
            Next

            Return resultaten
        End Function

#End Region

#Region "XML voor Yuki"

        ''' <summary>
        ''' A value type linking a prepared element to its index in the results. Referentie is the
        ''' trimmed invoice id that Yuki's answer is matched on.
        ''' </summary>
        Private Structure Klaar
            Public Index As Integer
            Public Referentie As String
            Public Element As XElement
            Public Log As String
        End Structure

        ''' <summary>
        ''' Een element in de naamruimte van Yuki; leeg als de waarde enkel uit spaties, tabs en regeleinden bestaat.
        ''' </summary>
        Private Shared Function E(ByVal naam As String, ByVal waarde As String) As XElement
            ' CRLF and lone CR become LF. A value made only of spaces, tabs and line feeds becomes
            ' an empty element with no text.
            Dim value As String = (If(waarde, "").Replace(vbCrLf, vbLf).Replace(vbCr, vbLf))
            If value.All(Function(c) c = " "c OrElse c = ControlChars.Tab OrElse c = ControlChars.Lf) Then value = ""
            Return If(value <> "", New XElement(Yn + naam, value), New XElement(Yn + naam))
        End Function

        ''' <summary>
        ''' De tekst zonder regeleinden.
        ''' </summary>
        Private Shared Function ZonderRegeleinden(ByVal s As String) As String
            ' Line breaks are removed without inserting a space: "Street 1\r\nBox 2" becomes
            ' "Street 1Box 2".
            Return (If(s, "")).Replace(vbCr, "").Replace(vbLf, "")
        End Function

        Private Shared Function Dag(ByVal d As DateTime) As String
            Return d.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Afronden op twee decimalen, half van nul weg.
        ''' </summary>
        Public Shared Function Rond2(ByVal x As Double) As Decimal
            ' Converting to Decimal before rounding avoids binary artefacts, and ties go away from
            ' zero: 2.345 becomes 2.35 and -2.345 becomes -2.35.
            Return Math.Round(CDec(x), 2, MidpointRounding.AwayFromZero)
        End Function

        Public Shared Function Getal(ByVal d As Decimal) As String
            ' Invariant culture with at most two decimals: 12.50 gives "12.5", 3.00 gives "3" and
            ' -7.25 gives "-7.25".
            Return If(d = 0D, "0", d.ToString("0.##", CultureInfo.InvariantCulture))
        End Function

        ''' <summary>
        ''' Reverse of BtwCodeVoorPercentage. Any unknown code is sent as 0%.
        ''' </summary>
        Public Shared Function BtwPercentage(ByVal btwCode As Integer) As String
            Select Case btwCode
                Case 1 : Return "0.00"
                Case 2 : Return "6.00"
                Case 4 : Return "12.00"
                Case 5 : Return "21.00"
                Case Else : Return "0.00"
            End Select
        End Function

        ''' <summary>
        ''' The VAT type decides first; types 5 and 11 both give "19". Otherwise the code decides: 2
        ''' gives "2", any other positive code gives "1", and zero or below gives "4".
        ''' </summary>
        Public Shared Function BtwSoort(ByVal btwType As Integer, ByVal btwCode As Integer) As String
            Select Case btwType
                Case 12 : Return "0"
                Case 11 : Return "19"
                Case 10 : Return "20"
                Case 6 : Return "6"
                Case 7 : Return "7"
                Case 3 : Return "17"
                Case 5 : Return "19"
                Case Else : Return If(btwCode > 0, If(btwCode = 2, "2", "1"), "4")
            End Select
        End Function

        Public Shared Function Landcode(ByVal land As Integer?) As String
            ' A null country becomes 0, and that case, like any number not listed, is sent as
            ' "BE".
            Select Case CInt(If(land, 0))
                Case 1 : Return "BE"
                Case 2 : Return "NL"
                Case 3 : Return "FR"
                Case 4 : Return "DE"
                Case 5 : Return "LU"
                Case 6 : Return "GB"
                Case 7 : Return "ES"
                Case 8 : Return "PL"
                Case 9 : Return "IT"
                Case 10 : Return "US"
                Case 11 : Return "AT"
                Case Else : Return "BE"
            End Select
        End Function

        ''' <summary>
        ''' Het antwoord van ProcessSalesInvoices in de resultaten van de documenten uit de zending.
        ''' </summary>
        Private Sub Verwerk(ByVal antwoord As XmlElement, ByVal zending As List(Of Klaar),
                            ByVal resultaten As List(Of BoekhoudResultaat), ByVal pdfNoot As Func(Of Integer, String))
            ' Each answer tuple is used as follows: Item1 is the reference, Item2 success, Item3
            ' Yuki's message, Item4 the external id and Item5 the answer text kept with the log.
            Dim ontvangen = YukiSoap.LeesVerkoopAntwoord(antwoord)
            ' An answer without any per-invoice result marks the whole batch as not booked. Up to
            ' 20000 characters of the raw answer go into Inhoud, while the log records only its
            ' length.
            If ontvangen.Count = 0 Then
                Dim ruw As String = If(antwoord Is Nothing, "(leeg)", antwoord.OuterXml)
                Ctx.Log.Invoke($"Yuki: antwoord zonder resultaat per factuur ({ruw.Length} tekens)")
                For Each k In zending
                    With resultaten(k.Index)
                        .Ok = False
                        .Melding = "Het antwoord van Yuki bevat geen resultaat per factuur: niet aangevinkt als doorgeboekt. Kijk in Yuki na wat er binnenkwam."
                        .Inhoud = k.Log & vbCrLf & vbCrLf & "<!-- Antwoord van Yuki -->" & vbCrLf & Left(ruw, 20000)
                    End With
                Next
            Else
                ' ToDictionary throws on a duplicate key. Zendingen guarantees unique references
                ' per batch using the same case-insensitive comparison.
                Dim perReferentie As Dictionary(Of String, Klaar) = zending.ToDictionary(Function(k) k.Referentie, StringComparer.OrdinalIgnoreCase)
                Dim teBehandelen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For Each b In ontvangen
                    ' The reference is recorded even when it is not in this batch, so it is never
                    ' reported below as missing.
                    teBehandelen.Add(b.Item1)
                    Dim gevonden As Klaar = Nothing
                    If Not perReferentie.TryGetValue(b.Item1, gevonden) Then
                        Ctx.Log.Invoke($"Yuki meldt een factuur die niet in deze zending zat ({If(b.Item2, "geslaagd", "mislukt")})")
                        Continue For
                    End If
                    Dim resultaat As BoekhoudResultaat = resultaten(gevonden.Index)
                    resultaat.Inhoud = gevonden.Log & vbCrLf & vbCrLf & "<!-- Antwoord van Yuki -->" & vbCrLf & b.Item5
                    If b.Item2 Then
                        resultaat.Ok = True
                        resultaat.ExternId = b.Item4
                        resultaat.Melding = "Geboekt in Yuki" & If(b.Item3 <> "", ": " & b.Item3, "") & pdfNoot(gevonden.Index)
                    Else
                        resultaat.Ok = False
                        resultaat.Melding = "Yuki: " & If(b.Item3 = "", "geen reden opgegeven door Yuki", b.Item3)
                    End If
                Next
                ' Any document in the batch that Yuki did not mention is marked not booked.
                For Each k In zending.Where(Function(x) Not teBehandelen.Contains(x.Referentie))
                    resultaten(k.Index).Ok = False
                    resultaten(k.Index).Melding = "Geen resultaat ontvangen van Yuki: niet aangevinkt als doorgeboekt."
                Next
            End If
        End Sub

        ''' <summary>
        ''' Verdeelt de klaargemaakte documenten over zendingen, zodat geen zending twee keer dezelfde referentie bevat.
        ''' </summary>
        Private Shared Function Zendingen(ByVal klaarLijst As List(Of Klaar)) As List(Of List(Of Klaar))
            Dim uit As New List(Of List(Of Klaar))
            For Each k In klaarLijst
                ' First fit: each document joins the first batch that lacks its reference.
                ' References A, B, A, A give the batches [A, B], [A] and [A]. The number of
                ' batches equals the highest count of any single reference, and order is kept
                ' within each batch.
                Dim metReferentie As List(Of Klaar) = uit.FirstOrDefault(Function(x) Not x.Any(Function(y) y.Referentie.Equals(k.Referentie, StringComparison.OrdinalIgnoreCase)))
                If metReferentie Is Nothing Then
                    metReferentie = New List(Of Klaar)
                    uit.Add(metReferentie)
                End If
                metReferentie.Add(k)
            Next
            Return uit
        End Function

        ''' <summary>
        ''' Een verkoopfactuur of creditnota in het formaat van Yuki, met de klant, de PDF (als die er is) en de lijnen.
        ''' Bij een creditnota worden de prijzen negatief.
        ''' </summary>
        Private Shared Function SalesInvoice(ByVal k As Kop, ByVal lijnen As List(Of Lijn), ByVal pdf As Byte(), ByVal rek As Rekeningen) As XElement
            Dim factuur = New XElement(
Yn + "SalesInvoice",
E("Reference", k.Id),
E("Subject", k.RelNaam),
E("PaymentMethod", "Unspecified"),
E("Process", "true"),
E("EmailToCustomer", "false"),
E("Layout", ""),
E("Date", If(k.Datum.HasValue, Dag(k.Datum.Value), "")),
E("DueDate", Dag(If(k.Vervaldatum, Date.MinValue))),
E("PriceList", ""),
E("Currency", ""),
E("ProjectID", ""),
E("ProjectCode", ""),
E("Remarks", "")
)
            ' The file name is the trimmed invoice id plus ".pdf", and the bytes go inline as
            ' base64.
            If pdf IsNot Nothing Then
                factuur.Add(
    E("DocumentFileName", k.Id.Trim() & ".pdf"),
    E("DocumentBase64", Convert.ToBase64String(pdf))
)
            End If

            ' Only a VAT number longer than three characters is sent, and it also decides the
            ' contact type: "BE" alone gives an empty VATNumber and "Person".
            Dim btwNummer = k.RelBtw
            factuur.Add(New XElement(
Yn + "Contact",
E("ContactCode", k.RelRef),
E("FullName", k.RelNaam),
E("FirstName", ""),
E("MiddleName", ""),
E("LastName", ""),
E("Gender", ""),
E("CountryCode", Landcode(k.RelLand)),
E("City", k.RelGemeente),
E("Zipcode", k.RelPostcode),
E("AddressLine_1", ZonderRegeleinden(k.RelStraat)),
E("AddressLine_2", ""),
E("Website", k.RelInternet),
E("CoCNumber", ""),
E("VATNumber", If(btwNummer.Length > 3, btwNummer, "")),
E("ContactType", If(btwNummer.Length > 3, "Company", "Person")),
E("BankAccount", k.RelRekening),
E("PhoneHome", k.RelTel1),
E("MobileHome", k.RelGsm)
))

            Dim lijnenXml = New XElement(Yn + "InvoiceLines")
            For Each regel In lijnen
                Dim omschrijving As String = If(regel.Omschrijving, ""),
                    tekstOmschrijving As String = ZonderRegeleinden(omschrijving),
                    bedrag As Decimal = Rond2(regel.Ehp)
                ' Any type other than 1, such as a credit note, negates the rounded unit price.
                ' The quantity stays positive.
                If k.Soort <> 1 Then bedrag = -bedrag
                lijnenXml.Add(New XElement(
Yn + "InvoiceLine",
E("Description", If(tekstOmschrijving.Length > 0, tekstOmschrijving, "leeg")),
E("Remarks", ""),
E("ProductQuantity", Getal(Rond2(regel.Aantal))),
New XElement(Yn + "Product",
    E("Description", If(omschrijving.Length > 60, ZonderRegeleinden(omschrijving.Substring(0, 59)), If(tekstOmschrijving.Length > 0, tekstOmschrijving, "leeg"))),
    E("Reference", If(omschrijving.Length > 40, ZonderRegeleinden(omschrijving.Substring(0, 39)), tekstOmschrijving)),
    E("Category", "13"),
    E("SalesPrice", Getal(bedrag)),
    E("VATPercentage", BtwPercentage(regel.BtwCode)),
    E("VATIncluded", "false"),
    E("VATType", BtwSoort(regel.BtwType, regel.BtwCode)),
    E("GLAccountCode", rek.Voor(regel.BtwType, regel.BtwCode))
)
))
            Next
            factuur.Add(lijnenXml)
            Return factuur
        End Function

        ''' <summary>
        ''' De hele zending als één SalesInvoices-element.
        ''' </summary>
        Private Shared Function Wortel(ByVal facturen As XElement()) As XElement
            ' Writes the namespace both on the element names and as an explicit xmlns attribute,
            ' and declares the xsi prefix. The same root wraps the batch that is sent and the
            ' single invoice that is logged.
            Return New XElement(
Yn + "SalesInvoices",
New XAttribute("xmlns", VerkoopNs),
New XAttribute(XNamespace.Xmlns + "xsi", XsiNs),
facturen
)
        End Function

        ''' <summary>
        ''' De factuur voor het logboek, ingesprongen, met alleen de grootte van de PDF in plaats van de inhoud.
        ''' </summary>
        Private Shared Function LogXml(ByVal el As XElement) As String
            ' Works on a copy, so the element that is sent keeps its base64 content.
            Dim logEl As New XElement(el)
            Dim pdf As XElement = logEl.Element(Yn + "DocumentBase64")
            If pdf IsNot Nothing Then
                ' Every four base64 characters encode three bytes, minus one per padding '=':
                ' "JVBERg==" has 8 characters, giving 6 - 2 = 4 bytes.
                Dim grootte As Integer = (pdf.Value.Length \ 4) * 3 - If(pdf.Value.EndsWith("=="), 2, If(pdf.Value.EndsWith("="), 1, 0))
                pdf.Value = $"[PDF {grootte} bytes]"
            End If
            Return Tekst(Wortel(New XElement() {logEl}), ingesprongen:=True)
        End Function

        ''' <summary>
        ''' Het element als XML-tekst, zonder declaratie. Een teken dat niet in XML mag, geeft een ArgumentException.
        ''' </summary>
        Private Shared Function Tekst(ByVal el As XElement, ByVal ingesprongen As Boolean) As String
            ' Without indentation, NewLineHandling.None writes line feeds in values as they are;
            ' the indented log form uses Replace. CheckCharacters is what raises the
            ' ArgumentException that VerkoopAsync catches.
            Dim settings As New XmlWriterSettings With {
                .OmitXmlDeclaration = True,
                .Indent = ingesprongen,
                .CheckCharacters = True,
                .NewLineHandling = If(ingesprongen, NewLineHandling.Replace, NewLineHandling.None)
            }
            Dim sb As New StringBuilder()
            Using xw As XmlWriter = XmlWriter.Create(sb, settings)
                el.WriteTo(xw)
            End Using
            Return sb.ToString()
        End Function

#End Region

#Region "Map voor aankopen"

        ''' <summary>
        ''' De map voor de PDF's van aankoopfacturen (system.purchase_path).
        ''' </summary>
        Public Async Function AankoopMapAsync() As Task(Of String)
            ' Reads the folder without a cancellation token. Ctx.Db.Sys supplies the prefix of the
            ' system table, TOP (1) reads a single row, and a missing row or NULL becomes "".
            Using db = Await Ctx.Db.OpenAsync(Threading.CancellationToken.None)
                Dim uit As String = Await db.ExecuteScalarAsync(Of String)(
$"SELECT TOP (1) ISNULL(purchase_path, N'') FROM {Ctx.Db.Sys}[system]")
                Return If(uit, "").Trim()
            End Using
        End Function

#End Region
    End Class
End Namespace
