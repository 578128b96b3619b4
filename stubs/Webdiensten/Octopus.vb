' Stand-in for Octopus (service.inaras.be: the octopus-rest-api and the octopus-filesync-api), not Octopus itself.
' Only what the program calls. REST under <prefix>octopus-rest-api/v1/: POST authentication {user, password} gives a
' token; POST dossiers?dossierId=&localeId= (header Token) gives a dossierToken; then, with header dossierToken, under
' dossiers/{id}/: GET bookyears, bookyears/{by}/journals, accounts?bookyearId=, vatcodes?bookyearId=,
' bookyears/{by}/bookings/modified?journalTypeId=&modifiedTimeStamp=, GET/PUT relations, POST buysellbookings (checked:
' book year, journal, free sequence number, relation, accounts, VAT codes, balance; kept with its attachments).
' FileSync under <prefix>octopus-filesync-api/v1/: POST authentication, POST authentication/connect?dossierId=,
' GET dossiers/{id}/bookingfiles?bookyearId=&modifiedTimeStamp=, POST dossiers/{id}/bookingfiles (the file's bytes).
' POST <prefix>beheer/dossier {user, password, naam} makes an Octopus user (or signs the existing one in) with a new
' dossier: two book years, a sales journal V1, a credit-note journal V2 and a purchase journal A1, a small chart of
' accounts and the Belgian VAT codes; the answer names the dossier id to enter in the program's accounting settings.
' Purchase invoices are booked as Octopus's own users book them: POST buysellbookings in the purchase journal, with
' the PDF as attachment. The BOEK-SET key octopus.url points the program at <web>/octopus/.
Imports System.Globalization

