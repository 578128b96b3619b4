Imports PrivoNix.Data.Documenten
Imports PrivoNix.Documenten

''' <summary>
''' An invoice's lines carried to a new delivery note (Factuur › Naar een leveringsbon…), through the calls
''' FactuurNaarDocument makes: the delivery note is invoiced already and is not offered for invoicing again.
''' </summary>
Public Class Part005VerkoopFactuurNaarLeveringsbonTests

    ''' <summary>
    ''' The invoice line is copied onto a new delivery note, then the invoice line is marked as
    ''' carried over to that bon; the test checks that this leaves the bon counted as invoiced on
    ''' both sides.
    ''' </summary>
    <Fact>
    Public Async Function EenLeveringsbonUitEenFactuurIsAlGefactureerd() As Task
        Dim db = StandIn.Database()
        Dim facturen As New SqlFacturen(db)
        Dim bonnen As New SqlLeveringsbonnen(db)
        Dim klant = Await Part005VerkoopTests.KlantAsync("Klant Na Factuur")
        Dim f = Await facturen.NieuwAsync(klant, FactuurSoort.Factuur)
        f.Lijnen.Add(Await Part005VerkoopTests.LijnAsync("BOILER", 1, 450))
        Dim factuur = (Await facturen.BewaarAsync(f)).Nummer
        ' The invoice is reloaded so the line has its stored Volgnr, which the call that marks
        ' lines as carried over takes; the Single filter skips text lines and picks the one
        ' article line.
        Dim lijn = (Await facturen.HaalAsync(factuur, FactuurSoort.Factuur)).Lijnen.Single(Function(l) Not l.IsTekstlijn)

        Dim bon = Await bonnen.NieuwAsync(klant)
        ' The bon line takes the invoice line's article, code, description, unit, price and VAT
        ' fields, with a quantity of 1.
        bon.Lijnen.Add(New DocumentLijn With {.ArtikelId = lijn.ArtikelId, .ArtikelType = 1, .Artikelcode = lijn.Artikelcode, .Omschrijving = lijn.Omschrijving,
                                              .Aantal = 1, .Eenheid = lijn.Eenheid, .Eenheidsprijs = lijn.Eenheidsprijs, .BtwCode = lijn.BtwCode, .BtwType = lijn.BtwType})
        Dim nummer = (Await bonnen.BewaarAsync(bon)).Nummer
        Await facturen.FactuurDoorgeboektAsync(factuur, FactuurSoort.Factuur, {lijn.Volgnr}, 2, nummer)

        Assert.True((Await bonnen.HaalAsync(nummer)).IsDoorgeboekt)
        Assert.True((Await facturen.HaalAsync(factuur, FactuurSoort.Factuur)).Lijnen.Single(Function(l) Not l.IsTekstlijn).IsDoorgeboekt)
        ' Invoicing the bon again makes no invoice and lists the bon among the skipped ones, so it
        ' cannot be billed a second time.
        Dim opnieuw = Await facturen.DoorboekenAsync({nummer}, 0)
        Assert.Empty(opnieuw.Facturen)
        Assert.NotEmpty(opnieuw.Overgeslagen)
    End Function

End Class
