' Gathers HubSpot deals for display: every deal in an open stage, plus deals in closed stages
' whose close date falls on or after 1 January of the current year. Stages, owners and the portal
' are loaded first and passed into DealUit for each row. Each group is paged through the search
' endpoint with a cursor, then deals are linked to their company and relation and reordered.
' Failures end up as a message in the result rather than as an exception.
Imports System.Globalization
Imports System.Net.Http
Imports System.Text.Json
Imports PrivoNix.Relaties

Namespace Relaties
Partial Public Class HubspotKoppeling

    Private Async Function LeesOpenDealsAsync() As Task(Of HubspotDeals)

        Dim uitvoer As New HubspotDeals
        ' Without a token no request is made, so the caller gets an empty deal list with only the
        ' message set.
        If String.IsNullOrWhiteSpace(_token.Invoke()) Then
            uitvoer.Melding = "Er is nog geen HubSpot-token ingevuld (Instellingen)."
            Return uitvoer
        End If

        Try
            Dim fasen = Await DealFasenAsync()
            Dim eigenaars = Await EigenaarsAsync()
            Dim portaal = Await PortalAsync()
            ' The Gesloten flag of each stage decides its group; an empty group is skipped below.
            Dim openFasen = fasen.Where(Function(f) Not f.Value.Gesloten).Select(Function(f) f.Key).ToArray()
            Dim geslotenFasen = fasen.Where(Function(f) f.Value.Gesloten).Select(Function(f) f.Key).ToArray()

            ' Gesloten: alleen deals van dit kalenderjaar. De jaargrens gaat mee
            ' in het zoekverzoek (gesloten op of na 1 januari).
            Dim startVanJaar = New DateTimeOffset(New DateTime(DateTime.Today.Year, 1, 1), TimeSpan.Zero)
            ' Midnight UTC on 1 January of the local current year, as Unix milliseconds written
            ' with the invariant culture so the filter value carries no culture-specific
            ' formatting.
            Dim vanJaarMs = startVanJaar.ToUnixTimeMilliseconds().ToString(CultureInfo.InvariantCulture)

            ' An empty Vanaf means the open group gets no closedate filter.
            Dim groepen As (Fasen As String(), Vanaf As String)() = {
                (openFasen, ""),
                (geslotenFasen, vanJaarMs)
            }

            Dim afgekapt = False
            For Each groep In groepen
                If groep.Fasen.Length = 0 Then Continue For

                ' Per filtergroep gaan hooguit 100 fasen mee.
                Dim gezien = 0
                Dim na As String = Nothing  ' HubSpot bladert met een cursor (after)
                Do
                    ' Stages go in chunks of 100, each chunk its own filter group with the same
                    ' closedate filter; for example, 250 closed stages yield three groups.
                    Dim lichaam = JsonSerializer.Serialize(New With {
                            .filterGroups = groep.Fasen.Chunk(100) _
                                .Select(Function(s)
                                            Dim filters As New List(Of Object) From {
                                                New With {.propertyName = "dealstage", .[operator] = "IN", .values = s}
                                            }
                                            If groep.Vanaf <> "" Then
                                                filters.Add(New With {.propertyName = "closedate", .[operator] = "GTE", .value = groep.Vanaf})
                                            End If
                                            Return New With {.filters = filters}
                                        End Function).ToArray(),
                            .properties = DealVelden,
                            .sorts = {New With {.propertyName = "closedate", .direction = "ASCENDING"}},
                            .limit = 200,
                            .after = If(na, "0")
                        })

                    Using antwoord = Await VraagAsync(HttpMethod.Post, "crm/v3/objects/deals/search", lichaam)
                        For Each rij In antwoord.RootElement.GetProperty("results").EnumerateArray()
                            uitvoer.Deals.Add(DealUit(rij, fasen, eigenaars, portaal))
                            gezien += 1
                        Next
                        ' Nogmeer returns the next cursor, or Nothing when this group has no more
                        ' pages.
                        na = Nogmeer(antwoord.RootElement)
                    End Using
                Loop While na IsNot Nothing AndAlso gezien < 2000

                ' A cursor left over means the 2,000 limit stopped paging while HubSpot still had
                ' results.
                If na IsNot Nothing Then afgekapt = True
            Next
            If afgekapt Then
                uitvoer.Melding = "Niet alle deals: HubSpot gaf er meer dan 2.000."
            End If

            ' Koppel elke deal aan de klant (bedrijf) en de relatie.
            Dim klanten = Await BedrijvenVanAsync("deals", uitvoer.Deals.Select(Function(d) d.Id))
            For Each deal In uitvoer.Deals
                Dim klant As (naam As String, relatieId As Integer)
                ' Deals without a linked company keep their Klant fields unchanged.
                If klanten.TryGetValue(deal.Id, klant) Then
                    deal.Klant = klant.naam
                    deal.KlantRelatieId = klant.relatieId
                End If
            Next
            ' Open deals come first, soonest close date first, then closed deals newest first; a
            ' missing date sorts last in both parts.
            uitvoer.Deals = uitvoer.Deals.Where(Function(d) Not d.IsGesloten).OrderBy(Function(d) If(d.Sluitdatum, DateTime.MaxValue)).Concat(
                uitvoer.Deals.Where(Function(d) d.IsGesloten).OrderByDescending(Function(d) If(d.Sluitdatum, DateTime.MinValue))).ToList()
        Catch fout As HubspotFout
            ' Deals gathered before the error stay in the result, unsorted and without company
            ' links.
            uitvoer.Melding = fout.Message
        Catch fout As HttpRequestException
            uitvoer.Melding = "HubSpot is niet bereikbaar: " & fout.Message
        Catch fout As TaskCanceledException
            uitvoer.Melding = "HubSpot antwoordt niet (time-out)."
        End Try
        Return uitvoer
    End Function

End Class
End Namespace
