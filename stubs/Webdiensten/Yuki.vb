' Stand-in for Yuki's SOAP web services (api.yukiworks.be/ws/Sales.asmx, contact.asmx, AccountingInfo.asmx,
' Archive.asmx), not Yuki itself. Only the operations the program calls: Authenticate, SetCurrentDomain,
' Administrations, Domains, ProcessSalesInvoices (the <SalesInvoices> XML is checked and kept, and booked as
' transactions), GetSuppliersAndCustomers (pages of 100), GetTransactions, DocumentBinaryData. Refusals are SOAP faults.
' POST beheer/account {naam} makes a Yuki account with one domain and one administration and issues the web-service
' access key (JSON: accessKey, administratie, domein) to enter in the program's accounting settings; BOEK-SET key
' yuki.url points the program at <web>/yuki/. POST beheer/aankoop {leverancier, btw, referentie, datum, excl, btw_bedrag,
' omschrijving, pdf (base64)} is a purchase invoice that the bookkeeper processed in Yuki.
Imports System.Globalization
Imports System.Xml
Imports System.Xml.Linq

''' <summary>
''' Answers HTTP calls below /yuki/: paths under beheer/ take a JSON body and go to Beheer, and
''' anything else is read as a SOAP envelope whose first Body child names the operation that Voer
''' runs. Both kinds run under one lock on the Opslag store and save it afterwards, so accounts,
''' contacts, documents, transactions and sales survive between calls, while sessions made by
''' Authenticate are kept only in memory. Every operation except Authenticate first turns its
''' session id into an account, and several then check the given domain or administration id against
''' that account. Purchases are always booked on the most recently created account.
''' </summary>
Public Class Yuki
    Implements IDienst

    Private Const Ns As String = "http://www.theyukicompany.com/"
    Private Const VerkoopNs As String = "urn:xmlns:http://www.theyukicompany.com:salesinvoices"
    Private ReadOnly _opslag As New Opslag("yuki")
    ''' <summary>Open sessions: session id → access key.</summary>
    Private ReadOnly _sessies As New Concurrent.ConcurrentDictionary(Of String, String)

    Public ReadOnly Property Prefix As String = "/yuki/" Implements IDienst.Prefix

    Private Shared Function Tx(n As JsonNode) As String
        Return n?.ToString()
    End Function

    Public Async Function BehandelAsync(ctx As HttpListenerContext, pad As String) As Task Implements IDienst.BehandelAsync
        If pad.StartsWith("beheer/") Then
            Dim v = If(Await LeesJsonAsync(ctx), New JsonObject())
            Dim antwoord As JsonNode
            SyncLock _opslag
                antwoord = Beheer(pad.Substring(7), v)
                _opslag.Bewaar()
            End SyncLock
            Await JsonAsync(ctx, If(antwoord Is Nothing, 400, 200), If(antwoord, New JsonObject From {{"fout", "naam, leverancier of referentie ontbreekt"}}))
            Return
        End If
        Dim tekst = Await LeesTekstAsync(ctx)
        Dim operatie As XElement = Nothing
        Try
            operatie = XDocument.Parse(tekst).Root.Elements().First(Function(e) e.Name.LocalName = "Body").Elements().First()
        Catch ex As Exception When TypeOf ex Is XmlException OrElse TypeOf ex Is InvalidOperationException
        End Try
        If operatie Is Nothing Then
            Await TekstAsync(ctx, 400, "Bad Request", "text/plain")
            Return
        End If
        Dim naam = operatie.Name.LocalName
        Dim Param = Function(p As String) If(operatie.Elements().FirstOrDefault(Function(e) e.Name.LocalName.Equals(p, StringComparison.OrdinalIgnoreCase))?.Value, "")
        Dim resultaat As Object = Nothing
        Dim fout As String = Nothing
        Try
            SyncLock _opslag
                resultaat = Voer(naam, Param, operatie)
                _opslag.Bewaar()
            End SyncLock
        Catch ex As SoapFout
            fout = ex.Message
        End Try
        If fout IsNot Nothing Then
            Await TekstAsync(ctx, 500, Envelop(New XElement(XName.Get("Fault", "http://schemas.xmlsoap.org/soap/envelope/"),
                New XElement("faultcode", "soap:Server"), New XElement("faultstring", fout))), "text/xml; charset=utf-8")
            Return
        End If
        Dim n As XNamespace = Ns
        Await TekstAsync(ctx, 200, Envelop(New XElement(n + (naam & "Response"), New XElement(n + (naam & "Result"), resultaat))), "text/xml; charset=utf-8")
    End Function

    Private Class SoapFout
        Inherits Exception
        Public Sub New(tekst As String)
            MyBase.New(tekst)
        End Sub
    End Class

    Private Shared Function Envelop(inhoud As XElement) As String
        Dim s As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
        Return New XElement(s + "Envelope", New XAttribute(XNamespace.Xmlns + "soap", s.NamespaceName), New XElement(s + "Body", inhoud)).ToString(SaveOptions.DisableFormatting)
    End Function

    Private Function Account(sleutel As String) As JsonObject
        Return _opslag.Lijst("accounts").OfType(Of JsonObject)().FirstOrDefault(Function(a) Tx(a("accessKey")) = sleutel)
    End Function

    Private Function Beheer(actie As String, v As JsonNode) As JsonNode
        Dim Tekst = Function(n As String) If(v(n)?.ToString(), "")
        Select Case actie
            Case "account"
                If Tekst("naam") = "" Then Return Nothing
                Dim a As New JsonObject From {{"accessKey", Guid.NewGuid().ToString()}, {"naam", Tekst("naam")},
                    {"administratie", Guid.NewGuid().ToString()}, {"domein", Guid.NewGuid().ToString()}}
                _opslag.Lijst("accounts").Add(a)
                Return a.DeepClone()
            Case "aankoop"
                Dim a = _opslag.Lijst("accounts").OfType(Of JsonObject)().LastOrDefault()
                If a Is Nothing OrElse Tekst("leverancier") = "" OrElse Tekst("referentie") = "" Then Return Nothing
                Dim leverancier = Contact(Tx(a("domein")), Tekst("leverancier"), Tekst("btw"), "", False)
                Dim excl = Decimal.Parse(Tekst("excl"), CultureInfo.InvariantCulture), btw = Decimal.Parse(If(Tekst("btw_bedrag") = "", "0", Tekst("btw_bedrag")), CultureInfo.InvariantCulture)
                Dim doc = Document(Tekst("referentie") & ".pdf", Tekst("pdf"), "2", Tekst("referentie"))
                Dim datum = Date.Parse(Tekst("datum"), CultureInfo.InvariantCulture)
                ' A purchase as Yuki books it: the supplier (440000) credited, cost and VAT debited.
                Boek(a, datum, Tekst("omschrijving"), -(excl + btw), "440000", leverancier, doc)
                Boek(a, datum, Tekst("omschrijving"), excl, "604000", leverancier, doc)
                If btw <> 0 Then Boek(a, datum, Tekst("omschrijving"), btw, "491000", leverancier, doc)
                Return New JsonObject From {{"documentId", Tx(doc("id"))}}
        End Select
        Return Nothing
    End Function

    ''' <summary>A contact of the domain, found by its code or VAT number, else made with the next HID.</summary>
    Private Function Contact(domein As String, naam As String, btw As String, code As String, klant As Boolean) As JsonObject
        Dim c = _opslag.Lijst("contacten").OfType(Of JsonObject)().FirstOrDefault(Function(x) Tx(x("domein")) = domein AndAlso
            ((code <> "" AndAlso Tx(x("Code")) = code) OrElse (btw <> "" AndAlso Tx(x("VATNumber")) = btw)))
        If c Is Nothing Then
            Dim hid = _opslag.Lijst("contacten").Count + 1
            c = New JsonObject From {{"ID", Guid.NewGuid().ToString()}, {"domein", domein}, {"HID", hid.ToString()}, {"Code", code},
                {"Name", naam}, {"VATNumber", btw}, {"IsCustomer", False}, {"IsSupplier", False}}
            _opslag.Lijst("contacten").Add(c)
        End If
        c(If(klant, "IsCustomer", "IsSupplier")) = True
        Return c
    End Function

    Private Function Document(bestand As String, base64 As String, soort As String, referentie As String) As JsonObject
        Dim d As New JsonObject From {{"id", Guid.NewGuid().ToString()}, {"bestand", bestand}, {"inhoud", base64}, {"type", soort}, {"reference", referentie}}
        _opslag.Lijst("documenten").Add(d)
        Return d
    End Function

    Private Sub Boek(a As JsonObject, datum As Date, omschrijving As String, bedrag As Decimal, rekening As String, contact As JsonObject, doc As JsonObject)
        _opslag.Lijst("transacties").Add(New JsonObject From {{"id", Guid.NewGuid().ToString()}, {"administratie", Tx(a("administratie"))},
            {"transactionDate", datum.ToString("yyyy-MM-dd")}, {"description", omschrijving}, {"amount", bedrag}, {"glAccountCode", rekening},
            {"contact", Tx(contact("ID"))}, {"document", Tx(doc?("id"))}})
    End Sub

    Private Function Sessie(id As String) As JsonObject
        Dim sleutel As String = Nothing
        If Not _sessies.TryGetValue(id.Trim(), sleutel) Then Throw New SoapFout("Invalid session: log in again with Authenticate.")
        Return Account(sleutel)
    End Function

    ''' <summary>The content of the operation's Result element: text or an element.</summary>
    Private Function Voer(operatie As String, param As Func(Of String, String), element As XElement) As Object
        Select Case operatie
            Case "Authenticate"
                If Account(param("accessKey").Trim()) Is Nothing Then Throw New SoapFout("Authentication failed: unknown access key.")
                Dim id = Guid.NewGuid().ToString()
                _sessies(id) = param("accessKey").Trim()
                Return id
        End Select
        Dim a = Sessie(If(param("sessionID") <> "", param("sessionID"), param("sessionId")))
        Select Case operatie
            Case "SetCurrentDomain"
                If param("domainID") <> Tx(a("domein")) Then Throw New SoapFout("Domain not found or no access.")
                Return Nothing
            Case "Administrations"
                Return New XElement("Administrations", New XElement("Administration", New XAttribute("ID", Tx(a("administratie"))),
                    New XElement("Name", Tx(a("naam")))))
            Case "Domains"
                Return New XElement("Domains", New XElement("Domain", New XAttribute("ID", Tx(a("domein"))), New XElement("Name", Tx(a("naam")))))
            Case "ProcessSalesInvoices"
                If param("administrationId") <> Tx(a("administratie")) Then Throw New SoapFout("Administration not found or no access.")
                Dim xml = element.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "xmlDoc")?.Elements().FirstOrDefault()
                If xml Is Nothing OrElse xml.Name <> XName.Get("SalesInvoices", VerkoopNs) Then Throw New SoapFout("xmlDoc is not a SalesInvoices document.")
                Return Verkoop(a, xml)
            Case "GetSuppliersAndCustomers"
                If param("domainID") <> Tx(a("domein")) Then Throw New SoapFout("Domain not found or no access.")
                Dim pagina = Math.Max(1, Integer.Parse(If(param("pageNumber") = "", "1", param("pageNumber"))))
                Dim lijst = _opslag.Lijst("contacten").OfType(Of JsonObject)().Where(Function(c) Tx(c("domein")) = Tx(a("domein"))).
                    OrderBy(Function(c) Tx(c("Name"))).Skip((pagina - 1) * 100).Take(100)
                Return New XElement("Contacts", lijst.Select(Function(c) New XElement("Contact", New XAttribute("ID", Tx(c("ID"))),
                    {"HID", "Code", "Name", "VATNumber", "AddressLine_1", "Postcode", "City", "Country", "EMailWork"}.Select(Function(n) New XElement(n, If(Tx(c(n)), ""))),
                    New XElement("IsCustomer", Tx(c("IsCustomer")).ToLowerInvariant()), New XElement("IsSupplier", Tx(c("IsSupplier")).ToLowerInvariant()))))
            Case "GetTransactions"
                If param("administrationID") <> Tx(a("administratie")) Then Throw New SoapFout("Administration not found or no access.")
                Dim van = XmlConvert.ToDateTime(param("startDate"), XmlDateTimeSerializationMode.Unspecified).Date
                Dim tot = XmlConvert.ToDateTime(param("endDate"), XmlDateTimeSerializationMode.Unspecified)
                Dim begin = If(param("startRecord") = "", 0, Integer.Parse(param("startRecord")))
                Dim aantal = If(param("numberOfRecords") = "", 1000, Integer.Parse(param("numberOfRecords")))
                Dim lijst = _opslag.Lijst("transacties").OfType(Of JsonObject)().Where(Function(t) Tx(t("administratie")) = Tx(a("administratie"))).
                    Where(Function(t)
                              Dim d = Date.Parse(Tx(t("transactionDate")), CultureInfo.InvariantCulture)
                              Return d >= van AndAlso d <= tot
                          End Function).Skip(begin).Take(aantal)
                ' The Transaction elements stand directly in the result.
                Return lijst.Select(AddressOf Transactie).ToList()
            Case "DocumentBinaryData"
                Dim d = _opslag.Lijst("documenten").OfType(Of JsonObject)().FirstOrDefault(Function(x) Tx(x("id")) = param("documentID").Trim())
                If d Is Nothing Then Throw New SoapFout("Document not found.")
                Return Tx(d("inhoud"))
        End Select
        Throw New SoapFout($"Unknown operation {operatie}.")
    End Function

    Private Function Transactie(t As JsonObject) As XElement
        Dim c = _opslag.Lijst("contacten").OfType(Of JsonObject)().FirstOrDefault(Function(x) Tx(x("ID")) = Tx(t("contact")))
        Dim d = _opslag.Lijst("documenten").OfType(Of JsonObject)().FirstOrDefault(Function(x) Tx(x("id")) = Tx(t("document")))
        Return New XElement("Transaction", New XElement("id", Tx(t("id"))), New XElement("transactionDate", Tx(t("transactionDate")) & "T00:00:00"),
            New XElement("description", Tx(t("description"))), New XElement("amount", Tx(t("amount"))), New XElement("glAccountCode", Tx(t("glAccountCode"))),
            If(c Is Nothing, Nothing, New XElement("contact", New XElement("fullName", Tx(c("Name"))), New XElement("contactCode", Tx(c("HID"))), New XElement("VATNumber", Tx(c("VATNumber"))))),
            If(d Is Nothing, Nothing, New XElement("document", New XAttribute("id", Tx(d("id"))), New XElement("reference", Tx(d("reference"))), New XElement("type", Tx(d("type"))))))
    End Function

    ''' <summary>ProcessSalesInvoices: each invoice checked on its own; a good one is kept and booked, a bad one refused.</summary>
    Private Function Verkoop(a As JsonObject, xml As XElement) As XElement
        Dim y As XNamespace = VerkoopNs
        Dim antwoord As New XElement("SalesImportResponse")
        Dim gelukt = 0, mislukt = 0
        For Each f In xml.Elements(y + "SalesInvoice")
            Dim W = Function(n As String) If(f.Element(y + n)?.Value, "").Trim()
            Dim referentie = W("Reference")
            Dim fouten As New List(Of String)
            Dim datum As Date
            If referentie = "" Then fouten.Add("Reference is required.")
            If Not Date.TryParse(W("Date"), CultureInfo.InvariantCulture, DateTimeStyles.None, datum) Then fouten.Add("Date is missing or invalid.")
            Dim klant = f.Element(y + "Contact")
            If klant Is Nothing OrElse If(klant.Element(y + "FullName")?.Value, "").Trim() = "" Then fouten.Add("Contact/FullName is required.")
            Dim lijnen = f.Element(y + "InvoiceLines")?.Elements(y + "InvoiceLine").ToList()
            If lijnen Is Nothing OrElse lijnen.Count = 0 Then fouten.Add("At least one InvoiceLine is required.")
            Dim excl As Decimal = 0, btw As Decimal = 0
            For Each l In If(lijnen, New List(Of XElement))
                Dim p = l.Element(y + "Product")
                Dim aantal, prijs, pct As Decimal
                If Not Decimal.TryParse(If(l.Element(y + "ProductQuantity")?.Value, ""), NumberStyles.Float, CultureInfo.InvariantCulture, aantal) OrElse
                   Not Decimal.TryParse(If(p?.Element(y + "SalesPrice")?.Value, ""), NumberStyles.Float, CultureInfo.InvariantCulture, prijs) OrElse
                   Not Decimal.TryParse(If(p?.Element(y + "VATPercentage")?.Value, ""), NumberStyles.Float, CultureInfo.InvariantCulture, pct) Then
                    fouten.Add("Each InvoiceLine needs ProductQuantity, Product/SalesPrice and Product/VATPercentage.")
                    Exit For
                End If
                Dim inclusief = String.Equals(If(p.Element(y + "VATIncluded")?.Value, ""), "true", StringComparison.OrdinalIgnoreCase)
                Dim bedrag = aantal * prijs
                If inclusief Then bedrag = bedrag / (1 + pct / 100D)
                excl += Math.Round(bedrag, 2) : btw += Math.Round(bedrag * pct / 100D, 2)
            Next
            ' An invoice and a credit note (negative total) are numbered apart; within each a reference is used once.
            If _opslag.Lijst("verkopen").OfType(Of JsonObject)().Any(Function(v) Tx(v("administratie")) = Tx(a("administratie")) AndAlso
                    Tx(v("Reference")) = referentie AndAlso (CDec(v("Excl")) < 0) = (excl < 0)) Then
                fouten.Add($"An invoice with reference {referentie} already exists.")
            End If
            Dim uit As New XElement("Invoice", New XElement("Reference", referentie))
            If fouten.Count > 0 Then
                mislukt += 1
                uit.Add(New XElement("Succeeded", "false"), New XElement("Message", String.Join(" ", fouten)))
            Else
                gelukt += 1
                Dim c = Contact(Tx(a("domein")), klant.Element(y + "FullName").Value.Trim(), If(klant.Element(y + "VATNumber")?.Value, "").Trim(),
                                If(klant.Element(y + "ContactCode")?.Value, "").Trim(), True)
                For Each n In {"City", "Zipcode", "CountryCode"}
                    If klant.Element(y + n) IsNot Nothing Then c(If(n = "Zipcode", "Postcode", If(n = "CountryCode", "Country", n))) = klant.Element(y + n).Value
                Next
                Dim pdf = W("DocumentBase64")
                Dim doc = If(pdf = "", Nothing, Document(W("DocumentFileName"), pdf, "1", referentie))
                Dim id = Guid.NewGuid().ToString()
                _opslag.Lijst("verkopen").Add(New JsonObject From {{"ID", id}, {"administratie", Tx(a("administratie"))}, {"Reference", referentie},
                    {"Date", datum.ToString("yyyy-MM-dd")}, {"Contact", Tx(c("ID"))}, {"Excl", excl}, {"VAT", btw}, {"document", Tx(doc?("id"))},
                    {"xml", f.ToString(SaveOptions.DisableFormatting)}})
                ' A sales invoice as Yuki books it: the customer (400000) debited, turnover and VAT credited.
                Boek(a, datum, W("Subject"), excl + btw, "400000", c, doc)
                Boek(a, datum, W("Subject"), -excl, "700000", c, doc)
                If btw <> 0 Then Boek(a, datum, W("Subject"), -btw, "451000", c, doc)
                uit.Add(New XElement("Succeeded", "true"), New XElement("Message", $"Invoice {referentie} processed."), New XElement("ID", id))
            End If
            antwoord.Add(uit)
        Next
        antwoord.AddFirst(New XElement("TotalSucceeded", gelukt), New XElement("TotalFailed", mislukt))
        Return antwoord
    End Function
End Class
