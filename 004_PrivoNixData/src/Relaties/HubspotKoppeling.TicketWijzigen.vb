Imports System.Net.Http
Imports PrivoNix.Relaties

Namespace Relaties

Partial Public Class HubspotKoppeling
    Implements IHubspot

    ''' <summary>
    ''' Alle associated object-id's van een ticketId
    ''' </summary>
    Private Async Function GekoppeldAsync(ticketId As String, soort As String) As Task(Of List(Of String))
        ' Is soort bijvoorbeeld 'contacts'
        Dim ids As New List(Of String)
        Dim after As String = Nothing
        Do
            ' The results are paged with the 'after' cursor. The loop stops only when Nogmeer
            ' returns Nothing.
            Using doc = Await VraagAsync(HttpMethod.Get, $"crm/v4/objects/tickets/{ticketId}/associations/{soort}?limit=500" & If(after Is Nothing, "", $"&after={after}"), Nothing)
                For Each item In doc.RootElement.GetProperty("results").EnumerateArray
                    ids.Add(item.GetProperty("toObjectId").ToString)
                Next
                after = Nogmeer(doc.RootElement)
            End Using
        Loop While after IsNot Nothing

        ' The same id can appear more than once across pages, so duplicates are dropped before
        ' callers read the objects.
        Return ids.Distinct.ToList
    End Function

    ''' <summary>
    ''' Batch lees van objecten van een soort
    ''' </summary>
    ''' <param name="soort">'company' of 'contact'</param>
    ''' <param name="ids">Lijst van hubspot id's</param>
    ''' <param name="eigenschappen">De te laden properties</param>
    ''' <returns>Een verzameling van JsonElement die de 'properties' bevatten</returns>
    Private Async Function BatchAsync(soort As String, ids As List(Of String), ParamArray eigenschappen() As String) As Task(Of List(Of Text.Json.JsonElement))
        Dim response As New List(Of Text.Json.JsonElement)
        ' Each request reads at most 100 ids, so 250 ids take three calls of 100, 100 and 50. An
        ' empty list sends nothing and returns an empty list.
        For Each reeks In ids.Chunk(100)
            Dim obj = New With {.properties = eigenschappen, .inputs = reeks.Select(Function(i) New With {.id = i}).ToArray}
            Using doc = Await VraagAsync(HttpMethod.Post, $"crm/v3/objects/{soort}/batch/read", Text.Json.JsonSerializer.Serialize(obj))
                For Each r In doc.RootElement.GetProperty("results").EnumerateArray
                    ' Clone is required because the document is disposed at End Using, and an
                    ' uncloned JsonElement from it would no longer be usable.
                    response.Add(r.Clone)
                Next
            End Using
        Next
        Return response
    End Function

    ''' <summary>
    ''' Zet ticket op de opgegeven fase, en evt. de eigenaar.
    ''' </summary>
    ''' <param name="eigenaarId">De Hubspot id van de gebruiker</param>
    Public Async Function WijzigAsync(ticketId As String, faseId As String, eigenaarId As String) As Task(Of String) Implements IHubspot.WijzigAsync
        Dim obj As New Dictionary(Of String, String)
        If faseId IsNot Nothing Then obj("hs_pipeline_stage") = faseId
        If Not eigenaarId Is Nothing Then obj("hubspot_owner_id") = eigenaarId
        ' With neither stage nor owner given, no request is sent and the result is reported as
        ' success.
        If obj.Count = 0 Then Return ""
        Try
            ' The response body is not needed. The Using only releases the document.
            Using doc = Await VraagAsync(HttpMethod.Patch, $"crm/v3/objects/tickets/{ticketId}", Text.Json.JsonSerializer.Serialize(New With {.properties = obj}))
            End Using
            Return ""
        Catch ex As Exception When TypeOf ex Is HubspotFout OrElse TypeOf ex Is Net.Http.HttpRequestException OrElse TypeOf ex Is TaskCanceledException
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Voeg een notitie toe aan een Hubspot-ticket.
    ''' </summary>
    ''' <param name="ticketId">De Hubspot id van het ticket.</param>
    ''' <param name="tekst">De notitietekst (platte tekst).</param>
    ''' <param name="eigenaarId">De HubSpot id van de opstellende medewerker.</param>
    ''' <param name="vermeld">Optionele vermeldingen vast te leggen in de notitie.</param>
    ''' <returns>Lege string als succesvol, anders een foutmelding.</returns>
    Public Async Function NotitieAsync(ticketId As String, tekst As String, eigenaarId As String,
                                       Optional vermeld As IEnumerable(Of (String, String)) = Nothing) _
                                        As Task(Of String) Implements IHubspot.NotitieAsync
        ' Blank text is refused before any request is made.
        If String.IsNullOrWhiteSpace(tekst) Then Return "De notitie is leeg."
        Dim obj As New Dictionary(Of String, String)
        ' The invariant culture keeps the separators fixed whatever the thread culture, and the
        ' time is always UTC with milliseconds.
        obj.Add("hs_timestamp", DateTimeOffset.UtcNow.ToString("yyyy-MM-ddTHH:mm:ss.fffZ", System.Globalization.CultureInfo.InvariantCulture))
        obj.Add("hs_note_body", MetVermeldingen(MailTekst.NaarHtml(tekst), vermeld))
        If Not String.IsNullOrWhiteSpace(eigenaarId) Then obj("hubspot_owner_id") = eigenaarId
        ' The note is created and linked to the ticket in one request.
        Dim payload = Text.Json.JsonSerializer.Serialize(New With {
            .properties = obj,
            .associations = {
                New With {
                    .[to] = New With {.id = ticketId},
                    .types = {
                        New With {
                            .associationCategory = "HUBSPOT_DEFINED",
                            .associationTypeId = 228
                            }
                        }
                    }
                }
            })

        Try
            Using doc = Await VraagAsync(HttpMethod.Post, "crm/v3/objects/notes", payload)
            End Using
            Return ""
        Catch ex As Exception When TypeOf ex Is HubspotFout OrElse TypeOf ex Is Net.Http.HttpRequestException OrElse TypeOf ex Is TaskCanceledException
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Maak een taak aan op een HubSpot-ticket en koppel die aan de vermelde medewerkers.
    ''' </summary>
    ''' <param name="ticketId">De HubSpot id van het ticket waar de taak aan hangt.</param>
    ''' <param name="onderwerp">Het onderwerp van het ticket.</param>
    ''' <param name="tekst">De tekst, platte tekst.</param>
    ''' <param name="vanWie">De afzender als HubSpot-medewerker, of leeg.</param>
    ''' <param name="vermeld">Vermelde medewerkers, bij voorkeur hubspot-id's.</param>
    ''' <returns>Lege string als succesvol, anders een foutmelding.</returns>
    Public Async Function VermeldingTakenAsync(ticketId As String, onderwerp As String, tekst As String,
                                                vanWie As String, vermeld As IEnumerable(Of (String, String))) _
                                                                                     As Task(Of String) _
                                                                                            Implements IHubspot.VermeldingTakenAsync

        Dim mislukt As New List(Of String)
        ' A missing list counts as empty. Mentions without an id (empty or Nothing) are skipped.
        ' Distinct compares id and name together, so one id with two names still gives two tasks.
        Dim vermeldingen = If(vermeld, Enumerable.Empty(Of (String, String))) _
                                                            .Where(Function(x) x.Item1 <> "").Distinct.ToList
        For Each vermelding In vermeldingen
            ' Hubspot eist een kort onderwerp (< 256 tekens)
            Dim subject = $"{If(vanWie <> "", vanWie, "Een collega")} noemde je in ticket: {onderwerp}"
            Dim taak As New Dictionary(Of String, String)
            taak.Add("hs_timestamp",
                            DateTimeOffset.UtcNow.ToString("yyyy-MM-ddTHH:mm:ss.fffZ", System.Globalization.CultureInfo.InvariantCulture))
            ' Long subjects are cut to 249 characters plus an ellipsis, so a 300-character subject
            ' becomes exactly 250.
            taak.Add("hs_task_subject", If(subject.Length <= 250, subject, subject.Substring(0, 249) & "…"))
            ' Every task body lists all mentions, not only the owner of this task.
            taak.Add("hs_task_body", MetVermeldingen(MailTekst.NaarHtml(tekst), vermeldingen))
            taak.Add("hs_task_status", "NOT_STARTED")   ' open
            taak.Add("hs_task_type", "TODO")
            ' The task is assigned to the mentioned person, giving one task per mention.
            taak.Add("hubspot_owner_id", vermelding.Item1)

            ' Hubspot associatieTypeId 'Taak - Ticket' is 230
            ' Source https://developers.hubspot.com/docs/guides/api/crm/associations/object-type-ids
            Dim payload = Text.Json.JsonSerializer.Serialize(New With {
                .properties = taak,
                .associations = {
                    New With {
                        .[to] = New With {.id = ticketId},
                        .types = {
                        New With {
                            .associationCategory = "HUBSPOT_DEFINED",
                            .associationTypeId = 230
                            }
                        }
                    }
                }})

            Try
                Using doc = Await VraagAsync(HttpMethod.Post, "crm/v3/objects/tasks", payload)
                End Using
            Catch ex As Exception When TypeOf ex Is HubspotFout OrElse TypeOf ex Is Net.Http.HttpRequestException OrElse TypeOf ex Is TaskCanceledException
                ' A failed mention does not stop the others. Its name and error are collected
                ' instead.
                mislukt.Add($"{vermelding.Item2}: {ex.Message}")
            End Try
        Next
        ' The result is empty when every task was created or there was nothing to create.
        Return String.Join("; ", mislukt)
    End Function

End Class
End Namespace
