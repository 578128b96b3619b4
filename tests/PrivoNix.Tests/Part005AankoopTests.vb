Imports Dapper
Imports PrivoNix.Aankoop
Imports PrivoNix.Data.Aankoop
Imports PrivoNix.Data.Voorraad
Imports PrivoNix.Voorraad

''' <summary>
''' Purchasing and stock (issue 13) against the SQL Server stand-in, through the classes the screens use: a purchase
''' order received into stock (BestelbonView's receive buttons), the SEPA payment file (BetalenView), the UBL import
''' (UblImportView). Each test makes its own supplier, articles and invoices.
''' </summary>
Public Class Part005AankoopTests

    ''' <summary>An id for a row a test writes itself, in a range of its own so tests running side by side do not meet.</summary>
    Private Shared Function NieuwId() As Integer
        Return 7000000 + Random.Shared.Next(1000000)
    End Function

    Private Shared Async Function LeverancierAsync(naam As String, Optional iban As String = "", Optional btw As String = "") As Task(Of Integer)
        Dim id = NieuwId()
        Using c = Await StandIn.Database().OpenAsync()
            Await c.ExecuteAsync("INSERT INTO TALTENIX.relation (id, name, ref_supp, tp_supplier, iban1, bic1, vat, country) VALUES (@id, @naam, @ref, 1, @iban, @bic, @btw, 1)",
                                 New With {id, naam, .ref = $"L{id}", iban, .bic = If(iban = "", "", "GEBABEBB"), btw})
        End Using
        Return id
    End Function

    Private Shared Async Function ArtikelAsync(code As String, prijs As Double) As Task(Of Integer)
        Dim id = NieuwId()
        Using c = Await StandIn.Database().OpenAsync()
            Await c.ExecuteAsync("INSERT INTO TALTENIX.material (id, call_id, descr_l1, unit, costprice) VALUES (@id, @code, @code, N'st', @prijs)",
                                 New With {id, code, prijs})
        End Using
        Return id
    End Function

    ''' <summary>The default stock location (TALTENIX.location with fl_default), made once.</summary>
    Private Shared Async Function StandaardLocatieAsync() As Task
        Using c = Await StandIn.Database().OpenAsync()
            If Await c.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM TALTENIX.location WHERE fl_default = 1") > 0 Then Return
            Await c.ExecuteAsync("INSERT INTO TALTENIX.location (id, location, fl_default) VALUES (@id, N'Magazijn', 1)", New With {.id = NieuwId()})
        End Using
    End Function

    <Fact>
    Public Async Function EenBestelbonKomtBinnenInDeVoorraad() As Task
        Dim db = StandIn.Database()
        Dim leverancier = Await LeverancierAsync("Groothandel Ontvangst")
        Dim kabelCode = $"KAB-{Guid.NewGuid():N}".Substring(0, 12), buisCode = $"BUI-{Guid.NewGuid():N}".Substring(0, 12)
        Dim kabel = Await ArtikelAsync(kabelCode, 1.5)
        Dim buis = Await ArtikelAsync(buisCode, 4)
        Await StandaardLocatieAsync()
        Dim bonnen As New SqlBestelbonnen(db)

        Dim bon = Await bonnen.NieuwAsync(leverancier)
        bon.Lijnen.Add(New BestelLijn With {.ArtId = kabel, .ArtType = 1, .Code = "KAB", .Omschrijving = "Kabel", .Besteld = 100, .Aankoopprijs = 1.5, .Doel = 3})
        bon.Lijnen.Add(New BestelLijn With {.ArtId = buis, .ArtType = 1, .Code = "BUI", .Omschrijving = "Buis", .Besteld = 20, .Aankoopprijs = 4, .Doel = 3})
        Dim bewaard = Await bonnen.BewaarAsync(bon)
        Assert.Equal("", bewaard.Item2)

        Dim geladen = Await bonnen.HaalAsync(bewaard.Item1)
        Assert.Equal(2, geladen.Lijnen.Count)
        Dim ontvangen = Await bonnen.OntvangAsync(bewaard.Item1, geladen.Lijnen.Select(Function(l) New Ontvangst With {.SeqNr = l.SeqNr, .Aantal = l.Besteld}), OntvangstNaar.Voorraad)

        Assert.Equal((2, ""), ontvangen)
        ' The stock overview (VoorraadView's list) searched on the article code, over all locations.
        Dim beheer As New SqlVoorraadbeheer(db)
        Assert.Equal(100, (Await beheer.ZoekAsync(kabelCode, VoorraadFilter.Alle, 0, 50)).Where(Function(r) r.ArtId = kabel).Sum(Function(r) r.Aantal))
        Assert.Equal(20, (Await beheer.ZoekAsync(buisCode, VoorraadFilter.Alle, 0, 50)).Where(Function(r) r.ArtId = buis).Sum(Function(r) r.Aantal))
        Dim na = Await bonnen.HaalAsync(bewaard.Item1)
        Assert.All(na.Lijnen, Sub(l) Assert.Equal(l.Besteld, l.Geleverd))
    End Function

    ''' <summary>The company's bank account the payment file pays from (invoice_companies.bankrelation1), made once.</summary>
    Private Shared Async Function BedrijfsrekeningAsync(betalen As SqlBetaalbestanden) As Task(Of Bankrekening)
        Const Iban = "BE68 5390 0754 7034"
        Using c = Await StandIn.Database().OpenAsync()
            If Await c.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM TALTENIX.invoice_companies WHERE bankrelation1 = @Iban", New With {Iban}) = 0 Then
                Await c.ExecuteAsync("INSERT INTO TALTENIX.invoice_companies (id, name, bankrelation1) SELECT ISNULL(MAX(id), 0) + 1, N'Demobedrijf', @Iban FROM TALTENIX.invoice_companies", New With {Iban})
            End If
        End Using
        Return (Await betalen.RekeningenAsync()).Single(Function(r) r.Iban = Iban.Replace(" ", ""))
    End Function

    ''' <summary>A purchase invoice entered as AankoopfactuurIngaveView saves it: one account line, 21% VAT.</summary>
    Private Shared Async Function AankoopfactuurAsync(facturen As SqlAankoopfacturen, leverancier As Integer, nummer As String, excl As Double, Optional soort As Integer = 1) As Task(Of Integer)
        Dim f = Await facturen.NieuweIngaveAsync(leverancier, soort)
        f.Factuurnummer = nummer
        f.Excl = excl
        f.Incl = Math.Round(excl * 1.21, 2)
        f.Lijnen.Add(New IngaveLijn With {.Rekening = "604000", .Bedrag = excl, .Btw = Math.Round(excl * 0.21, 2)})
        Dim r = Await facturen.BewaarIngaveAsync(f)
        Assert.Equal("", r.Fout)
        Return r.Id
    End Function

    <Fact>
    Public Async Function EenGoedgekeurdeFactuurKomtMetHaarBedragInHetSepaBestand() As Task
        Dim db = StandIn.Database()
        Dim betalen As New SqlBetaalbestanden(db)
        Dim rekening = Await BedrijfsrekeningAsync(betalen)
        Dim leverancier = Await LeverancierAsync("Groothandel Betaling", "BE71 0961 2345 6769")
        Dim facturen As New SqlAankoopfacturen(db)
        Dim id = Await AankoopfactuurAsync(facturen, leverancier, $"F-{Guid.NewGuid():N}".Substring(0, 12), 1000)

        ' "Goedgekeurd voor betaling" as the invoice screen sets it.
        Assert.Equal((1, ""), Await facturen.VlaggenAsync({id}, True, Nothing))
        Dim teBetalen = (Await betalen.TeBetalenAsync()).Single(Function(t) t.Id = id)
        Assert.Equal(1210, teBetalen.Bedrag, 2)
        Dim bestand = Await betalen.MaakAsync({id}, New BetaalbestandOpties With {.Rekening = rekening})

        Assert.Equal("", bestand.Fout)
        Dim document = System.Xml.Linq.XDocument.Parse(Text.Encoding.UTF8.GetString(bestand.Inhoud))
        Dim ns = document.Root.Name.Namespace
        Dim betaling = document.Descendants(ns + "CdtTrfTxInf").Single()
        Assert.Equal("1210.00", betaling.Descendants(ns + "InstdAmt").Single().Value)
        Assert.Equal("BE71096123456769", betaling.Descendants(ns + "IBAN").Single().Value)
        ' In the file, the invoice no longer waits to be paid.
        Assert.DoesNotContain(Await betalen.TeBetalenAsync(), Function(t) t.Id = id)
    End Function

    ''' <summary>A minimal Peppol BIS 3 invoice: two lines at 21%, supplier known only by its VAT number.</summary>
    Private Shared Function UblFactuur(nummer As String, btw As String) As String
        Return $"<?xml version=""1.0"" encoding=""UTF-8""?>
