Imports Dapper
Imports PrivoNix.Data.Voorraad
Imports PrivoNix.Voorraad
Imports PrivoNix.Data.Documenten
Imports PrivoNix.Documenten

''' <summary>SqlVoorraadbeheer against the SQL Server stand-in: locations, places and stock movements through the host's ERP.* procedures.</summary>
Public Class Part004VoorraadTests

    <Fact>
    Public Async Function VoorraadGeboektGeteldEnInDeHistoriek() As Task
        Dim db = StandIn.Database("proef")
        ' The article id is random in 4000000–4999999. costprice 2.5 comes back as the place's
        ' Aankoopprijs.
        Dim art = 4000000 + Random.Shared.Next(1000000)
        Using conn = Await db.OpenAsync()
            Await conn.ExecuteAsync("INSERT INTO TALTENIX.material (id, call_id, descr_l1, unit, costprice) VALUES (@art, N'SCHR', N'Schroef', N'st', 2.5)", New With {art})
        End Using
        Dim beheer As New SqlVoorraadbeheer(db)
        ' The location name includes the article id, so each run makes its own location. An empty
        ' Fout means it was saved.
        Dim loc = Await beheer.LocatieBewaarAsync(New Locatie With {.Naam = "Magazijn " & art})
        Assert.Equal("", loc.Fout)
        Dim plaats = Await beheer.PlaatsBewaarAsync(New Plaats With {.LocatieId = loc.Id, .Naam = "A1"})
        Assert.Equal("", plaats.Fout)
        ' The new location holds only the place just added.
        Dim pl = Assert.Single(Await beheer.PlaatsenBeheerAsync(loc.Id))
        Assert.Equal((plaats.Id, "A1"), (pl.Id, pl.Naam))

        ' +10 and then -3 leave 7 booked on A1. Opmerking "LB1" comes back as the movement's
        ' Document in the history.
        Assert.Equal("", Await beheer.BewegingAsync(New VoorraadMutatie With {.ArtId = art, .LocatieId = loc.Id, .Plaats = "A1", .Aantal = 10, .Opmerking = "LB1"}))
        Assert.Equal("", Await beheer.BewegingAsync(New VoorraadMutatie With {.ArtId = art, .LocatieId = loc.Id, .Plaats = "A1", .Aantal = -3}))
        ' a count makes the counted quantity the stock of the place
        Assert.Equal("", Await beheer.TellingenAsync({New VoorraadTelling With {.ArtId = art, .LocatieId = loc.Id, .Plaats = "A1", .Geteld = 5, .Geboekt = 7}}))

        ' After the count, place A1 holds the counted 5, not the booked 7.
        Dim rij = Assert.Single((Await beheer.FicheAsync(art, 1)).Locaties)
        Assert.Equal(("A1", 5.0, 2.5), (rij.Plaats, rij.Aantal, rij.Aankoopprijs))
        Dim historiek = Await beheer.HistoriekAsync(art, 1, 10)
        ' The history is listed newest first. The count appears as a row with Aantal 0, stock 5
        ' afterwards and Bron 11. Then come -3 (stock 7) and +10 (stock 10), both with Bron 1.
        Assert.Equal({(0.0, 5.0, 11, ""), (-3.0, 7.0, 1, ""), (10.0, 10.0, 1, "LB1")}, historiek.Select(Function(h) (h.Aantal, h.Daarna, h.Bron, h.Document)))

        ' a location with stock stays
        Assert.StartsWith("Locatie nog in gebruik", Await beheer.LocatieVerwijderAsync(loc.Id))
    End Function

    ''' <summary>An invoice line whose article is changed after booking: the old article is booked back, the new one out.</summary>
    <Fact>
    Public Async Function FactuurlijnMetAnderArtikelBoektHetOudeTerug() As Task
        ' The article ids are consecutive and random in 6000000–6999999. The invoice id "FV" + oud
        ' is unique per run.
        Dim db = StandIn.Database()
        Dim oud = 6000000 + Random.Shared.Next(1000000), nieuw = oud + 1
        Dim nummer = "FV" & oud
        Using conn = Await db.OpenAsync()
            ' Both articles have 10 in stock on place A1 of location 1. The invoice line takes 2
            ' of the old article.
            Await conn.ExecuteAsync("
INSERT INTO TALTENIX.material (id, call_id, descr_l1, unit) VALUES (@oud, N'OUD', N'Oud', N'st'), (@nieuw, N'NIEUW', N'Nieuw', N'st');
INSERT INTO TALTENIX.stock_location (art_id, art_type, location_id, position, qty_on_stock, fl_default) VALUES (@oud, 1, 1, N'A1', 10, 1), (@nieuw, 1, 1, N'A1', 10, 1);
INSERT INTO TALTENIX.invoice (id, type, relation_id) VALUES (@nummer, 1, 0);
INSERT INTO TALTENIX.invoice_line (invoice_id, type, seq_nr, art_id, art_type, quantity) VALUES (@nummer, 1, 1, @oud, 1, 2);", New With {oud, nieuw, nummer})
        End Using
        Dim voorraad As New SqlVoorraad(db)
        ' The first booking reports one line booked and no error.
        Assert.Equal((1, ""), Await voorraad.FactuurVoorraadAsync(nummer, FactuurSoort.Factuur, True))

        Using conn = Await db.OpenAsync()
            ' The article is changed directly in the table, after the line was already booked.
            Await conn.ExecuteAsync("UPDATE TALTENIX.invoice_line SET art_id = @nieuw WHERE invoice_id = @nummer AND type = 1 AND seq_nr = 1", New With {nieuw, nummer})
        End Using
        ' Booking the same invoice again is expected to book 2 of the old article back and 2 of
        ' the new one out.
        Assert.Equal("", (Await voorraad.FactuurVoorraadAsync(nummer, FactuurSoort.Factuur, True)).Item2)

        Using conn = Await db.OpenAsync()
            ' Per article, stock_history sums to the net effect on this invoice: the old article
            ' -2 + 2 = 0, the new one -2.
            Dim geboekt = Await conn.QueryAsync(Of (Integer, Double))("SELECT art_id, SUM(quantity) FROM TALTENIX.stock_history WHERE document_id = @nummer GROUP BY art_id ORDER BY art_id", New With {nummer})
            Assert.Equal({(oud, 0.0), (nieuw, -2.0)}, geboekt)
        End Using
    End Function

End Class
