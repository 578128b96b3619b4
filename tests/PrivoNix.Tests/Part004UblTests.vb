Imports System.IO
Imports Dapper
Imports PrivoNix.Aankoop
Imports PrivoNix.Data.Aankoop

''' <summary>UblAankoopImport (through SqlAankoopfacturen) reading UBL purchase invoices written here.</summary>
Public Class Part004UblTests

    Friend Shared Function Ubl(soort As String, nummer As String, btw As String, Optional totalen As Boolean = True) As String
        Dim lijn = If(soort = "Invoice", "InvoiceLine", "CreditNoteLine")
        Dim aantal = If(soort = "Invoice", "InvoicedQuantity", "CreditedQuantity")
        Return $"<?xml version=""1.0"" encoding=""UTF-8""?>
<{soort} xmlns=""urn:oasis:names:specification:ubl:schema:xsd:{soort}-2"" xmlns:cac=""urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2"" xmlns:cbc=""urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"">
  <cbc:ID>{nummer}</cbc:ID>
  <cbc:IssueDate>2024-03-05</cbc:IssueDate>
  <cbc:DocumentCurrencyCode>EUR</cbc:DocumentCurrencyCode>
  <cac:AccountingSupplierParty><cac:Party>
    <cbc:EndpointID schemeID=""0208"">{btw}</cbc:EndpointID>
    <cac:PartyName><cbc:Name>Bouwmaterialen Proef</cbc:Name></cac:PartyName>
    <cac:PostalAddress><cbc:StreetName>Kaai 1</cbc:StreetName><cbc:CityName>Gent</cbc:CityName><cbc:PostalZone>9000</cbc:PostalZone><cac:Country><cbc:IdentificationCode>BE</cbc:IdentificationCode></cac:Country></cac:PostalAddress>
    <cac:PartyTaxScheme><cbc:CompanyID>BE{btw}</cbc:CompanyID><cac:TaxScheme><cbc:ID>VAT</cbc:ID></cac:TaxScheme></cac:PartyTaxScheme>
  </cac:Party></cac:AccountingSupplierParty>
  <cac:AccountingCustomerParty><cac:Party>
    <cac:PostalAddress><cac:Country><cbc:IdentificationCode>BE</cbc:IdentificationCode></cac:Country></cac:PostalAddress>
    <cac:PartyLegalEntity><cbc:RegistrationName>Demobedrijf</cbc:RegistrationName><cbc:CompanyID schemeID=""0208"">0999999999</cbc:CompanyID></cac:PartyLegalEntity>
  </cac:Party></cac:AccountingCustomerParty>
  <cac:PaymentMeans><cbc:PaymentMeansCode>30</cbc:PaymentMeansCode><cbc:PaymentID>+++090/9337/55493+++</cbc:PaymentID></cac:PaymentMeans>
  <cac:TaxTotal><cbc:TaxAmount currencyID=""EUR"">42.00</cbc:TaxAmount>
    <cac:TaxSubtotal><cac:TaxCategory><cbc:ID>S</cbc:ID><cbc:Percent>21</cbc:Percent></cac:TaxCategory></cac:TaxSubtotal></cac:TaxTotal>
  <cac:LegalMonetaryTotal>{If(totalen, "<cbc:TaxExclusiveAmount currencyID=""EUR"">200.00</cbc:TaxExclusiveAmount>", "")}<cbc:TaxInclusiveAmount currencyID=""EUR"">242.00</cbc:TaxInclusiveAmount><cbc:PayableAmount currencyID=""EUR"">242.00</cbc:PayableAmount></cac:LegalMonetaryTotal>
  <cac:{lijn}><cbc:ID>1</cbc:ID><cbc:{aantal} unitCode=""C62"">10</cbc:{aantal}><cbc:LineExtensionAmount currencyID=""EUR"">150.00</cbc:LineExtensionAmount>
    <cac:AllowanceCharge><cbc:ChargeIndicator>false</cbc:ChargeIndicator><cbc:AllowanceChargeReasonCode>95</cbc:AllowanceChargeReasonCode><cbc:Amount currencyID=""EUR"">50.00</cbc:Amount></cac:AllowanceCharge>
    <cac:Item><cbc:Name>Cement</cbc:Name><cac:SellersItemIdentification><cbc:ID>CEM25</cbc:ID></cac:SellersItemIdentification><cac:ClassifiedTaxCategory><cbc:ID>S</cbc:ID><cbc:Percent>21</cbc:Percent></cac:ClassifiedTaxCategory></cac:Item>
    <cac:Price><cbc:PriceAmount currencyID=""EUR"">20.00</cbc:PriceAmount></cac:Price></cac:{lijn}>
  <cac:{lijn}><cbc:ID>2</cbc:ID><cbc:{aantal} unitCode=""C62"">2</cbc:{aantal}><cbc:LineExtensionAmount currencyID=""EUR"">50.00</cbc:LineExtensionAmount>
    <cac:Item><cbc:Name>Zand</cbc:Name><cac:ClassifiedTaxCategory><cbc:ID>S</cbc:ID><cbc:Percent>21</cbc:Percent></cac:ClassifiedTaxCategory></cac:Item>
    <cac:Price><cbc:PriceAmount currencyID=""EUR"">25.00</cbc:PriceAmount></cac:Price></cac:{lijn}>
</{soort}>"
    End Function

    ''' <summary>
    ''' Each call creates a new, empty folder under the temp path with a GUID in its name. A folder
    ''' listing then sees only the files the calling test wrote there. The folders are not deleted
    ''' afterwards.
    ''' </summary>
    Private Shared Function Map() As String
        Dim m = Path.Combine(Path.GetTempPath(), "proef-ubl-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(m)
        Return m
    End Function

    ''' <summary>
    ''' Returns "0" followed by 100000000 plus a random value from 0 to 799999999. That is always
    ''' nine digits, so the result is ten characters. For example, Next returning 23456789 gives
    ''' "0123456789". Random supplier numbers keep one test's supplier apart from earlier runs and
    ''' from other tests.
    ''' </summary>
    Private Shared Function Btw() As String
        Return "0" & (100000000 + Random.Shared.Next(800000000)).ToString()
    End Function

    <Fact>
    Public Async Function LijstLeestKopVanFactuurEnCreditnota() As Task
        ' The a–d prefixes fix the order the assertion below expects. Each DocumentId is the file
        ' name without ".xml".
        Dim m = Map(), b = Btw()
        File.WriteAllText(Path.Combine(m, "a-factuur.xml"), Ubl("Invoice", "F1", b))
        File.WriteAllText(Path.Combine(m, "b-credit.xml"), Ubl("CreditNote", "C1", b))
        File.WriteAllText(Path.Combine(m, "c-zonder-totaal.xml"), Ubl("Invoice", "F2", b, totalen:=False))
        ' Truncated XML: the listing is expected to return a row carrying an error for this file
        ' rather than fail as a whole.
        File.WriteAllText(Path.Combine(m, "d-kapot.xml"), "<Invoice><cbc:ID>")

        Dim lijst = Await New SqlAankoopfacturen(StandIn.Database()).UblLijstAsync(m)
        Assert.Equal({"a-factuur", "b-credit", "c-zonder-totaal", "d-kapot"}, lijst.Select(Function(x) x.DocumentId))
        Dim f = lijst(0)
        ' An empty Fout means the file was read. The customer's CompanyID in the file has no "BE",
        ' yet KlantBtw is expected with it.
        Assert.Equal(("", "F1", "2024-03-05", "Bouwmaterialen Proef", "BE" & b, "BE0999999999"), (f.Fout, f.Factuurnummer, f.Datum, f.Leverancier, f.LeverancierBtw, f.KlantBtw))
        ' The listing gives amounts as the text found in the file ("200.00"), not as numbers.
        ' LeverancierId is 0 because no supplier has this random VAT number yet.
        Assert.Equal(("200.00", "42.00", "242.00", False, 0), (f.Excl, f.Btw, f.Incl, f.IsCreditnota, f.LeverancierId))
        Assert.True(lijst(1).IsCreditnota)
        ' c-zonder-totaal differs from a-factuur only by the dropped TaxExclusiveAmount, so the
        ' error names exactly that element.
        Assert.Equal("Het UBL-bestand mist LegalMonetaryTotal/cbc:TaxExclusiveAmount.", lijst(2).Fout)
        Assert.StartsWith("Het XML-bestand kan niet gelezen worden", lijst(3).Fout)
    End Function

    <Fact>
    Public Async Function ImportMaaktLeverancierEnAankoopfactuurEenKeer() As Task
        Dim m = Map(), b = Btw()
        Dim pad = Path.Combine(m, "factuur.xml")
        ' The invoice number "F" + b is unique per run, so the duplicate refusal at the end cannot
        ' be triggered by an earlier run.
        File.WriteAllText(pad, Ubl("Invoice", "F" & b, b))
        Dim aankopen As New SqlAankoopfacturen(StandIn.Database("proef"))

        ' No supplier has this VAT number, so the import creates one and reports it in Meldingen
        ' with the "BE"-prefixed number.
        Dim r = Await aankopen.UblImporterenAsync(pad, New UblImportOpties)
        Assert.Equal("", r.Fout)
        Assert.Contains(r.Meldingen, Function(x) x.StartsWith($"Nieuwe leverancier aangemaakt: Bouwmaterialen Proef (BE{b})"))
        Dim f = Await aankopen.HaalAsync(r.AankoopId)
        Assert.Equal(("F" & b, "Bouwmaterialen Proef", 200.0, 242.0, 42.0), (f.Kort.Factuurnummer, f.Kort.Leverancier, f.Kort.Excl, f.Kort.Incl, f.Btw))
        ' 10 × 20 met 50 korting op de lijn: 15 per stuk
        Assert.Equal({("CEM25", 10.0, 15.0, 20.0), ("Zand", 2.0, 25.0, 25.0)}, f.Artikels.Select(Function(a) (a.Code, a.Aantal, a.Prijs, a.Bestelprijs)))

        ' Reading the folder again after the import links the file to the journal and supplier the
        ' import made. This is what marks it as already imported in the list.
        Dim lijst = Await aankopen.UblLijstAsync(m)
        Assert.Equal((r.Journaal, f.Kort.LeverancierId), (lijst(0).Journaal, lijst(0).LeverancierId))
        ' The same file imported a second time is refused with an error that names the first
        ' journal.
        Dim nogEens = Await aankopen.UblImporterenAsync(pad, New UblImportOpties)
        Assert.Equal($"Factuur F{b} van deze leverancier is al geïmporteerd (journaal {r.Journaal}).", nogEens.Fout)
    End Function

    <Fact>
    Public Async Function EenBtwNummerMetPuntenVindtDeBestaandeLeverancier() As Task
        ' The relation id falls in 7000000–7999999. The supplier is stored with VAT "BE" + b,
        ' without dots.
        Dim m = Map(), b = Btw(), id = 7000000 + Random.Shared.Next(1000000)
        Using c = Await StandIn.Database().OpenAsync()
            Await c.ExecuteAsync("INSERT INTO TALTENIX.relation (id, name, ref_supp, tp_supplier, vat, country) VALUES (@id, N'Bouwmaterialen Proef', @ref, 1, @btw, 1)",
                                 New With {id, .ref = $"L{id}", .btw = "BE" & b})
        End Using
        Dim pad = Path.Combine(m, "factuur.xml")
        ' The supplier writes its number as 0xxx.xxx.xxx.
        File.WriteAllText(pad, Ubl("Invoice", "F" & b, $"{b.Substring(0, 4)}.{b.Substring(4, 3)}.{b.Substring(7)}"))
        Dim aankopen As New SqlAankoopfacturen(StandIn.Database("proef"))

        ' With b = "0123456789" the file carries "0123.456.789". The import is expected to match
        ' the supplier inserted above by id, not create a new one, and the duplicate refusal still
        ' applies.
        Dim r = Await aankopen.UblImporterenAsync(pad, New UblImportOpties)
        Assert.Equal("", r.Fout)
        Assert.Equal(id, (Await aankopen.HaalAsync(r.AankoopId)).Kort.LeverancierId)
        Dim nogEens = Await aankopen.UblImporterenAsync(pad, New UblImportOpties)
        Assert.Equal($"Factuur F{b} van deze leverancier is al geïmporteerd (journaal {r.Journaal}).", nogEens.Fout)
    End Function

    ''' <summary>The UBL that UblFactuur makes of the invoice that <paramref name="sql"/> writes as @nummer; removed afterwards.</summary>
    Private Shared Async Function UblVanAsync(type As Integer, sql As String) As Task(Of String)
        ' The invoice id is "U" plus a random number below 10000000. The sql parameter receives it
        ' as @nummer.
        Dim db = StandIn.Database(), nummer = "U" & Random.Shared.Next(10000000)
        Using c = Await db.OpenAsync()
            Await c.ExecuteAsync(sql, New With {nummer})
            Try
                ' MaakAsync finishes before Finally runs, so the UBL is built while the rows still
                ' exist. Finally then deletes the lines and the invoice, even if MaakAsync throws.
                Return Await PrivoNix.Data.Peppol.UblFactuur.MaakAsync(c, db.SchemaPrefix, nummer, type, "")
            Finally
                c.Execute("DELETE FROM TALTENIX.invoice_line WHERE invoice_id = @nummer; DELETE FROM TALTENIX.invoice WHERE id = @nummer", New With {nummer})
            End Try
        End Using
    End Function

    <Fact>
    Public Async Function EenMedecontractantlijnKrijgtHaarBtwCategorieInDeUbl() As Task
        ' Both the invoice and its single line have vat_type 3. The expected UBL marks the line
        ' with tax category AE at 0.00 percent.
        Dim ubl = Await UblVanAsync(1, "
INSERT INTO TALTENIX.invoice (id, type, [date], date_expiration, vat_type, vat_code, language) VALUES (@nummer, 1, GETDATE(), GETDATE(), 3, 1, 1);
INSERT INTO TALTENIX.invoice_line (invoice_id, type, seq_nr, call_id, quantity, unit_price, vat_code, vat_type) VALUES (@nummer, 1, 1, N'CEM25', 2, 50, 1, 3);")
        Assert.Matches("<cac:ClassifiedTaxCategory>\s*<cbc:ID>AE</cbc:ID>\s*<cbc:Percent>0.00</cbc:Percent>", ubl)
    End Function

    <Fact>
    Public Async Function EenCreditnotaMetEenLagerTotaalKrijgtEenNegatieveAfrondingslijn() As Task
        ' The credit note's total is 0.01 below its one line of 2 x 50.
        Dim ubl = Await UblVanAsync(2, "
INSERT INTO TALTENIX.invoice (id, type, [date], date_expiration, vat_type, vat_code, language, total_price_vat_excl) VALUES (@nummer, 2, GETDATE(), GETDATE(), 1, 1, 1, 99.99);
INSERT INTO TALTENIX.invoice_line (invoice_id, type, seq_nr, call_id, quantity, unit_price, vat_code, vat_type) VALUES (@nummer, 2, 1, N'CEM25', 2, 50, 1, 1);")
        ' The line is 2 × 50 = 100 while the total is 99.99. The difference of -0.01 is expected
        ' as an extra credit-note line with quantity -1.00 and amount -0.01.
        Assert.Matches("<cbc:CreditedQuantity unitCode=""C62"">-1.00</cbc:CreditedQuantity>\s*<cbc:LineExtensionAmount currencyID=""EUR"">-0.01</cbc:LineExtensionAmount>", ubl)
    End Function

End Class
