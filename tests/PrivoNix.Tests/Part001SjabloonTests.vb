Imports System.IO
Imports Dapper
Imports PrivoNix.Afdrukken
Imports Scriban
Imports Scriban.Runtime
Imports UglyToad.PdfPig

''' <summary>Part 001: own layouts (Scriban templates) made a PDF by Chromium (/usr/bin/chromium), read back with PdfPig.</summary>
Public Class Part001SjabloonTests

    <Fact>
    Public Async Function FactuurMetEigenHuisstijlWordtEenPdfMetDeFactuurgegevens() As Task
        Dim db = StandIn.Database()
        Dim nummer = "0T6S-" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Using cn = Await db.OpenAsync()
            Await cn.ExecuteAsync("INSERT INTO TALTENIX.invoice (id, type, name, street, zipcode, city, [date], date_expiration, [language], total_price_vat_excl, total_price, total_paid, OGM)
VALUES (@nummer, 1, N'Jansens & Co', N'Dorpsplein 4', N'BE-9000', N'Gent', '2024-03-14', '2024-04-13', 1, 450, 544.5, 0, N'090/9337/55493')", New With {nummer})
            Await cn.ExecuteAsync("INSERT INTO TALTENIX.invoice_line (invoice_id, type, seq_nr, call_id, descr, quantity, unit, unit_price) VALUES (@nummer, 1, 1, N'TEG-01', N'Tegels leggen', 3, N'm2', 150)", New With {nummer})
        End Using
        Dim afdrukken As New SjabloonAfdrukken(db, Nothing)
        ' A house style in use, without an own template: the standard template prints the invoice.
        Await afdrukken.BewaarAsync("factuur", New Huisstijl With {.Gebruiken = True})
        Dim uit = Await afdrukken.PdfAsync(DocumentSoort.Factuur, nummer)
        Await afdrukken.VerwijderAsync("factuur")

        Assert.Equal("", uit.Fout)
        Assert.Equal("eigen lay-out", uit.Layout)
        Using doc = PdfDocument.Open(uit.PdfPad)
            Dim tekst = String.Join(" ", doc.GetPages().SelectMany(Function(p) p.GetWords()).Select(Function(w) w.Text))
            ' The amounts as the model formats them (two decimals, grouping of the current culture).
            For Each waarde In {nummer, "Jansens", "9000 Gent", "Tegels", "TEG-01", "14-03-2024", "13-04-2024", "+++090/9337/55493+++",
                                FormatNumber(450, 2, , , TriState.True), FormatNumber(544.5, 2, , , TriState.True), "Demobedrijf"}
                Assert.Contains(waarde, tekst)
            Next
        End Using
        File.Delete(uit.PdfPad)
        ' The hand-made number goes again, so the program's numbering (MAX(id)) never continues from it on a fresh stand-in.
        Using cn = Await db.OpenAsync()
            Await cn.ExecuteAsync("DELETE FROM TALTENIX.invoice_line WHERE invoice_id = @nummer AND type = 1; DELETE FROM TALTENIX.invoice WHERE id = @nummer AND type = 1", New With {nummer})
        End Using
    End Function

    <Fact>
    Public Async Function HistoriekVatHetOntwerpVanElkeVersieSamen() As Task
        Dim afdrukken As New SjabloonAfdrukken(StandIn.Database(), Nothing)
        Dim soort = "t6-" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Await afdrukken.BewaarAsync(soort, New Huisstijl With {.Gebruiken = True, .Ontwerp = "klassiek", .Kleur = "#000000"})
        ' Saving other settings moves the first version into the history.
        Await afdrukken.BewaarAsync(soort, New Huisstijl)

        Dim versies = Await afdrukken.HistoriekAsync(soort)
        Await afdrukken.VerwijderAsync(soort)

        Assert.Equal("in gebruik, Klassiek, #000000, zonder logo", Assert.Single(versies).Samenvatting)
    End Function

End Class
