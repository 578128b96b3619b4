' Runs a scheduled export from start to finish. MaakAsync fetches the rows of a list source
' through the saved view and applies the view's filters and sort. For incremental exports it keeps
' only the rows that changed since the stored state, then writes the file and an optional manifest
' under a temporary name before moving them into place. VoerUitAsync and ProefAsync wrap
' MaakAsync, turn any exception into an error text and report the outcome through d.Exports; the
' trial run writes only to a fresh folder under the system temp path. RondeAsync claims the due
' exports, runs each through VoerUitAsync in turn and joins one line per export.
Imports System.Text.Json

Partial Module WeergaveExport

    ''' <summary>
    ''' Carries a row through filtering, sorting, diffing and writing. Waarden and Teksten hold one
    ''' entry per exported column in the same order, so index i of both refers to kolommen(i), and
    ''' every writer relies on that alignment.
    ''' </summary>
    Private Class Rij
        Public Sleutel As String = ""
        Public Waarden() As Object
        Public Teksten() As String
        ''' <summary>De vingerafdruk van wat in de rij staat — om wijzigingen te zien.</summary>
        Public Hash As String = ""
        ''' <summary>Leeg (ongewijzigd), nieuw, gewijzigd of verwijderd.</summary>
        Public Wijziging As String = ""
    End Class

    ''' <summary>
    ''' Indented output for the JSON array and the manifest; the relaxed encoder leaves non-ASCII
    ''' characters such as accented letters unescaped.
    ''' </summary>
    Private ReadOnly JsonOpties As New JsonWriterOptions With {.Indented = True, .Encoder = System.Text.Encodings.Web.JavaScriptEncoder.UnsafeRelaxedJsonEscaping}
    ''' <summary>
    ''' Compact variant for NDJSON, where each record must stay on a single line.
    ''' </summary>
    Private ReadOnly JsonRegelOpties As New JsonWriterOptions With {.Indented = False, .Encoder = System.Text.Encodings.Web.JavaScriptEncoder.UnsafeRelaxedJsonEscaping}

    ''' <summary>Voert een geplande export uit en meldt het resultaat (pad,
    ''' aantallen, toestand of storing) terug aan de exportlijst. Een fout wordt
    ''' niet gegooid maar als storing teruggegeven.</summary>
    Public Async Function VoerUitAsync(d As Diensten, e As Lijsten.GeplandeExport) As Task(Of (uitkomst As ExportUitkomst, storing As String))
        ' Captured before the export runs so the report carries the start time; the next-run time
        ' is computed later, after the export has finished.
        Dim nu = Date.Now
        Dim uit As ExportUitkomst = Nothing, storing = ""
        ' A failure while building the file is kept as the error text rather than thrown, so the
        ' report below still runs and records it.
        Try
            uit = Await MaakAsync(d, e)
        Catch ex As Exception
            storing = ex.Message
        End Try
        Try
            ' Without a result the path is empty, both counts are zero and the state passed on is
            ' Nothing.
            Await d.Exports.GedaanAsync(e.Id, If(uit?.Pad, ""), storing, e.VolgendeNa(DateTime.Now), If(uit IsNot Nothing, uit.Records, 0), If(uit IsNot Nothing, uit.Verwijderd, 0), If(uit IsNot Nothing, uit.Toestand, Nothing), nu)
        Catch ex As Exception
            ' A reporting failure is appended to any export error with "; " so neither message is
            ' lost.
            storing = If(storing = "", ex.Message, storing & "; " & ex.Message)
        End Try
        Return (uit, storing)
    End Function

    ''' <summary>Een proefuitvoering naar een tijdelijke map, nooit naar de
    ''' ingestelde. Een bewaarde export krijgt de proef in zijn logboek.</summary>
    Public Async Function ProefAsync(d As Diensten, e As Lijsten.GeplandeExport) As Task(Of (uitkomst As ExportUitkomst, storing As String))
        Dim nu = Date.Now
        ' Each trial gets its own timestamped subfolder, down to the second, so successive trials
        ' normally land in separate folders.
        Dim proefMap = IO.Path.Combine(IO.Path.GetTempPath(), "PrivoNix", "datapush-proef", DateTime.Now.ToString("yyyyMMdd-HHmmss"))
        Dim uit As ExportUitkomst = Nothing, storing = ""
        Try
            uit = Await MaakAsync(d, e, proefMap)
        Catch ex As Exception
            storing = ex.Message
        End Try
        Try
            ' Only a saved export (Id not zero) gets the trial logged; a logging failure is
            ' ignored so it never replaces the trial's own outcome.
            If e.Id <> 0 Then Await d.Exports.ProefGelogdAsync(e.Id, If(uit?.Pad, ""), storing, If(uit Is Nothing, 0, uit.Records), nu)
        Catch
        End Try
        Return (uit, storing)
    End Function

    ''' <summary>Voert één ronde uit: eist de exports op die aan de beurt zijn,
    ''' voert ze elk uit en geeft per export een regel terug.</summary>
    Public Async Function RondeAsync(d As Diensten) As Task(Of String)
        ' Without an export service there is nothing to run, and an empty string means no lines to
        ' report.
        If d?.Exports Is Nothing Then Return ""
        Dim onderwerpen As List(Of Lijsten.GeplandeExport)
        Try
            ' A failure to claim ends the round with a single error line.
            onderwerpen = Await d.Exports.OpeisenAsync()
        Catch ex As Exception
            Return "exports: " & ex.Message
        End Try
        If onderwerpen.Count = 0 Then Return ""
        ' The full export list is loaded once per round, not once per export.
        Dim alle = Await d.Exports.LijstAsync(""), uitgevoerd As New List(Of String)
        For Each onderwerp In onderwerpen
            ' Exports run one after another; each uses the entry from the full list with the same
            ' Id when there is one, otherwise the claimed object itself.
            Dim resultaat = Await VoerUitAsync(d, If(alle.FirstOrDefault(Function(x) x.Id = onderwerp.Id), onderwerp))
            ' A success line is built only when the error text is empty; MaakAsync then returned
            ' normally, so uitkomst is set.
            uitgevoerd.Add(If(resultaat.storing = "",
                $"export ‘{onderwerp.Naam}’ → {resultaat.uitkomst.Pad} ({resultaat.uitkomst.Samenvatting})",
                $"export ‘{onderwerp.Naam}’ mislukt: {resultaat.storing}"))
        Next
        Return String.Join("; ", uitgevoerd)
    End Function

    ''' <summary>De generieke export: de rijen en kolommen van de lijst zoals de
    ''' weergave ze toont — gefilterd en gesorteerd — naar een map weggeschreven,
    ''' eerst onder een tijdelijke naam en dan op zijn plaats gezet.</summary>
    Public Async Function MaakAsync(d As Diensten, e As Lijsten.GeplandeExport, Optional proefMap As String = Nothing) As Task(Of ExportUitkomst)

        ' An unknown screen key, or a service that is not a list source, stops the export before
        ' anything is written.
        Dim lijstbron = Bron(d, e.Scherm)
        If lijstbron Is Nothing Then Throw New InvalidOperationException(VertaalFuncties.VtF($"Onbekend scherm ‘{e.Scherm}’."))
        ' De proef schrijft naar een eigen tijdelijke map, nooit naar de ingestelde.
        Dim map = If(proefMap, e.Map).Trim : If map = "" Then Throw New InvalidOperationException(VertaalFuncties.Vt("Er is geen map ingesteld."))

        ' The saved view JSON supplies the columns, filters, sort column, sort direction and
        ' period.
        Dim instelling = JsonSerializer.Deserialize(Of WeergaveInstelling)(e.Weergave)
        ' Column definitions keyed case-insensitively, so saved keys match regardless of casing.
        Dim definities = lijstbron.WeergaveKolommen().ToDictionary(Function(k) k.Sleutel, StringComparer.OrdinalIgnoreCase)
        ' Columns the source no longer defines are dropped silently; the export only fails when
        ' none remain.
        Dim sleutels = instelling.Kolommen.Where(Function(k) definities.ContainsKey(k.Sleutel)).
            Select(Function(k) k.Sleutel).ToList
        If sleutels.Count = 0 Then Throw New InvalidOperationException(VertaalFuncties.Vt("De weergave heeft geen kolommen."))

        ' Het periode‑raam van de weergave bepaalt welke rijen de bron levert.
        Dim periode = EigenWeergave.PeriodeIndex(instelling.Periode)
        ' The source is asked for at most 500000 rows inside the period window; a truncated result
        ' is refused rather than exported partially.
        Dim data = Await lijstbron.WeergaveAsync(sleutels, EigenWeergave.Periodes(periode).Item3.Invoke(), 500000, Nothing)
        If data.Afgekapt Then Throw New InvalidOperationException(VertaalFuncties.Vt("Meer dan 500.000 rijen: maak de periode korter of filter meer."))
        ' Definitions follow the order of the columns the source returned, which is the index
        ' order of every row's values.
        Dim kolommen = data.Kolommen.Select(Function(k) definities(k)).ToList
        Dim soorten = kolommen.Select(Function(k) k.Soort).ToArray
        ' Each value is formatted for display by its column type; these texts drive filtering and
        ' most text outputs.
        Dim rijen As List(Of Rij) = data.Rijen.Select(Function(r) New Rij With {.Sleutel = r.Sleutel, .Waarden = r.Waarden, .Teksten = r.Waarden.Select(Function(v, i) EigenWeergave.Opmaak(v, soorten(i))).ToArray}).ToList

        ' Filters apply one after another, so a row must pass all of them. A filter on a column
        ' absent from the data, or with no value list, is skipped; an empty list removes every
        ' row.
        For Each f In If(instelling.Filters, New Dictionary(Of String, List(Of String)))
            Dim i = data.Kolommen.FindIndex(Function(k) String.Equals(k, f.Key, StringComparison.OrdinalIgnoreCase))
            If i >= 0 AndAlso f.Value IsNot Nothing Then
                Dim waarden As New HashSet(Of String)(f.Value, StringComparer.OrdinalIgnoreCase)
                ' A row passes when its display text, with empty text replaced by
                ' EigenWeergave.Leeg, is in the set, ignoring case: a filter of {"Open"} keeps a
                ' row showing "open".
                rijen = rijen.Where(Function(r) waarden.Contains(If(r.Teksten(i) = "", EigenWeergave.Leeg, r.Teksten(i)))).ToList
            End If
        Next
        ' No sort key, or one not among the returned columns, keeps the source order.
        Dim sorteerIndex = If(String.IsNullOrEmpty(instelling.Sorteer), -1, data.Kolommen.FindIndex(Function(k) String.Equals(k, instelling.Sorteer, StringComparison.OrdinalIgnoreCase)))
        ' Sorting compares raw values, not display texts, and descending flips the sign; List.Sort
        ' is not stable, so rows with equal values may change places.
        If sorteerIndex >= 0 Then rijen.Sort(Function(a, b) If(instelling.Aflopend, -1, 1) * EigenWeergave.Vergelijk(a.Waarden(sorteerIndex), b.Waarden(sorteerIndex)))

        ' Incrementeel: elke rij wordt vergeleken met de vorige toestand van deze
        ' export; enkel nieuwe, gewijzigde en verwijderde rijen blijven over.
        Dim uit As New ExportUitkomst
        If e.Incrementeel Then
            ' Hashes cover the raw values in invariant form, so display formatting alone never
            ' makes a row look changed.
            For Each r In rijen : r.Hash = RijHash(r.Waarden, soorten) : Next
            ' An unsaved export (Id 0) has no stored state and is treated as a first run, just
            ' like an export whose stored state is empty.
            Dim vorige As Dictionary(Of String, String) = If(
                e.Id <> 0, LeesToestand(Await d.Exports.ToestandAsync(e.Id)), Nothing)
            uit.EersteKeer = (vorige Is Nothing)
            vorige = If(vorige, New Dictionary(Of String, String)(StringComparer.Ordinal))
            Dim nu As New Dictionary(Of String, String)(StringComparer.Ordinal),
                ongewijzigd As New List(Of Rij)
            ' Example: previous state {A:h1, B:h2} and current rows A:h1, B:h3, C:h4 give B
            ' changed and C new, while A is left out. The new state records every current row, so
            ' unchanged rows stay known for the next run.
            For Each r In rijen
                nu(r.Sleutel) = r.Hash
                Dim oud As String = Nothing
                If Not vorige.TryGetValue(r.Sleutel, oud) Then
                    r.Wijziging = "nieuw" : ongewijzigd.Add(r) : uit.Nieuw += 1
                ElseIf oud <> r.Hash Then
                    r.Wijziging = "gewijzigd" : ongewijzigd.Add(r) : uit.Gewijzigd += 1
                End If
            Next
            ' Keys stored last time but absent now become "verwijderd" rows with empty values and
            ' texts, sized to the column count so writers can index them like any other row.
            For Each weg In vorige.Keys.Where(Function(x) Not nu.ContainsKey(x)).ToList
                ongewijzigd.Add(New Rij With {.Sleutel = weg, .Wijziging = "verwijderd", .Waarden = New Object(soorten.Length - 1) {}, .Teksten = Enumerable.Repeat("", soorten.Length).ToArray}) : uit.Verwijderd += 1
            Next
            rijen = ongewijzigd
            ' The new state is only handed back here; VoerUitAsync passes it on when it reports
            ' the outcome.
            uit.Toestand = SchrijfToestand(nu)
        End If
        ' Deletion markers are not counted; outside incremental mode no row has a change kind, so
        ' every row counts.
        uit.Records = rijen.Where(Function(r) r.Wijziging <> "verwijderd").Count()

        Dim tijdstip = DateTime.Now
        ' The key and change columns are written only for incremental exports.
        Dim pad = IO.Path.Combine(map, Bestandsnaam(e, tijdstip)),
            metSleutel As Boolean = e.Incrementeel
        Await Task.Run(Sub()
                           ' Creates the target folder when it does not exist yet.
                           IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(pad))
                           ' Writing goes to a ".bezig" file that replaces the final name only
                           ' once complete, so readers never see a half-written file and an older
                           ' file with the same name is overwritten.
                           Dim tijdelijk = pad & ".bezig"
                           ' Any format other than csv, json, ndjson or md, including none at all,
                           ' produces Excel.
                           Select Case If(e.Formaat, "").ToLowerInvariant
                               Case "csv" : SchrijfCsv(tijdelijk, kolommen, rijen, metSleutel)
                               Case "json" : SchrijfJson(tijdelijk, kolommen, rijen, metSleutel, regels:=False)
                               Case "ndjson" : SchrijfJson(tijdelijk, kolommen, rijen, metSleutel, regels:=True)
                               Case "md" : SchrijfMarkdown(tijdelijk, e, kolommen, rijen, metSleutel, tijdstip)
                               Case Else : SchrijfExcel(tijdelijk, e, kolommen, rijen, metSleutel)
                           End Select
                           IO.File.Move(tijdelijk, pad, True)
                           ' Een manifest naast het bestand: wat erin staat en een controlegetal.
                           If e.Manifest Then
                               ' The manifest hashes the final file after the move and is itself
                               ' written under a temporary name and then moved into place.
                               uit.ManifestPad = pad & ".manifest.json"
                               SchrijfManifest(uit.ManifestPad & ".bezig", d, e, kolommen, pad, uit, tijdstip, instelling)
                               IO.File.Move(uit.ManifestPad & ".bezig", uit.ManifestPad, True)
                           End If
                       End Sub)
        ' The path is set only after the file and manifest exist; the manifest takes the path from
        ' its own argument instead.
        uit.Pad = pad
        Return uit
    End Function

    ''' <summary>Het manifest van een export: bron, bedrijf, tijdstip, formaat,
    ''' bestand met grootte en SHA‑256, periode, aantallen en de kolommen.</summary>
    Private Sub SchrijfManifest(pad As String, d As Diensten, e As Lijsten.GeplandeExport, kolommen As List(Of Lijsten.WeergaveKolom),
                                bestand As String, uit As ExportUitkomst, nu As Date, w As WeergaveInstelling)
        ' The whole file is read into memory for its SHA-256, written as lowercase hex.
        Dim vingerafdruk = Convert.ToHexString(System.Security.Cryptography.SHA256.HashData(IO.File.ReadAllBytes(bestand))).ToLowerInvariant
        Using fs As New IO.FileStream(pad, IO.FileMode.Create, IO.FileAccess.Write),
              j As New Utf8JsonWriter(fs, JsonOpties)
            j.WriteStartObject()
            j.WriteString("export", e.Naam) : j.WriteNumber("exportId", e.Id)
            ' The K specifier adds the UTC offset when the time is local.
            j.WriteString("bron", e.Scherm) : j.WriteString("bedrijf", d.Bedrijfsdatabank) : j.WriteString("gemaakt", nu.ToString("yyyy-MM-dd'T'HH:mm:ssK"))
            j.WriteString("formaat", e.Formaat) : j.WriteString("bestand", IO.Path.GetFileName(bestand)) : j.WriteNumber("bytes", New IO.FileInfo(bestand).Length) : j.WriteString("sha256", vingerafdruk)
            j.WriteString("periode", If(w.Periode = "", "alles", w.Periode)) : j.WriteBoolean("incrementeel", e.Incrementeel)
            If e.Incrementeel Then
                j.WriteBoolean("eersteKeer", uit.EersteKeer) : j.WriteNumber("nieuw", uit.Nieuw) : j.WriteNumber("gewijzigd", uit.Gewijzigd) : j.WriteNumber("verwijderd", uit.Verwijderd)
            End If
            ' "sleutel" names the JSON property that carries each row key in the json and ndjson
            ' outputs.
            j.WriteNumber("records", uit.Records) : j.WriteString("sleutel", "_sleutel")
            j.WriteStartArray("kolommen")
            For Each k In kolommen
                j.WriteStartObject() : j.WriteString("naam", k.Sleutel) : j.WriteString("titel", k.Titel) : j.WriteString("type", Typenaam(k.Soort)) : j.WriteEndObject()
            Next
            j.WriteEndArray()
            j.WriteEndObject()
        End Using
    End Sub

    ''' <summary>
    ''' Maps a column type to its manifest type name; Tekst and any other value become "tekst".
    ''' </summary>
    Private Function Typenaam(s As Lijsten.WeergaveSoort) As String
        Select Case s
            Case Lijsten.WeergaveSoort.Bedrag : Return "bedrag"
            Case Lijsten.WeergaveSoort.Getal : Return "getal"
            Case Lijsten.WeergaveSoort.Datum : Return "datum"
            Case Lijsten.WeergaveSoort.DatumTijd : Return "datumtijd"
            Case Lijsten.WeergaveSoort.JaNee : Return "janee"
            Case Else : Return "tekst"
        End Select
    End Function

End Module
