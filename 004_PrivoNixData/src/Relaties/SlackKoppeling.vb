Imports System.Collections.Generic
Imports System.Globalization
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports PrivoNix.Relaties

Namespace Relaties
''' <summary>
''' De kant van Taltenix die met Slack praat, via de Slack Web-API met het token
''' uit Instellingen. Alle aanroepen gaan met POST naar ``slack.com/api``;
''' posten kan daar en ook langs de Incoming Webhook. De inhoud bouwt de
''' aanroeper; hier gaat het alleen over het verkeer ermee.
'''
''' Het token komt uitsluitend in de ``Authorization``-kop.
''' </summary>
Public Class SlackKoppeling
    Implements ISlack

    Private ReadOnly _http As HttpClient
    Private ReadOnly _token As Func(Of String)
    Private ReadOnly _webhook As Func(Of String)

    ''' <summary>Het adres van Slack; leeg is slack.com (Web-API) en hooks.slack.com (webhooks).</summary>
    Public Property Adres As String = ""

    Private ReadOnly Property ApiAdres As String
        Get
            Return If(String.IsNullOrWhiteSpace(Adres), "https://slack.com/api/", Adres.Trim().TrimEnd("/"c) & "/api/")
        End Get
    End Property

    Private ReadOnly Property WebhookAdres As String
        Get
            Return If(String.IsNullOrWhiteSpace(Adres), "https://hooks.slack.com/", Adres.Trim().TrimEnd("/"c) & "/hooks/")
        End Get
    End Property

    ''' <summary>Aan of uit te klikken: is er een token ingevuld?</summary>
    Public ReadOnly Property HeeftToken As Boolean Implements ISlack.HeeftToken
        Get
            Return Not String.IsNullOrWhiteSpace(_token())
        End Get
    End Property

    ''' <summary>Is er een Incoming-webhook-adres ingevuld?</summary>
    Public ReadOnly Property HeeftWebhook As Boolean Implements ISlack.HeeftWebhook
        Get
            Return Not String.IsNullOrWhiteSpace(_webhook())
        End Get
    End Property

    ''' <summary>
    ''' Een klantvriendelijke uitleg bij een Slack-foutcode, met Taltenix's
    ''' tekstvorm: eerst wat er is, dan wat te doen is.
    ''' </summary>
    Public Shared Function Uitleg(code As String, Optional nodig As String = "") As String
        Select Case code
            Case "invalid_auth", "not_authed", "token_revoked", "account_inactive"
                Return "Slack weigert het token (ongeldig of ingetrokken). " &
                       "Kijk het na in de instellingen."
            Case "missing_scope"
                Return "De Slack-app mist een recht" &
                       If(nodig <> "", $" ({nodig})", "") &
                       ". Voeg het toe op api.slack.com/apps en installeer de app opnieuw."
            Case "not_in_channel"
                Return "De Slack-app zit niet in dat kanaal. Nodig ze uit in Slack " &
                       "(/invite @app) of koppel een openbaar kanaal."
            Case "channel_not_found"
                Return "Dat Slack-kanaal bestaat niet (meer), of de app mag het niet zien."
            Case "is_archived"
                Return "Dat Slack-kanaal is gearchiveerd."
            Case "ratelimited"
                Return "Slack vraagt om even te wachten (te veel verzoeken)."
            Case Else
                ' An empty code also ends up here, shown as "()".
                Return $"Slack gaf een fout ({code})."
        End Select
    End Function

    ''' <summary>
    ''' Een Slack-bericht van ruwe tekst naar iets leesbaars: namen in plaats
    ''' van id's (``<@U123>`` wordt ``@naam``, ``<#C123|kanaal>`` wordt
    ''' ``#kanaal``) en de vreemde opmaakhaken weg. Onbekende id's blijven staan.
    ''' </summary>
    Public Shared Function Leesbaar(tekst As String, namen As Dictionary(Of String, String)) As String
        ' Nothing becomes "", so the regexes never get a null input.
        Dim uit = If(tekst, "")
        ' Vermeldingen van mensen: <@U123ABC> → @Naam.
        uit = Regex.Replace(uit, "<@([A-Z0-9]+)>",
                            Function(m) "@" & If(namen IsNot Nothing AndAlso
                                                 namen.TryGetValue(m.Groups(1).Value, Nothing),
                                                 namen(m.Groups(1).Value), m.Groups(1).Value))
        ' Kanalen: <#C123ABC|kanaalnaam> → #kanaalnaam
        uit = Regex.Replace(uit, "<#[A-Z0-9]+\|([^>]+)>", "#$1")
        ' Links met naam: <https://…|tekst> → tekst; losse links: <https://…> → https://…
        uit = Regex.Replace(uit, "<(https?://[^|>]+)\|([^>]+)>", "$2")
        uit = Regex.Replace(uit, "<(https?://[^>]+)>", "$1")
        ' "&amp;" is decoded last so an escaped "&amp;lt;" ends up as the text "&lt;", not "<".
        ' Decoding comes after the regexes, so an escaped "&lt;@U1&gt;" is never taken for a
        ' mention.
        Return uit.Replace("&lt;", "<").Replace("&gt;", ">").Replace("&amp;", "&")
    End Function

    ''' <summary>Een Slack-tijdstip (Unix-tijd in seconden, als tekst) naar lokale tijd.</summary>
    Public Shared Function Tijdstip(ts As String) As Date
        Dim sec As Double
        If Not Double.TryParse(ts, NumberStyles.Float, CultureInfo.InvariantCulture, sec) Then
            Return Date.MinValue
        End If
        ' The seconds-with-fraction text becomes whole milliseconds, and anything finer is
        ' dropped. For example, "1700000000.1234" gives 1700000000123 ms. Text that cannot be
        ' parsed gives Date.MinValue.
        Return DateTimeOffset.FromUnixTimeMilliseconds(CLng(sec * 1000)).LocalDateTime
    End Function

    ''' <summary>Fout van het Web-API ná controle (er kwam antwoord, met ``ok: false``).</summary>
    Public Class SlackFout
        Inherits Exception

        ''' <summary>
        ''' This holds Slack's error string, or "geen_token", "antwoord" or "ratelimited". It is ""
        ''' when Slack sent no "error" field.
        ''' </summary>
        Public ReadOnly Property Code As String

        Public Sub New(code As String, tekst As String)
            MyBase.New(tekst)
            Me.Code = code
        End Sub
    End Class

    Private Shared Function VolgendeCursor(root As JsonElement) As String
        Dim meta As JsonElement
        If root.TryGetProperty("response_metadata", meta) Then
            ' Slack gives an empty next_cursor on the last page, and that empty value is what ends
            ' the paging loops.
            Return Veld(meta, "next_cursor")
        End If
        Return ""
    End Function

    Private Shared Function Veld(e As JsonElement, naam As String) As String
        Dim v As JsonElement
        If e.ValueKind = JsonValueKind.Object AndAlso
           e.TryGetProperty(naam, v) AndAlso v.ValueKind = JsonValueKind.String Then
            Return v.GetString()
        End If
        Return ""
    End Function

    Private Shared Function Waar(e As JsonElement, naam As String) As Boolean
        Dim v As JsonElement
        ' Only a literal JSON true counts. A missing value or the string "true" gives False.
        Return e.TryGetProperty(naam, v) AndAlso v.ValueKind = JsonValueKind.True
    End Function

    Private Shared Function Getal(e As JsonElement, naam As String) As Integer
        Dim v As JsonElement
        If Not e.TryGetProperty(naam, v) OrElse v.ValueKind <> JsonValueKind.Number Then
            Return 0
        End If
        Return v.GetInt32()
    End Function

    Public Sub New(token As Func(Of String), webhook As Func(Of String), Optional handler As HttpMessageHandler = Nothing)
        _token = token
        _webhook = webhook
        _http = If(handler Is Nothing, New HttpClient(), New HttpClient(handler))
        ' A timeout surfaces as TaskCanceledException, which the public methods turn into a "not
        ' reachable" message.
        _http.Timeout = TimeSpan.FromSeconds(20)
    End Sub

    ''' <summary>Het Slack-verzoek: token erin, uitkomst als JSON; een fout wordt een ``SlackFout`` met klantvriendelijke uitleg.</summary>
    Private Async Function VraagAsync(methode As String, Optional velden As Dictionary(Of String, String) = Nothing,
                                      Optional json As Object = Nothing) As Task(Of JsonDocument)
        ' The token is read through the delegate on every call, so a changed setting applies
        ' without a new instance. The same holds for HeeftToken and HeeftWebhook.
        Dim token = _token()
        If String.IsNullOrWhiteSpace(token) Then
            Throw New SlackFout("geen_token", "Er is nog geen Slack-token ingevuld (Instellingen).")
        End If
        Using verzoek As New HttpRequestMessage(HttpMethod.Post, ApiAdres & methode)
            verzoek.Headers.Authorization = New AuthenticationHeaderValue("Bearer", token.Trim())
            If json IsNot Nothing Then
                ' When json is given, velden is ignored. With neither, an empty form body is sent.
                verzoek.Content = New StringContent(JsonSerializer.Serialize(json), Encoding.UTF8, "application/json")
            Else
                verzoek.Content = New FormUrlEncodedContent(If(velden, New Dictionary(Of String, String)()))
            End If
            Using antwoord = Await _http.SendAsync(verzoek)
                ' A 429 maps to "ratelimited" whatever its body is. Other non-success statuses
                ' still go through the JSON check below.
                If antwoord.StatusCode = System.Net.HttpStatusCode.TooManyRequests Then
                    Throw New SlackFout("ratelimited", Uitleg("ratelimited"))
                End If
                Dim tekst = Await antwoord.Content.ReadAsStringAsync()
                Dim doc As JsonDocument
                Try
                    doc = JsonDocument.Parse(tekst)
                Catch
                    Throw New SlackFout("antwoord", $"Onverwacht antwoord van Slack ({CInt(antwoord.StatusCode)}).")
                End Try
                Dim v As JsonElement
                ' A missing "ok" counts as failure too. The document is disposed here because it
                ' never reaches the caller. A returned document belongs to the caller, who must
                ' dispose it.
                If Not doc.RootElement.TryGetProperty("ok", v) OrElse v.ValueKind <> JsonValueKind.True Then
                    Dim fout = Veld(doc.RootElement, "error")
                    Dim nodig = Veld(doc.RootElement, "needed")
                    doc.Dispose()
                    Throw New SlackFout(fout, Uitleg(fout, nodig))
                End If
                Return doc
            End Using
        End Using
    End Function

    ''' <summary>De koppeling testen met ``auth.test``: is het token geldig, dan de werkruimte erbij.</summary>
    Public Async Function TestAsync() As Task(Of (ok As Boolean, fout As String)) Implements ISlack.TestAsync
        Try
            Using doc = Await VraagAsync("auth.test")
                Dim root = doc.RootElement
                Return (True, $"Verbonden met Slack-werkruimte {Veld(root, "team")} als {Veld(root, "user")}.")
            End Using
        Catch fout As SlackFout
            Return (False, fout.Message)
        Catch fout As System.Net.Http.HttpRequestException
            Return (False, "Slack is niet bereikbaar: " & fout.Message)
        Catch fout As TaskCanceledException
            Return (False, "Slack is niet bereikbaar: " & fout.Message)
        End Try
    End Function

    ''' <summary>
    ''' De kanalen van de werkruimte die de Slack-app kan zien, openbaar en
    ''' privé, niet de gearchiveerde, gesorteerd op naam. Per kanaal staat erbij
    ''' of de app er lid van is.
    ''' </summary>
    Public Async Function KanalenAsync() As Task(Of List(Of SlackKanaal)) Implements ISlack.KanalenAsync
        Dim kanalen As New List(Of SlackKanaal)()
        Dim cursor = ""
        Do
            Dim velden As New Dictionary(Of String, String) From {
                {"types", "public_channel,private_channel"},
                {"exclude_archived", "true"},
                {"limit", "1000"}}
            ' The cursor is only sent from the second page onward.
            If cursor <> "" Then velden("cursor") = cursor
            Using doc = Await VraagAsync("conversations.list", velden)
                For Each c In doc.RootElement.GetProperty("channels").EnumerateArray()
                    kanalen.Add(New SlackKanaal With {
                        .Id = Veld(c, "id"), .Naam = Veld(c, "name"),
                        .IsPrive = Waar(c, "is_private"), .IsLid = Waar(c, "is_member")})
                Next
                cursor = VolgendeCursor(doc.RootElement)
            End Using
        Loop While cursor <> ""
        ' The sort uses the default string comparer. Paging happens first, so the order covers all
        ' pages.
        Return kanalen.OrderBy(Function(k) k.Naam).ToList()
    End Function

    ''' <summary>
    ''' De laatste berichten van een kanaal, nieuwste eerst. Systeemberichten
    ''' (iemand komt erbij of gaat weg, doel of onderwerp gewijzigd) vallen weg.
    ''' Vermeldingen krijgen namen; berichten van een bot zonder naam heten ``app``.
    ''' </summary>
    Public Async Function BerichtenAsync(kanaalId As String, maximum As Integer) As Task(Of SlackBerichten) Implements ISlack.BerichtenAsync
        Dim uit As New SlackBerichten()
        Try
            ' Names are fetched before the history so that mentions and authors can be filled in.
            ' On failure the raw ids remain.
            Dim namen = Await NamenAsync()
            Using doc = Await VraagAsync("conversations.history", New Dictionary(Of String, String) From {
                {"channel", kanaalId}, {"limit", Math.Max(1, Math.Min(200, maximum)).ToString(CultureInfo.InvariantCulture)}})
                For Each b In doc.RootElement.GetProperty("messages").EnumerateArray()
                    Select Case Veld(b, "subtype")
                        Case "channel_join", "channel_leave", "channel_purpose", "channel_topic" : Continue For
                    End Select
                    Dim van = Veld(b, "user")
                    Dim wie As String = Nothing
                    ' The name is chosen in this order: a known user name, then "username", then
                    ' "app" for a bot, then the raw id, which can be "".
                    If van = "" OrElse Not namen.TryGetValue(van, wie) Then
                        wie = If(Veld(b, "username") <> "", Veld(b, "username"),
                                  If(Veld(b, "bot_id") <> "", "app", van))
                    End If
                    uit.Berichten.Add(New SlackBericht With {
                        .Tijd = Tijdstip(Veld(b, "ts")), .Wie = wie,
                        .Tekst = Leesbaar(Veld(b, "text"), namen),
                        .Antwoorden = Getal(b, "reply_count")})
                Next
            End Using
        Catch fout As SlackFout
            uit.Melding = fout.Message
        Catch fout As System.Net.Http.HttpRequestException
            uit.Melding = "Slack is niet bereikbaar: " & fout.Message
        Catch fout As TaskCanceledException
            uit.Melding = "Slack is niet bereikbaar: " & fout.Message
        End Try
        Return uit
    End Function

    ''' <summary>
    ''' Een bericht in een kanaal posten, zonder voorbeeldweergave van links.
    ''' Zit de app niet in het kanaal, dan probeert ze er eerst in te komen.
    ''' Geeft een lege string als het gelukt is, anders een uitleg.
    ''' </summary>
    Public Async Function PostAsync(kanaalId As String, tekst As String) As Task(Of String) Implements ISlack.PostAsync
        ' Blank text is refused before any call, even before the token is checked.
        If String.IsNullOrWhiteSpace(tekst) Then Return "Het bericht is leeg."
        Try
            Dim nodigKanaalIn As Boolean = False
            ' Only "not_in_channel" leads to a join attempt. Every other SlackFout goes straight
            ' to the outer catch.
            Try
                Using doc = Await VraagAsync("chat.postMessage",
                                             json:=New With {.channel = kanaalId, .text = tekst, .unfurl_links = False})
                End Using
            Catch fout As SlackFout When fout.Code = "not_in_channel"
                ' VB does not allow Await inside a Catch block, so the catch only sets this flag
                ' and the join-and-retry happens after the Try.
                nodigKanaalIn = True
            End Try
            If nodigKanaalIn Then
                ' Eerst kijken of de app zelf in het openbaar kanaal kan komen; een
                ' privékanaal kan enkel elders als lid worden uitgenodigd.
                Dim melding = Await KanaalInAsync(kanaalId)
                ' If the join fails, its explanation is returned and the message is not posted.
                If melding <> "" Then Return melding
                ' The post is retried once. A second "not_in_channel" or any other error reaches
                ' the outer catch as its message.
                Using doc = Await VraagAsync("chat.postMessage",
                                             json:=New With {.channel = kanaalId, .text = tekst, .unfurl_links = False})
                End Using
            End If
            Return ""
        Catch fout As SlackFout
            Return fout.Message
        Catch fout As System.Net.Http.HttpRequestException
            Return "Slack is niet bereikbaar: " & fout.Message
        Catch fout As TaskCanceledException
            Return "Slack is niet bereikbaar: " & fout.Message
        End Try
    End Function

    ''' <summary>
    ''' Taltenix zelf in een openbaar kanaal zetten (``conversations.join``), zodat
    ''' de app er mag lezen en posten. Bij een privékanaal kan dat niet.
    ''' </summary>
    Public Async Function KanaalInAsync(kanaalId As String) As Task(Of String) Implements ISlack.KanaalInAsync
        ' Only SlackFout is caught here. Network errors and timeouts go to the caller, which
        ' PostAsync catches in its outer Try.
        Try
            Using doc = Await VraagAsync("conversations.join",
                                         New Dictionary(Of String, String) From {{"channel", kanaalId}})
            End Using
            Return ""
        Catch fout As SlackFout When fout.Code = "method_not_supported_for_channel_type"
            Return "Dit is een privékanaal: nodig de Slack-app daar zelf uit (/invite @app)."
        Catch fout As SlackFout
            Return fout.Message
        End Try
    End Function

    ''' <summary>Een korte melding naar de Incoming Webhook. Geeft een lege string als dat gelukt is, anders een uitleg.</summary>
    Public Async Function WebhookAsync(tekst As String) As Task(Of String) Implements ISlack.WebhookAsync
        ' Appending "" turns Nothing into "" before Trim.
        Dim url = (_webhook() & "").Trim()
        If url = "" Then Return "Er is geen Slack-webhook ingevuld (Instellingen)."
        ' The comparison is ordinal and ignores case, so only webhook addresses of the Slack in use
        ' are posted to.
        If Not url.StartsWith(WebhookAdres, StringComparison.OrdinalIgnoreCase) Then
            Return $"De webhook moet met {WebhookAdres} beginnen."
        End If
        Try
            Using content As New StringContent(JsonSerializer.Serialize(New With {.text = tekst}),
                                               Encoding.UTF8, "application/json")
                Using antwoord = Await _http.PostAsync(url, content)
                    If antwoord.IsSuccessStatusCode Then Return ""
                    Dim inhoud = Await antwoord.Content.ReadAsStringAsync()
                    ' The response body is added only when it is between 1 and 79 characters long.
                    Return $"De Slack-webhook gaf een fout ({CInt(antwoord.StatusCode)}" &
                           $"{If(inhoud.Length > 0 AndAlso inhoud.Length < 80, ": " & inhoud, "")})."
                End Using
            End Using
        Catch fout As System.Net.Http.HttpRequestException
            Return "Slack is niet bereikbaar: " & fout.Message
        Catch fout As TaskCanceledException
            Return "Slack is niet bereikbaar: " & fout.Message
        End Try
    End Function

    ''' <summary>Namen bij id's, één keer opgehaald en bewaard. Leeg bij een mislukte aanroep (dan blijven de id's gewoon staan).</summary>
    Private _namen As Dictionary(Of String, String)

    ''' <summary>
    ''' The result is cached even when empty or partial after a SlackFout, so names are not fetched
    ''' again for the life of this instance. Network errors and timeouts propagate, leave _namen
    ''' unset, and allow a retry on the next call.
    ''' </summary>
    Private Async Function NamenAsync() As Task(Of Dictionary(Of String, String))
        If _namen IsNot Nothing Then Return _namen
        Dim namen As New Dictionary(Of String, String)()
        Try
            Dim cursor = ""
            Do
                Dim velden As New Dictionary(Of String, String) From {{"limit", "1000"}}
                If cursor <> "" Then velden("cursor") = cursor
                Using doc = Await VraagAsync("users.list", velden)
                    For Each u In doc.RootElement.GetProperty("members").EnumerateArray()
                        Dim naam = Veld(u, "real_name")
                        Dim profiel As JsonElement
                        If naam = "" AndAlso u.TryGetProperty("profile", profiel) Then
                            naam = Veld(profiel, "display_name")
                        End If
                        ' A duplicate id overwrites the earlier entry. The name falls back from
                        ' real_name to display_name to name.
                        namen(Veld(u, "id")) = If(naam <> "", naam, Veld(u, "name"))
                    Next
                    cursor = VolgendeCursor(doc.RootElement)
                End Using
            Loop While cursor <> ""
        Catch fout As SlackFout
            ' Geen namen, geen drama: dan staan er id's, maar het bericht komt wel.
        End Try
        _namen = namen
        Return namen
    End Function
End Class
End Namespace
