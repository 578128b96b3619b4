' Fills ticket details with the conversation history and the sending channel, and builds a
' company's follow-up summary, both through HubSpot conversation and CRM requests made by
' VraagAsync. DraadAsync lists a ticket's threads, pages through every thread's messages into
' d.Berichten, and takes the channel, channel account and sender address from the most recently
' updated thread. OpvolgingAsync resolves the company through KlantBedrijfAsync, reads owner and
' activity dates, then merges in the open tasks from TakenAsync. Each response is disposed as soon
' as its values are read.
Imports System.Net.Http
Imports System.Net.Http.Json
Imports System.Text.Json

Imports PrivoNix.Relaties

Namespace Relaties

    Partial Public Class HubspotKoppeling
        Implements IHubspot

        ''' <summary>Vult d.Berichten, d.DraadId, d.KanaalId, d.KanaalAccountId en d.VanAdres in.</summary>
        Private Async Function DraadAsync(d As HubspotTicketDetail) As Task
            ' -- (1) Alle gespreksdraden van dit ticket. Elke draad hoort bij een
            ' communicatiekanaal (e-mail, KLANTPORTAAL, chat, enz.). De meest
            ' recent bijgewerkte draad = het actuele kanaal.
            Dim draden As New List(Of (Id As String, Laatst As Date,
                                       Kanaal As String, Rekening As String))
            Dim antw = Await Me.VraagAsync(HttpMethod.Get,
                 $"conversations/v3/conversations/threads?associatedTicketId={d.Ticket.Id}", Nothing)
            Using antw
                Dim resultaten As JsonElement
                If antw.RootElement.TryGetProperty("results", resultaten) Then
                    For Each t In resultaten.EnumerateArray
                        ' A thread without a usable timestamp gets Date.MinValue, so it sorts last
                        ' and is picked only when no thread has a later timestamp.
                        draden.Add((Prop(t, "id"), If(Datum(Prop(t, "latestMessageTimestamp")), Date.MinValue),
                                    Prop(t, "originalChannelId"), Prop(t, "originalChannelAccountId")))
                    Next
                End If
            End Using
            ' With no threads, Berichten, DraadId, the channel fields and VanAdres all keep their
            ' previous values.
            If draden.Count = 0 Then Return

            ' OrderByDescending is stable, so among threads with equal timestamps the first one in
            ' API order wins.
            Dim laatste = draden.OrderByDescending(Function(x) x.Laatst).First

            ' -- (2) Alle berichten van alle draden. Tegelijk kiezen we — uit de
            ' meest recente boodschap met een kanaalrekening op de laatste draad —
            ' het uitgaande kanaal en de afzender.
            Dim uitgaande As New List(Of (Tijd As Date, Kanaal As String, Rekening As String))
            For Each draad In draden
                ' na is the paging cursor; Nothing requests the first page.
                Dim na As String = Nothing
                Do
                    Dim m = Await Me.VraagAsync(HttpMethod.Get,
                         $"conversations/v3/conversations/threads/{draad.Id}/messages?limit=100" &
                         If(na Is Nothing, "", "&after=" & na), Nothing)
                    Using m
                        With m.RootElement.GetProperty("results")
                            For Each bericht In .EnumerateArray
                                Dim b = UitBericht(bericht)
                                If b Is Nothing Then Continue For
                                d.Berichten.Add(b)

                                ' Only MESSAGE entries on the latest thread that name a channel
                                ' account become candidates; messages from older threads go into
                                ' Berichten but never choose the channel.
                                If draad.Id = laatste.Id AndAlso Prop(bericht, "type") = "MESSAGE" AndAlso
                                   Prop(bericht, "channelAccountId") <> "" Then uitgaande.Add((b.Tijd, Prop(bericht, "channelId"), Prop(bericht, "channelAccountId")))
                            Next
                        End With
                        ' Nogmeer's result becomes the after parameter of the next request; paging
                        ' of this thread stops once it yields Nothing.
                        na = Nogmeer(m.RootElement)
                    End Using
                Loop While na IsNot Nothing
            Next

            '-- Communicatiekanaal
            d.DraadId = laatste.Id
            If uitgaande.Count > 0 Then
                ' Example: candidates stamped 09:00 and 11:00 give the channel and account of the
                ' 11:00 message.
                Dim nieuwste = uitgaande.OrderByDescending(Function(x) x.Tijd).First
                d.KanaalId = nieuwste.Kanaal
                d.KanaalAccountId = nieuwste.Rekening    ' afzender = kanaalrekening = e-mail
            Else
                ' Geen uitgaand antwoord (proefdata / alleen inkomende draad):
                ' val terug op de meest recente draad.
                d.KanaalId = laatste.Kanaal
                d.KanaalAccountId = laatste.Rekening
            End If
            ' -- (3) Van-adres: de naam van de kanaalrekening. Meestal uit de
            ' meest recente uitgaande boodschap; ontbreekt die, dan uit de meest
            ' recente draad. Lukt het niet, dan blijft VanAdres ongewijzigd.
            Try
                ' A HubspotFout here leaves the previous VanAdres in place; any other exception
                ' reaches the caller.
                Dim r = Await Me.VraagAsync(HttpMethod.Get,
                      $"conversations/v3/conversations/channel-accounts/{d.KanaalAccountId}", Nothing)
                Using r
                    Dim van As JsonElement
                    If r.RootElement.TryGetProperty("deliveryIdentifier", van) Then
                        d.VanAdres = Prop(van, "value")
                    End If
                End Using
            Catch ex As HubspotFout
            End Try
        End Function

        Public Async Function OpvolgingAsync(relatieId As Integer, btw As String) As Task(Of HubspotOpvolging) Implements IHubspot.OpvolgingAsync
            ' Without a token no request is made and the caller gets Nothing, just as when no
            ' company is found.
            If String.IsNullOrWhiteSpace(_token()) Then Return Nothing
            Try
                Dim bedrijf = Await Me.KlantBedrijfAsync(relatieId, btw)
                If bedrijf.BedrijfId = "" Then Return Nothing
                Dim r As New HubspotOpvolging With {.BedrijfId = bedrijf.BedrijfId}
                Dim portal = Await Me.PortalAsync()
                If portal <> "" Then r.BedrijfUrl =
                    $"https://app.hubspot.com/contacts/{portal}/record/0-2/{bedrijf.BedrijfId}"

                Using antw = Await Me.VraagAsync(HttpMethod.Get,
                      $"crm/v3/objects/companies/{bedrijf.BedrijfId}?properties=hubspot_owner_id,notes_next_activity_date,notes_last_contacted", Nothing)
                    Dim props As JsonElement = antw.RootElement.GetProperty("properties")
                    Dim ownerId = Prop(props, "hubspot_owner_id")
                    If ownerId <> "" Then
                        Dim eigenaars = Await Me.EigenaarsAsync()
                        Dim naam As String = Nothing
                        ' An owner id missing from the owner list still shows up, as "eigenaar"
                        ' followed by the id.
                        r.Eigenaar = If(eigenaars.TryGetValue(ownerId, naam), naam,
                                        $"eigenaar {ownerId}")
                    End If
                    r.VolgendeActie = Datum(Prop(props, "notes_next_activity_date"))
                    r.LaatsteContact = Datum(Prop(props, "notes_last_contacted"))
                End Using

                Dim taken = Await Me.TakenAsync(relatieId, btw)
                ' This takes the first task in list order that has a due date, not necessarily the
                ' earliest one.
                Dim vervaldag = taken?.Taken.
                    Where(Function(t) t.Vervaldag.HasValue).Select(Function(t) t.Vervaldag).FirstOrDefault
                ' The task date replaces the company's next-activity date when that date is empty
                ' or later; a task due two days before it therefore wins.
                If vervaldag.HasValue AndAlso (r.VolgendeActie Is Nothing OrElse
                                               vervaldag.Value < r.VolgendeActie.Value) Then r.VolgendeActie = vervaldag
                ' OpenTaken stays unset when TakenAsync returns Nothing.
                If taken IsNot Nothing Then r.OpenTaken = taken.Taken.Count

                Return r
            Catch ex As HubspotFout
                ' Failures return an object with only Melding set, so callers can tell an error
                ' apart from Nothing (no token or no company).
                Return New HubspotOpvolging With {.Melding = ex.Message}
            Catch ex As HttpRequestException
                Return New HubspotOpvolging With {.Melding = "HubSpot is niet bereikbaar."}
            Catch ex As TaskCanceledException
                Return New HubspotOpvolging With {.Melding = "HubSpot antwoordt niet (time-out)."}
            End Try
        End Function

    End Class

End Namespace
