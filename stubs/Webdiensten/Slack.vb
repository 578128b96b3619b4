' Stand-in for Slack (the Web API on slack.com/api and the incoming webhooks on hooks.slack.com), not Slack itself.
' Only what the program calls: auth.test, conversations.list/history/join, chat.postMessage, users.list, a webhook.
' The program's setting SlackUrl (local) points at <web>/slack/: the API is under api/, the webhooks under hooks/.
' A workspace "app" is installed with POST beheer/app {naam, kanaal}: it issues the bot token and a webhook address
' that are entered in the program's settings. beheer/kanaal {naam, prive} and beheer/bericht {kanaal, wie, tekst}
' are the workspace's own users making a channel or writing in one.
Public Class Slack
    Implements IDienst

    Private ReadOnly _opslag As New Opslag("slack")

    Public ReadOnly Property Prefix As String = "/slack/" Implements IDienst.Prefix

    Public Async Function BehandelAsync(ctx As HttpListenerContext, pad As String) As Task Implements IDienst.BehandelAsync
        If pad.StartsWith("beheer/") Then
            Await BeheerAsync(ctx, pad.Substring(7))
        ElseIf pad.StartsWith("hooks/") Then
            Await WebhookAsync(ctx, pad)
        ElseIf pad.StartsWith("api/") Then
            Await ApiAsync(ctx, pad.Substring(4))
        Else
            Await TekstAsync(ctx, 404, "")
        End If
    End Function

    Private Function Kanaal(id As String) As JsonObject
        Return _opslag.Lijst("kanalen").OfType(Of JsonObject)().
            FirstOrDefault(Function(k) Tx(k("id")) = id OrElse Tx(k("name")) = id)
    End Function

    Private Function NieuwKanaal(naam As String, prive As Boolean) As JsonObject
        Dim k = Kanaal(naam)
        If k IsNot Nothing Then Return k
        k = New JsonObject From {{"id", "C" & Guid.NewGuid().ToString("N").Substring(0, 9).ToUpperInvariant()},
            {"name", naam}, {"is_private", prive}, {"leden", New JsonArray()}, {"berichten", New JsonArray()}}
        _opslag.Lijst("kanalen").Add(k)
        Return k
    End Function

    Private Function Gebruiker(naam As String, Optional echteNaam As String = "", Optional bot As Boolean = False) As JsonObject
        Dim g = _opslag.Lijst("gebruikers").OfType(Of JsonObject)().FirstOrDefault(Function(u) Tx(u("name")) = naam)
        If g Is Nothing Then
            g = New JsonObject From {{"id", If(bot, "B", "U") & Guid.NewGuid().ToString("N").Substring(0, 9).ToUpperInvariant()},
                {"name", naam}, {"real_name", If(echteNaam = "", naam, echteNaam)}, {"is_bot", bot},
                {"profile", New JsonObject From {{"display_name", naam}}}}
            _opslag.Lijst("gebruikers").Add(g)
        End If
        Return g
    End Function

    Private Shared Function Tijdstempel() As String
        Dim nu = DateTimeOffset.UtcNow
        Return nu.ToUnixTimeSeconds().ToString() & "." & (nu.Ticks Mod 10000000 \ 10).ToString("D6")
    End Function

    Private Function Plaats(k As JsonObject, wie As JsonObject, tekst As String) As JsonObject
        Dim bericht As New JsonObject From {{"type", "message"}, {"ts", Tijdstempel()}, {"text", tekst}}
        If CBool(wie("is_bot")) Then
            bericht("bot_id") = Tx(wie("id")) : bericht("username") = Tx(wie("real_name"))
        Else
            bericht("user") = Tx(wie("id"))
        End If
        k("berichten").AsArray().Add(bericht)
        _opslag.Bewaar()
        Return bericht
    End Function

    Private Async Function BeheerAsync(ctx As HttpListenerContext, actie As String) As Task
        Dim v = If(Await LeesJsonAsync(ctx), New JsonObject())
        Dim Tekst = Function(n As String) If(v(n) Is Nothing, "", v(n).ToString())
        Dim antwoord As JsonObject = Nothing
        SyncLock _opslag
            Select Case actie
                Case "app"
                    If Tekst("naam") <> "" Then
                        Dim bot = Gebruiker(Tekst("naam"), Tekst("naam"), True)
                        Dim k = NieuwKanaal(If(Tekst("kanaal") = "", "algemeen", Tekst("kanaal")), False)
                        Dim token = "xoxb-" & Guid.NewGuid().ToString("N")
                        Dim hook = $"T{Guid.NewGuid().ToString("N").Substring(0, 8)}/B{Guid.NewGuid().ToString("N").Substring(0, 8)}/{Guid.NewGuid():N}".ToUpperInvariant()
                        _opslag.Lijst("tokens").Add(New JsonObject From {{"token", token}, {"bot", Tx(bot("id"))}})
                        _opslag.Lijst("webhooks").Add(New JsonObject From {{"pad", hook}, {"kanaal", Tx(k("id"))}, {"bot", Tx(bot("id"))}})
                        antwoord = New JsonObject From {{"token", token}, {"webhook", $"http://{ctx.Request.Url.Authority}/slack/hooks/" & hook}}
                    End If
                Case "kanaal"
                    If Tekst("naam") <> "" Then antwoord = New JsonObject From {{"id", Tx(NieuwKanaal(Tekst("naam"), Tekst("prive") = "true")("id"))}}
                Case "bericht"
                    Dim k = Kanaal(Tekst("kanaal"))
                    If k IsNot Nothing Then antwoord = Plaats(k, Gebruiker(If(Tekst("wie") = "", "collega", Tekst("wie"))), Tekst("tekst")).DeepClone().AsObject()
            End Select
            _opslag.Bewaar()
        End SyncLock
        If antwoord Is Nothing Then
            Await TekstAsync(ctx, 400, "naam of kanaal ontbreekt of is onbekend")
        Else
            Await JsonAsync(ctx, 200, antwoord)
        End If
    End Function

    ''' <summary>An incoming webhook: plain-text answers, as Slack gives them.</summary>
    Private Async Function WebhookAsync(ctx As HttpListenerContext, pad As String) As Task
        Dim hook = _opslag.Lijst("webhooks").OfType(Of JsonObject)().FirstOrDefault(Function(w) "hooks/" & Tx(w("pad")) = pad)
        If hook Is Nothing Then
            Await TekstAsync(ctx, 404, "no_service")
            Return
        End If
        Dim v As JsonNode = Nothing
        Try
            ' The body must be raw JSON; Slack webhooks also take a form with a payload field,
            ' which here ends as invalid_payload.
            v = JsonNode.Parse(Await LeesTekstAsync(ctx))
        Catch ex As JsonException
        End Try
        If v Is Nothing Then
            Await TekstAsync(ctx, 400, "invalid_payload")
            Return
        End If
        Dim tekst = If(v("text")?.ToString(), "")
        If tekst.Trim() = "" Then
            Await TekstAsync(ctx, 400, "no_text")
            Return
        End If
        SyncLock _opslag
            Dim bot = _opslag.Lijst("gebruikers").OfType(Of JsonObject)().First(Function(u) Tx(u("id")) = Tx(hook("bot")))
            Plaats(Kanaal(Tx(hook("kanaal"))), bot, tekst)
        End SyncLock
        Await TekstAsync(ctx, 200, "ok")
    End Function

    Private Async Function ApiAsync(ctx As HttpListenerContext, methode As String) As Task
        ' Arguments come as a form or as JSON, as in Slack.
        Dim args As New Dictionary(Of String, String)
        If (ctx.Request.ContentType & "").StartsWith("application/json") Then
            Dim j = TryCast(Await LeesJsonAsync(ctx), JsonObject)
            If j IsNot Nothing Then
                For Each p In j
                    args(p.Key) = If(p.Value Is Nothing, "", p.Value.ToString())
                Next
            End If
        Else
            Dim f = Await LeesFormulierAsync(ctx)
            For Each n As String In f.AllKeys
                If n IsNot Nothing Then args(n) = f(n)
            Next
        End If
        Dim Arg = Function(n As String) If(args.ContainsKey(n), args(n), "")
        Dim kop = ctx.Request.Headers("Authorization") & ""
        ' Only a Bearer header is read; a token sent as the token argument, which the Slack Web
        ' API also accepts, is ignored and gives not_authed.
        If Not kop.StartsWith("Bearer ") Then
            Await JsonAsync(ctx, 200, Fout("not_authed"))
            Return
        End If
        Dim token = kop.Substring(7).Trim()
        Dim antwoord As JsonObject
        SyncLock _opslag
            Dim t = _opslag.Lijst("tokens").OfType(Of JsonObject)().FirstOrDefault(Function(x) Tx(x("token")) = token)
            If t Is Nothing Then
                antwoord = Fout("invalid_auth")
            Else
                antwoord = Voer(methode, Tx(t("bot")), Arg)
            End If
        End SyncLock
        Await JsonAsync(ctx, 200, antwoord)
    End Function

    ''' <summary>A JSON value as text (a string, number or boolean alike); Nothing when absent.</summary>
    Private Shared Function Tx(n As JsonNode) As String
        Return n?.ToString()
    End Function

    Private Shared Function Fout(code As String) As JsonObject
        Return New JsonObject From {{"ok", False}, {"error", code}}
    End Function

    Private Function Voer(methode As String, bot As String, arg As Func(Of String, String)) As JsonObject
        Dim ok = New JsonObject From {{"ok", True}}
        Dim Lid = Function(k As JsonObject) k("leden").AsArray().Any(Function(x) Tx(x) = bot)
        Select Case methode
            Case "auth.test"
                Dim b = _opslag.Lijst("gebruikers").OfType(Of JsonObject)().First(Function(u) Tx(u("id")) = bot)
                ' Only team, user and user_id are returned, whereas Slack's auth.test also gives
                ' url, team_id and, for a bot token, bot_id.
                ok("team") = "PrivoNix (stand-in)" : ok("user") = Tx(b("name")) : ok("user_id") = bot
            Case "conversations.list"
                Dim soorten = If(arg("types") = "", "public_channel", arg("types")).Split(","c)
                Dim alle = _opslag.Lijst("kanalen").OfType(Of JsonObject)().
                    Where(Function(k) soorten.Contains(If(CBool(k("is_private")), "private_channel", "public_channel"))).
                    Where(Function(k) Not CBool(k("is_private")) OrElse Lid(k)).ToList()
                Dim vanaf = If(arg("cursor") = "", 0, Integer.Parse(Encoding.UTF8.GetString(Convert.FromBase64String(arg("cursor")))))
                Dim limiet = If(arg("limit") = "", 100, Math.Min(1000, Integer.Parse(arg("limit"))))
                Dim lijst As New JsonArray()
                For Each k In alle.Skip(vanaf).Take(limiet)
                    lijst.Add(New JsonObject From {{"id", Tx(k("id"))}, {"name", Tx(k("name"))},
                        {"is_private", CBool(k("is_private"))}, {"is_member", Lid(k)}})
                Next
                ok("channels") = lijst
                ok("response_metadata") = New JsonObject From {{"next_cursor",
                    If(vanaf + limiet < alle.Count, Convert.ToBase64String(Encoding.UTF8.GetBytes((vanaf + limiet).ToString())), "")}}
            Case "conversations.history"
                Dim k = Kanaal(arg("channel"))
                If k Is Nothing Then Return Fout("channel_not_found")
                If Not Lid(k) Then Return Fout("not_in_channel")
                ' The cursor, oldest and latest arguments are ignored and no next_cursor comes
                ' back, so only the newest messages up to limit can be read, unlike Slack, which
                ' pages back through history.
                Dim limiet = If(arg("limit") = "", 100, Integer.Parse(arg("limit")))
                Dim lijst As New JsonArray()
                For Each b In k("berichten").AsArray().Reverse().Take(limiet)
                    lijst.Add(b.DeepClone())
                Next
                ok("messages") = lijst
                ok("has_more") = k("berichten").AsArray().Count > limiet
            Case "conversations.join"
                Dim k = Kanaal(arg("channel"))
                If k Is Nothing Then Return Fout("channel_not_found")
                If CBool(k("is_private")) Then Return Fout("method_not_supported_for_channel_type")
                If Not Lid(k) Then
                    k("leden").AsArray().Add(bot)
                    ' The join notice is posted as a user named slackbot, whereas Slack's
                    ' channel_join message carries the member who joined as its user.
                    Plaats(k, Gebruiker("slackbot"), $"<@{bot}> is bij het kanaal gekomen").Item("subtype") = "channel_join"
                End If
                _opslag.Bewaar()
                ok("channel") = New JsonObject From {{"id", Tx(k("id"))}, {"name", Tx(k("name"))}}
            Case "chat.postMessage"
                Dim k = Kanaal(arg("channel"))
                If k Is Nothing Then Return Fout("channel_not_found")
                ' Text is required here even when blocks or attachments are sent, which Slack
                ' accepts without text.
                If arg("text").Trim() = "" Then Return Fout("no_text")
                If Not Lid(k) Then Return Fout("not_in_channel")
                Dim b = _opslag.Lijst("gebruikers").OfType(Of JsonObject)().First(Function(u) Tx(u("id")) = bot)
                Dim bericht = Plaats(k, b, arg("text"))
                ok("channel") = Tx(k("id")) : ok("ts") = Tx(bericht("ts")) : ok("message") = bericht.DeepClone()
            Case "users.list"
                Dim lijst As New JsonArray()
                ' Every user comes back in one page and limit and cursor are ignored, where Slack
                ' pages users.list.
                For Each u In _opslag.Lijst("gebruikers")
                    lijst.Add(u.DeepClone())
                Next
                ok("members") = lijst
                ok("response_metadata") = New JsonObject From {{"next_cursor", ""}}
            Case Else
                Return Fout("unknown_method")
        End Select
        Return ok
    End Function
End Class
