' Sends OAuth-authenticated REST calls to Exact and wraps every reply in an ExactAntwoord.
' PostAsync, PutAsync, LijstAsync and BytesAsync all go through StuurAsync, which fetches a token
' from Aanmelding, sends the request and retries on 401 or 429. LijstAsync follows next-page links
' and gathers the records of every page. Url combines Basis with a division and a path to build
' the addresses these calls take.
Option Strict On

Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes

Namespace Boekhouding

    ''' <summary>
    ''' Aanroepen van de Exact-REST-Api, beveiligd met OAuth: ieder verzoek draagt het
    ''' toegangs-token.
    ''' </summary>
    Public Class ExactApi

        Private ReadOnly _http As HttpClient

        Public ReadOnly Property Aanmelding As ExactAanmelding

        Public ReadOnly Property Basis As String

        ''' <summary>
        ''' Het wachten bij een 429 van Exact; vervangbaar.
        ''' </summary>
        Public Property Wacht As Func(Of TimeSpan, Threading.CancellationToken, Threading.Tasks.Task) = Function(t, c) Threading.Tasks.Task.Delay(t, c)

        Public Sub New(http As HttpClient, aanmelding As ExactAanmelding, basis As String)

            Me._http = http
            Me.Aanmelding = aanmelding
            Me.Basis = If(String.IsNullOrWhiteSpace(basis), "https://start.exactonline.be", basis.Trim().TrimEnd("/"c))

        End Sub

        ''' <summary>
        ''' De volledige Url van een Rest-aanroep bij de <paramref name="divisie"/>; <paramref name="pad"/>
        ''' van de vorm "ExactGlobal/SalesInvoice".
        ''' </summary>
        Public Function Url(divisie As String, pad As String) As String

            Return String.Format("{0}/api/v1/{1}/{2}", Me.Basis, divisie, pad)

        End Function

        Public Function PostAsync(url As String, json As JsonNode, annuleer As Threading.CancellationToken) As Threading.Tasks.Task(Of ExactAntwoord)

            Return Me.StuurAsync(HttpMethod.Post, url, ExactJson.Tekst(json, False), "application/json", annuleer)

        End Function

        Public Function PutAsync(url As String, json As JsonNode, annuleer As Threading.CancellationToken) As Threading.Tasks.Task(Of ExactAntwoord)

            Return Me.StuurAsync(HttpMethod.Put, url, ExactJson.Tekst(json, False), "application/json", annuleer)

        End Function

        ''' <summary>
        ''' Een aanroep, met het token erbij: bij een 401 wordt het token eenmaal vernieuwd; bij
        ''' een 429 wordt gewacht volgens de Retry-After (hoogstens 120 s, tot 3 keer).  Het antwoord gaat ongewijzigd terug.
        ''' </summary>
        Public Async Function StuurAsync(methode As HttpMethod, url As String, inhoud As String, accept As String, annuleer As Threading.CancellationToken) As Threading.Tasks.Task(Of ExactAntwoord)

            ' Nothing is passed as the second argument here, while the 401 retry passes the
            ' rejected token.
            Dim token As String = Await Me.Aanmelding.TokenAsync(annuleer, Nothing)

            ' Becomes True after the first 401, so the token is refreshed at most once per call.
            Dim hervat As Boolean = False

            ' Counts the 429 waits; a fourth 429 is returned to the caller as a normal reply.
            Dim herhaalt As Integer = 0

1:          Using request As New HttpRequestMessage(methode, url)

                request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", token)
                request.Headers.Accept.ParseAdd(accept)

                ' Any body is always sent as UTF-8 JSON, whatever value accept has; GET calls pass
                ' Nothing and send no body.
                If inhoud IsNot Nothing Then request.Content = New StringContent(inhoud, Encoding.UTF8, "application/json")

                Dim antwoord As HttpResponseMessage

                Try

                    antwoord = Await Me._http.SendAsync(request, annuleer)

                Catch ex As HttpRequestException

                    Throw New ExactFout("Geen verbinding met Exact: " & ex.Message, 0)

                Catch ex As TaskCanceledException When Not annuleer.IsCancellationRequested

                    ' The filter lets a cancellation the caller asked for pass through unchanged;
                    ' any other cancellation is treated as a time-out.
                    Throw New ExactFout("Exact antwoordt niet (time-out).", 0)

                End Try

                Using antwoord

                    Dim status As Integer = CInt(antwoord.StatusCode)

                    If status = CInt(HttpStatusCode.Unauthorized) AndAlso Not hervat Then

                        hervat = True
                        ' The token that was just rejected is passed along, so Aanmelding can tell
                        ' which token to replace.
                        token = Await Me.Aanmelding.TokenAsync(annuleer, token)
                        ' The jump leaves both Using blocks, so the old request and response are
                        ' disposed and a new request message is built for the retry.
                        GoTo 1

                    End If

                    If status = CInt(HttpStatusCode.TooManyRequests) AndAlso herhaalt < 3 Then

                        herhaalt = herhaalt + 1
                        ' A missing Retry-After, or one that gives a date rather than a delay,
                        ' leads to a 60-second wait.
                        Dim wachttijd As TimeSpan = If(antwoord.Headers.RetryAfter?.Delta, TimeSpan.FromSeconds(60))
                        ' The wait is capped at 120 s, so a Retry-After of 300 s gives a 120 s
                        ' wait; it is cancelled through annuleer.
                        Await Me.Wacht.Invoke(If(wachttijd > TimeSpan.FromSeconds(120), TimeSpan.FromSeconds(120), wachttijd), annuleer)
                        GoTo 1

                    End If

                    Dim antwoord2 As New ExactAntwoord(status, Await antwoord.Content.ReadAsByteArrayAsync(annuleer))

                    ' A 401 that reaches this line has already had its one token refresh, so it is
                    ' thrown with status 401.
                    If status = CInt(HttpStatusCode.Unauthorized) Then Throw New ExactFout("Exact weigert de toegang (401), ook na een nieuw token: heeft de Exact-gebruiker toegang tot deze divisie? " & ExactJson.Foutboodschap(antwoord2.Tekst), 401)

                    Return antwoord2

                End Using

            End Using

        End Function

        ''' <summary>
        ''' De records van het antwoord; loopt door zolang Exact een Nextlink zendt: van de
        ''' odata.nextLink bij odata=nometadata, van d.__next bij odata=verbose.
        ''' </summary>
        Public Async Function LijstAsync(url As String, annuleer As Threading.CancellationToken) As Threading.Tasks.Task(Of List(Of JsonElement))

            Dim uitkomst As New List(Of JsonElement)

            Dim volgende As String = url

            Dim bladzijden As Integer = 0

            ' ExactJson.Volgende returns "" when the reply has no further page, and that ends the
            ' loop.
            Do Until volgende = ""

                bladzijden = bladzijden + 1

                ' The cap stops a server that keeps sending next links from looping forever.
                If bladzijden > 2000 Then Throw New ExactFout("Exact blijft bladzijden sturen (meer dan 2000): gestopt.", 0)

                Dim antwoord As ExactAntwoord = Await Me.StuurAsync(HttpMethod.Get, volgende, Nothing, "application/json", annuleer)

                ' A failed page throws with its HTTP status, so no partial list is ever returned.
                If Not antwoord.Gelukt Then Throw New ExactFout("Exact: " & antwoord.Fout, antwoord.Status)

                Try

                    Using parsed As JsonDocument = JsonDocument.Parse(antwoord.Bytes)

                        uitkomst.AddRange(ExactJson.Resultaten(parsed.RootElement))

                        volgende = ExactJson.Volgende(parsed.RootElement)

                    End Using

                Catch ex As JsonException

                    ' Unparseable JSON is thrown with status 0, like connection errors, not with
                    ' the HTTP status.
                    Throw New ExactFout("Exact gaf geen leesbare JSON terug.", 0)

                End Try

            Loop

            Return uitkomst

        End Function

        ''' <summary>
        ''' De ruwe response-body van <paramref name="url"/>. Nothing bij een mislukte aanroep
        ''' of een leeg antwoord.
        ''' </summary>
        Public Async Function BytesAsync(url As String, annuleer As Threading.CancellationToken) As Threading.Tasks.Task(Of Byte())

            Dim antwoord As ExactAntwoord = Await Me.StuurAsync(HttpMethod.Get, url, Nothing, "application/octet-stream", annuleer)

            ' A failed call or an empty body both give Nothing; connection errors and a second 401
            ' still throw from StuurAsync.
            Return If(antwoord.Gelukt AndAlso antwoord.Bytes.Length > 0, antwoord.Bytes, Nothing)

        End Function

    End Class

End Namespace
