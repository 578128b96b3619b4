' Manages Exact OAuth tokens. A one-time sign-in code is exchanged for an access key and a refresh
' key, and the access key is refreshed once it is older than GeldigSeconden. TokenAsync serves the
' cached key while it is fresh; otherwise it takes the store's lock, re-reads the store so work
' another instance already did is reused, and posts a refresh request through VraagAsync.
' VraagAsync sorts every token-endpoint reply into succeeded, not expired, sign in again, or
' temporary. Both TokenAsync and AanmeldenAsync save new keys to the store and to _tokens while
' still holding the lock.
Imports System.Net.Http
Imports System.Text.Json

Namespace Boekhouding
''' <summary>
''' De aanmelding bij Exact: wisselt de eenmalige aanmeldcode voor een toegangs- en
''' vernieuwingssleutel en vernieuwt de toegangssleutel zodra die te oud is. De
''' sleutels worden in <see cref="IExactTokenOpslag"/> bewaard.
''' </summary>
Public Class ExactAanmelding
    ''' <summary>
    ''' Hoe oud (in seconden) het bewaarde toegangstoken mag zijn voordat het wordt vernieuwd.
    ''' </summary>
    Public Const GeldigSeconden As Integer = 540

    ''' <summary>
    ''' Message of the ExactAanmeldFout thrown when Exact rejects the refresh key and the store
    ''' holds no newer key from another instance.
    ''' </summary>
    Public Const OpnieuwAanmelden As String = "Exact aanvaardt de vernieuwingssleutel niet meer (invalid_grant): meld opnieuw aan bij Exact (veld 'Aanmeldcode', zie 'Verbinding testen'). De tokens in SettingsExact zijn niet gewist; EXAFCA gebruikt dezelfde, en is na de nieuwe aanmelding ook weer in orde."
    Private ReadOnly _http As HttpClient
    Private ReadOnly _opslag As IExactTokenOpslag
    Private ReadOnly _basis As String, _clientId As String, _secret As String, _redirect As String
    ''' <summary>
    ''' In-memory copy of the last keys read, saved or reused. It is loaded lazily on the first
    ''' TokenAsync call and lets the fast path skip the store.
    ''' </summary>
    Private _tokens As ExactTokens

    ''' <summary>
    ''' Clock, delay and log sink are replaceable properties. The default log discards every
    ''' message.
    ''' </summary>
    Public Property Nu As Func(Of DateTime) = Function() DateTime.Now
    Public Property Wacht As Func(Of TimeSpan, Threading.CancellationToken, Threading.Tasks.Task) = Function(t, c) Threading.Tasks.Task.Delay(t, c)
    Public Property Log As Action(Of String) = Sub(s)
                                               End Sub

    Public Sub New(http As HttpClient, opslag As IExactTokenOpslag, basis As String, clientId As String, secret As String, redirect As String)
        _http = http
        _opslag = opslag
        ' Trailing slashes are removed so that appending "/api/oauth2/token" never yields a double
        ' slash. Null credentials become "", which TokenAsync and AanmeldenAsync reject as
        ' missing.
        _basis = basis.TrimEnd("/"c)
        _clientId = If(clientId, "").Trim()
        _secret = If(secret, "").Trim()
        _redirect = If(redirect, "").Trim()
    End Sub

    ''' <summary>
    ''' Haalt de code uit geplakte tekst: uit een volledig terugleidingsadres de waarde
    ''' van code=, anders de tekst zelf, URL-gedecodeerd en zonder witruimte.
    ''' </summary>
    Public Shared Function CodeUit(tekst As String) As String
        Dim code = If(tekst, "").Trim()
        If code = "" Then Return ""
        ' For pasted text such as "cb?code=ab%2Bc&state=1", everything after "code=" up to the
        ' first & or # is kept, giving "ab%2Bc", which decodes to "ab+c". Text without "code=" is
        ' decoded as a whole.
        Dim i = code.IndexOf("code=", StringComparison.OrdinalIgnoreCase)
        If i >= 0 Then
            code = code.Substring(i + 5)
            Dim j = code.IndexOfAny(New Char() {"&"c, "#"c})
            If j >= 0 Then
                code = code.Substring(0, j)
            End If
        End If
        Return Net.WebUtility.UrlDecode(code).Trim()
    End Function

    Private Function IsVers(t As ExactTokens) As Boolean
        ' In VB a Nothing string equals "", so a missing or empty access key never counts as
        ' fresh.
        If t Is Nothing OrElse t.Toegang = "" Then Return False
        Dim leeftijd = (Nu.Invoke() - t.Tijd).TotalSeconds
        ' Freshness window: with Tijd at 10:00:00, 10:08:59 (539 s) is fresh and 10:09:00 (540 s)
        ' is not. Ages down to -300 s still pass, so a Tijd stamped up to five minutes ahead of
        ' this clock is accepted.
        Return leeftijd < GeldigSeconden AndAlso leeftijd > -300
    End Function

    ''' <summary>
    ''' Een geldige toegangssleutel: geeft de bewaarde terug zolang die vers is en
    ''' vernieuwt hem anders onder het slot van de opslag. 'geweigerd' is een
    ''' toegangssleutel die Exact zojuist weigerde: die wordt niet opnieuw uitgegeven.
    ''' </summary>
    Public Async Function TokenAsync(annuleer As Threading.CancellationToken, Optional geweigerd As String = Nothing) As Threading.Tasks.Task(Of String)
        If _clientId = "" OrElse _secret = "" Then Throw New ExactFout("Vul de client ID en het client secret van de Exact-app in (zoals in EXAFCA).", 0)
        If _tokens Is Nothing Then _tokens = Await _opslag.LeesAsync(annuleer)

        ' The fast path runs only when the caller reports no rejected key. After a rejection the
        ' code always goes through the lock and the store.
        If geweigerd Is Nothing AndAlso IsVers(_tokens) Then
            Return _tokens.Toegang
        End If

        Using Await _opslag.SlotAsync(annuleer)
            'Een andere instantie kan de sleutel intussen al vernieuwd hebben.
            Dim gebruiken = Await _opslag.LeesAsync(annuleer)
            ' Keys in the store that are fresh and differ from the rejected one are reused without
            ' contacting Exact.
            If IsVers(gebruiken) AndAlso gebruiken.Toegang <> geweigerd Then
                Log.Invoke("Token al vernieuwd door een andere instantie: hergebruikt")
                _tokens = gebruiken
                Return gebruiken.Toegang
            End If

            ' Without a refresh key the only way forward is a new sign-in, so the error message
            ' includes the sign-in link.
            If gebruiken.Vernieuw = "" Then Throw New ExactAanmeldFout(NietAangemeld(_basis, _clientId, _redirect))

            Dim antwoord = Await VraagAsync(New Dictionary(Of String, String) From {
                {"client_id", _clientId},
                 {"client_secret", _secret},
                 {"grant_type", "refresh_token"},
                 {"refresh_token", gebruiken.Vernieuw}
            }, annuleer)
            ' Tijdelijke fout: even wachten, opnieuw lezen en zo nodig nogmaals vernieuwen.
            If antwoord.Soort = Antwoordsoort.Tijdelijk Then
                ' Only one retry happens. After a 2-second wait the store is read again, because a
                ' concurrent refresh may have finished. If nothing usable is found, a second
                ' refresh is sent with whatever refresh key is stored now.
                Await Wacht.Invoke(TimeSpan.FromSeconds(2), annuleer)
                Dim k = Await _opslag.LeesAsync(annuleer)
                If IsVers(k) AndAlso k.Toegang <> geweigerd Then
                    _tokens = k
                    Return k.Toegang
                End If
                gebruiken = k
                If gebruiken.Vernieuw = "" Then Throw New ExactAanmeldFout(NietAangemeld(_basis, _clientId, _redirect))
                antwoord = Await VraagAsync(New Dictionary(Of String, String) From {
                    {"client_id", _clientId},
                     {"client_secret", _secret},
                     {"grant_type", "refresh_token"},
                     {"refresh_token", gebruiken.Vernieuw}
                }, annuleer)
            End If
            ' A Tijdelijk result that survives the retry falls through to Case Else.
            Select Case antwoord.Soort
                Case Antwoordsoort.Gelukt
                    Dim nieuw = New ExactTokens With {
                        .Toegang = antwoord.Toegang,
                         .Vernieuw = antwoord.Vernieuw,
                         .Tijd = Nu.Invoke()
                    }
                    ' Saving ignores cancellation so that keys Exact has already issued are always
                    ' persisted. Otherwise the store would keep the refresh key that was just
                    ' exchanged.
                    Await _opslag.BewaarAsync(nieuw, Threading.CancellationToken.None)
                    _tokens = nieuw
                    Log.Invoke("Nieuwe refresh token succesvol ontvangen")
                    Return nieuw.Toegang
                ' When Exact refuses because the key has not expired, the existing access key is
                ' kept. Its Tijd is restamped in memory only, not in the store, so further calls
                ' reuse it for another GeldigSeconden before asking again.
                Case Antwoordsoort.NietVerlopen
                    If gebruiken.Toegang = "" Then Throw New ExactFout("Exact vernieuwt het token nog niet (not expired), maar er is geen toegangstoken.", 0)
                    ' Restamping a key that Exact has just rejected would hand it out again, so an
                    ' error is raised instead.
                    If gebruiken.Toegang = geweigerd Then Throw New ExactFout("Exact vernieuwt het token nog niet (not expired), maar het toegangstoken werd geweigerd. Probeer later opnieuw.", antwoord.Status)
                    _tokens = New ExactTokens With {
                        .Toegang = gebruiken.Toegang,
                         .Vernieuw = gebruiken.Vernieuw,
                         .Tijd = Nu.Invoke()
                    }
                    Return gebruiken.Toegang
                Case Antwoordsoort.OpnieuwAanmelden
                    'Een andere instantie kan intussen een nieuwe sleutel bewaard hebben.
                    Dim k = Await _opslag.LeesAsync(annuleer)
                    ' Another instance may have saved a newer pair. A different refresh key
                    ' together with a usable access key that is not the rejected one is adopted in
                    ' place of failing.
                    If k.Vernieuw <> gebruiken.Vernieuw AndAlso k.Toegang <> "" AndAlso k.Toegang <> geweigerd Then
                        _tokens = k
                        Return k.Toegang
                    End If
                    Log.Invoke($"ReAuth required: {antwoord.Melding}")
                    Throw New ExactAanmeldFout(OpnieuwAanmelden)
                Case Else
                    Throw New ExactFout($"Het Exact-token vernieuwen lukt nu niet: {antwoord.Melding}. Probeer later opnieuw.", antwoord.Status)
            End Select
        End Using
    End Function

    ''' <summary>
    ''' Meld aan: wisselt de eenmalige code voor een toegangs- en vernieuwingssleutel
    ''' en bewaart die. Geeft ("", True) bij gelukt, anders de toelichting en of
    ''' opnieuw aanmelden nodig is.
    ''' </summary>
    Public Async Function AanmeldenAsync(code As String, annuleer As Threading.CancellationToken) As Threading.Tasks.Task(Of (uitslag As String, opnieuwAut As Boolean))
        ' Failures are returned rather than thrown. The Boolean is True on success and, on
        ' failure, only when Exact demands a fresh sign-in.
        If _clientId = "" OrElse _secret = "" Then Return ("Vul de client ID en het client secret van de Exact-app in.", False)
        If String.IsNullOrWhiteSpace(code) Then Return ("Geen code.", False)
        ' Holding the same lock as TokenAsync stops a concurrent refresh from overwriting the
        ' newly exchanged pair.
        Using Await _opslag.SlotAsync(annuleer)
            Dim antwoord = Await VraagAsync(New Dictionary(Of String, String) From {
                {"code", code},
                 {"client_id", _clientId},
                 {"client_secret", _secret},
                 {"redirect_uri", _redirect},
                 {"grant_type", "authorization_code"}
            }, annuleer)
            If antwoord.Soort <> Antwoordsoort.Gelukt Then
                ' Exact's reason is appended. For a sign-in-again failure a hint is added that
                ' codes are short-lived and single-use.
                Return ("Aanmelden bij Exact lukte niet: " & antwoord.Melding & If(antwoord.Soort = Antwoordsoort.OpnieuwAanmelden, " (een code is maar enkele minuten en één keer geldig: meld opnieuw aan en plak het nieuwe adres).", ""), antwoord.Soort = Antwoordsoort.OpnieuwAanmelden)
            End If
            Dim eerste = New ExactTokens With {
                    .Toegang = antwoord.Toegang, .Vernieuw = antwoord.Vernieuw, .Tijd = Nu.Invoke()}
            Await _opslag.BewaarAsync(eerste, Threading.CancellationToken.None)
            _tokens = eerste
            Return ("", True)
        End Using
    End Function

    Private Enum Antwoordsoort
        Gelukt
        NietVerlopen
        OpnieuwAanmelden
        Tijdelijk
    End Enum

    Private Structure Tokenantwoord
        Public Soort As Antwoordsoort
        Public Toegang As String
        Public Vernieuw As String
        Public Melding As String
        Public Status As Integer
    End Structure

    ''' <summary>
    ''' Posts the form fields to the token endpoint and classifies the reply. Only an HTTP success
    ''' that carries both keys counts as Gelukt. Network errors and timeouts become Tijdelijk with
    ''' Status 0, and every failed reply is classified by its body text.
    ''' </summary>
    Private Async Function VraagAsync(velden As Dictionary(Of String, String), annuleer As Threading.CancellationToken) As Threading.Tasks.Task(Of Tokenantwoord)
        Dim lichaam = ""
        Dim status = 0
        Try
            Using data = New FormUrlEncodedContent(velden)
                Using reactie = Await _http.PostAsync(_basis & "/api/oauth2/token", data, annuleer)
                    status = CInt(reactie.StatusCode)
                    lichaam = Await reactie.Content.ReadAsStringAsync(annuleer)
                    If reactie.IsSuccessStatusCode Then
                        Try
                            Using doc = JsonDocument.Parse(lichaam)
                                ' A success status with an empty or missing key is treated as
                                ' Tijdelijk, never as Gelukt, so no half pair is ever saved.
                                Dim toegang = ExactJson.Tekst(doc.RootElement, "access_token"), vernieuw = ExactJson.Tekst(doc.RootElement, "refresh_token")
                                If toegang = "" OrElse vernieuw = "" Then Return New Tokenantwoord With {.Soort = Antwoordsoort.Tijdelijk, .Melding = "access/refresh token ontbreekt in het antwoord", .Status = status}
                                Return New Tokenantwoord With {.Soort = Antwoordsoort.Gelukt, .Toegang = toegang, .Vernieuw = vernieuw, .Status = status}
                            End Using
                        Catch ex As JsonException
                            Return New Tokenantwoord With {.Soort = Antwoordsoort.Tijdelijk, .Melding = "onleesbaar antwoord", .Status = status}
                        End Try
                    End If
                End Using
            End Using
        Catch ex As HttpRequestException
            Return New Tokenantwoord With {.Soort = Antwoordsoort.Tijdelijk, .Melding = $"geen verbinding met Exact ({ex.Message})"}
        Catch ex As TaskCanceledException When Not annuleer.IsCancellationRequested
            Return New Tokenantwoord With {.Soort = Antwoordsoort.Tijdelijk, .Melding = "Exact antwoordt niet (time-out)"}
        End Try
        ' niet geslaagd: de inhoud bepaalt waarom
        Dim tekst = lichaam.ToLowerInvariant
        Try
            Using doc = JsonDocument.Parse(lichaam)
                Dim fout = ExactJson.Tekst(doc.RootElement, "error")
                ' For example, {"error":"invalid_grant","error_description":"x"} becomes
                ' "invalid_grant - x", which is classified below as OpnieuwAanmelden.
                If fout <> "" Then tekst = $"{fout} - {ExactJson.Tekst(doc.RootElement, "error_description")}".ToLowerInvariant
                Dim bericht = ExactJson.Tekst(doc.RootElement, "Message")
                If bericht <> "" Then tekst = bericht.ToLowerInvariant
            End Using
        Catch ex As JsonException
        End Try
        ' Only the message is cut to 200 characters. Classification still searches the full text.
        Dim kort = If(tekst.Length > 200, tekst.Substring(0, 200), tekst)
        ' "not expired" is checked first, so a text containing both phrases counts as
        ' NietVerlopen.
        If tekst.Contains("not expired") Then
            Return New Tokenantwoord With {.Soort = Antwoordsoort.NietVerlopen, .Melding = kort, .Status = status}
        ElseIf tekst.Contains("old refresh token used") OrElse tekst.Contains("invalid_grant") OrElse tekst.Contains("unauthorized_client") Then
            Return New Tokenantwoord With {.Soort = Antwoordsoort.OpnieuwAanmelden, .Melding = kort, .Status = status}
        End If
        ' Any other failure, including an unreadable or empty body, is Tijdelijk, with the HTTP
        ' status prefixed to the message.
        Return New Tokenantwoord With {.Soort = Antwoordsoort.Tijdelijk, .Melding = $"HTTP {status}: {kort}", .Status = status}
    End Function

    Public Shared Function NietAangemeld(basis As String, clientId As String, redirect As String) As String
        ' Builds the user instructions for a first sign-in around the sign-in link from
        ' Aanmeldadres.
        Dim adres = Aanmeldadres(basis, clientId, redirect)
        Return $"Nog niet aangemeld bij Exact (geen token in SettingsExact). Open deze link in de browser, meld aan met de Exact-gebruiker van EXAFCA, en plak het adres waar Exact naartoe stuurt (begint met {redirect} en bevat ?code=) in het veld 'Aanmeldcode'. Bewaar en klik op 'Verbinding testen'. {adres}"
    End Function

    ''' <summary>
    ''' Het Exact-aanmeldadres, met geforceerde aanmelding (force_login=1).
    ''' </summary>
    Public Shared Function Aanmeldadres(basis As String, clientId As String, redirect As String) As String
        ' The client id and redirect are data-escaped, with null treated as "". The base is
        ' trimmed here separately because this shared method does not use the constructor's
        ' trimmed _basis.
        Return $"{basis.TrimEnd("/"c)}/api/oauth2/auth?client_id={Uri.EscapeDataString(If(clientId, ""))}&redirect_uri={Uri.EscapeDataString(If(redirect, ""))}&response_type=code&force_login=1"
    End Function
End Class
End Namespace
