Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.Encodings.Web
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Globalization

Namespace Boekhouding

    ''' Serializer naar JSON met veiligheden plus hulpmiddelen voor het
    ''' uitpluizen van de antwoorden van Exact Online.
    Public NotInheritable Class ExactJson

        ''' Serializer voor verpakken van volledige antwoorden.
        Public Shared ReadOnly Compact As New JsonSerializerOptions() With
            {
                .Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping,
                .WriteIndented = False
            }

        ''' Serializer voor tonen van volledige antwoorden.
        Public Shared ReadOnly Leesbaar As New JsonSerializerOptions() With
            {
                .Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping,
                .WriteIndented = True
            }

        ''' Patroon van JSON datums zoals /Date(1779019236000)/.
        Private Shared ReadOnly DatumPatroon As New Regex(
            "^/Date\((-?\d+)([+-]\d{4})?\)/$", RegexOptions.CultureInvariant)

        ''' <summary>
        ''' Only shared members; the class is never instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' Haal alle cijfers uit een string.
        Public Shared Function Cijfers(s As String) As String
            If String.IsNullOrEmpty(s) Then Return ""
            ' Keeps only ASCII 0 to 9, so "a1-b2" gives "12"; null or empty gives an empty string.
            Return New String((From c As Char In s Where c >= "0"c AndAlso c <= "9"c).ToArray())
        End Function

        ''' Zet tekst om naar datum.
        Public Shared Function Datum(s As String) As DateTime?
            If String.IsNullOrWhiteSpace(s) Then Return Nothing
            Dim schoon As String = s.Trim()

            ' Matches /Date(ms)/ with an optional +hhmm or -hhmm suffix; any other text goes to
            ' the plain parse below.
            Dim m As Match = DatumPatroon.Match(schoon)
            If m.Success Then
                Dim ms As Long
                If Not Long.TryParse(
                        m.Groups(1).Value, NumberStyles.AllowLeadingSign,
                        CultureInfo.InvariantCulture, ms) Then Return Nothing

                ' Veiligheid: niet zomaar long naar datum omzetten omdat dat
                ' misgaat buiten het bereik van DateTime
                If ms < -62135596800000 OrElse ms > 253402300799000 Then Return Nothing

                ' The range check above keeps this call from throwing.
                Dim utc As DateTime = DateTimeOffset.FromUnixTimeMilliseconds(ms).UtcDateTime

                If m.Groups(2).Success Then
                    ' Verschuiving aanpassen voor door Exact opgegeven verschil
                    Dim t As String = m.Groups(2).Value
                    Dim minuten As Integer =
                        Integer.Parse(t.Substring(1, 2), CultureInfo.InvariantCulture) * 60 +
                        Integer.Parse(t.Substring(3, 2), CultureInfo.InvariantCulture)
                    ' +0130 is 1*60+30 = 90 minutes added; -0130 subtracts them.
                    utc = utc.AddMinutes(If(t(0) = "-"c, -minuten, minuten))
                End If

                ' Kind is Unspecified because the value may be shifted off UTC; without a suffix
                ' it still holds UTC time.
                Return DateTime.SpecifyKind(utc, DateTimeKind.Unspecified)
            End If

            Dim letterlijk As DateTime
            ' Ordinary date text, read with the invariant culture; unparseable text gives Nothing.
            If DateTime.TryParse(schoon, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, letterlijk) Then
                Return letterlijk
            End If

            Return Nothing
        End Function

        ''' Zoek datum uit property, mits beschikbaar.
        Public Shared Function Datum(e As JsonElement, naam As String) As DateTime?
            If e.ValueKind <> JsonValueKind.Object Then Return Nothing
            Dim v As JsonElement
            If Not e.TryGetProperty(naam, v) Then Return Nothing
            ' Only string values are parsed; numbers, null or a missing property give Nothing.
            If v.ValueKind = JsonValueKind.String Then Return Datum(v.GetString())
            Return Nothing
        End Function

        ''' Zoek tekst uit property, mits beschikbaar.
        Public Shared Function Tekst(e As JsonElement, naam As String) As String
            If e.ValueKind <> JsonValueKind.Object Then Return ""
            Dim v As JsonElement
            If Not e.TryGetProperty(naam, v) Then Return ""
            Select Case v.ValueKind
                Case JsonValueKind.String
                    Return If(v.GetString(), "")
                Case JsonValueKind.Number, JsonValueKind.True, JsonValueKind.False
                    ' Numbers and flags come back as raw JSON text, so 1.50 stays "1.50"; null,
                    ' objects and arrays give an empty string.
                    Return v.GetRawText()
                Case Else
                    Return ""
            End Select
        End Function

        ''' Zoek getal uit property, mits beschikbaar.
        Public Shared Function Getal(e As JsonElement, naam As String) As Decimal?
            If e.ValueKind <> JsonValueKind.Object Then Return Nothing
            Dim p As JsonElement
            If Not e.TryGetProperty(naam, p) Then Return Nothing

            Dim d As Decimal
            ' A number beyond the Decimal range fails here and ends as Nothing.
            If p.ValueKind = JsonValueKind.Number AndAlso p.TryGetDecimal(d) Then Return d

            ' In de praktijk komt het toch ook wel voor als tekst
            If p.ValueKind = JsonValueKind.String AndAlso
               Decimal.TryParse(p.GetString(),
                                NumberStyles.Float,
                                CultureInfo.InvariantCulture,
                                d) Then Return d

            ' Text needs a dot as decimal separator; "1,5" does not parse and gives Nothing.
            Return Nothing
        End Function

        ''' Zoek ja nee uit property, ongeacht is tekst of boolean.
        Public Shared Function JaNee(e As JsonElement, naam As String) As Boolean
            If e.ValueKind <> JsonValueKind.Object Then Return False
            Dim p As JsonElement
            If Not e.TryGetProperty(naam, p) Then Return False
            ' Only JSON true or the text "true" in any case count; "1", "yes", null and a missing
            ' property all give False.
            Return p.ValueKind = JsonValueKind.True OrElse
                   (p.ValueKind = JsonValueKind.String AndAlso
                    String.Equals(p.GetString(), "true", StringComparison.OrdinalIgnoreCase))
        End Function

        ''' Zoek alle records in element, in geval van meerdere records of eentje.
        Public Shared Function Resultaten(root As JsonElement) As List(Of JsonElement)
            ' No "d" property, or a d that is neither array nor object, gives an empty list.
            Dim alles As New List(Of JsonElement)()
            Dim d As JsonElement
            If root.ValueKind <> JsonValueKind.Object OrElse
               Not root.TryGetProperty("d", d) Then Return alles

            Dim lijst As JsonElement
            If d.ValueKind = JsonValueKind.Array Then
                ' Clones let the records outlive the JsonDocument that owns root.
                alles.AddRange(d.EnumerateArray().Select(Function(x) x.Clone()))
            ElseIf d.ValueKind = JsonValueKind.Object AndAlso
                   d.TryGetProperty("results", lijst) AndAlso
                   lijst.ValueKind = JsonValueKind.Array Then
                alles.AddRange(lijst.EnumerateArray().Select(Function(x) x.Clone()))
            ElseIf d.ValueKind = JsonValueKind.Object Then
                ' A single record; also reached when d has a results property that is not an
                ' array.
                alles.Add(d.Clone())
            End If

            Return alles
        End Function

        ''' Zoek URL van volgende pagina, mits aanwezig.
        Public Shared Function Volgende(root As JsonElement) As String
            Dim d, w As JsonElement
            If root.ValueKind = JsonValueKind.Object AndAlso
               root.TryGetProperty("d", d) AndAlso
               d.ValueKind = JsonValueKind.Object AndAlso
               d.TryGetProperty("__next", w) AndAlso
               w.ValueKind = JsonValueKind.String Then Return If(w.GetString(), "")
            ' Empty means there is no next page.
            Return ""
        End Function

        ''' Vertaal de onderliggende reden [antwoord] naar een leesbare
        ''' [boodschap]. Format van [antwoord] kan per type fout variëren.
        Public Shared Function Foutboodschap(antwoord As String) As String
            If String.IsNullOrWhiteSpace(antwoord) Then Return ""

            ' Probeer als JSON
            Try
                ' Invalid JSON throws JsonException, caught below so the text forms are tried.
                Using json As JsonDocument =
                      JsonDocument.Parse(antwoord)

                    ' Foutboodschap van exact zelf, OAuth, sessie, etc.
                    Dim fout, boodschap As JsonElement
                    If json.RootElement.ValueKind = JsonValueKind.Object AndAlso
                       json.RootElement.TryGetProperty("error", fout) Then

                        ' OData vorm, met verschillende inhoud
                        If fout.ValueKind = JsonValueKind.Object AndAlso
                           fout.TryGetProperty("message", boodschap) Then

                            ' Exact, OData vorm, meestal object
                            If boodschap.ValueKind = JsonValueKind.Object Then
                                Return Tekst(boodschap, "value")
                            End If

                            ' OData vorm, soms string
                            If boodschap.ValueKind = JsonValueKind.String Then
                                Return boodschap.GetString()
                            End If

                        End If

                        ' OAuth fout, tekst
                        If fout.ValueKind = JsonValueKind.String Then
                            Dim omschrijving As String =
                                Tekst(json.RootElement, "error_description")

                            ' {"error":"invalid_grant","error_description":"expired"} gives
                            ' "invalid_grant - expired".
                            Return fout.GetString() &
                                If(omschrijving <> "",
                                   " - " & omschrijving, "")
                        End If

                    End If

                    ' Microsoft model vorm
                    Dim bericht As String = Tekst(json.RootElement, "Message")
                    ' Names match case-sensitively, so only "Message" with a capital M is found.
                    If bericht <> "" Then Return bericht
                End Using

            Catch e As JsonException
                ' Toch geen JSON, gewoon verder als tekst
            End Try

            ' XML vorm: <message xml:lang="nl-NL">Sessie-fout</message>
            Dim w As Match =
                Regex.Match(antwoord, "<message[^>]*>(.*?)</message>",
                            RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            ' Only the first message element counts; Singleline lets its text span lines.
            If w.Success Then
                ' HTML-entiteiten omzetten naar gewone tekst
                Return WebUtility.HtmlDecode(w.Groups(1).Value).Trim()
            End If

            ' Fall-back, knippen antwoord, zodat geen ellenlange response
            Return If(antwoord.Length > 300, antwoord.Substring(0, 300) & "…", antwoord).Trim()
        End Function

        ''' Zet [node] van JSON-DOM om naar tekst, standaard compact.
        Public Shared Function Tekst(n As Nodes.JsonNode,
                                     Optional alsLeesbaar As Boolean = False) As String
            If n IsNot Nothing Then
                Return n.ToJsonString(If(alsLeesbaar, Leesbaar, Compact))
            Else
                ' A missing node is written as the JSON literal null.
                Return "null"
            End If
        End Function

    End Class

End Namespace
