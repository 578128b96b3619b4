' Writes the prepared rows in one of five forms: semicolon CSV, a JSON array, NDJSON with one
' object per line, a Markdown table or an Excel sheet. Each writer receives the columns and the
' rows in matching index order, plus the metSleutel flag, which adds the row key and change kind
' for incremental exports. Deletion markers carry only a key and a change kind, so writers either
' skip their values or show them as empty cells.
Imports System.Text
Imports System.Text.Json

Partial Module WeergaveExport

    Private Sub SchrijfCsv(pad As String, kolommen As List(Of Lijsten.WeergaveKolom), rijen As List(Of Rij), metSleutel As Boolean)
        Dim s As New StringBuilder
        ' Titles are quoted as needed; the fixed "Sleutel" and "Wijziging" headers go in front in
        ' incremental exports.
        Dim kopregel = kolommen.Select(Function(k) Csv(k.Titel))
        If metSleutel Then kopregel = {"Sleutel", "Wijziging"}.Concat(kopregel)
        s.AppendLine(String.Join(";", kopregel))
        For Each r In rijen
            ' Number and amount cells are reformatted from the raw value in Belgian culture with
            ' at most two decimals; every other cell, and any empty one, uses the display text.
            Dim regels = r.Teksten.Select(Function(t, i) Csv(If((kolommen(i).Soort = Lijsten.WeergaveSoort.Bedrag OrElse kolommen(i).Soort = Lijsten.WeergaveSoort.Getal) AndAlso r.Waarden(i) IsNot Nothing,
                Convert.ToDouble(r.Waarden(i), EigenWeergave.BelgianCulture).ToString("0.##", EigenWeergave.BelgianCulture), t)))
            If metSleutel Then regels = {Csv(r.Sleutel), r.Wijziging}.Concat(regels)
            s.AppendLine(String.Join(";", regels))
        Next
        ' Met BOM, zodat Excel de tekens juist leest.
        System.IO.File.WriteAllText(pad, s.ToString(), New UTF8Encoding(True))
    End Sub

    Private Sub SchrijfWaarde(j As Utf8JsonWriter, v As Object, soort As Lijsten.WeergaveSoort, tekst As String)
        ' Null becomes JSON null whatever the type; numbers are rounded to six decimals and dates
        ' use the ISO text from Invariant.
        If v Is Nothing Then
            j.WriteNullValue()
            Return
        End If
        Select Case soort
            Case Lijsten.WeergaveSoort.Bedrag, Lijsten.WeergaveSoort.Getal
                j.WriteNumberValue(Math.Round(Convert.ToDouble(v, Globalization.CultureInfo.InvariantCulture), 6))
            Case Lijsten.WeergaveSoort.JaNee
                j.WriteBooleanValue(Convert.ToBoolean(v, Globalization.CultureInfo.InvariantCulture))
            Case Lijsten.WeergaveSoort.Datum, Lijsten.WeergaveSoort.DatumTijd
                j.WriteStringValue(Invariant(v, soort))
            Case Else
                ' Text columns write a string value as it is, otherwise the display text,
                ' otherwise the invariant conversion.
                j.WriteStringValue(If(TypeOf v Is String, CStr(v), If(tekst <> "", tekst, Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))))
        End Select
    End Sub

    ''' <param name="regels">True: één JSON-object per regel (NDJSON);
    ''' False: één JSON-array met alle rijen.</param>
    Private Sub SchrijfJson(pad As String, kolommen As List(Of Lijsten.WeergaveKolom), rijen As List(Of Rij), metSleutel As Boolean, regels As Boolean)
        Using fs As New IO.FileStream(pad, IO.FileMode.Create, IO.FileAccess.Write)
            ' In NDJSON each record gets its own compact writer, which is closed so its bytes are
            ' flushed before they are copied, and a line feed ends the record; no rows give an
            ' empty file.
            If regels Then
                For Each r In rijen
                    Using m As New IO.MemoryStream()
                        Using j As New Utf8JsonWriter(m, JsonRegelOpties)
                            SchrijfRecord(j, kolommen, r, metSleutel)
                        End Using
                        m.WriteTo(fs)
                    End Using
                    fs.WriteByte(10)
                Next
            Else
                ' Array form writes one indented array, "[]" when there are no rows.
                Using j As New Utf8JsonWriter(fs, JsonOpties)
                    j.WriteStartArray()
                    For Each r In rijen : SchrijfRecord(j, kolommen, r, metSleutel) : Next
                    j.WriteEndArray()
                End Using
            End If
        End Using
    End Sub

    Private Sub SchrijfRecord(j As Utf8JsonWriter, kolommen As List(Of Lijsten.WeergaveKolom), r As Rij, metSleutel As Boolean)
        ' Each object starts with the key; the change kind follows only in incremental exports.
        j.WriteStartObject() : j.WriteString("_sleutel", r.Sleutel)
        If metSleutel Then j.WriteString("_wijziging", r.Wijziging)
        ' Deletion markers carry no column properties, only the key and the change kind.
        If r.Wijziging <> "verwijderd" Then
            For i = 0 To kolommen.Count - 1
                j.WritePropertyName(kolommen(i).Sleutel)
                SchrijfWaarde(j, r.Waarden(i), kolommen(i).Soort, r.Teksten(i))
            Next
        End If
        j.WriteEndObject()
    End Sub

    Private Function Md(t As String) As String
        ' Pipes are escaped and line breaks become spaces so no cell can break its table row.
        Return If(t, "").Replace("|", "\|").Replace(vbCr, " ").Replace(vbLf, " ")
    End Function

    Private Sub SchrijfMarkdown(pad As String, e As Lijsten.GeplandeExport, kolommen As List(Of Lijsten.WeergaveKolom), rijen As List(Of Rij), metSleutel As Boolean, nu As Date)
        Dim s As New StringBuilder
        s.AppendLine($"# {Md(If(e.Naam.Trim <> "", e.Naam.Trim, e.Scherm))}")
        s.AppendLine()
        ' The count includes deletion markers, unlike the manifest's record count.
        s.AppendLine($"{rijen.Count} rijen · {e.Scherm} · gemaakt op {nu:dd/MM/yyyy HH:mm}" & If(metSleutel, " · enkel wat wijzigde sinds de vorige keer", ""))
        s.AppendLine()
        ' "---:" right-aligns number and amount columns.
        Dim kop = kolommen.Select(Function(k) Md(k.Titel)), lijn = kolommen.Select(Function(k) If(k.Soort = Lijsten.WeergaveSoort.Bedrag OrElse k.Soort = Lijsten.WeergaveSoort.Getal, " ---: ", " --- "))
        If metSleutel Then kop = {"Wijziging"}.Concat(kop) : lijn = {" --- "}.Concat(lijn)
        s.AppendLine("| " & String.Join(" | ", kop) & " |")
        s.AppendLine("|" & String.Join("|", lijn) & "|")
        For Each r In rijen
            Dim kol = r.Teksten.Select(Function(t) Md(t))
            ' A deleted row's cells are empty, so its key is shown next to "verwijderd" in the
            ' change column.
            If metSleutel Then kol = {r.Wijziging & If(r.Wijziging = "verwijderd", " " & Md(r.Sleutel), "")}.Concat(kol)
            s.AppendLine("| " & String.Join(" | ", kol) & " |")
        Next
        System.IO.File.WriteAllText(pad, s.ToString(), New UTF8Encoding(False))
    End Sub

    Private Sub SchrijfExcel(pad As String, e As Lijsten.GeplandeExport, kolommen As List(Of Lijsten.WeergaveKolom), rijen As List(Of Rij), metSleutel As Boolean)
        Dim wb As New ExcelBestand : Dim blad = wb.NieuwBlad(If(e.Naam.Trim <> "", e.Naam.Trim, e.Scherm))
        Dim kop = kolommen.Select(Function(k) k.Titel).ToList() : If metSleutel Then kop.InsertRange(0, {"Sleutel", "Wijziging"})
        blad.Rijen.Add(kop.Select(Function(t) CObj(t)).ToArray())
        For Each r In rijen
            ' Yes/no values become "ja" or an empty cell, text columns use the display text, and
            ' all other types are passed on as raw values.
            Dim rij = r.Waarden.Select(Function(v, i) If(v Is Nothing, Nothing, If(kolommen(i).Soort = Lijsten.WeergaveSoort.JaNee, If(Convert.ToBoolean(v, EigenWeergave.BelgianCulture), CObj("ja"), CObj("")), If(kolommen(i).Soort = Lijsten.WeergaveSoort.Tekst, CObj(r.Teksten(i)), v)))).ToList()
            If metSleutel Then rij.InsertRange(0, New Object() {r.Sleutel, r.Wijziging})
            blad.Rijen.Add(rij.ToArray())
        Next
        ' One width per header, including the key and change columns: title length plus 4, kept
        ' between 10 and 40, so "Bedrag" gets 10.
        blad.Breedtes.AddRange(kop.Select(Function(t) Math.Max(10.0, Math.Min(40.0, t.Length + 4.0))))
        wb.Bewaar(pad)
    End Sub

End Module
