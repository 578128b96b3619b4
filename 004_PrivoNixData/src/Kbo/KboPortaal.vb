Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports PrivoNix.Kbo

Namespace Kbo

    ''' <summary>
    ''' Haalt de invoerbestanden van de KBO Open Data zelf op bij de KBO-portaal
    ''' (kbopub.economie.fgov.be/kbo-open-data, met login en wachtwoord), als alternatief
    ''' voor het handmatig downloaden van die portaalpagina. Hier staat geen kennis van het
    ''' inlezen: dit haalt enkel gewone bestanden van een website op.
    '''
    ''' Het portaal werkt met een gewone sessieaanmelding: eerst het login-formulier, dan de
    ''' login en het wachtwoord naar het aanmeldingsadres. Daarna staan de bestanden op de
    ''' bladzijde "affiliation/xml", met hun downloadadressen.
    ''' </summary>
    Friend NotInheritable Class KboPortaal
        Implements IDisposable

        ' Het alternatief voor het handmatig downloaden van de portaalpagina: het loggen naar de
        ' KBO-portal zelf is zinvol.

        Public Const Basis As String = "https://kbopub.economie.fgov.be/kbo-open-data/"

        ''' <summary>
        ''' The client never times out by itself. Sign-in gets a 60-second limit through its linked
        ''' token. Listing and downloading stop only through the caller's token.
        ''' </summary>
        Private ReadOnly _http As HttpClient

        ''' <summary>The address in use: <see cref="Basis"/>, or the one handed in.</summary>
        Private ReadOnly _basis As String

        Public Sub New(Optional basisUrl As String = "")
            _basis = If(String.IsNullOrWhiteSpace(basisUrl), Basis, basisUrl.Trim().TrimEnd("/"c) & "/")
            ' De sessiecookie moet mee, net zoals in een gewone browser.
            _http = New HttpClient(New HttpClientHandler() With {
                .CookieContainer = New CookieContainer(),
                .UseCookies = True,
                .AllowAutoRedirect = True,
                .AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
            }) With {
                .BaseAddress = New Uri(_basis), ' De tijdslimiet wisselt per procedure.
                .Timeout = Threading.Timeout.InfiniteTimeSpan
            }
            _http.DefaultRequestHeaders.UserAgent.ParseAdd(
                "Mozilla/5.0 (Windows NT 10.0; Win64; x64) PrivoNix")
        End Sub

        ' Een internet-adres zonder de waarden achter het vraagteken (het wachtwoord mag niet
        ' in een foutmelding staan).
        Private Shared Function Zonderwaarden(url As String) As String
            Dim v = url.IndexOf("?"c)
            If v < 0 Then Return url
            ' Keeps the parameter names and masks every value. For example,
            ' "…/login?error=1&u=abc" becomes "…/login?error=…&u=…".
            Return url.Substring(0, v + 1) & String.Join("&", url.Substring(v + 1).Split("&"c).
                Select(Function(x) x.Split("="c)(0) & "=…"))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Also ends the cookie session, so a new instance has to sign in again.
            _http.Dispose()
        End Sub

        ''' <summary>Meldt aan op de KBO-portaal. Geeft een fout bij foute gegevens, of als de
        ''' KBO-portaal niet reageert.</summary>
        Public Async Function AanmeldenAsync(login As String, wachtwoord As String, annuleer As Threading.CancellationToken) As Task
            ' The login may not be blank, but the password only has to be non-empty. At 89 the
            ' login is trimmed and the password is sent as typed.
            If String.IsNullOrWhiteSpace(login) OrElse String.IsNullOrEmpty(wachtwoord) Then _
                Throw New InvalidOperationException(
                "Vul in de extensie KBO Open Data de login en het wachtwoord van de KBO-portal in.")

            ' De tijdslimiet van de aanmelding.
            Using limiet As New Threading.CancellationTokenSource(TimeSpan.FromSeconds(60)),
                samen As Threading.CancellationTokenSource = Threading.CancellationTokenSource.CreateLinkedTokenSource(limiet.Token, annuleer)

                ' Eerst het loginformulier, zoals een browser doet (de bestanden staan achter de login).
                Using reactie As HttpResponseMessage = Await _http.GetAsync("login", samen.Token)
                    If Not reactie.IsSuccessStatusCode Then _
                        Throw New InvalidOperationException(
                        $"De KBO-portal antwoordt niet ({CInt(reactie.StatusCode)} {reactie.ReasonPhrase}).")
                End Using
                ' This is set on the default headers, so every later request from this client also
                ' sends this Referer.
                _http.DefaultRequestHeaders.Referrer = New Uri(_basis & "login")

                ' De gegevens worden eerst in UTF-8 gestuurd. Bevatten de login of het wachtwoord
                ' tekens buiten ASCII, dan wordt daarna ook Latin-1 geprobeerd.
                Dim coderingen As New List(Of Encoding) From {Encoding.UTF8}
                ' For pure ASCII input, UTF-8 and Latin-1 produce the same bytes, so Latin-1 is
                ' added only for non-ASCII text. This way a wrong password costs at most two
                ' attempts.
                If (login & wachtwoord).Any(Function(c) c > ChrW(127)) Then _
                    coderingen.Add(Encoding.Latin1)
                Dim veilig As String = ""
                For Each codering In coderingen
                    Dim gegevens As String =
                        "j_username=" & HttpUtility.UrlEncode(login.Trim(), codering) &
                        "&j_password=" & HttpUtility.UrlEncode(wachtwoord, codering)
                    Using inhoud As New StringContent(gegevens, codering, "application/x-www-form-urlencoded")
                        Using reactie As HttpResponseMessage =
                            Await _http.PostAsync("static/j_spring_security_check", inhoud, samen.Token)
                            ' Een foute aanmelding stuurt terug naar de aanmeldingspagina of naar
                            ' een adres met "error".
                            veilig = If(reactie.RequestMessage?.RequestUri?.AbsoluteUri, "")
                            If Not reactie.IsSuccessStatusCode Then _
                                Throw New InvalidOperationException(
                                $"Aanmelden op de KBO-portal lukte niet ({CInt(reactie.StatusCode)} {reactie.ReasonPhrase}).")
                            ' A failed sign-in still ends in a success status, because the portal
                            ' redirects to the login page or to an address containing "error".
                            ' That is why the final address after redirects is checked. Continue
                            ' For moves on to the next encoding. When every encoding fails,
                            ' execution reaches the throw after the loop.
                            If veilig.Contains("error", StringComparison.OrdinalIgnoreCase) OrElse
                               veilig.EndsWith("/login", StringComparison.OrdinalIgnoreCase) Then Continue For
                        End Using
                    End Using
                    ' De gegevens waren correct.
                    Return
                Next
                Throw New InvalidOperationException("Aanmelden op de KBO-portal lukte niet: " &
                    "kijk de login en het wachtwoord na in de extensie KBO Open Data. " &
                    "(De portal stuurde terug naar " & Zonderwaarden(veilig) & ".)")
            End Using
        End Function

        ''' <summary>Leest de lijst met de afzonderlijke bestanden en hun downloadadres op de
        ''' KBO-portaal.</summary>
        Public Async Function BestandenAsync(annuleer As Threading.CancellationToken) As Task(Of (bestanden As List(Of KboBestand), bladzijde As String, voorbeelden As List(Of String)))
            ' De bladzijde met de lijst van de bestanden.
            Using reactie As HttpResponseMessage = Await _http.GetAsync("affiliation/xml/?files", annuleer)
                ' This is the address after redirects. It is used to spot a return to the login
                ' page and as the base for relative links.
                Dim bladzijde As String = If(reactie.RequestMessage?.RequestUri?.AbsoluteUri, "")
                Dim html As String = Await reactie.Content.ReadAsStringAsync(annuleer)
                If Not reactie.IsSuccessStatusCode Then _
                    Throw New InvalidOperationException(
                    $"De lijst met bestanden op de KBO-portal is niet bereikbaar ({CInt(reactie.StatusCode)} {reactie.ReasonPhrase}).")
                If bladzijde.Contains("/login", StringComparison.OrdinalIgnoreCase) Then _
                    Throw New InvalidOperationException(
                    "De KBO-portal vraagt opnieuw om aan te melden: kijk de login en het wachtwoord na.")

                ' Elke verwijzing naar een ZIP-archief is een bestand; achter ".zip" kan in het
                ' adres nog meer volgen.
                Dim bestanden As New List(Of KboBestand)
                ' Captures any href containing ".zip", including a query after it. Relative links
                ' are resolved against the final page address.
                For Each treffer As Match In Regex.Matches(html, "href\s*=\s*[""']([^""']+?\.zip[^""']*)[""']", RegexOptions.IgnoreCase)
                    ' Decodes entities such as "&amp;" in the query, so the request uses the real
                    ' address.
                    Dim naam As String = WebUtility.HtmlDecode(treffer.Groups(1).Value)
                    Dim url As String = New Uri(New Uri(bladzijde), naam).AbsoluteUri
                    ' De bestandsnaam komt uit het internet-adres.
                    Dim bestandsnaam As String = IO.Path.GetFileName(New Uri(url).LocalPath)
                    ' A link that appears more than once on the page yields one file. Duplicates
                    ' are compared on the absolute address.
                    If Not bestanden.Any(Function(b) b.Url = url) Then _
                        bestanden.Add(KboBestand.VanNaam(bestandsnaam, url))
                Next

                ' Geef ook enkele voorbeeldverwijzingen terug, dan wordt een gewijzigde bladzijde
                ' meteen duidelijk in de foutmelding.
                Dim voorbeelden As List(Of String) =
                    (From treffer As Match In Regex.Matches(html, "href\s*=\s*[""']([^""']+)[""']", RegexOptions.IgnoreCase) Select treffer.Groups(1).Value).
                    Distinct().Take(40).ToList()
                Return (bestanden, bladzijde, voorbeelden)
            End Using
        End Function

        ''' <summary>Downloadt één bestand en geeft de bestandsnaam ervan terug. De voortgang
        ''' wordt ongeveer elke seconde gemeld via <paramref name="voortgang"/>, ook als de
        ''' grootte van het bestand niet gekend is.</summary>
        Public Async Function DownloadAsync(b As KboBestand, map As String,
                                            voortgang As IProgress(Of String), annuleer As Threading.CancellationToken) As Task(Of String)
            Dim bestand As String
            ' Schrijf eerst naar een tijdelijk bestand en hernoem het nadien: een onderbroken
            ' download laat geen onvoltooid bestand achter dat later als volledig wordt gezien.
            Dim tijdelijk As String

            IO.Directory.CreateDirectory(map)
            bestand = IO.Path.Combine(map, b.Naam)
            tijdelijk = bestand & ".download"
            ' ResponseHeadersRead streams the body instead of buffering the whole ZIP in memory.
            Using reactie As HttpResponseMessage = Await _http.GetAsync(
                b.Url, HttpCompletionOption.ResponseHeadersRead, annuleer)
                If Not reactie.IsSuccessStatusCode Then _
                    Throw New InvalidOperationException(
                    $"Downloaden van {b.Naam} lukte niet ({CInt(reactie.StatusCode)} {reactie.ReasonPhrase}).")
                Dim totaal As Long? = reactie.Content.Headers.ContentLength
                ' FileMode.Create overwrites a ".download" file left behind by an earlier
                ' interrupted run.
                Using inhoud As IO.Stream = Await reactie.Content.ReadAsStreamAsync(annuleer),
                    uitgang As New IO.FileStream(tijdelijk, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None, 65536, True)
                    Dim buffer(65535) As Byte
                    Dim geschreven As Long = 0
                    Dim klok As Stopwatch = Stopwatch.StartNew()
                    Do
                        Dim aantal As Integer = Await inhoud.ReadAsync(buffer.AsMemory(0, buffer.Length), annuleer)
                        If aantal = 0 Then Exit Do
                        Await uitgang.WriteAsync(buffer.AsMemory(0, aantal), annuleer)
                        geschreven += aantal
                        ' Progress is reported at most about once a second, and the first report
                        ' comes only after a second. There are 1048576 bytes per MB, so 52428800
                        ' bytes shows as "50 MB". If the length is missing or 0, the total is
                        ' omitted.
                        If klok.ElapsedMilliseconds > 1000 Then
                            klok.Restart()
                            If voortgang IsNot Nothing Then
                                voortgang.Report($"{b.Naam}: {geschreven / 1048576.0:0} MB" &
                                                 If(totaal.HasValue AndAlso totaal.Value > 0, $" van {totaal.Value / 1048576.0:0} MB", "") & "…")
                            End If
                        End If
                    Loop
                End Using
            End Using
            ' File.Move with two arguments throws when the target exists, so an older copy is
            ' removed first.
            If IO.File.Exists(bestand) Then IO.File.Delete(bestand)
            IO.File.Move(tijdelijk, bestand)
            Return bestand
        End Function

    End Class

End Namespace
