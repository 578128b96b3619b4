' Wraps the Octopus REST and FileSync APIs behind one connection object built from plugin
' settings: user, password, dossier ID and an optional base address. Every dossier-bound call goes
' through RestAsync or FileSyncAsync. These fetch a dossier token, logging in and opening the
' dossier when the token is missing, older than the validity window or refused with 401, and they
' retry a refused call once after a forced renewal. Token state is a Tokens object shared per user
' and dossier across instances through a static dictionary, guarded by one semaphore so parallel
' callers renew it only once. REST tokens are also written to a secret for later instances, and
' book years, VAT codes, accounts and the full relation list are cached per instance after their
' first fetch.
Imports System.Net.Http
Imports System.Text.Json

Namespace Boekhouding
    ''' <summary>
    '''     Laag onder de Octopus-integratie: aanmelden, dossier openen, de gedeelde auteurisatietokens bijhouden, de
    '''     Octopus-REST-API aanspreken en er de boekjaren, dagboeken, btw-codes, rekeningen, relaties, boekingen en de
    '''     bijhorende bestanden uit lezen.
    ''' </summary>
    Friend Class OctopusVerbinding

#Region "Contract"

        ''' <summary>
        ''' Base address of the REST API; the constructor swaps its host part when octopus.url is
        ''' set, keeping the path.
        ''' </summary>
        Friend Const RestUrl As String = "https://service.inaras.be/octopus-rest-api/v1/"
        ''' <summary>
        ''' Base address of the FileSync API, which has its own login and tokens; the host is
        ''' swapped the same way as for REST.
        ''' </summary>
        Friend Const FileSyncUrl As String = "https://service.inaras.be/octopus-filesync-api/v1/"
        ''' <summary>
        ''' Sent as the softwareHouseUuid header on the REST login, the dossier open and the
        ''' FileSync login.
        ''' </summary>
        Friend Const SoftwareHouseId As String = "00000000-0000-0000-0000-000000000000"
        ''' <summary>
        ''' Passed as the localeId query parameter when the REST dossier is opened.
        ''' </summary>
        Friend Const LocaleId As Integer = 1

        ''' <summary>
        ''' Tokens count as expired this many minutes after they were obtained, measured against
        ''' local Date.Now.
        ''' </summary>
        Private Const GeldigMinuten As Integer = 9
        ''' <summary>
        ''' Name of the secret under which BewaarAsync writes the REST tokens and from which
        ''' LeesBewaard reads them back.
        ''' </summary>
        Friend Const TokenGeheim As String = "octopus.tokens"

