' Builds the mail side of sending documents: where per-document mail texts are stored, which
' screens and table numbers belong to each document kind, and default subjects and bodies in
' Dutch, French, English and German. Templates carry @-placeholders that Velden fills from a
' DocRij row, HTML-encoding the values when the target is HTML. Plain-text templates can be turned
' into paragraphs with TekstNaarHtml, and RTF notes into plain text with RtfNaarTekst.
' RtfNaarTekst needs the Windows-1252 code page, so the shared constructor registers the code-page
' provider before any member runs. Almost every helper is Shared; only the constructor touches the
' instance database field.
Imports System.Data.Common
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports PrivoNix.Afdrukken
Imports PrivoNix.Documenten
Imports Dapper

Namespace Afdrukken

    ''' <summary>
    ''' Regelt het verzenden van documenten via e-mail.
    ''' </summary>
    Partial Public Class SqlVersturen : Implements IVersturen

        ''' <summary>
        ''' Database handle supplied at construction; ReadOnly, so it stays the same object for the
        ''' life of the instance.
        ''' </summary>
        Private ReadOnly _db As TaltenixDatabase

        ''' <summary>
        ''' Belgian-Dutch culture, looked up once and shared by all instances.
        ''' </summary>
        Private Shared ReadOnly NL As CultureInfo = CultureInfo.GetCultureInfo("nl-BE")

        ''' <summary>
        ''' Runs once before the type is first used. Code page 1252 is not available by default on
        ''' .NET Core and later, so without this registration Encoding.GetEncoding(1252) in
        ''' RtfNaarTekst would throw.
        ''' </summary>
        Shared Sub New()
            System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
        End Sub

        ''' <summary>
        ''' Keeps the given database; nothing else is set up here.
        ''' </summary>
        Sub New(db As TaltenixDatabase)

            _db = db

        End Sub

        ''' <summary>
        ''' The enum value is written as its name. For example, Offerte, "Onderwerp" and taal 2 give
        ''' "PrivoNix\Mail\Offerte\Onderwerp2". With bedrijf 3 the key gets a "B3\" segment after
        ''' "Mail\".
        ''' </summary>
        Private Shared Function EigenSleutel(soort As DocumentSoort, naam As String, taal As Integer,
                                             Optional bedrijf As Integer = 0) As String
            ' Zero and negative company numbers give the key without a company segment, so they
            ' share the same key.
            If bedrijf <= 0 Then
                Return $"PrivoNix\Mail\{soort}\{naam}{taal}"
            Else
                Return $"PrivoNix\Mail\B{bedrijf}\{soort}\{naam}{taal}"
            End If
        End Function

        ''' <summary>
        ''' The company number always goes into the key, so bedrijf 0 gives
        ''' "PrivoNix\Mail\Afzender0" rather than a key without a number.
        ''' </summary>
        Private Shared Function AfzenderSleutel(bedrijf As Integer) As String
            Return $"PrivoNix\Mail\Afzender{bedrijf}"
        End Function

        ''' <summary>
        ''' Opzoektabel van de relaties tussen documenten en schermen.
        ''' </summary>
        Private Shared Function Schermen(soort As DocumentSoort) As String()
            ' These five kinds map straight to one fixed screen name. Offerteaanvraag is handled
            ' here, so the -1 that TabelVan gives it is never reached from this method.
            If soort = DocumentSoort.Offerteaanvraag Then Return {"FEstimates"}
            If soort = DocumentSoort.Prijsopvraag Then Return {"FOrderPRICE"}
            If soort = DocumentSoort.Orderbevestiging Then Return {"FOrdersCustomer3"}
            If soort = DocumentSoort.Werkvoorbereiding Then Return {"FWorkPreparations6"}
            If soort = DocumentSoort.Transport Then Return {"FDeliveryTransport"}

            ' Every other kind derives its screens from its table number. For example, Bestelbon
            ' gives table 2 and so {"FInvoices_V22", "FInvoices2"}.
            Dim t = TabelVan(soort)
            ' Kinds with no table (-1) have no screens, and callers get an empty array rather than
            ' Nothing.
            If t < 0 Then Return {}
            Return {$"FInvoices_V2{t}", $"FInvoices{t}"}
        End Function

        ''' <summary>
        ''' Returns the table number for a document kind, or -1 when the kind has no table. Schermen
        ''' appends this number to the invoice screen names.
        ''' </summary>
        Private Shared Function TabelVan(soort As DocumentSoort) As Integer
            Select Case soort
                ' Appointments and technician work orders have no table.
                Case DocumentSoort.Afspraak, DocumentSoort.WerkbonTechnieker : Return -1
                Case DocumentSoort.Bestelbon : Return 2
                Case DocumentSoort.Offerte, DocumentSoort.Verkoopofferte : Return 4
                Case DocumentSoort.Leveringsbon : Return 1
                ' Work orders, reminders and quote requests also have no table, so Schermen
                ' returns no screens for the first two.
                Case DocumentSoort.Werkbon,
                     DocumentSoort.Aanmaning,
                     DocumentSoort.Offerteaanvraag : Return -1
                ' Any kind not listed, such as an invoice or a credit note, falls into table 0.
                Case Else
                    Return 0
            End Select
        End Function


        ''' <summary>
        ''' Haalt de standaardtitel en content voor een document en taal op.
        ''' </summary>
        ''' <returns>Een tupple van standaardtitel en -content</returns>
        Public Shared Function Standaardmail(soort As DocumentSoort, taal As Integer) As (String, String)

            ' Templates are chosen on the language after Documenttaal.OfNederlands: 2, 3 and 4
            ' pick the French, English and German text, and any other value picks Dutch. Bodies
            ' are HTML, and their @-placeholders are meant for Velden.
            Dim l = Documenttaal.OfNederlands(taal)
            Select Case soort
                Case DocumentSoort.Orderbevestiging
                    Select Case l
                        Case 2 ' FR
                            Return ("Confirmation de commande @ID - @PROJECTNAME",
                                    "<p>Bonjour @CONTACTNAME,</p>" &
                                    "<p>Nous vous remercions d'avoir approuvé notre offre pour @PROJECTNAME. " &
                                    "Vous trouverez en annexe notre confirmation de commande @ID.</p>" &
                                    "<p>Nous vous contacterons pour planifier l'exécution.</p>" &
                                    "<p>Bien cordialement,<br>@RESOURCE1</p>")
                        Case 4 ' DE
                            Return ("Auftragsbestätigung @ID - @PROJECTNAME",
                                    "<p>Sehr geehrte(r) @CONTACTNAME,</p>" &
                                    "<p>vielen Dank für die Annahme unseres Angebots für @PROJECTNAME. " &
                                    "Im Anhang finden Sie unsere Auftragsbestätigung @ID.</p>" &
                                    "<p>Wir melden uns, um die Ausführung zu planen.</p>" &
                                    "<p>Mit freundlichen Grüßen<br>@RESOURCE1</p>")
                        Case 3 ' EN
                            Return ("Order confirmation @ID - @PROJECTNAME",
                                    "<p>Dear @CONTACTNAME,</p>" &
                                    "<p>Thank you for approving our offer for @PROJECTNAME. Please find " &
                                    "attached our order confirmation @ID.</p>" &
                                    "<p>We will contact you to schedule the work.</p>" &
                                    "<p>Kind regards,<br>@RESOURCE1</p>")
                        Case Else
                            Return ("Orderbevestiging @ID - @PROJECTNAME",
                                    "<p>Beste @CONTACTNAME,</p>" &
                                    "<p>Hartelijk dank voor de goedkeuring van onze offerte voor " &
                                    "@PROJECTNAME. In bijlage vindt u onze orderbevestiging @ID.</p>" &
                                    "<p>We nemen contact met u op om de uitvoering in te plannen.</p>" &
                                    "<p>Met vriendelijke groeten,<br>@RESOURCE1</p>")
                    End Select
                ' Price requests have an empty subject in every language; only the body is given.
                Case DocumentSoort.Prijsopvraag
                    Select Case l
                        Case 2 ' FR
                            Return ("",
                                    "<p>Bonjour @CONTACTNAME,</p>" &
                                    "<p>Pourriez-vous nous communiquer votre meilleur prix et délai de " &
                                    "livraison pour les articles en annexe ({titel} @ID) ?</p>" &
                                    "<p>Bien cordialement,<br>@RESOURCE1</p>")
                        Case 4 ' DE
                            Return ("",
                                    "<p>Guten Tag @CONTACTNAME,</p>" &
                                    "<p>bitte senden Sie uns Ihren besten Preis und Ihre Lieferzeit für die " &
                                    "Artikel im Anhang ({titel} @ID).</p>" &
                                    "<p>Mit freundlichen Grüßen<br>@RESOURCE1</p>")
                        Case 3 ' EN
                            Return ("",
                                    "<p>Dear @CONTACTNAME,</p>" &
                                    "<p>Could you send us your best price and delivery time for the items " &
                                    "attached ({titel} @ID)?</p>" &
                                    "<p>Kind regards,<br>@RESOURCE1</p>")
                        Case Else
                            Return ("",
                                    "<p>Beste @CONTACTNAME,</p>" &
                                    "<p>Graag ontvangen we uw beste prijs en levertermijn voor de artikels " &
                                    "in bijlage ({titel} @ID).</p>" &
                                    "<p>Met vriendelijke groeten,<br>@RESOURCE1</p>")
                    End Select
                ' The transport body uses the address placeholders (@STREET, @ZIPCODE, @CITY),
                ' which Velden fills from the row's street, postcode and city.
                Case DocumentSoort.Transport
                    Select Case l
                        Case 2 ' FR
                            Return ("Transport bon de livraison @ID - @RELATIONNAME",
                                    "<p>Bonjour,</p>" &
                                    "<p>Merci de livrer chez @RELATIONNAME, @STREET, @ZIPCODE @CITY. " &
                                    "Vous trouverez en annexe le bon de livraison @ID.</p>" &
                                    "<p>Bien cordialement,<br>@RESOURCE1</p>")
                        Case 4 ' DE
                            Return ("Transport Lieferschein @ID - @RELATIONNAME",
                                    "<p>Guten Tag,</p>" &
                                    "<p>Bitte liefern Sie an @RELATIONNAME, @STREET, @ZIPCODE @CITY. " &
                                    "Im Anhang finden Sie Lieferschein @ID.</p>" &
                                    "<p>Mit freundlichen Grüßen<br>@RESOURCE1</p>")
                        Case 3 ' EN
                            Return ("Transport delivery note @ID - @RELATIONNAME",
                                    "<p>Hello,</p>" &
                                    "<p>Please deliver to @RELATIONNAME, @STREET, @ZIPCODE @CITY. " &
                                    "Please find attached delivery note @ID.</p>" &
                                    "<p>Kind regards,<br>@RESOURCE1</p>")
                        Case Else
                            Return ("Transport leveringsbon @ID - @RELATIONNAME",
                                    "<p>Beste,</p>" &
                                    "<p>Graag leveren bij @RELATIONNAME, @STREET, @ZIPCODE @CITY. " &
                                    "In bijlage vindt u leveringsbon @ID.</p>" &
                                    "<p>Met vriendelijke groeten,<br>@RESOURCE1</p>")
                    End Select
            End Select
            ' Kinds without a template, and any Select that falls through, give two empty strings,
            ' never Nothing.
            Return ("", "")
        End Function

        ''' <summary>
        ''' Haalt de standaardtitel en content voor een afspraak op.
        ''' </summary>
        ''' <returns>Een tupple van standaardtitel en -content</returns>
        Public Shared Function StandaardAfspraak(soort As DocumentSoort, taal As Integer) As (String, String)
            Dim s = vbCrLf
            ' The technician work order is always returned in Dutch, whatever the language. It is
            ' also checked before the language switch, so it overrides it.
            If soort = DocumentSoort.WerkbonTechnieker Then Return ("Werkbon @ID: @DATUM @VAN · @NAME",
                "Hallo," & s & s & "Je staat ingepland voor werkbon @ID:" & s &
                "Wanneer: @WANNEER" & s &
                "Klant: @NAME" & s &
                "Telefoon: @TELEFOON" & s &
                "Adres: @ADRES" & s &
                "Wat: @WAT" & s &
                "Referentie: @RELATIONREF" & s &
                "Samen met: @SAMEN" & s & s &
                "Kan je niet? Laat het meteen weten door op deze mail " &
                "te antwoorden." & s & s &
                "Bedankt!")
            ' Unlike Standaardmail, this switches on the raw language number. Bodies are plain
            ' text with CRLF line breaks, and TekstNaarHtml can turn them into HTML. Placeholders
            ' such as @WANNEER and @TECHNIEKERS are not in Velden's fixed list, so they are only
            ' replaced when supplied through the row's Extra list.
            Select Case taal
                Case 2 ' FR
                    Return ("Confirmation de notre rendez-vous (bon de travail @ID)",
                        "Bonjour @CONTACTNAME," & s & s &
                        "Nous vous confirmons notre rendez-vous :" & s &
                        "Quand : @WANNEER" & s &
                        "Où : @ADRES" & s &
                        "Technicien : @TECHNIEKERS" & s &
                        "Quoi : @WAT" & s & s &
                        "Pourriez-vous veiller à ce que quelqu'un soit présent et que l'installation " &
                        "soit facilement accessible, de préférence dès 30 minutes avant l'heure " &
                        "convenue ?" & s & s &
                        "Ce moment ne vous convient pas ? Prévenez-nous au plus vite en répondant à ce " &
                        "mail ; nous chercherons ensemble un autre moment." & s & s &
                        "Bien cordialement,")
                Case 4 ' DE
                    Return ("Bestätigung unseres Termins (Arbeitsschein @ID)",
                        "Guten Tag @CONTACTNAME," & s & s &
                        "hiermit bestätigen wir unseren Termin:" & s &
                        "Wann: @WANNEER" & s &
                        "Wo: @ADRES" & s &
                        "Techniker: @TECHNIEKERS" & s &
                        "Was: @WAT" & s & s &
                        "Bitte sorgen Sie dafür, dass jemand anwesend ist und die Anlage gut " &
                        "zugänglich ist, am besten ab 30 Minuten vor der vereinbarten Uhrzeit." & s & s &
                        "Passt Ihnen dieser Termin nicht? Bitte antworten Sie so bald wie möglich auf " &
                        "diese E-Mail; dann suchen wir gemeinsam einen anderen Termin." & s & s &
                        "Mit freundlichen Grüßen")
                Case 3 ' EN
                    Return ("Confirmation of our appointment (work order @ID)",
                        "Dear @CONTACTNAME," & s & s &
                        "We hereby confirm our appointment:" & s &
                        "When: @WANNEER" & s &
                        "Where: @ADRES" & s &
                        "Technician: @TECHNIEKERS" & s &
                        "What: @WAT" & s & s &
                        "Could you make sure someone is present and the installation is easily " &
                        "accessible, preferably from 30 minutes before the agreed time?" & s & s &
                        "Doesn't this time suit you? Please let us know as soon as possible by replying " &
                        "to this e-mail, and we will find another moment together." & s & s &
                        "Kind regards,")
                ' The empty Case Else, like any language not listed above, falls through to the
                ' Dutch text below.
                Case Else
            End Select
            Return ("Bevestiging van onze afspraak (werkbon @ID)",
                "Beste @CONTACTNAME," & s & s &
                "Hierbij bevestigen we onze afspraak:" & s &
                "Wanneer: @WANNEER" & s &
                "Waar: @ADRES" & s &
                "Technieker: @TECHNIEKERS" & s &
                "Wat: @WAT" & s & s &
                "Wilt u ervoor zorgen dat er iemand aanwezig is en dat de " &
                "installatie vlot bereikbaar is, graag vanaf 30 minuten " &
                "voor het afgesproken uur?" & s & s &
                "Past dit moment toch niet? Laat het ons zo snel mogelijk " &
                "weten door op deze mail te antwoorden; dan zoeken we " &
                "samen een ander moment." & s & s &
                "Met vriendelijke groeten,")
        End Function

        ''' <summary>
        ''' Zet een standaardmailinhoud van vloeiende tekst met witregels tussen alinea's om in HTML-markup.
        ''' </summary>
        ''' <param name="tekst">vloeiende tekst met lege regels als alineascheiding</param>
        ''' <returns>Elke alinea HTML-gecodeerd tussen &lt;p&gt; en &lt;/p&gt;, waarbij enkele regeleinden
        ''' binnen een alinea &lt;br&gt; worden.</returns>
        Public Shared Function TekstNaarHtml(tekst As String) As String
            ' Nothing, empty and whitespace-only input all give an empty string, not "<p></p>".
            If String.IsNullOrWhiteSpace(tekst) Then Return ""

            ' Windows line endings become plain LF first, so one separator string can find
            ' paragraph breaks. Trimming drops outer blank lines so they do not form empty
            ' paragraphs.
            Dim t = tekst.Replace(vbCrLf, vbLf).Trim

            ' A blank line (two LFs in a row) separates paragraphs. With three LFs in a row, the
            ' next piece starts with a stray LF, which the Trim(Lf) below removes.
            Dim alinea = t.Split({vbLf & vbLf}, StringSplitOptions.RemoveEmptyEntries)

            ' Each paragraph is HTML-encoded before its remaining single LFs become <br>, so the
            ' inserted tags survive. For example, "Hallo," CRLF CRLF "A" CRLF "B" gives
            ' "<p>Hallo,</p><p>A<br>B</p>".
            Return String.Concat(alinea.Select(
                Function(a As String) "<p>" & WebUtility.HtmlEncode(a.Trim(ControlChars.Lf)).Replace(vbLf, "<br>") & "</p>"))
        End Function

        ''' <summary>
        ''' Shortens a string to a number of characters.
        ''' </summary>
        ''' <param name="s">The string to shorten</param>
        ''' <param name="n">The maximum of characters to keep</param>
        Private Shared Function Kort(s As String, n As Integer) As String
            ' For example, Kort("abcdef", 3) gives "abc". A string no longer than n comes back as
            ' it is.
            If s.Length <= n Then Return s
            Return s.Substring(0, n)
        End Function

        ''' <summary>
        ''' Retourneert voluit-titel van een document, bv. "Factuur", "Werkbon" etc, in de taal 'taal' 
        ''' (1=NL, 2=FR, 3=EN, 4=DE).
        ''' </summary>
        ''' <param name="soort">Het document waarvan de titel moet opgezocht worden</param>
        ''' <param name="taal">De taal waarin de titel moet voorkomen</param>
        Private Shared Function TaltenixTitel(soort As DocumentSoort, taal As Integer) As String

            ' A transport document takes the delivery-note title.
            If soort = DocumentSoort.Transport Then soort = DocumentSoort.Leveringsbon

            If soort = DocumentSoort.Aanmaning Then
                Dim rappel As String() = {"Aanmaning", "Rappel", "Reminder", "Mahnung"}
                ' The language number is clamped to the array: taal 2 picks index 1 (French),
                ' while 0 or lower picks Dutch and 5 or higher picks German. Every branch below
                ' uses the same clamp.
                Return rappel(Math.Max(0, Math.Min(3, taal - 1)))
            End If

            If soort = DocumentSoort.Bestelbon Then
                Dim bestelbon As String() =
                    {"Bestelbon", "Bon de commande", "Purchase order", "Bestellung"}
                Return bestelbon(Math.Max(0, Math.Min(3, taal - 1)))
            End If

            If soort = DocumentSoort.Prijsopvraag Then
                Dim prijsopvraag As String() =
                        {"Prijsaanvraag", "Demande de prix", "Price request", "Preisanfrage"}
                Return prijsopvraag(Math.Max(0, Math.Min(3, taal - 1)))
            End If

            If soort = DocumentSoort.Offerte OrElse soort = DocumentSoort.Verkoopofferte Then
                Dim offerte As String() = {"Offerte", "Offre", "Offer", "Angebot"}
                Return offerte(Math.Max(0, Math.Min(3, taal - 1)))
            End If

            ' A quote request uses the same titles as an offer.
            If soort = DocumentSoort.Offerteaanvraag Then
                Dim offerte As String() = {"Offerte", "Offre", "Offer", "Angebot"}
                Return offerte(Math.Max(0, Math.Min(3, taal - 1)))
            End If

            If soort = DocumentSoort.Orderbevestiging Then
                Dim opdracht As String() =
                        {"Orderbevestiging", "Confirmation de commande", "Order confirmation",
                         "Auftragsbestätigung"}
                Return opdracht(Math.Max(0, Math.Min(3, taal - 1)))
            End If

            If soort = DocumentSoort.Werkvoorbereiding Then
                Dim werkvoorbereiding As String() =
                        {"Werkvoorbereiding", "Préparation du travail", "Work preparation", "Arbeitsvorbereitung"}
                Return werkvoorbereiding(Math.Max(0, Math.Min(3, taal - 1)))
            End If

            If soort = DocumentSoort.Werkbon Then
                Dim werkbon As String() = {"Werkbon", "Bon de travail", "Work order", "Arbeitsschein"}
                Return werkbon(Math.Max(0, Math.Min(3, taal - 1)))
            End If

            If soort = DocumentSoort.Creditnota Then
                Dim creditnota As String() = {"Creditnota", "Note de crédit", "Credit invoice", "Kreditrechnung"}
                Return creditnota(Math.Max(0, Math.Min(3, taal - 1)))
            End If

            If soort = DocumentSoort.Leveringsbon Then
                Dim leveringsbon As String() = {"Leveringsbon", "Bon de livraison", "Delivery note", "Lieferschein"}
                Return leveringsbon(Math.Max(0, Math.Min(3, taal - 1)))
            End If

            ' Any kind not matched above, including appointments and technician work orders, gets
            ' the invoice title.
            Dim factuur As String() = {"Factuur", "Facture", "Invoice", "Rechnung"}
            Return factuur(Math.Max(0, Math.Min(3, taal - 1)))
        End Function

        ''' <summary>
        ''' Maakt een bestandsvriendelijke versie van een titel.
        ''' </summary>
        ''' <param name="naam">De titel van een document</param>
        ''' <returns>Een bestandsnaamvriendelijke versie van de titel</returns>
        ''' <remarks>Deze mag geen speciale tekens bevatten.</remarks>
        Private Shared Function Bestandsnaam(naam As String) As String
            ' The set of invalid characters depends on the platform the code runs on.
            Dim ongeldig = System.IO.Path.GetInvalidFileNameChars
            ' Each invalid character becomes an underscore, and then outer whitespace is trimmed.
            ' For example, " Factuur 12/3 " becomes "Factuur 12_3".
            Return New String(naam.Select(Function(ch) If(ongeldig.Contains(ch), "_"c, ch)).ToArray).
                Trim
        End Function

        ''' <summary>
        ''' A standard mail is filled with data like 'Your invoice @ID' to automatically fill in
        ''' the invoice number the recipient needs to put on the payment. This is done by replacing
        ''' variables withing these standard mails.
        ''' </summary>
        ''' <param name="tekst">The template string.</param>
        ''' <param name="d">The infomation about the document to be sent.</param>
        ''' <returns>A mail with variables replaced by the actual values.</returns>
        Private Shared Function Velden(tekst As String, d As DocRij, html As Boolean) As String
            ' Nothing or an empty template gives an empty string, without reading the row.
            If String.IsNullOrEmpty(tekst) Then Return ""

            ' Amounts and dates are formatted in the document's language, not the culture of the
            ' machine.
            Dim cultuur = Documenttaal.Cultuur(d.taal)

            ' Amounts get a euro sign, a thousands separator and two decimals. With a Dutch
            ' culture, 1234.5 becomes "€ 1.234,50".
            Dim money = Function(m As Double) m.ToString("€ #,0.00", cultuur)

            ' A missing date becomes an empty string. The "/" in the format is a custom-format
            ' symbol, so the culture's own date separator is written in its place.
            Dim datum = Function(dt As Date?) If(dt Is Nothing, "", CDate(dt).ToString("dd/MM/yyyy", cultuur))

            ' A postcode that starts with two letters and has more characters after them loses
            ' those letters. For example, "BE1000" becomes "1000", while "BE" alone stays as it
            ' is.
            Dim postcode = d.postcode
            If postcode IsNot Nothing AndAlso postcode.Length > 2 AndAlso Char.IsLetter(postcode(0)) AndAlso
                Char.IsLetter(postcode(1)) Then _
                postcode = postcode.Substring(2)

            ' Fixed placeholder-to-value pairs. A Nothing value is allowed and is written as an
            ' empty string below.
            Dim vervangingen As New List(Of (s As String, v As String)) From {
                ("@RELATIONNAME", d.naam), ("@RELATIONREF", d.ref_cust), ("@CONTACTNAME", d.contact),
                ("@PROJECTNAME", d.project_name), ("@PROJECTID", d.project_id), ("@PAYMENTTERM", d.termijn),
                ("@TOTALEXCL", money(d.excl)), ("@TOTALINCL", money(d.incl)), ("@VATNUMBER", d.btw),
                ("@RESOURCE1", d.res1), ("@RESOURCE2", d.res2), ("@REMARK1", d.opm1), ("@REMARK2", d.opm2),
                ("@DUEDATE", datum(d.verval)), ("@ZIPCODE", postcode), ("@STREET", d.straat),
                ("@CITY", d.gemeente), ("@DATE", datum(d.datum)), ("@OGM", d.ogm), ("@REF", d.ref), ("@TEL", d.tel),
                ("@ID", d.id)}

            ' Extra pairs from the row are added after the fixed ones, and the sort below decides
            ' their order.
            If d.Extra IsNot Nothing Then vervangingen.AddRange(d.Extra)

            Dim resultaat = tekst

            ' Longer keys are replaced first so that a shorter key cannot eat the start of a
            ' longer one. For example, @TELEFOON in the appointment template would otherwise
            ' become the @TEL value followed by "EFOON".
            For Each veld In vervangingen.OrderByDescending(Function(x) x.s.Length)
                ' For HTML output each value is HTML-encoded, so characters such as "<" or "&" in
                ' customer data show as text. The template's own markup is left untouched.
                resultaat = resultaat.Replace(veld.s, If(Not html, If(veld.v, ""), WebUtility.HtmlEncode(If(veld.v, ""))))
            Next

            Return resultaat
        End Function

        ''' <summary>
        ''' Maak van een RTF-string (voorgesteld als tekst) een gewone tekststring.
        ''' </summary>
        Public Shared Function RtfNaarTekst(rtf As String) As String

            ' Text that does not start with an RTF header, ignoring leading whitespace, is
            ' returned unchanged, and Nothing gives "".
            If String.IsNullOrEmpty(rtf) OrElse Not rtf.TrimStart().StartsWith("{\rtf", StringComparison.Ordinal) _
            Then Return If(rtf, "")

            Dim tekst As New StringBuilder
            Dim enc = Encoding.GetEncoding(1252)
            ' Holds the skip flag of each enclosing group, so closing a group brings back the
            ' state from before it opened.
            Dim grStack As New Stack(Of Boolean)

            ' True while inside a group whose content must not reach the output.
            Dim skipGr As Boolean = False
            Dim i = 0
            While i < rtf.Length
                Dim ch = rtf(i)
                Select Case ch
                    ' The current flag is pushed unchanged, so groups nested inside a skipped
                    ' group stay skipped.
                    Case "{"c
                        grStack.Push(skipGr)
                        i += 1
                        ' Looks at up to 12 characters after the brace to see whether the group is
                        ' a destination (\*), a font table, a color table or a stylesheet. Those
                        ' groups hold no visible text. For example, "{\fonttbl{\f0 Arial;}}"
                        ' produces no output.
                        Dim peek = rtf.Substring(i, Math.Min(12, rtf.Length - i))
                        If peek.StartsWith("\*") OrElse peek.StartsWith("\fonttbl") OrElse
                       peek.StartsWith("\colortbl") OrElse peek.StartsWith("\stylesheet") Then _
                            skipGr = True

                    Case "}"c
                        ' An unmatched closing brace finds an empty stack and turns skipping off
                        ' instead of failing.
                        skipGr = If(grStack.Count > 0, grStack.Pop(), False)
                        i += 1

                    Case "\"c
                        i += 1
                        If i >= rtf.Length Then Exit While
                        Dim c2 = rtf(i)

                        ' \'hh is one byte written as two hex digits and decoded with code page
                        ' 1252. The check needs one more character after the digits. A \' without
                        ' it falls to the last branch and only the quote is skipped.
                        If c2 = "'"c AndAlso i + 2 < rtf.Length Then
                            If Not skipGr Then _
                                tekst.Append(enc.GetString(
                                    {Convert.ToByte(rtf.Substring(i + 1, 2), 16)}))
                            i += 3
                        ElseIf c2 = "\"c OrElse c2 = "{"c OrElse c2 = "}"c Then
                            If Not skipGr Then tekst.Append(c2)
                            i += 1
                        ElseIf Char.IsLetter(c2) Then
                            Dim start = i
                            While i < rtf.Length AndAlso Char.IsLetter(rtf(i)) : i += 1 : End While
                            Dim word = rtf.Substring(start, i - start)
                            Dim ns = i
                            If i < rtf.Length AndAlso (rtf(i) = "-"c OrElse Char.IsDigit(rtf(i))) Then
                                i += 1 : While i < rtf.Length AndAlso Char.IsDigit(rtf(i)) : i += 1 : End While
                            End If
                            Dim par = rtf.Substring(ns, i - ns)
                            ' One space after a control word only ends the word and is consumed,
                            ' so it is not part of the text.
                            If i < rtf.Length AndAlso rtf(i) = " "c Then i += 1

                            If Not skipGr Then
                                ' Paragraph and line breaks become CRLF and \tab becomes a tab.
                                ' Every other control word, such as \b or \fs24, is dropped with
                                ' its parameter.
                                If word = "par" OrElse word = "line" Then
                                    tekst.Append(vbCrLf)
                                ElseIf word = "tab" Then
                                    tekst.Append(vbTab)
                                ElseIf word = "u" Then
                                    Dim cv As Integer
                                    If Integer.TryParse(par, cv) Then _
                                        tekst.Append(ChrW(If(cv < 0, cv + 65536, cv)))
                                    If i < rtf.Length AndAlso rtf(i) = "?"c Then i += 1
                                End If
                            End If
                        Else
                            ' Other control symbols, such as \~ or \-, are dropped together with
                            ' the character after the backslash.
                            i += 1
                        End If

                    ' Raw line breaks in RTF source are only formatting and carry no text, so they
                    ' are skipped.
                    Case ControlChars.Lf, ControlChars.Cr
                        i += 1
                    Case Else
                        If Not skipGr Then tekst.Append(ch)
                        i += 1
                End Select
            End While

            ' Outer whitespace is trimmed, including breaks made by leading or trailing \par.
            Return tekst.ToString.Trim
        End Function

        ''' <summary>
        ''' Basisgegevens van het te verzenden document, zodat daarna slechts één keer een snelle 
        ''' zoekopdracht gebeurt in de database.
        ''' </summary>
        Partial Private Class DocRij
            Public Property id As String
            Public Property type As Integer
            Public Property naam As String
            Public Property relatie As Integer
            ''' <summary>
            ''' Language number of the document. Velden uses it to pick the culture for amounts and
            ''' dates.
            ''' </summary>
            Public Property taal As Integer
            Public Property contact As String
            Public Property contact_email As String
            ''' <summary>
            ''' Nullable dates. Velden writes an empty string for a missing value.
            ''' </summary>
            Public Property datum As Date?
            Public Property verval As Date?
            Public Property ogm As String
            ''' <summary>
            ''' Amounts excluding and including tax, shown by Velden as euro amounts in the
            ''' document's culture.
            ''' </summary>
            Public Property excl As Double
            Public Property incl As Double
            Public Property ref As String
            Public Property ref_cust As String
            Public Property project_id As String
            Public Property project_name As String
            Public Property termijn As String
            Public Property straat As String
            Public Property postcode As String
        End Class

    End Class

End Namespace
