Imports System.IO
Imports Dapper
Imports PrivoNix.Afdrukken
Imports Scriban
Imports Scriban.Runtime
Imports UglyToad.PdfPig

''' <summary>Part 001: own layouts (Scriban templates) made a PDF by Chromium (/usr/bin/chromium), read back with PdfPig.</summary>
Public Class Part001SjabloonTests

    <Fact>
    Public Async Function StandaardSjabloonWordtEenPdfMetDeWaardenVanHetDocument() As Task
        ' The model in the shape SjabloonAfdrukken builds for an invoice (values already HTML-encoded).
        Dim rij = Function(paren As Object(,)) As ScriptObject
                      Dim o As New ScriptObject
                      For i = 0 To paren.GetLength(0) - 1
                          o.Add(CStr(paren(i, 0)), paren(i, 1))
                      Next
                      Return o
                  End Function
        Dim model = rij({
            {"taal", "nl"},
            {"labels", rij({{"pagina", "Pagina"}, {"btw_nummer", "Btw"}, {"totaal_excl", "Totaal excl. btw"}, {"totaal_btw", "Btw"}, {"totaal", "Totaal"},
                            {"te_betalen", "Te betalen"}, {"mededeling", "Mededeling"}, {"btw_tarief", "Tarief"}, {"basis", "Basis"}, {"btw_bedrag", "Btw-bedrag"}})},
            {"stijl", rij({{"kleur", "#1F4E79"}, {"lettertype", "Arial"}, {"lettergrootte", "9.5"}, {"logo", ""}, {"logo_hoogte", 22}, {"briefpapier", ""},
                           {"ontwerp", "modern"}, {"kolommen", 3}, {"totalen", True}, {"btw_tabel", True}, {"aanhef", ""}, {"slottekst", ""},
                           {"voet_css", "Bouw NV \A Kerkstraat 1"}})},
            {"bedrijf", rij({{"naam", "Bouw NV"}, {"adres", "Kerkstraat 1<br>2000 Antwerpen"}, {"btw", "BE0123.456.789"}, {"rekening", "BE68 5390 0754 7034"}, {"bic", ""}})},
            {"klant", rij({{"naam", "Jansens &amp; Co"}, {"tav", ""}, {"adres", "Dorpsplein 4<br>9000 Gent"}, {"btw", ""}})},
            {"document", rij({{"soort", "factuur"}, {"titel", "Factuur"}, {"nummer", "F2024-017"}, {"credit", False}, {"kopie", False}, {"prijzen", True},
                              {"ogm", "+++090/9337/55493+++"}, {"vermeldingen", ""}, {"werkbeschrijving", ""}, {"opmerking", ""}})},
            {"kop", New ScriptArray From {rij({{"label", "Datum"}, {"waarde", "14-03-2024"}})}},
            {"kolommen", New ScriptArray From {rij({{"sleutel", "omschrijving"}, {"titel", "Omschrijving"}, {"rechts", False}, {"breedte", ""}}),
                                               rij({{"sleutel", "aantal"}, {"titel", "Aantal"}, {"rechts", True}, {"breedte", ""}}),
                                               rij({{"sleutel", "totaal"}, {"titel", "Totaal"}, {"rechts", True}, {"breedte", ""}})}},
            {"lijnen", New ScriptArray From {rij({{"tekst", False}, {"omschrijving", "Tegels leggen"}, {"aantal", "3,00"}, {"totaal", "450,00"}})}},
            {"uren", New ScriptArray},
            {"btw", New ScriptArray From {rij({{"tarief", "21,00 %"}, {"basis", "450,00"}, {"bedrag", "94,50"}})}},
            {"totaal", rij({{"klantkorting", ""}, {"excl", "450,00"}, {"btw", "94,50"}, {"incl", "544,50"}, {"betaald", ""}, {"te_betalen", "544,50"}, {"betalingskorting", ""}})},
            {"qr", ""}})
        Dim context As New TemplateContext With {.StrictVariables = False}
        context.PushGlobal(model)
        Dim html = Template.Parse(New SjabloonAfdrukken(Nothing, Nothing).StandaardSjabloon("factuur")).Render(context)
        Dim pdf = Path.Combine(Path.GetTempPath(), $"sjabloon-{Guid.NewGuid():N}.pdf")

        Dim fout = Await Chromium.MaakAsync(html, pdf, False)

        Assert.Equal("", fout)
        Using doc = PdfDocument.Open(pdf)
            Dim tekst = String.Join(" ", doc.GetPages().SelectMany(Function(p) p.GetWords()).Select(Function(w) w.Text))
            For Each waarde In {"Factuur", "F2024-017", "Jansens", "Co", "Gent", "Bouw", "Tegels", "450,00", "94,50", "544,50", "+++090/9337/55493+++", "BE0123.456.789"}
                Assert.Contains(waarde, tekst)
            Next
        End Using
        File.Delete(pdf)
    End Function

    <Fact>
    Public Async Function FactuurMetEigenHuisstijlWordtEenPdfMetDeFactuurgegevens() As Task
        Dim db = StandIn.Database()
        Dim nummer = "T6S-" & Guid.NewGuid().ToString("N").Substring(0, 8)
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
