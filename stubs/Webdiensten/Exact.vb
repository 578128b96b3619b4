' Stand-in for Exact Online (start.exactonline.be: OAuth2 and the REST API /api/v1/{division}/...), not Exact itself.
' Only what the program calls: the sign-in page and /api/oauth2/token (authorization_code, refresh_token), current/Me,
' crm/Accounts (filter, create, update), documents/Documents and DocumentAttachments (with the download of an
' attachment), salesinvoice/SalesInvoices, salesentry/SalesEntries, salesinvoice/PrintedSalesInvoices, and the bulk
' sets CRM/Accounts, Financial/TransactionLines, Documents/Documents, Documents/DocumentAttachments,
' Cashflow/Receivables. OData $filter (eq ne gt ge lt le, and/or, brackets; 'text', guid'..', datetime'..', numbers,
' true/false), $select, $orderby, $top, and __next paging (60 rows, 1000 for bulk). Errors are Exact's JSON error shape.
' POST beheer/app {naam, redirect} registers an app and makes a user with one division, its journals (700 sales,
' 701 credit notes, 600 purchases), GL accounts, VAT codes and an item; the answer lists the client id and secret, the
' user's sign-in and the GUIDs to enter in the program's accounting settings (exact.basisurl = <web>/exact).
' POST beheer/aankoop {leverancier, btw, referentie, datum, excl, btw_bedrag, omschrijving, pdf} is a purchase invoice
' the bookkeeper booked in Exact (an entry of type 30 with its document and PDF).
Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>
''' Imitates the Exact Online sign-in and REST endpoints. BehandelAsync runs each request under one
''' lock on the store, sends it to the management, sign-in, token or API handler, and saves the
''' store once that handler returns. It turns ExactFout and parse errors into the error JSON. Unlike
''' Exact, no request is ever rate-limited and no X-RateLimit headers are sent.
''' </summary>
Public Class Exact
    Implements IDienst

    Private ReadOnly _opslag As New Opslag("exact")

    Public ReadOnly Property Prefix As String = "/exact/" Implements IDienst.Prefix

    Private Shared Function Tx(n As JsonNode) As String
        Return n?.ToString()
    End Function

    Private Shared Function Fout(tekst As String) As JsonObject
        Return New JsonObject From {{"error", New JsonObject From {{"code", ""}, {"message", New JsonObject From {{"lang", "nl-BE"}, {"value", tekst}}}}}}
    End Function

    Private Class ExactFout
        Inherits Exception
        Public ReadOnly Status As Integer
        Public Sub New(status As Integer, tekst As String)
            MyBase.New(tekst)
            Me.Status = status
        End Sub
    End Class

    Public Async Function BehandelAsync(ctx As HttpListenerContext, pad As String) As Task Implements IDienst.BehandelAsync
        Dim tekst = If(ctx.Request.HasEntityBody, Await LeesTekstAsync(ctx), "")
        Dim basis = $"http://{ctx.Request.Url.Authority}/exact"
        Dim status = 200
        Dim antwoord As JsonNode = Nothing
        Dim html As String = Nothing, doorsturen As String = Nothing
        SyncLock _opslag
            Try
                If pad = "beheer/app" Then
                    antwoord = App(JsonNode.Parse(tekst), basis)
                ElseIf pad = "beheer/aankoop" Then
                    antwoord = Aankoop(JsonNode.Parse(tekst), basis)
                ElseIf pad = "api/oauth2/auth" Then
                    Dim f = If(ctx.Request.HttpMethod = "POST", Web.HttpUtility.ParseQueryString(tekst), Query(ctx))
                    If ctx.Request.HttpMethod = "POST" Then doorsturen = Aanmelden(f) Else html = Aanmeldpagina(f)
                ElseIf pad = "api/oauth2/token" Then
                    antwoord = Token(Web.HttpUtility.ParseQueryString(tekst), status)
                Else
                    Dim wie = Gebruiker(ctx)
                    If pad = "docs/SysAttachment.aspx" Then
                        Dim b = Bijlage(wie, Query(ctx)("ID"))
                        html = Nothing
                        antwoord = New JsonObject From {{"bytes", Tx(b("Attachment"))}}
                    ElseIf pad = "api/v1/current/Me" Then
                        antwoord = Lijst({New JsonObject From {{"CurrentDivision", CInt(Tx(wie("divisies")(0)))}, {"FullName", Tx(wie("naam"))},
                            {"UserID", Tx(wie("id"))}}}, Nothing)
                    ElseIf pad.StartsWith("api/v1/") Then
                        antwoord = Api(ctx, wie, pad.Substring(7), tekst, basis, status)
                    Else
                        Throw New ExactFout(404, "Not found")
                    End If
                End If
                _opslag.Bewaar()
            Catch ex As ExactFout
                status = ex.Status : antwoord = Fout(ex.Message) : html = Nothing : doorsturen = Nothing
            Catch ex As Exception When TypeOf ex Is JsonException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidOperationException
                status = 400 : antwoord = Fout("Error processing request stream. " & ex.Message) : html = Nothing : doorsturen = Nothing
            End Try
        End SyncLock
        If doorsturen IsNot Nothing Then
            ctx.Response.Redirect(doorsturen)
            ctx.Response.Close()
        ElseIf html IsNot Nothing Then
            Await TekstAsync(ctx, 200, html, "text/html; charset=utf-8")
        ElseIf pad = "docs/SysAttachment.aspx" AndAlso status = 200 Then
            Await SchrijfAsync(ctx, 200, Convert.FromBase64String(Tx(antwoord("bytes"))), "application/octet-stream")
        ElseIf status = 204 Then
            Await SchrijfAsync(ctx, 204, Array.Empty(Of Byte)(), "application/json")
        Else
            Await JsonAsync(ctx, status, If(antwoord, New JsonObject()))
        End If
    End Function

#Region "Beheer"
    Private Shared Function NieuweGuid() As String
        Return Guid.NewGuid().ToString()
    End Function

    Private Function App(v As JsonNode, basis As String) As JsonNode
        If String.IsNullOrWhiteSpace(Tx(v?("redirect"))) Then Throw New ExactFout(400, "redirect ontbreekt")
        Dim divisie = (_opslag.Lijst("divisies").Count + 100001).ToString()
        Dim gl As New JsonObject, glLijst As New JsonArray
        For Each r In {("400000", "Klanten"), ("440000", "Leveranciers"), ("451000", "Te betalen btw"), ("494000", "Terug te vorderen btw"),
                       ("604000", "Aankopen"), ("700000", "Omzet"), ("701000", "Omzet diensten")}
            Dim id = NieuweGuid()
            gl(r.Item1) = id
            glLijst.Add(New JsonObject From {{"ID", id}, {"Code", r.Item1}, {"Description", r.Item2}})
        Next
        Dim artikel = NieuweGuid()
        ' The division's VAT codes the program sends for the host's codes 1, 2, 4 and 5 (0, 6, 12 and 21 %).
        Dim btw As New JsonObject From {{"0", 0}, {"1", 0.06}, {"3", 0.12}, {"5", 0.21}}
        _opslag.Lijst("divisies").Add(New JsonObject From {{"divisie", divisie}, {"dagboeken", New JsonArray("700", "701", "600")},
            {"gl", glLijst}, {"btw", btw}, {"artikelen", New JsonArray(New JsonObject From {{"ID", artikel}, {"Code", "DIENST"}, {"GLRevenue", Tx(gl("700000"))}})},
            {"sets", New JsonObject}})
        Dim client As New JsonObject From {{"client_id", "{" & NieuweGuid() & "}"}, {"client_secret", Convert.ToBase64String(Guid.NewGuid().ToByteArray()).TrimEnd("="c)},
            {"redirect", Tx(v("redirect"))}}
        _opslag.Lijst("apps").Add(client)
        Dim gebruiker As New JsonObject From {{"id", NieuweGuid()}, {"gebruiker", "boekhouder" & divisie}, {"wachtwoord", "Exact-" & divisie},
            {"naam", If(Tx(v("naam")), "Boekhouder")}, {"divisies", New JsonArray(divisie)}}
        _opslag.Lijst("gebruikers").Add(gebruiker)
        Return New JsonObject From {{"client_id", Tx(client("client_id"))}, {"client_secret", Tx(client("client_secret"))},
            {"gebruiker", Tx(gebruiker("gebruiker"))}, {"wachtwoord", Tx(gebruiker("wachtwoord"))}, {"divisie", divisie},
            {"gl", gl}, {"artikel", artikel}, {"aanmelden", $"{basis}/api/oauth2/auth?client_id={Uri.EscapeDataString(Tx(client("client_id")))}&redirect_uri={Uri.EscapeDataString(Tx(v("redirect")))}&response_type=code"}}
    End Function

    Private Function Aankoop(v As JsonNode, basis As String) As JsonNode
        Dim div = _opslag.Lijst("divisies").OfType(Of JsonObject)().LastOrDefault()
        If div Is Nothing OrElse String.IsNullOrWhiteSpace(Tx(v?("leverancier"))) Then Throw New ExactFout(400, "leverancier ontbreekt")
        Dim Tekst = Function(n As String) If(Tx(v(n)), "")
        Dim accounts = Reeks(div, "Accounts")
        Dim lev = accounts.OfType(Of JsonObject)().FirstOrDefault(Function(a) Tx(a("VATNumber")) = Tekst("btw") AndAlso Tekst("btw") <> "")
        If lev Is Nothing Then
            lev = New JsonObject From {{"ID", NieuweGuid()}, {"Code", (accounts.Count + 1).ToString().PadLeft(18)}, {"Name", Tekst("leverancier")},
                {"VATNumber", Tekst("btw")}, {"IsSupplier", True}, {"Status", "S"}, {"Modified", Nu()}}
            accounts.Add(lev)
        End If
        lev("IsSupplier") = True
        Dim excl = Decimal.Parse(Tekst("excl"), CultureInfo.InvariantCulture), btw = Decimal.Parse(If(Tekst("btw_bedrag") = "", "0", Tekst("btw_bedrag")), CultureInfo.InvariantCulture)
        Dim entry = NieuweGuid()
        Dim nummer = (Reeks(div, "TransactionLines").Select(Function(t) Tx(t("EntryNumber"))).Distinct().Count() + 26600001).ToString()
        Dim datum = ExactDatum(Date.Parse(Tekst("datum"), CultureInfo.InvariantCulture))
        Dim Regel = Function(code As String, bedrag As Decimal, btwBedrag As Decimal?, pct As Decimal?) New JsonObject From {{"ID", NieuweGuid()},
            {"EntryID", entry}, {"EntryNumber", nummer}, {"Type", 30}, {"Status", 50}, {"JournalCode", "600"}, {"Date", datum}, {"DueDate", datum},
            {"Account", Tx(lev("ID"))}, {"GLAccountCode", code}, {"AmountFC", bedrag}, {"AmountVATFC", If(btwBedrag.HasValue, CType(btwBedrag.Value, JsonNode), Nothing)},
            {"VATPercentage", If(pct.HasValue, CType(pct.Value, JsonNode), Nothing)}, {"Description", Tekst("omschrijving")}, {"YourRef", Tekst("referentie")},
            {"PaymentReference", ""}, {"Division", CInt(Tx(div("divisie")))}, {"Modified", Nu()}}
        Reeks(div, "TransactionLines").Add(Regel("440000", -(excl + btw), Nothing, Nothing))
        Reeks(div, "TransactionLines").Add(Regel("604000", excl, btw, If(excl = 0, 0, Math.Round(btw / excl, 2))))
        Dim doc As New JsonObject From {{"ID", NieuweGuid()}, {"Subject", "Aankoopfactuur " & Tekst("referentie")}, {"Type", 20}, {"Account", Tx(lev("ID"))},
            {"FinancialTransactionEntryID", entry}, {"AmountFC", excl + btw}, {"DocumentDate", datum}, {"Modified", Nu()}}
        Reeks(div, "Documents").Add(doc)
        If Tekst("pdf") <> "" Then Reeks(div, "DocumentAttachments").Add(NieuweBijlage(Tx(doc("ID")), Tekst("referentie") & ".pdf", Tekst("pdf"), basis))
        Return New JsonObject From {{"EntryID", entry}, {"EntryNumber", nummer}}
    End Function
#End Region

#Region "Aanmelden"
    Private Function AppVan(clientId As String) As JsonObject
        Return _opslag.Lijst("apps").OfType(Of JsonObject)().FirstOrDefault(Function(a) Tx(a("client_id")) = clientId)
    End Function

    Private Function Aanmeldpagina(f As Specialized.NameValueCollection) As String
        Dim app = AppVan(f("client_id"))
        If app Is Nothing OrElse Tx(app("redirect")) <> f("redirect_uri") Then Throw New ExactFout(400, "Unknown client_id or redirect_uri.")
        Dim E = Function(s As String) Web.HttpUtility.HtmlAttributeEncode(If(s, ""))
        Return $"<html><body><h1>Exact Online (stand-in)</h1><form method=""post""><input type=""hidden"" name=""client_id"" value=""{E(f("client_id"))}""/>" &
            $"<input type=""hidden"" name=""redirect_uri"" value=""{E(f("redirect_uri"))}""/><input type=""hidden"" name=""state"" value=""{E(f("state"))}""/>" &
            "Gebruiker <input name=""gebruiker""/> Wachtwoord <input name=""wachtwoord"" type=""password""/> <button>Aanmelden</button></form></body></html>"
    End Function

    ''' <summary>The sign-in form: on a good user and password, a one-time code sent back to the app's redirect.</summary>
    Private Function Aanmelden(f As Specialized.NameValueCollection) As String
        Dim app = AppVan(f("client_id"))
        If app Is Nothing OrElse Tx(app("redirect")) <> f("redirect_uri") Then Throw New ExactFout(400, "Unknown client_id or redirect_uri.")
        Dim g = _opslag.Lijst("gebruikers").OfType(Of JsonObject)().FirstOrDefault(Function(x) Tx(x("gebruiker")) = f("gebruiker") AndAlso Tx(x("wachtwoord")) = f("wachtwoord"))
        If g Is Nothing Then Throw New ExactFout(401, "Gebruikersnaam of wachtwoord is onjuist.")
        Dim code = Convert.ToBase64String(Guid.NewGuid().ToByteArray()).Replace("+", "!").TrimEnd("="c)
        _opslag.Lijst("codes").Add(New JsonObject From {{"code", code}, {"client_id", f("client_id")}, {"gebruiker", Tx(g("id"))}, {"tot", DateTime.UtcNow.AddMinutes(10).ToString("o")}})
        Return f("redirect_uri") & If(f("redirect_uri").Contains("?"), "&", "?") & "code=" & Uri.EscapeDataString(code) & If(String.IsNullOrEmpty(f("state")), "", "&state=" & Uri.EscapeDataString(f("state")))
    End Function

    Private Function Token(f As Specialized.NameValueCollection, ByRef status As Integer) As JsonNode
        Dim app = AppVan(f("client_id"))
        If app Is Nothing OrElse Tx(app("client_secret")) <> f("client_secret") Then
            status = 400 : Return New JsonObject From {{"error", "invalid_client"}, {"error_description", "Client authentication failed."}}
        End If
        Dim gebruiker As String = Nothing
        Select Case f("grant_type")
            Case "authorization_code"
                Dim c = _opslag.Lijst("codes").OfType(Of JsonObject)().FirstOrDefault(Function(x) Tx(x("code")) = f("code") AndAlso Tx(x("client_id")) = f("client_id"))
                If c Is Nothing OrElse DateTime.Parse(Tx(c("tot")), Nothing, DateTimeStyles.RoundtripKind) < DateTime.UtcNow OrElse Tx(app("redirect")) <> f("redirect_uri") Then
                    status = 400 : Return New JsonObject From {{"error", "invalid_grant"}, {"error_description", "The authorization code is invalid, used or expired."}}
                End If
                _opslag.Lijst("codes").Remove(c)
                gebruiker = Tx(c("gebruiker"))
            Case "refresh_token"
                Dim t = _opslag.Lijst("tokens").OfType(Of JsonObject)().FirstOrDefault(Function(x) Tx(x("refresh")) = f("refresh_token") AndAlso Tx(x("client_id")) = f("client_id"))
                ' A refresh token is matched only on its value and client id; its "tot" is never
                ' read, so here it stays valid until it is used, whereas Exact's refresh tokens
                ' expire after a fixed period.
                If t Is Nothing Then status = 400 : Return New JsonObject From {{"error", "invalid_grant"}, {"error_description", "The refresh token is invalid."}}
                _opslag.Lijst("tokens").Remove(t)
                gebruiker = Tx(t("gebruiker"))
            Case Else
                status = 400 : Return New JsonObject From {{"error", "unsupported_grant_type"}, {"error_description", f("grant_type")}}
        End Select
        Dim nieuw As New JsonObject From {{"access", NieuweGuid().Replace("-", "")}, {"refresh", NieuweGuid().Replace("-", "")}, {"client_id", f("client_id")},
            {"gebruiker", gebruiker}, {"tot", DateTime.UtcNow.AddMinutes(10).ToString("o")}}
        _opslag.Lijst("tokens").Add(nieuw)
        Return New JsonObject From {{"access_token", Tx(nieuw("access"))}, {"token_type", "bearer"}, {"expires_in", "600"}, {"refresh_token", Tx(nieuw("refresh"))}}
    End Function

    Private Function Gebruiker(ctx As HttpListenerContext) As JsonObject
        Dim kop = ctx.Request.Headers("Authorization") & ""
        Dim t = _opslag.Lijst("tokens").OfType(Of JsonObject)().FirstOrDefault(Function(x) "Bearer " & Tx(x("access")) = kop)
        If t Is Nothing OrElse DateTime.Parse(Tx(t("tot")), Nothing, DateTimeStyles.RoundtripKind) < DateTime.UtcNow Then Throw New ExactFout(401, "Unauthorized: the access token is invalid or expired.")
        Return _opslag.Lijst("gebruikers").OfType(Of JsonObject)().First(Function(g) Tx(g("id")) = Tx(t("gebruiker")))
    End Function
