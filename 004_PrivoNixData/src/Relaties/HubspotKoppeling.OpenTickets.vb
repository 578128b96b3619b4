' Reads open HubSpot tickets and fills them with readable pipeline and stage names, owners and
' linked companies. OpenTicketsAsync first loads the cached stage map from FasenAsync and keeps
' only the stages not marked closed. It then pages through the ticket search on those stages and
' attaches each ticket's company through BedrijvenVanAsync. On its first call FasenAsync fills
' both the shared _fasen cache and the per-pipeline stage lists in _pijplijnen. ZoekBedrijfAsync
' runs a one-hit company search on a single property value.
Imports System.Net.Http
Imports System.Text.Json
Imports PrivoNix.Relaties

Namespace Relaties

    Partial Public Class HubspotKoppeling

        Implements IHubspot

        ''' <summary>
        ''' Haalt alle openstaande tickets op, de laatst gewijzigde eerst.
        ''' </summary>
        Public Async Function OpenTicketsAsync() As Task(Of HubspotTickets) Implements IHubspot.OpenTicketsAsync

            Dim resultaat As New HubspotTickets
            ' Without a token no request is sent, and the caller gets an empty ticket list with
            ' only the message set.
            If String.IsNullOrWhiteSpace(_token()) Then
                resultaat.Melding = "Er is nog geen HubSpot-token ingevuld (Instellingen)."
                Return resultaat
            End If

            Try

                ' Eerst de (gecachte) fase→pijplijn-maps en de eigenaren-map,
                ' zodat elke ticket in pijplijn en fase van leesbare namen wordt
                ' voorzien en aan zijn eigenaar kan worden toegeschreven.
                Dim fasen = Await FasenAsync()
                Dim eigenaars = Await EigenaarsAsync()
                Dim portaal = Await PortalAsync()

                Dim openFasen = fasen.Where(Function(f) Not f.Value.Gesloten).Select(Function(f) f.Key).ToArray()
                ' When every stage is closed or there are no stages, no search is sent and an
                ' empty list comes back without a message.
                If openFasen.Length = 0 Then
                    Return resultaat
                End If

                Dim vervolg As String = Nothing
                Do
                    ' Stage ids are split into filter groups of at most 100, and HubSpot ORs
                    ' filter groups, so a ticket matches when its stage is in any group; for
                    ' example, 250 open stages give groups of 100, 100 and 50. The first page is
                    ' asked for with after "0".
                    Dim lichaam = JsonSerializer.Serialize(New With {
                        .filterGroups = openFasen.Chunk(100).Select(Function(d) New With {
                            .filters = {New With {.propertyName = "hs_pipeline_stage", .[operator] = "IN", .values = d}}
                        }).ToArray(),
                        .properties = TicketVelden,
                        .sorts = {New With {.propertyName = "hs_lastmodifieddate", .direction = "DESCENDING"}},
                        .limit = 200,
                        .after = If(vervolg, "0")
                    })
                    Using antwoord = Await VraagAsync(HttpMethod.Post, "crm/v3/objects/tickets/search", lichaam)
                        Dim resultaten = antwoord.RootElement.GetProperty("results")
                        For Each t In resultaten.EnumerateArray()
                            Dim ticket = TicketUit(t, fasen, eigenaars, portaal)
                            resultaat.Tickets.Add(ticket)
                        Next
                        ' The loop treats Nothing from Nogmeer as the end of the results; any
                        ' other value becomes the next after cursor.
                        vervolg = Nogmeer(antwoord.RootElement)
                    End Using
                    ' The cap is checked only after a whole page has been added, so the count can
                    ' pass 2000 by up to one page of 200.
                    If vervolg Is Nothing OrElse resultaat.Tickets.Count >= 2000 Then
                        Exit Do
                    End If
                Loop

                ' A cursor that is still set means the cap stopped the loop before the data ran
                ' out, so the list is marked as cut short.
                If vervolg IsNot Nothing Then
                    resultaat.Melding = "Enkel de 2.000 laatst gewijzigde open tickets."
                End If

                ' Voorziet elke ticket van het bijbehorende klantbedrijf (naam en
                ' relatie-id), zodat een ticket aan zijn relatie kan worden
                ' gekoppeld.
                Dim bedrijven = Await BedrijvenVanAsync("tickets", resultaat.Tickets.Select(Function(t) t.Id))
                For Each ticket In resultaat.Tickets
                    Dim bedrijf As (Klant As String, KlantRelatieId As Integer)
                    ' Tickets with no entry in the company map keep the Klant and KlantRelatieId
                    ' they already had.
                    If bedrijven.TryGetValue(ticket.Id, bedrijf) Then
                        ticket.Klant = bedrijf.Klant
                        ticket.KlantRelatieId = bedrijf.KlantRelatieId
                    End If
                Next

            Catch ex As HubspotFout
                ' Only these three kinds of failure become a message, and any other exception
                ' propagates. Tickets already collected stay in the result, so a failure while
                ' paging or while fetching companies still returns the earlier pages.
                resultaat.Melding = ex.Message
            Catch ex As HttpRequestException
                resultaat.Melding = $"HubSpot is niet bereikbaar: {ex.Message}"
            Catch ex As TaskCanceledException
                resultaat.Melding = "HubSpot antwoordt niet (time-out)."
            End Try

            Return resultaat

        End Function

        ''' <summary>
        ''' Zoekt het bedrijf met de gegeven eigenschapswaarde. Geeft het
        ''' HubSpot-id en de naam terug, of twee lege teksten als het er niet is.
        ''' </summary>
        Private Async Function ZoekBedrijfAsync(eigenschap As String, waarde As String) As Task(Of (BedrijfId As String, BedrijfLink As String))

            ' With limit 1 and an EQ filter, when several companies share the value, only the
            ' first hit returned is used.
            Dim lichaam = JsonSerializer.Serialize(New With {
                .filterGroups = {New With {
                    .filters = {New With {.propertyName = eigenschap, .[operator] = "EQ", .value = waarde}}
                }},
                .properties = {"name"},
                .limit = 1
            })

            Using antwoord = Await VraagAsync(HttpMethod.Post, "crm/v3/objects/companies/search", lichaam)
                For Each b In antwoord.RootElement.GetProperty("results").EnumerateArray()
                    Return (b.GetProperty("id").GetString(), Prop(b.GetProperty("properties"), "name"))
                Next
            End Using

            ' Reached only when the search returns no results.
            Return ("", "")

        End Function

        ' Voor elke fase: id → de naam van de pijplijn waartoe ze behoort, het
        ' label en of ze gesloten is. Verschijnt dezelfde fase in meerdere
        ' pijplijnen, dan wint de laatste. Eén keer opgevraagd en daarna
        ' bewaard.
        Private Async Function FasenAsync() As Task(Of Dictionary(Of String, (Pijplijn As String, Naam As String, Gesloten As Boolean)))
            ' Once loaded, the map is reused for the life of this instance and is never refreshed.
            If _fasen IsNot Nothing Then Return _fasen

            Dim opgevraagd As New Dictionary(Of String, (Pijplijn As String, Naam As String, Gesloten As Boolean))
            Using antwoord = Await VraagAsync(HttpMethod.Get, "crm/v3/pipelines/tickets", Nothing)
                For Each pijplijn In antwoord.RootElement.GetProperty("results").EnumerateArray()
                    Dim naam = pijplijn.GetProperty("label").GetString()
                    ' De fasen van deze pijplijn, in volgorde.
                    Dim deFasen As New List(Of (Id As String, Label As String))
                    ' The list is stored before it is filled and receives the stages in their
                    ' order; a pipeline id that appears again replaces its earlier list.
                    _pijplijnen(pijplijn.GetProperty("id").GetString()) = deFasen
                    For Each fase In pijplijn.GetProperty("stages").EnumerateArray()
                        deFasen.Add((fase.GetProperty("id").GetString(), fase.GetProperty("label").GetString()))
                        Dim gesloten = False
                        Dim metadata As JsonElement
                        Dim isGesloten As JsonElement
                        If fase.TryGetProperty("metadata", metadata) AndAlso metadata.TryGetProperty("isClosed", isGesloten) Then
                            ' Comparing the text form accepts isClosed both as a JSON boolean and
                            ' as the string "true". When metadata or isClosed is missing, the
                            ' stage counts as open.
                            gesloten = isGesloten.ToString().Equals("true", StringComparison.OrdinalIgnoreCase)
                        End If
                        opgevraagd(fase.GetProperty("id").GetString()) = (naam, fase.GetProperty("label").GetString(), gesloten)
                    Next
                Next
            End Using

            ' The cache is set only after every pipeline has been read, so a failed request leaves
            ' it empty and the next call asks again, although _pijplijnen may by then hold part of
            ' the pipelines.
            _fasen = opgevraagd
            Return _fasen
        End Function

    End Class

End Namespace