<Invoice xmlns=""urn:oasis:names:specification:ubl:schema:xsd:Invoice-2""
         xmlns:cac=""urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2""
         xmlns:cbc=""urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"">
  <cbc:CustomizationID>urn:cen.eu:en16931:2017#compliant#urn:fdc:peppol.eu:2017:poacc:billing:3.0</cbc:CustomizationID>
  <cbc:ID>{nummer}</cbc:ID>
  <cbc:IssueDate>2025-03-10</cbc:IssueDate>
  <cbc:DueDate>2025-04-09</cbc:DueDate>
  <cbc:InvoiceTypeCode>380</cbc:InvoiceTypeCode>
  <cbc:DocumentCurrencyCode>EUR</cbc:DocumentCurrencyCode>
  <cac:AccountingSupplierParty><cac:Party>
    <cbc:EndpointID schemeID=""9925"">{btw}</cbc:EndpointID>
    <cac:PostalAddress><cbc:StreetName>Industrieweg 1</cbc:StreetName><cbc:CityName>Gent</cbc:CityName><cbc:PostalZone>9000</cbc:PostalZone>
      <cac:Country><cbc:IdentificationCode>BE</cbc:IdentificationCode></cac:Country></cac:PostalAddress>
    <cac:PartyTaxScheme><cbc:CompanyID>{btw}</cbc:CompanyID><cac:TaxScheme><cbc:ID>VAT</cbc:ID></cac:TaxScheme></cac:PartyTaxScheme>
    <cac:PartyLegalEntity><cbc:RegistrationName>Elektro UBL</cbc:RegistrationName></cac:PartyLegalEntity>
  </cac:Party></cac:AccountingSupplierParty>
  <cac:AccountingCustomerParty><cac:Party>
    <cbc:EndpointID schemeID=""9925"">BE0123456749</cbc:EndpointID>
    <cac:PostalAddress><cac:Country><cbc:IdentificationCode>BE</cbc:IdentificationCode></cac:Country></cac:PostalAddress>
    <cac:PartyTaxScheme><cbc:CompanyID>BE0123456749</cbc:CompanyID><cac:TaxScheme><cbc:ID>VAT</cbc:ID></cac:TaxScheme></cac:PartyTaxScheme>
    <cac:PartyLegalEntity><cbc:RegistrationName>Demobedrijf</cbc:RegistrationName></cac:PartyLegalEntity>
  </cac:Party></cac:AccountingCustomerParty>
  <cac:TaxTotal>
    <cbc:TaxAmount currencyID=""EUR"">63.00</cbc:TaxAmount>
    <cac:TaxSubtotal><cbc:TaxableAmount currencyID=""EUR"">300.00</cbc:TaxableAmount><cbc:TaxAmount currencyID=""EUR"">63.00</cbc:TaxAmount>
      <cac:TaxCategory><cbc:ID>S</cbc:ID><cbc:Percent>21</cbc:Percent><cac:TaxScheme><cbc:ID>VAT</cbc:ID></cac:TaxScheme></cac:TaxCategory></cac:TaxSubtotal>
  </cac:TaxTotal>
  <cac:LegalMonetaryTotal>
    <cbc:LineExtensionAmount currencyID=""EUR"">300.00</cbc:LineExtensionAmount>
    <cbc:TaxExclusiveAmount currencyID=""EUR"">300.00</cbc:TaxExclusiveAmount>
    <cbc:TaxInclusiveAmount currencyID=""EUR"">363.00</cbc:TaxInclusiveAmount>
    <cbc:PayableAmount currencyID=""EUR"">363.00</cbc:PayableAmount>
  </cac:LegalMonetaryTotal>
  <cac:InvoiceLine><cbc:ID>1</cbc:ID><cbc:InvoicedQuantity unitCode=""C62"">10</cbc:InvoicedQuantity>
    <cbc:LineExtensionAmount currencyID=""EUR"">200.00</cbc:LineExtensionAmount>
    <cac:Item><cbc:Name>Kabel 3G2,5</cbc:Name><cac:SellersItemIdentification><cbc:ID>KAB325</cbc:ID></cac:SellersItemIdentification>
      <cac:ClassifiedTaxCategory><cbc:ID>S</cbc:ID><cbc:Percent>21</cbc:Percent><cac:TaxScheme><cbc:ID>VAT</cbc:ID></cac:TaxScheme></cac:ClassifiedTaxCategory></cac:Item>
    <cac:Price><cbc:PriceAmount currencyID=""EUR"">20.00</cbc:PriceAmount></cac:Price>
  </cac:InvoiceLine>
  <cac:InvoiceLine><cbc:ID>2</cbc:ID><cbc:InvoicedQuantity unitCode=""C62"">4</cbc:InvoicedQuantity>
    <cbc:LineExtensionAmount currencyID=""EUR"">100.00</cbc:LineExtensionAmount>
    <cac:Item><cbc:Name>Schakelaar</cbc:Name>
      <cac:ClassifiedTaxCategory><cbc:ID>S</cbc:ID><cbc:Percent>21</cbc:Percent><cac:TaxScheme><cbc:ID>VAT</cbc:ID></cac:TaxScheme></cac:ClassifiedTaxCategory></cac:Item>
    <cac:Price><cbc:PriceAmount currencyID=""EUR"">25.00</cbc:PriceAmount></cac:Price>
  </cac:InvoiceLine>