''' <summary>
''' Imitates two token-guarded HTTP APIs and a setup route, keeping users, dossiers, relations and
''' bookings in an Opslag store. BehandelAsync rejects a body that is not JSON with a 400. Under a
''' lock on the store, it then routes by path to NieuwDossier, RestApi or FileSyncApi. It turns
''' OctopusFout and some common exceptions into {errorCode, errorMessage} answers, and saves the
''' store after a non-GET call. A caller first signs in for a token, which lasts 15 minutes, is
''' bound to one API and is held only in memory. It then opens a dossier for a dossier token and
''' sends that token with calls under dossiers/{id}/. Bookings accepted by Boek feed the journals'
''' last document numbers, the modified-bookings list and the FileSync file listing and download.
''' </summary>
Public Class Octopus
    Implements IDienst

    Private Const Rest As String = "octopus-rest-api/v1/"
    Private Const FileSync As String = "octopus-filesync-api/v1/"
    Private Const GeldigMinuten As Integer = 15
    Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

    Private ReadOnly _opslag As New Opslag("octopus")
    ' Issued tokens, each for one of the two APIs (Rest or FileSync); not kept over a restart: the program signs in
    ' again on a 401.
    Private ReadOnly _tokens As New Dictionary(Of String, (Gebruiker As String, Api As String, Tot As Date))
    Private ReadOnly _dossierTokens As New Dictionary(Of String, (Gebruiker As String, Api As String, Dossier As String, Tot As Date))

    Public ReadOnly Property Prefix As String = "/octopus/" Implements IDienst.Prefix

    Public Async Function BehandelAsync(ctx As HttpListenerContext, pad As String) As Task Implements IDienst.BehandelAsync
        Dim lichaam As JsonNode = Nothing
        Dim status = 200
        Dim antwoord As JsonNode
        Dim tekst = If(ctx.Request.HasEntityBody, Await LeesTekstAsync(ctx), "")
        Try
            If tekst.Trim() <> "" Then lichaam = JsonNode.Parse(tekst)
        Catch ex As JsonException
            status = 400
        End Try
        If status = 400 Then
            Await JsonAsync(ctx, 400, Fout(400, "Invalid JSON."))
            Return
        End If
        Dim bestand As Byte() = Nothing
        SyncLock _opslag
            Try
                If pad = "beheer/dossier" AndAlso ctx.Request.HttpMethod = "POST" Then
                    antwoord = NieuwDossier(lichaam)
                ElseIf pad.StartsWith(Rest, StringComparison.Ordinal) Then
                    antwoord = RestApi(ctx, pad.Substring(Rest.Length), lichaam, status)
                ElseIf pad.StartsWith(FileSync, StringComparison.Ordinal) Then
                    antwoord = FileSyncApi(ctx, pad.Substring(FileSync.Length), lichaam, status, bestand)
                Else
                    Throw New OctopusFout(404, "Not found: " & pad)
                End If
            Catch ex As OctopusFout
                status = ex.Status
                antwoord = Fout(ex.Status, ex.Message)
            Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is NullReferenceException
                status = 400
                antwoord = Fout(400, "Bad request: " & ex.Message)
            End Try
            If ctx.Request.HttpMethod <> "GET" Then _opslag.Bewaar()
        End SyncLock
        If bestand IsNot Nothing Then
            Await SchrijfAsync(ctx, 200, bestand, "application/octet-stream")
        Else
            Await JsonAsync(ctx, status, antwoord)
        End If
    End Function

    ''' <summary>A refusal: the status goes out with {errorCode, errorMessage}.</summary>
    Private Class OctopusFout : Inherits Exception
        Public ReadOnly Status As Integer
        Public Sub New(status As Integer, melding As String)
            MyBase.New(melding)
            Me.Status = status
        End Sub
    End Class

    Private Shared Function Fout(status As Integer, tekst As String) As JsonObject
        Return New JsonObject From {{"errorCode", status}, {"errorMessage", tekst}}
    End Function

    Private Shared Function Tx(n As JsonNode) As String
        Return If(n?.ToString(), "")
    End Function

    Private Shared Function Getal(n As JsonNode) As Integer
        Dim i As Integer
        Return If(Integer.TryParse(Tx(n), NumberStyles.Integer, Inv, i), i, 0)
    End Function

    Private Shared Function Bedrag(n As JsonNode) As Decimal
        Dim d As Decimal
        Return If(Decimal.TryParse(Tx(n), NumberStyles.Number, Inv, d), d, 0D)
    End Function

    Private Shared Function Tijdstip(s As String) As Date
        Dim d As Date
        If Not Date.TryParse(If(s, ""), Inv, DateTimeStyles.None, d) Then Throw New OctopusFout(400, "Invalid modifiedTimeStamp: " & s)
        Return d
    End Function

    Private Shared Function Nu() As String
        Return Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv)
    End Function

    Private Function Teller(naam As String) As Integer
        Dim n = Getal(_opslag.Data(naam)) + 1
        _opslag.Data(naam) = n
        Return n
    End Function

    Private Function Rijen(lijst As String, dossier As String) As List(Of JsonObject)
        Return _opslag.Lijst(lijst).OfType(Of JsonObject)().Where(Function(o) Tx(o("dossier")) = dossier).ToList()
    End Function

    Private Shared Function Zonder(o As JsonObject, ParamArray namen As String()) As JsonObject
        Dim kopie = o.DeepClone().AsObject()
        For Each n In namen
            kopie.Remove(n)
        Next
        Return kopie
    End Function

#Region "Gebruikers, tokens en dossiers"

    ''' <summary>The user whose password matches, or a 401.</summary>
    Private Function Aanmelden(b As JsonNode) As String
        Dim gebruiker = Tx(b?("user")).Trim()
        Dim g = _opslag.Lijst("gebruikers").OfType(Of JsonObject)().FirstOrDefault(Function(x) String.Equals(Tx(x("user")), gebruiker, StringComparison.OrdinalIgnoreCase))
        If gebruiker = "" OrElse g Is Nothing OrElse Tx(g("password")) <> Tx(b?("password")) Then Throw New OctopusFout(401, "Invalid user or password.")
        Return Tx(g("user"))
    End Function

    Private Function GeefToken(gebruiker As String, api As String) As String
        Dim t = Guid.NewGuid().ToString()
        _tokens(t) = (gebruiker, api, Date.Now.AddMinutes(GeldigMinuten))
        Return t
    End Function

    Private Function GebruikerVanToken(token As String, api As String) As String
        Dim t As (Gebruiker As String, Api As String, Tot As Date) = Nothing
        If String.IsNullOrEmpty(token) OrElse Not _tokens.TryGetValue(token, t) OrElse t.Api <> api OrElse t.Tot < Date.Now Then Throw New OctopusFout(401, "Token is invalid or expired.")
        Return t.Gebruiker
    End Function

    ''' <summary>Opens a dossier of the signed-in user: a new dossier token.</summary>
    Private Function OpenDossier(ctx As HttpListenerContext, api As String) As String
        Dim gebruiker = GebruikerVanToken(ctx.Request.Headers("Token"), api)
        Dim id = Tx(Query(ctx)("dossierId")).Trim()
        Dim d = _opslag.Lijst("dossiers").OfType(Of JsonObject)().FirstOrDefault(Function(x) Tx(x("dossierId")) = id)
        If d Is Nothing Then Throw New OctopusFout(404, $"Dossier {id} does not exist.")
        If Not String.Equals(Tx(d("user")), gebruiker, StringComparison.OrdinalIgnoreCase) Then Throw New OctopusFout(403, $"User {gebruiker} has no access to dossier {id}.")
        Dim t = Guid.NewGuid().ToString()
        _dossierTokens(t) = (gebruiker, api, id, Date.Now.AddMinutes(GeldigMinuten))
        Return t
    End Function

    ''' <summary>The dossier a call under dossiers/{id}/ names, when its dossier token is for it.</summary>
    Private Function Dossier(ctx As HttpListenerContext, id As String, api As String) As String
        Dim t As (Gebruiker As String, Api As String, Dossier As String, Tot As Date) = Nothing
        If Not _dossierTokens.TryGetValue(ctx.Request.Headers("dossierToken") & "", t) OrElse t.Api <> api OrElse t.Tot < Date.Now Then Throw New OctopusFout(401, "Dossier token is invalid or expired.")
        If t.Dossier <> id Then Throw New OctopusFout(403, $"The dossier token is not for dossier {id}.")
        Return id
    End Function

    Private Function NieuwDossier(b As JsonNode) As JsonNode
        Dim gebruiker = Tx(b?("user")).Trim()
        If gebruiker = "" OrElse Tx(b?("password")) = "" Then Throw New OctopusFout(400, "user and password are required.")
        If _opslag.Lijst("gebruikers").OfType(Of JsonObject)().Any(Function(x) String.Equals(Tx(x("user")), gebruiker, StringComparison.OrdinalIgnoreCase)) Then
            gebruiker = Aanmelden(b)
        Else
            _opslag.Lijst("gebruikers").Add(New JsonObject From {{"user", gebruiker}, {"password", Tx(b("password"))}})
        End If
        Dim id = (Teller("laatsteDossier") + 10000).ToString(Inv)
        Dim jaren As New JsonArray()
        Dim jaar = Date.Today.Year
        For j = jaar - 1 To jaar
            Dim periodes As New JsonArray()
            For m = 1 To 12
                periodes.Add(New JsonObject From {{"bookyearPeriod", m}, {"startDate", New Date(j, m, 1).ToString("yyyy-MM-dd'T'00:00:00", Inv)},
                    {"endDate", New Date(j, m, Date.DaysInMonth(j, m)).ToString("yyyy-MM-dd'T'00:00:00", Inv)}})
            Next
            jaren.Add(New JsonObject From {{"bookyearKey", New JsonObject From {{"id", j}}}, {"bookyearDescription", j.ToString(Inv)}, {"closed", False}, {"periods", periodes}})
        Next
        Dim dagboeken As New JsonArray(
            New JsonObject From {{"journalKey", "A1"}, {"code", "A1"}, {"name", "Aankopen"}, {"journalType", 1}, {"journalNr", 1}},
            New JsonObject From {{"journalKey", "V1"}, {"code", "V1"}, {"name", "Verkopen"}, {"journalType", 2}, {"journalNr", 1}},
            New JsonObject From {{"journalKey", "V2"}, {"code", "V2"}, {"name", "Creditnota's verkopen"}, {"journalType", 2}, {"journalNr", 2}})
        Dim rekeningen As New JsonArray()
        For Each r In {(400000, "Klanten"), (440000, "Leveranciers"), (411000, "Terug te vorderen btw"), (451000, "Te betalen btw"),
                       (600000, "Aankopen grondstoffen"), (604000, "Aankopen handelsgoederen"), (610000, "Diensten en diverse goederen"),
                       (700000, "Omzet"), (700100, "Omzet diensten"), (700200, "Omzet intracommunautair"), (700300, "Omzet export"),
                       (700400, "Omzet medecontractant"), (708000, "Bijdragen Recupel, Auvibel, Bebat")}
            rekeningen.Add(New JsonObject From {{"accountKey", New JsonObject From {{"id", r.Item1}}}, {"description", r.Item2}})
        Next
        Dim btw As New JsonArray()
        For Each c In {("00", 0), ("06", 6), ("12", 12), ("21", 21), ("MC", 0), ("CM", 0), ("EX", 0), ("VCMD", 0), ("VR", 0)}
            btw.Add(New JsonObject From {{"code", c.Item1}, {"percentage", c.Item2}})
        Next
        Dim d As New JsonObject From {{"dossierId", id}, {"user", gebruiker}, {"name", If(Tx(b("naam")) = "", "Dossier " & id, Tx(b("naam")))},
            {"bookyears", jaren}, {"journals", dagboeken}, {"accounts", rekeningen}, {"vatcodes", btw}}
        _opslag.Lijst("dossiers").Add(d)
        Return New JsonObject From {{"user", gebruiker}, {"dossierId", id}, {"name", Tx(d("name"))}}
    End Function

    Private Function DossierRij(id As String) As JsonObject
        Return _opslag.Lijst("dossiers").OfType(Of JsonObject)().First(Function(x) Tx(x("dossierId")) = id)
    End Function

    Private Function Boekjaar(d As JsonObject, id As Integer) As JsonObject
        Dim bj = d("bookyears").AsArray().OfType(Of JsonObject)().FirstOrDefault(Function(x) Getal(x("bookyearKey")?("id")) = id)
        If bj Is Nothing Then Throw New OctopusFout(404, $"Bookyear {id} does not exist.")
        Return bj
    End Function

