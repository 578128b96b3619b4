' Stand-in for the Billit REST API (api.billit.be / api.sandbox.billit.be), not Billit itself. Only what the program
' calls: GET/POST /v1/orders (OData-like $filter on OrderDirection and OrderDate, NextLink paging), GET /v1/orders/{id},
' GET/POST /v1/parties ($filter on VATNumber, Nr, Email), GET /v1/files/{id} (FileContent in base64).
' Every call carries the headers apikey and partyID. POST beheer/account {naam, btw} makes a company in Billit and
' issues its API key and party id, to enter in the program's accounting settings; the BOEK-SET key billit.url
' points the program at <web>/billit. Purchase invoices are posted to /v1/orders with OrderDirection "Cost", as a
' supplier's e-invoice would arrive.
Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>
''' Serves each request under one lock on the store and saves the store after every request,
''' including refused ones. The account path needs no key; every other path needs an apikey that
''' matches a stored account and a partyID equal to that account's. Each stored record has an
''' Eigenaar field holding the caller's party id, which limits every list and lookup to that caller,
''' and Toon removes it before a record is returned. Validation raises ArgumentException, which is
''' answered with 400 and an errors array. Lists are filtered through Voorwaarden and Voldoet, then
''' split into pages of 25, with a NextLink that carries the $filter and the next $skip. New orders
''' round each line's totals to two decimals, reuse or create the counterparty, and store any PDF or
''' attachments as files.
''' </summary>
Public Class Billit
    Implements IDienst

    Private ReadOnly _opslag As New Opslag("billit")
    Private Const Bladzijde As Integer = 25

    Public ReadOnly Property Prefix As String = "/billit/" Implements IDienst.Prefix

    Public Async Function BehandelAsync(ctx As HttpListenerContext, pad As String) As Task Implements IDienst.BehandelAsync
        Dim lichaam = If(ctx.Request.HasEntityBody, Await LeesJsonAsync(ctx), Nothing)
        Dim status = 200
        Dim antwoord As JsonNode
        SyncLock _opslag
            If pad = "beheer/account" Then
                antwoord = Account(lichaam, status)
            Else
                Dim account = _opslag.Lijst("accounts").OfType(Of JsonObject)().FirstOrDefault(
                    Function(a) Tx(a("apikey")) = ctx.Request.Headers("apikey") & "")
                If account Is Nothing OrElse Tx(account("partyID")) <> (ctx.Request.Headers("partyID") & "").Trim() Then
                    status = 401
                    antwoord = Fout("Unauthorized", "De API-sleutel of de partyID is ongeldig.")
                Else
                    Try
                        antwoord = Api(ctx, pad, Tx(account("partyID")), lichaam, status)
                    Catch ex As ArgumentException
                        status = 400
                        antwoord = Fout("BadRequest", ex.Message)
                    End Try
                End If
            End If
            _opslag.Bewaar()
        End SyncLock
        Await JsonAsync(ctx, status, antwoord)
    End Function

    ''' <summary>A JSON value as text (a string, number or boolean alike); Nothing when absent.</summary>
    Private Shared Function Tx(n As JsonNode) As String
        Return n?.ToString()
    End Function

    Private Shared Function Fout(code As String, tekst As String) As JsonObject
        Return New JsonObject From {{"errors", New JsonArray(New JsonObject From {{"Code", code}, {"Description", tekst}})}}
    End Function

    Private Function NieuwId(naam As String) As Long
        Dim id = If(_opslag.Data(naam) Is Nothing, 100000L, CLng(_opslag.Data(naam))) + 1
        _opslag.Data(naam) = id
        Return id
    End Function

    Private Function Account(v As JsonNode, ByRef status As Integer) As JsonNode
        If String.IsNullOrWhiteSpace(v?("naam")?.ToString()) Then
            status = 400
            Return Fout("BadRequest", "naam ontbreekt")
        End If
        Dim partij As New JsonObject From {{"PartyID", NieuwId("partij")}, {"PartyType", "Company"}, {"Name", v("naam").ToString()},
            {"VATNumber", If(v("btw")?.ToString(), "")}, {"Eigenaar", 0}}
        _opslag.Lijst("parties").Add(partij)
        Dim a As New JsonObject From {{"apikey", Guid.NewGuid().ToString()}, {"partyID", partij("PartyID").ToString()}}
        _opslag.Lijst("accounts").Add(a)
        Return a.DeepClone()
    End Function

    ''' <summary>The parts of an OData filter the program sends: "Field eq 'value'" and "OrderDate ge datetime'...'".</summary>
    Private Shared Function Voorwaarden(filter As String) As List(Of (Veld As String, Op As String, Waarde As String))
        Dim uit As New List(Of (String, String, String))
        For Each m As Match In Regex.Matches(If(filter, ""), "(\w+)\s+(eq|ne|ge|gt|le|lt)\s+(?:datetime)?'((?:[^']|'')*)'", RegexOptions.IgnoreCase)
            uit.Add((m.Groups(1).Value, m.Groups(2).Value.ToLowerInvariant(), m.Groups(3).Value.Replace("''", "'")))
        Next
        If filter <> "" AndAlso uit.Count = 0 Then Throw New ArgumentException("Ongeldige $filter: " & filter)
        Return uit
    End Function

    Private Shared Function Voldoet(o As JsonObject, voorwaarden As List(Of (Veld As String, Op As String, Waarde As String))) As Boolean
        For Each v In voorwaarden
            Dim w = o(v.Veld)?.ToString()
            If w Is Nothing Then Return False
            Dim c As Integer
            Dim d1, d2 As Date
            If Date.TryParse(w, CultureInfo.InvariantCulture, DateTimeStyles.None, d1) AndAlso v.Waarde.Length >= 8 AndAlso
               Date.TryParse(v.Waarde, CultureInfo.InvariantCulture, DateTimeStyles.None, d2) Then
                c = d1.Date.CompareTo(d2.Date)
            Else
                c = String.Compare(w, v.Waarde, StringComparison.OrdinalIgnoreCase)
            End If
            Dim ok = Select_(v.Op, c)
            If Not ok Then Return False
        Next
        Return True
    End Function

    Private Shared Function Select_(op As String, c As Integer) As Boolean
        Select Case op
            Case "eq" : Return c = 0
            Case "ne" : Return c <> 0
            Case "ge" : Return c >= 0
            Case "gt" : Return c > 0
            Case "le" : Return c <= 0
            Case Else : Return c < 0
        End Select
    End Function

    ''' <summary>One page of a list, with a NextLink to the following page.</summary>
    Private Shared Function Pagina(ctx As HttpListenerContext, alle As List(Of JsonNode)) As JsonObject
        Dim q = Query(ctx)
        Dim van = If(q("$skip") Is Nothing, 0, Integer.Parse(q("$skip")))
        Dim uit As New JsonObject From {{"Items", New JsonArray(alle.Skip(van).Take(Bladzijde).ToArray())}}
        If van + Bladzijde < alle.Count Then
            uit("NextLink") = ctx.Request.Url.AbsolutePath.Substring("/billit".Length) & "?" &
                If(q("$filter") Is Nothing, "", "$filter=" & Uri.EscapeDataString(q("$filter")) & "&") & "$skip=" & (van + Bladzijde)
        End If
        Return uit
    End Function

    Private Function Api(ctx As HttpListenerContext, pad As String, eigenaar As String, b As JsonNode, ByRef status As Integer) As JsonNode
        Dim d = pad.TrimEnd("/"c).Split("/"c)
        Dim methode = ctx.Request.HttpMethod
        Dim Eigen = Function(n As String) _opslag.Lijst(n).OfType(Of JsonObject)().Where(Function(o) Tx(o("Eigenaar")) = eigenaar).ToList()
        If d.Length = 2 AndAlso d(0) = "v1" AndAlso (d(1) = "orders" OrElse d(1) = "parties") Then
            If methode = "POST" Then
                If b Is Nothing Then Throw New ArgumentException("Lege aanvraag.")
                Return If(d(1) = "orders", NieuweOrder(b.AsObject(), eigenaar), NieuwePartij(b.AsObject(), eigenaar))
            End If
            Dim filter = Voorwaarden(Query(ctx)("$filter"))
            Dim lijst = Eigen(d(1)).Where(Function(o) Voldoet(o, filter)).
                Select(Function(o) CType(Toon(o), JsonNode)).ToList()
            Return Pagina(ctx, lijst)
        ElseIf d.Length = 3 AndAlso d(0) = "v1" AndAlso methode = "GET" Then
            Dim o = Eigen(d(1)).FirstOrDefault(Function(x) Tx(x(If(d(1) = "orders", "OrderID", If(d(1) = "parties", "PartyID", "FileID")))) = d(2))
            If o Is Nothing Then status = 404 : Return Fout("NotFound", $"{d(1)} {d(2)} bestaat niet.")
            Return Toon(o)
        End If
        status = 404
        Return Fout("NotFound", pad)
    End Function

    Private Shared Function Toon(o As JsonObject) As JsonObject
        Dim kopie = o.DeepClone().AsObject()
        kopie.Remove("Eigenaar")
        Return kopie
    End Function

    Private Function Bestand(naam As String, inhoud As String, eigenaar As String) As JsonObject
        Dim bytes = Convert.FromBase64String(inhoud)   ' a FormatException is not base64: refused below
        Dim f As New JsonObject From {{"FileID", Guid.NewGuid().ToString()}, {"FileName", naam}, {"MimeType",
            If(naam.ToLowerInvariant().EndsWith(".pdf"), "application/pdf", "application/octet-stream")}, {"FileContent", Convert.ToBase64String(bytes)}, {"Eigenaar", eigenaar}}
        _opslag.Lijst("files").Add(f)
        Return New JsonObject From {{"FileID", Tx(f("FileID"))}, {"FileName", naam}}
    End Function

    Private Function NieuwePartij(p As JsonObject, eigenaar As String) As JsonNode
        If String.IsNullOrWhiteSpace(p("Name")?.ToString()) Then Throw New ArgumentException("Name is verplicht.")
        Dim partij As New JsonObject
        For Each n In {"PartyType", "Nr", "Name", "DisplayName", "VATNumber", "Email", "Street", "StreetNumber", "Zipcode", "City", "CountryCode", "Language"}
            If p(n) IsNot Nothing Then partij(n) = p(n).ToString()
        Next
        If partij("PartyType") Is Nothing Then partij("PartyType") = "Customer"
        If partij("DisplayName") Is Nothing Then partij("DisplayName") = partij("Name").ToString()
        Dim btw = partij("VATNumber")?.ToString()
        If Not String.IsNullOrEmpty(btw) AndAlso _opslag.Lijst("parties").OfType(Of JsonObject)().Any(
            Function(x) Tx(x("Eigenaar")) = eigenaar AndAlso Tx(x("VATNumber")) = btw AndAlso Tx(x("PartyType")) = Tx(partij("PartyType"))) Then
            Throw New ArgumentException($"Er bestaat al een partij met btw-nummer {btw}.")
        End If
        partij("PartyID") = NieuwId("partij")
        partij("Eigenaar") = eigenaar
        _opslag.Lijst("parties").Add(partij)
        Return CLng(partij("PartyID"))
    End Function

    Private Function NieuweOrder(o As JsonObject, eigenaar As String) As JsonNode
        Dim Tekst = Function(n As String) If(o(n)?.ToString(), "")
        If Tekst("OrderType") <> "Invoice" AndAlso Tekst("OrderType") <> "CreditNote" Then Throw New ArgumentException("OrderType moet Invoice of CreditNote zijn.")
        If Tekst("OrderDirection") <> "Income" AndAlso Tekst("OrderDirection") <> "Cost" Then Throw New ArgumentException("OrderDirection moet Income of Cost zijn.")
        Dim datum As Date
        If Not Date.TryParse(Tekst("OrderDate"), CultureInfo.InvariantCulture, DateTimeStyles.None, datum) Then Throw New ArgumentException("OrderDate is verplicht.")
        If Tekst("OrderNumber") = "" Then Throw New ArgumentException("OrderNumber is verplicht.")
        If _opslag.Lijst("orders").OfType(Of JsonObject)().Any(Function(x) Tx(x("Eigenaar")) = eigenaar AndAlso
                Tx(x("OrderDirection")) = Tekst("OrderDirection") AndAlso Tx(x("OrderType")) = Tekst("OrderType") AndAlso Tx(x("OrderNumber")) = Tekst("OrderNumber")) Then
            Throw New ArgumentException($"Er bestaat al een {Tekst("OrderType")} met nummer {Tekst("OrderNumber")}.")
        End If
        ' The counterparty: CustomerID names an existing party, else CounterParty is made a party.
        Dim partij As JsonObject
        If o("CustomerID") IsNot Nothing Then
            partij = _opslag.Lijst("parties").OfType(Of JsonObject)().FirstOrDefault(Function(x) Tx(x("Eigenaar")) = eigenaar AndAlso Tx(x("PartyID")) = Tekst("CustomerID"))
            If partij Is Nothing Then Throw New ArgumentException($"CustomerID {Tekst("CustomerID")} bestaat niet.")
        ElseIf TypeOf o("CounterParty") Is JsonObject Then
            Dim cp = o("CounterParty").AsObject()
            If cp("PartyType") Is Nothing Then cp("PartyType") = If(Tekst("OrderDirection") = "Cost", "Supplier", "Customer")
            ' A counterparty already known by its VAT number is that party; another is made one.
            partij = _opslag.Lijst("parties").OfType(Of JsonObject)().FirstOrDefault(Function(x) Tx(x("Eigenaar")) = eigenaar AndAlso
                Not String.IsNullOrEmpty(Tx(cp("VATNumber"))) AndAlso Tx(x("VATNumber")) = Tx(cp("VATNumber")) AndAlso Tx(x("PartyType")) = Tx(cp("PartyType")))
            If partij Is Nothing Then
                Dim id = CLng(NieuwePartij(cp, eigenaar))
                partij = _opslag.Lijst("parties").OfType(Of JsonObject)().First(Function(x) CLng(x("PartyID")) = id)
            End If
        Else
            Throw New ArgumentException("CustomerID of CounterParty is verplicht.")
        End If
        Dim lijnen As New JsonArray
        Dim excl, btw As Decimal
        For Each l In If(o("OrderLines")?.AsArray(), New JsonArray())
            Dim aantal = Getal(l("Quantity")), prijs = Getal(l("UnitPriceExcl")), pct = Getal(l("VATPercentage"))
            If aantal Is Nothing OrElse prijs Is Nothing OrElse pct Is Nothing Then Throw New ArgumentException("Elke orderlijn heeft Quantity, UnitPriceExcl en VATPercentage nodig.")
            Dim lijnExcl = Math.Round(aantal.Value * prijs.Value, 2)
            Dim lijnBtw = If(o("VATShifted")?.GetValue(Of Boolean)(), 0D, Math.Round(lijnExcl * pct.Value / 100D, 2))
            excl += lijnExcl : btw += lijnBtw
            lijnen.Add(New JsonObject From {{"OrderLineID", NieuwId("lijn")}, {"Quantity", aantal.Value}, {"UnitPriceExcl", prijs.Value},
                {"Reference", l("Reference")?.ToString()}, {"Description", l("Description")?.ToString()}, {"VATPercentage", pct.Value},
                {"TotalExcl", lijnExcl}, {"TotalVAT", lijnBtw}, {"TotalIncl", lijnExcl + lijnBtw}})
        Next
        If lijnen.Count = 0 Then Throw New ArgumentException("Een order heeft minstens één orderlijn.")
        Dim order As New JsonObject From {{"OrderID", NieuwId("order")}, {"OrderNumber", Tekst("OrderNumber")}, {"OrderType", Tekst("OrderType")},
            {"OrderDirection", Tekst("OrderDirection")}, {"OrderDate", datum.ToString("yyyy-MM-dd")}, {"Status", "ToSend"},
            {"ExpiryDate", If(Date.TryParse(Tekst("ExpiryDate"), CultureInfo.InvariantCulture, DateTimeStyles.None, datum), datum.ToString("yyyy-MM-dd"), Nothing)},
            {"Reference", o("Reference")?.ToString()}, {"OrderTitle", o("OrderTitle")?.ToString()}, {"PaymentReference", o("PaymentReference")?.ToString()},
            {"Currency", "EUR"}, {"TotalExcl", excl}, {"TotalVAT", btw}, {"TotalIncl", excl + btw}, {"VATShifted", If(o("VATShifted")?.GetValue(Of Boolean)(), False)},
            {"CustomerID", CLng(partij("PartyID"))}, {"CounterParty", Toon(partij)}, {"OrderLines", lijnen}, {"Attachments", New JsonArray()}, {"Eigenaar", eigenaar}}
        Dim pdf = TryCast(o("OrderPDF"), JsonObject)
        If pdf IsNot Nothing AndAlso pdf("FileContent") IsNot Nothing Then
            Try
                order("OrderPDF") = Bestand(If(pdf("FileName")?.ToString(), Tekst("OrderNumber") & ".pdf"), pdf("FileContent").ToString(), eigenaar)
            Catch ex As FormatException
                Throw New ArgumentException("OrderPDF.FileContent is geen geldige base64.")
            End Try
        End If
        For Each a In If(o("Attachments")?.AsArray(), New JsonArray())
            If a?("FileContent") IsNot Nothing Then order("Attachments").AsArray().Add(Bestand(If(a("FileName")?.ToString(), "bijlage"), a("FileContent").ToString(), eigenaar))
        Next
        _opslag.Lijst("orders").Add(order)
        Return CLng(order("OrderID"))
    End Function

    Private Shared Function Getal(n As JsonNode) As Decimal?
        If n Is Nothing Then Return Nothing
        Dim d As Decimal
        If Decimal.TryParse(n.ToString(), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
        Return Nothing
    End Function
End Class
