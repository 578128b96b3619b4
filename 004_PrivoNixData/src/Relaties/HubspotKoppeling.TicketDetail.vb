' Builds one complete HubspotTicketDetail for a single ticket by awaiting HubSpot calls one after
' another. Stage and owner lookups load first, so the ticket's stage and owner ids can be turned
' into names. The base record, the inbox thread, and the linked e-mails, notes and calls all feed
' one Berichten list, which is then sorted, stripped of signatures and used for the reply
' suggestion. A failure in the thread or e-mail step is only noted in Melding and the build goes
' on. Any other HubspotFout, connection error or timeout stops the build, and the partly filled
' detail comes back with just that message.
Imports System.Net.Http
Imports System.Text.Json
Imports PrivoNix.Relaties

Namespace Relaties

Partial Public Class HubspotKoppeling
    Implements IHubspot

    ''' <summary>
    ''' Bouwt in één keer een compleet ticketbeeld op: basisrecord, de berichten
    ''' op de draad, en de gekoppelde e-mails, notities en oproepen.
    ''' </summary>
    Public Async Function TicketAsync(ticketId As String) As Task(Of HubspotTicketDetail) Implements IHubspot.TicketAsync
        Dim detail As New HubspotTicketDetail()
        Dim t = detail.Ticket
        Try
            Dim fasen = Await FasenAsync()
            Dim eigenaars = Await EigenaarsAsync()
            detail.Eigenaars = _eigenaarsVol.OrderBy(Function(e) e.Item2).ToList()

            ' Basisrecord
            Using doc = Await VraagAsync(HttpMethod.Get,
                $"crm/v3/objects/tickets/{ticketId}?properties=subject,content,hs_pipeline,hs_pipeline_stage,hubspot_owner_id,createdate,hs_lastmodifieddate,hs_ticket_priority", Nothing)
                Dim p = doc.RootElement.GetProperty("properties")
                t.Id = ticketId
                t.Onderwerp = Prop(p, "subject")
                t.PipelineId = Prop(p, "hs_pipeline")
                t.FaseId = Prop(p, "hs_pipeline_stage")
                t.EigenaarId = Prop(p, "hubspot_owner_id")
                t.Aangemaakt = Datum(Prop(p, "createdate"))
                t.Gewijzigd = Datum(Prop(p, "hs_lastmodifieddate"))
                t.Prioriteit = Prioriteit(Prop(p, "hs_ticket_priority"))
                Dim webadres As JsonElement
                If doc.RootElement.TryGetProperty("url", webadres) Then t.Url = webadres.GetString()
            End Using

            Dim bekende = ("", t.FaseId, False)
            If Not fasen.TryGetValue(t.FaseId, bekende) Then bekende = ("", t.FaseId, False)
            t.Fase = bekende.Item2
            t.Pipeline = bekende.Item1
            t.IsGesloten = bekende.Item3

            Dim naam As String = Nothing
            ' An empty owner id or an unknown owner leaves Eigenaar as it was.
            If t.EigenaarId <> "" AndAlso eigenaars.TryGetValue(t.EigenaarId, naam) Then t.Eigenaar = naam

            ' De fasen van deze pijplijn — worden op tickets bijgehouden zodat de
            ' fasewijziging in Nexus op dezelfde fasen werkt als in HubSpot.
            Dim ticketFasen As List(Of (Id As String, Naam As String)) = Nothing
            ' If the pipeline isn't known, Fasen keeps its initial value.
            If _pijplijnen.TryGetValue(t.PipelineId, ticketFasen) Then detail.Fasen = ticketFasen

            ' Het berichtenarchief op de draad
            Dim fouten As New List(Of String)
            ' A thread failure is recorded and the linked activities are still loaded.
            Try
                Await DraadAsync(detail)
            Catch ex As HubspotFout
                fouten.Add($"Inbox: {ex.Message}")
            End Try

            ' Gekoppelde e-mails, notities en oproepen
            Dim mailIds = Await GekoppeldAsync(ticketId, "emails")
            Dim notitieIds = Await GekoppeldAsync(ticketId, "notes")
            Dim oproepIds = Await GekoppeldAsync(ticketId, "calls")

            If mailIds.Count > 0 Then
                Try
                    Dim records = Await BatchAsync("emails", mailIds,
                        "hs_timestamp", "hs_email_direction", "hs_email_subject", "hs_email_text",
                        "hs_email_html", "hs_email_from_email", "hs_email_from_firstname",
                        "hs_email_from_lastname", "hs_email_to_email", "hs_email_cc_email",
                        "hs_attachment_ids")
                    For Each hit In records
                        Dim bericht = UitEmail(hit)
                        ' The thread may already hold the same e-mail, so a record is skipped when
                        ' a message with the same ExternId exists.
                        If Not detail.Berichten.Any(Function(x) x.ExternId = bericht.ExternId) Then detail.Berichten.Add(bericht)
                    Next
                Catch ex As HubspotFout
                    fouten.Add($"E-mails: {ex.Message}")
                End Try
            End If

            For Each hit In Await BatchAsync("notes", notitieIds, "hs_timestamp", "hs_note_body", "hubspot_owner_id", "hs_attachment_ids")
                Dim e = hit.GetProperty("properties")
                Dim auteur As String = Nothing
                eigenaars.TryGetValue(Prop(e, "hubspot_owner_id"), auteur)
                detail.Berichten.Add(New HubspotBericht With {
                    .Soort = "Notitie",
                    .Tijd = If(Datum(Prop(e, "hs_timestamp")), Date.MinValue),
                    .Van = New HubspotAdres With {.Naam = If(auteur, "")},
                    .Tekst = MailTekst.UitHtml(Prop(e, "hs_note_body")),
                    .Bijlagen = Aantal(Prop(e, "hs_attachment_ids"))
                })
            Next

            For Each hit In Await BatchAsync("calls", oproepIds, "hs_timestamp", "hs_call_title", "hs_call_body", "hubspot_owner_id")
                Dim e = hit.GetProperty("properties")
                Dim auteur As String = Nothing
                eigenaars.TryGetValue(Prop(e, "hubspot_owner_id"), auteur)
                detail.Berichten.Add(New HubspotBericht With {
                    .Soort = "Oproep",
                    .Tijd = If(Datum(Prop(e, "hs_timestamp")), Date.MinValue),
                    .Van = New HubspotAdres With {.Naam = If(auteur, "")},
                    .Onderwerp = Prop(e, "hs_call_title"),
                    .Tekst = MailTekst.UitHtml(Prop(e, "hs_call_body"))
                })
            Next

            ' Newest first, so messages from the thread and from linked records end up interleaved
            ' by time.
            detail.Berichten = detail.Berichten.OrderByDescending(Function(x) x.Tijd).ToList()
            ' De handtekeningen uit de berichten knippen (in HubSpot staat die in de e-mail
            ' zelf). Dezelfde handtekening komt bij iedere afzender op het ticket terug;
            ' zonder deze stap herhaalt ze zich onder elk bericht.
            MailTekst.HandtekeningenWeg(detail.Berichten)
            VulAntwoordVoorstel(detail)
            ' The collected messages are joined with spaces, for example "Inbox: x E-mails: y". If
            ' nothing failed, Melding is empty.
            detail.Melding = String.Join(" ", fouten)
        Catch ex As HubspotFout
            ' Whatever was filled before the failure is kept and returned.
            detail.Melding = ex.Message
        Catch ex As Net.Http.HttpRequestException
            detail.Melding = $"HubSpot is niet bereikbaar: {ex.Message}"
        Catch ex As TaskCanceledException
            detail.Melding = "HubSpot antwoordt niet (time-out)."
        End Try
        ' Exceptions of any other type are not caught here and reach the caller.
        Return detail
    End Function

End Class

End Namespace
