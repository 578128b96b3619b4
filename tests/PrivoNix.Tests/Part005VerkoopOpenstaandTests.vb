Imports Dapper
Imports PrivoNix.Data.Documenten
Imports PrivoNix.Documenten

''' <summary>
''' The invoice list's open total against the Facturen tile: a credit note lowers both by what it credits.
''' </summary>
Public Class Part005VerkoopOpenstaandTests

    <Fact>
    Public Async Function EenCreditnotaTeltNegatiefInHetOpenTotaalVanDeLijst() As Task
        Dim facturen As New SqlFacturen(StandIn.Database())
        Dim naam = $"Klant Openstaand {Guid.NewGuid():N}"
        Dim klant = Await Part005VerkoopTests.KlantAsync(naam)
        Dim voor = (Await facturen.OverzichtAsync()).OpenBedrag

        Dim f = Await facturen.NieuwAsync(klant, FactuurSoort.Factuur)
        f.Lijnen.Add(Await Part005VerkoopTests.LijnAsync("KRAAN", 1, 100))
        Assert.Equal("", (Await facturen.BewaarAsync(f)).Fout)
        Dim c = Await facturen.NieuwAsync(klant, FactuurSoort.Creditnota)
        c.Lijnen.Add(Await Part005VerkoopTests.LijnAsync("KRAAN", 1, 30))
        Assert.Equal("", (Await facturen.BewaarAsync(c)).Fout)

        Dim lijst = Await facturen.ZoekAsync(naam, FactuurFilter.Alle, 100)
        Dim tegel = (Await facturen.OverzichtAsync()).OpenBedrag - voor
        ' A credit note shares its number with an invoice, and the automations' round (Part005BeheerTests) reads an
        ' invoice by its number alone, so the pair does not stay behind.
        Using db = Await StandIn.Database().OpenAsync()
            Await db.ExecuteAsync("DELETE FROM TALTENIX.invoice_line WHERE EXISTS (SELECT 1 FROM TALTENIX.invoice AS i WHERE i.id = invoice_line.invoice_id AND i.type = invoice_line.type AND i.relation_id = @klant);
DELETE FROM TALTENIX.invoice WHERE relation_id = @klant", New With {klant})
        End Using

        Dim open = Aggregate r In lijst Into Sum(r.Openstaand)
        Assert.Equal(121 - 36.3, open, 2)
        Assert.Equal(tegel, open, 2)
    End Function

End Class
