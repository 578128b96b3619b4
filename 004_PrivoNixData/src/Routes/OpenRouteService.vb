Namespace Routes

Public Class OpenRouteService

    Public Const StandaardUrl As String = "https://api.openrouteservice.org"
    Public Const AanvraagAdres As String = "https://openrouteservice.org/dev/#/signup"

    ' Eén gedeelde HttpClient. De time-out is een noodrem.
    Private Shared ReadOnly Http As New Net.Http.HttpClient With {.Timeout = TimeSpan.FromSeconds(20)}

    Private ReadOnly _sleutel As String
    Private ReadOnly _url As String

    Public Sub New(sleutel As String, Optional url As String = "")
        _sleutel = If(sleutel, "").Trim()
        _url = If(String.IsNullOrWhiteSpace(url), StandaardUrl, url.Trim().TrimEnd("/"c))
    End Sub

    Public Const PerMatrix As Integer = 50
    Public Shared Property Herpogingen As TimeSpan() = {TimeSpan.FromSeconds(1), TimeSpan.FromSeconds(3)}

    ' Plukt de afstanden en tijden uit de matrix-JSON (zie PostAsync).
    Public Shared Function LeesMatrix(json As String, aantal As Integer) As List(Of (Meters As Double?, Seconden As Double?))
        Dim rijen = New List(Of (Meters As Double?, Seconden As Double?))()
        Using doc = Text.Json.JsonDocument.Parse(json)
            Dim pak = Function(naam As String, j As Integer) As Double?
                          Dim mat As Text.Json.JsonElement
                          If Not doc.RootElement.TryGetProperty(naam, mat) OrElse
                             mat.ValueKind <> Text.Json.JsonValueKind.Array OrElse mat.GetArrayLength() = 0 Then Return Nothing
                          Dim rij = mat(0)
                          If rij.ValueKind <> Text.Json.JsonValueKind.Array OrElse j >= rij.GetArrayLength() OrElse
                             rij(j).ValueKind <> Text.Json.JsonValueKind.Number Then Return Nothing
                          Return rij(j).GetDouble()
                      End Function
            For j = 0 To aantal - 1
                rijen.Add((pak("distances", j), pak("durations", j)))
            Next
        End Using
        Return rijen
    End Function

    ' Open en lees een antwoord van ORS.
    ' Elke poging bouwt een NIEUWE aanvraag, want een aanvraag kan maar één keer verstuurd worden.
    Private Function PostAsync(pad As String, inhoud As String) As Threading.Tasks.Task(Of String)
        Return StuurAsync(Function() As Net.Http.HttpRequestMessage
                              Dim aanvraag As New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Post, _url & pad)
                              aanvraag.Headers.TryAddWithoutValidation("Authorization", _sleutel)
                              aanvraag.Headers.TryAddWithoutValidation("Accept", "application/json")
                              aanvraag.Content = New Net.Http.StringContent(inhoud, Text.Encoding.UTF8, "application/json")
                              Return aanvraag
                          End Function)
    End Function


    Private Shared Function Tijdelijk(status As Integer) As Boolean
        Return status = 500 OrElse status = 502 OrElse status = 503 OrElse status = 504
    End Function

    ' De foutcode en boodschap uit de JSON halen (error.code, error.message).
    Public Shared Function Uitleg(status As Integer, tekst As String) As String
        Dim code As Integer = 0
        Dim melding As String = ""
        Try
            Using doc = Text.Json.JsonDocument.Parse(If(tekst, ""))
                Dim fout As Text.Json.JsonElement
                If doc.RootElement.ValueKind = Text.Json.JsonValueKind.Object AndAlso
                   doc.RootElement.TryGetProperty("error", fout) Then
                    If fout.ValueKind = Text.Json.JsonValueKind.String Then
                        melding = fout.GetString()
                    ElseIf fout.ValueKind = Text.Json.JsonValueKind.Object Then
                        Dim waarde As Text.Json.JsonElement
                        If fout.TryGetProperty("code", waarde) AndAlso waarde.ValueKind = Text.Json.JsonValueKind.Number Then
                            code = waarde.GetInt32()
                        End If
                        If fout.TryGetProperty("message", waarde) AndAlso waarde.ValueKind = Text.Json.JsonValueKind.String Then
                            melding = waarde.GetString()
                        End If
                    End If
                End If
            End Using
        Catch ex As Text.Json.JsonException
        End Try

        If status = 429 OrElse (status = 403 AndAlso melding.IndexOf("quota", StringComparison.OrdinalIgnoreCase) >= 0) Then
            Return Vt("De gratis sleutel van OpenRouteService zit aan het maximum voor vandaag of voor deze minuut (2000 routes en 1000 adressen per dag). Probeer het later opnieuw.")
        ElseIf status = 401 OrElse status = 403 Then
            Return Vt("OpenRouteService weigert de sleutel. Kijk ze na in Beheer › Bedrijfsinstellingen › Extensies.") & If(melding <> "", String.Format(" (OpenRouteService: {0})", melding), "")
        ElseIf code = 2010 OrElse code = 2009 OrElse code = 2004 Then
            Return Vt("Geen route gevonden met de auto naar dit adres (geen weg in de buurt van het gevonden punt). Kijk het adres na.")
        Else
            Return VtF($"OpenRouteService geeft een fout ({status}{If(melding <> "", ": " & melding, "")}). Probeer het later opnieuw.")
        End If
    End Function


    Public Shared Function LeesPlaats(json As String) As Plaats
        Using doc = Text.Json.JsonDocument.Parse(json)
            Dim reeks As Text.Json.JsonElement
            If Not doc.RootElement.TryGetProperty("features", reeks) OrElse
               reeks.ValueKind <> Text.Json.JsonValueKind.Array OrElse reeks.GetArrayLength() = 0 Then Return Nothing

            Dim treffer As Text.Json.JsonElement = reeks(0)
            Dim punt, coords As Text.Json.JsonElement
            If Not treffer.TryGetProperty("geometry", punt) OrElse
               Not punt.TryGetProperty("coordinates", coords) OrElse
               coords.GetArrayLength() < 2 Then Return Nothing

            Dim plaats As New Plaats With {
                .Lengte = coords(0).GetDouble(),
                .Breedte = coords(1).GetDouble()}

            Dim eigen As Text.Json.JsonElement
            If treffer.TryGetProperty("properties", eigen) Then
                Dim tekst As Text.Json.JsonElement
                If eigen.TryGetProperty("label", tekst) AndAlso tekst.ValueKind = Text.Json.JsonValueKind.String Then
                    plaats.Label = tekst.GetString()
                End If
                If eigen.TryGetProperty("layer", tekst) AndAlso tekst.ValueKind = Text.Json.JsonValueKind.String Then
                    plaats.Laag = tekst.GetString()
                End If
            End If
            Return plaats
        End Using
    End Function

    Public Shared Function LeesRoute(json As String) As Route
        Using doc = Text.Json.JsonDocument.Parse(json)
            Dim routes As Text.Json.JsonElement
            If Not doc.RootElement.TryGetProperty("routes", routes) OrElse
               routes.ValueKind <> Text.Json.JsonValueKind.Array OrElse routes.GetArrayLength() = 0 Then

                Throw New RouteFout(Vt("Geen route gevonden met de auto naar dit adres."), 0)
            End If

            Dim route As New Route
            Dim samenvatting, getal As Text.Json.JsonElement
            If routes(0).TryGetProperty("summary", samenvatting) Then
                If samenvatting.TryGetProperty("distance", getal) AndAlso getal.ValueKind = Text.Json.JsonValueKind.Number Then
                    route.Meters = getal.GetDouble()
                End If
                If samenvatting.TryGetProperty("duration", getal) AndAlso getal.ValueKind = Text.Json.JsonValueKind.Number Then
                    route.Seconden = getal.GetDouble()
                End If
            End If
            Return route
        End Using
    End Function

    Public Async Function ZoekAsync(adres As Routeadres) As Threading.Tasks.Task(Of Plaats)
        If adres Is Nothing OrElse adres.IsLeeg Then Throw New RouteFout(Vt("Er is geen adres ingevuld."), 0)

        Dim plaats As Plaats = Nothing

        If adres.Tekst = "" AndAlso (adres.Gemeente & adres.Postcode) <> "" Then
            Dim delen As New List(Of (String, String))
            If adres.Straat <> "" Then delen.Add(("address", adres.Straat))
            If adres.Postcode <> "" Then delen.Add(("postalcode", adres.Postcode))
            If adres.Gemeente <> "" Then delen.Add(("locality", adres.Gemeente))
            If adres.Land <> "" Then delen.Add(("country", adres.Land))
            delen.Add(("size", "1"))

            Try
                Dim antwoord = Await HaalAsync("/geocode/search/structured", delen)
                plaats = LeesPlaats(antwoord)
            Catch ex As RouteFout
            End Try
        End If

        If plaats Is Nothing Then
            Dim delen As New List(Of (String, String)) From {("text", adres.ToString())}
            If adres.Land <> "" Then delen.Add(("boundary.country", adres.Land))
            delen.Add(("size", "1"))
            Dim antwoord = Await HaalAsync("/geocode/search", delen)
            plaats = LeesPlaats(antwoord)
        End If

        If plaats Is Nothing Then
            Throw New RouteFout(VtF($"Adres niet gevonden: {adres}. Kijk de straat, postcode en gemeente na."), 0)
        End If
        Return plaats
    End Function

    Private Async Function HaalAsync(pad As String, delen As List(Of (String, String))) As Threading.Tasks.Task(Of String)
        Dim deel = String.Join("&", Enumerable.Concat(New String() {"api_key=" & Uri.EscapeDataString(_sleutel)},
                delen.Select(Function(x) x.Item1 & "=" & Uri.EscapeDataString(x.Item2))))
        Return Await StuurAsync(Function() As Net.Http.HttpRequestMessage
                                    Dim aanvraag As New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Get, _url & pad & "?" & deel)
                                    aanvraag.Headers.TryAddWithoutValidation("Accept", "application/json")
                                    Return aanvraag
                                End Function)
    End Function


    Private Async Function StuurAsync(maak As Func(Of Net.Http.HttpRequestMessage)) As Threading.Tasks.Task(Of String)
        If _sleutel = "" Then Throw New RouteFout(Vt("Er is nog geen sleutel van OpenRouteService ingevuld (Beheer › Bedrijfsinstellingen › Extensies)."), -1)

        Dim poging As Integer = 0
        Do
            Dim status As Net.HttpStatusCode
            Dim tekst As String = ""
            Dim fout As String = ""
            Try
                Using aanvraag = maak()
                    Using antwoord = Await Http.SendAsync(aanvraag)
                        status = antwoord.StatusCode
                        tekst = Await antwoord.Content.ReadAsStringAsync()
                    End Using
                End Using

            Catch ex As Threading.Tasks.TaskCanceledException
                Throw New RouteFout(Vt("OpenRouteService antwoordt niet (na 20 seconden). Probeer het later opnieuw."), -1)

            Catch ex As Net.Http.HttpRequestException
                fout = ex.Message
            End Try

            If (fout <> "" OrElse Tijdelijk(CType(status, Integer))) AndAlso poging < Herpogingen.Length Then
                Await Threading.Tasks.Task.Delay(Herpogingen(poging))
                poging += 1
            Else
                If fout <> "" Then Throw New RouteFout(Vt("OpenRouteService is niet bereikbaar: ") & fout, -1)
                If CType(status, Integer) >= 200 AndAlso CType(status, Integer) < 300 Then Return tekst
                Throw New RouteFout(Uitleg(CType(status, Integer), tekst), CType(status, Integer))
            End If
        Loop
    End Function

    Public Async Function RouteAsync(van As Plaats, naar As Plaats) As Threading.Tasks.Task(Of Route)
        Dim delen = String.Format(Globalization.CultureInfo.InvariantCulture,
            "{{""coordinates"":[[{0},{1}],[{2},{3}]]}}",
            van.Lengte, van.Breedte, naar.Lengte, naar.Breedte)

        Dim antwoord = Await PostAsync("/v2/directions/driving-car", delen)
        Dim route = LeesRoute(antwoord)
        route.Van = van
        route.Naar = naar
        Return route
    End Function

    Public Async Function AfstandenAsync(van As Plaats, naar As IList(Of Plaats)) As Threading.Tasks.Task(Of List(Of Route))

        Dim uit As New List(Of Route)
        For i = 0 To naar.Count - 1 Step PerMatrix
            Dim blok = naar.Skip(i).Take(PerMatrix).ToList()
            Dim punten = String.Join(",",
                Enumerable.Concat(New Plaats() {van}, blok).Select(Function(p) String.Format(
                    Globalization.CultureInfo.InvariantCulture, "[{0},{1}]", p.Lengte, p.Breedte)))
            Dim bestemmingen = String.Join(",", Enumerable.Range(1, blok.Count))

            Dim delen = "{""locations"":[" & punten & "],""sources"":[0],""destinations"":[" & bestemmingen &
                        "],""metrics"":[""distance"",""duration""]}"
            Dim antwoord = Await PostAsync("/v2/matrix/driving-car", delen)
            Dim rijen = LeesMatrix(antwoord, blok.Count)

            For j = 0 To blok.Count - 1
                Dim rij = rijen(j)
                uit.Add(If(rij.Meters Is Nothing, Nothing,
                    New Route With {.Meters = rij.Meters.Value, .Seconden = rij.Seconden.GetValueOrDefault(),
                                     .Van = van, .Naar = blok(j)}))
            Next
        Next
        Return uit
    End Function

End Class

End Namespace
