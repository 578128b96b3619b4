Imports System.Net
Imports System.Net.Http
Imports Dapper
Imports PrivoNix.Boekhouding
Imports PrivoNix.Data.Boekhouding
Imports PrivoNix.Data.Documenten
Imports PrivoNix.Documenten

''' <summary>The rules the accounting connectors post by.</summary>
Public Class Part004BoekhoudkoppelingTests

    <Fact>
    Public Sub ExactNummercontroleVolgtDeLaatsteVierCijfersVanEenFactuurEnHetHeleNummerVanEenCreditnota()
        ' An invoice follows on the last four digits, also across a year: 260001 after 259999.
        Assert.True(ExactStekker.NummerSluitAan(1, 2026002, 2026001))
        ' The last four digits, 0001 after 0000, make it follow, even though the whole numbers
        ' differ by 10001.
        Assert.True(ExactStekker.NummerSluitAan(1, 260001, 250000))
        ' 0003 after 0001 leaves a gap.
        Assert.False(ExactStekker.NummerSluitAan(1, 2026003, 2026001))
        ' A credit note follows on its whole number.
        Assert.True(ExactStekker.NummerSluitAan(2, 2026002, 2026001))
        ' The same pair that passes as an invoice fails as a credit note, because 260001 is not
        ' 250000 + 1.
        Assert.False(ExactStekker.NummerSluitAan(2, 260001, 250000))
    End Sub

    <Fact>
    Public Sub BillitAankoopKrijgtHetVolgendeJournaalAlsGetal()
        ' The first purchase follows ISNULL(MAX(acc_journal), N'0'); the highest is text, its digits count as a number.
        Assert.Equal("1", BillitStekker.VolgendJournaal("0"))
        Assert.Equal("10", BillitStekker.VolgendJournaal("9"))
        ' Only the trailing digits are counted up; the text before them is kept.
        Assert.Equal("AK100", BillitStekker.VolgendJournaal("AK99"))
        ' Text without digits cannot be counted up and throws.
        Assert.Throws(Of InvalidOperationException)(Function() BillitStekker.VolgendJournaal("AK"))
    End Sub

    ''' <summary>Answers Billit's party lookup with a party and keeps the posted order.</summary>
    Private Class Billit : Inherits HttpMessageHandler
        ''' <summary>
        ''' Holds the body posted to /v1/orders; it stays Nothing when no order is posted.
        ''' </summary>
        Public Order As String
        Protected Overrides Async Function SendAsync(r As HttpRequestMessage, ct As Threading.CancellationToken) As Task(Of HttpResponseMessage)
            Dim json = "[{""PartyID"": 41}]"
            ' Any other request gets a party list with PartyID 41; an order is answered with 77.
            If r.RequestUri.AbsolutePath.EndsWith("/v1/orders") Then Order = Await r.Content.ReadAsStringAsync(ct) : json = "77"
            Return New HttpResponseMessage(HttpStatusCode.OK) With {.Content = New StringContent(json)}
        End Function
    End Class

    <Fact>
    Public Async Function EenFactuurGaatNaarBillitMetHetBtwTariefVanElkeLijn() As Task
        ' An invoice with a 21 % and a 6 % line, their VAT codes as the invoice editor lists them (the host's codes).
        Dim db = StandIn.Database()
        Dim facturen As New SqlFacturen(db)
        Dim klant = Await Part005VerkoopTests.KlantAsync("Klant Billit")
        Dim f = Await facturen.NieuwAsync(klant, FactuurSoort.Factuur)
        f.Lijnen.Add(Await Part005VerkoopTests.LijnAsync("KABEL", 10, 2.5))
        ' This line passes 6 as its VAT rate; the first line takes LijnAsync's default, which the
        ' assertion expects to be 21.
        f.Lijnen.Add(Await Part005VerkoopTests.LijnAsync("BOEK", 3, 20, 6))
        Dim nummer = (Await facturen.BewaarAsync(f)).Nummer
        Dim billit As New Billit()
        Dim k As New BoekhoudKoppeling With {.Pakket = Boekhoudpakket.Billit}
        k.Waarden("billit.url") = "http://billit.test"
        ' FactuurPdfAsync answers with the same four bytes for any id and type.
        Dim ctx As New StekkerContext With {.Db = db, .Koppeling = k, .Http = New HttpClient(billit),
            .FactuurPdfAsync = Function(id, soort) Task.FromResult(New Byte() {37, 80, 68, 70})}

        ' One document key, number and type 1, must give exactly one result.
        Dim r = Assert.Single(Await New BillitStekker(ctx).VerkoopAsync({New Documentsleutel(nummer, 1)}, False, Nothing, Threading.CancellationToken.None))

        Assert.True(r.Ok, r.Melding)
        Dim lijnen = Text.Json.JsonDocument.Parse(billit.Order).RootElement.GetProperty("OrderLines").EnumerateArray()
        ' The posted lines keep the invoice's order, each with its own rate.
        Assert.Equal({21D, 6D}, lijnen.Select(Function(l) l.GetProperty("VATPercentage").GetDecimal()))
        Using c = Await db.OpenAsync()
            ' The invoice lines, the invoice and the customer are removed in that order.
            Await c.ExecuteAsync("DELETE FROM TALTENIX.invoice_line WHERE invoice_id = @nummer AND type = 1; DELETE FROM TALTENIX.invoice WHERE id = @nummer AND type = 1; DELETE FROM TALTENIX.relation WHERE id = @klant",
                                 New With {nummer, klant})
        End Using
    End Function

    <Fact>
    Public Sub ExactAankoopUitUblHoudtHetBtwBedragVanDeTotalen()
        ' A supplier's UBL invoice: one line of 100 excl with 21 VAT, totals 100 excl and 121 incl.
        Dim pad = IO.Path.Combine(IO.Path.GetTempPath(), $"ubl-{Guid.NewGuid():N}.xml")
        ' One line of 4 units for 100 excl with 21 VAT, and totals of 100 excl and 121 incl.
        IO.File.WriteAllText(pad,
            "<Invoice xmlns=""urn:oasis:names:specification:ubl:schema:xsd:Invoice-2"" xmlns:cac=""urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2"" xmlns:cbc=""urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"">" &
            "<cbc:ID>F2026-17</cbc:ID><cbc:IssueDate>2026-03-02</cbc:IssueDate><cbc:InvoiceTypeCode>380</cbc:InvoiceTypeCode>" &
            "<cac:LegalMonetaryTotal><cbc:TaxExclusiveAmount currencyID=""EUR"">100.00</cbc:TaxExclusiveAmount><cbc:TaxInclusiveAmount currencyID=""EUR"">121.00</cbc:TaxInclusiveAmount></cac:LegalMonetaryTotal>" &
            "<cac:InvoiceLine><cbc:InvoicedQuantity unitCode=""C62"">4</cbc:InvoicedQuantity><cbc:LineExtensionAmount currencyID=""EUR"">100.00</cbc:LineExtensionAmount>" &
            "<cac:TaxTotal><cbc:TaxAmount currencyID=""EUR"">21.00</cbc:TaxAmount></cac:TaxTotal><cac:Item><cbc:Name>Kabelgoten</cbc:Name></cac:Item></cac:InvoiceLine></Invoice>")
        Dim p As New ExactAankoopFactuur()
        Try
            ExactAankopen.LeesUbl(pad, p)
        Finally
            IO.File.Delete(pad)
        End Try
        ' 121 − 100 = 21, matching the line's TaxAmount.
        Assert.Equal((100D, 21D, 121D), (p.Excl, p.Btw, p.Incl))
    End Sub

    <Fact>
    Public Sub ExactFactuurMetTaksenApartTeltEenNegatieveTaksMee()
        ' One 21 % group: net 100, a sold TV with 5 Auvibel and a taken-back fridge with -2 Recupel, so 103 in all.
        Dim v As New ExactVerkoopData With {.Factuur = New ExactFactuur With {.Id = "260017", .Soort = 1}}
        ' Taks 3 equals Auvibel 5 plus Recupel −2, so it must not be added on top of them.
        v.Groepen.Add(New ExactBtwGroep With {.BtwCode = 5, .BtwType = 1, .Bedrag = 100, .Taks = 3, .Auvibel = 5, .Recupel = -2})
        Dim lijnen = ExactVerkoop.MaakFactuur(v, New ExactInstellingen With {.TaksenApart = True}, "klant", "")("SalesInvoiceLines").AsArray()
        ' Quantity × UnitPrice over all lines: 100 + 5 − 2 = 103, not 106 and not 105.
        Assert.Equal(103.0, lijnen.Sum(Function(l) l("Quantity").GetValue(Of Double)() * l("UnitPrice").GetValue(Of Double)()), 4)
    End Sub

End Class
