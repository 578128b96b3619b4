' Posts a reply from the ERP into the HubSpot conversation thread of a ticket, and reads the open
' tasks on a relation's HubSpot company; both send their HTTP calls through the class's VraagAsync
' helper. AntwoordAsync checks its input, builds a JSON message with TO and CC recipients, and
' returns an empty string on success or a Dutch error text. LeesTakenAsync first finds the
' company, then pages through its task associations. It batch-reads the task properties, adds
' owner names from EigenaarsAsync, drops completed tasks and sorts the rest by due date.
Imports System.Net.Http
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports PrivoNix.Relaties

Namespace Relaties

    Partial Public Class HubspotKoppeling
        Implements IHubspot

        '''<inheritdoc cref="IHubspot.Antwoord"/>
        ''' <remarks>
        ''' Verzendt via de conversations-API naar de draad waarop een HubSpot-ticket hangt
        ''' (<paramref name="detail"/>.<see cref="HubspotTicketDetail.DraadId"/>). Een fout van
        ''' HubSpot wordt letterlijk doorgegeven.
        ''' </remarks>
        Public Async Function AntwoordAsync(detail As HubspotTicketDetail, gebruikerId As String,
                                            aan As IEnumerable(Of String), cc As IEnumerable(Of String),
                                            onderwerp As String, tekst As String) As Task(Of String) Implements IHubspot.AntwoordAsync
            ' The checks run in this order and the first one that fails returns its message;
            ' reaching the end of the Try returns an empty string.
            If detail.DraadId = "" Then Return "Dit ticket hangt niet aan een draad in de HubSpot-inbox: antwoorden vanuit de ERP kan dan niet."
            If String.IsNullOrWhiteSpace(gebruikerId) Then Return "Kies als wie je antwoordt (een HubSpot-gebruiker)."
            Dim ontvangers = (From a In aan Where Not String.IsNullOrWhiteSpace(a) Select ("TO", a.Trim())).
                Concat(From a In cc Where Not String.IsNullOrWhiteSpace(a) Select ("CC", a.Trim())).ToList
            ' A reply with only CC addresses is refused.
            If Not ontvangers.Any(Function(o) o.Item1 = "TO") Then Return "Kies minstens één ontvanger in 'Aan'."
            If String.IsNullOrWhiteSpace(tekst) Then Return "Het antwoord is leeg."

            ' The text is sent both as plain text and as HTML from MailTekst.NaarHtml. The sender
            ' actor id is the user id with "A-" in front, and the channel ids come from the ticket
            ' detail.
            Dim body = JsonSerializer.Serialize(New With {
                .type = "MESSAGE",
                .text = tekst,
                .richText = MailTekst.NaarHtml(tekst),
                .senderActorId = "A-" + gebruikerId,
                .channelId = detail.KanaalId,
                .channelAccountId = detail.KanaalAccountId,
                .subject = onderwerp,
                .recipients = ontvangers.Select(
                    Function(o) New With {.recipientField = o.Item1,
                        .deliveryIdentifiers = {New With {.type = "HS_EMAIL_ADDRESS", .value = o.Item2}}}).ToArray()})
            Try
                ' The response is disposed without being read, so success means only that no
                ' exception was thrown.
                Using antwoord = Await VraagAsync(HttpMethod.Post, $"conversations/v3/conversations/threads/{detail.DraadId}/messages", body)
                End Using
                Return ""
            Catch ex As Exception When TypeOf ex Is HubspotFout OrElse TypeOf ex Is HttpRequestException OrElse TypeOf ex Is TaskCanceledException
                Return ex.Message
            End Try
        End Function

        ''' <summary>
        ''' Leest de open taken aan het HubSpot-bedrijf van een relatie: <c>/crm/v4</c> geeft de
        ''' taak-ids aan het bedrijf (pagina's van maximaal 500, tot 2000 ids), vervolgens de
        ''' taakeigenschappen in batches van 100 via de v3-batch-read. Afgeronde taken worden
        ''' overgeslagen. Fouten van HubSpot, een onbereikbare server of een time-out komen in
        ''' <see cref="HubspotTaken.Melding"/> terecht.
        ''' </summary>
        Private Async Function LeesTakenAsync(relatieId As Integer, btw As String) As Task(Of HubspotTaken)
            ' Returns Nothing here and when no company id is found, which is different from an
            ' empty HubspotTaken.
            If String.IsNullOrWhiteSpace(_token()) Then Return Nothing
            Try
                Dim bedrijf = Await KlantBedrijfAsync(relatieId, btw)
                ' geen bedrijfs-id dan ook geen HubSpot-kaart.
                If bedrijf.bedrijfId = "" Then Return Nothing
                Dim taken As New HubspotTaken
                Dim portaal = Await PortalAsync()
                ' The company link is only filled when a portal id is known.
                If portaal <> "" Then taken.BedrijfUrl = $"https://app.hubspot.com/contacts/{portaal}/record/0-2/{bedrijf.bedrijfId}" ' 0-2 = objecttype van bedrijven

                Dim taakIds As New List(Of String)
                ' na holds the paging cursor from Nogmeer, and Nothing leaves out the after
                ' parameter. The 2000 limit is checked only after a whole page, so with full pages
                ' of 500 the loop stops after four pages.
                Dim na As String = Nothing
                Do
                    ' de v4-associatie-API begrenst limit op 500 ids per pagina
                    Using antwoord = Await VraagAsync(HttpMethod.Get,
                                $"crm/v4/objects/companies/{bedrijf.bedrijfId}/associations/tasks?limit=500" + If(na Is Nothing, "", "&after=" + na), Nothing)
                        Dim root = antwoord.RootElement
                        For Each r In root.GetProperty("results").EnumerateArray()
                            taakIds.Add(r.GetProperty("toObjectId").ToString)
                        Next
                        na = Nogmeer(root)
                    End Using
                Loop While na IsNot Nothing AndAlso taakIds.Count < 2000
                ' With no associated tasks, the result carries at most BedrijfUrl, and the owner
                ' lookup and batch reads are skipped.
                If taakIds.Count = 0 Then Return taken

                Dim eigenaars = Await EigenaarsAsync()

                ' Duplicate ids are removed before chunking. For example, 250 unique ids become
                ' batch requests of 100, 100 and 50.
                For Each batch In taakIds.Distinct.Chunk(100)
                    Dim eigenschappen = {"hs_task_subject", "hs_task_status", "hs_timestamp", "hubspot_owner_id",
                                         "hs_task_priority", "hs_task_type", "hs_task_body"}
                    Dim batchBody = JsonSerializer.Serialize(New With {.properties = eigenschappen, .inputs = batch.Select(Function(i) New With {.id = i}).ToArray()})
                    Using antwoord = Await VraagAsync(HttpMethod.Post, "crm/v3/objects/tasks/batch/read", batchBody)
                        For Each r In antwoord.RootElement.GetProperty("results").EnumerateArray()
                            Dim p = r.GetProperty("properties")
                            ' The status is compared without regard to case.
                            If Prop(p, "hs_task_status").Equals("COMPLETED", StringComparison.OrdinalIgnoreCase) Then Continue For
                            Dim eigenaarId = Prop(p, "hubspot_owner_id")
                            Dim naam As String = Nothing
                            ' An empty owner id gives an empty name, and an unknown id falls back
                            ' to "eigenaar" followed by the id. The body is HTML-decoded, its tags
                            ' are replaced by spaces, it is trimmed and it is passed to Kort with
                            ' 300.
                            taken.Taken.Add(New HubspotTaak With {
                                .Id = r.GetProperty("id").GetString(),
                                .Onderwerp = Prop(p, "hs_task_subject"),
                                .Soort = Taaksoort(Prop(p, "hs_task_type")),
                                .Vervaldag = Datum(Prop(p, "hs_timestamp")),
                                .Prioriteit = Prioriteit(Prop(p, "hs_task_priority")),
                                .Eigenaar = If(eigenaarId = "", "", If(eigenaars.TryGetValue(eigenaarId, naam), naam, $"eigenaar {eigenaarId}")),
                                .Inhoud = Kort(Regex.Replace(WebUtilityDecode(Prop(p, "hs_task_body")), "<[^>]+>", " ").Trim(), 300)})
                        Next
                    End Using
                Next
                ' Tasks without a due date sort last through DateTime.MaxValue. OrderBy is stable,
                ' so tasks with equal dates keep the order in which they were read.
                taken.Taken = taken.Taken.OrderBy(Function(x) If(x.Vervaldag, DateTime.MaxValue)).ToList
                Return taken
            Catch ex As HubspotFout
                ' HubSpot's own error text is passed on literally, while network failures and
                ' time-outs get fixed Dutch messages.
                Return New HubspotTaken() With {.Melding = ex.Message}
            Catch ex As HttpRequestException
                Return New HubspotTaken() With {.Melding = "HubSpot is niet bereikbaar."}
            Catch ex As TaskCanceledException
                Return New HubspotTaken() With {.Melding = "HubSpot antwoordt niet (time-out)."}
            End Try
        End Function

    End Class

End Namespace
