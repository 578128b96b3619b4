' Stand-in for OpenRouteService (geocoding, directions and matrix for driving-car), not that service. Places come
' from the gazetteer Data/gemeenten.csv (towns by postcode, some streets); a route is the great-circle distance
' times a road factor, its time at an average speed. Keys: 56 hex characters, as /ors/dev/signup hands them out;
' a day's quota per key is kept in ors.json.
Public Class OpenRouteService
    Implements IDienst

    Public ReadOnly Property Prefix As String = "/ors/" Implements IDienst.Prefix

    Private Const Wegfactor As Double = 1.3
    Private Const KmPerUur As Double = 60.0
    ''' <summary>
    ''' One shared count of 2000 a day covers all endpoints here, whereas the real service keeps a
    ''' separate daily quota for each endpoint.
    ''' </summary>
    Private Const PerDag As Integer = 2000
    Private Shared ReadOnly Plaatsen As List(Of Dictionary(Of String, String)) = Register.LeesCsv("gemeenten.csv")
    Private Shared ReadOnly Opslag As New Opslag("ors")

    Public Async Function BehandelAsync(ctx As HttpListenerContext, pad As String) As Task Implements IDienst.BehandelAsync
        If pad = "dev/signup" Then
            ' Any request gets a fresh random key without an account, unlike the real service,
            ' whose keys belong to registered accounts.
            Await Http.TekstAsync(ctx, 200, "Je sleutel (API key): " & Convert.ToHexString(Security.Cryptography.RandomNumberGenerator.GetBytes(28)).ToLowerInvariant())
            Return
        End If
        Dim q = Http.Query(ctx)
        Dim sleutel = If(ctx.Request.HttpMethod = "GET", q("api_key"), ctx.Request.Headers("Authorization"))
        ' Only the form of the key is checked, so any 56 lowercase hex characters pass even if
        ' never issued, where the real service rejects keys it does not know.
        If Not Regex.IsMatch(If(sleutel, ""), "^[0-9a-f]{56}$") Then
            Await Http.JsonAsync(ctx, 403, New JsonObject From {{"error", "Access to this API has been disallowed"}})
            Return
        End If
        If Not Tel(sleutel) Then
            Await Http.JsonAsync(ctx, 403, New JsonObject From {{"error", "Quota exceeded"}})
            Return
        End If
        Select Case pad
            Case "geocode/search/structured", "geocode/search"
                Dim p = If(pad = "geocode/search", ZoekTekst(q("text")), Zoek(q("address"), q("postalcode"), q("locality")))
                Dim features As New JsonArray()
                ' At most one feature comes back, where the real geocoder returns a ranked list of
                ' candidates, ten by default.
                If p.Plaats IsNot Nothing Then
                    Dim naam = If(p.Straat <> "", $"{p.Straat}, {p.Plaats("postcode")} {p.Plaats("gemeente")}", $"{p.Plaats("postcode")} {p.Plaats("gemeente")}")
                    features.Add(New JsonObject From {
                        {"type", "Feature"},
                        {"geometry", New JsonObject From {{"type", "Point"}, {"coordinates", New JsonArray(Getal(p.Plaats("lengte")), Getal(p.Plaats("breedte")))}}},
                        {"properties", New JsonObject From {{"label", naam & ", " & p.Plaats("land")}, {"layer", p.Laag}, {"country_a", p.Plaats("land")}}}})
                End If
                Await Http.JsonAsync(ctx, 200, New JsonObject From {{"type", "FeatureCollection"}, {"features", features}})
            Case "v2/directions/driving-car"
                Dim json = Await Http.LeesJsonAsync(ctx)
                Dim punten = json?("coordinates")?.AsArray()
                If punten Is Nothing OrElse punten.Count < 2 Then
                    Await Http.JsonAsync(ctx, 400, New JsonObject From {{"error", New JsonObject From {{"code", 2003}, {"message", "Parameter 'coordinates' is missing."}}}})
                    Return
                End If
                Dim meters = 0.0
                For i = 1 To punten.Count - 1
                    meters += Afstand(punten(i - 1), punten(i))
                Next
                ' The route carries only a summary, none of the geometry, segments or way points
                ' that real directions answers hold.
                Await Http.JsonAsync(ctx, 200, New JsonObject From {{"routes", New JsonArray(New JsonObject From {
                    {"summary", New JsonObject From {{"distance", Math.Round(meters, 1)}, {"duration", Math.Round(Seconden(meters), 1)}}}})}})
            Case "v2/matrix/driving-car"
                Dim json = Await Http.LeesJsonAsync(ctx)
                Dim punten = json?("locations")?.AsArray()
                If punten Is Nothing OrElse punten.Count < 2 Then
                    Await Http.JsonAsync(ctx, 400, New JsonObject From {{"error", New JsonObject From {{"code", 6003}, {"message", "Parameter 'locations' is missing."}}}})
                    Return
                End If
                Dim bronnen = If(json("sources")?.AsArray().Select(Function(x) CInt(x)).ToList(), Enumerable.Range(0, punten.Count).ToList())
                Dim doelen = If(json("destinations")?.AsArray().Select(Function(x) CInt(x)).ToList(), Enumerable.Range(0, punten.Count).ToList())
                Dim afstanden As New JsonArray(), tijden As New JsonArray()
                For Each b In bronnen
                    Dim rij = doelen.Select(Function(d) Math.Round(Afstand(punten(b), punten(d)), 1)).ToList()
                    afstanden.Add(New JsonArray(rij.Select(Function(x) CType(JsonValue.Create(x), JsonNode)).ToArray()))
                    tijden.Add(New JsonArray(rij.Select(Function(x) CType(JsonValue.Create(Math.Round(Seconden(x), 1)), JsonNode)).ToArray()))
                Next
                ' Distances always come back and a metrics argument is ignored, whereas the real
                ' matrix returns only durations unless metrics asks for distance.
                Await Http.JsonAsync(ctx, 200, New JsonObject From {{"distances", afstanden}, {"durations", tijden}})
            Case Else
                Await Http.JsonAsync(ctx, 404, New JsonObject From {{"error", New JsonObject From {{"code", 404}, {"message", "Not found"}}}})
        End Select
    End Function

    ''' <summary>Counts one request for the key today; False once the day's quota is used.</summary>
    Private Shared Function Tel(sleutel As String) As Boolean
        SyncLock Opslag
            Dim dag = Date.Today.ToString("yyyy-MM-dd")
            Dim teller = Opslag.Data(sleutel)?.AsObject()
            If teller Is Nothing OrElse CStr(teller("dag")) <> dag Then teller = New JsonObject From {{"dag", dag}, {"aantal", 0}}
            teller("aantal") = CInt(teller("aantal")) + 1
            Opslag.Data(sleutel) = teller
            Opslag.Bewaar()
            Return CInt(teller("aantal")) <= PerDag
        End SyncLock
    End Function

    Private Shared Function Getal(s As String) As Double
        Return Double.Parse(s, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Road metres between two [lon, lat] points: the great-circle distance times the road factor.</summary>
    Private Shared Function Afstand(a As JsonNode, b As JsonNode) As Double
        Dim rad = Function(g As Double) g * Math.PI / 180
        Dim lat1 = rad(CDbl(a(1))), lat2 = rad(CDbl(b(1)))
        Dim h = Math.Sin((lat2 - lat1) / 2) ^ 2 + Math.Cos(lat1) * Math.Cos(lat2) * Math.Sin(rad(CDbl(b(0)) - CDbl(a(0))) / 2) ^ 2
        Return 2 * 6371000 * Math.Asin(Math.Sqrt(h)) * Wegfactor
    End Function

    Private Shared Function Seconden(meters As Double) As Double
        Return meters / (KmPerUur * 1000 / 3600)
    End Function

    Private Shared Function Gelijk(a As String, b As String) As Boolean
        Return String.Equals(If(a, "").Trim(), If(b, "").Trim(), StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>The street (without its number) in the town, else the town by postcode or name.</summary>
    Private Shared Function Zoek(adres As String, postcode As String, gemeente As String) As (Plaats As Dictionary(Of String, String), Laag As String, Straat As String)
        Dim stad = Plaatsen.FirstOrDefault(Function(p) p("laag") = "locality" AndAlso (Gelijk(p("postcode"), postcode) OrElse (postcode = "" AndAlso Gelijk(p("gemeente"), gemeente))))
        If stad Is Nothing AndAlso If(gemeente, "") <> "" Then stad = Plaatsen.FirstOrDefault(Function(p) p("laag") = "locality" AndAlso Gelijk(p("gemeente"), gemeente))
        If stad Is Nothing Then Return (Nothing, "", "")
        Dim straatNaam = Regex.Replace(If(adres, ""), "[\s,]*\d+\s*\w?(\s+(bus|bte)\s*\w+)?\s*$", "", RegexOptions.IgnoreCase).Trim()
        Dim straat = Plaatsen.FirstOrDefault(Function(p) p("laag") = "street" AndAlso Gelijk(p("naam"), straatNaam) AndAlso p("postcode") = stad("postcode"))
        If straat IsNot Nothing Then Return (straat, If(straatNaam = If(adres, "").Trim(), "street", "address"), If(adres, "").Trim())
        Return (stad, If(If(postcode, "") <> "", "postalcode", "locality"), "")
    End Function

    ''' <summary>Free text: a postcode or town named in it, then a street of that town named in it.</summary>
    Private Shared Function ZoekTekst(tekst As String) As (Plaats As Dictionary(Of String, String), Laag As String, Straat As String)
        tekst = If(tekst, "")
        Dim stad = Plaatsen.FirstOrDefault(Function(p) p("laag") = "locality" AndAlso Regex.IsMatch(tekst, "\b" & Regex.Escape(p("postcode")) & "\b"))
        If stad Is Nothing Then stad = Plaatsen.FirstOrDefault(Function(p) p("laag") = "locality" AndAlso tekst.Contains(p("gemeente"), StringComparison.OrdinalIgnoreCase))
        If stad Is Nothing Then Return (Nothing, "", "")
        Dim deel = tekst.Split(","c)(0).Trim()
        Return Zoek(If(tekst.Contains(","c), deel, ""), stad("postcode"), stad("gemeente"))
    End Function
End Class
