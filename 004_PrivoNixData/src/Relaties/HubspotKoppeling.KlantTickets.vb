' Collects the HubSpot tickets linked to a client's company and reports problems through the
' result's Melding text instead of throwing. The company is resolved first, then its ticket ids
' are paged in from the associations endpoint. The tickets are batch-read and converted by
' TicketUit, using stage and owner lookups fetched once beforehand.
Imports System.Net.Http
Imports System.Text.Json
Imports System.Runtime.CompilerServices
Imports PrivoNix.Relaties

Namespace Relaties
Partial Public Class HubspotKoppeling

    ''' <summary>
    ''' Haalt de HubSpot-tickets op die aan het bedrijf van de klant gekoppeld zijn.
    ''' </summary>
    Public Async Function TicketsAsync(relatieId As Integer, btw As String) As Task(Of HubspotTickets) Implements IHubspot.TicketsAsync
        Dim uitkomst As New HubspotTickets
        ' Without a token, no request is sent and only the message is filled in.
        If String.IsNullOrWhiteSpace(_token()) Then
            uitkomst.Melding = "Er is nog geen HubSpot-token ingevuld (Instellingen)."
            Return uitkomst
        End If

        Try
            Dim klant = Await KlantBedrijfAsync(relatieId, btw)
            ' An empty company id means no match was found; Item4 only adds the VAT-number mention
            ' to the message.
            If klant.Item1 = "" Then
                uitkomst.Melding =
                    $"Deze klant staat niet in HubSpot (gezocht op relatienummer{If(klant.Item4, " en btw-nummer", "")})."
                Return uitkomst
            End If
            uitkomst.GevondenOp = klant.Item3
            uitkomst.BedrijfId = klant.Item1
            uitkomst.BedrijfNaam = klant.Item2
            Dim portaal = Await PortalAsync()
            ' When the portal id comes back empty, the record link stays unset.
            If portaal <> "" Then
                uitkomst.BedrijfUrl =
                    $"https://app.hubspot.com/contacts/{portaal}/record/0-2/{klant.Item1}"
            End If

            Dim ticketIds As New List(Of String)()
            Dim vervolg As String = Nothing
            ' The 2000 limit is checked only after a whole page has been added, so the count can
            ' pass it: 1999 ids plus a page of 500 gives 2499.
            Do
                Using antwoord = Await VraagAsync(HttpMethod.Get,
                                              $"crm/v4/objects/companies/{klant.Item1}/associations/tickets?limit=500" &
                                              If(vervolg Is Nothing, "", "&after=" & vervolg), Nothing)
                    For Each rij In antwoord.RootElement.GetProperty("results").EnumerateArray()
                        ticketIds.Add(rij.GetProperty("toObjectId").ToString())
                    Next
                    vervolg = Nogmeer(antwoord.RootElement)
                End Using
            Loop While vervolg IsNot Nothing AndAlso ticketIds.Count < 2000

            If ticketIds.Count = 0 Then Return uitkomst

            Dim fasen = Await FasenAsync()
            Dim eigenaars = Await EigenaarsAsync()
            ' Duplicate ids are removed and the rest are read 100 per request, so 250 ids give
            ' batches of 100, 100 and 50.
            For Each lot In ticketIds.Distinct().Chunk(100)
                Dim velden = HubspotKoppeling.TicketVelden
                Dim invoer = lot.Select(Function(i) New With {.id = i}).ToArray()
                Dim aanvraag = JsonSerializer.Serialize(New With {.properties = velden, .inputs = invoer})
                Using batch = Await VraagAsync(HttpMethod.Post, "crm/v3/objects/tickets/batch/read", aanvraag)
                    For Each rij In batch.RootElement.GetProperty("results").EnumerateArray()
                        uitkomst.Tickets.Add(TicketUit(rij, fasen, eigenaars, portaal))
                    Next
                End Using
            Next

            ' Open tickets come first because False sorts before True; within each group the
            ' latest change sorts first, and the creation time is used when Gewijzigd is Nothing.
            uitkomst.Tickets = uitkomst.Tickets.OrderBy(Function(t) t.IsGesloten).
                ThenByDescending(Function(t) If(t.Gewijzigd, t.Aangemaakt)).ToList()

        Catch ex As HubspotFout
            uitkomst.Melding = ex.Message
        Catch ex As HttpRequestException
            uitkomst.Melding = "HubSpot is niet bereikbaar: " & ex.Message
        Catch ex As TaskCanceledException
            uitkomst.Melding = "HubSpot antwoordt niet (time-out)."
        End Try

        Return uitkomst
    End Function


End Class
End Namespace
