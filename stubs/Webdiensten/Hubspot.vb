' Stand-in for the HubSpot CRM API (api.hubapi.com), not HubSpot itself. Only what the program calls: account details,
' owners, deal and ticket pipelines, objects (companies, contacts, deals, tickets, tasks, notes, emails: create, read,
' search, batch read, ticket PATCH), v4 associations, conversation threads and messages, channel accounts.
' The program's setting HubspotUrl (local) points at <web>/hubspot/. POST beheer/account {naam, email} makes the
' portal (first call) with its owner and a support mailbox, and issues a private-app token to enter in the program.
' POST beheer/gebruiker {voornaam, achternaam, email} adds an owner; POST beheer/mail {ticketId, van, naam, onderwerp,
' tekst} is a customer's mail arriving on a ticket (a conversation thread). All object ids share one counter, so an
' association finds its object by id alone.
Imports System.Globalization

Public Class Hubspot
    Implements IDienst

    Private ReadOnly _opslag As New Opslag("hubspot")

    Public ReadOnly Property Prefix As String = "/hubspot/" Implements IDienst.Prefix

    Private Shared ReadOnly Soorten As String() = {"companies", "contacts", "deals", "tickets", "tasks", "notes", "emails"}

    Public Async Function BehandelAsync(ctx As HttpListenerContext, pad As String) As Task Implements IDienst.BehandelAsync
        Dim lichaam = If(ctx.Request.HasEntityBody, Await LeesJsonAsync(ctx), Nothing)
        Dim status = 200
        Dim antwoord As JsonNode
        SyncLock _opslag
            If pad.StartsWith("beheer/") Then
                antwoord = Beheer(pad.Substring(7), lichaam, status)
            ElseIf Not Aangemeld(ctx) Then
                status = 401
                antwoord = Fout("Authentication credentials not found.", "INVALID_AUTHENTICATION")
            Else
                Try
                    antwoord = Api(ctx.Request.HttpMethod, pad, Query(ctx), lichaam, status)
                Catch ex As ArgumentException
                    status = 400
                    antwoord = Fout(ex.Message, "VALIDATION_ERROR")
                End Try
            End If
            _opslag.Bewaar()
        End SyncLock
        Await JsonAsync(ctx, status, If(antwoord, New JsonObject()))
    End Function

    ''' <summary>A JSON value as text (a string, number or boolean alike); Nothing when absent.</summary>
    Private Shared Function Tx(n As JsonNode) As String
        Return n?.ToString()
    End Function

    Private Shared Function Fout(tekst As String, soort As String) As JsonObject
        Return New JsonObject From {{"status", "error"}, {"message", tekst}, {"category", soort}, {"correlationId", Guid.NewGuid().ToString()}}
    End Function

    Private Function Aangemeld(ctx As HttpListenerContext) As Boolean
        Dim kop = ctx.Request.Headers("Authorization") & ""
        Return kop.StartsWith("Bearer ") AndAlso _opslag.Lijst("tokens").Any(Function(t) Tx(t) = kop.Substring(7).Trim())
    End Function

    Private Function NieuwId() As Long
        Dim id = If(_opslag.Data("volgnummer") Is Nothing, 1000L, CLng(_opslag.Data("volgnummer"))) + 1
        _opslag.Data("volgnummer") = id
        Return id
    End Function

    Private Shared Function Nu() As String
        Return DateTimeOffset.UtcNow.ToString("yyyy-MM-ddTHH:mm:ss.fffZ", CultureInfo.InvariantCulture)
    End Function

    Private Function Beheer(actie As String, v As JsonNode, ByRef status As Integer) As JsonNode
        Dim Tekst = Function(n As String) If(v?(n) Is Nothing, "", v(n).ToString())
        Select Case actie
            Case "account"
                If _opslag.Data("portalId") Is Nothing Then
                    If Tekst("email") = "" Then status = 400 : Return Fout("email is required", "VALIDATION_ERROR")
                    _opslag.Data("portalId") = 140000000 + Random.Shared.Next(9999999)
                    _opslag.Data("pijplijnen") = StandaardPijplijnen()
                    Dim eigenaar = NieuweEigenaar(Tekst("naam"), "", Tekst("email"))
                    _opslag.Lijst("kanaalrekeningen").Add(New JsonObject From {{"id", NieuwId().ToString()}, {"channelId", "1002"},
                        {"name", "Support"}, {"deliveryIdentifier", New JsonObject From {{"type", "HS_EMAIL_ADDRESS"},
                        {"value", "support@" & Tekst("email").Split("@"c).Last()}}}})
                End If
                Dim token = "pat-eu1-" & Guid.NewGuid().ToString()
                _opslag.Lijst("tokens").Add(token)
                Return New JsonObject From {{"portalId", _opslag.Data("portalId").DeepClone()}, {"token", token}}
            Case "gebruiker"
                Return NieuweEigenaar(Tekst("voornaam"), Tekst("achternaam"), Tekst("email")).DeepClone()
            Case "mail"
                Dim ticket = Zoek(Tekst("ticketId"))
                Dim rekening = _opslag.Lijst("kanaalrekeningen").FirstOrDefault()
                If ticket Is Nothing OrElse rekening Is Nothing OrElse Tekst("van") = "" Then status = 404 : Return Fout("ticket not found", "OBJECT_NOT_FOUND")
                Dim draad = _opslag.Lijst("draden").OfType(Of JsonObject)().FirstOrDefault(Function(d) Tx(d("associatedTicketId")) = Tekst("ticketId"))
                If draad Is Nothing Then
                    draad = New JsonObject From {{"id", NieuwId().ToString()}, {"status", "OPEN"}, {"associatedTicketId", Tekst("ticketId")},
                        {"originalChannelId", Tx(rekening("channelId"))}, {"originalChannelAccountId", Tx(rekening("id"))},
                        {"createdAt", Nu()}, {"latestMessageTimestamp", Nu()}, {"berichten", New JsonArray()}}
                    _opslag.Lijst("draden").Add(draad)
                End If
                Dim bericht As New JsonObject From {{"id", Guid.NewGuid().ToString("N")}, {"type", "MESSAGE"}, {"direction", "INCOMING"},
                    {"createdAt", Nu()}, {"subject", Tekst("onderwerp")}, {"text", Tekst("tekst")}, {"richText", "<p>" & Tekst("tekst") & "</p>"},
                    {"channelId", Tx(rekening("channelId"))}, {"channelAccountId", Tx(rekening("id"))},
                    {"senders", New JsonArray(Adres("", Tekst("naam"), Tekst("van")))},
                    {"recipients", New JsonArray(Adres("TO", "Support", Tx(rekening("deliveryIdentifier")("value"))))}, {"attachments", New JsonArray()}}
                draad("berichten").AsArray().Add(bericht)
                draad("latestMessageTimestamp") = Nu()
                Return New JsonObject From {{"threadId", Tx(draad("id"))}}
        End Select
        status = 404
        Return Fout("unknown", "OBJECT_NOT_FOUND")
    End Function

    Private Shared Function Adres(veld As String, naam As String, email As String) As JsonObject
        Dim a As New JsonObject From {{"name", naam}, {"deliveryIdentifier", New JsonObject From {{"type", "HS_EMAIL_ADDRESS"}, {"value", email}}}}
        If veld <> "" Then a("recipientField") = veld
        Return a
    End Function

    Private Function NieuweEigenaar(voornaam As String, achternaam As String, email As String) As JsonObject
        Dim o As New JsonObject From {{"id", NieuwId().ToString()}, {"userId", NieuwId()}, {"firstName", voornaam},
            {"lastName", achternaam}, {"email", email}, {"archived", False}, {"createdAt", Nu()}, {"updatedAt", Nu()}}
        _opslag.Lijst("eigenaars").Add(o)
        Return o
    End Function

    ''' <summary>The pipelines a new portal starts with.</summary>
    Private Shared Function StandaardPijplijnen() As JsonObject
        Dim Pijplijn = Function(id As String, label As String, fasen As (String, String, Boolean, String)())
                           Dim lijst As New JsonArray()
                           Dim i = 0
                           For Each f In fasen
                               Dim meta As New JsonObject From {{"isClosed", If(f.Item3, "true", "false")}}
                               If f.Item4 <> "" Then meta("probability") = f.Item4
                               lijst.Add(New JsonObject From {{"id", f.Item1}, {"label", f.Item2}, {"displayOrder", i}, {"metadata", meta}})
                               i += 1
                           Next
                           Return New JsonObject From {{"id", id}, {"label", label}, {"displayOrder", 0}, {"stages", lijst}}
                       End Function
        Return New JsonObject From {
            {"deals", New JsonArray(Pijplijn("default", "Sales Pipeline", {
                ("appointmentscheduled", "Appointment scheduled", False, "0.2"), ("qualifiedtobuy", "Qualified to buy", False, "0.4"),
                ("presentationscheduled", "Presentation scheduled", False, "0.6"), ("decisionmakerboughtin", "Decision maker bought-in", False, "0.8"),
                ("contractsent", "Contract sent", False, "0.9"), ("closedwon", "Closed won", True, "1.0"), ("closedlost", "Closed lost", True, "0.0")}))},
            {"tickets", New JsonArray(Pijplijn("0", "Support Pipeline", {
                ("1", "New", False, ""), ("2", "Waiting on contact", False, ""), ("3", "Waiting on us", False, ""), ("4", "Closed", True, "")}))}}
    End Function

    Private Function Zoek(id As String, Optional soort As String = Nothing) As JsonObject
        Return _opslag.Lijst("objecten").OfType(Of JsonObject)().
            FirstOrDefault(Function(o) Tx(o("id")) = id AndAlso (soort Is Nothing OrElse Tx(o("soort")) = soort))
    End Function

    ''' <summary>An object as HubSpot shows it: the asked properties (null when unset) plus the standard ones.</summary>
    Private Shared Function Toon(o As JsonObject, gevraagd As IEnumerable(Of String)) As JsonObject
        Dim p = o("properties").AsObject()
        Dim props As New JsonObject
        For Each n In {"createdate", "hs_lastmodifieddate", "hs_object_id"}.Concat(If(gevraagd, {})).Distinct()
            props(n) = If(p(n)?.DeepClone(), Nothing)
        Next
        Return New JsonObject From {{"id", Tx(o("id"))}, {"properties", props}, {"createdAt", p("createdate").DeepClone()},
            {"updatedAt", p("hs_lastmodifieddate").DeepClone()}, {"archived", False}}
    End Function

    Private Shared Function Namen(n As JsonNode) As List(Of String)
        If n Is Nothing Then Return New List(Of String)
        If TypeOf n Is JsonArray Then Return n.AsArray().Select(Function(x) Tx(x)).ToList()
        Return Tx(n).Split(","c, StringSplitOptions.RemoveEmptyEntries Or StringSplitOptions.TrimEntries).ToList()
    End Function

    Private Function Api(methode As String, pad As String, q As Specialized.NameValueCollection, b As JsonNode, ByRef status As Integer) As JsonNode
        Dim d = pad.TrimEnd("/"c).Split("/"c)
        ' The time zone and the currency are fixed here, whatever portal was made, while HubSpot
        ' returns the account's own settings for these.
        If pad = "account-info/v3/details" Then
            Return New JsonObject From {{"portalId", _opslag.Data("portalId").DeepClone()}, {"timeZone", "Europe/Brussels"}, {"companyCurrency", "EUR"}}
        ElseIf pad = "crm/v3/owners" Then
            Dim alle = _opslag.Lijst("eigenaars").OfType(Of JsonObject)().Where(Function(o) Tx(o("archived")).ToLower() = If(q("archived"), "false")).ToList()
            Return Pagina(alle.Select(Function(o) o.DeepClone()).ToList(), q("after"), If(q("limit"), "100"))
        ElseIf d.Length = 4 AndAlso pad.StartsWith("crm/v3/pipelines/") Then
            Dim p = _opslag.Data("pijplijnen")?(d(3))
            If p Is Nothing Then Throw New ArgumentException($"Unable to infer object type from: {d(3)}")
            Return New JsonObject From {{"results", p.DeepClone()}}
        ElseIf pad.StartsWith("crm/v3/objects/") Then
            Return Objecten(methode, d.Skip(3).ToArray(), q, b, status)
        ElseIf pad.StartsWith("crm/v4/objects/") AndAlso d.Length = 7 Then
            ' crm/v4/objects/{soort}/{id}/associations/{naar}
            Dim ids = Koppelingen(d(4), d(6))
            Return Pagina(ids.Select(Function(i) CType(Koppelregel(i), JsonNode)).ToList(), q("after"), If(q("limit"), "500"))
        ElseIf pad.StartsWith("crm/v4/associations/") AndAlso pad.EndsWith("/batch/read") Then
            ' crm/v4/associations/{van}/{naar}/batch/read
            Dim res As New JsonArray
            For Each i In b("inputs").AsArray()
                Dim lijst As New JsonArray(Koppelingen(Tx(i("id")), d(4)).Select(Function(x) CType(Koppelregel(x), JsonNode)).ToArray())
                If lijst.Count > 0 Then res.Add(New JsonObject From {{"from", New JsonObject From {{"id", Tx(i("id"))}}}, {"to", lijst}})
            Next
            Return New JsonObject From {{"status", "COMPLETE"}, {"results", res}}
        ElseIf pad.StartsWith("conversations/v3/conversations/") Then
            Return Gesprekken(methode, d.Skip(3).ToArray(), q, b, status)
        End If
        status = 404
        Return Fout($"Unknown path {pad}", "OBJECT_NOT_FOUND")
    End Function

    Private Shared Function Koppelregel(id As String) As JsonObject
        ' Every link gets the same HUBSPOT_DEFINED type 0 with no label, whatever the two kinds
        ' are, while HubSpot reports the association type id that belongs to that pair of kinds.
        Return New JsonObject From {{"toObjectId", Long.Parse(id)}, {"associationTypes", New JsonArray(
            New JsonObject From {{"category", "HUBSPOT_DEFINED"}, {"typeId", 0}, {"label", Nothing}})}}
    End Function

    ''' <summary>The ids of the objects of kind <paramref name="naar"/> linked to object <paramref name="id"/>, either way.</summary>
    Private Function Koppelingen(id As String, naar As String) As List(Of String)
        Dim uit As New List(Of String)
        For Each k In _opslag.Lijst("koppelingen").OfType(Of JsonObject)()
            Dim ander = If(Tx(k("a")) = id, Tx(k("b")), If(Tx(k("b")) = id, Tx(k("a")), Nothing))
            If ander IsNot Nothing AndAlso Zoek(ander, naar) IsNot Nothing AndAlso Not uit.Contains(ander) Then uit.Add(ander)
        Next
        Return uit
    End Function

    ''' <summary>A page of a list: the offset is the "after" cursor, as in HubSpot's paging.next.after.</summary>
    Private Shared Function Pagina(alle As List(Of JsonNode), after As String, limiet As String) As JsonObject
        Dim van = If(String.IsNullOrEmpty(after), 0, Integer.Parse(after))
        Dim n = Math.Max(1, Integer.Parse(limiet))
        Dim uit As New JsonObject From {{"total", alle.Count}, {"results", New JsonArray(alle.Skip(van).Take(n).ToArray())}}
        If van + n < alle.Count Then uit("paging") = New JsonObject From {{"next", New JsonObject From {{"after", (van + n).ToString()}}}}
        Return uit
    End Function

    Private Function Objecten(methode As String, d As String(), q As Specialized.NameValueCollection, b As JsonNode, ByRef status As Integer) As JsonNode
        Dim soort = d(0)
        If Not Soorten.Contains(soort) Then Throw New ArgumentException($"Unable to infer object type from: {soort}")
        Dim alle = _opslag.Lijst("objecten").OfType(Of JsonObject)().Where(Function(o) Tx(o("soort")) = soort).ToList()
        If d.Length = 1 AndAlso methode = "POST" Then
            status = 201
            Return Toon(Maak(soort, b), b("properties")?.AsObject().Select(Function(p) p.Key))
        ElseIf d.Length = 2 AndAlso d(1) = "search" AndAlso methode = "POST" Then
            Dim gevonden = alle.Where(Function(o) Past(o, b("filterGroups"))).ToList()
            Dim sort = b("sorts")?.AsArray().FirstOrDefault()
            If sort IsNot Nothing Then
                Dim veld = Tx(sort("propertyName"))
                Dim Sleutel = Function(o As JsonObject) Vergelijkbaar(o("properties")(veld)?.ToString())
                gevonden = If(Tx(sort("direction")) = "DESCENDING", gevonden.OrderByDescending(Sleutel, Vergelijker).ToList(), gevonden.OrderBy(Sleutel, Vergelijker).ToList())
            End If
            Dim props = Namen(b("properties"))
            ' The page size has no upper bound here, while HubSpot's search endpoint rejects a
            ' limit above 200.
            Return Pagina(gevonden.Select(Function(o) CType(Toon(o, props), JsonNode)).ToList(), Tx(b("after")), If(b("limit")?.ToString(), "10"))
        ElseIf d.Length = 3 AndAlso d(1) = "batch" AndAlso d(2) = "read" Then
            Dim props = Namen(b("properties"))
            Dim res As New JsonArray
            For Each i In b("inputs").AsArray()
                Dim o = Zoek(Tx(i("id")), soort)
                ' An id that is not found is skipped, and the answer stays COMPLETE with status
                ' 200, while HubSpot reports missing ids in an errors list with a multi-status
                ' answer.
                If o IsNot Nothing Then res.Add(Toon(o, props))
            Next
            Return New JsonObject From {{"status", "COMPLETE"}, {"results", res}}
        ElseIf d.Length = 2 Then
            Dim o = Zoek(d(1), soort)
            If o Is Nothing Then status = 404 : Return Fout($"Object not found.  objectId are usually numeric.", "OBJECT_NOT_FOUND")
            If methode = "PATCH" Then
                Dim p = o("properties").AsObject()
                For Each kv In b("properties").AsObject()
                    p(kv.Key) = If(kv.Value Is Nothing, Nothing, kv.Value.ToString())
                Next
                Controleer(soort, p)
                p("hs_lastmodifieddate") = Nu()
                Return Toon(o, b("properties").AsObject().Select(Function(x) x.Key))
            End If
            Return Toon(o, Namen(q("properties")))
        End If
        status = 405
        Return Fout("Method not allowed", "VALIDATION_ERROR")
    End Function

    ''' <summary>What HubSpot refuses on create or update: the fields each kind requires.</summary>
    Private Sub Controleer(soort As String, p As JsonObject)
        Dim Leeg = Function(n As String) String.IsNullOrWhiteSpace(p(n)?.ToString())
        Dim nodig = New Dictionary(Of String, String()) From {
            {"tickets", {"subject", "hs_pipeline_stage"}}, {"deals", {"dealname"}}, {"tasks", {"hs_timestamp"}},
            {"notes", {"hs_timestamp"}}, {"emails", {"hs_timestamp"}}, {"companies", {}}, {"contacts", {}}}
        For Each n In nodig(soort)
            If Leeg(n) Then Throw New ArgumentException($"Property values were not valid: {{""isValid"":false,""message"":""{n} is required"",""error"":""REQUIRED_FIELD"",""name"":""{n}""}}")
        Next
        If soort = "tickets" Then
            Dim fase = _opslag.Data("pijplijnen")("tickets").AsArray().SelectMany(Function(x) x("stages").AsArray()).Any(Function(s) Tx(s("id")) = p("hs_pipeline_stage").ToString())
            If Not fase Then Throw New ArgumentException($"{p("hs_pipeline_stage")} is not a valid pipeline stage ID")
        End If
    End Sub

    Private Function Maak(soort As String, b As JsonNode) As JsonObject
        Dim p As New JsonObject
        For Each kv In If(b?("properties")?.AsObject(), New JsonObject())
            p(kv.Key) = If(kv.Value Is Nothing, Nothing, kv.Value.ToString())
        Next
        If soort = "tickets" AndAlso p("hs_pipeline") Is Nothing Then p("hs_pipeline") = "0"
        If soort = "deals" AndAlso p("pipeline") Is Nothing Then p("pipeline") = "default"
        Controleer(soort, p)
        Dim doelen As New List(Of String)
        For Each a In If(b("associations")?.AsArray(), New JsonArray())
            ' Only each association's target id is read. The association types that HubSpot
            ' requires in each input are ignored, so a link is made without them.
            Dim doel = Tx(a("to")("id"))
            If Zoek(doel) Is Nothing Then Throw New ArgumentException($"No object found with id {doel} to associate with")
            doelen.Add(doel)
        Next
        Dim id = NieuwId().ToString()
        p("hs_object_id") = id : p("createdate") = Nu() : p("hs_lastmodifieddate") = Nu()
        Dim o As New JsonObject From {{"id", id}, {"soort", soort}, {"properties", p}}
        _opslag.Lijst("objecten").Add(o)
        For Each doel In doelen
            _opslag.Lijst("koppelingen").Add(New JsonObject From {{"a", id}, {"b", doel}})
        Next
        Return o
    End Function

    Private Shared ReadOnly Vergelijker As IComparer(Of Object) = Comparer(Of Object).Create(
        Function(x, y)
            If TypeOf x Is Double AndAlso TypeOf y Is Double Then Return CDbl(x).CompareTo(CDbl(y))
            Return String.Compare(x.ToString(), y.ToString(), StringComparison.OrdinalIgnoreCase)
        End Function)

    ''' <summary>A property's text as something to compare: a number, a date as epoch milliseconds, else the text.</summary>
    Private Shared Function Vergelijkbaar(s As String) As Object
        If s Is Nothing Then Return ""
        Dim g As Double
        If Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, g) Then Return g
        Dim t As DateTimeOffset
        If s.Length >= 10 AndAlso DateTimeOffset.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal, t) Then Return CDbl(t.ToUnixTimeMilliseconds())
        Return s
    End Function

    ''' <summary>Search: any filter group whose filters all hold.</summary>
    Private Shared Function Past(o As JsonObject, groepen As JsonNode) As Boolean
        If groepen Is Nothing OrElse groepen.AsArray().Count = 0 Then Return True
        Dim p = o("properties")
        Return groepen.AsArray().Any(Function(g) g("filters").AsArray().All(
            Function(f)
                Dim w = p(Tx(f("propertyName")))?.ToString()
                Dim waarde = f("value")?.ToString()
                Dim c = Function() Vergelijker.Compare(Vergelijkbaar(w), Vergelijkbaar(waarde))
                Select Case Tx(f("operator"))
                    Case "EQ" : Return w IsNot Nothing AndAlso c() = 0
                    Case "NEQ" : Return w Is Nothing OrElse c() <> 0
                    Case "IN" : Return w IsNot Nothing AndAlso f("values").AsArray().Any(Function(x) String.Equals(Tx(x), w, StringComparison.OrdinalIgnoreCase))
                    Case "NOT_IN" : Return w Is Nothing OrElse Not f("values").AsArray().Any(Function(x) String.Equals(Tx(x), w, StringComparison.OrdinalIgnoreCase))
                    Case "GT" : Return w IsNot Nothing AndAlso c() > 0
                    Case "GTE" : Return w IsNot Nothing AndAlso c() >= 0
                    Case "LT" : Return w IsNot Nothing AndAlso c() < 0
                    Case "LTE" : Return w IsNot Nothing AndAlso c() <= 0
                    Case "HAS_PROPERTY" : Return Not String.IsNullOrEmpty(w)
                    Case "NOT_HAS_PROPERTY" : Return String.IsNullOrEmpty(w)
                    ' Any case-insensitive substring matches here, while HubSpot's CONTAINS_TOKEN
                    ' matches whole words of the value.
                    Case "CONTAINS_TOKEN" : Return w IsNot Nothing AndAlso w.Contains(waarde.Trim("*"c), StringComparison.OrdinalIgnoreCase)
                    Case Else : Throw New ArgumentException($"Unknown operator {f("operator")}")
                End Select
            End Function))
    End Function

    Private Function Gesprekken(methode As String, d As String(), q As Specialized.NameValueCollection, b As JsonNode, ByRef status As Integer) As JsonNode
        ' d: threads | threads/{id}/messages | channel-accounts/{id}
        If d(0) = "channel-accounts" AndAlso d.Length = 2 Then
            Dim r = _opslag.Lijst("kanaalrekeningen").OfType(Of JsonObject)().FirstOrDefault(Function(x) Tx(x("id")) = d(1))
            If r Is Nothing Then status = 404 : Return Fout("Channel account not found", "OBJECT_NOT_FOUND")
            Return r.DeepClone()
        ElseIf d(0) = "threads" AndAlso d.Length = 1 Then
            Dim draden = _opslag.Lijst("draden").OfType(Of JsonObject)().
                Where(Function(x) q("associatedTicketId") Is Nothing OrElse Tx(x("associatedTicketId")) = q("associatedTicketId")).
                Select(Function(x)
                           Dim t = x.DeepClone().AsObject()
                           t.Remove("berichten")
                           Return CType(t, JsonNode)
                       End Function).ToList()
            Return Pagina(draden, q("after"), If(q("limit"), "100"))
        ElseIf d(0) = "threads" AndAlso d.Length = 3 AndAlso d(2) = "messages" Then
            Dim draad = _opslag.Lijst("draden").OfType(Of JsonObject)().FirstOrDefault(Function(x) Tx(x("id")) = d(1))
            If draad Is Nothing Then status = 404 : Return Fout($"Thread {d(1)} not found", "OBJECT_NOT_FOUND")
            If methode = "GET" Then
                Return Pagina(draad("berichten").AsArray().Select(Function(x) x.DeepClone()).ToList(), q("after"), If(q("limit"), "100"))
            End If
            Return Antwoord(draad, b, status)
        End If
        status = 404
        Return Fout("Not found", "OBJECT_NOT_FOUND")
    End Function

    ''' <summary>A reply on a thread: checked as HubSpot checks it, then kept as an outgoing message.</summary>
    Private Function Antwoord(draad As JsonObject, b As JsonNode, ByRef status As Integer) As JsonNode
        Dim Tekst = Function(n As String) If(b?(n) Is Nothing, "", b(n).ToString())
        Dim fouten As New List(Of String)
        If Tekst("type") <> "MESSAGE" AndAlso Tekst("type") <> "COMMENT" Then fouten.Add("type must be MESSAGE or COMMENT")
        If Tekst("text") = "" Then fouten.Add("text is required")
        Dim afzender = If(Tekst("senderActorId").StartsWith("A-"), Tekst("senderActorId").Substring(2), "")
        Dim eigenaar = _opslag.Lijst("eigenaars").OfType(Of JsonObject)().FirstOrDefault(Function(o) Tx(o("userId")) = afzender)
        If eigenaar Is Nothing Then fouten.Add($"senderActorId {Tekst("senderActorId")} is not a user of this account")
        Dim rekening = _opslag.Lijst("kanaalrekeningen").OfType(Of JsonObject)().FirstOrDefault(Function(x) Tx(x("id")) = Tekst("channelAccountId"))
        If Tekst("type") = "MESSAGE" Then
            If rekening Is Nothing OrElse Tx(rekening("channelId")) <> Tekst("channelId") Then fouten.Add("channelId/channelAccountId do not match a channel account")
            If b("recipients") Is Nothing OrElse b("recipients").AsArray().Count = 0 Then fouten.Add("recipients are required")
        End If
        If fouten.Count > 0 Then
            status = 400
            Dim f = Fout("Invalid input", "VALIDATION_ERROR")
            f("errors") = New JsonArray(fouten.Select(Function(x) CType(New JsonObject From {{"message", x}}, JsonNode)).ToArray())
            Return f
        End If
        Dim bericht As New JsonObject From {{"id", Guid.NewGuid().ToString("N")}, {"type", Tekst("type")}, {"direction", "OUTGOING"},
            {"createdAt", Nu()}, {"subject", Tekst("subject")}, {"text", Tekst("text")}, {"richText", Tekst("richText")},
            {"channelId", Tekst("channelId")}, {"channelAccountId", Tekst("channelAccountId")},
            {"senders", New JsonArray(New JsonObject From {{"actorId", Tekst("senderActorId")},
                {"name", $"{eigenaar("firstName")} {eigenaar("lastName")}".Trim()},
                {"deliveryIdentifier", If(rekening?("deliveryIdentifier")?.DeepClone(), Nothing)}})},
            {"recipients", If(b("recipients")?.DeepClone(), New JsonArray())}, {"attachments", New JsonArray()}}
        draad("berichten").AsArray().Add(bericht)
        draad("latestMessageTimestamp") = Nu()
        status = 201
        Return bericht.DeepClone()
    End Function
End Class
