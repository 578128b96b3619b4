' Links TALTENIX sales and purchases to the Billit web API. On the sales side, VerkoopAsync takes
' each document in turn through VerkoopEenAsync. That method reads the invoice header and lines
' with SqlKop and SqlLijnen, has the context render the PDF, finds or creates the customer in
' KlantAsync and posts the order; in a trial run it only logs the planned requests. On the
' purchase side, AankopenAsync turns Billit cost orders into PakketAankoop records and keeps the
' supplier address, discount and PDF id in their Extra entries. BinnenhalenAsync later fetches
' each order again, downloads its files and lets ZetInTaltenixAsync write the supplier, purchase
' and lines in a retried transaction before saving the files in the purchase folder. Every HTTP
' call is built by MaakVraag against BasisUrl.
Imports System.Globalization
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Threading
Imports PrivoNix.Boekhouding
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Boekhouding

''' <summary>
''' Pakket <strong>Billit</strong>: verkoopfacturen en creditnota's gaan met hun PDF naar Billit;
''' relaties en aankopen worden uit Billit gelezen en de aankopen in TALTENIX gezet.
''' </summary>
Public Class BillitStekker : Inherits StekkerBasis

	''' <summary>
	''' Built once in the constructor from Info, so Beschrijving returns the same instance on every
	''' read.
	''' </summary>
	Private _Beschrijving As PakketBeschrijving

	''' <summary>
	''' A NULL invoice type counts as 1 in both the output and the filter, so a row without a type
	''' is found when soort 1 is asked. The LEFT JOIN keeps the invoice when its relation row is
	''' missing; the Rel columns then come back NULL, which VerkoopEenAsync reports as no linked
	''' customer. The aliases match the Factuurkop properties that Dapper fills.
	''' </summary>
	Private Const SqlKop As String = vbCrLf &
		"SELECT i.id AS Id, ISNULL(i.type, 1) AS Soort, i.relation_id AS RelatieId, i.name AS Naam, i.ref AS Ref, i.ogm AS Ogm, i.[date] AS Datum," & vbCrLf &
		"       i.date_expiration AS Vervaldatum, i.vat_type AS BtwType, i.vat_code AS BtwCode, i.contact_email AS ContactEmail," & vbCrLf &
		"       r.id AS RelId, r.vat AS RelBtw, r.tel1 AS RelTel, r.email AS RelEmail, r.ref AS RelNummer, r.country AS RelLand," & vbCrLf &
		"       r.city AS RelGemeente, r.street AS RelStraat, r.zipcode AS RelPostcode, r.mobile AS RelGsm, r.name AS RelNaam" & vbCrLf &
		"FROM TALTENIX.invoice AS i" & vbCrLf &
		"LEFT JOIN TALTENIX.relation AS r ON r.id = i.relation_id" & vbCrLf &
		"WHERE i.id = @id AND ISNULL(i.type, 1) = @soort"

	''' <summary>
	''' Lines come in seq_nr order, so the Billit lines keep the TALTENIX order. ehp adds the three
	''' surcharges to the unit price, each NULL taken as 0: unit_price 10, recupel_excl 0.5 and NULL
	''' auvibel and bebat give 10.5. The column names match the Factuurlijn properties.
	''' </summary>
	Private Const SqlLijnen As String = vbCrLf &
		"SELECT LEFT(NULLIF(account, N''), 6) AS account, ISNULL(vat_code, 0) AS vat_code, ISNULL(vat_type, 0) AS vat_type," & vbCrLf &
		"       ISNULL((ISNULL(unit_price, 0) + ISNULL(recupel_excl, 0) + ISNULL(auvibel, 0) + ISNULL(bebat, 0)), 0) AS ehp," & vbCrLf &
		"       ISNULL(quantity, 0) AS qty, ISNULL(call_id, N'') AS call_id, CONVERT(varchar(max), ISNULL(descr, N'')) AS descr, seq_nr" & vbCrLf &
		"FROM TALTENIX.invoice_line" & vbCrLf &
		"WHERE invoice_id = @id AND type = @soort" & vbCrLf &
		"ORDER BY seq_nr"

	''' <summary>
	''' Keys in PakketAankoop.Extra, written by NaarAankoop and read back by ZetInTaltenixAsync;
	''' both sides must use these same strings.
	''' </summary>
	Friend Const ExtraOrderType As String = "Billit.OrderType"
	Friend Const ExtraStraat As String = "Billit.Straat"
	Friend Const ExtraPostcode As String = "Billit.Postcode"
	Friend Const ExtraGemeente As String = "Billit.Gemeente"
	Friend Const ExtraLand As String = "Billit.Land"
	''' <summary>
	''' Stored as invariant-culture decimal text; ZetInTaltenixAsync parses it back with the
	''' invariant culture and uses 0 when it is absent or unparseable.
	''' </summary>
	Friend Const ExtraKortingPct As String = "Billit.Betalingskorting%"
	Friend Const ExtraKorting As String = "Billit.Betalingskorting"
	''' <summary>
	''' Only set when the order has a PDF file id.
	''' </summary>
	Friend Const ExtraPdf As String = "Billit.PdfId"

	''' <summary>
	''' User name written to the user_crea and user_modif columns, cut to 15 characters; a missing
	''' user gives an empty string.
	''' </summary>
	Private ReadOnly Property Wie As String
		Get
			Return Links(If(Ctx.Db.Gebruiker, ""), 15)
		End Get
	End Property

	''' <summary>
	''' Keeps the first max characters; Nothing stays Nothing, which Leeg then turns into SQL NULL.
	''' </summary>
	Private Shared Function Links(s As String, max As Integer) As String
		If s Is Nothing Then
			Return Nothing
		End If
		Return If(s.Length <= max, s, s.Substring(0, max))
	End Function

	''' <summary>
	''' Turns Nothing and "" into DBNull so Dapper writes SQL NULL instead of an empty string.
	''' </summary>
	Private Shared Function Leeg(s As String) As Object
		If Not String.IsNullOrEmpty(s) Then
			Return s
		End If
		Return DBNull.Value
	End Function

	''' <summary>
	''' Maps a Billit VAT percentage back to a TALTENIX VAT code and undoes BtwPercentage for 6, 12
	''' and 21. A missing percentage, or any other one including 0, gives code 1.
	''' </summary>
	Friend Shared Function BtwCodeUitPercentage(percentage As Decimal?) As Integer
		If Not percentage.HasValue Then
			Return 1
		End If
		Select Case percentage.Value
			Case 6D
				Return 2
			Case 12D
				Return 4
			Case 21D
				Return 5
			Case Else
				Return 1
		End Select
	End Function

	''' <summary>
	''' Keeps ASCII digits and maps the ten code points 65296 to 65305 onto '0' to '9'. The listed
	''' signs, control whitespace and the listed special characters are kept unchanged. Everything
	''' else is dropped, letters and ordinary spaces included, so "BE 0123.456.789" becomes
	''' "0123.456.789". Nothing gives "".
	''' </summary>
	Friend Shared Function FilterNumeriek(btw As String) As String
		If btw Is Nothing Then
			Return ""
		End If
		Dim sb As New StringBuilder()
		For Each c As Char In btw
			If c >= "0"c AndAlso c <= "9"c Then
				sb.Append(c)
			ElseIf AscW(c) >= 65296 AndAlso AscW(c) <= 65305 Then
				sb.Append(ChrW(AscW(c) - 65296 + 48))
			ElseIf "$+,-\".IndexOf(c) >= 0 OrElse (c >= ControlChars.Tab AndAlso c <= ControlChars.Cr) OrElse
				c = ChrW(160) OrElse c = ChrW(162) OrElse c = ChrW(163) OrElse c = ChrW(164) OrElse c = ChrW(165) OrElse c = ChrW(8364) Then
				sb.Append(c)
			End If
		Next
		Return sb.ToString()
	End Function

	''' <summary>
	''' Digits and other characters are pulled apart; the digits are read as one Long and raised by
	''' one, and the other characters go in front. "AAN0041" gives "AAN42", and "A-2024-007" gives
	''' "A--2024008" because all digits are joined before counting. Nothing counts as "0" and gives
	''' "1". Text without digits throws, and too many digits overflow; ZetInTaltenixAsync turns both
	''' into a message.
	''' </summary>
	Friend Shared Function VolgendJournaal(hoogste As String) As String
		Dim tekst As String = If(hoogste, "0")
		Dim cijfers As New String(tekst.Where(Function(c) c >= "0"c AndAlso Not c > "9"c).ToArray())
		Dim rest As New String(tekst.Where(Function(c) c < "0"c OrElse c > "9"c).ToArray())
		If cijfers = "" Then
			Throw New InvalidOperationException(String.Format("Geen nieuw journaalnummer te maken uit '{0}' (geen cijfers).", tekst))
		End If
		Return rest & (Long.Parse(cijfers, CultureInfo.InvariantCulture) + 1L).ToString(CultureInfo.InvariantCulture)
	End Function

	''' <summary>
	''' The reserved characters in the pattern, and every character the platform rejects in a file
	''' name, become "_": "2024/001" gives "2024_001". Nothing gives "", which leaves only the
	''' extension as the file name.
	''' </summary>
	Friend Shared Function VeiligeNaam(nummer As String) As String
		Dim naam As String = Regex.Replace(If(nummer, ""), "[<>:""/\\|?*]", "_")
		For Each c As Char In Path.GetInvalidFileNameChars()
			naam = naam.Replace(c, "_"c)
		Next
		Return naam
	End Function

	Public Sub New(ctx As StekkerContext)
		MyBase.New(ctx)
		_Beschrijving = Info()
	End Sub

	''' <summary>
	''' Shared, so it can be called without an instance; the constructor also uses it. The Sleutel
	''' values are the keys that Ctx.Waarde and Ctx.Geheim read below, and the sandbox default "1"
	''' matches the default that BasisUrl assumes.
	''' </summary>
	Public Shared Function Info() As PakketBeschrijving
		Return New PakketBeschrijving With {
			.Soort = Boekhoudpakket.Billit,
			.Naam = "Billit",
			.Kan = Mogelijkheden.Verkoop Or Mogelijkheden.Relaties Or Mogelijkheden.Aankopen Or Mogelijkheden.Binnenhalen,
			.Uitleg = "Elke verkoopfactuur en creditnota gaat apart naar Billit, altijd met de PDF; Billit boekt ze zelf (geen grootboekrekeningen). De klant wordt in Billit gezocht op btw-nummer, klantnummer en e-mail, en anders aangemaakt. De relaties uit Billit lezen, en aankopen uit Billit in TALTENIX zetten met hun PDF en UBL in de map voor aankoopfacturen. Openstaande posten kan Billit hier niet.",
			.Velden = New List(Of PakketVeld) From {
				New PakketVeld With {.Sleutel = "billit.apikey", .Label = "API-sleutel", .Geheim = True, .Uitleg = "De API-sleutel uit Billit (gaat mee als header 'apikey')."},
				New PakketVeld With {.Sleutel = "billit.partyid", .Label = "Party-ID", .Uitleg = "Het bedrijf in Billit (header 'partyID')."},
				New PakketVeld With {.Sleutel = "billit.sandbox", .Label = "Sandbox (testomgeving van Billit)", .JaNee = True, .Standaard = "1", .Uitleg = "Aan: api.sandbox.billit.be (test). Uit: api.billit.be (echt). Staat standaard aan, zoals in TaltenixAccountingLink."},
				New PakketVeld With {.Sleutel = "billit.url", .Label = "Adres van Billit", .Uitleg = "Leeg: het vaste adres volgens de sandbox-keuze."},
				New PakketVeld With {.Sleutel = "billit.maanden", .Label = "Aantal maanden terug in de lijsten", .Standaard = "3", .Uitleg = "Zoals 'Default period' in TaltenixAccountingLink; een datum die je in het scherm kiest, gaat voor."}
			}
		}
	End Function

	Public Overrides ReadOnly Property Beschrijving As PakketBeschrijving
		Get
			Return _Beschrijving
		End Get
	End Property

	''' <summary>
	''' Only "0", "false" or "nee" select production, after trimming and lower-casing. Any other
	''' value, including "no", keeps the sandbox. A filled billit.url goes before both.
	''' </summary>
	Friend ReadOnly Property BasisUrl As String
		Get
			' Trailing slashes are cut so the relative paths, which all start with "/", join
			' without a double slash.
			Dim adres As String = Ctx.Waarde("billit.url", "").Trim().TrimEnd("/"c)
			If adres <> "" Then Return adres
			Dim waarde As String = Ctx.Waarde("billit.sandbox", "1").Trim().ToLowerInvariant()
			If waarde = "0" OrElse waarde = "false" OrElse waarde = "nee" Then
				Return "https://api.billit.be"
			End If
			Return "https://api.sandbox.billit.be"
		End Get
	End Property

	''' <summary>
	''' Months back for AankopenAsync when no start date is given; a missing, non-numeric, zero or
	''' negative setting falls back to 3.
	''' </summary>
	Private ReadOnly Property Maanden As Integer
		Get
			Dim aantal As Integer
			If Not Integer.TryParse(Ctx.Waarde("billit.maanden", "3"), aantal) OrElse aantal <= 0 Then
				Return 3
			End If
			Return aantal
		End Get
	End Property

	''' <summary>
	''' Every Billit request gets the JSON Accept header plus the apikey and partyID headers from
	''' the settings; TryAddWithoutValidation passes the values as they are. The caller owns and
	''' disposes the message, and with it the content.
	''' </summary>
	Private Function MaakVraag(methode As HttpMethod, url As String, Optional inhoud As HttpContent = Nothing) As HttpRequestMessage
		Dim vraag As New HttpRequestMessage(methode, url)
		vraag.Headers.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
		vraag.Headers.TryAddWithoutValidation("apikey", Ctx.Geheim("billit.apikey"))
		vraag.Headers.TryAddWithoutValidation("partyID", Ctx.Waarde("billit.partyid", ""))
		vraag.Content = inhoud
		Return vraag
	End Function

	''' <summary>
	''' Builds the error text from the status, the reason phrase, a hint for 401 and 403, and the
	''' response body cut to 500 characters. TrimEnd drops the trailing space left when the body is
	''' empty.
	''' </summary>
	Private Function Foutmelding(status As Integer, reden As String, inhoud As String) As String
		Dim extra As String = ""
		Select Case status
			Case 401, 403
				extra = " Klopt de API-sleutel en de Party-ID" & If(BasisUrl.Contains("sandbox"), " (sandbox staat aan)", "") & "?"
		End Select
		Return String.Format("Billit antwoordde {0} ({1}).{2} {3}", status, reden, extra, Kort(inhoud, 500)).TrimEnd()
	End Function

	''' <summary>
	''' Only 2xx counts; used on PostAsync results, which do not throw on failure.
	''' </summary>
	Private Shared Function Gelukt(status As Integer) As Boolean
		Return status >= 200 AndAlso Not status > 299
	End Function

	''' <summary>
	''' Trims, then cuts to max characters with an ellipsis: a 600-character body with max 500
	''' becomes 500 characters plus "…".
	''' </summary>
	Private Shared Function Kort(s As String, max As Integer) As String
		s = If(s, "").Trim()
		If s.Length > max Then
			Return s.Substring(0, max) & "…"
		End If
		Return s
	End Function

	''' <summary>
	''' Null-safe trim used on database values before they go to Billit.
	''' </summary>
	Private Shared Function S(waarde As String) As String
		Return If(waarde, "").Trim()
	End Function

	''' <summary>
	''' Prepares a value for an OData filter literal: single quotes are doubled so the value stays
	''' inside its quotes, then the whole is percent-encoded for the query string. "O'Neil" becomes
	''' "O''Neil" before escaping.
	''' </summary>
	Private Shared Function FilterWaarde(waarde As String) As String
		Return Uri.EscapeDataString(waarde.Replace("'", "''"))
	End Function

	''' <summary>
	''' Every TALTENIX VAT type not listed is sent as Billit type 4.
	''' </summary>
	Friend Shared Function BillitBtwType(taltenixBtwType As Integer) As Integer
		Select Case taltenixBtwType
			Case 2
				Return 2
			Case 3
				Return 3
			Case 5, 10, 11, 14, 15, 16, 17, 18, 19, 20
				Return 5
			Case 6
				Return 6
			Case Else
				Return 4
		End Select
	End Function

	''' <summary>
	''' Maps a TALTENIX VAT code to the percentage on a Billit line: 2, 4 and 5 give 6, 12 and 21,
	''' and every other code gives 0.
	''' </summary>
	Friend Shared Function BtwPercentage(taltenixBtwCode As Integer) As Decimal
		Select Case taltenixBtwCode
			Case 2
				Return 6D
			Case 4
				Return 12D
			Case 5
				Return 21D
			Case Else
				Return 0D
		End Select
	End Function

	''' <summary>
	''' Strips everything but letters and digits and upper-cases the rest. Exactly nine digits get
	''' "BE" in front, so "123 456 789" becomes "BE123456789", while "0123.456.789" stays
	''' "0123456789" because it has ten digits. Blank input gives "".
	''' </summary>
	Friend Shared Function NormaliseerBtw(btw As String) As String
		If String.IsNullOrWhiteSpace(btw) Then
			Return ""
		End If
		Dim schoon As String = Regex.Replace(btw, "[^A-Za-z0-9]", "").ToUpperInvariant()
		If schoon.Length = 9 AndAlso schoon.All(Function(x) x >= "0"c AndAlso Not x > "9"c) Then
			schoon = "BE" & schoon
		End If
		Return schoon
	End Function

	''' <summary>
	''' Non-digits are dropped, a leading 0 becomes 32, and the result must start with 32 and have
	''' 10 or 11 digits. "0470 12 34 56" gives "+32470123456" and "+32 9 123 45 67" gives
	''' "+3291234567". Fewer than 8 digits, another prefix or a wrong length give "".
	''' </summary>
	Friend Shared Function NormaliseerTelefoon(nummer As String) As String
		If String.IsNullOrWhiteSpace(nummer) Then
			Return ""
		End If
		Dim cijfers As String = Regex.Replace(nummer, "[^\d]", "")
		If cijfers.Length < 8 Then
			Return ""
		End If
		If cijfers.StartsWith("0", StringComparison.Ordinal) Then
			cijfers = "32" & cijfers.Substring(1)
		End If
		If Not cijfers.StartsWith("32", StringComparison.Ordinal) Then
			Return ""
		End If
		If cijfers.Length < 10 OrElse cijfers.Length > 11 Then
			Return ""
		End If
		Return "+" & cijfers
	End Function

	''' <summary>
	''' Reads the id that Billit returns for a new order. A whole JSON number, or a JSON string
	''' holding an integer, is accepted, so 42, 42.0 and "42" all give 42. A value like 42.5, an
	''' object, or text that is not JSON gives Nothing.
	''' </summary>
	Private Shared Function Nummer(inhoud As String) As Long?
		Try
			Using doc As JsonDocument = JsonDocument.Parse(If(inhoud, ""))
				Dim root As JsonElement = doc.RootElement
				Dim geheel As Long
				If root.ValueKind = JsonValueKind.Number AndAlso root.TryGetInt64(geheel) Then
					Return geheel
				End If
				Dim dec As Decimal
				If root.ValueKind = JsonValueKind.Number AndAlso root.TryGetDecimal(dec) AndAlso dec = Decimal.Truncate(dec) AndAlso Math.Abs(dec) <= Long.MaxValue Then
					Return Convert.ToInt64(dec)
				End If
				If root.ValueKind = JsonValueKind.String AndAlso Long.TryParse(root.GetString(), NumberStyles.Integer, CultureInfo.InvariantCulture, geheel) Then
					Return geheel
				End If
			End Using
		Catch ex As JsonException
		End Try
		Return Nothing
	End Function

	''' <summary>
	''' Takes the PartyID of the first match and logs it. A match without a readable PartyID returns
	''' Nothing, and the order then goes out without a CustomerID.
	''' </summary>
	Private Shared Function GevondenKlant(p As JsonElement, op As String, uitleg As StringBuilder) As Integer?
		Dim id As Integer? = BillitJson.Geheel(p, "PartyID")
		uitleg.AppendLine(String.Format("Klant gevonden op {0}: PartyID {1}.", op, If(id.HasValue, id.Value.ToString(CultureInfo.InvariantCulture), "(leeg)")))
		Return id
	End Function

	''' <summary>
	''' A missing counterparty becomes an empty one, so its fields read as "". Any OrderType other
	''' than "Invoice", a missing one included, marks a credit note. Amounts missing in Billit
	''' become 0, and the decimals are converted to Double.
	''' </summary>
	Friend Shared Function NaarAankoop(o As BillitOrder) As PakketAankoop
		Dim partij As BillitPartij = If(o.CounterParty, New BillitPartij())
		Dim aankoop As New PakketAankoop With {
			.ExternId = o.OrderID,
			.Leverancier = If(partij.DisplayName, ""),
			.LeverancierBtw = If(partij.VATNumber, ""),
			.LeverancierCode = If(partij.Nr, ""),
			.Factuurnummer = If(o.OrderNumber, ""),
			.Datum = o.OrderDate,
			.Vervaldatum = o.ExpiryDate,
			.Excl = CDbl(o.TotalExcl.GetValueOrDefault()),
			.Btw = CDbl(o.TotalVAT.GetValueOrDefault()),
			.Incl = CDbl(o.TotalIncl.GetValueOrDefault()),
			.IsCreditnota = o.OrderType <> "Invoice",
			.Ogm = If(o.PaymentReference, ""),
			.Omschrijving = If(o.Reference, ""),
			.Dagboek = "AAN",
			.HeeftPdf = o.OrderPDF IsNot Nothing AndAlso Not String.IsNullOrEmpty(o.OrderPDF.FileID)
		}
		' The Extra entries carry the order type, address, discount and PDF id that
		' ZetInTaltenixAsync and later calls read back.
		aankoop.Extra(ExtraOrderType) = o.OrderType
		aankoop.Extra(ExtraStraat) = partij.Street
		aankoop.Extra(ExtraPostcode) = partij.ZipCode
		aankoop.Extra(ExtraGemeente) = partij.City
		aankoop.Extra(ExtraLand) = partij.CountryCode
		' Discount entries are added only when Billit has them; without them, ZetInTaltenixAsync's
		' lookup yields 0.
		If o.PaymentDiscountPercentage.HasValue Then
			aankoop.Extra(ExtraKortingPct) = o.PaymentDiscountPercentage.Value.ToString(CultureInfo.InvariantCulture)
		End If
		If o.PaymentDiscountAmount.HasValue Then
			aankoop.Extra(ExtraKorting) = o.PaymentDiscountAmount.Value.ToString(CultureInfo.InvariantCulture)
		End If
		If aankoop.HeeftPdf Then
			aankoop.Extra(ExtraPdf) = o.OrderPDF.FileID
		End If
		Return aankoop
	End Function

	''' <summary>
	''' Holds the bytes fetched by BestandenAsync; a file that was absent or failed stays Nothing.
	''' The reason for each failure goes to Meldingen, which ZetInTaltenixAsync adds to its result
	''' message.
	''' </summary>
	Friend Class BillitBestanden
		Public Property Pdf As Byte()
		Public Property Ubl As Byte()
		Public Property Xml As Byte()
		Public Property Meldingen As List(Of String) = New List(Of String)()
	End Class

	''' <summary>
	''' Supplier data that LeverancierAsync matches against existing relations or inserts as a new
	''' one.
	''' </summary>
	Private Class Leverancier
		Public Property Naam As String
		Public Property Btw As String
		Public Property Straat As String
		Public Property Postcode As String
		Public Property Gemeente As String
		Public Property Land As String
	End Class

	''' <summary>
	''' Purchase header for SchrijfAankoopAsync; Soort is 1 for an invoice and 2 for a credit note,
	''' and goes to purchase.type.
	''' </summary>
	Private Class Aankoopkop
		Public Property Factuurnummer As String
		Public Property Datum As Date
		Public Property Omschrijving As String
		Public Property Excl As Double
		Public Property Incl As Double
		Public Property BtwBedrag As Double
		Public Property KortingPct As Double
		Public Property Korting As Double
		Public Property Soort As Integer
	End Class

	''' <summary>
	''' One purchase line; BtwCode is a TALTENIX code made by BtwCodeUitPercentage.
	''' </summary>
	Private Class Aankooplijn
		Public Property Omschrijving As String
		Public Property CallId As String
		Public Property Aantal As Double
		Public Property Prijs As Double
		Public Property BtwCode As Integer
	End Class

	''' <summary>
	''' Filled by Dapper from SqlKop by column alias; RelId stays Nothing when the LEFT JOIN finds
	''' no relation.
	''' </summary>
	Private Class Factuurkop
		Public Property Id As String
		Public Property Soort As Integer
		Public Property RelatieId As Integer?
		Public Property Naam As String
		Public Property Ref As String
		Public Property Ogm As String
		Public Property Datum As Date?
		Public Property Vervaldatum As Date?
		Public Property BtwType As Integer?
		Public Property BtwCode As Integer?
		Public Property ContactEmail As String
		Public Property RelId As Integer?
		Public Property RelBtw As String
		Public Property RelTel As String
		Public Property RelEmail As String
		Public Property RelNummer As String
		Public Property RelLand As Integer?
		Public Property RelGemeente As String
		Public Property RelStraat As String
		Public Property RelPostcode As String
		Public Property RelGsm As String
		Public Property RelNaam As String
	End Class

	''' <summary>
	''' Object properties accept whatever SQL type the columns have; VerkoopEenAsync converts them
	''' with Convert and the invariant culture.
	''' </summary>
	Private Class Factuurlijn
		Public Property vat_code As Object
		Public Property vat_type As Object
		Public Property ehp As Object
		Public Property qty As Object
		Public Property call_id As String
		Public Property descr As String
	End Class

	''' <summary>
	''' Returns the supplier id plus a fragment for the result message. Without a VAT number, or
	''' with one that has no digits, the purchase gets supplier 0. Matching compares the digits of
	''' the Billit number with each supplier's vat after FilterNumeriek and removal of dots, lowest
	''' id first, so Billit "BE0123456789" matches a stored "BE 0123.456.789". Signs that
	''' FilterNumeriek keeps, such as "-", stay in the stored value and prevent a match.
	''' </summary>
	Private Async Function LeverancierAsync(conn As SqlConnection, tx As SqlTransaction, lev As Leverancier) As Task(Of (Integer, String))
		If String.IsNullOrEmpty(lev.Btw) Then
			Return (0, ", zonder leverancier (geen btw-nummer in Billit)")
		End If
		Dim leverancierCijfers As New String(lev.Btw.Where(Function(c) Char.IsDigit(c)).ToArray())
		If leverancierCijfers = "" Then
			Return (0, String.Format(", zonder leverancier (btw-nummer '{0}' zonder cijfers)", lev.Btw))
		End If
		' All supplier relations with a VAT number are read inside the transaction and compared
		' one by one in memory.
		For Each rel As (Integer, String) In Await conn.QueryAsync(Of (Integer, String))("SELECT id, vat FROM TALTENIX.relation WHERE ISNULL(tp_supplier, 0) <> 0 AND vat IS NOT NULL ORDER BY id", Nothing, tx)
			If FilterNumeriek(rel.Item2).Replace(".", "") = leverancierCijfers Then
				Return (rel.Item1, String.Format(", leverancier {0}", rel.Item1))
			End If
		Next
		' Country 1 is used for empty or Belgian spellings and 2 for everything else; the country
		' also picks vat_type and ventcode in the insert.
		Dim land As Integer = 2
		Dim landNaam As String = If(lev.Land, "").Trim().ToUpperInvariant()
		If landNaam = "" OrElse landNaam = "BELGIUM" OrElse landNaam = "BELGIE" OrElse landNaam = "BELGIQUE" OrElse landNaam = "BE" Then
			land = 1
		End If
		Dim postcode As String = lev.Postcode
		' Belgian postcodes get the "BE" prefix, so "9000" becomes "BE9000"; one that already
		' starts with "BE" is left alone.
		If land = 1 AndAlso Not String.IsNullOrEmpty(postcode) AndAlso Not postcode.StartsWith("BE", StringComparison.Ordinal) Then
			postcode = "BE" & postcode
		End If
		' The new supplier id is also max+1, so it can raise the key conflict that makes
		' ZetInTaltenixAsync try again.
		Dim nieuwId As Integer = Await Nummering.MaxPlusEenAsync(conn, tx, "TALTENIX.relation", "id", 1, "", Nothing)
		' The new relation is a supplier with tp_supplier 1 and fixed defaults. Name, street, city
		' and postcode go through Leeg, so empty values become NULL. The insert runs in the
		' caller's transaction and disappears with its rollback.
		Await conn.ExecuteAsync(vbCrLf &
			"INSERT INTO TALTENIX.relation" & vbCrLf &
			"(" & vbCrLf &
			"    archive, bank1, bank2, bic1, cash_discount," & vbCrLf &
			"    chemistry_allowance, chemistry_allowance_amount, city, country, credit_restriction," & vbCrLf &
			"    currency, date, distance, email, fl_approved," & vbCrLf &
			"    fl_blocked, fl_chemistry_allowance, fl_credit_restriction, fl_outlook, fl_has_pricing," & vbCrLf &
			"    fl_noinvoicepdf, fl_noinvoiceubl, franco_supp_amount, iban1, id," & vbCrLf &
			"    internet, language, language_subcontract, mobile, name," & vbCrLf &
			"    payment_term, payment_term_supplier, price_type, pricing_salesestimate_id, reduction_group," & vbCrLf &
			"    ref, ref_supp, remark, street, tel1," & vbCrLf &
			"    title, tp_customer, tp_followup, tp_invoice_address, tp_other," & vbCrLf &
			"    tp_subcontract, tp_supplier, ts_crea, ts_modif, user_crea," & vbCrLf &
			"    user_modif, vat, vat_code, vat_code_supplier, vat_type," & vbCrLf &
			"    ventcode, zipcode, zipcode_extension" & vbCrLf &
			")" & vbCrLf &
			"VALUES" & vbCrLf &
			"(" & vbCrLf &
			"    0, 0, 0, N'', 0," & vbCrLf &
			"    0, 0, @gemeente, @land, 0," & vbCrLf &
			"    1, GETDATE(), 0, NULL, 1," & vbCrLf &
			"    0, 0, 0, 1, 0," & vbCrLf &
			"    0, 0, 0, N'', @id," & vbCrLf &
			"    0, 1, 1, N'', @naam," & vbCrLf &
			"    4, 0, 1, 0, 0," & vbCrLf &
			"    N'', NULL, N'', @straat, N''," & vbCrLf &
			"    0, 0, 0, 0, 0," & vbCrLf &
			"    0, 1, GETDATE(), GETDATE(), @wie," & vbCrLf &
			"    @wie, @btw, 1, 5, @btwType," & vbCrLf &
			"    @ventcode, @postcode, N''" & vbCrLf &
			")",
			New With {.gemeente = Leeg(lev.Gemeente), .land = land, .id = nieuwId, .naam = Leeg(lev.Naam), .straat = Leeg(lev.Straat), .wie = Wie, .btw = lev.Btw, .btwType = If(land = 1, 2, 5), .ventcode = If(land = 1, 1, 51), .postcode = Leeg(postcode)},
			tx)
		Return (nieuwId, String.Format(", nieuwe leverancier {0}", nieuwId))
	End Function

	''' <summary>
	''' Writes one purchase and its lines in the caller's transaction and returns the new purchase
	''' id and journal number. The journal number is taken under the lock before the purchase
	''' insert.
	''' </summary>
	Private Async Function SchrijfAankoopAsync(conn As SqlConnection, tx As SqlTransaction, kop As Aankoopkop, lijnen As List(Of Aankooplijn), leverancierId As Integer, leverancierNaam As String, leverdatum As Date) As Task(Of (Integer, String))
		' The description goes into TALTENIX.txt first, because the purchase's remark column holds
		' this txt_id rather than the text.
		Dim txtId As Integer = Await Nummering.MaxPlusEenAsync(conn, tx, "TALTENIX.txt", "txt_id", 1, "", Nothing)
		Await conn.ExecuteAsync("INSERT INTO TALTENIX.txt (txt, txt_id) VALUES (@txt, @txtId)", New With {.txt = kop.Omschrijving, .txtId = txtId}, tx)
		' UPDLOCK with HOLDLOCK keeps the range locked until the transaction ends, so a second
		' import waits here instead of reading the same highest journal. Only type-1 purchases are
		' read, while this purchase's type comes from kop.Soort, so credit notes also draw from
		' that sequence.
		Dim hoogste As String = Await conn.ExecuteScalarAsync(Of String)("SELECT ISNULL(MAX(acc_journal), N'0') FROM TALTENIX.purchase WITH (UPDLOCK, HOLDLOCK) WHERE [type] = 1", Nothing, tx)
		Dim journaal As String = VolgendJournaal(hoogste)
		' The id comes from max+1 and can collide with a concurrent insert. The resulting key
		' conflict is what the retry loop in ZetInTaltenixAsync catches.
		Dim aankoopId As Integer = Await Nummering.MaxPlusEenAsync(conn, tx, "TALTENIX.purchase", "id", 1, "", Nothing)
		' Supplier city, country, reference, street, title, VAT and zipcode are copied by
		' subqueries from the relation row with id @lev; with supplier 0, they come from a
		' relation 0 if one exists and are NULL otherwise. The amount to pay and the balance are
		' both the incl total, and the invoice, book and expiry dates all take the purchase date.
		Await conn.ExecuteAsync(vbCrLf &
			"INSERT INTO TALTENIX.purchase (" & vbCrLf &
			"    acc_dossier_id, acc_journal, acc_ledger, approve_name1, approve_name2, approve_name3, approve_remark1, approve_remark2," & vbCrLf &
			"    approve_remark3, approve1, approve2, approve3," & vbCrLf &
			"    cur, currencies, customer_id," & vbCrLf &
			"    date_end, date_expiration, date_transcript, disc_amount, dossier_id," & vbCrLf &
			"    fl_active, fl_approve_accountancy, fl_approve_payment, fl_deduction_obligation," & vbCrLf &
			"    fl_finished, fl_has_attachments, fl_manual_booking, fl_paid, fl_transfered, fl_transfered_accountancy, fl_project_manager, ic_vat, id," & vbCrLf &
			"    invoice_book_date, invoice_date, invoice_id," & vbCrLf &
			"    mc_vat, mvh, non_recup, not_submitted, ogm, order_price, order_price_paid, order_price_saldo, order_to_pay," & vbCrLf &
			"    payment_discount, payment_ref, payment_remark, project_id, project_name," & vbCrLf &
			"    rate, ref, remark, remark1, remark2, resource_1, resource_2, scanned_invoice_loc, status, supplier_city, supplier_country, supplier_id, supplier_name," & vbCrLf &
			"    supplier_ref, supplier_street, supplier_title, supplier_vat, supplier_zipcode, surplus_to_stock," & vbCrLf &
			"    total_price_excl, total_price_incl, total_purchase, total_to_book, transcript_amount, ts_crea, ts_modif," & vbCrLf &
			"    type, ubl_loc, user_crea, user_modif, vat_amount, vat_code, vat_type, workdoc_id, workdoc_remark" & vbCrLf &
			")" & vbCrLf &
			"VALUES (" & vbCrLf &
			"    N'', @journaal, N'AAN', N'', N'', N'', N'', N'', N'', 0, 0, 0, 1, 0, 0," & vbCrLf &
			"    @datum, @datum, @datum, @korting, N''," & vbCrLf &
			"    1, 0, 0, 0," & vbCrLf &
			"    1, 0, 0, 0, 0, 0, 0, 0, @id," & vbCrLf &
			"    @datum, @datum, @factuurnummer," & vbCrLf &
			"    0, @excl, 0, 0, N'', @incl, 0, @incl, @incl," & vbCrLf &
			"    @kortingPct, N'', N'', N'', N''," & vbCrLf &
			"    0, N'', @txtId, N'', N'', N'', N'', N'', 0," & vbCrLf &
			"    (SELECT city FROM TALTENIX.relation WHERE id = @lev), (SELECT country FROM TALTENIX.relation WHERE id = @lev), @lev, @naam," & vbCrLf &
			"    (SELECT ISNULL(ref_supp, N'') FROM TALTENIX.relation WHERE id = @lev), (SELECT street FROM TALTENIX.relation WHERE id = @lev)," & vbCrLf &
			"    (SELECT title FROM TALTENIX.relation WHERE id = @lev), (SELECT vat FROM TALTENIX.relation WHERE id = @lev)," & vbCrLf &
			"    (SELECT zipcode FROM TALTENIX.relation WHERE id = @lev), 0," & vbCrLf &
			"    @excl, @incl, @incl, @incl, 0, GETDATE(), GETDATE()," & vbCrLf &
			"    @soort, N'', @wie, @wie, @btwBedrag, 1, 2, N'', N''" & vbCrLf &
			")",
			New With {.journaal = journaal, .datum = kop.Datum, .korting = kop.Korting, .id = aankoopId, .factuurnummer = kop.Factuurnummer, .excl = kop.Excl, .incl = kop.Incl, .kortingPct = kop.KortingPct, .txtId = txtId, .lev = leverancierId, .naam = If(leverancierNaam, ""), .soort = kop.Soort, .wie = Wie, .btwBedrag = kop.BtwBedrag},
			tx)
		Dim seq As Integer = 0
		For Each lijn As Aankooplijn In lijnen
			seq += 1
			' Each line's quantity fills the ordered, current-delivery and to-book quantities. The
			' price fills both costprice and unit_price, and delivery_date gets the import time
			' passed in.
			Await conn.ExecuteAsync(vbCrLf &
				"INSERT INTO TALTENIX.purchase_order_line" & vbCrLf &
				"(" & vbCrLf &
				"    art_id, art_type, auvibel, backorder, bebat, call_id, catalog_price," & vbCrLf &
				"    costprice, delivery_date, descr, difference, discount, estimate_seq_nr, invoice, location_id," & vbCrLf &
				"    measuring_type, order_seq_nr, ordered, orderprice, position, price_type, project_id, project_stage, purchase_id, quantity," & vbCrLf &
				"    quantity_current_delivery, quantity_delivered, quantity_last_delivery, quantity_surplus, quantity_to_book," & vbCrLf &
				"    recupel, recupel_excl, reduction_group, ref_supplier, seq_nr, st_sales_price, transfer_id, transfer_type," & vbCrLf &
				"    ts_crea, ts_modif, type, unit, unit_price, user_crea, user_modif, validation_type, vat_code, vat_type, weight" & vbCrLf &
				")" & vbCrLf &
				"VALUES" & vbCrLf &
				"(" & vbCrLf &
				"    0, 1, 0, 0, 0, @callId, 0," & vbCrLf &
				"    @prijs, @leverdatum, @omschrijving, 0, 0, 0, NULL, 0," & vbCrLf &
				"    0, 0, 0, 0, 0, 0, N'', N'', @id, @aantal," & vbCrLf &
				"    @aantal, 0, 0, 0, @aantal," & vbCrLf &
				"    0, 0, N'', N'', @seq, 0, 0, N''," & vbCrLf &
				"    GETDATE(), GETDATE(), 1, N'STUK', @prijs, @wie, @wie, 0, @btwCode, 2, 0" & vbCrLf &
				")",
				New With {.callId = Leeg(lijn.CallId), .prijs = lijn.Prijs, .leverdatum = leverdatum, .omschrijving = Leeg(lijn.Omschrijving), .id = aankoopId, .aantal = lijn.Aantal, .seq = seq, .wie = Wie, .btwCode = lijn.BtwCode},
				tx)
		Next
		Return (aankoopId, journaal)
	End Function

	''' <summary>
	''' Reads a Billit list and follows NextLink until it is empty. The response root may be the
	''' array itself or an object whose Items field holds it. Each element is cloned because its
	''' JsonDocument is disposed after the page. A relative NextLink is joined to BasisUrl with
	''' exactly one slash.
	''' </summary>
	Private Async Function LijstAsync(relatief As String, annuleer As CancellationToken) As Task(Of List(Of JsonElement))
		Dim items As New List(Of JsonElement)()
		Dim url As String = BasisUrl & relatief
		Dim gezien As New HashSet(Of String)(StringComparer.Ordinal)
		' Add returns False for a URL already read, and Count passes 1000 on the 1001st distinct
		' URL. Either way the loop ends without an error and returns the items read so far.
		Do While gezien.Add(url) AndAlso gezien.Count <= 1000
			Using vraag As HttpRequestMessage = MaakVraag(HttpMethod.Get, url)
				Using antwoord As HttpResponseMessage = Await Ctx.Http.SendAsync(vraag, annuleer)
					Dim inhoud As String = Await antwoord.Content.ReadAsStringAsync(annuleer)
					' A failed page throws BillitFout with the status, and the items already read
					' are lost.
					If Not antwoord.IsSuccessStatusCode Then
						Throw New BillitFout(Foutmelding(CInt(antwoord.StatusCode), antwoord.ReasonPhrase, inhoud), CInt(antwoord.StatusCode))
					End If
					Using doc As JsonDocument = JsonDocument.Parse(inhoud)
						Dim root As JsonElement = doc.RootElement
						Dim lijst As JsonElement = If(root.ValueKind = JsonValueKind.Array, root, BillitJson.Veld(root, "Items"))
						If lijst.ValueKind = JsonValueKind.Array Then
							For Each element As JsonElement In lijst.EnumerateArray()
								items.Add(element.Clone())
							Next
						End If
						Dim volgende As String = BillitJson.Tekst(root, "NextLink")
						If String.IsNullOrWhiteSpace(volgende) Then
							Exit Do
						End If
						url = If(Uri.IsWellFormedUriString(volgende, UriKind.Absolute), volgende, BasisUrl & If(volgende.StartsWith("/"), "", "/") & volgende)
					End Using
				End Using
			End Using
		Loop
		Return items
	End Function

	''' <summary>
	''' Throws BillitFout on a non-2xx status, and a body that is not JSON throws JsonException. The
	''' root is cloned so it outlives the disposed document.
	''' </summary>
	Private Async Function EenAsync(relatief As String, annuleer As CancellationToken) As Task(Of JsonElement)
		Using vraag As HttpRequestMessage = MaakVraag(HttpMethod.Get, BasisUrl & relatief)
			Using antwoord As HttpResponseMessage = Await Ctx.Http.SendAsync(vraag, annuleer)
				Dim inhoud As String = Await antwoord.Content.ReadAsStringAsync(annuleer)
				If Not antwoord.IsSuccessStatusCode Then
					Throw New BillitFout(Foutmelding(CInt(antwoord.StatusCode), antwoord.ReasonPhrase, inhoud), CInt(antwoord.StatusCode))
				End If
				Using doc As JsonDocument = JsonDocument.Parse(inhoud)
					Return doc.RootElement.Clone()
				End Using
			End Using
		End Using
	End Function

	''' <summary>
	''' FileContent holds the file as base64. A missing or empty value gives an empty array; invalid
	''' base64 throws FormatException, which BestandenAsync catches.
	''' </summary>
	Private Async Function BestandAsync(fileId As String, annuleer As CancellationToken) As Task(Of Byte())
		Dim inhoud As String = BillitJson.Tekst(Await EenAsync("/v1/files/" & fileId, annuleer), "FileContent")
		Return If(String.IsNullOrEmpty(inhoud), Array.Empty(Of Byte)(), Convert.FromBase64String(inhoud))
	End Function

	''' <summary>
	''' Returns the status, reason phrase and body instead of throwing on a non-2xx status, so
	''' callers can log the answer before deciding.
	''' </summary>
	Private Async Function PostAsync(relatief As String, json As String, annuleer As CancellationToken) As Task(Of (Integer, String, String))
		Using vraag As HttpRequestMessage = MaakVraag(HttpMethod.Post, BasisUrl & relatief, New StringContent(json, Encoding.UTF8, "application/json"))
			Using antwoord As HttpResponseMessage = Await Ctx.Http.SendAsync(vraag, annuleer)
				Return (CInt(antwoord.StatusCode), antwoord.ReasonPhrase, Await antwoord.Content.ReadAsStringAsync(annuleer))
			End Using
		End Using
	End Function

	''' <summary>
	''' An empty string means success, and any other text is the message to show. The probe asks for
	''' today's income orders, a small request that still needs a valid key and party. A network
	''' failure or a time-out becomes a message; a cancellation by the caller is not caught.
	''' </summary>
	Public Overrides Async Function TestAsync(annuleer As CancellationToken) As Task(Of String)
		If Ctx.Geheim("billit.apikey") = "" Then
			Return "Vul eerst de API-sleutel van Billit in."
		End If
		Dim url As String = BasisUrl & "/v1/orders?$filter=OrderDirection eq 'Income' and OrderDate ge datetime'" & Date.Today.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & "'"
		Try
			Using vraag As HttpRequestMessage = MaakVraag(HttpMethod.Get, url)
				Using antwoord As HttpResponseMessage = Await Ctx.Http.SendAsync(vraag, annuleer)
					If antwoord.IsSuccessStatusCode Then
						Return ""
					End If
					Return Foutmelding(CInt(antwoord.StatusCode), antwoord.ReasonPhrase, Await antwoord.Content.ReadAsStringAsync(annuleer))
				End Using
			End Using
		Catch ex As HttpRequestException
			Return String.Format("Billit is niet bereikbaar ({0}): {1}", BasisUrl, ex.Message)
		Catch ex As TaskCanceledException When Not annuleer.IsCancellationRequested
			Return String.Format("Billit antwoordt niet ({0}, time-out).", BasisUrl)
		End Try
	End Function

	''' <summary>
	''' Gives one result per document handled. An error in one document is recorded and the loop
	''' goes on. A cancellation records the interrupted document and stops, so later documents get
	''' no result.
	''' </summary>
	Public Overrides Async Function VerkoopAsync(documenten As IList(Of Documentsleutel), proef As Boolean, voortgang As IProgress(Of String), annuleer As CancellationToken) As Task(Of List(Of BoekhoudResultaat))
		Dim resultaten As New List(Of BoekhoudResultaat)()
		Dim teller As Integer = 0
		For Each d As Documentsleutel In documenten
			If annuleer.IsCancellationRequested Then
				Exit For
			End If
			teller += 1
			If voortgang IsNot Nothing Then
				voortgang.Report(String.Format("Billit: {0} {1} ({2}/{3})", If(d.Soort = 2, "creditnota", "factuur"), d.Id, teller, documenten.Count))
			End If
			Dim resultaat As New BoekhoudResultaat()
			resultaat.Sleutel = d.Id
			resultaat.Soort = d.Soort
			Try
				Await VerkoopEenAsync(d, proef, resultaat, annuleer)
			Catch ex As OperationCanceledException When annuleer.IsCancellationRequested
				resultaat.Ok = False
				resultaat.Proef = False
				resultaat.Melding = "Afgebroken tijdens het versturen: kijk in Billit na of deze factuur er toch staat."
				resultaten.Add(resultaat)
				Exit For
			Catch ex As Exception
				resultaat.Ok = False
				resultaat.Proef = False
				' BillitFout messages are already complete; other exceptions get the "Fout: "
				' prefix.
				resultaat.Melding = If(TypeOf ex Is BillitFout, ex.Message, "Fout: " & ex.Message)
			End Try
			resultaten.Add(resultaat)
		Next
		Return resultaten
	End Function

	''' <summary>
	''' Checks the document in the database, renders its PDF and builds the Billit order and
	''' customer. Then it either logs the plan (proef) or resolves the customer and posts the order.
	''' Each failure before posting sets only r.Melding and returns without setting r.Ok.
	''' </summary>
	Private Async Function VerkoopEenAsync(d As Documentsleutel, proef As Boolean, r As BoekhoudResultaat, annuleer As CancellationToken) As Task
		Dim wat As String = If(d.Soort = 2, "Creditnota", "Factuur")
		Dim landCode As String = Nothing
		Dim kop As Factuurkop
		Dim lijnen As List(Of Factuurlijn)
		' The connection is closed before the PDF and the HTTP calls, so it is not held while
		' Billit answers.
		Using conn As SqlConnection = Await Ctx.Db.OpenAsync(annuleer)
			kop = Await conn.QueryFirstOrDefaultAsync(Of Factuurkop)(New CommandDefinition(SqlKop, New With {.id = d.Id, .soort = d.Soort}, Nothing, Nothing, Nothing, CommandFlags.Buffered, annuleer))
			If kop Is Nothing Then
				r.Melding = String.Format("{0} {1} staat niet in TALTENIX.", wat, d.Id)
				Return
			End If
			Dim fouten As New List(Of String)()
			' Checks are collected so one message names every missing field at once, such as "Niet
			' naar Billit: geen btw-type, geen btw-code."
			If Not kop.RelId.HasValue OrElse kop.RelatieId.GetValueOrDefault() = 0 Then
				fouten.Add("geen klant gekoppeld")
			End If
			If S(kop.Naam) = "" Then
				fouten.Add("geen naam op de factuur")
			End If
			If kop.BtwType.GetValueOrDefault() = 0 Then
				fouten.Add("geen btw-type")
			End If
			If kop.BtwCode.GetValueOrDefault() = 0 Then
				fouten.Add("geen btw-code")
			End If
			If fouten.Count > 0 Then
				r.Melding = String.Format("Niet naar Billit: {0}.", String.Join(", ", fouten))
				Return
			End If
			lijnen = (Await conn.QueryAsync(Of Factuurlijn)(New CommandDefinition(SqlLijnen, New With {.id = d.Id, .soort = d.Soort}, Nothing, Nothing, Nothing, CommandFlags.Buffered, annuleer))).ToList()
			If kop.RelLand.HasValue Then
				' The country code is the first two characters of the description in the code
				' table (code 9) for the relation's country value, with the table name prefixed by
				' Ctx.Db.Sys. If no row is found the result is Nothing, and the customer is sent
				' without a country.
				landCode = Await conn.ExecuteScalarAsync(Of String)(New CommandDefinition(String.Format("SELECT TOP (1) ISNULL(descr_l1, N'') FROM {0}code WHERE code = 9 AND [value] = @land", Ctx.Db.Sys), New With {.land = kop.RelLand.Value}, Nothing, Nothing, Nothing, CommandFlags.Buffered, annuleer))
				If landCode IsNot Nothing AndAlso landCode.Length > 2 Then
					landCode = landCode.Substring(0, 2)
				End If
			End If
		End Using

		Dim pdf As Byte() = Nothing
		' A PDF is required, so a failed render, Nothing or an empty array stops the document
		' before anything is sent; a cancellation passes through to VerkoopAsync.
		Try
			pdf = Await Ctx.FactuurPdfAsync.Invoke(d.Id, d.Soort)
		Catch ex As Exception When Not TypeOf ex Is OperationCanceledException
			r.Melding = String.Format("De PDF van de {0} maken lukte niet ({1}); Billit vraagt ze verplicht.", wat.ToLowerInvariant(), ex.Message)
			Return
		End Try
		If pdf Is Nothing OrElse pdf.Length = 0 Then
			r.Melding = String.Format("Geen PDF van de {0}: niet naar Billit gestuurd (Billit vraagt de PDF verplicht).", wat.ToLowerInvariant())
			Return
		End If

		Dim nummerTekst As String = S(kop.Id)
		' OrderType is "Invoice" only for soort 1; every other soort is sent as "CreditNote". A
		' missing expiry date is sent as 0001-01-01 from Date.MinValue, while a missing order date
		' is sent as null.
		Dim verkoop As New BillitVerkooporder With {
			.OrderNumber = nummerTekst,
			.OrderType = If(d.Soort = 1, "Invoice", "CreditNote"),
			.OrderDate = If(kop.Datum.HasValue, kop.Datum.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture), Nothing),
			.ExpiryDate = If(kop.Vervaldatum, Date.MinValue).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture),
			.OrderTitle = String.Format("{0} {1}", nummerTekst, S(kop.RelNaam)),
			.Reference = S(kop.Ref),
			.PaymentReference = S(kop.Ogm),
			.PdfNaam = String.Format("Factuur_{0}.pdf", nummerTekst),
			.Pdf = pdf
		}
		For Each lijn As Factuurlijn In lijnen
			' The Object columns are converted with the invariant culture, and vat_code and
			' vat_type become a percentage and a Billit type through BtwPercentage and
			' BillitBtwType.
			verkoop.Lijnen.Add(New BillitVerkooplijn With {
				.Description = If(lijn.descr, ""),
				.Quantity = Convert.ToDecimal(lijn.qty, CultureInfo.InvariantCulture),
				.UnitPriceExcl = Convert.ToDecimal(lijn.ehp, CultureInfo.InvariantCulture),
				.Reference = If(lijn.call_id, ""),
				.VATPercentage = BtwPercentage(Convert.ToInt32(lijn.vat_code, CultureInfo.InvariantCulture)),
				.VATType = BillitBtwType(Convert.ToInt32(lijn.vat_type, CultureInfo.InvariantCulture))
			})
		Next
		' Shifted VAT is set when the header type or any line maps to Billit type 3.
		verkoop.VATShifted = BillitBtwType(kop.BtwType.GetValueOrDefault()) = 3 OrElse verkoop.Lijnen.Any(Function(x) x.VATType.GetValueOrDefault() = 3)

		' The invoice's own contact address takes precedence over the relation's e-mail.
		Dim email As String = If(String.IsNullOrWhiteSpace(kop.ContactEmail), If(kop.RelEmail, ""), kop.ContactEmail)
		Dim btw As String = NormaliseerBtw(S(kop.RelBtw))
		' A VAT number counts only when the normalised value is longer than 2 characters. That one
		' test sets VATNumber, VATLiable and SendUBL together, so a customer without one is sent
		' as not liable and without UBL.
		Dim klant As New BillitNieuweKlant With {
			.Phone = NormaliseerTelefoon(S(kop.RelTel)),
			.Mobile = NormaliseerTelefoon(S(kop.RelGsm)),
			.Nr = S(kop.RelNummer),
			.Name = S(kop.RelNaam),
			.VATNumber = If(btw.Length > 2, btw, Nothing),
			.VATLiable = btw.Length > 2,
			.Email = S(email),
			.Street = S(kop.RelStraat),
			.Zipcode = S(kop.RelPostcode),
			.City = S(kop.RelGemeente),
			.CountryCode = landCode,
			.SendUBL = btw.Length > 2
		}
		Dim log As New StringBuilder()
		' The API key is never written to the log; only the party id is shown.
		Dim headers As String = String.Format("Headers: Accept: application/json · apikey: (verborgen) · partyID: {0}", Ctx.Waarde("billit.partyid", ""))

		' No HTTP call is made in a trial run. The log lists the customer searches in the same
		' order as KlantAsync, then the customer body and the order body. The result is marked
		' both Ok and Proef.
		If proef Then
			log.AppendLine(String.Format("PROEF: niets verstuurd naar Billit ({0}).", BasisUrl)).AppendLine(headers).AppendLine()
			log.AppendLine("De klant, bij een echte verzending (de eerste vraag die iets vindt, wint):")
			Dim stap As Integer = 0
			If btw <> "" Then
				stap += 1
				log.AppendLine(String.Format("  {0}. GET /v1/parties?$filter=VATNumber eq '{1}'", stap, btw))
				log.AppendLine(String.Format("     niets gevonden: GET /v1/parties?$filter=VATNumber eq 'BE{0}'", btw))
			End If
			If klant.Nr <> "" Then
				stap += 1
				log.AppendLine(String.Format("  {0}. GET /v1/parties?$filter=Nr eq '{1}'", stap, klant.Nr))
			End If
			If klant.Email <> "" Then
				stap += 1
				log.AppendLine(String.Format("  {0}. GET /v1/parties?$filter=Email eq '{1}'", stap, klant.Email))
			End If
			stap += 1
			log.AppendLine(String.Format("  {0}. niets gevonden: nieuwe klant, POST /v1/parties", stap) & If(kop.RelLand.HasValue, "", " (zonder land: relation.country is leeg)"))
			log.AppendLine(klant.Json())
			log.AppendLine("CustomerID wordt de gevonden of nieuwe PartyID (hieronder null).").AppendLine()
			log.AppendLine("POST /v1/orders").Append(verkoop.Json(False))
			r.Ok = True
			r.Proef = True
			r.Inhoud = log.ToString()
			r.Melding = String.Format("Proef: klaar voor Billit, niets verstuurd ({0} lijnen, PDF {1} bytes).", verkoop.Lijnen.Count, pdf.Length)
			Return
		End If

		log.AppendLine(String.Format("Naar Billit ({0}) op {1:yyyy-MM-dd HH:mm:ss}.", BasisUrl, Date.Now)).AppendLine(headers).AppendLine()
		Try
			' A failed customer lookup or creation stops the document before the order is posted,
			' and the log so far is kept in r.Inhoud.
			verkoop.CustomerID = Await KlantAsync(btw, klant, log, annuleer)
		Catch ex As Exception When Not TypeOf ex Is OperationCanceledException
			log.AppendLine("De klant zoeken of aanmaken lukte niet: " & ex.Message)
			r.Inhoud = log.ToString()
			r.Melding = "De klant in Billit zoeken of aanmaken lukte niet: " & ex.Message
			Return
		End Try
		log.AppendLine().AppendLine("POST /v1/orders").Append(verkoop.Json(False))
		r.Inhoud = log.ToString()
		' The log shows verkoop.Json(False), while the body sent is verkoop.Json(True).
		Dim antwoord As (Integer, String, String) = Await PostAsync("/v1/orders", verkoop.Json(True), annuleer)
		r.Inhoud &= Environment.NewLine & Environment.NewLine & String.Format("Antwoord: {0} {1}", antwoord.Item1, Kort(antwoord.Item3, 2000))
		' Success needs a 2xx status and a body that Nummer reads as a non-zero id, which becomes
		' ExternId. A 2xx with an unreadable body or with id 0 is reported as a failure.
		If Not Gelukt(antwoord.Item1) Then
			r.Melding = Foutmelding(antwoord.Item1, antwoord.Item2, antwoord.Item3)
		Else
			Dim billitId As Long? = Nummer(antwoord.Item3)
			If Not billitId.HasValue Then
				r.Melding = "Billit gaf geen nummer terug: " & Kort(antwoord.Item3, 300)
			ElseIf billitId.Value = 0L Then
				r.Melding = "Billit gaf ID 0 terug: de factuur kon niet verzonden worden."
			Else
				r.Ok = True
				r.ExternId = billitId.Value.ToString(CultureInfo.InvariantCulture)
				r.Melding = String.Format("Naar Billit gestuurd (Billit-ID {0}, klant {1}).", billitId.Value, If(verkoop.CustomerID.HasValue, verkoop.CustomerID.Value.ToString(CultureInfo.InvariantCulture), "onbekend"))
			End If
		End If
	End Function

	''' <summary>
	''' Searches in a fixed order and stops at the first hit: VAT number, the same number with "BE"
	''' in front, customer number, then e-mail. With btw "0123456789" the second search is for
	''' "BE0123456789". Only when every search is empty is a new party posted. Each request and its
	''' count go to uitleg, and a failed creation throws BillitFout.
	''' </summary>
	Private Async Function KlantAsync(btw As String, nieuw As BillitNieuweKlant, uitleg As StringBuilder, annuleer As CancellationToken) As Task(Of Integer?)
		If btw <> "" Then
			Dim btwPad As String = String.Format("/v1/parties?$filter=VATNumber eq '{0}'", FilterWaarde(btw))
			Dim gevonden As List(Of JsonElement) = Await LijstAsync(btwPad, annuleer)
			uitleg.AppendLine(String.Format("GET {0} → {1}", btwPad, gevonden.Count))
			If gevonden.Count = 0 Then
				btwPad = String.Format("/v1/parties?$filter=VATNumber eq 'BE{0}'", FilterWaarde(btw))
				gevonden = Await LijstAsync(btwPad, annuleer)
				uitleg.AppendLine(String.Format("GET {0} → {1}", btwPad, gevonden.Count))
			End If
			If gevonden.Count > 0 Then
				Return GevondenKlant(gevonden(0), "btw-nummer", uitleg)
			End If
		End If
		If nieuw.Nr <> "" Then
			Dim nrPad As String = String.Format("/v1/parties?$filter=Nr eq '{0}'", FilterWaarde(nieuw.Nr.Trim()))
			Dim opNummer As List(Of JsonElement) = Await LijstAsync(nrPad, annuleer)
			uitleg.AppendLine(String.Format("GET {0} → {1}", nrPad, opNummer.Count))
			If opNummer.Count > 0 Then
				Return GevondenKlant(opNummer(0), "klantnummer", uitleg)
			End If
		End If
		If nieuw.Email <> "" Then
			Dim emailPad As String = String.Format("/v1/parties?$filter=Email eq '{0}'", FilterWaarde(nieuw.Email))
			Dim opEmail As List(Of JsonElement) = Await LijstAsync(emailPad, annuleer)
			uitleg.AppendLine(String.Format("GET {0} → {1}", emailPad, opEmail.Count))
			If opEmail.Count > 0 Then
				Return GevondenKlant(opEmail(0), "e-mail", uitleg)
			End If
		End If
		Dim klantJson As String = nieuw.Json()
		uitleg.AppendLine("Niets gevonden: POST /v1/parties").AppendLine(klantJson)
		Dim antwoord As (Integer, String, String) = Await PostAsync("/v1/parties", klantJson, annuleer)
		uitleg.AppendLine(String.Format("Antwoord: {0} {1}", antwoord.Item1, Kort(antwoord.Item3, 500)))
		If Not Gelukt(antwoord.Item1) Then
			Throw New BillitFout(Foutmelding(antwoord.Item1, antwoord.Item2, antwoord.Item3), antwoord.Item1)
		End If
		Dim nieuwId As Integer
		' Billit may answer with a bare id or with a JSON object holding PartyID; both are
		' accepted, and anything else throws BillitFout.
		If Integer.TryParse(antwoord.Item3, NumberStyles.Integer, CultureInfo.InvariantCulture, nieuwId) Then
			Return nieuwId
		End If
		Dim partyId As Integer? = Nothing
		Try
			Using doc As JsonDocument = JsonDocument.Parse(antwoord.Item3)
				partyId = BillitJson.Geheel(doc.RootElement, "PartyID")
			End Using
		Catch ex As JsonException
		End Try
		If Not partyId.HasValue Then
			Throw New BillitFout("Billit maakte de klant aan maar gaf geen PartyID terug: " & Kort(antwoord.Item3, 300), antwoord.Item1)
		End If
		Return partyId
	End Function

	''' <summary>
	''' Reads every Billit party. When a party has no street of its own, the first entry of
	''' Addresses fills street, number, postcode and city. PartyType is tested by substring after
	''' lower-casing, so a party can be customer and supplier at once, or neither.
	''' </summary>
	Public Overrides Async Function RelatiesAsync(annuleer As CancellationToken) As Task(Of List(Of PakketRelatie))
		Dim relaties As New List(Of PakketRelatie)()
		For Each element As JsonElement In Await LijstAsync("/v1/parties", annuleer)
			Dim partij As BillitPartij = BillitPartij.Lees(element)
			Dim adressen As JsonElement = BillitJson.Veld(element, "Addresses")
			If partij.Street Is Nothing AndAlso adressen.ValueKind = JsonValueKind.Array AndAlso adressen.GetArrayLength() > 0 Then
				Dim adres As JsonElement = adressen(0)
				partij.Street = BillitJson.Tekst(adres, "Street")
				partij.StreetNumber = BillitJson.Tekst(adres, "StreetNumber")
				partij.ZipCode = BillitJson.Tekst(adres, "Zipcode")
				partij.City = BillitJson.Tekst(adres, "City")
			End If
			Dim soort As String = If(partij.PartyType, "").ToLowerInvariant()
			relaties.Add(New PakketRelatie With {
				.Code = S(partij.Nr),
				.Naam = S(If(String.IsNullOrWhiteSpace(partij.Name), partij.DisplayName, partij.Name)),
				.Btw = S(partij.VATNumber),
				.Straat = (S(partij.Street) & " " & S(partij.StreetNumber)).Trim(),
				.Postcode = S(partij.ZipCode),
				.Gemeente = S(partij.City),
				.Email = S(partij.Email),
				.IsKlant = soort.Contains("customer"),
				.IsLeverancier = soort.Contains("supplier")
			})
		Next
		Return relaties
	End Function

	''' <summary>
	''' Date.MinValue means no date was chosen and becomes today minus Maanden months. The
	''' OrderDirection check repeats the filter on each returned item, case-insensitively, so an
	''' item with another direction is skipped.
	''' </summary>
	Public Overrides Async Function AankopenAsync(vanaf As Date, annuleer As CancellationToken) As Task(Of List(Of PakketAankoop))
		Dim van As Date = If(vanaf = Date.MinValue, Date.Today.AddMonths(-Maanden), vanaf)
		Dim pad As String = "/v1/orders?$filter=OrderDirection eq 'Cost' and OrderDate ge datetime'" & van.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & "'"
		Dim aankopen As New List(Of PakketAankoop)()
		For Each element As JsonElement In Await LijstAsync(pad, annuleer)
			Dim o As BillitOrder = BillitOrder.Lees(element)
			If String.Equals(o.OrderDirection, "cost", StringComparison.OrdinalIgnoreCase) Then
				aankopen.Add(NaarAankoop(o))
			End If
		Next
		Return aankopen
	End Function

	''' <summary>
	''' Returns Nothing when the order has no PDF file, and an empty array when the file has no
	''' content.
	''' </summary>
	Public Overrides Async Function AankoopPdfAsync(externId As String, annuleer As CancellationToken) As Task(Of Byte())
		Dim o As BillitOrder = BillitOrder.Lees(Await EenAsync("/v1/orders/" & Uri.EscapeDataString(If(externId, "").Trim()), annuleer))
		If o.OrderPDF Is Nothing OrElse String.IsNullOrEmpty(o.OrderPDF.FileID) Then
			Return Nothing
		End If
		Return Await BestandAsync(o.OrderPDF.FileID, annuleer)
	End Function

	''' <summary>
	''' Reads the purchase folder from the first row of the system table; NULL gives "".
	''' </summary>
	Private Async Function AankoopMapAsync() As Task(Of String)
		Using conn As SqlConnection = Await Ctx.Db.OpenAsync(Nothing)
			Dim pad As String = Await conn.ExecuteScalarAsync(Of String)(String.Format("SELECT TOP (1) ISNULL(purchase_path, N'') FROM {0}[system]", Ctx.Db.Sys))
			If pad Is Nothing Then
				pad = ""
			End If
			Return pad
		End Using
	End Function

	''' <summary>
	''' Without an existing folder nothing is imported, and each purchase gets a failure result that
	''' names the folder. Otherwise each purchase is read again from Billit, its files are
	''' downloaded and ZetInTaltenixAsync writes it. An error in one purchase is recorded and the
	''' loop goes on. A cancellation stops the loop without a result for the purchase in progress.
	''' </summary>
	Public Overrides Async Function BinnenhalenAsync(aankopen As IList(Of PakketAankoop), voortgang As IProgress(Of String), annuleer As CancellationToken) As Task(Of List(Of BoekhoudResultaat))
		Dim resultaten As New List(Of BoekhoudResultaat)()
		Dim map As String = Await AankoopMapAsync()
		If String.IsNullOrEmpty(map) OrElse Not Directory.Exists(map) Then
			For Each a As PakketAankoop In aankopen
				resultaten.Add(New BoekhoudResultaat With {
					.Sleutel = a.ExternId,
					.Soort = If(a.IsCreditnota, 2, 1),
					.Melding = String.Format("De map voor aankoopfacturen bestaat niet ('{0}'): stel purchase_path in bij de systeeminstellingen van TALTENIX.", map)
				})
			Next
			Return resultaten
		End If
		Dim teller As Integer = 0
		For Each aankoop As PakketAankoop In aankopen
			If annuleer.IsCancellationRequested Then
				Exit For
			End If
			teller += 1
			If voortgang IsNot Nothing Then
				voortgang.Report(String.Format("Billit: aankoop {0}/{1} ({2})", teller, aankopen.Count, aankoop.Factuurnummer))
			End If
			Dim resultaat As BoekhoudResultaat
			Try
				' PakketAankoop carries no order lines or attachments, so the full order is read
				' again by ExternId.
				Dim detail As BillitOrder = BillitOrder.Lees(Await EenAsync("/v1/orders/" & Uri.EscapeDataString(If(aankoop.ExternId, "").Trim()), annuleer))
				Dim bestanden As BillitBestanden = Await BestandenAsync(detail, annuleer)
				resultaat = Await ZetInTaltenixAsync(aankoop, detail, bestanden, map)
			Catch ex As OperationCanceledException When annuleer.IsCancellationRequested
				Exit For
			Catch ex As Exception
				resultaat = New BoekhoudResultaat With {
					.Sleutel = aankoop.ExternId,
					.Soort = If(aankoop.IsCreditnota, 2, 1),
					.Melding = If(TypeOf ex Is BillitFout, ex.Message, "Ophalen bij Billit lukte niet: " & ex.Message)
				}
			End Try
			resultaten.Add(resultaat)
		Next
		Return resultaten
	End Function

	''' <summary>
	''' Downloads the PDF, plus the first attachments whose names end in "ubl" and "xml". A failed
	''' download of the listed kinds adds a message and leaves that file Nothing, so a missing file
	''' never stops the import. Other exceptions go up to BinnenhalenAsync.
	''' </summary>
	Private Async Function BestandenAsync(detail As BillitOrder, annuleer As CancellationToken) As Task(Of BillitBestanden)
		Dim bestanden As New BillitBestanden()
		If detail.OrderPDF IsNot Nothing AndAlso Not String.IsNullOrEmpty(detail.OrderPDF.FileID) Then
			Try
				bestanden.Pdf = Await BestandAsync(detail.OrderPDF.FileID, annuleer)
			Catch ex As Exception When TypeOf ex Is HttpRequestException OrElse TypeOf ex Is BillitFout OrElse TypeOf ex Is JsonException OrElse TypeOf ex Is FormatException
				bestanden.Meldingen.Add("PDF niet opgehaald: " & ex.Message)
			End Try
		End If
		' Matches on the ending of the lower-cased file name; an attachment without a name or file
		' id is skipped.
		Dim zoekBijlage = Function(einde As String) detail.Attachments.FirstOrDefault(Function(x) x.FileName IsNot Nothing AndAlso Not String.IsNullOrEmpty(x.FileID) AndAlso x.FileName.ToLowerInvariant().EndsWith(einde, StringComparison.Ordinal))
		For Each soort As String In New String() {"ubl", "xml"}
			Dim bijlage As BillitBestandRef = zoekBijlage(soort)
			If bijlage Is Nothing Then
				Continue For
			End If
			Try
				Dim inhoud As Byte() = Await BestandAsync(bijlage.FileID, annuleer)
				If soort = "ubl" Then
					bestanden.Ubl = inhoud
				Else
					bestanden.Xml = inhoud
				End If
			Catch ex As Exception When TypeOf ex Is HttpRequestException OrElse TypeOf ex Is BillitFout OrElse TypeOf ex Is JsonException OrElse TypeOf ex Is FormatException
				bestanden.Meldingen.Add(String.Format("{0} niet opgehaald: ", soort.ToUpperInvariant()) & ex.Message)
			End Try
		Next
		Return bestanden
	End Function

	''' <summary>
	''' Builds the supplier, header and lines from the record and the detail. Then, in up to five
	''' attempts, each with a fresh connection and transaction, it finds or creates the supplier,
	''' skips a purchase that already exists and writes the new one. Finally it saves the files, and
	''' the result's ExternId is the new journal number.
	''' </summary>
	Friend Async Function ZetInTaltenixAsync(aankoop As PakketAankoop, detail As BillitOrder, bestanden As BillitBestanden, map As String) As Task(Of BoekhoudResultaat)
		Dim extra = Function(sleutel As String) As String
						Dim waarde As String = Nothing
						If aankoop.Extra Is Nothing OrElse Not aankoop.Extra.TryGetValue(sleutel, waarde) Then
							Return Nothing
						End If
						Return waarde
					End Function
		Dim soortTekst As String = extra(ExtraOrderType)
		' A stored OrderType decides the type, with "Invoice" giving 1 and anything else 2;
		' without one, IsCreditnota decides.
		Dim soort As Integer = If(soortTekst IsNot Nothing, If(soortTekst = "Invoice", 1, 2), If(aankoop.IsCreditnota, 2, 1))
		Dim resultaat As New BoekhoudResultaat With {.Sleutel = aankoop.ExternId, .Soort = soort}
		Dim lev As New Leverancier With {
			.Naam = aankoop.Leverancier,
			.Btw = aankoop.LeverancierBtw,
			.Straat = extra(ExtraStraat),
			.Postcode = extra(ExtraPostcode),
			.Gemeente = extra(ExtraGemeente),
			.Land = extra(ExtraLand)
		}
		' A purchase needs a name or a VAT number; with only a name it is written with supplier 0.
		If String.IsNullOrWhiteSpace(lev.Naam) AndAlso String.IsNullOrWhiteSpace(lev.Btw) Then
			resultaat.Melding = "Geen leverancier bij deze aankoop in Billit (naam en btw-nummer leeg)."
			Return resultaat
		End If
		Dim getal = Function(sleutel As String) As Double
						Dim waarde As Double
						Return If(Double.TryParse(extra(sleutel), NumberStyles.Float, CultureInfo.InvariantCulture, waarde), waarde, 0.0)
					End Function
		' A missing date becomes today and a blank description a fixed English text. The discount
		' values come from Extra and are 0 when absent.
		Dim kop As New Aankoopkop With {
			.Factuurnummer = If(aankoop.Factuurnummer, ""),
			.Datum = If(aankoop.Datum, Date.Today).Date,
			.Omschrijving = If(String.IsNullOrWhiteSpace(aankoop.Omschrijving), "No description provided.", aankoop.Omschrijving),
			.Excl = aankoop.Excl,
			.Incl = aankoop.Incl,
			.BtwBedrag = aankoop.Btw,
			.KortingPct = getal(ExtraKortingPct),
			.Korting = getal(ExtraKorting),
			.Soort = soort
		}
		' The delivery-date timestamp is taken once, so every line and every retry gets the same
		' value.
		Dim nu As Date = Date.Now
		' Descriptions are cut to 255 characters and references to 50; a missing quantity or price
		' becomes 0.
		Dim lijnen As List(Of Aankooplijn) = detail.OrderLines.Select(Function(l) New Aankooplijn With {
			.Omschrijving = Links(l.Description, 255),
			.CallId = Links(If(l.Reference, ""), 50),
			.Aantal = CDbl(l.Quantity.GetValueOrDefault()),
			.Prijs = CDbl(l.UnitPriceExcl.GetValueOrDefault()),
			.BtwCode = BtwCodeUitPercentage(l.VATPercentage)
		}).ToList()

		Dim aankoopId As Integer = 0
		Dim journaal As String = ""
		Dim levTekst As String = ""
		Dim bewaard As Boolean = False
		Dim poging As Integer = 1
		' A key conflict rolls the transaction back and repeats the whole attempt, supplier lookup
		' included, because a supplier created in the rolled-back attempt is gone too.
		Do
			Using conn As SqlConnection = Await Ctx.Db.OpenAsync(Nothing)
				Using tx As SqlTransaction = conn.BeginTransaction()
					Try
						Dim levInfo As (Integer, String) = Await LeverancierAsync(conn, tx, lev)
						levTekst = levInfo.Item2
						' Dapper returns the default tuple when no row matches, so id 0 means not
						' present. With supplier 0 this compares invoice numbers across every
						' purchase that has no supplier.
						Dim bestaand As (Integer, String) = Await conn.QueryFirstOrDefaultAsync(Of (Integer, String))("SELECT TOP (1) id, ISNULL(acc_journal, N'') FROM TALTENIX.purchase WHERE supplier_id = @lev AND invoice_id = @nr ORDER BY id", New With {.lev = levInfo.Item1, .nr = kop.Factuurnummer}, tx)
						If bestaand.Item1 <> 0 Then
							tx.Rollback()
							' The message names the existing journal number, or the purchase id
							' when the journal is empty.
							resultaat.Melding = String.Format("Staat al in TALTENIX ({0}): niet nog eens binnengehaald.", If(bestaand.Item2 = "", "aankoop " & CStr(bestaand.Item1), bestaand.Item2))
							Return resultaat
						End If
						Dim geschreven As (Integer, String) = Await SchrijfAankoopAsync(conn, tx, kop, lijnen, levInfo.Item1, lev.Naam, nu)
						aankoopId = geschreven.Item1
						journaal = geschreven.Item2
						tx.Commit()
						bewaard = True
					Catch ex As SqlException When Nummering.IsSleutelconflict(ex)
						tx.Rollback()
					Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is OverflowException
						Try
							tx.Rollback()
						Catch ex2 As Exception When TypeOf ex2 Is InvalidOperationException OrElse TypeOf ex2 Is SqlException
						End Try
						resultaat.Melding = "In TALTENIX zetten lukte niet: " & ex.Message
						Return resultaat
					End Try
				End Using
			End Using
			If bewaard Then
				Exit Do
			End If
			poging += 1
		Loop While poging <= 5
		If Not bewaard Then
			resultaat.Melding = "Geen vrij nummer gevonden na 5 pogingen (TALTENIX maakt gelijktijdig aankopen of relaties aan)."
			Return resultaat
		End If

		' The files are written only after the commit and outside the transaction. A failed write
		' or UPDATE only adds a message, and the purchase stays in TALTENIX.
		Dim meldingen As New List(Of String)(bestanden.Meldingen)
		' The file name comes from Billit's OrderNumber and falls back to the TALTENIX invoice
		' number.
		Dim veiligeNaamTekst As String = VeiligeNaam(If(detail.OrderNumber, kop.Factuurnummer))
		Using conn As SqlConnection = Await Ctx.Db.OpenAsync(Nothing)
			' Files are written as PDF, UBL and XML, in that order, and a missing or empty file is
			' skipped. All three share one base name, and File.WriteAllBytes overwrites any
			' existing file with the same path.
			Dim bestandLijst As (Byte(), String)() = {(bestanden.Pdf, ".pdf"), (bestanden.Ubl, ".ubl"), (bestanden.Xml, ".xml")}
			For Each bestand As (Byte(), String) In bestandLijst
				If bestand.Item1 Is Nothing OrElse bestand.Item1.Length = 0 Then
					Continue For
				End If
				Try
					Dim pad As String = Path.Combine(map, veiligeNaamTekst & bestand.Item2)
					' A path over 255 characters is not attempted; it only adds a message.
					If pad.Length > 255 Then
						meldingen.Add(String.Format("{0} niet bewaard: het pad is langer dan 255 tekens.", bestand.Item2))
						Continue For
					End If
					File.WriteAllBytes(pad, bestand.Item1)
					' The PDF path goes to scanned_invoice_loc. UBL and XML both go to ubl_loc, so
					' when both exist the XML path, written last, is the one that remains.
					If bestand.Item2 = ".pdf" Then
						Await conn.ExecuteAsync("UPDATE TALTENIX.purchase SET scanned_invoice_loc = @pad WHERE id = @id", New With {.pad = pad, .id = aankoopId})
					Else
						Await conn.ExecuteAsync("UPDATE TALTENIX.purchase SET ubl_loc = @pad, fl_has_attachments = 1 WHERE id = @id", New With {.pad = pad, .id = aankoopId})
					End If
				Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is SqlException
					meldingen.Add(String.Format("{0} niet bewaard: {1}", bestand.Item2, ex.Message))
				End Try
			Next
		End Using

		' The purchase counts as imported even when file messages were added; they are appended to
		' the message.
		resultaat.Ok = True
		resultaat.ExternId = journaal
		resultaat.Melding = String.Format("In TALTENIX als {0} (aankoop {1}){2}.", journaal, aankoopId, levTekst) & If(meldingen.Count > 0, " " & String.Join(" ", meldingen), "")
		Return resultaat
	End Function

End Class

End Namespace
