Imports Dapper
Imports PrivoNix.Data.Projecten
Imports PrivoNix.Projecten

''' <summary>SqlOnderaanneming against the SQL Server stand-in: a subcontractor's claims on a project.</summary>
Public Class Part004OnderaannemingTests

    <Fact>
    Public Async Function VorderingBewaardEnGetotaliseerd() As Task
        Dim db = StandIn.Database("proef")
        ' Ids from 1000000 upward. The project and order ids reuse the same number, so the rows of
        ' one run belong together.
        Dim rel = 1000000 + Random.Shared.Next(1000000)
        Dim project = "OA" & rel, bon = "B" & rel
        Using conn = Await db.OpenAsync()
            ' A relation, a project, and an order of that relation on the project with two cost
            ' lines: 10 m2 at 50 and 2 pieces at 100.
            Await conn.ExecuteAsync("
INSERT INTO TALTENIX.relation (id, name) VALUES (@rel, N'Dakwerken Proef');
INSERT INTO TALTENIX.project (id, descr, relation_id) VALUES (@project, N'Nieuwbouw', 0);
INSERT INTO TALTENIX.[order] (id, project_id, relation_id, [date], ref, total_price) VALUES (@bon, @project, @rel, '2024-03-01', N'Dak', 1000);
INSERT INTO TALTENIX.order_line (invoice_id, seq_nr, descr, unit, quantity, costprice) VALUES (@bon, 1, N'Leien', N'm2', 10, 50), (@bon, 2, N'Goten', N'st', 2, 100);",
                New With {rel, project, bon})
        End Using
        Dim oa As New SqlOnderaanneming(db)
        ' The relation that has an order on the project is offered as a candidate.
        Assert.Contains((rel, "Dakwerken Proef"), Await oa.KandidatenAsync(project))
        Assert.Equal("", Await oa.NieuwDossierAsync(project, rel))
        ' A second dossier for the same project and relation is refused.
        Assert.Equal("Deze onderaannemer heeft al een dossier op dit project.", Await oa.NieuwDossierAsync(project, rel))
        ' AftrekBasis 5 is the percentage that the total below deducts from the base work.
        Assert.Equal("", Await oa.BewaarDossierAsync(New OnderaannemingDossier With {.ProjectId = project, .RelatieId = rel, .AftrekBasis = 5}))
        ' A claim is refused with number 0 until an order is linked.
        Assert.Equal((0, "Koppel eerst een bestelbon van deze onderaannemer als basis, meerwerk of extra."), Await oa.NieuweVorderingAsync(project, rel))
        Assert.Equal("", Await oa.KoppelBestelbonAsync(project, rel, bon, WerkSoort.Basis))

        ' Claims are numbered per dossier, starting at 1.
        Assert.Equal((1, ""), Await oa.NieuweVorderingAsync(project, rel))
        Dim v = Await oa.VorderingAsync(project, rel, 1)
        ' The claim's lines follow the order lines in sequence.
        Assert.Equal({"Leien", "Goten"}, v.Lijnen.Select(Function(l) l.Omschrijving))
        v.Lijnen(0).Uitgevoerd = 4
        v.Lijnen(1).Uitgevoerd = 1
        Assert.Equal("", Await oa.BewaarVorderingAsync(v))

        ' (4 × 50 + 1 × 100) − 5 % aftrek op de basis
        Dim dossier = Assert.Single(Await oa.DossiersAsync(project))
        Assert.Equal(bon, Assert.Single(dossier.Bestelbonnen).Nummer)
        Assert.Equal(285.0, Assert.Single(dossier.Vorderingen).Totaal)

        ' Making claim 2 takes the quantities done in claim 1 as Vorig and starts its period the
        ' day after claim 1 ended.
        Assert.Equal((2, ""), Await oa.NieuweVorderingAsync(project, rel))
        Dim tweede = Await oa.VorderingAsync(project, rel, 2)
        Assert.Equal({4.0, 1.0}, tweede.Lijnen.Select(Function(l) l.Vorig))
        Assert.Equal(v.Tot.Value.AddDays(1), tweede.Van.Value)
        ' Once claim 2 exists, claim 1 is closed and can no longer be saved.
        Assert.Equal("Vordering 1 is afgesloten: enkel de laatste kan je wijzigen.", Await oa.BewaarVorderingAsync(v))
    End Function

End Class
