Imports Dapper
Imports PrivoNix.Data.Aankoop
Imports PrivoNix.Data.Voorraad
Imports PrivoNix.Voorraad

''' <summary>The order proposal (BestelvoorstelView) against the SQL Server stand-in: ticked rows made into purchase orders.</summary>
Public Class Part004BestelvoorstelTests

    ''' <summary>A supplier and an article with stock in a location of its own; the proposal's row of it, with nothing proposed.</summary>
    Private Shared Async Function RijAsync(beheer As SqlVoorraadbeheer) As Task(Of BestelvoorstelRij)
        ' One number serves as both the relation id and the material id, so the row sets ArtId and
        ' LeverancierId to the same value.
        Dim id = 6000000 + Random.Shared.Next(1000000)
        Using c = Await StandIn.Database().OpenAsync()
            Await c.ExecuteAsync("INSERT INTO TALTENIX.relation (id, name, ref_supp, tp_supplier, country) VALUES (@id, N'Groothandel Voorstel', @ref, 1, 1)", New With {id, .ref = $"L{id}"})
            Await c.ExecuteAsync("INSERT INTO TALTENIX.material (id, call_id, descr_l1, unit, costprice) VALUES (@id, @code, N'Moer', N'st', 0.2)", New With {id, .code = $"MOER{id}"})
        End Using
        Dim loc = Await beheer.LocatieBewaarAsync(New Locatie With {.Naam = $"Rek {id}"})
        ' BewegingAsync returns an empty string when the stock movement of 3 succeeds.
        Assert.Equal("", Await beheer.BewegingAsync(New VoorraadMutatie With {.ArtId = id, .LocatieId = loc.Id, .Plaats = "", .Aantal = 3}))
        ' The row is ticked but proposes 0, so any order must come from AantalTekst.
        Return New BestelvoorstelRij With {.ArtId = id, .LeverancierId = id, .LocatieId = loc.Id, .Voorraad = 3, .Voorstel = 0, .Kiezen = True}
    End Function

    <Fact>
    Public Async Function EenGetyptAantalMaaktEenBestelbon() As Task
        Dim db = StandIn.Database("proef")
        Dim beheer As New SqlVoorraadbeheer(db)
        Dim rij = Await RijAsync(beheer)
        ' The surrounding spaces must be ignored, so 25 is ordered.
        rij.AantalTekst = " 25 "

        Dim r = Await beheer.BestellenAsync({rij})

        Assert.Equal("", r.fout)
        ' Each entry of bestellingen starts with the order number, followed by a space.
        Dim bon = Await New SqlBestelbonnen(db).HaalAsync(Assert.Single(r.bestellingen).Split(" "c)(0))
        Assert.Equal(25.0, bon.Lijnen.Single(Function(l) l.ArtId = rij.ArtId).Besteld)
    End Function

    <Fact>
    Public Async Function ZonderVoorstelEnZonderAantalWordtNietsBesteld() As Task
        Dim beheer As New SqlVoorraadbeheer(StandIn.Database("proef"))
        Dim rij = Await RijAsync(beheer)
        ' With a proposal of 0 and a typed 0, nothing is ordered, and only the message explains
        ' why.
        rij.AantalTekst = "0"

        Dim r = Await beheer.BestellenAsync({rij})

        Assert.Empty(r.bestellingen)
        Assert.Equal("Er is niets om te bestellen (of de artikels hebben geen leverancier).", r.fout)
    End Function

End Class
