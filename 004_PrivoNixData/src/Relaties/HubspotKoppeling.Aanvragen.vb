' Handles calls to the HubSpot CRM API for this part of HubspotKoppeling. VraagAsync sends each
' authenticated JSON request and retries when HubSpot answers with rate limiting. AntwoordAsync
' then either turns an error status into a HubspotFout or parses the body into a JsonDocument.
' DealFasenAsync loads the stages of every deal pipeline through that path once and caches them in
' _dealFasen for later calls. The caller owns each JsonDocument that VraagAsync returns and should
' dispose it, as DealFasenAsync does with Using.
Imports System.Globalization
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Text.Json
Imports PrivoNix.Relaties

Namespace Relaties

    Partial Public Class HubspotKoppeling

        Implements IHubspot


        ''' <summary>
        ''' Maps each stage id to its pipeline label, stage label, closed flag, won flag and
        ''' probability. Assigning by indexer means a stage id that repeats overwrites the earlier
        ''' entry rather than throwing.
        ''' </summary>
        Private Async Function DealFasenAsync() As Task(Of Dictionary(Of String,
                                                                 (Pijplijn As String,
                                                                  Naam As String,
                                                                  Gesloten As Boolean,
                                                                  Gewonnen As Boolean,
                                                                  Kans As Double?)))
            If _dealFasen IsNot Nothing Then
                Return _dealFasen
            End If

            Dim fasen As New Dictionary(Of String, (String, String, Boolean, Boolean, Double?))

            Using antwoord = Await VraagAsync(HttpMethod.Get, "crm/v3/pipelines/deals")
                For Each pipeline In antwoord.RootElement.GetProperty("results").EnumerateArray()

                    Dim pijplijnNaam As String = pipeline.GetProperty("label").GetString()

                    For Each deelfase In pipeline.GetProperty("stages").EnumerateArray()

                        Dim gesloten As Boolean = False

                        Dim kans As Double? = Nothing

                        Dim metadata As JsonElement
                        ' A stage without metadata stays open, with no probability, and so is
                        ' never won.
                        If deelfase.TryGetProperty("metadata", metadata) Then
                            Dim waarde As JsonElement

                            If metadata.TryGetProperty("isClosed", waarde) Then
                                ' The comparison is on text and ignores case, so a JSON true
                                ' (ToString gives "True") and the string "true" both count as
                                ' closed.
                                gesloten = waarde.ToString().Equals("true", StringComparison.OrdinalIgnoreCase)
                            End If

                            Dim k As Double
                            ' Parsing via ToString with the invariant culture accepts both a JSON
                            ' number and a string such as "0.4". Anything unparseable leaves kans
                            ' as Nothing.
                            If metadata.TryGetProperty("probability", waarde) AndAlso Double.TryParse(waarde.ToString(), NumberStyles.Float, CultureInfo.InvariantCulture, k) Then
                                kans = k
                            End If

                        End If

                        ' Won means closed with probability of at least 0.999. A closed stage at
                        ' 1.0 is won, while one at 0.0 is lost. A missing probability counts as 0,
                        ' so it is also not won.
                        fasen(deelfase.GetProperty("id").GetString()) = (pijplijnNaam, deelfase.GetProperty("label").GetString(), gesloten,
                                                                         gesloten AndAlso kans.GetValueOrDefault() >= 0.999, kans)
                    Next
                Next
            End Using

            _dealFasen = fasen

            Return fasen
        End Function

        ''' <summary>
        ''' pad is a path relative to Http's base address, and body, when given, is sent as UTF-8
        ''' JSON.
        ''' </summary>
        Private Async Function VraagAsync(methode As HttpMethod,
                                          pad As String,
                                          Optional body As String = Nothing) As Task(Of JsonDocument)
            Dim wachtcyclus As Integer = 0

            While True
                ' Counting starts at 1 before each send. A 429 on attempts 1 to 4 waits and loops,
                ' while the fifth response goes to AntwoordAsync whatever its status.
                wachtcyclus += 1

                ' A fresh request is built on every pass because an HttpRequestMessage cannot be
                ' sent twice. The token is also read again for each attempt.
                Using verzoek = New HttpRequestMessage(methode, pad)
                    verzoek.Headers.Authorization = New AuthenticationHeaderValue("Bearer", _token())

                    If body IsNot Nothing Then
                        verzoek.Content = New StringContent(body, Encoding.UTF8, "application/json")
                    End If

                    Using resp = Await Http.SendAsync(verzoek)

                        If resp.StatusCode = Net.HttpStatusCode.TooManyRequests AndAlso wachtcyclus < 5 Then
                            ' HubSpot beperkt te snel achter elkaar bellen; wachten en dan nog een keer
                            Dim wacht As TimeSpan = If(resp.Headers.RetryAfter?.Delta, TimeSpan.FromMilliseconds(600 * wachtcyclus + Random.Shared.Next(400)))
                            ' The wait uses the Retry-After delta when HubSpot gives one.
                            ' Otherwise it is 600 ms times the attempt plus 0 to 399 ms of jitter,
                            ' so attempt 2 waits 1200 to 1599 ms. Either way it is capped at 10
                            ' seconds.
                            Await Task.Delay(If(wacht > TimeSpan.FromSeconds(10), TimeSpan.FromSeconds(10), wacht))
                        Else
                            ' The body is parsed from a string, so the returned document stays
                            ' usable after resp is disposed.
                            Return Await AntwoordAsync(resp, pad)
                        End If
                    End Using
                End Using

            End While

        End Function

        ''' <summary>
        ''' The body is read before the status is checked so that error messages can draw on it. The
        ''' checks run in order: 401, then 403, then any other failure, then parsing.
        ''' </summary>
        Private Shared Async Function AntwoordAsync(resp As HttpResponseMessage, pad As String) As Task(Of JsonDocument)
            Dim inhoud As String = Await resp.Content.ReadAsStringAsync()

            If resp.StatusCode = Net.HttpStatusCode.Unauthorized Then
                Throw New HubspotFout("HubSpot weigert het token (ongeldig of verlopen). Kijk het na in de instellingen.")
            End If

            If resp.StatusCode = Net.HttpStatusCode.Forbidden Then
                ' HubSpot noemt zelf de scope die ontbreekt; die tonen is behulpzamer dan een sleutel die niets zegt
                Dim scopes = String.Join(", ", Text.RegularExpressions.Regex.Matches(inhoud,
                                                                                     """requiredGranularScopes""\s*:\s*\[([^\]]*)\]").
                                                                                    Cast(Of Text.RegularExpressions.Match)().
                                                                                    SelectMany(Function(m) Text.RegularExpressions.Regex.Matches(m.Groups(1).Value,
                                                                                                                                                 """([^""]+)""").
                                                                                                                                             Cast(Of Text.RegularExpressions.Match)().
                                                                                                                                             Select(Function(x) x.Groups(1).Value)).
                                                                                    Distinct())

                ' The regex gathers the quoted names inside every requiredGranularScopes array,
                ' removes duplicates and joins them with commas. The query string is cut from pad
                ' before it is shown.
                Throw New HubspotFout("Het HubSpot-token heeft geen toegang tot " & pad.Split("?"c)(0) &
                                      ". Geef de private app in HubSpot " &
                                      If(scopes <> "", $"het recht {scopes}.", "het recht om tickets en bedrijven te lezen (scopes tickets en crm.objects.companies.read)."))
            End If

            If Not resp.IsSuccessStatusCode Then
                ' The status appears as its number, for example 500.
                Throw New HubspotFout($"HubSpot gaf een fout ({CInt(resp.StatusCode)}): " & Foutuitleg(inhoud))
            End If

            ' An empty or whitespace-only success body becomes an empty object, so callers still
            ' get a document to read.
            If inhoud.Trim() = "" Then
                Return JsonDocument.Parse("{}")
            Else
                Return JsonDocument.Parse(inhoud)
            End If
        End Function

    End Class

End Namespace
