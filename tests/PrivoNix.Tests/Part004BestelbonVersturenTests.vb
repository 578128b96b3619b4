Imports Dapper
Imports PrivoNix.Afdrukken
Imports PrivoNix.Data.Afdrukken

''' <summary>Versturen of a purchase order: the proposal BestelbonView asks for is read from TALTENIX.[order].</summary>
Public Class Part004BestelbonVersturenTests

    <Fact>
    Public Async Function HetVoorstelVanEenBestelbonKomtUitDeBestelbon() As Task
        Dim db = StandIn.Database()
        Dim rel = 3200000 + Random.Shared.Next(100000), bon = "B" & rel
        Using c = Await db.OpenAsync()
            Await c.ExecuteAsync("
INSERT INTO TALTENIX.relation (id, name, email, tp_supplier) VALUES (@rel, N'Groothandel 32', N'bestel@groothandel32.test', 1);
INSERT INTO TALTENIX.[order] (id, relation_id, name, [date], language, total_price) VALUES (@bon, @rel, N'Groothandel 32', GETDATE(), 1, 150);",
                New With {rel, bon})
        End Using
        Try
            Dim bericht = Await New SqlVersturen(db).VoorstelAsync(DocumentSoort.Bestelbon, bon)
            Assert.NotNull(bericht)
            Assert.Equal("bestel@groothandel32.test", bericht.Aan)
            Assert.Contains(bon, bericht.Bestandsnaam)
        Finally
            Using c = db.OpenAsync().GetAwaiter().GetResult()
                c.Execute("DELETE FROM TALTENIX.[order] WHERE id = @bon; DELETE FROM TALTENIX.relation WHERE id = @rel", New With {rel, bon})
            End Using
        End Try
    End Function

End Class
