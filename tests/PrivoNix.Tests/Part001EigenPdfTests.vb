Imports System.IO
Imports Dapper
Imports PrivoNix.Afdrukken
Imports PrivoNix.Eigen
Imports UglyToad.PdfPig

''' <summary>Part 001: EigenPdf (own tables printed through the built-in template and Chromium), read back with PdfPig.</summary>
Public Class Part001EigenPdfTests

    <Fact>
    Public Async Function EigenPdfToontVeldenBedrijfEnKlant() As Task
        Dim db = StandIn.Database()
        ' Random.Shared.Next(99999999) gives 0 to 99,999,998, so the relation id falls between
        ' 900,000,000 and 999,999,998, which makes a clash with an earlier run's row unlikely.
        Dim relatie = 900000000 + Random.Shared.Next(99999999)
        Using cn = Await db.OpenAsync()
            Await cn.ExecuteAsync("INSERT INTO TALTENIX.relation (id, name, street, zipcode, city) VALUES (@relatie, N'Peeters Bouw', N'Molenstraat 9', N'3000', N'Leuven')", New With {relatie})
        End Using
        Dim vraag As New EigenPdfVraag With {.Titel = "Keuringsverslag", .Tabel = "Keuringen", .RelatieId = relatie, .Project = "P-2024-12"}
        vraag.Velden.Add(New KeyValuePair(Of String, String)("Keurder", "An Claes"))
        vraag.Velden.Add(New KeyValuePair(Of String, String)("Besluit", "Goedgekeurd"))
        Dim pdf = Path.Combine(Path.GetTempPath(), $"eigen-{Guid.NewGuid():N}.pdf")

        Dim fout = Await EigenPdf.MaakAsync(db, vraag, pdf)

        Assert.Equal("", fout)
        Using doc = PdfDocument.Open(pdf)
            ' The words of all pages are joined with spaces, so each expected value is checked as
            ' a single word: only "Claes" from "An Claes" and only "Peeters" from "Peeters Bouw".
            Dim tekst = String.Join(" ", doc.GetPages().SelectMany(Function(p) p.GetWords()).Select(Function(w) w.Text))
            For Each waarde In {"Keuringsverslag", "Keuringen", "P-2024-12", "Keurder", "Claes", "Goedgekeurd", "Peeters", "Leuven", "Demobedrijf"}
                Assert.Contains(waarde, tekst)
            Next
        End Using
        File.Delete(pdf)
    End Function

End Class