#End Region

#Region "OData"
    Private Shared Function Nu() As String
        Return ExactDatum(DateTime.UtcNow)
    End Function

    Private Shared Function ExactDatum(d As DateTime) As String
        Return $"/Date({New DateTimeOffset(DateTime.SpecifyKind(d, DateTimeKind.Utc)).ToUnixTimeMilliseconds()})/"
    End Function

    ''' <summary>A value as something to compare: a /Date(ms)/ or ISO date as milliseconds, a number, else the text.</summary>
    Private Shared Function Waarde(s As String) As Object
        If s Is Nothing Then Return Nothing
        Dim m = Regex.Match(s, "^/Date\((-?\d+)\)/$")
        If m.Success Then Return CDbl(Long.Parse(m.Groups(1).Value))
        Dim d As Double
        If Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
        Return s
    End Function

    Private Shared Function Vergelijk(a As Object, b As Object) As Integer
        If TypeOf a Is Double AndAlso TypeOf b Is Double Then Return CDbl(a).CompareTo(CDbl(b))
        Return String.Compare(CStr(a), CStr(b), StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>A $filter as a test on a row.</summary>
    Private Class Filter
        Private ReadOnly _t As List(Of String)
        Private _i As Integer

        Public Sub New(tekst As String)
            _t = Regex.Matches(tekst, "(datetime|guid)?'(?:[^']|'')*'|\(|\)|[A-Za-z_][A-Za-z0-9_/]*|-?\d+(?:\.\d+)?").Cast(Of Match)().Select(Function(m) m.Value).ToList()
        End Sub

        Public Function Lees() As Func(Of JsonObject, Boolean)
            Dim f = Of_()
            If _i < _t.Count Then Throw New ExactFout(400, "Invalid $filter near '" & _t(_i) & "'.")
            Return f
        End Function

        Private Function Of_() As Func(Of JsonObject, Boolean)
            Dim links = En()
            While _i < _t.Count AndAlso _t(_i).Equals("or", StringComparison.OrdinalIgnoreCase)
                _i += 1
                Dim a = links, b = En()
                links = Function(r) a(r) OrElse b(r)
            End While
            Return links
        End Function

        Private Function En() As Func(Of JsonObject, Boolean)
            Dim links = Term()
            While _i < _t.Count AndAlso _t(_i).Equals("and", StringComparison.OrdinalIgnoreCase)
                _i += 1
                Dim a = links, b = Term()
                links = Function(r) a(r) AndAlso b(r)
            End While
            Return links
        End Function

        Private Function Term() As Func(Of JsonObject, Boolean)
            If _i >= _t.Count Then Throw New ExactFout(400, "Invalid $filter: unexpected end.")
            If _t(_i) = "(" Then
                _i += 1
                Dim f = Of_()
                If _i >= _t.Count OrElse _t(_i) <> ")" Then Throw New ExactFout(400, "Invalid $filter: ')' expected.")
                _i += 1
                Return f
            End If
            If _i + 2 >= _t.Count Then Throw New ExactFout(400, "Invalid $filter.")
            Dim veld = _t(_i), op = _t(_i + 1).ToLowerInvariant(), lit = _t(_i + 2)
            _i += 3
            Dim m = Regex.Match(lit, "^(datetime|guid)?'(.*)'$", RegexOptions.Singleline)
            Dim doel As Object
            If m.Success AndAlso m.Groups(1).Value = "datetime" Then
                doel = CDbl(New DateTimeOffset(DateTime.SpecifyKind(DateTime.Parse(m.Groups(2).Value, CultureInfo.InvariantCulture), DateTimeKind.Utc)).ToUnixTimeMilliseconds())
            ElseIf m.Success Then
                doel = m.Groups(2).Value.Replace("''", "'")
            ElseIf lit = "true" OrElse lit = "false" OrElse lit = "null" Then
                doel = lit
            Else
                doel = Double.Parse(lit, CultureInfo.InvariantCulture)
            End If
            Return Function(r)
                       Dim w = r(veld)
                       If w Is Nothing Then Return op = "eq" AndAlso CStr(doel) = "null"
                       ' A quoted literal compares as text (codes keep their leading spaces), others as number or date.
                       Dim v = If(w.GetValueKind() = JsonValueKind.True OrElse w.GetValueKind() = JsonValueKind.False, w.ToString().ToLowerInvariant(),
                                  If(TypeOf doel Is String, CObj(w.ToString()), Waarde(w.ToString())))
                       Dim c = Vergelijk(v, doel)
                       Select Case op
                           Case "eq" : Return c = 0
                           Case "ne" : Return c <> 0
                           Case "gt" : Return c > 0
                           Case "ge" : Return c >= 0
                           Case "lt" : Return c < 0
                           Case "le" : Return c <= 0
                           Case Else : Throw New ExactFout(400, $"Invalid $filter operator {op}.")
                       End Select
                   End Function
        End Function
    End Class

    Private Shared Function Lijst(rijen As IEnumerable(Of JsonObject), volgende As String) As JsonObject
        Dim d As New JsonObject From {{"results", New JsonArray(rijen.Select(Function(r) CType(r.DeepClone(), JsonNode)).ToArray())}}
        If volgende IsNot Nothing Then d("__next") = volgende
        Return New JsonObject From {{"d", d}}
    End Function

    Private Function Reeks(div As JsonObject, naam As String) As JsonArray
        If div("sets")(naam) Is Nothing Then div("sets")(naam) = New JsonArray()
        Return div("sets")(naam).AsArray()
    End Function

    ''' <summary>The entity set behind a path, e.g. crm/Accounts and bulk/CRM/Accounts are both Accounts.</summary>
    Private Shared Function Setnaam(pad As String) As (Naam As String, Sleutel As String, Bulk As Boolean)
        Dim bulk = pad.StartsWith("bulk/", StringComparison.OrdinalIgnoreCase)
        Dim naam = pad.Split("/"c).Last()
        Dim sleutel = If(naam = "SalesInvoices", "InvoiceID", If(naam = "SalesEntries", "EntryID", "ID"))
        Return (naam, sleutel, bulk)
    End Function
