Imports System.Net.Http
Imports System.Text
Imports System.Xml

Namespace Boekhouding
    ''' <summary>
    ''' Versturen de SOAP-aanvraag naar Yuki en heeft hiervoor SOAP envelop XML-creatie enerzijds en geformatteerde reactielezing anderzijds.
    ''' </summary>
    Public NotInheritable Class YukiSoap
        ''' <summary>
        ''' Eigenlijke Yuki SOAP-namespace
        ''' </summary>
        Public Const Ns As String = "http://www.theyukicompany.com/"

        ''' <summary>
        ''' De SOAP-omhullingsnamespace
        ''' </summary>
        Public Const SoapNs As String = "http://schemas.xmlsoap.org/soap/envelope/"

        ''' <summary>
        ''' Locatie van de verkoopwebdienst
        ''' </summary>
        Public Const SalesUrl As String = "https://api.yukiworks.be/ws/Sales.asmx"

        ''' <summary>
        ''' Locatie van de klantwebdienst
        ''' </summary>
        Public Const ContactUrl As String = "https://api.yukiworks.be/ws/contact.asmx"

        ''' <summary>
        ''' Locatie van de informatiewebdienst
        ''' </summary>
        Public Const AccountingInfoUrl As String = "https://api.yukiworks.be/ws/AccountingInfo.asmx"

        ''' <summary>
        ''' Locatie van de archiefwebdienst
        ''' </summary>
        Public Const ArchiveUrl As String = "https://api.yukiworks.be/ws/Archive.asmx"

        ''' <summary>
        ''' Aantal transacties per aanvraag
        ''' </summary>
        Public Const TransactiesPerKeer As Integer = 1000

        ''' <summary>
        ''' HTTP-client gebruikt voor communicatie met de API
        ''' </summary>
        Private ReadOnly _http As HttpClient

        ''' <summary>
        ''' Access key die niet mag lekken.
        ''' </summary>
        Private ReadOnly _geheim As String

        ''' <summary>
        ''' Subroutine die onderweg informeert over voortgang
        ''' </summary>
        Private ReadOnly _log As Action(Of String)

        ''' <summary>Het adres van Yuki in plaats van https://api.yukiworks.be/; leeg is dat vaste adres.</summary>
        Public Property Adres As String = ""

        ''' <summary>
        ''' Maak een nieuwe Yuki-cliënt.
        ''' </summary>
        ''' <param name="http">HTTP-client gebruikt voor communicatie met de API</param>
        ''' <param name="geheim">Access key die niet mag lekken.</param>
        ''' <param name="log">Wordt gebruikt om de voortgang te informeren</param>
        Public Sub New(http As HttpClient, geheim As String, Optional log As Action(Of String) = Nothing)
            _http = http
            ' A Nothing key is stored as "", which makes Zonder return texts unchanged.
            _geheim = If(geheim, "")
            ' A no-op logger lets _log be called everywhere without a Nothing check.
            _log = If(log, Sub(s As String)
                           End Sub)
        End Sub

        ''' <summary>
        ''' Verpakt een sequentie van parameters conform de SOAP standaard.
        ''' </summary>
        ''' <param name="operatie">Operatie waarvoor deze SOAP-aanvraag bestemd is.</param>
        ''' <param name="parameters">SOAP-parameters worden in deze volgorde aan de API-roep gekoppeld: naam, waarde of ruwe XML.</param>
        Public Shared Function Envelop(operatie As String, ParamArray parameters() As (Naam As String, Waarde As Object)) As String
            Dim xml = New StringBuilder()

            ' No XML declaration is written because the envelope is sent as a string body.
            ' CheckCharacters makes the writer throw on characters that are invalid in XML.
            Dim instellingen = New XmlWriterSettings() With {
                .OmitXmlDeclaration = True,
                .NewLineHandling = NewLineHandling.None,
                .CheckCharacters = True
            }
            Using schrijver = XmlWriter.Create(xml, instellingen)
                schrijver.WriteStartElement("s", "Envelope", SoapNs)
                schrijver.WriteStartElement("s", "Body", SoapNs)
                ' The xsi and xsd prefixes are declared on Body.
                schrijver.WriteAttributeString("xmlns", "xsi", Nothing, "http://www.w3.org/2001/XMLSchema-instance")
                schrijver.WriteAttributeString("xmlns", "xsd", Nothing, "http://www.w3.org/2001/XMLSchema")
                schrijver.WriteStartElement(operatie, Ns)

                For Each parameter In parameters
                    ' Parameters with a Nothing value are left out entirely rather than written as
                    ' an empty element. An empty string still produces an empty element, as with
                    ' searchValue and glAccountCode.
                    If parameter.Waarde Is Nothing Then
                        Continue For
                    End If

                    schrijver.WriteStartElement(parameter.Naam, Ns)
                    ' WriteRaw inserts the text unescaped and unchecked. The caller must pass
                    ' well-formed XML or the whole envelope becomes invalid.
                    If TypeOf parameter.Waarde Is RuweXml Then
                        schrijver.WriteRaw(CType(parameter.Waarde, RuweXml).Xml)
                    ElseIf TypeOf parameter.Waarde Is DateTime Then
                        ' RoundtripKind keeps the DateTime kind. A Utc value gets "Z", a Local
                        ' value gets its offset, and an Unspecified value such as New Date(2010,
                        ' 1, 1) becomes "2010-01-01T00:00:00" with no zone.
                        schrijver.WriteString(XmlConvert.ToString(CType(parameter.Waarde, DateTime), XmlDateTimeSerializationMode.RoundtripKind))
                    ElseIf TypeOf parameter.Waarde Is Integer Then
                        ' XmlConvert writes the number without culture-dependent formatting.
                        schrijver.WriteString(XmlConvert.ToString(CType(parameter.Waarde, Integer)))
                    Else
                        schrijver.WriteString(CStr(parameter.Waarde))
                    End If
                    schrijver.WriteEndElement()
                Next

                ' This closes the operation, Body and Envelope, in that order.
                schrijver.WriteEndElement()
                schrijver.WriteEndElement()
                schrijver.WriteEndElement()
            End Using

            Return xml.ToString()
        End Function

        ''' <summary>
        ''' Geen geheimen in de log!
        ''' </summary>
        ''' <param name="s">Een tekst die geheimen mogelijk bevat.</param>
        ''' <returns>Ofwel de initiële tekst, ofwel s met _geheim verwijderd uit de tekst</returns>
        Private Function Zonder(s As String) As String
            ' String.Replace throws on an empty search text, so an empty key must skip the
            ' replacement.
            If _geheim <> "" Then
                Return s.Replace(_geheim, "***")
            End If

            Return s
        End Function

        ''' <summary>
        ''' Lees een client XML-document.
        ''' </summary>
        ''' <param name="tekst">XML-tekst (complete document)</param>
        ''' <returns>Het document voor gebruik met overige XML-subroutines</returns>
        Public Shared Function LeesXml(tekst As String) As XmlDocument
            ' With DTDs prohibited and no resolver, no external entity or DTD is loaded. An answer
            ' with a DOCTYPE raises an XmlException instead.
            Dim instellingen = New XmlReaderSettings() With {
                .DtdProcessing = DtdProcessing.Prohibit,
                .XmlResolver = Nothing
            }

            Dim document = New XmlDocument() With {
                .XmlResolver = Nothing
            }

            Using leser = New IO.StringReader(tekst)
                Using documentelezer = XmlReader.Create(leser, instellingen)
                    document.Load(documentelezer)
                End Using
            End Using

            Return document
        End Function

        ''' <summary>
        ''' Een element van een XML-document.
        ''' </summary>
        Public NotInheritable Class RuweXml
            ''' <summary>
            ''' Geldige zelfstandige XML-tekst.
            ''' </summary>
            Public ReadOnly Property Xml As String

            ''' <summary>
            ''' Maak een XML-element aan dat als XML gekoppeld wordt aan een parameterlijn.
            ''' </summary>
            ''' <param name="xml">Geldige zelfstandige XML-tekst.</param>
            Public Sub New(xml As String)
                _Xml = xml
            End Sub
        End Class

        ''' <summary>
        ''' Roep een webdienst op asynchroon volgens SOAP standaard met het opgegeven envelop.
        ''' </summary>
        ''' <param name="url">Webadres van gebruikte webdienst</param>
        ''' <param name="operatie">Operatie waarvoor dit verzoek bestemd is (zie SOAPAction)</param>
        ''' <param name="envelop">Volledige omhullingstekst voor SOAP API-aanvraag naar webdienst</param>
        ''' <param name="annuleer">Een CancellationToken die kan gebruikt worden om de WebRequest te stoppen indien time-out</param>
        Public Async Function RoepAsync(url As String, operatie As String, envelop As String, annuleer As Threading.CancellationToken) As Task(Of Xml.XmlElement)
            ' This check runs before any request is built.
            If _http Is Nothing Then
                Throw New InvalidOperationException("Geen verbinding met internet beschikbaar voor Yuki.")
            End If

            ' The measured time covers sending and reading the body, not parsing.
            Dim duurtijd = System.Diagnostics.Stopwatch.StartNew()
            If Not String.IsNullOrWhiteSpace(Adres) Then url = url.Replace("https://api.yukiworks.be/", Adres.Trim().TrimEnd("/"c) & "/")
            Using verzoek As New HttpRequestMessage(HttpMethod.Post, url)
                ' UTF-8 without a byte order mark and text/xml as the content type, as a SOAP 1.1
                ' request uses.
                verzoek.Content = New StringContent(envelop, New UTF8Encoding(False), "text/xml")
                ' The SOAPAction value must be quoted and built from the same namespace as Ns.
                ' TryAddWithoutValidation is used so the quoted value is added as written.
                verzoek.Headers.TryAddWithoutValidation("SOAPAction", $"""http://www.theyukicompany.com/{operatie}""")

                Using antwoord = Await _http.SendAsync(verzoek, annuleer)
                    Dim inhoud As String = Await antwoord.Content.ReadAsStringAsync(annuleer)
                    ' Only status, length and duration are logged, never the body or the envelope,
                    ' which can hold the access key or session.
                    _log($"Yuki {operatie}: HTTP {CInt(antwoord.StatusCode)}, {inhoud.Length} tekens, {duurtijd.ElapsedMilliseconds} ms")

                    Dim xml As Xml.XmlDocument = Nothing
                    Try
                        xml = LeesXml(inhoud)
                    Catch ex As Xml.XmlException
                        If antwoord.IsSuccessStatusCode Then
                            Throw New YukiFout($"Yuki gaf geen geldig antwoord op {operatie} ({ex.Message}).")
                        End If
                    End Try
                    Dim lichaam = If(xml Is Nothing, Nothing, Kind(xml.DocumentElement, "Body"))
                    Dim opdracht = If(lichaam Is Nothing, Nothing, Kinderen(lichaam).FirstOrDefault())

                    ' A SOAP fault is checked before the HTTP status because faults usually arrive
                    ' with a non-success status. This way the service's own faultstring wins over
                    ' the generic HTTP message, and Zonder strips the access key in case the fault
                    ' echoes it.
                    If opdracht IsNot Nothing AndAlso opdracht.LocalName = "Fault" Then
                        Dim mededeling = Tekst(Kind(opdracht, "faultstring"))
                        ' An empty faultstring falls back to a fixed text.
                        Throw New YukiFout(Zonder(If(mededeling = "", "onbekende fout", mededeling)))
                    End If

                    If Not antwoord.IsSuccessStatusCode Then
                        Throw New YukiFout($"HTTP {CInt(antwoord.StatusCode)} {antwoord.ReasonPhrase} op {operatie}.")
                    End If

                    If opdracht Is Nothing Then
                        ' A success status with no element inside Body is still treated as an
                        ' error.
                        Throw New YukiFout($"Yuki gaf een leeg antwoord op {operatie}.")
                    End If

                    ' This returns the child named after the operation plus "Result", or Nothing
                    ' when it is missing. Callers such as LeesContacten and LeesTransacties then
                    ' yield an empty list.
                    Return Kind(opdracht, operatie & "Result")
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Open sessie en verkrijg sessie-ID.
        ''' </summary>
        ''' <param name="url">Locatie van de webdienst.</param>
        ''' <param name="accessKey">Toegangssleutel tot het boekhoudsysteem.</param>
        ''' <returns>Een sessie-ID om sessie te identificeren</returns>
        ''' <param name="annuleer">Een CancellationToken die kan gebruikt worden om de WebRequest te stoppen indien time-out</param>
        Public Async Function AuthenticateAsync(url As String, accessKey As String, annuleer As Threading.CancellationToken) As Task(Of String)
            Dim antwoord = Await RoepAsync(url, "Authenticate", Envelop("Authenticate", ("accessKey", accessKey)), annuleer)
            ' The trimmed result text is the session; an empty one means the key was not accepted.
            Dim sessie = Tekst(antwoord).Trim()

            If sessie = "" Then
                Throw New YukiFout($"Yuki gaf geen sessie terug: controleer de access key.")
            End If

            Return sessie
        End Function

        ''' <summary>
        ''' Kies het huidige domein voor de sessie.
        ''' </summary>
        ''' <param name="sessie">De sessie waarvan het domein bepaald wordt</param>
        ''' <param name="domein">Het domein dat de sessie bezig moet zijn</param>
        ''' <param name="annuleer">Een CancellationToken die kan gebruikt worden om de WebRequest te stoppen indien time-out</param>
        Public Async Function SetCurrentDomainAsync(sessie As String, domein As String, annuleer As Threading.CancellationToken) As Task
            ' The result is ignored; failures surface as YukiFout from RoepAsync.
            Await RoepAsync(AccountingInfoUrl, "SetCurrentDomain", Envelop("SetCurrentDomain", ("sessionID", sessie), ("domainID", domein)), annuleer)
        End Function

        ''' <summary>
        ''' Haal al de administraties op.
        ''' </summary>
        ''' <param name="sessie">Sessie met connectie naar Yuki</param>
        ''' <param name="annuleer">Een CancellationToken die kan gebruikt worden om de WebRequest te stoppen indien time-out</param>
        ''' <returns>Antwoord op de API-oproep naar Yuki</returns>
        Public Async Function AdministrationsAsync(sessie As String, annuleer As Threading.CancellationToken) As Task(Of Xml.XmlElement)
            Return Await RoepAsync(SalesUrl, "Administrations", Envelop("Administrations", ("sessionID", sessie)), annuleer)
        End Function

        ''' <summary>
        ''' Haal al de domeinen op binnen de sessie.
        ''' </summary>
        ''' <param name="sessie">Sessie met connectie naar Yuki</param>
        ''' <param name="annuleer">Een CancellationToken die kan gebruikt worden om de WebRequest te stoppen indien time-out</param>
        ''' <returns>Antwoord op de API-oproep naar Yuki</returns>
        Public Async Function DomainsAsync(sessie As String, annuleer As Threading.CancellationToken) As Task(Of Xml.XmlElement)
            Return Await RoepAsync(AccountingInfoUrl, "Domains", Envelop("Domains", ("sessionID", sessie)), annuleer)
        End Function

        ''' <summary>
        ''' Registreer verkoopfacturen.
        ''' </summary>
        ''' <param name="sessie">Sessie met connectie naar Yuki</param>
        ''' <param name="administratie">Administratie waarin de facturen geboekt worden</param>
        ''' <param name="salesInvoices">XML-sjabloon met de te registreren verkoopfacturen</param>
        ''' <param name="annuleer">Een CancellationToken die kan gebruikt worden om de WebRequest te stoppen indien time-out</param>
        ''' <returns>Antwoord op de API-oproep naar Yuki</returns>
        Public Async Function ProcessSalesInvoicesAsync(sessie As String, administratie As String, salesInvoices As String, annuleer As Threading.CancellationToken) As Task(Of Xml.XmlElement)
            ' The invoices text goes into xmlDoc as raw XML, not as escaped text.
            Return Await RoepAsync(SalesUrl, "ProcessSalesInvoices", Envelop("ProcessSalesInvoices",
                        ("sessionId", sessie),
                        ("administrationId", administratie),
                        ("xmlDoc", New RuweXml(salesInvoices))),
                        annuleer)
        End Function

        ''' <summary>
        ''' Haal alle contacten op in het boekhoudsysteem.
        ''' </summary>
        ''' <param name="sessie">Sessie met connectie naar Yuki.</param>
        ''' <param name="domein">Domein in boekhoudsysteem</param>
        ''' <param name="annuleer">Een CancellationToken die kan gebruikt worden om de WebRequest te stoppen indien time-out</param>
        ''' <returns>Alle contacten in het boekhoudsysteem.</returns>
        Public Async Function ContactenAsync(sessie As String, domein As String, annuleer As Threading.CancellationToken) As Task(Of List(Of YukiContact))
            Dim perId = New Dictionary(Of String, YukiContact)(StringComparer.Ordinal)
            ' Paging stops on an empty page, on a page with only already-known IDs, or after 500
            ' pages. This guards against a service that keeps returning the last page instead of
            ' an empty one.
            For pagina = 1 To 500
                ' Cancellation is also checked between pages, not only during each request.
                annuleer.ThrowIfCancellationRequested()
                ' modifiedAfter is a fixed Unspecified date, so it is sent without a time zone.
                Dim antwoord = Await RoepAsync(ContactUrl, "GetSuppliersAndCustomers", Envelop("GetSuppliersAndCustomers", ("sessionID", sessie), ("domainID", domein), ("searchOption", "All"), ("searchValue", ""), ("sortOrder", "Name"), ("modifiedAfter", New Date(2010, 1, 1)), ("active", "Active"), ("pageNumber", pagina), ("contactType", "Both")), annuleer)
                Dim overzicht = LeesContacten(antwoord)

                If overzicht.Count = 0 Then
                    Exit For
                End If

                Dim aantalEchtNieuw = 0
                For Each contact In overzicht
                    If Not perId.ContainsKey(contact.Id) Then
                        aantalEchtNieuw += 1
                    End If
                    ' A contact seen on several pages is kept once, and the later page overwrites
                    ' the earlier one. IDs are compared ordinally, so IDs that differ only in case
                    ' count as different contacts.
                    perId(contact.Id) = contact
                Next

                If aantalEchtNieuw = 0 Then
                    Exit For
                End If
            Next
            Return perId.Values.ToList()
        End Function

        ''' <summary>
        ''' Haal alle transacties op in het boekhoudsysteem op een bereik van data.
        ''' </summary>
        ''' <param name="sessie">Sessie met connectie naar Yuki.</param>
        ''' <param name="administratie">Administratie met transacties in boekhoudsysteem</param>
        ''' <param name="van">Inbegrepen begindatum van zoekbereik.</param>
        ''' <param name="tot">Inbegrepen einddatum van zoekbereik.</param>
        ''' <param name="startRecord">Bladzijde met antwoorden</param>
        ''' <param name="annuleer">Een CancellationToken die kan gebruikt worden om de WebRequest te stoppen indien time-out</param>
        ''' <returns>Alle transacties in het boekhoudsysteem op een bereik van data.</returns>
        Public Async Function TransactiesAsync(sessie As String, administratie As String, van As Date, tot As Date, startRecord As Integer, annuleer As Threading.CancellationToken) As Task(Of List(Of YukiTransactie))
            ' A startRecord of 0 leaves the element out. Otherwise at most TransactiesPerKeer
            ' records are asked from that start, so the caller pages by raising startRecord, for
            ' example 1000 on the second request.
            Dim antwoord = Await RoepAsync(AccountingInfoUrl, "GetTransactions", Envelop("GetTransactions", ("sessionID", sessie), ("administrationID", administratie), ("glAccountCode", ""), ("startDate", van), ("endDate", tot), ("financialMode", 1), ("dataGroups", "Transaction,Document,Contact"), ("numberOfRecords", TransactiesPerKeer), ("startRecord", If(startRecord = 0, Nothing, CObj(startRecord)))), annuleer)
            Return LeesTransacties(antwoord)
        End Function

        ''' <summary>
        ''' Haal bijlage van document op in het boekhoudsysteem.
        ''' </summary>
        ''' <param name="sessie">Sessie met connectie naar Yuki.</param>
        ''' <param name="documentId">ID van het document binnen de huidige administratie</param>
        ''' <param name="annuleer">Een CancellationToken die kan gebruikt worden om de WebRequest te stoppen indien time-out</param>
        ''' <returns>De inhoud van het document, gedecodeerd uit Base64, of Nothing als er geen inhoud is</returns>
        Public Async Function DocumentAsync(sessie As String, documentId As String, annuleer As Threading.CancellationToken) As Task(Of Byte())
            Dim antwoord = Await RoepAsync(ArchiveUrl, "DocumentBinaryData", Envelop("DocumentBinaryData", ("sessionID", sessie), ("documentID", documentId)), annuleer)
            Dim bin = Tekst(antwoord).Trim()
            ' An empty or missing result gives Nothing. Text that is not valid Base64 makes
            ' FromBase64String throw a FormatException.
            If bin = "" Then
                Return Nothing
            Else
                Return Convert.FromBase64String(bin)
            End If
        End Function

        ''' <summary>
        ''' Kinderen van opgegeven XML-knoop in volgorde van aanwezigheid. Alleen de "echte", expliciet aangegeven elementen.
        ''' </summary>
        ''' <param name="el">Het XML-knoop waarvoor de kinderen opgelijst moeten worden.</param>
        ''' <returns>Expliciete kinderen, waarbij tagnamen niet aangepast zijn.</returns>
        Friend Shared Iterator Function Kinderen(el As Xml.XmlNode) As IEnumerable(Of Xml.XmlElement)
            If el IsNot Nothing Then
                ' ChildNodes also holds text, whitespace and comment nodes, and those are skipped.
                For Each kind As Xml.XmlNode In el.ChildNodes
                    Dim element = TryCast(kind, Xml.XmlElement)
                    If element IsNot Nothing Then
                        Yield element
                    End If
                Next
            End If
        End Function

        ''' <summary>
        ''' Afstammelingen van opgegeven XML-knoop in volgorde van aanwezigheid.
        ''' </summary>
        ''' <param name="el">Het element waarvan de afstammelingen opgelijst worden</param>
        ''' <param name="zelf">True indien de knoop zelf ook mee opgelijst moet worden</param>
        ''' <returns>De "echte" afstammelingen</returns>
        Friend Shared Iterator Function Afstammelingen(el As Xml.XmlElement, Optional zelf As Boolean = False) As IEnumerable(Of Xml.XmlElement)
            If el IsNot Nothing Then
                If zelf Then
                    Yield el
                End If

                ' Yields elements in document order, parent before children. The recursion is as
                ' deep as the XML.
                For Each kind As Xml.XmlElement In Kinderen(el)
                    For Each afstammeling In Afstammelingen(kind, True)
                        Yield afstammeling
                    Next
                Next
            End If
        End Function

        ''' <summary>
        ''' Geeft een eerste kind met opgegeven naam.
        ''' </summary>
        ''' <param name="el">Het XML-knoop waarvoor het kind opgezocht moet worden.</param>
        ''' <param name="naam">De naam van het kind die opgezocht moet worden.</param>
        ''' <returns>De XML-knoop voor het kind met opgegeven naam, of Nothing</returns>
        Friend Shared Function Kind(el As Xml.XmlNode, naam As String) As Xml.XmlElement
            ' Matches on LocalName, so any namespace prefix is ignored, but case counts.
            Return Kinderen(el).FirstOrDefault(Function(x) x.LocalName = naam)
        End Function

        ''' <summary>
        ''' Geeft kind met opgegeven naam of kind dat verschilt in hoofdletters.
        ''' </summary>
        ''' <param name="el">Het XML-knoop waarvoor het kind opgezocht moet worden.</param>
        ''' <param name="naam">De naam van het kind die opgezocht moet worden.</param>
        ''' <returns>De XML-knoop voor het kind met opgegeven naam, anders kind met zelfde naam zonder op hoofdletters te letten, of Nothing</returns>
        Friend Shared Function KindZonderHoofdletters(el As Xml.XmlNode, naam As String) As Xml.XmlElement
            ' An exact match is preferred. A case-insensitive match is only used when no exact one
            ' exists.
            Return If(Kind(el, naam),
                    Kinderen(el).FirstOrDefault(Function(x) x.LocalName.Equals(naam, StringComparison.OrdinalIgnoreCase)))
        End Function

        ''' <summary>
        ''' Geef de inhoud van een XML-knoop terug of niets.
        ''' </summary>
        ''' <param name="el">Het XML-knoop waarvan de inhoud teruggegeven wordt.</param>
        ''' <returns>De inwendige tekst van el, of een lege tekst als het element niet bestaat</returns>
        Friend Shared Function Tekst(el As Xml.XmlNode) As String
            ' InnerText joins the text of all descendants. A missing element gives "" here,
            ' whereas TekstOfNiets gives Nothing.
            Return If(el IsNot Nothing, el.InnerText, "")
        End Function

        ''' <summary>
        ''' Geef de inhoud van een XML-knoop terug of Nothing.
        ''' </summary>
        ''' <param name="el">Het XML-knoop waarvan de inhoud teruggegeven wordt.</param>
        ''' <returns>De inwendige tekst van el, of Nothing als het element niet bestaat</returns>
        Private Shared Function TekstOfNiets(el As Xml.XmlNode) As String
            Return If(el IsNot Nothing, el.InnerText, Nothing)
        End Function

        ''' <summary>
        ''' Geeft de waarde van een attribuut van een XML-element, of een lege tekst als het attribuut niet bestaat.
        ''' </summary>
        ''' <param name="el">Het element waarvoor de waarde teruggegeven wordt.</param>
        ''' <param name="naam">De naam van het attribuut voor el.</param>
        ''' <returns>De waarde van het naam-attribuut voor el, of een lege tekst indien niet bestaande.</returns>
        Private Shared Function Attribuut(el As Xml.XmlElement, naam As String) As String
            For Each att As Xml.XmlAttribute In el.Attributes
                ' Namespace declarations are skipped so that an "xmlns:id" declaration is never
                ' read as an ID attribute.
                If att.LocalName.Equals(naam, StringComparison.OrdinalIgnoreCase) AndAlso att.Prefix <> "xmlns" Then
                    Return att.Value
                End If
            Next
            Return ""
        End Function

        ''' <summary>
        ''' Spreekt een JaNee-waarde uit tot een Boolean-waarde.
        ''' </summary>
        ''' <param name="s">De JaNee-waarde</param>
        ''' <returns>De equivalente Boolean-waarde</returns>
        Private Shared Function JaNee(s As String) As Boolean
            Dim resultaat As Boolean
            ' Only "true" or "false" in any case, after trimming, is recognised. Values such as
            ' "1" or "yes", an empty value or Nothing all give False.
            If Boolean.TryParse((If(s, "")).Trim(), resultaat) Then
                Return resultaat
            End If
            Return False
        End Function

        ''' <summary>
        ''' Standaardiseert een GUID tot een kleine-letter-tekst.
        ''' </summary>
        ''' <param name="s">GUID, geldig desgevallend na snoeien van {}</param>
        ''' <returns>Een RFC-geconstrueerde tekst met kleine letters, of lege tekst</returns>
        Private Shared Function GuidTekst(s As String) As String
            ' This only trims whitespace and braces and lowercases, with no GUID validation. For
            ' example, " {ABC-1} " becomes "abc-1".
            Return (If(s, "")).Trim().Trim("{"c, "}"c).ToLowerInvariant()
        End Function

        ''' <summary>
        ''' Kijk of een attribuut of de tekst van resultaat of van een afstammeling naar de opgegeven GUID verwijst.
        ''' </summary>
        ''' <param name="resultaat">Het antwoord-XML-element dat uitgelezen moet worden.</param>
        ''' <param name="id">GUID die gezocht wordt.</param>
        ''' <returns>True indien de opgegeven GUID ontdekt is, anders False.</returns>
        Public Shared Function BevatId(resultaat As Xml.XmlElement, id As String) As Boolean
            Dim gezocht = GuidTekst(id)
            ' An empty search value never matches. Otherwise every empty attribute or empty leaf
            ' would count as a hit.
            If resultaat Is Nothing OrElse gezocht = "" Then
                Return False
            End If

            For Each element In Afstammelingen(resultaat, True)
                For Each attribuut As Xml.XmlAttribute In element.Attributes
                    If GuidTekst(attribuut.Value) = gezocht Then
                        Return True
                    End If
                Next

                ' Only leaf elements are compared by text, because a parent's InnerText joins all
                ' of its descendants' text.
                If Not Kinderen(element).Any() AndAlso GuidTekst(element.InnerText) = gezocht Then
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Lees de inhoud van de contactlijst
        ''' </summary>
        ''' <param name="resultaat">Het XML-element waaronder de contacten staan.</param>
        ''' <returns>Alle gevonden contacten</returns>
        Public Shared Function LeesContacten(resultaat As Xml.XmlElement) As List(Of YukiContact)
            Dim contacten As New List(Of YukiContact)
            If resultaat Is Nothing Then
                Return contacten
            End If

            Dim tags = Afstammelingen(resultaat)

            ' All descendants are searched, so the depth of the Contact elements does not matter.
            ' A Contact directly inside another Contact is skipped so that only the outer one is
            ' read.
            For Each contact In tags.Where(Function(x) x.LocalName.Equals("Contact", StringComparison.OrdinalIgnoreCase) AndAlso
                    (TypeOf x.ParentNode IsNot Xml.XmlElement OrElse Not x.ParentNode.LocalName.Equals("Contact", StringComparison.OrdinalIgnoreCase)))
                Dim id = Attribuut(contact, "ID")
                ' Contacts without an ID are dropped, because ContactenAsync keys its dictionary
                ' on the ID.
                If id = "" Then
                    Continue For
                End If

                Dim tag = Function(naam As String) Tekst(KindZonderHoofdletters(contact, naam))
                contacten.Add(New YukiContact() With {
                    .Id = id,
                    .Naam = tag("Name"),
                    .Code = tag("Code"),
                    .Hid = tag("HID"),
                    .Straat = tag("AddressLine_1"),
                    .Postcode = tag("Postcode"),
                    .Gemeente = tag("City"),
                    .Land = tag("Country"),
                    .Btw = tag("VATNumber"),
                    .Email = tag("EMailWork"),
                    .IsKlant = JaNee(tag("IsCustomer")),
                    .IsLeverancier = JaNee(tag("IsSupplier"))
                })
            Next
            Return contacten
        End Function

        ''' <summary>
        ''' Lees de inhoud van de transactielijst
        ''' </summary>
        ''' <param name="resultaat">Het XML-element dat direct de transacties bevat.</param>
        ''' <returns>Alle gevonden transacties</returns>
        Public Shared Function LeesTransacties(resultaat As Xml.XmlElement) As List(Of YukiTransactie)
            Dim transacties As New List(Of YukiTransactie)
            If resultaat Is Nothing Then
                Return transacties
            End If

            ' Only direct children named exactly "Transaction" are read, and names are matched
            ' case-sensitively.
            For Each transactie As Xml.XmlElement In Kinderen(resultaat).Where(Function(x) x.LocalName = "Transaction")
                Dim contact As Xml.XmlElement = Kind(transactie, "contact")
                Dim document As Xml.XmlElement = Kind(transactie, "document")
                Dim project As Xml.XmlElement = Kind(transactie, "project")
                Dim datumTekst As String = TekstOfNiets(Kind(transactie, "transactionDate"))
                Dim bedragTekst As String = TekstOfNiets(Kind(transactie, "amount"))

                transacties.Add(New YukiTransactie() With {
                    .Id = TekstOfNiets(Kind(transactie, "id")),
                    .Datum = If(String.IsNullOrWhiteSpace(datumTekst), Date.MinValue, XmlConvert.ToDateTime(datumTekst.Trim(), XmlDateTimeSerializationMode.RoundtripKind)),
                    .Omschrijving = TekstOfNiets(Kind(transactie, "description")),
                    .Bedrag = If(String.IsNullOrWhiteSpace(bedragTekst), 0D, XmlConvert.ToDecimal(bedragTekst.Trim())),
                    .Rekening = TekstOfNiets(Kind(transactie, "glAccountCode")),
                    .HeeftContact = contact IsNot Nothing,
                    .ContactNaam = TekstOfNiets(Kind(contact, "fullName")),
                    .ContactCode = TekstOfNiets(Kind(contact, "contactCode")),
                    .ContactBtw = TekstOfNiets(Kind(contact, "VATNumber")),
                    .HeeftDocument = document IsNot Nothing,
                    .DocumentId = If(document Is Nothing OrElse document.GetAttributeNode("id") Is Nothing, Nothing, document.GetAttribute("id")),
                    .DocumentReferentie = TekstOfNiets(Kind(document, "reference")),
                    .DocumentType = TekstOfNiets(Kind(document, "type")),
                    .ProjectCode = TekstOfNiets(Kind(project, "code")),
                    .ProjectNaam = TekstOfNiets(Kind(project, "description"))
                })
            Next

            Return transacties
        End Function

        ''' <summary>
        ''' Lees de antwoorden op een verkoopverzoek .
        ''' </summary>
        ''' <param name="resultaat">Het XML-element waaronder de facturen staan.</param>
        ''' <returns>Een lijst met nuttige gegevens van alle antwoorden ({referentie}, {succes}, {boodschap}, {id}, {deel van XML-verslag}) </returns>
        Public Shared Function LeesVerkoopAntwoord(resultaat As Xml.XmlElement) As List(Of (String, Boolean, String, String, String))
            Dim antwoorden As New List(Of (String, Boolean, String, String, String))
            If resultaat Is Nothing Then
                Return antwoorden
            End If

            Dim tags = Afstammelingen(resultaat, True)

            ' Requiring a Succeeded child skips Invoice elements that are not result entries. The
            ' result element itself is included in the search.
            For Each factuur In tags.Where(Function(x) x.LocalName = "Invoice" AndAlso Kind(x, "Succeeded") IsNot Nothing)
                Dim id = ""
                ' Kind matches case-sensitively, so both spellings are tried. The first non-empty
                ' value wins, and the id stays "" when none is found.
                For Each idtag In {"ID", "Id", "DocumentID", "DocumentId", "HID"}
                    id = Tekst(Kind(factuur, idtag)).Trim()
                    If id <> "" Then
                        Exit For
                    End If
                Next

                ' Succeeded counts as true only for the text "true" in any case. Any other value,
                ' including a missing one, counts as false.
                antwoorden.Add((Tekst(Kind(factuur, "Reference")).Trim(), String.Equals(Tekst(Kind(factuur, "Succeeded")).Trim(), "true", StringComparison.OrdinalIgnoreCase), Tekst(Kind(factuur, "Message")).Trim(), id, factuur.OuterXml))
            Next
            Return antwoorden
        End Function


        ''' <summary>
        ''' Maak een zo goed mogelijke opsomming van de objecten in een antwoord.
        ''' </summary>
        ''' <param name="resultaat">Het XML-element waaronder de objecten staan.</param>
        ''' <param name="max">Hoeveel objecten hooguit opgelijst moeten worden.</param>
        ''' <returns>Opsomming van objecten</returns>
        Public Shared Function Opsomming(resultaat As Xml.XmlElement, Optional max As Integer = 10) As String
            If resultaat Is Nothing Then
                Return "(geen)"
            End If

            ' Entries are made unique by their formatted text. An element without a Name child
            ' gives " (ID)".
            Dim elementen = Afstammelingen(resultaat, True).Where(Function(x) Attribuut(x, "ID") <> "").Select(Function(x) $"{Tekst(KindZonderHoofdletters(x, "Name")).Trim()} ({Attribuut(x, "ID")})").Distinct().ToList()
            If elementen.Count = 0 Then
                Return "(geen)"
            Else
                ' For example, 13 distinct entries with max 10 show the first 10 followed by " en
                ' nog 3".
                Return String.Join(", ", elementen.Take(max)) + If(elementen.Count > max, $" en nog {elementen.Count - max}", "")
            End If
        End Function
    End Class

End Namespace
