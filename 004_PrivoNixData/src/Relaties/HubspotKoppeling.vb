Imports System.Net.Http
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports PrivoNix.Relaties

Namespace Relaties
    ''' <summary>Koppeling met Hubspot: deals, tickets, taken en berichten van een relatie, over de
    ''' CRM-API van Hubspot.</summary>
    Partial Public Class HubspotKoppeling : Implements IHubspot

        Private Shared ReadOnly DealVelden As String() = {
            "dealname", "amount", "deal_currency_code", "dealstage", "pipeline", "closedate",
            "createdate", "hs_lastmodifieddate", "hubspot_owner_id", "dealtype",
            "hs_next_step", "description", "hs_deal_stage_probability", "closed_lost_reason"}

        Private Shared Function Soortnaam(s As String) As String
            Select Case s
                Case "newbusiness" : Return "Nieuw"
                Case "existingbusiness" : Return "Bestaand"
                Case Else : Return s
            End Select
        End Function

        ' Caches: het Hubspot-bedrijf per klant, de taken per relatie, de dealfasen en de open deals.
        Private ReadOnly _bedrijfVanKlant As New Concurrent.ConcurrentDictionary(Of String, Task(Of (BedrijfId As String, BedrijfLink As String, Bron As String, BtwNummerNietGevonden As Boolean)))
        Private ReadOnly _taken As New Concurrent.ConcurrentDictionary(Of String, (Op As Date, Taak As Task(Of HubspotTaken)))
        Private _dealFasen As Dictionary(Of String, (Pijplijn As String, Naam As String, Gesloten As Boolean, Gewonnen As Boolean, Kans As Double?))
        Private _openDeals As (Op As Date, Deals As Task(Of HubspotDeals))
        Private ReadOnly Http As HttpClient
        Private Shared ReadOnly Standaard As New HttpClient With {
            .Timeout = TimeSpan.FromSeconds(30),
            .BaseAddress = New Uri("https://api.hubapi.com/")}
        Private ReadOnly _token As Func(Of String)
        Private _fasen As Dictionary(Of String, (Pijplijn As String, Fase As String, Gesloten As Boolean))
        Private _portal As String
        Private _eigenaars As Dictionary(Of String, String)
        Private ReadOnly _pijplijnen As New Dictionary(Of String, List(Of (Id As String, Naam As String)))
        Private ReadOnly _eigenaarsVol As New List(Of (Id As String, Voornaam As String, Achternaam As String, Email As String))

        Private Shared ReadOnly TicketVelden As String() = {
            "subject", "content", "hs_pipeline", "hs_pipeline_stage", "hs_ticket_priority",
            "createdate", "hs_lastmodifieddate", "hubspot_owner_id"}

        ''' <param name="adres">Het adres van de HubSpot-API; leeg is api.hubapi.com.</param>
        Public Sub New(token As Func(Of String), Optional handler As HttpMessageHandler = Nothing, Optional adres As String = "")
            _token = token
            Dim client As HttpClient
            If handler IsNot Nothing Then
                client = New HttpClient(handler)
                client.BaseAddress = New Uri("https://api.hubapi.com/")
            ElseIf Not String.IsNullOrWhiteSpace(adres) Then
                client = New HttpClient With {.Timeout = Standaard.Timeout, .BaseAddress = New Uri(adres.Trim().TrimEnd("/"c) & "/")}
            Else
                client = Standaard
            End If
            Http = client
        End Sub

        ''' <summary>Het Hubspot-bedrijf van een klant, eenmalig opgezocht per relatie en btw-nummer.</summary>
        Private Function KlantBedrijfAsync(relatieId As Integer, btw As String) As Task(Of (BedrijfId As String, BedrijfLink As String, Bron As String, BtwNummerNietGevonden As Boolean))
            Dim staat As New CustomerLookupState()
            staat.Ouder = Me
            staat.LookupId = relatieId
            staat.SearchName = Regex.Replace(If(btw, "").Trim().ToUpperInvariant(), "[\s\.\-/]", "")
            staat.CacheKey = staat.LookupId.ToString(Globalization.CultureInfo.InvariantCulture) & "|" & staat.SearchName
            Return _bedrijfVanKlant.GetOrAdd(staat.CacheKey,
                New Func(Of String, Task(Of (BedrijfId As String, BedrijfLink As String, Bron As String, BtwNummerNietGevonden As Boolean)))(AddressOf staat.LookupCustomerCompany)) _
                .ContinueWith(New Func(Of Task(Of (BedrijfId As String, BedrijfLink As String, Bron As String, BtwNummerNietGevonden As Boolean)), Task(Of (BedrijfId As String, BedrijfLink As String, Bron As String, BtwNummerNietGevonden As Boolean)))(AddressOf staat.EvictFailedLookup)) _
                .Unwrap()
        End Function

        Partial Private NotInheritable Class CustomerLookupState
            Public LookupId As Integer
            Public SearchName As String
            Public CacheKey As String
            Public Ouder As HubspotKoppeling

            Public Function LookupCustomerCompany(sleutel As String) As Task(Of (BedrijfId As String, BedrijfLink As String, Bron As String, BtwNummerNietGevonden As Boolean))
                Return Ouder.ZoekKlantBedrijfAsync(LookupId, SearchName)
            End Function

            ''' <summary>Een mislukte opzoeking gaat uit de cache, zodat de volgende vraag opnieuw zoekt.</summary>
            Public Function EvictFailedLookup(t As Task(Of (BedrijfId As String, BedrijfLink As String, Bron As String, BtwNummerNietGevonden As Boolean))) As Task(Of (BedrijfId As String, BedrijfLink As String, Bron As String, BtwNummerNietGevonden As Boolean))
                If t.IsFaulted OrElse t.IsCanceled Then Ouder._bedrijfVanKlant.TryRemove(CacheKey, Nothing)
                Return t
            End Function
        End Class

        ''' <summary>De taken van een relatie, een minuut gecachet.</summary>
        Public Function TakenAsync(relatieId As Integer, btw As String) As Task(Of HubspotTaken) Implements IHubspot.TakenAsync
            Dim sleutel = relatieId.ToString(Globalization.CultureInfo.InvariantCulture) & "|" & btw
            Dim gecacht As (Op As Date, Taak As Task(Of HubspotTaken)) = Nothing
            If _taken.TryGetValue(sleutel, gecacht) AndAlso (DateTime.Now - gecacht.Op).TotalSeconds < 60 AndAlso
               Not gecacht.Taak.IsFaulted Then Return gecacht.Taak
            Dim taak = LeesTakenAsync(relatieId, btw)
            _taken(sleutel) = (DateTime.Now, taak)
            Return taak
        End Function

        Private Shared Function WebUtilityDecode(s As String) As String
            Return System.Net.WebUtility.HtmlDecode(If(s, ""))
        End Function

        Private Shared Function Taaksoort(s As String) As String
            Select Case (If(s, "")).ToUpperInvariant()
                Case "CALL" : Return "Bellen"
                Case "EMAIL" : Return "Mailen"
                Case "LINKED_IN", "LINKEDIN" : Return "LinkedIn"
                Case Else : Return "Taak"
            End Select
        End Function

        Private Shared Function DealUit(d As JsonElement, fasen As Dictionary(Of String, (Pijplijn As String, Naam As String, Gesloten As Boolean, Gewonnen As Boolean, Kans As Double?)), eigenaars As Dictionary(Of String, String), portal As String) As HubspotDeal
            Dim p = d.GetProperty("properties")
            Dim faseId = Prop(p, "dealstage")
            Dim fase = ("", faseId, False, False, CType(Nothing, Double?))
            If Not fasen.TryGetValue(faseId, fase) Then fase = ("", faseId, False, False, Nothing)
            Dim faseKans = fase.Item5
            Dim alsGetal = Function(s As String) As Double?
                            Dim v As Double
                            If Not Double.TryParse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, v) Then Return Nothing
                            Return v
                        End Function
            Dim kans = alsGetal(Prop(p, "hs_deal_stage_probability"))
            If kans Is Nothing Then kans = faseKans
            Dim deal As New HubspotDeal With {
                .Id = d.GetProperty("id").GetString(),
                .Naam = Prop(p, "dealname"),
                .Bedrag = alsGetal(Prop(p, "amount")),
                .Munt = Prop(p, "deal_currency_code"),
                .Fase = fase.Item2, .FaseId = faseId, .Pipeline = fase.Item1,
                .IsGesloten = fase.Item3, .IsGewonnen = fase.Item4,
                .Kans = If(kans Is Nothing, CType(Nothing, Double?), Math.Round(kans.Value * 100)),
                .Sluitdatum = Datum(Prop(p, "closedate")),
                .Aangemaakt = Datum(Prop(p, "createdate")),
                .Gewijzigd = Datum(Prop(p, "hs_lastmodifieddate")),
                .Soort = Soortnaam(Prop(p, "dealtype")),
                .VolgendeStap = Kort(Prop(p, "hs_next_step"), 200),
                .Omschrijving = Kort(Prop(p, "description"), 500),
                .RedenVerloren = Kort(Prop(p, "closed_lost_reason"), 200),
                .EigenaarId = Prop(p, "hubspot_owner_id")}
            Dim eigenaar As String = Nothing
            If deal.EigenaarId <> "" Then deal.Eigenaar = If(eigenaars.TryGetValue(deal.EigenaarId, eigenaar), eigenaar, $"eigenaar {deal.EigenaarId}")
            If portal <> "" Then deal.Url = $"https://app.hubspot.com/contacts/{portal}/record/0-3/{deal.Id}"
            Return deal
        End Function

        Private Shared Function TicketUit(t As JsonElement, fasen As Dictionary(Of String, (Pijplijn As String, Fase As String, Gesloten As Boolean)), eigenaars As Dictionary(Of String, String), portal As String) As HubspotTicket
            Dim p = t.GetProperty("properties")
            Dim fase = ("", Prop(p, "hs_pipeline_stage"), False)
            If Not fasen.TryGetValue(Prop(p, "hs_pipeline_stage"), fase) Then fase = ("", Prop(p, "hs_pipeline_stage"), False)
            Dim ticket As New HubspotTicket With {
                .Id = t.GetProperty("id").GetString(),
                .Onderwerp = Prop(p, "subject"),
                .Inhoud = Kort(Prop(p, "content"), 500),
                .Fase = fase.Item2, .Pipeline = fase.Item1, .IsGesloten = fase.Item3,
                .Prioriteit = Prioriteit(Prop(p, "hs_ticket_priority")),
                .Aangemaakt = Datum(Prop(p, "createdate")),
                .Gewijzigd = Datum(Prop(p, "hs_lastmodifieddate")),
                .PipelineId = Prop(p, "hs_pipeline"), .FaseId = Prop(p, "hs_pipeline_stage"),
                .EigenaarId = Prop(p, "hubspot_owner_id")}
            Dim eigenaar As String = Nothing
            If ticket.EigenaarId <> "" Then ticket.Eigenaar = If(eigenaars.TryGetValue(ticket.EigenaarId, eigenaar), eigenaar, $"eigenaar {ticket.EigenaarId}")
            If portal <> "" Then ticket.Url = $"https://app.hubspot.com/contacts/{portal}/record/0-5/{ticket.Id}"
            Return ticket
        End Function

        ''' <summary>De cursor voor de volgende pagina van een Hubspot-antwoord, of Nothing bij
        ''' de laatste.</summary>
        Private Shared Function Nogmeer(root As JsonElement) As String
            Dim paging, volgende, cursor As JsonElement
            If root.TryGetProperty("paging", paging) AndAlso paging.TryGetProperty("next", volgende) AndAlso
               volgende.TryGetProperty("after", cursor) Then Return cursor.ToString()
            Return Nothing
        End Function

        ''' <summary>Een tekstveld van een Hubspot-object, of "" als het er niet is.</summary>
        Private Shared Function Prop(p As JsonElement, naam As String) As String
            Dim w As JsonElement
            If p.TryGetProperty(naam, w) AndAlso w.ValueKind = JsonValueKind.String Then Return w.GetString()
            Return ""
        End Function

        Private Shared Function Datum(s As String) As Date?
            Dim d As DateTimeOffset
            If DateTimeOffset.TryParse(s, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeUniversal, d) Then Return d.LocalDateTime
            Return Nothing
        End Function

        Private Shared Function Prioriteit(s As String) As String
            Select Case s.ToUpperInvariant()
                Case "HIGH", "URGENT" : Return "Hoog"
                Case "MEDIUM" : Return "Normaal"
                Case "LOW" : Return "Laag"
                Case "NONE", "" : Return ""
                Case Else : Return s
            End Select
        End Function

        ''' <summary>De tekst zonder HTML en met enkele spaties, ingekort tot n tekens.</summary>
        Private Shared Function Kort(s As String, n As Integer) As String
            Dim t = Regex.Replace(If(s, ""), "<[^>]+>", " ")
            t = System.Net.WebUtility.HtmlDecode(Regex.Replace(t, "\s+", " ")).Trim()
            If t.Length <= n Then Return t
            Return t.Substring(0, n) & "…"
        End Function

        ''' <summary>Een leesbare uitleg bij een foutantwoord van Hubspot.</summary>
        Public Shared Function Foutuitleg(tekst As String) As String
            Try
                Using doc = JsonDocument.Parse(tekst)
                    Dim root = doc.RootElement
                    Dim msg As JsonElement
                    Dim hoofd As String = If(root.TryGetProperty("message", msg) AndAlso msg.ValueKind = JsonValueKind.String, msg.GetString(), "")
                    Dim reden As New List(Of String)
                    Dim fouten As JsonElement
                    If root.TryGetProperty("errors", fouten) AndAlso fouten.ValueKind = JsonValueKind.Array Then
                        For Each e In fouten.EnumerateArray()
                            Dim eMsg As JsonElement
                            Dim bericht As String = If(e.TryGetProperty("message", eMsg) AndAlso eMsg.ValueKind = JsonValueKind.String, eMsg.GetString(), "")
                            Dim waar As String = If(e.TryGetProperty("in", eMsg) AndAlso eMsg.ValueKind = JsonValueKind.String, eMsg.GetString(), "")
                            Dim context As JsonElement
                            If e.TryGetProperty("context", context) AndAlso context.ValueKind = JsonValueKind.Object Then
                                waar = String.Join(", ", context.EnumerateObject().Select(Function(p) $"{p.Name}={p.Value}"))
                            End If
                            If bericht <> "" Then reden.Add(bericht & If(waar <> "", $" ({waar})", ""))
                        Next
                    End If

                    Dim deel As String = If(reden.Count > 0, String.Join("; ", reden.Distinct()), hoofd)
                    If deel = "" Then deel = "(geen uitleg)"
                    Return If(deel.Length > 700, deel.Substring(0, 699) & "…", deel)
                End Using
            Catch
            End Try
            Dim m = Regex.Match(If(tekst, ""), """message""\s*:\s*""([^""]{1,300})""")
            Return If(m.Success, Regex.Unescape(m.Groups(1).Value), "(geen uitleg)")
        End Function

        ''' <summary>De koppeling naar het andere dossier: de soort is <c>HUBSPOT_DEFINED</c> met
        ''' de id van het vereiste type.</summary>
        Private Shared Function Koppeling(naarId As String, type As Integer) As Object
            Return New With {.[to] = New With {.id = naarId}, .types = {New With {.associationCategory = "HUBSPOT_DEFINED", .associationTypeId = type}}}
        End Function

        ''' <summary>De open deals, 30 seconden gecachet; <see cref="LeesOpenDealsAsync"/> haalt
        ''' ze op.</summary>
        Public Function OpenDealsAsync() As Task(Of HubspotDeals) Implements IHubspot.OpenDealsAsync
            Dim gecacht = _openDeals
            If gecacht.Deals IsNot Nothing AndAlso (DateTime.Now - gecacht.Op).TotalSeconds < 30 AndAlso
               Not gecacht.Deals.IsFaulted AndAlso (Not gecacht.Deals.IsCompleted OrElse gecacht.Deals.Result.Melding = "") Then Return gecacht.Deals
            Dim taak = LeesOpenDealsAsync()
            _openDeals = (DateTime.Now, taak)
            Return taak
        End Function

        ''' <summary>Een bericht uit een Hubspot-conversatie; Nothing als het geen bericht of
        ''' commentaar is.</summary>
        Private Shared Function UitBericht(m As JsonElement) As HubspotBericht
            Select Case Prop(m, "type")
                Case "MESSAGE", "COMMENT"
                Case Else : Return Nothing
            End Select
            Dim bericht As New HubspotBericht With {
                .ExternId = Prop(m, "id"),
                .Tijd = If(Datum(Prop(m, "createdAt")), Date.MinValue),
                .Onderwerp = Prop(m, "subject"),
                .Soort = If(Prop(m, "type") = "COMMENT", "Commentaar",
                            If(Prop(m, "direction") = "INCOMING", "Inkomend", "Uitgaand"))}
            Dim tekst = Prop(m, "text")
            If tekst = "" Then tekst = MailTekst.UitHtml(Prop(m, "richText"))
            bericht.Tekst = MailTekst.ZonderCitaat(tekst)
            If bericht.Tekst <> MailTekst.Opgekuist(tekst) Then bericht.Volledig = MailTekst.Opgekuist(tekst)
            Dim lijst As JsonElement
            If m.TryGetProperty("senders", lijst) Then
                For Each e In lijst.EnumerateArray()
                    bericht.Van = Adres(e) : Exit For
                Next
            End If
            If m.TryGetProperty("recipients", lijst) Then
                For Each e In lijst.EnumerateArray()
                    Dim a = Adres(e)
                    If a.Email = "" Then Continue For
                    If Prop(e, "recipientField") = "CC" Then
                        bericht.Cc.Add(a)
                    ElseIf Prop(e, "recipientField") <> "BCC" Then
                        bericht.Aan.Add(a)
                    End If
                Next
            End If
            If m.TryGetProperty("attachments", lijst) AndAlso lijst.ValueKind = JsonValueKind.Array Then
                bericht.Bijlagen = lijst.GetArrayLength()
            End If
            Return bericht
        End Function

        Private Shared Function Adres(e As JsonElement) As HubspotAdres
            Dim a As New HubspotAdres With {.Naam = Prop(e, "name")}
            Dim email As JsonElement
            If e.TryGetProperty("deliveryIdentifier", email) Then a.Email = Prop(email, "value")
            If a.Naam = "" Then a.Naam = a.Email
            Return a
        End Function

        Private Shared Function UitEmail(e As JsonElement) As HubspotBericht
            Dim p = e.GetProperty("properties")
            Dim m As New HubspotBericht With {
                .ExternId = Prop(e, "id"),
                .Tijd = If(Datum(Prop(p, "hs_timestamp")), Date.MinValue),
                .Onderwerp = Prop(p, "hs_email_subject"),
                .Soort = If(Prop(p, "hs_email_direction") = "INCOMING_EMAIL", "Inkomend", "Uitgaand")}
            Dim tekst = Prop(p, "hs_email_text")
            If tekst = "" Then tekst = MailTekst.UitHtml(Prop(p, "hs_email_html"))
            m.Van = New HubspotAdres With {.Email = Prop(p, "hs_email_from_email"),
                                            .Naam = String.Join(" ", {Prop(p, "hs_email_from_firstname"), Prop(p, "hs_email_from_lastname")}.Where(Function(x) x <> ""))}
            m.Tekst = MailTekst.ZonderCitaat(tekst)
            m.Bijlagen = Aantal(Prop(p, "hs_attachment_ids"))
            If m.Van.Naam = "" Then m.Van.Naam = m.Van.Email
            If m.Tekst <> MailTekst.Opgekuist(tekst) Then m.Volledig = MailTekst.Opgekuist(tekst)
            m.Aan = Adressen(Prop(p, "hs_email_to_email"))
            m.Cc = Adressen(Prop(p, "hs_email_cc_email"))
            Return m
        End Function

        ''' <summary>De e-mailadressen die Hubspot in één veld geeft (gescheiden door puntkomma
        ''' of komma); de naam is het adres zelf.</summary>
        Private Shared Function Adressen(s As String) As List(Of HubspotAdres)
            Return (If(s, "").Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries Or StringSplitOptions.TrimEntries)) _
                .Select(Function(x) New HubspotAdres With {.Naam = x, .Email = x}).ToList()
        End Function

        ''' <summary>Het aantal bijlage-id's in een Hubspot-veld (gescheiden door puntkomma's).</summary>
        Private Shared Function Aantal(ids As String) As Integer
            Return (If(ids, "").Split({";"c}, StringSplitOptions.RemoveEmptyEntries)).Length
        End Function
    End Class
End Namespace
