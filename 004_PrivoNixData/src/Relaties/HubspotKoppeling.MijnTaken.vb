Imports System.Globalization
Imports System.Net.Http
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports PrivoNix.Relaties

Namespace Relaties
Partial Public Class HubspotKoppeling
    Implements Erp.Relaties.IHubspot

    ''' <summary>
    ''' Collects the owner's tasks whose status is not COMPLETED, in pages of 200 sorted by
    ''' hs_timestamp ascending, until no next page is returned or at least 1000 tasks are held. It
    ''' then attaches each task's company and re-sorts by due date. Failures end up in Melding and
    ''' are not thrown. The cap is checked only after a full page, so five pages of 200 reach
    ''' exactly 1000 and stop.
    ''' </summary>
    Public Async Function MijnTakenAsync(eigenaarId As String) As Task(Of HubspotTaken) Implements Erp.Relaties.IHubspot.MijnTakenAsync
        Dim resultaat As New HubspotTaken
        ' Without a token or an owner id the empty result is returned and HubSpot is never called.
        If String.IsNullOrWhiteSpace(_token()) OrElse String.IsNullOrWhiteSpace(eigenaarId) Then Return resultaat
        Try
            Dim portal = Await PortalAsync()
            ' If the portal lookup failed, PortalAsync returns "" and BedrijfUrl stays unset.
            If portal <> "" Then resultaat.BedrijfUrl = $"https://app.hubspot.com/tasks/{portal}/view/all"
            Dim volgende As String = Nothing
            Do
                ' The first page sends "0" as after, and later pages send the cursor from Nogmeer.
                ' Both filters sit in one filter group, so a task must match the owner and also
                ' not be completed.
                Dim body = JsonSerializer.Serialize(New With {
                    .filterGroups = {New With {
                        .filters = {New With {.propertyName = "hubspot_owner_id", .[operator] = "EQ", .value = eigenaarId},
                                    New With {.propertyName = "hs_task_status", .[operator] = "NEQ", .value = "COMPLETED"}}}},
                    .properties = {"hs_task_subject", "hs_task_status", "hs_timestamp", "hs_task_priority", "hs_task_type", "hs_task_body"},
                    .sorts = {New With {.propertyName = "hs_timestamp", .direction = "ASCENDING"}},
                    .limit = 200,
                    .after = If(volgende, "0")})
                Using doc = Await VraagAsync(HttpMethod.Post, "crm/v3/objects/tasks/search", body)
                    For Each taak In doc.RootElement.GetProperty("results").EnumerateArray
                        Dim p = taak.GetProperty("properties")
                        ' Inhoud is built by decoding the body, replacing each HTML tag with a
                        ' space, trimming, and then passing the text to Kort with 300.
                        resultaat.Taken.Add(New HubspotTaak With {
                            .Id = taak.GetProperty("id").GetString,
                            .Onderwerp = Prop(p, "hs_task_subject"),
                            .Soort = Taaksoort(Prop(p, "hs_task_type")),
                            .Vervaldag = Datum(Prop(p, "hs_timestamp")),
                            .Prioriteit = Prioriteit(Prop(p, "hs_task_priority")),
                            .Inhoud = Kort(Regex.Replace(WebUtilityDecode(Prop(p, "hs_task_body")), "<[^>]+>", " ").Trim, 300)})
                    Next
                    volgende = Nogmeer(doc.RootElement)
                End Using
            Loop While volgende IsNot Nothing AndAlso resultaat.Taken.Count < 1000

            ' Companies are looked up only after paging ends, so all collected task ids are
            ' resolved in batched requests instead of one call per task.
            Dim bedrijven = Await BedrijvenVanAsync("tasks", resultaat.Taken.Select(Function(t) t.Id))
            For Each taak In resultaat.Taken
                Dim bedrijf As (Klant As String, NrKlant As Integer)
                If bedrijven.TryGetValue(taak.Id, bedrijf) Then
                    taak.Klant = bedrijf.Klant
                    taak.KlantRelatieId = bedrijf.NrKlant
                End If
            Next
            ' Tasks without a due date sort as Date.MaxValue, so they come last.
            resultaat.Taken = resultaat.Taken.OrderBy(Function(x) If(x.Vervaldag, Date.MaxValue)).ToList
        Catch ex As HubspotFout
            resultaat.Melding = ex.Message
        Catch ex As HttpRequestException
            ' Unlike the other HubSpot methods, this message leaves out the exception text.
            resultaat.Melding = "HubSpot is niet bereikbaar."
        Catch ex As TaskCanceledException
            resultaat.Melding = "HubSpot antwoordt niet (time-out)."
        End Try
        Return resultaat
    End Function

    ''' <summary>
    ''' Returns the HubSpot owner id for the given e-mail or, failing that, the name, and "" when
    ''' there is no token or no match. EigenaarsAsync is awaited here only to fill _eigenaarsVol. If
    ''' that read fails, the list is cleared and every lookup returns "".
    ''' </summary>
    Public Async Function EigenaarVanAsync(naam As String, email As String) As Task(Of String) Implements Erp.Relaties.IHubspot.EigenaarVanAsync
        If String.IsNullOrWhiteSpace(_token()) Then Return ""
        Await EigenaarsAsync()
        Dim verwachtEmail = If(email, "").Trim
        Dim verwachtNaam = If(naam, "").Trim
        ' E-mail wins over name. An empty e-mail or name matches nobody, and a default tuple with
        ' Item1 Nothing means no match, which returns "".
        Dim getroffen = _eigenaarsVol.FirstOrDefault(
            Function(o) verwachtEmail <> "" AndAlso
                        String.Equals(o.Email, verwachtEmail, StringComparison.OrdinalIgnoreCase))
        If getroffen.Item1 Is Nothing Then
            ' The trimmed name is compared with each entry's Voornaam as a whole string, ignoring
            ' case, so "jan" matches an entry whose Voornaam is "Jan".
            getroffen = _eigenaarsVol.FirstOrDefault(
                Function(o) verwachtNaam <> "" AndAlso
                            String.Equals(o.Voornaam, verwachtNaam, StringComparison.OrdinalIgnoreCase))
        End If
        Return If(getroffen.Item1, "")
    End Function

    ''' <summary>
    ''' Maps each object id of the given kind to its first associated company's name and cafcaid
    ''' number in three steps: association reads, company reads, then a join on company id. For
    ''' example, three tasks where two share company 7 and one has none yield one company read and
    ''' two entries.
    ''' </summary>
    Private Async Function BedrijvenVanAsync(soort As String, ids As IEnumerable(Of String)) As Task(Of Dictionary(Of String, (Klant As String, NrKlant As Integer)))
        Dim mapping = New Dictionary(Of String, String)
        ' Duplicate ids are dropped and the rest go out in batches of 1000, so 2500 ids take three
        ' association requests (1000, 1000 and 500).
        For Each reeks In ids.Distinct.Chunk(1000)
            Dim body = JsonSerializer.Serialize(New With {
                .inputs = reeks.Select(Function(i) New With {.id = i}).ToArray})
            Using doc = Await VraagAsync(HttpMethod.Post, $"crm/v4/associations/{soort}/companies/batch/read", body)
                For Each resultaat In doc.RootElement.GetProperty("results").EnumerateArray
                    ' Only the first associated company is used; tasks without one never enter the
                    ' mapping.
                    Dim eerste = resultaat.GetProperty("to").EnumerateArray.FirstOrDefault()
                    ' FirstOrDefault on an empty array gives a default JsonElement whose ValueKind
                    ' is Undefined, so this check skips objects without a company.
                    If eerste.ValueKind = JsonValueKind.Object Then
                        ' If the same from id appears in more than one result, the later one
                        ' overwrites the earlier.
                        mapping(resultaat.GetProperty("from").GetProperty("id").ToString) =
                               eerste.GetProperty("toObjectId").ToString
                    End If
                Next
            End Using
        Next
        Dim resultaten As New Dictionary(Of String, (Klant As String, NrKlant As Integer))

        ' Distinct reads each company once even when several tasks share it; each request carries
        ' at most 100 ids.
        For Each reeks In mapping.Values.Distinct.Chunk(100)
            Dim body = JsonSerializer.Serialize(New With {
                .properties = {"name", "cafcaid"},
                .inputs = reeks.Select(Function(i) New With {.id = i}).ToArray})
            Using doc = Await VraagAsync(HttpMethod.Post, "crm/v3/objects/companies/batch/read", body)
                For Each resultaat In doc.RootElement.GetProperty("results").EnumerateArray
                    Dim p = resultaat.GetProperty("properties")
                    Dim nr As Integer
                    ' A missing or non-numeric cafcaid leaves the customer number at 0.
                    Integer.TryParse(Prop(p, "cafcaid"), NumberStyles.Integer, CultureInfo.InvariantCulture, nr)
                    resultaten(resultaat.GetProperty("id").GetString) = (Prop(p, "name"), nr)
                Next
            End Using
        Next
        Dim koppeling As New Dictionary(Of String, (Klant As String, NrKlant As Integer))
        ' Tasks whose company did not come back are left out, so their Klant stays unset.
        For Each taakId In mapping
            Dim bedrijf As (Klant As String, NrKlant As Integer)
            If resultaten.TryGetValue(taakId.Value, bedrijf) Then koppeling(taakId.Key) = bedrijf
        Next
        Return koppeling
    End Function

End Class
End Namespace