</Invoice>"
    End Function

    <Fact>
    Public Async Function EenUblFactuurWordtEenAankoopfactuur() As Task
        Dim db = StandIn.Database()
        Dim btw = "BE0" & (NieuwId() + 400000000).ToString()
        Dim nummer = $"U-{Guid.NewGuid():N}".Substring(0, 12)
        Dim pad = IO.Path.Combine(IO.Path.GetTempPath(), $"{nummer}.xml")
        IO.File.WriteAllText(pad, UblFactuur(nummer, btw))
        Dim facturen As New SqlAankoopfacturen(db)

        Dim r = Await facturen.UblImporterenAsync(pad, New UblImportOpties())

        Assert.Equal("", r.Fout)
        Dim f = Await facturen.HaalIngaveAsync(r.AankoopId)
        Assert.Equal(nummer, f.Factuurnummer)
        Assert.Equal(300, f.Excl, 2)
        Assert.Equal(363, f.Incl, 2)
        Using c = Await db.OpenAsync()
            ' The supplier did not exist: the import made it from the invoice.
            Assert.Equal("Elektro UBL", Await c.ExecuteScalarAsync(Of String)("SELECT name FROM TALTENIX.relation WHERE id = @id", New With {.id = f.LeverancierId}))
        End Using
        ' The same file a second time is refused.
        Assert.Contains("al geïmporteerd", (Await facturen.UblImporterenAsync(pad, New UblImportOpties())).Fout)
    End Function

    <Fact>
    Public Async Function MeerOntvangenDanBesteldWordtGeweigerdEnBoektNiets() As Task
        Dim db = StandIn.Database()
        Dim leverancier = Await LeverancierAsync("Groothandel Teveel")
        Dim kabel = Await ArtikelAsync($"TEV-{Guid.NewGuid():N}".Substring(0, 12), 1)
        Await StandaardLocatieAsync()
        Dim bonnen As New SqlBestelbonnen(db)
        Dim bon = Await bonnen.NieuwAsync(leverancier)
        bon.Lijnen.Add(New BestelLijn With {.ArtId = kabel, .ArtType = 1, .Code = "TEV", .Omschrijving = "Kabel", .Besteld = 10, .Aankoopprijs = 1, .Doel = 3})
        Dim nummer = (Await bonnen.BewaarAsync(bon)).Item1
        Dim lijn = (Await bonnen.HaalAsync(nummer)).Lijnen.Single()

        Dim r = Await bonnen.OntvangAsync(nummer, {New Ontvangst With {.SeqNr = lijn.SeqNr, .Aantal = 12}}, OntvangstNaar.Voorraad)

        Assert.Equal(0, r.Item1)
        Assert.Contains("hoogstens 10", r.Item2)
        Assert.Equal(0, (Await bonnen.HaalAsync(nummer)).Lijnen.Single().Geleverd)
        Using c = Await db.OpenAsync()
            Assert.Equal(0, Await c.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM TALTENIX.stock_history WHERE art_id = @kabel", New With {kabel}))
        End Using
    End Function

    <Fact>
    Public Async Function EenCreditnotaWordtVerrekendMetDeFactuurVanDezelfdeLeverancier() As Task
        Dim db = StandIn.Database()
        Dim betalen As New SqlBetaalbestanden(db)
        Dim rekening = Await BedrijfsrekeningAsync(betalen)
        Dim leverancier = Await LeverancierAsync("Groothandel Verrekening", "BE71 0961 2345 6769")
        Dim facturen As New SqlAankoopfacturen(db)
        Dim factuur = Await AankoopfactuurAsync(facturen, leverancier, $"F-{Guid.NewGuid():N}".Substring(0, 12), 1000)
        Dim creditnota = Await AankoopfactuurAsync(facturen, leverancier, $"C-{Guid.NewGuid():N}".Substring(0, 12), 200, 2)
        Await facturen.VlaggenAsync({factuur, creditnota}, True, Nothing)

        Dim bestand = Await betalen.MaakAsync({factuur, creditnota}, New BetaalbestandOpties With {.Rekening = rekening, .Verrekenen = True})

        Assert.Equal("", bestand.Fout)
        ' One transfer: 1210 for the invoice less 242 for the credit note.
        Assert.Equal(968D, bestand.Overschrijvingen.Single().Bedrag)
        Assert.Contains(">968.00<", Text.Encoding.UTF8.GetString(bestand.Inhoud))
    End Function

End Class