#End Region

#Region "REST"

    Private Function RestApi(ctx As HttpListenerContext, pad As String, b As JsonNode, ByRef status As Integer) As JsonNode
        Dim methode = ctx.Request.HttpMethod
        Dim q = Query(ctx)
        If pad = "authentication" AndAlso methode = "POST" Then
            If String.IsNullOrWhiteSpace(ctx.Request.Headers("softwareHouseUuid")) Then Throw New OctopusFout(400, "softwareHouseUuid header is required.")
            Return New JsonObject From {{"token", GeefToken(Aanmelden(b), Rest)}}
        End If
        If pad = "dossiers" AndAlso methode = "POST" Then Return New JsonObject From {{"Dossiertoken", OpenDossier(ctx, Rest)}}
        Dim d = pad.TrimEnd("/"c).Split("/"c)
        If d.Length < 3 OrElse d(0) <> "dossiers" Then Throw New OctopusFout(404, "Not found: " & pad)
        Dim id = Dossier(ctx, d(1), Rest)
        Dim dossierRij = Me.DossierRij(id)
        Dim onder = String.Join("/", d.Skip(2))
        If methode = "GET" AndAlso onder = "bookyears" Then Return dossierRij("bookyears").DeepClone()
        If methode = "GET" AndAlso (onder = "accounts" OrElse onder = "vatcodes") Then
            Boekjaar(dossierRij, Getal(q("bookyearId")))
            Return dossierRij(onder).DeepClone()
        End If
        If methode = "GET" AndAlso d.Length = 5 AndAlso d(2) = "bookyears" AndAlso d(4) = "journals" Then
            Dim by = Getal(d(3))
            Boekjaar(dossierRij, by)
            Dim uit As New JsonArray()
            For Each j In dossierRij("journals").AsArray().OfType(Of JsonObject)()
                Dim kopie = j.DeepClone().AsObject()
                kopie("lastBookedDocumentNr") = Rijen("boekingen", id).Where(Function(x) Getal(x("bookyearId")) = by AndAlso Tx(x("journalKey")) = Tx(j("journalKey"))).
                    Select(Function(x) Getal(x("documentSequenceNr"))).DefaultIfEmpty(0).Max()
                uit.Add(kopie)
            Next
            Return uit
        End If
        If methode = "GET" AndAlso onder.StartsWith("bookyears/", StringComparison.Ordinal) AndAlso onder.EndsWith("/bookings/modified", StringComparison.Ordinal) Then
            Dim by = Getal(d(3))
            Boekjaar(dossierRij, by)
            Dim soort = Getal(q("journalTypeId"))
            Dim sinds = Tijdstip(q("modifiedTimeStamp"))
            Dim lijst As New JsonArray()
            For Each x In Rijen("boekingen", id).Where(Function(o) Getal(o("bookyearId")) = by AndAlso Getal(o("journalType")) = soort AndAlso Tijdstip(Tx(o("modified"))) > sinds)
                lijst.Add(New JsonObject From {{"bookyearKey", New JsonObject From {{"id", by}}}, {"journalType", soort}, {"journalNr", Getal(x("journalNr"))},
                    {"journalKey", Tx(x("journalKey"))}, {"documentSequenceNr", Getal(x("documentSequenceNr"))}, {"documentDate", Tx(x("documentDate"))},
                    {"expiryDate", Tx(x("expiryDate"))}, {"relationKey", New JsonObject From {{"id", Getal(x("relationId"))}}}, {"comment", Tx(x("comment"))},
                    {"reference", Tx(x("reference"))}, {"accountKey", Getal(x("accountKey"))}, {"documentAmount", Bedrag(x("amount"))},
                    {"bookingLines", x("bookingLines").DeepClone()}, {"modifiedTimeStamp", Tx(x("modified"))}})
            Next
            Return New JsonObject From {{"modifiedBookings", lijst}}
        End If
        If onder = "relations" AndAlso methode = "GET" Then
            Dim uit As New JsonArray()
            For Each r In Rijen("relaties", id).Where(Function(o) (q("relationId") Is Nothing OrElse Getal(o("relationIdentificationServiceData")("relationKey")("id")) = Getal(q("relationId"))) AndAlso
                                                        (q("extRelationId") Is Nothing OrElse Getal(o("relationIdentificationServiceData")("externalRelationId")) = Getal(q("extRelationId"))))
                uit.Add(Zonder(r, "dossier"))
            Next
            Return uit
        End If
        If onder = "relations" AndAlso methode = "PUT" Then Return Zonder(Relatie(id, b.AsObject()), "dossier")
        If onder = "buysellbookings" AndAlso methode = "POST" Then Return Boek(id, dossierRij, b.AsObject())
        Throw New OctopusFout(404, "Not found: " & pad)
    End Function

    ''' <summary>PUT relations: a relation with a relationKey is changed, one without is made (a new relationKey).</summary>
    Private Function Relatie(dossier As String, b As JsonObject) As JsonObject
        If Tx(b("name")).Trim() = "" Then Throw New OctopusFout(400, "name is required.")
        Dim sleutel = b("relationIdentificationServiceData")?.AsObject()
        Dim relatieId = Getal(sleutel?("relationKey")?("id"))
        Dim externId = Getal(sleutel?("externalRelationId"))
        Dim bestaand = Rijen("relaties", dossier).FirstOrDefault(Function(o) relatieId <> 0 AndAlso Getal(o("relationIdentificationServiceData")("relationKey")("id")) = relatieId)
        If relatieId <> 0 AndAlso bestaand Is Nothing Then Throw New OctopusFout(404, $"Relation {relatieId} does not exist.")
        If externId <> 0 AndAlso Rijen("relaties", dossier).Any(Function(o) o IsNot bestaand AndAlso Getal(o("relationIdentificationServiceData")("externalRelationId")) = externId) Then
            Throw New OctopusFout(409, $"External relation id {externId} is already used by another relation.")
        End If
        Dim r = b.DeepClone().AsObject()
        If bestaand Is Nothing Then relatieId = Teller("laatsteRelatie")
        r("relationIdentificationServiceData") = New JsonObject From {{"relationKey", New JsonObject From {{"id", relatieId}}}, {"externalRelationId", externId}}
        r("dossier") = dossier
        If bestaand IsNot Nothing Then _opslag.Lijst("relaties").Remove(bestaand)
        _opslag.Lijst("relaties").Add(r)
        Return r
    End Function

    ''' <summary>POST buysellbookings: checked as the ledger would, then kept with its attachments.</summary>
    Private Function Boek(dossier As String, d As JsonObject, b As JsonObject) As JsonNode
        Dim x = b("buySellBookingServiceData")?.AsObject()
        If x Is Nothing Then Throw New OctopusFout(400, "buySellBookingServiceData is required.")
        Dim by = Getal(x("bookyearKey")?("id"))
        Dim bj = Boekjaar(d, by)
        If Tx(bj("closed")) = "true" Then Throw New OctopusFout(400, $"Bookyear {by} is closed.")
        Dim dagboek = d("journals").AsArray().OfType(Of JsonObject)().FirstOrDefault(Function(j) Tx(j("journalKey")) = Tx(x("journalKey")))
        If dagboek Is Nothing Then Throw New OctopusFout(400, $"Journal '{Tx(x("journalKey"))}' does not exist.")
        Dim volgnummer = Getal(x("documentSequenceNr"))
        If volgnummer <= 0 Then Throw New OctopusFout(400, "documentSequenceNr must be positive.")
        If Rijen("boekingen", dossier).Any(Function(o) Getal(o("bookyearId")) = by AndAlso Tx(o("journalKey")) = Tx(dagboek("journalKey")) AndAlso Getal(o("documentSequenceNr")) = volgnummer) Then
            Throw New OctopusFout(409, $"Document {Tx(dagboek("journalKey"))} {volgnummer} already exists in bookyear {by}.")
        End If
        Dim periode = Getal(x("bookyearPeriodeNr"))
        If Not bj("periods").AsArray().Any(Function(p) Getal(p("bookyearPeriod")) = periode) Then Throw New OctopusFout(400, $"Period {periode} is not in bookyear {by}.")
        Dim sleutel = x("relationIdentificationServiceData")
        Dim relatieId = Getal(sleutel?("relationKey")?("id"))
        Dim externId = Getal(sleutel?("externalRelationId"))
        Dim relatie = Rijen("relaties", dossier).FirstOrDefault(Function(o) If(relatieId <> 0, Getal(o("relationIdentificationServiceData")("relationKey")("id")) = relatieId,
                                                                                 externId <> 0 AndAlso Getal(o("relationIdentificationServiceData")("externalRelationId")) = externId))
        If relatie Is Nothing Then Throw New OctopusFout(400, "The relation of the booking does not exist.")
        Dim documentDatum As Date
        If Not Date.TryParse(Tx(x("documentDate")), Inv, DateTimeStyles.None, documentDatum) Then Throw New OctopusFout(400, "documentDate is required.")
        Dim lijnen = x("bookingLines")?.AsArray()
        If lijnen Is Nothing OrElse lijnen.Count = 0 Then Throw New OctopusFout(400, "bookingLines are required.")
        Dim rekeningen = d("accounts").AsArray().Select(Function(a) Getal(a("accountKey")("id"))).ToHashSet()
        Dim codes = d("vatcodes").AsArray().Select(Function(c) Tx(c("code"))).ToHashSet(StringComparer.OrdinalIgnoreCase)
        Dim som = 0D
        For Each l In lijnen
            If Not rekeningen.Contains(Getal(l("accountKey"))) Then Throw New OctopusFout(400, $"Account {Tx(l("accountKey"))} does not exist.")
            If Not codes.Contains(Tx(l("vatCodeKey"))) Then Throw New OctopusFout(400, $"VAT code '{Tx(l("vatCodeKey"))}' does not exist.")
            som += Bedrag(l("baseAmount")) + Bedrag(l("vatAmount"))
        Next
        Dim totaal = Bedrag(x("amount"))
        If Math.Abs(Math.Abs(som) - Math.Abs(totaal)) > 0.005D Then Throw New OctopusFout(400, $"The booking is not balanced: lines {som.ToString(Inv)} against amount {totaal.ToString(Inv)}.")
        Dim bestanden As New JsonArray()
        For Each a In If(b("attachments")?.AsArray(), New JsonArray())
            Dim naam = Tx(a("fileName")).Trim()
            If naam = "" Then Throw New OctopusFout(400, "An attachment has no fileName.")
            Convert.FromBase64String(Tx(a("fileData")))
            bestanden.Add(New JsonObject From {{"fileName", naam}, {"fileData", Tx(a("fileData"))}})
        Next
        _opslag.Lijst("boekingen").Add(New JsonObject From {
            {"dossier", dossier}, {"bookyearId", by}, {"journalKey", Tx(dagboek("journalKey"))}, {"journalType", Getal(dagboek("journalType"))},
            {"journalNr", Getal(dagboek("journalNr"))}, {"documentSequenceNr", volgnummer}, {"period", periode},
            {"documentDate", documentDatum.ToString("yyyy-MM-dd'T'00:00:00", Inv)}, {"expiryDate", Tx(x("expiryDate"))},
            {"relationId", Getal(relatie("relationIdentificationServiceData")("relationKey")("id"))}, {"comment", Tx(x("comment"))},
            {"reference", Tx(x("reference"))}, {"amount", totaal}, {"accountKey", Getal(lijnen(0)("accountKey"))},
            {"bookingLines", lijnen.DeepClone()}, {"files", bestanden}, {"modified", Nu()}})
        Return New JsonObject From {{"bookyearKey", New JsonObject From {{"id", by}}}, {"journalKey", Tx(dagboek("journalKey"))}, {"documentSequenceNr", volgnummer}}
    End Function

