' Connects the program to a server-side wish list, where users submit, vote on and comment on
' wishes and administrators review wishes and manage customer keys, by posting form-encoded fields
' to one HTTP endpoint and reading JSON replies. Each public method first gets the address and key
' through VerbindingAsync, then calls PostAsync with an action name and its fields, then maps the
' returned rows into model objects with the field helpers. PostAsync raises a WensenFout for
' transport failures, non-JSON replies, replies without "ok": true, and missing rows. The instance
' remembers the last login lookup per address and key, and a pause time for the review counter.
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json
Imports PrivoNix.Wensen

Namespace Wensen

  ''' <summary>
  ''' Toegang tot de wensenlijst op de server via 'Wensen.ashx'. Het internetadres en de
  ''' sleutel worden bij elke aanvraag opgehaald via de meegegeven verbinding; de sleutel
  ''' wordt per verzoek in de aanvraag meegestuurd en niet bewaard.
  ''' </summary>
  Public Class HttpWensen
    Implements IWensen

    ''' <summary>
    ''' Used by VerbindingAsync in place of a blank or whitespace-only address in the supplied
    ''' connection.
    ''' </summary>
    Public Const StandaardUrl As String = "https://wensen.example/Util/Wensen.ashx"

    ''' <summary>
    ''' One client is shared by every instance; its 15-second timeout surfaces in PostAsync as a
    ''' TaskCanceledException, which is reported as an unreachable endpoint.
    ''' </summary>
    Private Shared ReadOnly Http As New HttpClient With {
      .Timeout = TimeSpan.FromSeconds(15)}

    ''' <summary>
    ''' Invoked again on every request, so a changed address or key takes effect on the next call
    ''' without rebuilding this object.
    ''' </summary>
    Private ReadOnly _verbinding As Func(Of Task(Of WensenVerbinding))
    Private _wie As WensenAanmelding
    ''' <summary>
    ''' Cache key for _wie, in the form address, "|", normalised key; the initial "" can never match
    ''' a real key, because that key always contains "|".
    ''' </summary>
    Private _wieVoor As String = ""
    ''' <summary>
    ''' Until this moment TeBeoordelenAsync returns 0 without contacting the server; MinValue means
    ''' there is no pause.
    ''' </summary>
    Private _rustTot As Date = Date.MinValue

    Public Sub New(verbinding As Func(Of Task(Of WensenVerbinding)))
      _verbinding = verbinding
    End Sub

    ''' <summary>
    ''' Controleert of een internetadres met een veilige verbinding is
    ''' (https://, of http:// naar een lokaal adres).
    ''' </summary>
    Public Shared Function IsVeiligAdres(url As String) As Boolean
      Dim uri As System.Uri = Nothing
      ' A null address is treated as "", and surrounding spaces are ignored; relative or malformed
      ' addresses are rejected.
      If Not System.Uri.TryCreate((If(url, "")).Trim, UriKind.Absolute, uri) Then Return False
      If uri.Scheme = System.Uri.UriSchemeHttps Then Return True
      Return uri.Scheme = System.Uri.UriSchemeHttp AndAlso uri.IsLoopback
    End Function

#Region "Antwoorden lezen"

    ''' <summary>
    ''' Holds the parts of a reply that outlive the parsed JsonDocument; both fields contain cloned
    ''' elements, because PostAsync disposes the document before returning.
    ''' </summary>
    Private Class Antwoord
      ''' <summary>De rij-antwoorden onder 'root.rows'.</summary>
      Public Rijen As New List(Of JsonElement)
      ''' <summary>Het wortelvoorwerp, voor de aanvullende gegevens buiten 'rows'.</summary>
      Public Wortel As JsonElement
    End Class

    ''' <summary>
    ''' Fields that are absent or of the wrong JSON type fall back to "", 0 or False, and missing or
    ''' unparseable dates become Date's default value, so a sparse row still yields a Wens.
    ''' </summary>
    Private Shared Function NaarWens(e As JsonElement) As Wens
      Return New Wens With {
        .Id = GetalVan(e, "id"),
        .Titel = Tekst(e, "titel"),
        .Omschrijving = Tekst(e, "omschrijving"),
        .Onderdeel = Tekst(e, "onderdeel"),
        .Status = CType(GetalVan(e, "status"), WensStatus),
        .Gepubliceerd = Waar(e, "gepubliceerd"),
        .Reden = Tekst(e, "reden"),
        .Versie = Tekst(e, "versie"),
        .SamengevoegdMet = GetalVan(e, "samengevoegd_met"),
        .Aangemaakt = DatumVan(e, "aangemaakt").GetValueOrDefault(),
        .Gewijzigd = DatumVan(e, "gewijzigd").GetValueOrDefault(),
        .Eigen = Waar(e, "eigen"),
        .Stemmen = GetalVan(e, "stemmen"),
        .Gestemd = Waar(e, "gestemd"),
        .Reacties = GetalVan(e, "reacties"),
        .Waarom = Tekst(e, "waarom"),
        .Door = Tekst(e, "door"),
        .Aanvrager = Tekst(e, "aanvrager"),
        .Notitie = Tekst(e, "notitie"),
        .Voorbeeld = Waar(e, "voorbeeld")
      }
    End Function

#End Region

    ''' <summary>
    ''' De ongewijzigde tekst van het laatste antwoord van de server. Leeg als er
    ''' nog geen antwoord is opgehaald.
    ''' </summary>
    Public Property LaatsteAntwoord As String = ""

    ''' <summary><paramref name="n"/> als invariante tekst.</summary>
    Private Shared Function Getal(n As Integer) As String
      Return n.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The login lookup is cached per address and key; pass opnieuw = True to force a new request,
    ''' and a 401 reply in PostAsync clears the cache.
    ''' </summary>
    Public Async Function WieAsync(Optional opnieuw As Boolean = False) As Task(Of WensenAanmelding) Implements IWensen.WieAsync
      Dim v = Await VerbindingAsync()
      Dim cacheSleutel = v.Url & "|" & WensStatussen.NormaleSleutel(v.Sleutel)
      If Not opnieuw AndAlso _wie IsNot Nothing AndAlso _wieVoor = cacheSleutel Then Return _wie
      ' Rows(0) exists here because PostAsync throws on an empty reply for the "wie" action.
      Dim rijen = (Await PostAsync(v, "wie", Nothing)).Rijen
      Dim aanmelding = New WensenAanmelding With {.Bedrijf = Tekst(rijen(0), "bedrijf"), .Beheerder = Waar(rijen(0), "beheerder")}
      _wie = aanmelding
      _wieVoor = cacheSleutel
      Return aanmelding
    End Function

    Public Async Function LijstAsync() As Task(Of List(Of Wens)) Implements IWensen.LijstAsync
      ' An empty "rows" array is allowed for "lijst" and produces an empty list rather than an
      ' error.
      Dim r = Await PostAsync(Await VerbindingAsync(), "lijst", Nothing)
      Return r.Rijen.Select(AddressOf NaarWens).ToList
    End Function

    Public Async Function DetailAsync(id As Integer) As Task(Of WensDetail) Implements IWensen.DetailAsync
      Dim r = Await PostAsync(Await VerbindingAsync(), "detail", New Dictionary(Of String, String) From {
        {"id", Getal(id)}
      })
      ' PostAsync guarantees at least one row for "detail"; the reactions and voters are read from
      ' the reply root, outside "rows".
      Dim d As New WensDetail With {
        .Wens = NaarWens(r.Rijen(0))
      }
      Dim lijst As JsonElement
      If r.Wortel.TryGetProperty("reacties", lijst) AndAlso lijst.ValueKind = JsonValueKind.Array Then
        For Each e In lijst.EnumerateArray
          Dim stat As JsonElement
          ' A reaction's status stays Nothing unless the reply carries a numeric "status", so
          ' reactions without a status change are kept apart from status 0.
          Dim status As WensStatus? = Nothing
          If e.TryGetProperty("status", stat) AndAlso stat.ValueKind = JsonValueKind.Number Then
            status = CType(stat.GetInt32, WensStatus)
          End If
          d.Reacties.Add(New WensReactie With {
            .Id = GetalVan(e, "id"),
            .Soort = GetalVan(e, "soort"),
            .Status = status,
            .Versie = Tekst(e, "versie"),
            .Tekst = Tekst(e, "tekst"),
            .Aangemaakt = DatumVan(e, "aangemaakt").GetValueOrDefault(),
            .Van = Tekst(e, "van"),
            .Door = Tekst(e, "door"),
            .Bedrijf = Tekst(e, "bedrijf")
          })
        Next
      End If
      ' The lijst variable is reused; TryGetProperty overwrites it, and a missing or non-array
      ' "stemmers" leaves Stemmers empty.
      If r.Wortel.TryGetProperty("stemmers", lijst) AndAlso lijst.ValueKind = JsonValueKind.Array Then
        For Each e In lijst.EnumerateArray
          d.Stemmers.Add(New WensStemmer With {
            .Bedrijf = Tekst(e, "bedrijf"),
            .Gestemd = DatumVan(e, "gestemd").GetValueOrDefault()
          })
        Next
      End If
      Return d
    End Function

    Public Async Function NieuwAsync(wens As NieuweWens) As Task(Of Integer) Implements IWensen.NieuwAsync
      Dim r = Await PostAsync(Await VerbindingAsync(), "nieuw", New Dictionary(Of String, String) From {
        {"titel", wens.Titel},
        {"omschrijving", wens.Omschrijving},
        {"onderdeel", wens.Onderdeel},
        {"waarom", wens.Waarom},
        {"door", wens.Door}
      })
      ' Returns the id the server assigned to the new wish, or 0 if the row has no numeric "id".
      Return GetalVan(r.Rijen(0), "id")
    End Function

    Public Async Function StemAsync(id As Integer, aan As Boolean) As Task(Of Integer) Implements IWensen.StemAsync
      Dim r = Await PostAsync(Await VerbindingAsync(), "stem", New Dictionary(Of String, String) From {
        {"id", Getal(id)},
        {"aan", If(aan, "1", "0")}
      })
      ' Returns the vote total reported after the change, not a locally adjusted count.
      Return GetalVan(r.Rijen(0), "stemmen")
    End Function

    Public Async Function ReageerAsync(id As Integer, tekst As String, door As String) As Task Implements IWensen.ReageerAsync
      Await PostAsync(Await VerbindingAsync(), "reageer", New Dictionary(Of String, String) From {
        {"id", Getal(id)},
        {"tekst", tekst},
        {"door", door}
      })
    End Function

    ''' <summary>
    ''' The checks run in order: the active pause first, then the key check through
    ''' IsIngesteldAsync, which throws nothing, so a missing key gives 0 instead of a GeenSleutel
    ''' error.
    ''' </summary>
    Public Async Function TeBeoordelenAsync() As Task(Of Integer) Implements IWensen.TeBeoordelenAsync
      ' In rust na een server-uitval; geen sleutel = niets te doen;
      ' geen beheerder-aanmelding = geen aanvragen om te beoordelen.
      If Date.Now < _rustTot OrElse Not Await IsIngesteldAsync() Then Return 0
      Try
        Dim w = Await WieAsync()
        ' Non-administrators get 0 without a counter request; WieAsync usually answers this from
        ' its cache.
        If Not w.Beheerder Then Return 0
        Dim r = Await PostAsync(Await VerbindingAsync(), "tellers", Nothing)
        Return GetalVan(r.Rijen(0), "te_beoordelen")
      Catch ex As WensenFout When ex.Probleem = WensenProbleem.EindpuntNietBereikbaar OrElse
                                  ex.Probleem = WensenProbleem.ToegangGeweigerd
        ' Uitval of geweigerde sleutel: tien minuten rust.
        _rustTot = Date.Now.AddMinutes(10)
        ' Other problem kinds, such as Onbekend or GeenSleutel, are not caught here and still
        ' reach the caller.
        Return 0
      End Try
    End Function

    Public Async Function BeoordeelAsync(id As Integer, beoordeling As WensBeoordeling) As Task Implements IWensen.BeoordeelAsync
      Dim b = beoordeling
      ' These fields are always sent; a Nothing text becomes an empty value in PostAsync.
      Dim extra As New Dictionary(Of String, String) From {
        {"id", Getal(id)},
        {"status", Getal(b.Status)},
        {"gepubliceerd", If(b.Gepubliceerd, "1", "0")},
        {"reden", b.Reden},
        {"versie", b.Versie},
        {"notitie", b.Notitie},
        {"samenvoegen", Getal(b.SamenvoegenMet)},
        {"door", b.Door}
      }
      ' The title, description and section are sent only when not Nothing, so Nothing leaves the
      ' stored value out of the request while "" is sent as an empty value.
      If b.Titel IsNot Nothing Then extra("titel") = b.Titel
      If b.Omschrijving IsNot Nothing Then extra("omschrijving") = b.Omschrijving
      If b.Onderdeel IsNot Nothing Then extra("onderdeel") = b.Onderdeel
      Await PostAsync(Await VerbindingAsync(), "beoordeel", extra)
    End Function

#Region "Klanten"

    Public Async Function KlantenAsync() As Task(Of List(Of WensKlant)) Implements IWensen.KlantenAsync
      ' Like "lijst", "klanten" may return no rows, which gives an empty list.
      Dim r = Await PostAsync(Await VerbindingAsync(), "klanten", Nothing)
      Return r.Rijen.Select(Function(e) New WensKlant With {
        .Id = GetalVan(e, "id"),
        .Bedrijf = Tekst(e, "bedrijf"),
        .Contact = Tekst(e, "contact"),
        .Opmerking = Tekst(e, "opmerking"),
        .SleutelEinde = Tekst(e, "sleutel_einde"),
        .Beheerder = Waar(e, "beheerder"),
        .Actief = Waar(e, "actief"),
        .Aangemaakt = DatumVan(e, "aangemaakt").GetValueOrDefault(),
        .SleutelSinds = DatumVan(e, "sleutel_sinds").GetValueOrDefault(),
        .LaatstGebruikt = DatumVan(e, "laatst_gebruikt"),
        .Voorbeeld = Waar(e, "voorbeeld"),
        .AantalWensen = GetalVan(e, "wensen"),
        .AantalStemmen = GetalVan(e, "stemmen")
      }).ToList
    End Function

    Public Async Function KlantNieuwAsync(bedrijf As String, contact As String, opmerking As String, beheerder As Boolean) As Task(Of WensSleutel) Implements IWensen.KlantNieuwAsync
      Dim r = Await PostAsync(Await VerbindingAsync(), "klantnieuw", New Dictionary(Of String, String) From {
        {"bedrijf", bedrijf},
        {"contact", contact},
        {"opmerking", opmerking},
        {"beheerder", If(beheerder, "1", "0")}
      })
      ' The returned key text comes straight from the reply; an absent "sleutel" yields "".
      Return New WensSleutel With {
        .KlantId = GetalVan(r.Rijen(0), "id"),
        .Sleutel = Tekst(r.Rijen(0), "sleutel")
      }
    End Function

    Public Async Function NieuweSleutelAsync(klantId As Integer) As Task(Of WensSleutel) Implements IWensen.NieuweSleutelAsync
      Dim r = Await PostAsync(Await VerbindingAsync(), "klantsleutel", New Dictionary(Of String, String) From {
        {"id", Getal(klantId)}
      })
      Return New WensSleutel With {
        .KlantId = GetalVan(r.Rijen(0), "id"),
        .Sleutel = Tekst(r.Rijen(0), "sleutel")
      }
    End Function

    Public Async Function KlantActiefAsync(klantId As Integer, actief As Boolean) As Task Implements IWensen.KlantActiefAsync
      ' "klantactief" is among the actions allowed to return no rows, so an ok reply without rows
      ' succeeds.
      Await PostAsync(Await VerbindingAsync(), "klantactief", New Dictionary(Of String, String) From {
        {"id", Getal(klantId)},
        {"actief", If(actief, "1", "0")}
      })
    End Function

#End Region

#Region "Aanroepen en kern"

    ''' <summary>
    ''' Stuurt form-gecodeerde velden naar het adres in <paramref name="v"/>, met de sleutel,
    ''' en leest de rij-antwoorden. Een antwoord zonder rijen op een actie die rijen hoort
    ''' terug te geven, geeft een fout.
    ''' </summary>
    Private Async Function PostAsync(v As WensenVerbinding, actie As String,
                                     extra As Dictionary(Of String, String)) As Task(Of Antwoord)
      Dim body As String
      ' The key and action go first, but an entry in extra with the same name overwrites them,
      ' because the indexer replaces existing entries.
      Dim velden As New Dictionary(Of String, String) From {
        {"sleutel", v.Sleutel},
        {"actie", actie}
      }
      If extra IsNot Nothing Then
        For Each kv In extra
          ' Nothing values are sent as empty strings, so every field name always appears in the
          ' body.
          velden(kv.Key) = If(kv.Value, "")
        Next
      End If
      ' Each name and value is percent-escaped, e.g. key "ab c" with action "wie" becomes
      ' "sleutel=ab%20c&actie=wie", so the body is pure ASCII and matches the content encoding.
      body = String.Join("&", velden.Select(Function(kv)
                                              Return Uri.EscapeDataString(kv.Key) & "=" & Uri.EscapeDataString(kv.Value)
                                            End Function))
      Dim text As String
      Dim status As Integer
      Try
        Using content As New StringContent(body, Encoding.ASCII, "application/x-www-form-urlencoded")
          Using respons = Await Http.PostAsync(v.Url, content)
            text = Await respons.Content.ReadAsStringAsync
            status = CInt(respons.StatusCode)
          End Using
        End Using
      Catch ex As Exception When TypeOf ex Is HttpRequestException OrElse TypeOf ex Is TaskCanceledException
        ' Status 0 marks a failure before any HTTP status was received.
        Throw New WensenFout("De wensenlijst van Taltenix is niet bereikbaar: " & ex.Message, WensenProbleem.EindpuntNietBereikbaar, 0)
      End Try
      ' Stored before parsing, so the raw text of a failed or non-JSON reply is still available
      ' afterwards.
      LaatsteAntwoord = text

      Dim json As JsonDocument
      Try
        json = JsonDocument.Parse(text)
      Catch
        ' A 404 with a non-JSON body gets its own message; any other non-JSON reply, including a
        ' 401 with an HTML body, reports its status as unreachable.
        If status = 404 Then Throw New WensenFout("De wensenlijst staat nog niet op de server van Taltenix (Wensen.ashx).",
                                                  WensenProbleem.EindpuntNietBereikbaar, status)
        Throw New WensenFout($"Onverwacht antwoord van de server van Taltenix ({status}).",
                             WensenProbleem.EindpuntNietBereikbaar, status)
      End Try
      Using json
        Dim wortel = json.RootElement
        Dim ok As JsonElement
        ' A reply counts as successful only when "ok" is the JSON literal true; a missing "ok" or
        ' "ok": 1 is treated as an error.
        If Not wortel.TryGetProperty("ok", ok) OrElse ok.ValueKind <> JsonValueKind.True Then
          Dim fout As JsonElement
          ' The server's "error" text is used when it is a string; otherwise the message is e.g.
          ' "fout 500".
          Dim omschrijving = If(wortel.TryGetProperty("error", fout) AndAlso fout.ValueKind = JsonValueKind.String,
                                fout.GetString, $"fout {status}")
          If status = 401 Then
            ' Clearing the cached login forces WieAsync to ask again once a new key is configured.
            _wie = Nothing
            Throw New WensenFout("De sleutel voor Wensen en ideeën werd geweigerd (fout of ingetrokken).",
                                 WensenProbleem.ToegangGeweigerd, status)
          End If
          Throw New WensenFout(omschrijving, WensenProbleem.Onbekend, status)
        End If
        ' Clone is required because the document is disposed at the end of this Using block, which
        ' would invalidate the root and row elements.
        Dim resultaat As New Antwoord With {.Wortel = wortel.Clone}
        Dim rijen As JsonElement
        If wortel.TryGetProperty("rows", rijen) AndAlso rijen.ValueKind = JsonValueKind.Array Then
          resultaat.Rijen = rijen.EnumerateArray.Select(Function(e) e.Clone).ToList
        End If
        ' Only "lijst", "klanten", "beoordeel", "klantactief" and "reageer" may return no rows;
        ' for every other action the callers read Rijen(0), so an empty reply is turned into an
        ' error here.
        If resultaat.Rijen.Count = 0 AndAlso actie <> "lijst" AndAlso actie <> "klanten" AndAlso
           actie <> "beoordeel" AndAlso actie <> "klantactief" AndAlso actie <> "reageer" Then
          Throw New WensenFout("Leeg antwoord van de server van Taltenix.", WensenProbleem.EindpuntNietBereikbaar, status)
        End If
        Return resultaat
      End Using
    End Function

    Private Async Function VerbindingAsync() As Task(Of WensenVerbinding)
      Dim v = Await _verbinding.Invoke()
      ' The key is judged after NormaleSleutel, so a key that normalises to "" counts as missing,
      ' just as in IsIngesteldAsync.
      If v Is Nothing OrElse WensStatussen.NormaleSleutel(v.Sleutel) = "" Then
        Throw New WensenFout("Er is nog geen sleutel ingesteld voor Wensen en ideeën.", WensenProbleem.GeenSleutel, 0)
      End If
      ' The default address is written into the returned connection object itself.
      If String.IsNullOrWhiteSpace(v.Url) Then v.Url = StandaardUrl
      ' The address is checked after the default is filled in, so only an explicitly configured
      ' address can fail here.
      If Not IsVeiligAdres(v.Url) Then
        Throw New WensenFout("Het adres van de wensenlijst moet met https:// beginnen.", WensenProbleem.EindpuntNietBereikbaar, 0)
      End If
      Return v
    End Function

    ''' <summary>
    ''' Geeft aan of er een sleutel is ingesteld, zonder een fout te werpen.
    ''' </summary>
    Public Async Function IsIngesteldAsync() As Task(Of Boolean) Implements IWensen.IsIngesteldAsync
      ' Only the key is checked; an unsafe address is not detected here and fails later in
      ' VerbindingAsync.
      Dim v = Await _verbinding.Invoke()
      Return v IsNot Nothing AndAlso WensStatussen.NormaleSleutel(v.Sleutel) <> ""
    End Function

#End Region

#Region "Veldhulpen"

    Private Shared Function Tekst(e As JsonElement, n As String) As String
      Dim v As JsonElement
      ' Missing properties and non-string values such as null or numbers all read as "".
      If Not e.TryGetProperty(n, v) OrElse v.ValueKind <> JsonValueKind.String Then Return ""
      Return v.GetString
    End Function

    Private Shared Function GetalVan(e As JsonElement, n As String) As Integer
      Dim v As JsonElement
      ' Missing or non-numeric values read as 0; a number that does not fit in an Int32 makes
      ' GetInt32 throw.
      If Not e.TryGetProperty(n, v) OrElse v.ValueKind <> JsonValueKind.Number Then Return 0
      Return v.GetInt32
    End Function

    Private Shared Function Waar(e As JsonElement, n As String) As Boolean
      Dim v As JsonElement
      ' Only the JSON literal true counts; "true" as a string or 1 reads as False.
      Return e.TryGetProperty(n, v) AndAlso v.ValueKind = JsonValueKind.True
    End Function

    Private Shared Function DatumVan(e As JsonElement, n As String) As Date?
      Dim d As Date
      ' Only this exact pattern with seconds and no fraction or zone parses; anything else,
      ' including "", returns Nothing, which most callers turn into Date's default value.
      If Date.TryParseExact(Tekst(e, n), "yyyy-MM-ddTHH:mm:ss", Globalization.CultureInfo.InvariantCulture,
                            Globalization.DateTimeStyles.None, d) Then Return d
      Return Nothing
    End Function

#End Region

  End Class

End Namespace
