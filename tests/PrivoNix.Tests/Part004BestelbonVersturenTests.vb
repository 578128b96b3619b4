Imports Dapper
Imports PrivoNix.Afdrukken
Imports PrivoNix.Data.Afdrukken

''' <summary>Versturen of a purchase order: the proposal BestelbonView asks for is read from TALTENIX.[order].</summary>
Public Class Part004BestelbonVersturenTests

    <Fact>
    Public Async Function HetVoorstelVanEenBestelbonKomtUitDeBestelbon() As Task
        Dim db = StandIn.Database()
        ' rel falls in 3200000–3299999 and the order number is "B" followed by it, so the two rows
        ' stay paired.
        Dim rel = 3200000 + Random.Shared.Next(100000), bon = "B" & rel
        Using c = Await db.OpenAsync()
            ' The relation is a supplier (tp_supplier 1) with an e-mail address, and the order
            ' points to it through relation_id.
            Await c.ExecuteAsync("
INSERT INTO TALTENIX.relation (id, name, email, tp_supplier) VALUES (@rel, N'Groothandel 32', N'bestel@groothandel32.test', 1);
INSERT INTO TALTENIX.[order] (id, relation_id, name, [date], language, total_price) VALUES (@bon, @rel, N'Groothandel 32', GETDATE(), 1, 150);",
                New With {rel, bon})
        End Using
        Try
            ' The proposal's recipient must come from the supplier's e-mail address, and its file
            ' name must hold the order number.
            Dim bericht = Await New SqlVersturen(db).VoorstelAsync(DocumentSoort.Bestelbon, bon)
            Assert.NotNull(bericht)
            Assert.Equal("bestel@groothandel32.test", bericht.Aan)
            Assert.Contains(bon, bericht.Bestandsnaam)
        Finally
            Using c = db.OpenAsync().GetAwaiter().GetResult()
                ' The order row goes first, then the relation it points to.
                c.Execute("DELETE FROM TALTENIX.[order] WHERE id = @bon; DELETE FROM TALTENIX.relation WHERE id = @rel", New With {rel, bon})
            End Using
        End Try
    End Function

    <Fact>
    Public Sub DeUblOrderGeeftEenNederlandseLeverancierSchema9944EnSchrijftGeenLegeLijnopmerking()
        ' A Dutch supplier: its VAT number starts with NL and its postcode carries the NL prefix.
        Dim lv As New PrivoNix.Data.Aankoop.SqlOrderkoppeling.Partij With {.Naam = "Groothandel NL", .Btw = "NL123456789B01", .Postcode = "NL3511"}
        ' With the three other arguments empty, the endpoint must come from the party's own data:
        ' scheme 9944 with the VAT number.
        PrivoNix.Data.Aankoop.SqlOrderkoppeling.ZetEndpoint(lv, "", "", "")
        Dim b As New PrivoNix.Aankoop.Bestelbon With {.Nummer = "B48"}
        b.Lijnen.Add(New PrivoNix.Aankoop.BestelLijn With {.SeqNr = 1, .Omschrijving = "Kabel", .Besteld = 2, .Aankoopprijs = 5})
        b.Lijnen.Add(New PrivoNix.Aankoop.BestelLijn With {.SeqNr = 2, .Omschrijving = "Buis", .Besteld = 1, .Aankoopprijs = 3, .Opmerking = "grijs"})
        ' The supplier is passed last and must come out as SellerSupplierParty; the buyer is an
        ' empty Partij.
        Dim xml = System.Xml.Linq.XDocument.Parse(PrivoNix.Data.Aankoop.SqlOrderkoppeling.MaakUblOrder(b, New PrivoNix.Data.Aankoop.SqlOrderkoppeling.Partij, lv))
        Dim cac As System.Xml.Linq.XNamespace = "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2"
        Dim cbc As System.Xml.Linq.XNamespace = "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"
        Dim endpoint = xml.Root.Element(cac + "SellerSupplierParty").Element(cac + "Party").Element(cbc + "EndpointID")
        Assert.Equal("9944", endpoint.Attribute("schemeID").Value)
        Assert.Equal("NL123456789B01", endpoint.Value)
        ' The country prefix is stripped from the postal zone: "NL3511" becomes "3511".
        Assert.Equal("3511", xml.Root.Element(cac + "SellerSupplierParty").Element(cac + "Party").Element(cac + "PostalAddress").Element(cbc + "PostalZone").Value)
        Dim lijnen = xml.Root.Elements(cac + "OrderLine").ToList()
        ' A line without an Opmerking gets no Note element at all, not an empty one.
        Assert.Null(lijnen(0).Element(cbc + "Note"))
        Assert.Equal("grijs", lijnen(1).Element(cbc + "Note").Value)
    End Sub

End Class