#End Region

#Region "FileSync"

    Private Function FileSyncApi(ctx As HttpListenerContext, pad As String, b As JsonNode, ByRef status As Integer, ByRef bestand As Byte()) As JsonNode
        Dim methode = ctx.Request.HttpMethod
        If pad = "authentication" AndAlso methode = "POST" Then
            If String.IsNullOrWhiteSpace(ctx.Request.Headers("softwareHouseUuid")) Then Throw New OctopusFout(400, "softwareHouseUuid header is required.")
            Return New JsonObject From {{"token", GeefToken(Aanmelden(b), FileSync)}}
        End If
        If pad = "authentication/connect" AndAlso methode = "POST" Then Return New JsonObject From {{"dossierToken", OpenDossier(ctx, FileSync)}}
        Dim d = pad.TrimEnd("/"c).Split("/"c)
        If d.Length <> 3 OrElse d(0) <> "dossiers" OrElse d(2) <> "bookingfiles" Then Throw New OctopusFout(404, "Not found: " & pad)
        Dim id = Dossier(ctx, d(1), FileSync)
        If methode = "GET" Then
            Dim q = Query(ctx)
            Dim by = Getal(q("bookyearId"))
            Boekjaar(DossierRij(id), by)
            Dim sinds = Tijdstip(q("modifiedTimeStamp"))
            Dim lijst As New JsonArray()
            For Each x In Rijen("boekingen", id).Where(Function(o) Getal(o("bookyearId")) = by AndAlso Tijdstip(Tx(o("modified"))) > sinds)
                For Each f In x("files").AsArray()
                    lijst.Add(New JsonObject From {{"documentKey", Sleutel(x)}, {"fileName", Tx(f("fileName"))}, {"modifiedTimeStamp", Tx(x("modified"))}})
                Next
            Next
            Return New JsonObject From {{"modifiedFiles", lijst}}
        End If
        If methode = "POST" Then
            Dim k = b?("documentKey")
            Dim boeking = Rijen("boekingen", id).FirstOrDefault(Function(o) Getal(o("bookyearId")) = Getal(k?("bookyearKey")?("id")) AndAlso Getal(o("journalType")) = Getal(k?("journalType")) AndAlso
                                                                     Getal(o("journalNr")) = Getal(k?("journalSequenceNr")) AndAlso Getal(o("documentSequenceNr")) = Getal(k?("documentSequenceNr")))
            Dim f = boeking?("files").AsArray().FirstOrDefault(Function(x) String.Equals(Tx(x("fileName")), Tx(b("fileName")), StringComparison.OrdinalIgnoreCase))
            If f Is Nothing Then Throw New OctopusFout(404, "File not found.")
            bestand = Convert.FromBase64String(Tx(f("fileData")))
            Return Nothing
        End If
        Throw New OctopusFout(404, "Not found: " & pad)
    End Function

    Private Shared Function Sleutel(x As JsonObject) As JsonObject
        Return New JsonObject From {{"bookyearKey", New JsonObject From {{"id", Getal(x("bookyearId"))}}}, {"journalType", Getal(x("journalType"))},
            {"journalSequenceNr", Getal(x("journalNr"))}, {"documentSequenceNr", Getal(x("documentSequenceNr"))}}
    End Function

#End Region

End Class
