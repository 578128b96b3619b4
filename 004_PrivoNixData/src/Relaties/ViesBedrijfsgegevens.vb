' Looks up a VAT number at the EU VIES REST service and fills a Bedrijfsgegevens with validity,
' name, legal form and address. ZoekOpBtwAsync normalises and pre-checks the number, builds the
' request from the address template and retries while VIES reports overload. It then hands name
' and address to ZetNaam and ZetAdres, which split off the legal form and postcode and pass the
' text through Hoofdletters. Expected failures end up as text in r.Fout rather than as exceptions,
' but cancellation by the caller is not caught.
Imports System.Globalization
Imports System.Net.Http
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports PrivoNix.Relaties

Namespace Relaties

Public Class ViesBedrijfsgegevens
    Implements IBedrijfsgegevens

    ''' <summary>
    ''' {0} is the VIES country code and {1} is the number without its two-letter prefix.
    ''' </summary>
    Private Const Adres = "https://ec.europa.eu/taxation_customs/vies/rest-api/ms/{0}/vat/{1}"

    ''' <summary>
    ''' One client is shared by every instance. Its 20-second timeout surfaces as an
    ''' OperationCanceledException, which the filtered catch below separates from caller
    ''' cancellation.
    ''' </summary>
    Private Shared ReadOnly Http As New HttpClient With {.Timeout = TimeSpan.FromSeconds(20)}

    Private ReadOnly _adres As String

    ''' <summary><paramref name="url"/> replaces the address up to /rest-api; empty keeps the fixed one.</summary>
    Public Sub New(Optional url As String = "")
        ' A trailing slash on the custom base is removed before the fixed suffix is appended, so
        ' no double slash appears in the request path.
        _adres = If(String.IsNullOrWhiteSpace(url), Adres, url.Trim().TrimEnd("/"c) & "/ms/{0}/vat/{1}")
    End Sub

    Public Async Function ZoekOpBtwAsync(btw As String, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of Bedrijfsgegevens) _
        Implements IBedrijfsgegevens.ZoekOpBtwAsync

        Dim nummer = RelatieRegels.NormaalBtw(btw)
        Dim r As New Bedrijfsgegevens With {.Btw = nummer, .Bron = "VIES (Europese Commissie)"}
        ' The length test runs first, so the character indexing never runs on a string shorter
        ' than four. Input that fails this check returns without any network call.
        If nummer.Length < 4 OrElse Not Char.IsLetter(nummer(0)) OrElse Not Char.IsLetter(nummer(1)) Then
            r.Fout = "Geef een btw-nummer, bv. BE0123456749."
            Return r
        End If
        r.Landcode = nummer.Substring(0, 2)

        ' Belgian numbers are validated locally, which saves a round trip for a mistyped check
        ' digit.
        If r.Landcode = "BE" AndAlso Not RelatieRegels.GeldigBelgischBtw(nummer) Then
            r.Fout = "Dit is geen geldig Belgisch btw-nummer (de controlecijfers kloppen niet)."
            Return r
        End If

        ' VIES uses EL for Greece instead of the ISO code GR, while r.Landcode keeps GR.
        Dim viesLand = If(r.Landcode = "GR", "EL", r.Landcode)
        Dim url = String.Format(CultureInfo.InvariantCulture, _adres, viesLand, Uri.EscapeDataString(nummer.Substring(2)))

        ' Only the overload and unavailable codes loop back. Every other path returns during the
        ' attempt that reaches it. The waits are 1500, 3000 and 4500 ms, so all four attempts
        ' spend at most 9 seconds waiting.
        For poging = 1 To 4
            Dim json As JsonElement
            Try
                Using antwoord = Await Http.GetAsync(url, annuleer)
                    Dim tekst = Await antwoord.Content.ReadAsStringAsync(annuleer)
                    json = JsonDocument.Parse(tekst).RootElement
                End Using
            Catch ex As OperationCanceledException When Not annuleer.IsCancellationRequested
                r.Fout = "VIES antwoordt niet (time-out). Probeer straks opnieuw."
                Return r
            Catch ex As HttpRequestException
                r.Fout = "VIES is niet bereikbaar: " & ex.Message
                Return r
            Catch ex As JsonException
                r.Fout = "VIES gaf een onverwacht antwoord."
                Return r
            End Try

            ' Veld yields "" when userError is absent, so a normal reply falls through to the
            ' isValid check.
            Dim gebruikersfout = Veld(json, "userError")
            If gebruikersfout = "MS_MAX_CONCURRENT_REQ" OrElse gebruikersfout = "GLOBAL_MAX_CONCURRENT_REQ" OrElse
               gebruikersfout = "MS_UNAVAILABLE" OrElse gebruikersfout = "SERVICE_UNAVAILABLE" OrElse gebruikersfout = "TIMEOUT" Then

                If poging >= 4 Then
                    r.Fout = "De btw-dienst van dit land is even overbelast of niet beschikbaar. Probeer binnen een minuut opnieuw."
                    Return r
                End If
                ' Passing annuleer makes a cancellation during the wait throw instead of retrying.
                Await Task.Delay(1500 * poging, annuleer)
                Continue For
            End If
            If gebruikersfout = "INVALID_INPUT" Then
                r.Fout = "VIES aanvaardt dit nummer niet (ongeldig formaat)."
                Return r
            End If

            Dim actief As JsonElement
            ' Only a JSON true counts as valid. A missing field or any other value kind marks the
            ' number inactive.
            r.Geldig = json.TryGetProperty("isValid", actief) AndAlso actief.ValueKind = JsonValueKind.True
            If Not r.Geldig Then
                r.Fout = "Dit btw-nummer is niet actief (volgens VIES)."
                Return r
            End If

            ZetNaam(r, Leeg(Veld(json, "name")))
            ZetAdres(r, Leeg(Veld(json, "address")))
            ' Geldig stays True while Fout is set here, so Fout alone does not mean the number is
            ' invalid.
            If r.Naam = "" Then
                r.Fout = "Het nummer is geldig, maar dit land geeft via VIES geen naam en adres door."
            End If
            Return r
        Next

        Return r
    End Function

    ''' <summary>
    ''' Returns "" when the root is not an object or when the property is missing or not a string.
    ''' </summary>
    Private Shared Function Veld(json As JsonElement, naam As String) As String
        Dim e As JsonElement
        If json.ValueKind = JsonValueKind.Object AndAlso json.TryGetProperty(naam, e) AndAlso
           e.ValueKind = JsonValueKind.String Then Return e.GetString()
        Return ""
    End Function

    ''' <summary>
    ''' VIES sends "---" where it has no data, and this treats it, like null, as empty.
    ''' </summary>
    Private Shared Function Leeg(s As String) As String
        s = If(s, "").Trim()
        If s = "---" Then Return ""
        Return s
    End Function

    ''' <summary>
    ''' Hoofdletters keeps words of three letters or fewer in capitals unless they appear in this
    ''' list of linking words.
    ''' </summary>
    Private Shared ReadOnly Lidwoorden As String() = {"DE", "DEN", "DER", "HET", "VAN", "EN", "OP", "TER", "TEN", "LA", "LE",
                                          "LES", "DU", "DES", "ET", "AUX", "AU", "SUR", "EN"}

    Private Shared ReadOnly Rechtsvormen As String() = {"NV", "BV", "BVBA", "EBVBA", "VZW", "IVZW", "CV", "CVBA", "CVOA",
                                            "COMMV", "COMM.V", "GCV", "VOF", "ESV", "SE", "SA", "SRL", "SPRL",
                                            "SPRLU", "ASBL", "SC", "SCRL", "SCS", "SNC", "SCOMM", "AISBL", "GIE",
                                            "EV", "BVBA-SPRL"}

    ''' <summary>
    ''' The legal form is split off only when more than one word remains, and the first word is
    ''' tried before the last. "JANSSENS BV" gives Rechtsvorm "BV" and Naam "Janssens". "B.V."
    ''' matches through dot removal but is stored with its dots.
    ''' </summary>
    Friend Shared Sub ZetNaam(r As Bedrijfsgegevens, naam As String)
        Dim woorden = naam.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).ToList()
        Dim isVorm = Function(w As String) Rechtsvormen.Contains(w.Trim(","c, "."c).Replace(".", "").ToUpperInvariant()) _
                     OrElse Rechtsvormen.Contains(w.Trim(","c).ToUpperInvariant())

        If woorden.Count > 1 AndAlso isVorm(woorden(0)) Then
            r.Rechtsvorm = woorden(0).Trim(","c).ToUpperInvariant()
            woorden.RemoveAt(0)
        ElseIf woorden.Count > 1 AndAlso isVorm(woorden(woorden.Count - 1)) Then
            r.Rechtsvorm = woorden(woorden.Count - 1).Trim(","c).ToUpperInvariant()
            woorden.RemoveAt(woorden.Count - 1)
        End If

        r.Naam = Hoofdletters(String.Join(" ", woorden).Trim().TrimEnd(","c))
    End Sub

    ''' <summary>
    ''' Only all-caps text is recased, and mixed-case input comes back untouched. "BAKKERIJ VAN DE
    ''' MOLEN NV" becomes "Bakkerij Van De Molen NV": NV is short and unlisted, so it stays in
    ''' capitals. Words containing digits are also kept as they are.
    ''' </summary>
    Friend Shared Function Hoofdletters(s As String) As String
        If s = "" OrElse s <> s.ToUpperInvariant() Then Return s
        Dim tekstInfo = CultureInfo.GetCultureInfo("nl-BE").TextInfo
        Return String.Join(" ", s.Split(" "c).Select(Function(w) _
            If(w.Length <= 3 AndAlso Not Lidwoorden.Contains(w), w,
            If(w.Any(AddressOf Char.IsDigit), w, tekstInfo.ToTitleCase(w.ToLowerInvariant())))))
    End Function

    ''' <summary>
    ''' "KERKSTRAAT 1" followed by "9000 GENT" on the next line gives Straat "Kerkstraat 1",
    ''' Postcode "9000" and Gemeente "Gent". A single line is never split, so it all goes into
    ''' Straat.
    ''' </summary>
    Friend Shared Sub ZetAdres(r As Bedrijfsgegevens, adres As String)
        Dim regels = adres.Replace(vbCrLf, vbLf).Split(vbLf).Select(Function(x) x.Trim()).Where(Function(x) x <> "").ToList()
        If regels.Count = 0 Then Return
        ' The pattern allows an optional country prefix with a hyphen, such as "L-1234", and an
        ' optional two-letter suffix, such as "1234 AB", before whitespace and the place name.
        Dim laatste = Regex.Match(regels(regels.Count - 1), "^([A-Z]{0,2}-?\d{4,5}(?:\s?[A-Z]{2})?)\s+(.+)$")
        If regels.Count > 1 AndAlso laatste.Success Then
            r.Postcode = laatste.Groups(1).Value
            r.Gemeente = Hoofdletters(laatste.Groups(2).Value)
            regels.RemoveAt(regels.Count - 1)
        End If
        ' Any remaining lines are joined with ", " into one street field.
        r.Straat = Hoofdletters(String.Join(", ", regels))
    End Sub

End Class

End Namespace
