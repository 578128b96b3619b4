' Stand-in for the FOD Economie's price-index files (the I-2021 workbook and the PDF tables of the wage index s and
' of the electricians' wages, each current and "-Historiek"), not those files. Each download is built from
' Data/indexen.csv: a workbook with a "(Nl)" sheet, and PDFs whose words stand where a reader of those tables looks.
Public Class Indexen
    Implements IDienst

    Public ReadOnly Property Prefix As String = "/indexen/" Implements IDienst.Prefix

    Private Shared ReadOnly Rijen As List(Of Dictionary(Of String, String)) = Register.LeesCsv("indexen.csv")
    Private Shared ReadOnly Maanden As String() = {"Jan", "Feb", "Mrt", "Apr", "Mei", "Jun", "Jul", "Aug", "Sep", "Okt", "Nov", "Dec"}
    Private Shared ReadOnly Categorieen As String() = {"Hulpwerkman (100)", "Geoefende werkman (106)", "Geoefende werkman (115)",
        "Geschoolde werkman 3de cat.", "Geschoolde werkman 2de cat.", "Geschoolde werkman 1ste cat."}

    Public Async Function BehandelAsync(ctx As HttpListenerContext, pad As String) As Task Implements IDienst.BehandelAsync
        Dim naam = Path.GetFileName(pad)
        Dim historiek = naam.Contains("-Historiek", StringComparison.OrdinalIgnoreCase)
        ' The current file holds this year, the history file the years before.
        Dim jaarKeus = Function(d As Date) If(historiek, d.Year < Date.Today.Year, d.Year = Date.Today.Year)
        Select Case naam.Replace("-Historiek", "")
            Case "prix-construction-Indice-I-2021.xlsx"
                Await Http.SchrijfAsync(ctx, 200, Werkboek(Reeks("I2021", Function(d) True)), "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet")
            Case "prijzen-bouw-waarden-S-s.pdf"
                Await Http.SchrijfAsync(ctx, 200, Pdf(Omzendbrieven(Reeks("S", jaarKeus))), "application/pdf")
            Case "prijzen-bouw-lonen-sociale-lasten-verzekering-elektriciens.pdf"
                Await Http.SchrijfAsync(ctx, 200, Pdf(Loontabellen(Reeks("ELEK", jaarKeus))), "application/pdf")
            Case Else
                Await Http.TekstAsync(ctx, 404, "Page not found")
        End Select
    End Function

    Private Shared Function Reeks(code As String, keus As Func(Of Date, Boolean)) As List(Of (Datum As Date, Grootte As String, Waarden As String()))
        Return Rijen.Where(Function(r) r("reeks") = code).
            Select(Function(r) (Date.ParseExact(r("datum"), "yyyy-MM-dd", CultureInfo.InvariantCulture), r("grootte"), r("waarden").Split(","c))).
            Where(Function(r) keus(r.Item1)).ToList()
    End Function

    Private Shared Function Komma(s As String, decimalen As Integer) As String
        Return Double.Parse(s, CultureInfo.InvariantCulture).ToString("0." & New String("0"c, decimalen), CultureInfo.InvariantCulture).Replace(".", ",")
    End Function