#End Region

        Private ReadOnly _ctx As StekkerContext
        ''' <summary>De adressen in gebruik: de vaste, of met de instelling octopus.url in de plaats van https://service.inaras.be.</summary>
        Private ReadOnly _restUrl, _fileSyncUrl As String
        ''' <summary>
        ''' Read once in the constructor; ControleerInstellingen refuses to log in while either is
        ''' empty.
        ''' </summary>
        Private ReadOnly _gebruiker, _wachtwoord As String
        ''' <summary>
        ''' Taken from Geheugen, so every instance with the same user and dossier reads and renews
        ''' the same token object.
        ''' </summary>
        Private ReadOnly _tokens As Tokens
        ''' <summary>
        ''' Nothing until BoekjarenAsync succeeds once; after that it is never refreshed for the
        ''' life of this instance.
        ''' </summary>
        Private _boekjaren As List(Of OctopusBoekjaar)
        ''' <summary>
        ''' Keyed by book year ID; each list is filled on the first BtwCodesAsync call for that
        ''' year.
        ''' </summary>
        Private ReadOnly _btwCodes As New Dictionary(Of Integer, List(Of String))
        ''' <summary>
        ''' Keyed by book year ID; each set is filled on the first RekeningenAsync call for that
        ''' year.
        ''' </summary>
        Private ReadOnly _rekeningen As New Dictionary(Of Integer, HashSet(Of Integer))
        ''' <summary>
        ''' Nothing until AlleRelatiesAsync runs; relations created later with MaakRelatieAsync are
        ''' not added.
        ''' </summary>
        Private _alleRelaties As List(Of OctopusRelatie)
        Friend ReadOnly Property Dossier As String

        ''' <summary>
        '''     De tokens per Octopus-gebruiker en dossier, gedeeld over de verbinding-instanties heen, zodat een koppeling
        '''     met een nog geldig token niet telkens opnieuw moet aanmelden.
        ''' </summary>
        Private Shared ReadOnly Geheugen As New Concurrent.ConcurrentDictionary(Of String, Tokens)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        '''     De gedeelde auteurisatietokens van de Octopus Rest-API en de Octopus FileSync-API (die een apart token hebben).
        '''     Het semafoor serialiseert het vernieuwen ervan, zodat parallelle REST-oproepen niet elk zelf opnieuw aanmelden.
        ''' </summary>
        Private Class Tokens
            ''' <summary>
            ''' One permit. DossierTokenAsync, TestAanmeldenAsync and FileSyncTokenAsync hold it
            ''' while they read or renew tokens, so the methods they call (AanmeldenAsync,
            ''' OpenDossierAsync) must not wait on it again, because the semaphore is not reentrant.
            ''' </summary>
            Public ReadOnly Slot As New Threading.SemaphoreSlim(1, 1)
            ''' <summary>
            ''' An empty token, or one without a time, counts as expired in Verlopen and triggers a
            ''' login.
            ''' </summary>
            Public Token As String = ""
            Public TokenTijd As Date?
            ''' <summary>
            ''' Cleared by AanmeldenAsync, so after every new login the dossier is reopened under
            ''' the new login token.
            ''' </summary>
            Public DossierToken As String = ""
            Public DossierTijd As Date?
            ''' <summary>
            ''' The four FileSync fields live only in memory; BewaarAsync and LeesBewaard handle
            ''' just the REST pair.
            ''' </summary>
            Public FsToken As String = ""
            Public FsTijd As Date?
            Public FsDossierToken As String = ""
            Public FsDossierTijd As Date?
        End Class

        ''' <summary>
        ''' Does not contact Octopus; it only reads the settings and attaches the shared token
        ''' state.
        ''' </summary>
        Friend Sub New(ctx As StekkerContext)
            _ctx = ctx
            _gebruiker = ctx.Waarde("octopus.gebruiker", "").Trim
            _wachtwoord = ctx.Geheim("octopus.wachtwoord")
            _Dossier = ctx.Waarde("octopus.dossier", "").Trim
            ' A trailing slash is dropped first, so that swapping it in for the fixed host in the
            ' base address does not produce a double slash before the API path.
            Dim adres = ctx.Waarde("octopus.url", "").Trim.TrimEnd("/"c)
            _restUrl = If(adres = "", RestUrl, RestUrl.Replace("https://service.inaras.be", adres))
            _fileSyncUrl = If(adres = "", FileSyncUrl, FileSyncUrl.Replace("https://service.inaras.be", adres))
            ' The key is user and dossier joined by a bar, for example "user1|42", compared
            ' case-insensitively; LeesBewaard only runs when no entry for that key exists yet in
            ' this process.
            _tokens = Geheugen.GetOrAdd($"{_gebruiker}|{Dossier}", Function(k) LeesBewaard())
        End Sub

        ''' <summary>
        '''     Verlopen als het tijdstip dat het (Octopus-)token gekregen werd meer dan de geldigheidsduur geleden is.
        ''' </summary>
        Private Shared Function Verlopen(token As String, tijd As Date?) As Boolean
            ' Example: a token obtained at 10:00 is valid through 10:09 and expired just after it;
            ' a blank token or a missing time is expired regardless of the clock.
            Return String.IsNullOrWhiteSpace(token) OrElse Not tijd.HasValue OrElse Date.Now > tijd.Value.AddMinutes(GeldigMinuten)
        End Function

        ''' <summary>
        '''     De bewaarde tokens ophalen, als ze nog van dezelfde gebruiker en hetzelfde dossier komen. Onleesbare gegevens
        '''     zijn geen fout: dan wordt er opnieuw aangemeld.
        ''' </summary>
        Private Function LeesBewaard() As Tokens
            ' Starts empty, so every early return or failure yields tokens that Verlopen treats as
            ' expired, which leads to a fresh login.
            Dim t As New Tokens
            Try
                Dim json = _ctx.Geheim(TokenGeheim)
                ' No stored secret yet, so there is nothing to reuse.
                If json = "" Then Return t
                Using doc = JsonDocument.Parse(json)
                    Dim wortel = doc.RootElement
                    ' The secret has one fixed name rather than one per user and dossier, so
                    ' tokens stored for another user or dossier are ignored here.
                    If OctopusJs.Tekst(wortel, "gebruiker") <> _gebruiker OrElse OctopusJs.Tekst(wortel, "dossier") <> Dossier Then Return t
                    t.Token = OctopusJs.Tekst(wortel, "token")
                    ' Times were written in round-trip format by BewaarAsync; an unparsable value
                    ' becomes Nothing, which Verlopen treats as expired.
                    t.TokenTijd = Tijd(OctopusJs.Tekst(wortel, "tokenTijd"))
                    t.DossierToken = OctopusJs.Tekst(wortel, "dossierToken")
                    t.DossierTijd = Tijd(OctopusJs.Tekst(wortel, "dossierTokenTijd"))
                End Using
            Catch ex As Exception
                ' Any exception, including one from reading the secret, is only logged, and the
                ' empty or partly filled tokens are returned.
                _ctx.Log.Invoke("Octopus: bewaarde tokens onleesbaar, opnieuw aanmelden")
            End Try
            Return t
        End Function

        Private Shared Function Tijd(s As String) As Date?
            Dim d As Date
            ' Only the exact round-trip "o" format is accepted, and RoundtripKind keeps the Kind
            ' that was written; any other text gives Nothing.
            Return If(Date.TryParseExact(s, "o", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind, d), d, CType(Nothing, Date?))
        End Function

        Private Sub ControleerInstellingen()
            ' Status 0 in OctopusFout marks an error that did not come from an HTTP response.
            If _gebruiker = "" OrElse _wachtwoord = "" Then Throw New OctopusFout("Vul de gebruiker en het wachtwoord van Octopus in (tabblad Instellingen).", 0)
            If Dossier = "" Then Throw New OctopusFout("Vul het dossier-ID van Octopus in (tabblad Instellingen).", 0)
        End Sub

        Private Shared Function Gelukt(status As Integer) As Boolean
            ' Only 2xx counts as success; redirects and all error statuses do not.
            Return status >= 200 AndAlso status <= 299
        End Function

        Friend Shared Function Kort(s As String) As String
            ' Nothing becomes empty and line breaks become spaces, so server text fits into
            ' single-line error messages.
            s = If(s, "").Replace(vbCr, " ").Replace(vbLf, " ").Trim
            ' Example: a 600-character body becomes its first 500 characters plus an ellipsis; an
            ' empty body becomes the placeholder text.
            Return If(s.Length <= 500, If(s = "", "(geen uitleg)", s), s.Substring(0, 500) & "…")
        End Function

        Private ReadOnly Property DossierPad As String
            Get
                ' The dossier ID is escaped so it stays one path segment; FileSync calls append
                ' this same path after their own base address.
                Return $"dossiers/{Uri.EscapeDataString(Dossier)}/"
            End Get
        End Property

        Private Shared Function LeesRelatie(e As JsonElement) As OctopusRelatie
            ' Both IDs sit in a nested object; the relation ID is one level deeper, under
            ' relationKey.id.
            Dim sleutel = OctopusJs.Eig(e, "relationIdentificationServiceData")
            ' MaakRelatieAsync relies on the Id read here and treats 0 as no ID returned.
            Return New OctopusRelatie With {.Id = OctopusJs.Getal(OctopusJs.Eig(sleutel, "relationKey"), "id"), .ExternId = OctopusJs.Getal(sleutel, "externalRelationId"), .Naam = OctopusJs.Tekst(e, "name"), .Voornaam = OctopusJs.Tekst(e, "firstName"), .Btw = OctopusJs.Tekst(e, "vatNr"), .Straat = OctopusJs.Tekst(e, "streetAndNr"), .Postcode = OctopusJs.Tekst(e, "postalCode"), .Gemeente = OctopusJs.Tekst(e, "city"), .Land = OctopusJs.Tekst(e, "country"), .Email = OctopusJs.Tekst(e, "email"), .Klant = OctopusJs.Bool(e, "client"), .Leverancier = OctopusJs.Bool(e, "supplier")}
        End Function

        Friend Function BoekAsync(json As String) As Task(Of (Status As Integer, Body As String))
            ' Nothing for the CancellationToken parameter gives the default token, so this call
            ' cannot be cancelled; the raw status and body go back to the caller to interpret.
            Return RestAsync(HttpMethod.Post, $"{DossierPad}buysellbookings", json, Nothing)
        End Function

        Private Shared Function LeesTekstEigenschap(json As String, naam As String) As String
            ' Only JSON syntax errors are caught; they fall through to the same error as a missing
            ' or empty property.
            Try
                Using doc = JsonDocument.Parse(json)
                    Dim v = OctopusJs.Tekst(doc.RootElement, naam)
                    If v <> "" Then Return v
                End Using
            Catch ex As JsonException
            End Try
            ' Reached whenever the named property is absent, empty or the body is not JSON.
            Throw New OctopusFout($"Octopus FileSync gaf geen {naam} terug.", 0)
        End Function

        ''' <summary>
        '''     Aanmelden bij Octopus met de gebruikersgegevens van de instellingen en het antwoordtoken bewaren.
        ''' </summary>
        Private Async Function AanmeldenAsync(ct As Threading.CancellationToken) As Task
            ' Callers already hold the semaphore; this only fails fast on empty settings, before
            ' any request is sent.
            ControleerInstellingen()
            Dim r As New HttpRequestMessage(HttpMethod.Post, _restUrl & "authentication")
            r.Headers.Add("softwareHouseUuid", SoftwareHouseId)
            ' The body is an object with user and password fields, built with OctopusJson so the
            ' values are JSON-escaped.
            r.Content = New StringContent(New OctopusJson().Begin().Name("user").Tekst(_gebruiker).Name("password").Tekst(_wachtwoord).Einde.ToString(), Text.Encoding.UTF8, "application/json")
            Dim antwoord = Await StuurAsync(r, ct)
            If Not Gelukt(antwoord.Status) Then Throw New OctopusFout($"Aanmelden bij Octopus lukt niet ({antwoord.Status}): {Kort(antwoord.Body)}", antwoord.Status)
            Dim token As String = Nothing
            Try
                Using doc = JsonDocument.Parse(antwoord.Body)
                    Dim wortel = doc.RootElement
                    ' The token is looked for under value, then token, then result.value; the
                    ' first one present wins.
                    Dim waarde = OctopusJs.Eig(wortel, "value")
                    If waarde.ValueKind = JsonValueKind.Undefined Then waarde = OctopusJs.Eig(wortel, "token")
                    If waarde.ValueKind = JsonValueKind.Undefined Then waarde = OctopusJs.Eig(OctopusJs.Eig(wortel, "result"), "value")
                    If waarde.ValueKind = JsonValueKind.String Then
                        token = waarde.GetString()
                    ElseIf waarde.ValueKind <> JsonValueKind.Undefined AndAlso waarde.ValueKind <> JsonValueKind.Null Then
                        ' A non-string value, such as an object or a number, is kept as its raw
                        ' JSON text.
                        token = waarde.GetRawText()
                    End If
                End Using
            Catch ex As JsonException
                Throw New OctopusFout("Het antwoord van Octopus op het aanmelden is geen JSON.", 0)
            End Try
            If String.IsNullOrWhiteSpace(token) Then Throw New OctopusFout("Octopus gaf bij het aanmelden geen token terug.", 0)
            ' Surrounding braces are trimmed, so "{abc}" is stored as "abc"; this matters for a
            ' token taken from raw JSON text.
            _tokens.Token = token.Trim("{"c, "}"c)
            _tokens.TokenTijd = Date.Now
            ' Clearing the dossier token forces OpenDossierAsync to run again under the new login;
            ' nothing is saved here, as OpenDossierAsync persists both tokens after a successful
            ' open.
            _tokens.DossierToken = ""
            _tokens.DossierTijd = Nothing
        End Function

        ''' <summary>
        '''     Het dossier openen dat in de instelling is ingevuld en het antwoordtoken bewaren. Is het token onderweg
        '''     geweigerd, dan wordt er opnieuw aangemeld en opnieuw geprobeerd.
        ''' </summary>
        Private Async Function OpenDossierAsync(ct As Threading.CancellationToken) As Task
            ControleerInstellingen()
            ' A still-valid login token is reused, so the open costs only one request.
            If Verlopen(_tokens.Token, _tokens.TokenTijd) Then Await AanmeldenAsync(ct)
            Dim antwoord As (Status As Integer, Body As String) = Nothing
            Dim poging = 1
            ' At most two attempts: a first 401 triggers a fresh login and a second POST, and any
            ' second response, including another 401, leaves the loop and reaches the status check
            ' below.
            Do
                Dim r As New HttpRequestMessage(HttpMethod.Post, $"{_restUrl}dossiers?dossierId={Uri.EscapeDataString(Dossier)}&localeId={LocaleId}")
                r.Headers.Add("softwareHouseUuid", SoftwareHouseId)
                ' This call authenticates with the login token; later REST calls use the dossier
                ' token instead.
                r.Headers.Add("Token", _tokens.Token)
                r.Headers.Accept.Add(New Headers.MediaTypeWithQualityHeaderValue("application/json"))
                antwoord = Await StuurAsync(r, ct)
                If antwoord.Status = 401 AndAlso poging < 2 Then
                    _ctx.Log.Invoke("Octopus: token geweigerd bij het openen van het dossier, opnieuw aanmelden")
                    Await AanmeldenAsync(ct)
                Else
                    Exit Do
                End If
                poging += 1
            Loop
            If Not Gelukt(antwoord.Status) Then Throw New OctopusFout($"Het dossier {Dossier} openen in Octopus lukt niet ({antwoord.Status}): {Kort(antwoord.Body)}", antwoord.Status)
            Dim token As String = Nothing
            Try
                Using doc = JsonDocument.Parse(antwoord.Body)
                    With doc.RootElement
                        If .ValueKind = JsonValueKind.Object Then
                            ' The property named dossiertoken in any letter case is taken first.
                            For Each eig As JsonProperty In .EnumerateObject
                                If eig.Name.Equals("dossiertoken", StringComparison.OrdinalIgnoreCase) Then token = OctopusJs.AlsTekst(eig.Value) : Exit For
                            Next
                            If token Is Nothing Then
                                ' Fallback: the first property whose name contains both "dossier"
                                ' and "token", such as dossierTokenValue.
                                For Each eig As JsonProperty In .EnumerateObject
                                    If eig.Name.IndexOf("dossier", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso eig.Name.IndexOf("token", StringComparison.OrdinalIgnoreCase) >= 0 Then token = OctopusJs.AlsTekst(eig.Value) : Exit For
                                Next
                            End If
                        End If
                    End With
                End Using
            Catch ex As JsonException
                Throw New OctopusFout("Het antwoord van Octopus op het openen van het dossier is geen JSON.", 0)
            End Try
            ' A root that is not a JSON object leaves token Nothing and ends here.
            If String.IsNullOrWhiteSpace(token) Then Throw New OctopusFout("Octopus gaf bij het openen van het dossier geen dossiertoken terug.", 0)
            _tokens.DossierToken = token
            _tokens.DossierTijd = Date.Now
            ' Both REST tokens are persisted only after a successful open, so a new instance can
            ' reuse them through LeesBewaard.
            Await BewaarAsync()
        End Function

        ''' <summary>
        '''     Een geldig dossiertoken, indien nodig (opnieuw) aanmelden en openen. <paramref name="vernieuw" /> forceert het
        '''     (opnieuw) openen van het dossier; het semafoor serialiseert parallelle oproepen.
        ''' </summary>
        Private Async Function DossierTokenAsync(vernieuw As Boolean, ct As Threading.CancellationToken) As Task(Of String)
            ' A caller that waits here while another renews will, once inside, find a fresh token
            ' and skip the reopen, unless vernieuw is set.
            Await _tokens.Slot.WaitAsync(ct)
            Try
                ' vernieuw reopens even a token that has not yet expired, as RestAsync asks after
                ' a 401; the reopen itself logs in first if the login token has expired too.
                If vernieuw OrElse Verlopen(_tokens.DossierToken, _tokens.DossierTijd) Then Await OpenDossierAsync(ct)
                Return _tokens.DossierToken
            Finally
                _tokens.Slot.Release()
            End Try
        End Function

        ''' <summary>
        '''     Aanmelden en het dossier openen, waardoor fouten in de instellingen, rechten of een blokkering meteen naar
        '''     boven komen.
        ''' </summary>
        Friend Async Function TestAanmeldenAsync(ct As Threading.CancellationToken) As Task
            Await _tokens.Slot.WaitAsync(ct)
            Try
                ' Always logs in anew, ignoring cached tokens, so wrong settings or missing rights
                ' show up immediately; the open that follows also persists the tokens.
                Await AanmeldenAsync(ct)
                Await OpenDossierAsync(ct)
            Finally
                _tokens.Slot.Release()
            End Try
        End Function

        Private Async Function BewaarAsync() As Task
            ' Without a save callback the tokens stay in memory only, shared through Geheugen
            ' within this process.
            If _ctx.BewaarGeheimAsync Is Nothing Then Return
            ' The field names match what LeesBewaard reads; a missing time is written as an empty
            ' string, which Tijd reads back as Nothing.
            Dim json = New OctopusJson().Begin().Name("gebruiker").Tekst(_gebruiker).Name("dossier").Tekst(Dossier).Name("token").Tekst(_tokens.Token).Name("tokenTijd").Tekst(If(_tokens.TokenTijd?.ToString("o", Globalization.CultureInfo.InvariantCulture), "")).Name("dossierToken").Tekst(_tokens.DossierToken).Name("dossierTokenTijd").Tekst(If(_tokens.DossierTijd?.ToString("o", Globalization.CultureInfo.InvariantCulture), "")).Einde().ToString()
            Try
                ' A failed save is only logged, and the tokens stay usable in memory.
                Await _ctx.BewaarGeheimAsync(TokenGeheim, json)
            Catch ex As Exception
                _ctx.Log.Invoke("Octopus: tokens bewaren lukte niet: " & ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Error statuses come back as a value, not an exception; network failures and cancellation
        ''' from SendAsync still propagate.
        ''' </summary>
        Private Async Function StuurAsync(r As HttpRequestMessage, ct As Threading.CancellationToken) As Task(Of (Status As Integer, Body As String))
            ' The request is disposed after sending, so each attempt in the retry loops builds a
            ' new one.
            Using r
                Using antwoord = Await _ctx.Http.SendAsync(r, ct)
                    ' The body is read fully before the response is disposed.
                    Return (CInt(antwoord.StatusCode), Await antwoord.Content.ReadAsStringAsync(ct))
                End Using
            End Using
        End Function

        ''' <summary>
        '''     Een REST-oproep richting het geopende dossier, met het dossiertoken in de headers. Is het dossiertoken
        '''     verlopen, dan wordt het vernieuwd en de oproep herhaald. Foutstatussen zijn geen uitzondering; de aanroeper
        '''     leest de uitleg van de fout zelf uit de JSON.
        ''' </summary>
        Friend Async Function RestAsync(methode As HttpMethod, pad As String, json As String, ct As Threading.CancellationToken) As Task(Of (Status As Integer, Body As String))
            Dim antwoord As (Status As Integer, Body As String) = Nothing
            Dim poging = 1
            Do
                ' The second attempt passes True, forcing a dossier reopen. Trace: the first send
                ' gets 401, it is logged, poging becomes 2, the dossier is reopened and the call
                ' is resent, and that second response is returned whatever its status.
                Dim dossierToken = Await DossierTokenAsync(poging = 2, ct)
                ' A new request per attempt, because a sent request cannot be sent again and
                ' StuurAsync has already disposed it.
                Dim r As New HttpRequestMessage(methode, _restUrl & pad)
                r.Headers.Add("dossierToken", dossierToken)
                r.Headers.Accept.Add(New Headers.MediaTypeWithQualityHeaderValue("application/json"))
                ' Nothing means no body, as for the GET calls from RestJsonAsync.
                If json IsNot Nothing Then r.Content = New StringContent(json, Text.Encoding.UTF8, "application/json")
                antwoord = Await StuurAsync(r, ct)
                ' Only 401 is retried; every other status, and a second 401, goes back to the
                ' caller.
                If antwoord.Status <> 401 OrElse poging >= 2 Then Exit Do
                If poging = 1 Then _ctx.Log.Invoke("Octopus: 401, dossiertoken vernieuwen en opnieuw proberen")
                poging += 1
            Loop
            Return antwoord
        End Function

        ''' <summary>
        '''     Een REST-oproep waarvan het antwoord een JSON is. Een onvindbaar resultaat (status 404) is leeg op te vragen
        '''     via <paramref name="nietGevondenIsLeeg" />; alle andere foutstatussen zijn een fout.
        ''' </summary>
        Private Async Function RestJsonAsync(pad As String, wat As String, ct As Threading.CancellationToken, Optional nietGevondenIsLeeg As Boolean = False) As Task(Of JsonDocument)
            Dim antwoord = Await RestAsync(HttpMethod.Get, pad, Nothing, ct)
            ' Returns Nothing for 404 only when asked, so those callers must check for Nothing
            ' before using the document.
            If antwoord.Status = 404 AndAlso nietGevondenIsLeeg Then Return Nothing
            If Not Gelukt(antwoord.Status) Then Throw New OctopusFout($"{wat} ophalen uit Octopus lukt niet ({antwoord.Status}): {Kort(antwoord.Body)}", antwoord.Status)
            Try
                ' The caller owns the document and disposes it; every caller here does so with
                ' Using.
                Return JsonDocument.Parse(antwoord.Body)
            Catch ex As JsonException
                Throw New OctopusFout($"{wat}: het antwoord van Octopus is geen JSON.", 0)
            End Try
        End Function

        ''' <summary>
        '''     De boekjaren met hun periodes uit Octopus ophalen en in het geheugen houden.
        ''' </summary>
        Friend Async Function BoekjarenAsync(ct As Threading.CancellationToken) As Task(Of List(Of OctopusBoekjaar))
            ' The cached list is returned as the same instance, so changes made by a caller show
            ' up in later calls.
            If _boekjaren IsNot Nothing Then Return _boekjaren
            Dim lijst As New List(Of OctopusBoekjaar)
            Using doc = Await RestJsonAsync($"{DossierPad}bookyears", "De boekjaren", ct)
                For Each e In OctopusJs.Lijst(doc.RootElement)
                    ' The ID comes from the nested bookyearKey.id; the closed flag is kept so
                    ' callers can tell closed years apart.
                    Dim bj As New OctopusBoekjaar With {.Id = OctopusJs.Getal(OctopusJs.Eig(e, "bookyearKey"), "id"), .Omschrijving = OctopusJs.Tekst(e, "bookyearDescription"), .Afgesloten = OctopusJs.Bool(e, "closed")}
                    For Each p In OctopusJs.Lijst(OctopusJs.Eig(e, "periods"))
                        ' Each period becomes a tuple of period number, start and end; a missing
                        ' date becomes the default Date value.
                        bj.Periodes.Add((OctopusJs.Getal(p, "bookyearPeriod"), OctopusJs.Datum(p, "startDate").GetValueOrDefault(), OctopusJs.Datum(p, "endDate").GetValueOrDefault()))
                    Next
                    lijst.Add(bj)
                Next
            End Using
            ' The cache is set only after the whole answer is parsed, so a failed fetch leaves it
            ' empty and the next call tries again.
            _boekjaren = lijst
            Return lijst
        End Function

        ''' <summary>
        '''     De dagboeken van een boekjaar uit Octopus ophalen, met per dagboek de sleutel, de code, de naam en het laatste
        '''     geboekte documentnummer.
        ''' </summary>
        Friend Async Function DagboekenAsync(boekjaarId As Integer, ct As Threading.CancellationToken) As Task(Of List(Of (Id As String, Afkorting As String, Naam As String, LaatsteVolgnummer As Integer)))
            ' Not cached: every call queries Octopus, so the last booked number is current each
            ' time.
            Dim lijst As New List(Of (Id As String, Afkorting As String, Naam As String, LaatsteVolgnummer As Integer))
            Using doc = Await RestJsonAsync($"{DossierPad}bookyears/{boekjaarId}/journals", $"De dagboeken van boekjaar {boekjaarId}", ct)
                For Each e In OctopusJs.Lijst(doc.RootElement)
                    ' Id holds journalKey, Afkorting the code; LaatsteNummerAsync matches on Id,
                    ' not on the code.
                    lijst.Add((OctopusJs.Tekst(e, "journalKey"), OctopusJs.Tekst(e, "code"), OctopusJs.Tekst(e, "name"), OctopusJs.Getal(e, "lastBookedDocumentNr")))
                Next
            End Using
            Return lijst
        End Function

        ''' <summary>
        '''     Het laatste gebruikte nummer van het dagboek <paramref name="dagboek" /> in het boekjaar uit Octopus ophalen.
        ''' </summary>
        Friend Async Function LaatsteNummerAsync(boekjaarId As Integer, dagboek As String, ct As Threading.CancellationToken) As Task(Of Integer)
            ' Fetches all journals of the year afresh and keeps those whose journalKey equals the
            ' given value.
            Dim lijst = (Await DagboekenAsync(boekjaarId, ct)).Where(Function(x) x.Id = dagboek).ToList
            If lijst.Count = 0 Then Throw New OctopusFout($"Dagboek '{dagboek}' niet gevonden in boekjaar {boekjaarId} van Octopus.", 0)
            ' If several journals share the key, the first one in the answer is used.
            Return lijst(0).LaatsteVolgnummer
        End Function

        ''' <summary>
        '''     De btw-codes van een boekjaar uit Octopus ophalen, per boekjaar in het geheugen bijgehouden.
        ''' </summary>
        Friend Async Function BtwCodesAsync(boekjaarId As Integer, ct As Threading.CancellationToken) As Task(Of List(Of String))
            Dim lijst As List(Of String) = Nothing
            ' A year already fetched is served from memory, including one that came back empty.
            If _btwCodes.TryGetValue(boekjaarId, lijst) Then Return lijst
            lijst = New List(Of String)
            Using doc = Await RestJsonAsync($"{DossierPad}vatcodes?bookyearId={boekjaarId}", "De btw-codes", ct)
                For Each e In OctopusJs.Lijst(doc.RootElement)
                    Dim code = OctopusJs.Eig(e, "code")
                    ' Entries whose code is missing or not a JSON string are skipped.
                    If code.ValueKind = JsonValueKind.String Then lijst.Add(code.GetString())
                Next
            End Using
            _btwCodes(boekjaarId) = lijst
            Return lijst
        End Function

        ''' <summary>
        '''     De nummers (ID) van de rekeningen van een boekjaar uit Octopus ophalen, per boekjaar in het geheugen
        '''     bijgehouden.
        ''' </summary>
        Friend Async Function RekeningenAsync(boekjaarId As Integer, ct As Threading.CancellationToken) As Task(Of HashSet(Of Integer))
            Dim lijst As HashSet(Of Integer) = Nothing
            If _rekeningen.TryGetValue(boekjaarId, lijst) Then Return lijst
            lijst = New HashSet(Of Integer)
            ' Sent as a GET with the book year as query parameter; a 404 here is an error, not an
            ' empty result.
            Using doc = Await RestJsonAsync($"{DossierPad}accounts?bookyearId={boekjaarId}", "De rekeningen", ct)
                For Each e In OctopusJs.Lijst(doc.RootElement)
                    ' The set keeps each account ID once, read from the nested accountKey.id.
                    lijst.Add(OctopusJs.Getal(OctopusJs.Eig(e, "accountKey"), "id"))
                Next
            End Using
            _rekeningen(boekjaarId) = lijst
            Return lijst
        End Function

        ''' <summary>
        '''     De relaties uit Octopus ophalen, geheel of voorgefilterd op het relatie-ID en/of het extern relatie-ID.
        ''' </summary>
        Friend Async Function RelatiesAsync(ct As Threading.CancellationToken, Optional relatieId As Integer? = Nothing, Optional externId As Integer? = Nothing) As Task(Of List(Of OctopusRelatie))
            Dim filters As New List(Of String)
            ' Example: relatieId 5 and externId 7 give "relations?relationId=5&extRelationId=7";
            ' without either, all relations of the dossier are requested.
            If relatieId.HasValue Then filters.Add($"relationId={relatieId.Value}")
            If externId.HasValue Then filters.Add($"extRelationId={externId.Value}")
            Dim lijst As New List(Of OctopusRelatie)
            ' 404 is read as no match, so a filter that finds nothing returns an empty list
            ' instead of throwing.
            Using doc = Await RestJsonAsync($"{DossierPad}relations" & If(filters.Count > 0, "?" & String.Join("&", filters), ""), "De relaties", ct, True)
                If doc Is Nothing Then Return lijst
                For Each e In OctopusJs.Lijst(doc.RootElement)
                    lijst.Add(LeesRelatie(e))
                Next
            End Using
            Return lijst
        End Function

        ''' <summary>
        '''     Alle relaties van het dossier uit Octopus, in het geheugen bewaard voor de levensduur van de verbinding.
        ''' </summary>
        Friend Async Function AlleRelatiesAsync(ct As Threading.CancellationToken) As Task(Of List(Of OctopusRelatie))
            ' The first call fetches every relation without filters; later calls return that same
            ' list until the instance is dropped.
            If _alleRelaties Is Nothing Then _alleRelaties = Await RelatiesAsync(ct)
            Return _alleRelaties
        End Function

        ''' <summary>
        '''     Een nieuwe relatie in Octopus aanmaken, met als resultaat het aan de relatie toegekende ID.
        ''' </summary>
        Friend Async Function MaakRelatieAsync(json As String, ct As Threading.CancellationToken) As Task(Of Integer)
            ' PUT on the relations path creates the relation; json is sent unchanged as the body.
            Dim antwoord = Await RestAsync(HttpMethod.Put, $"{DossierPad}relations", json, ct)
            If Not Gelukt(antwoord.Status) Then Throw New OctopusFout($"Kon relatie niet aanmaken in Octopus ({antwoord.Status}): {Kort(antwoord.Body)}", antwoord.Status)
            ' id stays 0 when the body is not JSON or lacks the nested ID, and that leads to the
            ' error below.
            Dim id As Integer
            Try
                Using doc = JsonDocument.Parse(antwoord.Body)
                    id = LeesRelatie(doc.RootElement).Id
                End Using
            Catch ex As JsonException
            End Try
            ' A success status without a usable ID is still treated as a failure, with the body
            ' shown in the message.
            If id = 0 Then Throw New OctopusFout($"Octopus maakte de relatie aan, maar gaf geen relatie-ID terug: {Kort(antwoord.Body)}", 0)
            Return id
        End Function

        ''' <summary>
        '''     Alle boekingen in Octopus ophalen die na <paramref name="sinds" /> van een boekjaar gewijzigd werden, voor het
        '''     dagboektype <paramref name="dagboekType" />.
        ''' </summary>
        Friend Async Function GewijzigdeBoekingenAsync(boekjaarId As Integer, dagboekType As Integer, sinds As Date, ct As Threading.CancellationToken) As Task(Of List(Of OctopusGewijzigd))
            ' Formatted to milliseconds with the invariant culture; the space between date and
            ' time is sent as %20, as the only character escaped here.
            Dim tijd = sinds.ToString("yyyy-MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture).Replace(" ", "%20")
            Dim lijst As New List(Of OctopusGewijzigd)
            ' 404 means nothing changed since the given time and yields an empty list.
            Using doc = Await RestJsonAsync($"{DossierPad}bookyears/{boekjaarId}/bookings/modified?journalTypeId={dagboekType}&modifiedTimeStamp={tijd}", "De gewijzigde boekingen", ct, True)
                If doc Is Nothing Then Return lijst
                ' The bookings sit in the modifiedBookings array of the root object.
                For Each e In OctopusJs.Lijst(OctopusJs.Eig(doc.RootElement, "modifiedBookings"))
                    ' Most keys are read from nested objects, but accountKey is read as a number
                    ' directly on the booking.
                    lijst.Add(New OctopusGewijzigd With {.BoekjaarId = OctopusJs.Getal(OctopusJs.Eig(e, "bookyearKey"), "id"), .DagboekType = OctopusJs.Getal(e, "journalType"), .DagboekNr = OctopusJs.Getal(e, "journalNr"), .Volgnummer = OctopusJs.Getal(e, "documentSequenceNr"), .Documentdatum = OctopusJs.Datum(e, "documentDate"), .Vervaldatum = OctopusJs.Datum(e, "expiryDate"), .RelatieId = OctopusJs.Getal(OctopusJs.Eig(e, "relationKey"), "id"), .Commentaar = OctopusJs.Tekst(e, "comment"), .Referentie = OctopusJs.Tekst(e, "reference"), .Rekening = OctopusJs.Getal(e, "accountKey"), .Documentbedrag = OctopusJs.Dec(e, "documentAmount")})
                Next
            End Using
            Return lijst
        End Function

        ''' <summary>
        '''     Het token voor Octopus FileSync ophalen, eerst aanmelden en dan het dossier openen. Het is niet hetzelfde als het
        '''     token van Octopus REST, maar de inloggegevens en het dossier-ID zijn wel hetzelfde.
        ''' </summary>
        Private Async Function FileSyncTokenAsync(vernieuw As Boolean, ct As Threading.CancellationToken) As Task(Of String)
            Await _tokens.Slot.WaitAsync(ct)
            Try
                ' A still-valid FileSync dossier token is returned without any request.
                If Not vernieuw AndAlso Not Verlopen(_tokens.FsDossierToken, _tokens.FsDossierTijd) Then Return _tokens.FsDossierToken
                ControleerInstellingen()
                ' The FileSync login runs only when forced or when its own token has expired; the
                ' REST tokens are neither used nor changed.
                If vernieuw OrElse Verlopen(_tokens.FsToken, _tokens.FsTijd) Then
                    Dim r As New HttpRequestMessage(HttpMethod.Post, _fileSyncUrl & "authentication")
                    r.Headers.Add("softwareHouseUuid", SoftwareHouseId)
                    r.Headers.Accept.Add(New Headers.MediaTypeWithQualityHeaderValue("application/json"))
                    r.Content = New StringContent(New OctopusJson().Begin().Name("user").Tekst(_gebruiker).Name("password").Tekst(_wachtwoord).Einde.ToString(), Text.Encoding.UTF8, "application/json")
                    Dim antwoord = Await StuurAsync(r, ct)
                    ' Unlike the other login errors, the response body is not part of this
                    ' message.
                    If Not Gelukt(antwoord.Status) Then Throw New OctopusFout($"Aanmelden bij Octopus FileSync lukt niet ({antwoord.Status}).", antwoord.Status)
                    _tokens.FsToken = LeesTekstEigenschap(antwoord.Body, "token")
                    _tokens.FsTijd = Date.Now
                End If
                ' Whenever the dossier token is renewed, the dossier is reconnected with the
                ' FileSync login token, even if that login was reused.
                Dim r2 As New HttpRequestMessage(HttpMethod.Post, $"{_fileSyncUrl}authentication/connect?dossierId={Uri.EscapeDataString(Dossier)}")
                r2.Headers.Add("Token", _tokens.FsToken)
                r2.Headers.Accept.Add(New Headers.MediaTypeWithQualityHeaderValue("application/json"))
                Dim antwoord2 = Await StuurAsync(r2, ct)
                If Not Gelukt(antwoord2.Status) Then Throw New OctopusFout($"Het dossier openen in Octopus FileSync lukt niet ({antwoord2.Status}): {Kort(antwoord2.Body)}", antwoord2.Status)
                ' The connect answer must carry a non-empty dossierToken, or LeesTekstEigenschap
                ' throws.
                _tokens.FsDossierToken = LeesTekstEigenschap(antwoord2.Body, "dossierToken")
                _tokens.FsDossierTijd = Date.Now
                Return _tokens.FsDossierToken
            Finally
                _tokens.Slot.Release()
            End Try
        End Function

        ''' <summary>
        '''     Een FileSync-oproep sturen met een geldig dossiertoken. Is het dossiertoken verlopen, dan wordt het vernieuwd en
        '''     de oproep herhaald.
        ''' </summary>
        Private Async Function FileSyncAsync(maak As Func(Of String, HttpRequestMessage), ct As Threading.CancellationToken) As Task(Of HttpResponseMessage)
            ' The response is returned undisposed; the caller owns it and must dispose it.
            Dim antwoord As HttpResponseMessage = Nothing
            Dim poging = 1
            Do
                Dim dossierToken = Await FileSyncTokenAsync(poging = 2, ct)
                ' maak builds a fresh request around the current token on each attempt; the
                ' request is disposed after sending, while the response is kept.
                Using r = maak(dossierToken)
                    antwoord = Await _ctx.Http.SendAsync(r, ct)
                End Using
                ' Only a 401 on the first attempt is retried, after a forced token renewal; every
                ' other status is left to the caller.
                If antwoord.StatusCode <> Net.HttpStatusCode.Unauthorized OrElse poging = 2 Then Exit Do
                ' The refused first response is disposed before the retry, so only the last
                ' response is ever handed back.
                antwoord.Dispose()
                poging += 1
            Loop
            Return antwoord
        End Function

        ''' <summary>
        '''     De bestanden van de boekingen van een boekjaar uit Octopus ophalen die na <paramref name="sinds" />
        '''     aangepast of bijgekomen zijn.
        ''' </summary>
        Friend Async Function BoekingsbestandenAsync(boekjaarId As Integer, sinds As Date, ct As Threading.CancellationToken) As Task(Of List(Of OctopusBestand))
            ' Seconds precision, unlike the REST variant, and the whole value is escaped, so the
            ' space and the colons are encoded too.
            Dim tijd = Uri.EscapeDataString(sinds.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture))
            Using antwoord = Await FileSyncAsync(Function(token)
                                                     ' The FileSync base address followed by the same
                                                     ' dossier path used for REST calls.
                                                     Dim r As New HttpRequestMessage(HttpMethod.Get, $"{_fileSyncUrl}{DossierPad}bookingfiles?bookyearId={boekjaarId}&modifiedTimeStamp={tijd}")
                                                     r.Headers.Add("dossierToken", token)
                                                     r.Headers.Accept.Add(New Headers.MediaTypeWithQualityHeaderValue("application/json"))
                                                     Return r
                                                 End Function, ct)
                ' The body is read before the status check so the server's error text can go into
                ' the message.
                Dim json = Await antwoord.Content.ReadAsStringAsync(ct)
                If Not antwoord.IsSuccessStatusCode Then Throw New OctopusFout($"De bestanden ophalen uit Octopus FileSync lukt niet ({CInt(antwoord.StatusCode)}): {Kort(json)}", CInt(antwoord.StatusCode))
                Dim lijst As New List(Of OctopusBestand)
                ' Parse errors here are not caught and reach the caller as a JsonException.
                Using doc = JsonDocument.Parse(json)
                    Dim wortel = doc.RootElement
                    ' The root may be the array itself or an object holding it under
                    ' modifiedFiles.
                    If wortel.ValueKind = JsonValueKind.Object Then wortel = OctopusJs.Eig(wortel, "modifiedFiles")
                    For Each e In OctopusJs.Lijst(wortel)
                        Dim sleutel = OctopusJs.Eig(e, "documentKey")
                        ' The booking's keys are read from the nested documentKey; the file name
                        ' sits on the entry itself.
                        lijst.Add(New OctopusBestand With {.BoekjaarId = OctopusJs.Getal(OctopusJs.Eig(sleutel, "bookyearKey"), "id"), .DagboekType = OctopusJs.Getal(sleutel, "journalType"), .DagboekNr = OctopusJs.Getal(sleutel, "journalSequenceNr"), .Volgnummer = OctopusJs.Getal(sleutel, "documentSequenceNr"), .Naam = OctopusJs.Tekst(e, "fileName")})
                    Next
                End Using
                Return lijst
            End Using
        End Function

        ''' <summary>
        '''     De inhoud van een boekingsbestand uit Octopus ophalen. Is het bestand (nog) niet op Octopus, dan is dat een
        '''     uitzondering.
        ''' </summary>
        Friend Async Function DownloadAsync(boekjaarId As Integer, dagboekType As Integer, dagboekNr As Integer, volgnummer As Integer, bestandsnaam As String, ct As Threading.CancellationToken) As Task(Of Byte())
            ' The body holds documentKey with a nested bookyearKey.id, journalType,
            ' journalSequenceNr and documentSequenceNr, then fileName and an empty
            ' fileSubDirectoryList array.
            Dim aanvraag = New OctopusJson().Begin().Name("documentKey").Begin().Name("bookyearKey").Begin().Name("id").Getal(boekjaarId).Einde().Name("journalType").Getal(dagboekType).Name("journalSequenceNr").Getal(dagboekNr).Name("documentSequenceNr").Getal(volgnummer).Einde().Name("fileName").Tekst(bestandsnaam).Name("fileSubDirectoryList").BeginLijst().EindeLijst().Einde().ToString()
            Using antwoord = Await FileSyncAsync(Function(token)
                                                     Dim r As New HttpRequestMessage(HttpMethod.Post, $"{_fileSyncUrl}{DossierPad}bookingfiles")
                                                     r.Headers.Add("dossierToken", token)
                                                     ' Asks for the raw file bytes rather than JSON.
                                                     r.Headers.Accept.Add(New Headers.MediaTypeWithQualityHeaderValue("application/octet-stream"))
                                                     ' The body text is built once above, and every
                                                     ' attempt wraps it in new content, since the
                                                     ' previous request has been disposed.
                                                     r.Content = New StringContent(aanvraag, Text.Encoding.UTF8, "application/json")
                                                     Return r
                                                 End Function, ct)
                ' Any non-success status, including one for a file not yet on Octopus, becomes an
                ' OctopusFout carrying that status.
                If Not antwoord.IsSuccessStatusCode Then Throw New OctopusFout($"PDF niet gevonden in Octopus ({CInt(antwoord.StatusCode)}).", CInt(antwoord.StatusCode))
                ' The whole file is read into memory before the response is disposed.
                Return Await antwoord.Content.ReadAsByteArrayAsync(ct)
            End Using
        End Function

    End Class
End Namespace
