Imports Dapper
Imports PrivoNix.Data.Voorraad
Imports PrivoNix.Voorraad

''' <summary>SqlVoorraadbeheer against the SQL Server stand-in: locations, places and stock movements through the host's ERP.* procedures.</summary>
Public Class Part004VoorraadTests

    <Fact>
    Public Async Function VoorraadGeboektGeteldEnInDeHistoriek() As Task
        Dim db = StandIn.Database("proef")
        Dim art = 4000000 + Random.Shared.Next(1000000)
        Using conn = Await db.OpenAsync()
            Await conn.ExecuteAsync("INSERT INTO TALTENIX.material (id, call_id, descr_l1, unit, costprice) VALUES (@art, N'SCHR', N'Schroef', N'st', 2.5)", New With {art})
        End Using
        Dim beheer As New SqlVoorraadbeheer(db)
        Dim loc = Await beheer.LocatieBewaarAsync(New Locatie With {.Naam = "Magazijn " & art})
        Assert.Equal("", loc.Fout)
        Dim plaats = Await beheer.PlaatsBewaarAsync(New Plaats With {.LocatieId = loc.Id, .Naam = "A1"})
        Assert.Equal("", plaats.Fout)
        Dim pl = Assert.Single(Await beheer.PlaatsenBeheerAsync(loc.Id))
        Assert.Equal((plaats.Id, "A1"), (pl.Id, pl.Naam))

        Assert.Equal("", Await beheer.BewegingAsync(New VoorraadMutatie With {.ArtId = art, .LocatieId = loc.Id, .Plaats = "A1", .Aantal = 10, .Opmerking = "LB1"}))
        Assert.Equal("", Await beheer.BewegingAsync(New VoorraadMutatie With {.ArtId = art, .LocatieId = loc.Id, .Plaats = "A1", .Aantal = -3}))
        ' a count makes the counted quantity the stock of the place
        Assert.Equal("", Await beheer.TellingenAsync({New VoorraadTelling With {.ArtId = art, .LocatieId = loc.Id, .Plaats = "A1", .Geteld = 5, .Geboekt = 7}}))

        Dim rij = Assert.Single((Await beheer.FicheAsync(art, 1)).Locaties)
        Assert.Equal(("A1", 5.0, 2.5), (rij.Plaats, rij.Aantal, rij.Aankoopprijs))
        Dim historiek = Await beheer.HistoriekAsync(art, 1, 10)
        Assert.Equal({(0.0, 5.0, 11, ""), (-3.0, 7.0, 1, ""), (10.0, 10.0, 1, "LB1")}, historiek.Select(Function(h) (h.Aantal, h.Daarna, h.Bron, h.Document)))

        ' a location with stock stays
        Assert.StartsWith("Locatie nog in gebruik", Await beheer.LocatieVerwijderAsync(loc.Id))
    End Function

End Class