#Region "Werkboek I-2021"

    Private Shared Function Kolom(n As Integer) As String
        Dim s = ""
        While n > 0
            s = ChrW(AscW("A"c) + (n - 1) Mod 26) & s
            n = (n - 1) \ 26
        End While
        Return s
    End Function

    ''' <summary>One sheet "(Nl)": row 5 the months (as date serials from column C), row 6 "INDEX I-2021" and the values.</summary>
    Private Shared Function Werkboek(reeks As List(Of (Datum As Date, Grootte As String, Waarden As String()))) As Byte()
        Dim ns As XNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
        Dim cel = Function(ref As String, waarde As Object) As XElement
                      If TypeOf waarde Is String Then Return New XElement(ns + "c", New XAttribute("r", ref), New XAttribute("t", "inlineStr"), New XElement(ns + "is", New XElement(ns + "t", waarde)))
                      Return New XElement(ns + "c", New XAttribute("r", ref), New XElement(ns + "v", CDbl(waarde).ToString(CultureInfo.InvariantCulture)))
                  End Function
        Dim kop = New XElement(ns + "row", New XAttribute("r", 5), cel("B5", "Maand"))
        Dim waarden = New XElement(ns + "row", New XAttribute("r", 6), cel("B6", "INDEX I-2021 (basis 2021 = 100)"))
        For i = 0 To reeks.Count - 1
            kop.Add(cel(Kolom(i + 3) & "5", reeks(i).Datum.ToOADate()))
            waarden.Add(cel(Kolom(i + 3) & "6", Double.Parse(reeks(i).Waarden(0), CultureInfo.InvariantCulture)))
        Next
        Dim blad = New XDocument(New XElement(ns + "worksheet", New XElement(ns + "sheetData",
            New XElement(ns + "row", New XAttribute("r", 1), cel("A1", "Prijzen bouw - index I-2021")), kop, waarden)))
        Dim delen As New Dictionary(Of String, String) From {
            {"[Content_Types].xml", "<?xml version=""1.0"" encoding=""UTF-8""?><Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/><Override PartName=""/xl/workbook.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml""/><Override PartName=""/xl/worksheets/sheet1.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml""/></Types>"},
            {"_rels/.rels", "<?xml version=""1.0"" encoding=""UTF-8""?><Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument"" Target=""xl/workbook.xml""/></Relationships>"},
            {"xl/workbook.xml", "<?xml version=""1.0"" encoding=""UTF-8""?><workbook xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main"" xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships""><sheets><sheet name=""I-2021 (Nl)"" sheetId=""1"" r:id=""rId1""/></sheets></workbook>"},
            {"xl/_rels/workbook.xml.rels", "<?xml version=""1.0"" encoding=""UTF-8""?><Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/worksheet"" Target=""worksheets/sheet1.xml""/></Relationships>"},
            {"xl/worksheets/sheet1.xml", blad.Declaration?.ToString() & blad.ToString(SaveOptions.DisableFormatting)}}
        Return Http.Zip(delen)
    End Function

#End Region

#Region "PDF-tabellen"

    ''' <summary>Per omzendbrief a page: the sections by size, each with "s op" and the four values A-D and the date.</summary>
    Private Shared Function Omzendbrieven(reeks As List(Of (Datum As Date, Grootte As String, Waarden As String()))) As List(Of List(Of (X As Double, Y As Double, Tekst As String)))
        Dim groottes As New Dictionary(Of String, String) From {{"1", "minder dan 10"}, {"2", "10 tot 20"}, {"3", "meer dan 20"}}
        Return reeks.GroupBy(Function(r) r.Datum).OrderByDescending(Function(g) g.Key).Select(Function(g)
            Dim blad As New List(Of (X As Double, Y As Double, Tekst As String)) From {
                (50, 780, "Prijzen bouw - waarden S en s (PC 124)"), (50, 760, "Waarden neergelegd vanaf 11/06/2007"),
                (50, 740, $"Omzendbrief van {g.Key:dd/MM/yyyy}")}
            Dim y = 710.0
            For Each r In g.OrderBy(Function(x) x.Grootte)
                blad.Add((50, y, $"Ondernemingen met {groottes(r.Grootte)} werklieden"))
                blad.Add((70, y - 16, "s op " & String.Join(" ", r.Waarden.Select(Function(w) Komma(w, 3))) & $" van toepassing vanaf {g.Key:dd/MM/yyyy}"))
                y -= 44
            Next
            Return blad
        End Function).ToList()
    End Function

    ''' <summary>
    ''' Per year a page "LONEN EN LASTEN yyyy PSC 149.01": the month heads Jan-Dec in columns, under them the wages per
    ''' category, then the head "B)" and under it the percentages (10 or more workers, then fewer than 10).
    ''' </summary>
    Private Shared Function Loontabellen(reeks As List(Of (Datum As Date, Grootte As String, Waarden As String()))) As List(Of List(Of (X As Double, Y As Double, Tekst As String)))
        Return reeks.GroupBy(Function(r) r.Datum.Year).OrderByDescending(Function(g) g.Key).Select(Function(g)
            Dim blad As New List(Of (X As Double, Y As Double, Tekst As String)) From {
                (40, 800, $"LONEN EN LASTEN {g.Key} PSC 149.01 (bouwplaatsen)"), (40, 760, "A)LONEN")}
            Dim kolomX = Function(m As Integer) 190 + (m - 1) * 34.0
            For m = 1 To 12
                blad.Add((kolomX(m) - 6, 740, Maanden(m - 1)))
            Next
            For c = 0 To Categorieen.Length - 1
                blad.Add((40, 720 - c * 16, Categorieen(c)))
            Next
            blad.Add((40, 610, "B)"))
            blad.Add((60, 610, "SOCIALE LASTEN (%)"))
            For Each r In g
                For c = 0 To 5
                    blad.Add((kolomX(r.Datum.Month) - 8, 720 - c * 16, Komma(r.Waarden(c), 2)))
                Next
                blad.Add((kolomX(r.Datum.Month) - 8, 590, Komma(r.Waarden(6), 2)))
                blad.Add((kolomX(r.Datum.Month) - 8, 574, Komma(r.Waarden(7), 2)))
            Next
            Return blad
        End Function).ToList()
    End Function

    ''' <summary>A plain PDF: one page per list, each text at its place in Helvetica 7 pt.</summary>
    Private Shared Function Pdf(bladen As List(Of List(Of (X As Double, Y As Double, Tekst As String)))) As Byte()
        If bladen.Count = 0 Then bladen.Add(New List(Of (X As Double, Y As Double, Tekst As String)) From {(50, 780, "Geen gegevens")})
        Dim objecten As New List(Of String) From {"<< /Type /Catalog /Pages 2 0 R >>", "", "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>"}
        Dim kinderen As New List(Of String)
        For Each blad In bladen
            Dim inhoud As New StringBuilder()
            For Each t In blad
                Dim tekst = t.Tekst.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)")
                inhoud.Append(String.Format(CultureInfo.InvariantCulture, "BT /F1 7 Tf {0:0.##} {1:0.##} Td ({2}) Tj ET", t.X, t.Y, tekst)).Append(vbLf)
            Next
            objecten.Add($"<< /Length {Encoding.Latin1.GetByteCount(inhoud.ToString())} >>" & vbLf & "stream" & vbLf & inhoud.ToString() & "endstream")
            objecten.Add($"<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 3 0 R >> >> /Contents {objecten.Count} 0 R >>")
            kinderen.Add($"{objecten.Count} 0 R")
        Next
        objecten(1) = $"<< /Type /Pages /Kids [{String.Join(" ", kinderen)}] /Count {kinderen.Count} >>"
        Dim uit As New StringBuilder("%PDF-1.4" & vbLf)
        Dim plaatsen As New List(Of Integer)
        For i = 0 To objecten.Count - 1
            plaatsen.Add(Encoding.Latin1.GetByteCount(uit.ToString()))
            uit.Append($"{i + 1} 0 obj" & vbLf & objecten(i) & vbLf & "endobj" & vbLf)
        Next
        Dim xref = Encoding.Latin1.GetByteCount(uit.ToString())
        uit.Append($"xref" & vbLf & $"0 {objecten.Count + 1}" & vbLf & "0000000000 65535 f " & vbLf)
        For Each p In plaatsen
            uit.Append(p.ToString("0000000000") & " 00000 n " & vbLf)
        Next
        uit.Append($"trailer" & vbLf & $"<< /Size {objecten.Count + 1} /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF")
        Return Encoding.Latin1.GetBytes(uit.ToString())
    End Function

#End Region
End Class