#End Region

    Private Function Divisie(gebruiker As JsonObject, nummer As String) As JsonObject
        If Not gebruiker("divisies").AsArray().Any(Function(x) Tx(x) = nummer) Then Throw New ExactFout(403, $"Forbidden: no access to division {nummer}.")
        Return _opslag.Lijst("divisies").OfType(Of JsonObject)().First(Function(d) Tx(d("divisie")) = nummer)
    End Function

    Private Function Bijlage(gebruiker As JsonObject, id As String) As JsonObject
        For Each d In gebruiker("divisies").AsArray()
            Dim div = Divisie(gebruiker, Tx(d))
            Dim b = Reeks(div, "DocumentAttachments").OfType(Of JsonObject)().FirstOrDefault(Function(x) Tx(x("ID")) = id)
            If b IsNot Nothing Then Return b
        Next
        Throw New ExactFout(404, "Attachment not found.")
    End Function

    Private Function NieuweBijlage(document As String, naam As String, base64 As String, basis As String) As JsonObject
        Convert.FromBase64String(base64)
        Dim id = NieuweGuid()
        Return New JsonObject From {{"ID", id}, {"Document", document}, {"FileName", naam}, {"Attachment", base64},
            {"Url", $"{basis}/docs/SysAttachment.aspx?ID={id}"}, {"Modified", Nu()}}
    End Function

    Private Function Api(ctx As HttpListenerContext, gebruiker As JsonObject, pad As String, tekst As String, basis As String, ByRef status As Integer) As JsonNode
        Dim deel = pad.Split("/"c, 2)
        Dim div = Divisie(gebruiker, deel(0))
        Dim rest = deel(1)
        Dim sleutel As String = Nothing
        Dim m = Regex.Match(rest, "^(.*)\(guid'([0-9a-fA-F-]+)'\)$")
        If m.Success Then rest = m.Groups(1).Value : sleutel = m.Groups(2).Value
        Dim s = Setnaam(rest)
        Dim q = Query(ctx)
        Select Case ctx.Request.HttpMethod
            Case "GET"
                Dim rijen As IEnumerable(Of JsonObject)
                If s.Naam = "Receivables" Then
                    rijen = Openstaand(div)
                Else
                    rijen = Reeks(div, s.Naam).OfType(Of JsonObject)()
                End If
                If sleutel IsNot Nothing Then rijen = rijen.Where(Function(r) String.Equals(Tx(r(s.Sleutel)), sleutel, StringComparison.OrdinalIgnoreCase))
                If Not String.IsNullOrEmpty(q("$filter")) Then
                    Dim f = New Filter(q("$filter")).Lees()
                    rijen = rijen.Where(f)
                End If
                If Not String.IsNullOrEmpty(q("$orderby")) Then
                    ' Only one sort key is read: the first word is the field and the second, if it
                    ' is "desc", the direction. A comma-separated list such as "Name,Code" is
                    ' taken as a single field name, where OData allows several keys.
                    Dim o = q("$orderby").Split(" "c)
                    Dim Sl = Function(r As JsonObject) Waarde(Tx(r(o(0))))
                    Dim c = Comparer(Of Object).Create(AddressOf Vergelijk)
                    rijen = If(o.Length > 1 AndAlso o(1) = "desc", rijen.OrderByDescending(Sl, c), rijen.OrderBy(Sl, c))
                End If
                Dim alle = rijen.ToList()
                If Not String.IsNullOrEmpty(q("$top")) Then alle = alle.Take(Integer.Parse(q("$top"))).ToList()
                Dim blad = If(s.Bulk, 1000, 60)
                Dim van = If(String.IsNullOrEmpty(q("$skiptoken")), 0, Integer.Parse(q("$skiptoken")))
                Dim velden = If(q("$select"), "*").Split(","c).Select(Function(x) x.Trim()).Distinct().ToList()
                Dim pagina = alle.Skip(van).Take(blad).Select(Function(r)
                                                                  If velden.Contains("*") Then
                                                                      Dim k = r.DeepClone().AsObject()
                                                                      k.Remove("Attachment")
                                                                      Return k
                                                                  End If
                                                                  Return New JsonObject(velden.Where(Function(v) r.ContainsKey(v)).Select(Function(v) New KeyValuePair(Of String, JsonNode)(v, r(v)?.DeepClone())))
                                                              End Function)
                Dim volgende As String = Nothing
                If van + blad < alle.Count Then
                    Dim nq = Web.HttpUtility.ParseQueryString(ctx.Request.Url.Query)
                    nq("$skiptoken") = (van + blad).ToString()
                    volgende = $"{basis}/api/v1/{pad.Split("?"c)(0)}?" & String.Join("&", nq.AllKeys.Select(Function(k) k & "=" & Uri.EscapeDataString(nq(k))))
                End If
                Return Lijst(pagina, volgende)
            Case "POST"
                Dim nieuw = Maak(div, s.Naam, JsonNode.Parse(tekst).AsObject(), basis)
                status = 201
                Dim kopie = nieuw.DeepClone().AsObject()
                kopie.Remove("Attachment")
                Return New JsonObject From {{"d", kopie}}
            Case "PUT"
                Dim rij = Reeks(div, s.Naam).OfType(Of JsonObject)().FirstOrDefault(Function(r) String.Equals(Tx(r(s.Sleutel)), sleutel, StringComparison.OrdinalIgnoreCase))
                If rij Is Nothing Then Throw New ExactFout(404, "Object not found.")
                For Each kv In JsonNode.Parse(tekst).AsObject().ToList()
                    If kv.Key <> s.Sleutel Then rij(kv.Key) = kv.Value?.DeepClone()
                Next
                rij("Modified") = Nu()
                status = 204
                Return Nothing
        End Select
        Throw New ExactFout(405, "Method not allowed.")
    End Function

    Private Shared Function Verplicht(o As JsonObject, ParamArray velden As String()) As Boolean
        For Each v In velden
            If String.IsNullOrWhiteSpace(Tx(o(v))) Then Throw New ExactFout(400, $"Verplicht: {v}")
        Next
        Return True
    End Function

    Private Function Bestaat(div As JsonObject, setnaam As String, id As String, wat As String) As JsonObject
        Dim r = Reeks(div, setnaam).OfType(Of JsonObject)().FirstOrDefault(Function(x) String.Equals(Tx(x("ID")), id, StringComparison.OrdinalIgnoreCase))
        If r Is Nothing Then Throw New ExactFout(400, $"{wat} bestaat niet: {id}")
        Return r
    End Function

    ''' <summary>What Exact checks and fills in on a new row of each set the program posts to.</summary>
    Private Function Maak(div As JsonObject, setnaam As String, o As JsonObject, basis As String) As JsonObject
        Dim Dagboek = Sub(j As String)
                          If Not div("dagboeken").AsArray().Any(Function(x) Tx(x) = j) Then Throw New ExactFout(400, $"Dagboek bestaat niet: {j}")
                      End Sub
        Dim Btw = Function(code As String) As Decimal
                      If div("btw")(If(code, "")) Is Nothing Then Throw New ExactFout(400, $"Btw-code bestaat niet: {code}")
                      Return Decimal.Parse(Tx(div("btw")(code)), NumberStyles.Float, CultureInfo.InvariantCulture)
                  End Function
        Select Case setnaam
            Case "Accounts"
                Verplicht(o, "Name")
                If Tx(o("Code")) <> "" AndAlso Reeks(div, "Accounts").Any(Function(a) Tx(a("Code")).Trim() = Tx(o("Code")).Trim()) Then Throw New ExactFout(400, $"Code bestaat al: {Tx(o("Code")).Trim()}")
                If o("IsSupplier") Is Nothing Then o("IsSupplier") = False
                ' Exact keeps a numeric code right-aligned in 18 positions.
                If Regex.IsMatch(If(Tx(o("Code")), "").Trim(), "^\d+$") Then o("Code") = Tx(o("Code")).Trim().PadLeft(18)
            Case "Documents"
                Verplicht(o, "Subject", "Type")
                If Tx(o("Account")) <> "" Then Bestaat(div, "Accounts", Tx(o("Account")), "Relatie")
                ' Any DocumentDate the caller sends is replaced with the current time, whereas
                ' Exact stores the document date given on creation.
                o("DocumentDate") = Nu()
            Case "DocumentAttachments"
                Verplicht(o, "Document", "FileName", "Attachment")
                Bestaat(div, "Documents", Tx(o("Document")), "Document")
                Dim b = NieuweBijlage(Tx(o("Document")), Tx(o("FileName")), Tx(o("Attachment")), basis)
                Reeks(div, setnaam).Add(b)
                Return b
            Case "SalesInvoices"
                Verplicht(o, "Journal", "InvoiceTo", "OrderedBy")
                Dagboek(Tx(o("Journal")))
                Bestaat(div, "Accounts", Tx(o("InvoiceTo")), "Klant")
                If Tx(o("Document")) <> "" Then Bestaat(div, "Documents", Tx(o("Document")), "Document")
                Dim lijnen = If(o("SalesInvoiceLines")?.AsArray(), New JsonArray())
                If lijnen.Count = 0 Then Throw New ExactFout(400, "Een factuur heeft minstens één lijn.")
                Dim excl, bedragBtw As Decimal
                For Each l In lijnen
                    If Not div("artikelen").AsArray().Any(Function(a) String.Equals(Tx(a("ID")), Tx(l("Item")), StringComparison.OrdinalIgnoreCase)) Then Throw New ExactFout(400, $"Artikel bestaat niet: {Tx(l("Item"))}")
                    Dim bedrag = CDec(Double.Parse(If(Tx(l("Quantity")), "1"), CultureInfo.InvariantCulture)) * CDec(Double.Parse(If(Tx(l("UnitPrice")), "0"), CultureInfo.InvariantCulture))
                    excl += bedrag : bedragBtw += Math.Round(bedrag * Btw(Tx(l("VATCode"))), 2)
                Next
                If Tx(o("InvoiceNumber")) <> "" AndAlso Reeks(div, setnaam).Any(Function(f) Tx(f("Journal")) = Tx(o("Journal")) AndAlso Tx(f("InvoiceNumber")) = Tx(o("InvoiceNumber"))) Then
                    Throw New ExactFout(400, $"Factuurnummer bestaat al: {Tx(o("InvoiceNumber"))}")
                End If
                If Tx(o("InvoiceNumber")) = "" Then o("InvoiceNumber") = Reeks(div, setnaam).Count + 1
                o("InvoiceID") = NieuweGuid() : o("Status") = 20
                If Tx(o("Type")) = "" Then o("Type") = If(excl < 0, 8021, 8020)
                ' A credit note (8021) is a negative amount, whichever sign its lines carry.
                If Tx(o("Type")) = "8021" AndAlso excl > 0 Then excl = -excl : bedragBtw = -bedragBtw
                o("AmountDC") = excl + bedragBtw : o("VATAmountDC") = bedragBtw
                o("InvoiceToName") = Tx(Bestaat(div, "Accounts", Tx(o("InvoiceTo")), "Klant")("Name"))
                If o("InvoiceDate") IsNot Nothing Then o("InvoiceDate") = ExactDatum(DateTime.Parse(Tx(o("InvoiceDate")), CultureInfo.InvariantCulture))
                Reeks(div, setnaam).Add(o)
                Return o
            Case "SalesEntries"
                Verplicht(o, "Journal", "Customer")
                Dagboek(Tx(o("Journal")))
                Dim klant = Bestaat(div, "Accounts", Tx(o("Customer")), "Klant")
                If Tx(o("Document")) <> "" Then Bestaat(div, "Documents", Tx(o("Document")), "Document")
                Dim lijnen = If(o("SalesEntryLines")?.AsArray(), New JsonArray())
                If lijnen.Count = 0 Then Throw New ExactFout(400, "Een boeking heeft minstens één lijn.")
                Dim excl, bedragBtw As Decimal
                For Each l In lijnen
                    If Not div("gl").AsArray().Any(Function(g) String.Equals(Tx(g("ID")), Tx(l("GLAccount")), StringComparison.OrdinalIgnoreCase)) Then Throw New ExactFout(400, $"Grootboekrekening bestaat niet: {Tx(l("GLAccount"))}")
                    Dim bedrag = CDec(Double.Parse(Tx(l("AmountFC")), CultureInfo.InvariantCulture))
                    excl += bedrag : bedragBtw += Math.Round(bedrag * Btw(Tx(l("VATCode"))), 2)
                Next
                If Reeks(div, setnaam).Any(Function(f) Tx(f("Journal")) = Tx(o("Journal")) AndAlso Tx(f("EntryNumber")) = Tx(o("EntryNumber"))) Then
                    Throw New ExactFout(400, $"Boekstuknummer bestaat al: {Tx(o("EntryNumber"))}")
                End If
                o("EntryID") = NieuweGuid()
                o("AmountDC") = excl + bedragBtw : o("VATAmountDC") = bedragBtw : o("CustomerName") = Tx(klant("Name"))
                If o("EntryDate") IsNot Nothing Then o("EntryDate") = ExactDatum(DateTime.Parse(Tx(o("EntryDate")), CultureInfo.InvariantCulture))
                Reeks(div, setnaam).Add(o)
                Return o
            Case "PrintedSalesInvoices"
                Verplicht(o, "InvoiceID")
                Dim f = Reeks(div, "SalesInvoices").OfType(Of JsonObject)().FirstOrDefault(Function(x) String.Equals(Tx(x("InvoiceID")), Tx(o("InvoiceID")), StringComparison.OrdinalIgnoreCase))
                If f Is Nothing Then Throw New ExactFout(400, $"Factuur bestaat niet: {Tx(o("InvoiceID"))}")
                ' Printing here only moves the invoice to status 50; no transaction lines are
                ' added to TransactionLines, unlike Exact, where processing a sales invoice books
                ' it as a financial entry.
                f("Status") = 50
                o("ID") = NieuweGuid()
                Return o
            Case Else
                Throw New ExactFout(400, $"{setnaam} kan hier niet aangemaakt worden.")
        End Select
        o("ID") = NieuweGuid()
        o("Modified") = Nu()
        Reeks(div, setnaam).Add(o)
        Return o
    End Function

    ''' <summary>Receivables: every sales invoice and sales entry, none paid yet.</summary>
    Private Function Openstaand(div As JsonObject) As IEnumerable(Of JsonObject)
        Dim uit As New List(Of JsonObject)
        For Each f In Reeks(div, "SalesInvoices").OfType(Of JsonObject)().Concat(Reeks(div, "SalesEntries").OfType(Of JsonObject)())
            Dim klant = Reeks(div, "Accounts").OfType(Of JsonObject)().FirstOrDefault(Function(a) Tx(a("ID")) = If(Tx(f("InvoiceTo")), Tx(f("Customer"))))
            uit.Add(New JsonObject From {{"ID", NieuweGuid()}, {"EntryID", If(Tx(f("EntryID")), Tx(f("InvoiceID")))}, {"EntryDate", If(f("EntryDate"), f("InvoiceDate"))?.DeepClone()},
                {"InvoiceDate", If(f("InvoiceDate"), f("EntryDate"))?.DeepClone()}, {"DueDate", f("DueDate")?.DeepClone()}, {"AmountDC", f("AmountDC")?.DeepClone()},
                {"InvoiceNumber", f("InvoiceNumber")?.DeepClone()}, {"EntryNumber", f("EntryNumber")?.DeepClone()}, {"Journal", Tx(f("Journal"))},
                {"AccountName", Tx(klant?("Name"))}, {"AccountCode", Tx(klant?("Code"))}, {"IsFullyPaid", False}, {"Document", Tx(f("Document"))},
                {"YourRef", Tx(f("YourRef"))}, {"OrderNumber", f("OrderNumber")?.DeepClone()}})
        Next
        Return uit
    End Function
End Class
