Imports System.Text
Imports System.Text.Json

Namespace Importeren

    ''' <summary>
    ''' Stap 1 van de import-wizard: het aangeleverde bestand inlezen en in twee
    ''' formaten onderbrengen - als structurele ImportRecord's, en als vlakke
    ''' tabel (Paden/Rijen) voor het kolommen-scherm.
    ''' </summary>
    Public NotInheritable Class ImportBestand

        Private Shared _codepagina As Boolean

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Decodeert de woorden (bytes) tot tekst. Probeert eerst UTF-8 met een
        ''' strikte check; faalt dat, dan blijkt het om een ander codeblad te gaan
        ''' (bv. Windows-1252 / Latin-1, dat uit Access, Excel of Notepad komt) en
        ''' wordt de tekst als Windows-1252 gelezen. Een ontbrekende BOM speelt zo geen rol.
        ''' </summary>
        Public Shared Function Tekst(ByVal bytes As Byte()) As String
            If bytes Is Nothing OrElse bytes.Length = 0 Then Return ""
            ' Een BOM onderscheidt de codering expliciet.
            If bytes.Length >= 3 AndAlso bytes(0) = &HEF AndAlso bytes(1) = &HBB AndAlso bytes(2) = &HBF Then
                ' Offset 3 skips the BOM, so it does not end up as a character at the start of the
                ' text.
                Return New UTF8Encoding(False).GetString(bytes, 3, bytes.Length - 3)
            ElseIf bytes.Length >= 2 AndAlso bytes(0) = &HFF AndAlso bytes(1) = &HFE Then
                Return Encoding.Unicode.GetString(bytes, 2, bytes.Length - 2)          ' UTF-16 LE
            ElseIf bytes.Length >= 2 AndAlso bytes(0) = &HFE AndAlso bytes(1) = &HFF Then
                Return Encoding.BigEndianUnicode.GetString(bytes, 2, bytes.Length - 2) ' UTF-16 BE
            End If
            ' Zonder BOM: strikte UTF-8 als eerste gok.
            Try
                ' The second argument makes invalid bytes throw instead of being replaced, which
                ' triggers the fallback. Pure ASCII always decodes here.
                Return New UTF8Encoding(False, True).GetString(bytes)
            Catch fout As DecoderFallbackException
                ' Geen geldige UTF-8: waarschijnlijk Windows-1252 / Latin-1.
                If Not _codepagina Then
                    ' Code page 1252 is only available on .NET after this provider is registered.
                    ' The flag keeps it to one registration.
                    Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
                    _codepagina = True
                End If
                Return Encoding.GetEncoding(1252).GetString(bytes)
            End Try
        End Function

        ''' <summary>
        ''' Leest JSON. Eis: een object (of een lijst van objecten). Optioneel een
        ''' puntgescheiden pad naar de lijst binnen een groter object (bv.
        ''' "data.patients"). Accepteert ook JSONL: één JSON-object per regel.
        ''' </summary>
        Public Shared Function LeesJson(ByVal json As String, ByVal lijstPad As String) As List(Of ImportRecord)
            Dim o As JsonElement
            Dim tekst = If(json, "").Trim
            ' Empty or whitespace-only input gives an empty list instead of a parse error.
            If tekst = "" Then Return New List(Of ImportRecord)

            Dim rijen As New List(Of JsonElement)
            Dim documenten As New List(Of JsonDocument)
            Try
                ' Eén keer parsen. Slaagt dat niet, dan lijkt het op JSONL en delen
                ' we het bestand op in regels (CRLF meegenomen). We weigeren het geval
                ' expliciet als geen JSONL: elke regel moet met { beginnen, anders is
                ' het gewoon slecht geformatteerde JSON en krijgt de gebruiker de
                ' parse-fout te zien i.p.v. dat die in gehergroepeerde regels opgaat.
                Try
                    documenten.Add(JsonDocument.Parse(tekst, New JsonDocumentOptions With {.AllowTrailingCommas = True, .CommentHandling = JsonCommentHandling.Skip}))
                Catch fout As JsonException
                    Dim regels = tekst.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(x) x.Trim).Where(Function(x) x <> "").ToList
                    ' A single line, or any line not starting with "{", is treated as broken JSON,
                    ' and the user sees the original parse error. Example: two lines "{...}" pass
                    ' as JSONL, while "[1," does not.
                    If regels.Count < 2 OrElse Not regels.All(Function(x) x.StartsWith("{")) Then
                        Throw New InvalidOperationException("Geen geldige JSON: " & fout.Message)
                    End If
                    For n = 0 To regels.Count - 1
                        Try
                            ' JSONL lines are parsed with the default options, so comments and
                            ' trailing commas fail here, although the whole-document parse allows
                            ' them.
                            documenten.Add(JsonDocument.Parse(regels(n)))
                        Catch fout2 As JsonException
                            ' n + 1 counts non-empty lines only, because blank lines were removed.
                            ' It can differ from the line number in the file.
                            Throw New InvalidOperationException(String.Format("Geen geldige JSON op regel {0}: {1}", n + 1, fout2.Message))
                        End Try
                    Next
                End Try
                ' More than one document only comes from JSONL. Each root becomes one row, and
                ' lijstPad is ignored.
                If documenten.Count > 1 Then
                    rijen.AddRange(documenten.Select(Function(d) d.RootElement))
                Else
                    o = documenten(0).RootElement
                    Dim pad = If(lijstPad, "").Trim
                    ' Eventueel pad naar het lijst-onderdeel volgen.
                    If pad <> "" Then
                        Dim delen As String() = pad.Split("."c)
                        For Each deel As String In delen
                            If o.ValueKind <> JsonValueKind.Object Then
                                Throw New InvalidOperationException(String.Format("Het pad '{0}' bestaat niet in het bestand.", pad))
                            End If
                            Dim kind As JsonElement
                            ' Segments match case-insensitively. When two names match, the first
                            ' one wins.
                            If Not ZoekEigenschap(o, deel.Trim, kind) Then
                                Throw New InvalidOperationException(String.Format("Het pad '{0}' bestaat niet in het bestand ('{1}' ontbreekt).", pad, deel))
                            End If
                            o = kind
                        Next
                    End If
                    Select Case o.ValueKind
                        Case JsonValueKind.Object
                            rijen.Add(o)
                        Case JsonValueKind.Array
                            rijen.AddRange(o.EnumerateArray)
                        Case Else
                            Throw New InvalidOperationException(If(pad = "",
                                "Het bestand is geen lijst en geen object.",
                                String.Format("'{0}' is geen lijst en geen object.", pad)))
                    End Select
                End If

                Dim records As New List(Of ImportRecord)
                Dim nummer = 0
                For Each kind In rijen
                    ' The number counts every element, including skipped non-objects. It keeps the
                    ' position in the source list and can have gaps.
                    nummer += 1
                    If kind.ValueKind = JsonValueKind.Object Then
                        Dim r As New ImportRecord With {.Nummer = nummer}
                        Plat(kind, "", r)
                        records.Add(r)
                    End If
                Next
                Return records
            Finally
                ' JsonElement values can only be read while their JsonDocument is alive. So every
                ' record is built into plain strings before these documents are disposed, and no
                ' JsonElement may leave this method.
                For Each document In documenten
                    document.Dispose()
                Next
            End Try
        End Function

        Private Shared Function ZoekEigenschap(ByVal o As JsonElement, ByVal naam As String, ByRef waarde As JsonElement) As Boolean
            For Each eigenschap In o.EnumerateObject
                If String.Equals(eigenschap.Name, naam, StringComparison.OrdinalIgnoreCase) Then
                    waarde = eigenschap.Value
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Vlakt een JSON-object recursief af tot puntgenoteerde velden. Geneste
        ''' objecten lopen verder door; een lijst van objecten komt in een
        ''' geneste ImportRecord-lijst; een lijst van waarden wordt samengevoegd
        ''' tot eén veld. Een lege lijst laat een leeg veld achter, zodat de
        ''' hiaten-lijst hem als leeg herkent.
        ''' </summary>
        Private Shared Sub Plat(ByVal o As JsonElement, ByVal voor As String, ByVal r As ImportRecord)
            For Each eigenschap In o.EnumerateObject
                Dim sleutel = If(voor = "", eigenschap.Name, voor & "." & eigenschap.Name)
                Select Case eigenschap.Value.ValueKind
                    Case JsonValueKind.Object
                        ' An empty object adds no field at all.
                        Plat(eigenschap.Value, sleutel, r)
                    Case JsonValueKind.Array
                        Dim elementen = eigenschap.Value.EnumerateArray.ToList
                        ' One object is enough to treat the array as a nested list. Non-object
                        ' elements are then dropped, but the numbering keeps their position.
                        If elementen.Any(Function(x) x.ValueKind = JsonValueKind.Object) Then
                            Dim geneste As New List(Of ImportRecord)
                            Dim nummer = 0
                            For Each el In elementen
                                nummer += 1
                                If el.ValueKind = JsonValueKind.Object Then
                                    Dim kind As New ImportRecord With {.Nummer = nummer}
                                    Plat(el, "", kind)
                                    geneste.Add(kind)
                                End If
                            Next
                            r.Lijsten(sleutel) = geneste
                        Else
                            ' Null and nested-array elements give "" and are left out. An empty
                            ' array leaves an empty field. Example: [1, null, "x"] becomes "1, x".
                            r.Velden(sleutel) = String.Join(", ", elementen.Select(Function(x) Waarde(x)).Where(Function(x) x <> ""))
                        End If
                    Case Else
                        r.Velden(sleutel) = Waarde(eigenschap.Value)
                End Select
            Next
        End Sub

        Private Shared Function Waarde(ByVal e As JsonElement) As String
            Select Case e.ValueKind
                Case JsonValueKind.String : Return If(e.GetString, "")
                ' The raw text keeps the number as written, e.g. "1.50" or "1e3", with no culture
                ' conversion.
                Case JsonValueKind.Number : Return e.GetRawText
                ' Booleans become "1" and "0". Null and other kinds become "".
                Case JsonValueKind.True : Return "1"
                Case JsonValueKind.False : Return "0"
                Case Else : Return ""
            End Select
        End Function

        ''' <summary>
        ''' Ontdekt de bretels van een JSON-bestand: de objectlijsten die rijen
        ''' kunnen leveren (met hun pad en aantal rijen). Een bestand heeft vaak
        ''' meerdere lijsten op verschillende hoogte of dieper verscholen (bv.
        ''' patients, participants, df_bewegingsregistraties, data.patients).
        ''' Dieper dan een paar niveaus wordt niet gegraven.
        ''' </summary>
        Public Shared Function Lijsten(ByVal json As String) As List(Of (Pad As String, Rijen As Integer))
            Dim uit As New List(Of (Pad As String, Rijen As Integer))
            Try
                Using doc = JsonDocument.Parse((If(json, "")).Trim, New JsonDocumentOptions With {.AllowTrailingCommas = True, .CommentHandling = JsonCommentHandling.Skip})
                    ZoekLijsten(doc.RootElement, "", uit, 0)
                End Using
            Catch fout As JsonException
                ' Geen geldige JSON: geen bretels aan te bieden.
            End Try
            Return uit
        End Function

        Private Shared Sub ZoekLijsten(ByVal e As JsonElement, ByVal pad As String, ByVal uit As List(Of (Pad As String, Rijen As Integer)), ByVal diepte As Integer)
            ' The root is depth 0, so lists are found at most four keys deep, e.g. "a.b.c.lijst".
            If diepte > 3 OrElse e.ValueKind <> JsonValueKind.Object Then Return
            For Each eigenschap In e.EnumerateObject
                Dim sleutel = If(pad = "", eigenschap.Name, pad & "." & eigenschap.Name)
                If eigenschap.Value.ValueKind = JsonValueKind.Array _
                   AndAlso eigenschap.Value.EnumerateArray.Any(Function(x) x.ValueKind = JsonValueKind.Object) Then
                    ' The count includes non-object elements, which LeesJson skips, so it can be
                    ' higher than the number of records.
                    uit.Add((sleutel, eigenschap.Value.GetArrayLength))
                ElseIf eigenschap.Value.ValueKind = JsonValueKind.Object Then
                    ZoekLijsten(eigenschap.Value, sleutel, uit, diepte + 1)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Leest CSV of anders begrensde tekst tot rijen van velden. De scheider
        ''' wordt afgeleid uit de eerste niet-lege regel (het teken dat er het vaakst in
        ''' voorkomt). Aanhalingstekens en opmaak-spaties worden opgeruimd; de
        ''' koprij en lege voorrijen laat LeesTabel eruit.
        ''' </summary>
        Public Shared Function LeesCsv(ByVal tekst As String) As List(Of String())
            Dim inhoud = If(tekst, "")
            Dim eersteRegel = If(inhoud.Split({vbLf}, StringSplitOptions.None).FirstOrDefault(Function(x) x.Trim <> ""), "")
            Dim scheiders As Char() = {";"c, ","c, ControlChars.Tab, "|"c}
            ' On a tie the earlier candidate wins, so a first line without any candidate gives
            ' ";". Example: "a;b,c,d" has one ";" and two ",", which gives ",".
            Dim scheider As Char = scheiders.OrderByDescending(Function(c) eersteRegel.Count(Function(x) x = c)).First

            Dim rijen As New List(Of String())
            Dim velden As New List(Of String)
            Dim veld As New StringBuilder
            Dim binnen = False
            Dim h = 0
            While h < inhoud.Length
                Dim teken = inhoud(h)
                ' Inside quotes, separators and line breaks belong to the field, so one record can
                ' span several lines.
                If binnen Then
                    If teken = """"c Then
                        If h + 1 < inhoud.Length AndAlso inhoud(h + 1) = """"c Then
                            veld.Append(""""c)
                            h += 1
                        Else
                            binnen = False
                        End If
                    Else
                        veld.Append(teken)
                    End If
                ElseIf teken = """"c AndAlso veld.ToString.Trim = "" Then
                    veld.Clear()
                    binnen = True
                ElseIf teken = scheider Then
                    velden.Add(veld.ToString)
                    veld.Clear()
                ElseIf teken = ControlChars.Lf OrElse teken = ControlChars.Cr Then
                    ' CRLF counts as one line break. A lone CR or a lone LF also ends a row.
                    If teken = ControlChars.Cr AndAlso h + 1 < inhoud.Length AndAlso inhoud(h + 1) = ControlChars.Lf Then
                        h += 1
                    End If
                    velden.Add(veld.ToString)
                    veld.Clear()
                    rijen.Add(velden.ToArray)
                    velden = New List(Of String)
                Else
                    veld.Append(teken)
                End If
                h += 1
            End While
            ' A trailing line break adds no extra empty row.
            If veld.Length > 0 OrElse velden.Count > 0 Then
                velden.Add(veld.ToString)
                rijen.Add(velden.ToArray)
            End If
            ' Every field is trimmed, including whitespace that was inside quotes.
            Return rijen.Select(Function(r) r.Select(Function(x) x.Trim).ToArray).ToList
        End Function

        ''' <summary>
        ''' Zet rijen om tot records. De eerste rij die iets bevat is de koprij en
        ''' levert de paden (een lege kop wordt "Kolom n", dubbele koppen krijgen
        ''' een volgnummer); lege rijen vallen weg en velden worden getrimd.
        ''' </summary>
        Public Shared Function LeesTabel(ByVal rijen As IList(Of String())) As List(Of ImportRecord)
            Dim records As New List(Of ImportRecord)
            ' De eerste rij die iets bevat, is de koprij; voor wat erboven staat
            ' wordt (als voorrij) niets bewaard.
            Dim koprij = -1
            For n = 0 To rijen.Count - 1
                ' A row whose cells are all whitespace counts as empty.
                If rijen(n).Any(Function(c) Not String.IsNullOrWhiteSpace(c)) Then
                    koprij = n
                    Exit For
                End If
            Next
            If koprij < 0 Then Return records

            ' Paden uit de koprij.
            Dim kolommen = rijen(koprij)
            Dim paden As New List(Of String)
            For k = 0 To kolommen.Length - 1
                Dim pad = (If(kolommen(k), "")).Trim
                ' The number is the 1-based column position, e.g. an empty third header becomes
                ' "Kolom 3".
                If pad = "" Then pad = String.Format("Kolom {0}", k + 1)
                Dim basis = pad
                Dim n = 2
                ' The comparison ignores case. Example: headers "Naam", "Naam", "naam" become
                ' "Naam", "Naam (2)" and "naam (3)".
                While paden.Contains(pad, StringComparer.OrdinalIgnoreCase)
                    pad = String.Format("{0} ({1})", basis, n)
                    n += 1
                End While
                paden.Add(pad)
            Next

            ' Rijen; lege rijen worden overgeslagen.
            For n = koprij + 1 To rijen.Count - 1
                Dim rij = rijen(n)
                If rij.Any(Function(c) Not String.IsNullOrWhiteSpace(c)) Then
                    ' Nummer is the 1-based index in rijen, counting the header and skipped rows,
                    ' so it points back to the source row.
                    Dim record As New ImportRecord With {.Nummer = n + 1}
                    For k = 0 To paden.Count - 1
                        ' Cells beyond the header width are dropped. Missing cells become "".
                        record.Velden(paden(k)) = If(k < rij.Length, (If(rij(k), "")).Trim, "")
                    Next
                    records.Add(record)
                End If
            Next
            Return records
        End Function

        ''' <summary>
        ''' De pad-profielkring van stap 2 (paden), afgeleid uit de record-tabel
        ''' en alleen voor normale velden (geen lijsten). Per pad wordt het eerste
        ''' niet-lege voorbeeld ergens in de steekproef van max records binnen
        ''' bereik gebracht.
        ''' </summary>
        Public Shared Function Paden(ByVal records As IEnumerable(Of ImportRecord), Optional ByVal max As Integer = 200) As List(Of (Pad As String, Voorbeeld As String))
            Dim uit As New List(Of (Pad As String, Voorbeeld As String))
            Dim gezien As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each r In records.Take(max)
                For Each paar In r.Velden
                    ' Paths keep the order in which they first appear across the records.
                    If gezien.Add(paar.Key) Then
                        uit.Add((paar.Key, paar.Value))
                    ElseIf paar.Value <> "" Then
                        ' Het eerste record liet dit veld leeg; vul het voorbeeld
                        ' bij zodra iemand wél een waarde heeft ingevuld.
                        Dim positie = uit.FindIndex(Function(x) String.Equals(x.Pad, paar.Key, StringComparison.OrdinalIgnoreCase))
                        ' Only an empty example is replaced, so the first non-empty value found is
                        ' the one kept.
                        If positie >= 0 AndAlso uit(positie).Voorbeeld = "" Then
                            uit(positie) = (paar.Key, paar.Value)
                        End If
                    End If
                Next
            Next
            Return uit
        End Function

        ''' <summary>
        ''' De lijstpaden die in de eerste 200 records genest voorkomen, zonder
        ''' dubbels (hoofdletterongevoelig).
        ''' </summary>
        Public Shared Function LijstPaden(ByVal records As IEnumerable(Of ImportRecord)) As List(Of String)
            ' The fixed 200 matches the default sample size of Paden.
            Return records.Take(200).SelectMany(Function(r) r.Lijsten.Keys).Distinct(StringComparer.OrdinalIgnoreCase).ToList
        End Function

    End Class

End Namespace
