' Stand-in for Octopus (Inaras) REST API (service.inaras.be/octopus-rest-api/v1/), not Octopus itself. Only what the
' program calls: authentication, opening a dossier (dossier token), bookyears, journals, accounts, vat codes, relations
' (GET with extRelationId/relationId, PUT) and buy/sell bookings (checked: journal, sequence number, relation, accounts,
' VAT codes and that the lines add up to the amount; kept with their attachments). The file-sync API is not called by
' the program. POST beheer/account {gebruiker, wachtwoord, naam} makes a user with one dossier, its book years,
' journals (V1 sales invoices, V2 credit notes), a small chart of accounts and VAT codes, to enter in the program's
' accounting settings; BOEK-SET key octopus.url points the program at <web>/octopus/.
Imports System.Globalization

Public Class Octopus
    Implements IDienst

    Private Const Rest As String = "octopus-rest-api/v1/"
    Private ReadOnly _opslag As New Opslag("octopus")
    Private ReadOnly _tokens As New Concurrent.ConcurrentDictionary(Of String, String)          ' token → user
    Private ReadOnly _dossierTokens As New Concurrent.ConcurrentDictionary(Of String, String)   ' dossier token → dossier id

    Public ReadOnly Property Prefix As String = "/octopus/" Implements IDienst.Prefix

    Private Shared Function Tx(n As JsonNode) As String
        Return n?.ToString()
    End Function

    Private Shared Function Fout(tekst As String) As JsonObject
        Return New JsonObject From {{"errorCode", 1}, {"message", tekst}}
    End Function

    Public Async Function BehandelAsync(ctx As HttpListenerContext, pad As String) As Task Implements IDienst.BehandelAsync
        Dim lichaam = If(ctx.Request.HasEntityBody, Await LeesJsonAsync(ctx), Nothing)
        Dim status = 200
        Dim antwoord As JsonNode
        SyncLock _opslag
            Try
                If pad = "beheer/account" Then
                    antwoord = Account(lichaam, status)
                ElseIf pad.StartsWith(Rest) Then
                    antwoord = Api(ctx, pad.Substring(Rest.Length), lichaam, status)
                Else
                    status = 404 : antwoord = Fout("Not found")
                End If
            Catch ex As ArgumentException
                status = 400 : antwoord = Fout(ex.Message)
            End Try
            _opslag.Bewaar()
        End SyncLock
        Await JsonAsync(ctx, status, antwoord)
    End Function

    Private Function Account(v As JsonNode, ByRef status As Integer) As JsonNode
        Dim Tekst = Function(n As String) If(v?(n)?.ToString(), "")
        If Tekst("gebruiker") = "" OrElse Tekst("wachtwoord") = "" Then status = 400 : Return Fout("gebruiker en wachtwoord zijn verplicht")
        Dim dossierId = (_opslag.Lijst("dossiers").Count + 1001).ToString()
        Dim jaren As New JsonArray
        For Each jaar In {Date.Today.Year - 1, Date.Today.Year, Date.Today.Year + 1}
            Dim periodes As New JsonArray
            For m = 1 To 12
                Dim start = New Date(jaar, m, 1)
                periodes.Add(New JsonObject From {{"bookyearPeriod", m}, {"startDate", start.ToString("yyyy-MM-dd")}, {"endDate", start.AddMonths(1).AddDays(-1).ToString("yyyy-MM-dd")}})
            Next
            Dim dagboeken As New JsonArray(
                New JsonObject From {{"journalKey", "V1"}, {"code", "V1"}, {"name", "Verkopen"}, {"journalType", 2}, {"lastBookedDocumentNr", 0}},
                New JsonObject From {{"journalKey", "V2"}, {"code", "V2"}, {"name", "Creditnota's verkoop"}, {"journalType", 2}, {"lastBookedDocumentNr", 0}},
                New JsonObject From {{"journalKey", "A1"}, {"code", "A1"}, {"name", "Aankopen"}, {"journalType", 1}, {"lastBookedDocumentNr", 0}})
            jaren.Add(New JsonObject From {{"bookyearKey", New JsonObject From {{"id", jaar - 2000}}}, {"bookyearDescription", jaar.ToString()},
                {"closed", False}, {"periods", periodes}, {"journals", dagboeken}})
        Next
        Dim rekeningen As New JsonArray
        For Each r In {(400000, "Klanten"), (440000, "Leveranciers"), (451000, "Te betalen btw"), (411000, "Terug te vorderen btw"),
                       (604000, "Aankopen handelsgoederen"), (700000, "Omzet"), (701000, "Omzet diensten"), (708000, "Toegekende kortingen")}
            rekeningen.Add(New JsonObject From {{"accountKey", New JsonObject From {{"id", r.Item1}}}, {"description", r.Item2}})
        Next
        Dim btw As New JsonArray
        For Each c In {"00", "06", "12", "21", "NS", "IC", "EX", "MC"}
            btw.Add(New JsonObject From {{"code", c}, {"description", c}})
        Next
        _opslag.Lijst("dossiers").Add(New JsonObject From {{"dossierId", dossierId}, {"naam", Tekst("naam")}, {"bookyears", jaren},
            {"accounts", rekeningen}, {"vatcodes", btw}, {"relations", New JsonArray()}, {"bookings", New JsonArray()}})
        _opslag.Lijst("gebruikers").Add(New JsonObject From {{"user", Tekst("gebruiker")}, {"password", Tekst("wachtwoord")}, {"dossiers", New JsonArray(dossierId)}})
        Return New JsonObject From {{"gebruiker", Tekst("gebruiker")}, {"dossier", dossierId}}
    End Function

    Private Function Dossier(id As String) As JsonObject
        Return _opslag.Lijst("dossiers").OfType(Of JsonObject)().FirstOrDefault(Function(d) Tx(d("dossierId")) = id)
    End Function

    Private Function Api(ctx As HttpListenerContext, pad As String, b As JsonNode, ByRef status As Integer) As JsonNode
        Dim q = Query(ctx)
        Dim methode = ctx.Request.HttpMethod
        If pad = "authentication" AndAlso methode = "POST" Then
            Dim g = _opslag.Lijst("gebruikers").OfType(Of JsonObject)().FirstOrDefault(Function(x) Tx(x("user")) = Tx(b?("user")) AndAlso Tx(x("password")) = Tx(b?("password")))
            If g Is Nothing Then status = 401 : Return Fout("Authentication failed: wrong user or password.")
            Dim token = Guid.NewGuid().ToString()
            _tokens(token) = Tx(g("user"))
            Return New JsonObject From {{"token", token}}
        End If
        If pad = "dossiers" AndAlso methode = "POST" Then
            Dim gebruiker As String = Nothing
            If Not _tokens.TryGetValue(ctx.Request.Headers("Token") & "", gebruiker) Then status = 401 : Return Fout("Invalid or expired token.")
            Dim g = _opslag.Lijst("gebruikers").OfType(Of JsonObject)().First(Function(x) Tx(x("user")) = gebruiker)
            If Not g("dossiers").AsArray().Any(Function(x) Tx(x) = q("dossierId")) Then status = 403 : Return Fout($"No access to dossier {q("dossierId")}.")
            Dim dt = Guid.NewGuid().ToString()
            _dossierTokens(dt) = q("dossierId")
            Return New JsonObject From {{"Dossiertoken", dt}}
        End If
        ' dossiers/{id}/...: the dossier token must be one opened for that dossier.
        Dim d = pad.Split("?"c)(0).TrimEnd("/"c).Split("/"c)
        Dim geopend As String = Nothing
        If d.Length < 3 OrElse d(0) <> "dossiers" Then status = 404 : Return Fout("Not found")
        If Not _dossierTokens.TryGetValue(ctx.Request.Headers("dossierToken") & "", geopend) OrElse geopend <> d(1) Then status = 401 : Return Fout("Invalid dossier token.")
        Dim dos = Dossier(d(1))
        Dim Jaar = Function(id As String) dos("bookyears").AsArray().OfType(Of JsonObject)().FirstOrDefault(Function(j) Tx(j("bookyearKey")("id")) = id)
        Select Case d(2)
            Case "bookyears"
                If d.Length = 3 Then
                    Return New JsonArray(dos("bookyears").AsArray().Select(Function(j)
                                                                               Dim k = j.DeepClone().AsObject()
                                                                               k.Remove("journals")
                                                                               Return CType(k, JsonNode)
                                                                           End Function).ToArray())
                End If
                Dim jr = Jaar(d(3))
                If jr Is Nothing Then status = 404 : Return Fout("Bookyear not found.")
                If d.Length = 5 AndAlso d(4) = "journals" Then Return jr("journals").DeepClone()
            Case "accounts", "vatcodes"
                If Jaar(q("bookyearId")) Is Nothing Then status = 404 : Return Fout("Bookyear not found.")
                Return dos(d(2)).DeepClone()
            Case "relations"
                If methode = "PUT" Then Return Relatie(dos, b)
                Dim lijst = dos("relations").AsArray().OfType(Of JsonObject)().Where(Function(r)
                    Dim s = r("relationIdentificationServiceData")
                    Return (q("relationId") Is Nothing OrElse Tx(s("relationKey")("id")) = q("relationId")) AndAlso
                           (q("extRelationId") Is Nothing OrElse Tx(s("externalRelationId")) = q("extRelationId"))
                End Function).Select(Function(r) r.DeepClone()).ToArray()
                Return New JsonArray(lijst)
            Case "buysellbookings"
                If methode = "POST" Then Return Boeking(dos, Jaar, b, status)
        End Select
        status = 404
        Return Fout("Not found")
    End Function

    Private Function Relatie(dos As JsonObject, b As JsonNode) As JsonNode
        If String.IsNullOrWhiteSpace(Tx(b?("name"))) Then Throw New ArgumentException("name is required.")
        Dim s = b("relationIdentificationServiceData")
        Dim id = Tx(s?("relationKey")?("id"))
        Dim r As JsonObject = Nothing
        If id IsNot Nothing Then r = dos("relations").AsArray().OfType(Of JsonObject)().FirstOrDefault(Function(x) Tx(x("relationIdentificationServiceData")("relationKey")("id")) = id)
        Dim nieuw = b.DeepClone().AsObject()
        If r Is Nothing Then
            Dim volgende = dos("relations").AsArray().Count + 1
            nieuw("relationIdentificationServiceData") = New JsonObject From {{"relationKey", New JsonObject From {{"id", volgende}}},
                {"externalRelationId", If(s?("externalRelationId")?.DeepClone(), Nothing)}}
            dos("relations").AsArray().Add(nieuw)
        Else
            For Each kv In nieuw.ToList()
                If kv.Key <> "relationIdentificationServiceData" Then r(kv.Key) = kv.Value?.DeepClone()
            Next
            nieuw = r
        End If
        Return nieuw.DeepClone()
    End Function

    Private Shared Function Dec(n As JsonNode) As Decimal
        Return If(n Is Nothing, 0D, Decimal.Parse(n.ToString(), NumberStyles.Float, CultureInfo.InvariantCulture))
    End Function

    ''' <summary>A sales or purchase booking, refused as Octopus refuses it.</summary>
    Private Function Boeking(dos As JsonObject, jaar As Func(Of String, JsonObject), b As JsonNode, ByRef status As Integer) As JsonNode
        Dim s = b?("buySellBookingServiceData")
        If s Is Nothing Then Throw New ArgumentException("buySellBookingServiceData is required.")
        Dim jr = jaar(Tx(s("bookyearKey")?("id")))
        If jr Is Nothing Then Throw New ArgumentException("Unknown bookyear.")
        Dim dagboek = jr("journals").AsArray().OfType(Of JsonObject)().FirstOrDefault(Function(j) Tx(j("journalKey")) = Tx(s("journalKey")))
        If dagboek Is Nothing Then Throw New ArgumentException($"Unknown journal {Tx(s("journalKey"))}.")
        Dim nr = CInt(Dec(s("documentSequenceNr")))
        If dos("bookings").AsArray().Any(Function(x) Tx(x("bookyear")) = Tx(s("bookyearKey")("id")) AndAlso Tx(x("journalKey")) = Tx(s("journalKey")) AndAlso CInt(Dec(x("documentSequenceNr"))) = nr) Then
            Throw New ArgumentException($"Document {Tx(s("journalKey"))} {nr} already exists.")
        End If
        If nr <= 0 Then Throw New ArgumentException("documentSequenceNr must be positive.")
        Dim relatie = Tx(s("relationIdentificationServiceData")?("relationKey")?("id"))
        If Not dos("relations").AsArray().Any(Function(r) Tx(r("relationIdentificationServiceData")("relationKey")("id")) = relatie) Then
            Throw New ArgumentException($"Relation {relatie} does not exist.")
        End If
        Dim totaal As Decimal = 0
        For Each l In If(s("bookingLines")?.AsArray(), New JsonArray())
            Dim rekening = Tx(l("accountKey"))
            If Not dos("accounts").AsArray().Any(Function(a) Tx(a("accountKey")("id")) = rekening) Then Throw New ArgumentException($"Account {rekening} does not exist.")
            If Not dos("vatcodes").AsArray().Any(Function(c) Tx(c("code")) = Tx(l("vatCodeKey"))) Then Throw New ArgumentException($"VAT code {Tx(l("vatCodeKey"))} does not exist.")
            totaal += Dec(l("baseAmount")) + Dec(l("vatAmount"))
        Next
        If totaal = 0 Then Throw New ArgumentException("A booking needs booking lines.")
        ' Sales lines are booked with the sign of the document: their sum must equal the amount.
        If Math.Abs(Math.Abs(totaal) - Math.Abs(Dec(s("amount")))) > 0.01D Then
            Throw New ArgumentException($"The booking lines ({totaal:0.00}) do not add up to the amount ({Dec(s("amount")):0.00}).")
        End If
        For Each a In If(b("attachments")?.AsArray(), New JsonArray())
            Convert.FromBase64String(Tx(a("fileData")))   ' not base64: a FormatException, answered 500 as the real service does
        Next
        Dim kopie = s.DeepClone().AsObject()
        kopie("bookyear") = Tx(s("bookyearKey")("id"))
        kopie("attachments") = If(b("attachments")?.DeepClone(), New JsonArray())
        dos("bookings").AsArray().Add(kopie)
        If nr > CInt(Dec(dagboek("lastBookedDocumentNr"))) Then dagboek("lastBookedDocumentNr") = nr
        status = 201
        Return New JsonObject From {{"bookyearKey", s("bookyearKey").DeepClone()}, {"journalKey", Tx(s("journalKey"))}, {"documentSequenceNr", nr}}
    End Function
End Class
