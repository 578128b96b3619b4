' Stand-in for the vendor's Peppol access point (token from getlogontoken?login=&password=, invoice and credit-note upload and status, receiver
' lookup, error explanation), not that service. An upload is parsed as UBL 2.1 and checked against a set of the
' EN 16931 / Peppol BIS rules; what breaks one ends as "send-error" with its codes. Accounts: Data/klanten.csv;
' receivers on Peppol: the companies of Data/bedrijven.csv. Documents are kept in peppol.json.
Public Class Peppol
    Implements IDienst

    Public ReadOnly Property Prefix As String = "/peppol/" Implements IDienst.Prefix

    Private Shared ReadOnly Opslag As New Opslag("peppol")
    Private Shared ReadOnly Tokens As New Concurrent.ConcurrentDictionary(Of String, Date)

    ''' <summary>The rules checked, with their explanation (NL, FR).</summary>
    Private Shared ReadOnly Regels As New Dictionary(Of String, (Nl As String, Fr As String)) From {
        {"BR-02", ("Het factuurnummer (cbc:ID) ontbreekt.", "Le numéro de facture (cbc:ID) manque.")},
        {"BR-03", ("De factuurdatum (cbc:IssueDate) ontbreekt.", "La date de facture (cbc:IssueDate) manque.")},
        {"BR-05", ("De munt van het document (cbc:DocumentCurrencyCode) ontbreekt.", "La devise du document (cbc:DocumentCurrencyCode) manque.")},
        {"BR-06", ("De naam van de verkoper (RegistrationName) ontbreekt.", "Le nom du vendeur (RegistrationName) manque.")},
        {"BR-07", ("De naam van de klant (RegistrationName) ontbreekt.", "Le nom du client (RegistrationName) manque.")},
        {"BR-08", ("Het adres van de verkoper (land) ontbreekt.", "L'adresse du vendeur (pays) manque.")},
        {"BR-10", ("Het adres van de klant (land) ontbreekt.", "L'adresse du client (pays) manque.")},
        {"BR-16", ("Het document heeft geen enkele lijn.", "Le document n'a aucune ligne.")},
        {"BR-CO-10", ("De som van de lijnbedragen is niet gelijk aan het totaal zonder btw van de lijnen (LineExtensionAmount).", "La somme des montants des lignes n'est pas égale au total HTVA des lignes (LineExtensionAmount).")},
        {"BR-CO-15", ("Het totaal met btw is niet gelijk aan het totaal zonder btw plus de btw.", "Le total TVAC n'est pas égal au total HTVA plus la TVA.")},
        {"BR-CO-16", ("Het te betalen bedrag is niet gelijk aan het totaal met btw min wat al betaald is.", "Le montant à payer n'est pas égal au total TVAC moins l'acompte.")},
        {"BR-CO-26", ("De verkoper heeft geen btw-nummer of ondernemingsnummer.", "Le vendeur n'a pas de numéro de TVA ou d'entreprise.")},
        {"PEPPOL-EN16931-R010", ("Het elektronisch adres van de klant (EndpointID) ontbreekt.", "L'adresse électronique du client (EndpointID) manque.")},
        {"PEPPOL-EN16931-R020", ("Het elektronisch adres van de verkoper (EndpointID) ontbreekt.", "L'adresse électronique du vendeur (EndpointID) manque.")},
        {"RECEIVER-NOT-ON-PEPPOL", ("De klant is niet bereikbaar via Peppol (zijn elektronisch adres staat niet in het Peppol-register). Stuur de factuur op een andere manier.", "Le client n'est pas joignable via Peppol (son adresse électronique n'est pas dans le registre Peppol). Envoyez la facture autrement.")}}

    Public Async Function BehandelAsync(ctx As HttpListenerContext, pad As String) As Task Implements IDienst.BehandelAsync
        Dim q = Http.Query(ctx)
        If pad = "getlogontoken" Then
            Dim klant = Klanten.Aanmelding(q("login"), q("password"))
            If klant Is Nothing Then
                Await Http.TekstAsync(ctx, 401, "")
                Return
            End If
            Dim token = Guid.NewGuid().ToString("N")
            Tokens(token) = Date.UtcNow.AddHours(1)
            Await Http.TekstAsync(ctx, 200, token)
            Return
        End If
        Dim geldig As Date
        If Not Tokens.TryGetValue(If(ctx.Request.Headers("cftoken"), ""), geldig) OrElse geldig < Date.UtcNow Then
            Await Http.JsonAsync(ctx, 401, New JsonObject From {{"errors", New JsonArray(Fout("unauthorized", "token ontbreekt of is vervallen"))}})
            Return
        End If
        Select Case pad.TrimEnd("/"c)
            Case "invoice", "creditnote"
                If ctx.Request.HttpMethod = "POST" Then
                    Await VersturenAsync(ctx, pad.TrimEnd("/"c), q)
                Else
                    Await StatusAsync(ctx, pad.TrimEnd("/"c), q)
                End If
            Case "getcustomersupportedformat"
                If OpPeppol(q("customerReference")) Then
                    ' Every registered receiver gets these same two formats, whereas on Peppol the
                    ' formats come from each participant's own SMP registration.
                    Await Http.JsonAsync(ctx, 200, New JsonArray("Invoice 2.1", "CreditNote 2.1"))
                Else
                    Await Http.JsonAsync(ctx, 404, New JsonObject From {{"errors", New JsonArray(Fout("customerNotFound", "not registered on Peppol"))}})
                End If
            Case "parsepeppolerror"
                Await UitlegAsync(ctx)
            Case Else
                Await Http.TekstAsync(ctx, 404, "Not found")
        End Select
    End Function

    Private Shared Function Fout(code As String, detail As String) As JsonObject
        Return New JsonObject From {{"code", code}, {"detail", detail}}
    End Function

    ''' <summary>A receiver is on Peppol when its reference (0208:number, 9925:BEnumber) is a company of the register.</summary>
    Private Shared Function OpPeppol(referentie As String) As Boolean
        ' Only the Belgian schemes 0208 and 9925 are recognised, so a participant registered under
        ' any other Peppol scheme counts as unreachable here.
        Dim m = Regex.Match(If(referentie, ""), "^(0208|9925):(?:BE)?(\d{10})$", RegexOptions.IgnoreCase)
        Return m.Success AndAlso Register.Zoek("BE", m.Groups(2).Value) IsNot Nothing
    End Function

    Private Async Function VersturenAsync(ctx As HttpListenerContext, soort As String, q As Specialized.NameValueCollection) As Task
        If If(q("supplierId"), "") = "" Then
            Await Http.JsonAsync(ctx, 400, New JsonObject From {{"errors", New JsonArray(Fout("invalidSupplier", "supplierId is required"))}})
            Return
        End If
        Dim melding = ""
        Dim doc = LeesXml(Await Http.LeesTekstAsync(ctx), melding)
        If doc Is Nothing Then
            Await Http.JsonAsync(ctx, 400, New JsonObject From {{"errors", New JsonArray(Fout("invalidXml", melding))}})
            Return
        End If
        Dim wortel = If(soort = "creditnote", "CreditNote", "Invoice")
        If doc.Root.Name.LocalName <> wortel Then
            Await Http.JsonAsync(ctx, 400, New JsonObject From {{"errors", New JsonArray(Fout("invalidDocumentType", $"expected {wortel}, got {doc.Root.Name.LocalName}"))}})
            Return
        End If
        ' The outcome is fixed here from these checks alone and nothing is delivered to a
        ' receiver; a document that passes is reported sent even if it breaks EN 16931 or Peppol
        ' BIS rules outside this set, which a real access point validates in full.
        Dim fouten = Controleer(doc, wortel)
        Dim id = Guid.NewGuid().ToString()
        SyncLock Opslag
            Opslag.Lijst("documenten").Add(New JsonObject From {
                {"id", id}, {"soort", soort}, {"supplierId", q("supplierId")}, {"fileName", q("fileName")},
                {"nummer", Waarde(doc.Root, "ID")}, {"ontvangen", Date.Now.ToString("s")},
                {"errors", New JsonArray(fouten.Select(Function(f) CType(Fout(f, Regels(f).Nl), JsonNode)).ToArray())}})
            Opslag.Bewaar()
        End SyncLock
        Await Http.JsonAsync(ctx, 201, New JsonObject From {{"id", id}, {"status", "created"}})
    End Function

    Private Async Function StatusAsync(ctx As HttpListenerContext, soort As String, q As Specialized.NameValueCollection) As Task
        Dim d As JsonNode
        SyncLock Opslag
            d = Opslag.Lijst("documenten").FirstOrDefault(Function(x) CStr(x("id")) = q("invoiceId") AndAlso CStr(x("soort")) = soort AndAlso CStr(x("supplierId")) = q("supplierId"))?.DeepClone()
        End SyncLock
        If d Is Nothing Then
            Await Http.JsonAsync(ctx, 404, New JsonObject From {{"errors", New JsonArray(Fout("documentNotFound", "no document with this id for this supplier"))}})
            Return
        End If
        Dim fouten = d("errors").AsArray()
        Await Http.JsonAsync(ctx, 200, New JsonObject From {{"id", CStr(d("id"))}, {"status", If(fouten.Count > 0, "send-error", "sent")}, {"errors", fouten.DeepClone()}})
    End Function

    ''' <summary>The explanation of the codes in the error text, in the language asked, with the document they concern.</summary>
    Private Async Function UitlegAsync(ctx As HttpListenerContext) As Task
        Dim vraag = LeesXml(Await Http.LeesTekstAsync(ctx), "")
        If vraag Is Nothing Then
            Await Http.TekstAsync(ctx, 400, "false")
            Return
        End If
        Dim frans = vraag.Root.Element("language")?.Value = "FR"
        Dim tekst = If(vraag.Root.Element("errortext")?.Value, "")
        Dim codes = Regels.Keys.Where(Function(k) Regex.IsMatch(tekst, """code""\s*:\s*""" & Regex.Escape(k) & """")).ToList()
        If codes.Count = 0 Then
            Await Http.TekstAsync(ctx, 200, "false")
            Return
        End If
        Dim ubl = vraag.Root.Element("ubl")?.Elements().FirstOrDefault()
        Dim nummer = If(ubl Is Nothing, "", Waarde(ubl, "ID"))
        Dim kop = If(frans, $"Peppol a refusé le document {nummer}", $"Peppol weigerde document {nummer}")
        ' The program opens the explanation as an HTML page.
        Await Http.TekstAsync(ctx, 200, $"<!DOCTYPE html><html><head><meta charset=""utf-8""><title>{kop}</title></head><body><h2>{kop}</h2><ul>" &
            String.Concat(codes.Select(Function(c) $"<li><b>{c}</b>: {WebUtility.HtmlEncode(If(frans, Regels(c).Fr, Regels(c).Nl))}</li>")) & "</ul></body></html>", "text/html; charset=utf-8")
    End Function

    Public Shared Function LeesXml(tekst As String, ByRef melding As String) As XDocument
        Try
            Return XDocument.Parse(tekst)
        Catch ex As Xml.XmlException
            melding = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Elements match by local name only, so a document lacking the UBL 2.1 namespaces still
    ''' passes, where UBL schema validation would reject it.
    ''' </summary>
    Private Shared Function Waarde(e As XElement, naam As String) As String
        Return If(e.Elements().FirstOrDefault(Function(x) x.Name.LocalName = naam)?.Value, "").Trim()
    End Function

    Private Shared Function Kind(e As XElement, ParamArray pad As String()) As XElement
        For Each naam In pad
            If e Is Nothing Then Return Nothing
            e = e.Elements().FirstOrDefault(Function(x) x.Name.LocalName = naam)
        Next
        Return e
    End Function

    ''' <summary>
    ''' A missing or unreadable amount counts as zero, so a document without LegalMonetaryTotal and
    ''' with zero line and tax amounts fails none of the total rules, although UBL requires that
    ''' element.
    ''' </summary>
    Private Shared Function Bedrag(e As XElement, ParamArray pad As String()) As Decimal
        Dim d As Decimal
        Decimal.TryParse(If(Kind(e, pad)?.Value, ""), NumberStyles.Number, CultureInfo.InvariantCulture, d)
        Return d
    End Function

    ''' <summary>The codes of the rules the document breaks.</summary>
    Public Shared Function Controleer(doc As XDocument, wortel As String) As List(Of String)
        Dim r = doc.Root
        Dim fouten As New List(Of String)
        Dim verkoper = Kind(r, "AccountingSupplierParty", "Party"), klant = Kind(r, "AccountingCustomerParty", "Party")
        If Waarde(r, "ID") = "" Then fouten.Add("BR-02")
        If Waarde(r, "IssueDate") = "" Then fouten.Add("BR-03")
        If Waarde(r, "DocumentCurrencyCode") = "" Then fouten.Add("BR-05")
        If If(Kind(verkoper, "PartyLegalEntity", "RegistrationName")?.Value, "").Trim() = "" Then fouten.Add("BR-06")
        If If(Kind(klant, "PartyLegalEntity", "RegistrationName")?.Value, "").Trim() = "" Then fouten.Add("BR-07")
        If If(Kind(verkoper, "PostalAddress", "Country", "IdentificationCode")?.Value, "").Trim() = "" Then fouten.Add("BR-08")
        If If(Kind(klant, "PostalAddress", "Country", "IdentificationCode")?.Value, "").Trim() = "" Then fouten.Add("BR-10")
        If If(Kind(verkoper, "PartyTaxScheme", "CompanyID")?.Value, "").Trim() = "" AndAlso If(Kind(verkoper, "PartyLegalEntity", "CompanyID")?.Value, "").Trim() = "" Then fouten.Add("BR-CO-26")
        Dim eindpuntVerkoper = Kind(verkoper, "EndpointID"), eindpuntKlant = Kind(klant, "EndpointID")
        If If(eindpuntVerkoper?.Value, "").Trim() = "" Then fouten.Add("PEPPOL-EN16931-R020")
        If If(eindpuntKlant?.Value, "").Trim() = "" Then
            fouten.Add("PEPPOL-EN16931-R010")
        ElseIf Not OpPeppol(CStr(eindpuntKlant.Attribute("schemeID")) & ":" & eindpuntKlant.Value.Trim()) Then
            fouten.Add("RECEIVER-NOT-ON-PEPPOL")
        End If
        Dim lijnen = r.Elements().Where(Function(x) x.Name.LocalName = wortel & "Line").ToList()
        If lijnen.Count = 0 Then fouten.Add("BR-16")
        Dim totaal = Kind(r, "LegalMonetaryTotal")
        If Math.Abs(lijnen.Sum(Function(l) Bedrag(l, "LineExtensionAmount")) - Bedrag(totaal, "LineExtensionAmount")) > 0.005D Then fouten.Add("BR-CO-10")
        Dim btw = r.Elements().Where(Function(x) x.Name.LocalName = "TaxTotal").Sum(Function(t) Bedrag(t, "TaxAmount"))
        If Math.Abs(Bedrag(totaal, "TaxExclusiveAmount") + btw - Bedrag(totaal, "TaxInclusiveAmount")) > 0.005D Then fouten.Add("BR-CO-15")
        If Math.Abs(Bedrag(totaal, "TaxInclusiveAmount") - Bedrag(totaal, "PrepaidAmount") + Bedrag(totaal, "PayableRoundingAmount") - Bedrag(totaal, "PayableAmount")) > 0.005D Then fouten.Add("BR-CO-16")
        Return fouten
    End Function
End Class

''' <summary>The vendor's customer accounts (Data/klanten.csv), shared by Peppol, signing, TaltenixMobile and wishes.</summary>
Public Module Klanten
    Public ReadOnly Property Lijst As List(Of Dictionary(Of String, String)) = Register.LeesCsv("klanten.csv")

    ''' <summary>The account with this login and password, or Nothing.</summary>
    Public Function Aanmelding(login As String, wachtwoord As String) As Dictionary(Of String, String)
        Return Lijst.FirstOrDefault(Function(k) k("login") = login AndAlso k("wachtwoord") = wachtwoord)
    End Function

    ''' <summary>The account of the TaltenixMobile sign-in (company, companykey, login, password), or Nothing.</summary>
    Public Function Bedrijf(velden As Specialized.NameValueCollection) As Dictionary(Of String, String)
        Return Lijst.FirstOrDefault(Function(k) String.Equals(k("bedrijf"), velden("company"), StringComparison.OrdinalIgnoreCase) AndAlso
                                        k("sleutel") = velden("companykey") AndAlso k("login") = velden("login") AndAlso k("wachtwoord") = velden("password"))
    End Function
End Module
