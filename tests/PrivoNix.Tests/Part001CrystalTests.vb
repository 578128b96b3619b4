Imports System.IO
Imports Dapper
Imports PrivoNix.Afdrukken

''' <summary>Part 001: CrystalAfdrukken builds the job for an invoice and runs 003's TaltenixCrystalPdf.exe (under mono) against the Crystal runtime stand-in.</summary>
Public Class Part001CrystalTests

    <Fact>
    Public Async Function FactuurGaatAlsOpdrachtNaarCrystalPdf() As Task
        Dim db = StandIn.Database()
        Dim nummer = "0T6C-" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim layout As String
        Using cn = Await db.OpenAsync()
            Await cn.ExecuteAsync("IF NOT EXISTS (SELECT 1 FROM TALTENIX.report WHERE report = 1 AND [language] = 1)
INSERT INTO TALTENIX.report (report, [language], [default], path, [file]) VALUES (1, 1, 1, N'', N'factuur.rpt')")
            layout = Await cn.ExecuteScalarAsync(Of String)("SELECT TOP (1) [file] FROM TALTENIX.report WHERE report = 1 AND [language] = 1 ORDER BY ISNULL([default], 0) DESC")
            Await cn.ExecuteAsync("INSERT INTO TALTENIX.invoice (id, type, name, [date], [language], total_price, total_paid) VALUES (@nummer, 1, N'Jansens', '2024-03-14', 1, 121, 0)", New With {nummer})
        End Using
        ' The layout folder of this machine (the LayoutMap setting) holds the stand-in's description of the layout.
        Dim map = Directory.CreateTempSubdirectory("crystal001").FullName
        File.WriteAllText(Path.Combine(map, layout),
            "{""Tabellen"": [{""Naam"": ""invoice"", ""Locatie"": ""Oud.dbo.invoice"", ""Velden"": [""id""]}], ""Formules"": {""lblTitle"": ""''"", ""Company"": ""''""}, ""Parameters"": [""pContractor""]}")

        Dim uit = Await New CrystalAfdrukken(db, CrystalPdfTests.Exe()) With {.LayoutMap = map}.PdfAsync(DocumentSoort.Factuur, nummer)

        Assert.Equal("", uit.Fout)
        Assert.Equal(Path.Combine(map, layout), uit.Layout)
        Dim pdf = File.ReadAllText(uit.PdfPad, Text.Encoding.Latin1)
        Assert.StartsWith("%PDF-", pdf)
        Assert.Contains("Table invoice = DEMO.TALTENIX.invoice", pdf)
        Assert.Contains($"{{invoice.id}}='{nummer}'", pdf)
        Assert.Contains("Formula {@Company} = 'DEMO'", pdf)
        File.Delete(uit.PdfPad)
        Directory.Delete(map, True)
        ' The hand-made number goes again, so the program's numbering (MAX(id)) never continues from it on a fresh stand-in.
        Using cn = Await db.OpenAsync()
            Await cn.ExecuteAsync("DELETE FROM TALTENIX.invoice WHERE id = @nummer AND type = 1", New With {nummer})
        End Using
    End Function

End Class
