Imports Dapper
Imports PrivoNix.Data.Beheer

''' <summary>Prijzen bijwerken (SqlArtikelLeveranciers.PrijzenBijwerkenAsync): a supplier's new catalogue prices reach his supplier
''' rows and the articles that follow him, with their sales prices (written through a bulk copy).</summary>
Public Class Part004PrijzenBijwerkenTests

    ''' <summary>A supplier with his catalogue article (gross 12, discount 10 %, cost 10.80) and a stock article that follows
    ''' him (cost 9, sales prices 18, 0 and 27), linked to it.</summary>
    Private Shared Async Function KlaarzettenAsync(db As PrivoNix.Data.TaltenixDatabase) As Task(Of Integer)
        Dim n = 6000000 + Random.Shared.Next(1000000)
        Using conn = Await db.OpenAsync()
            Await conn.ExecuteAsync("
INSERT INTO TALTENIX.relation (id, name, tp_supplier) VALUES (@n, N'Groothandel', 1);
INSERT INTO TALTENIX.catalog (id, call_id, descr_l1) VALUES (@n, N'GH', N'Prijslijst');
INSERT INTO TALTENIX.material (id, call_id, descr_l1, catalog_id, catalog_price, discount, costprice, supplier_id) VALUES (@n + 1, N'GH-1', N'Buis (catalogus)', @n, 12, 10, 10.8, @n);
INSERT INTO TALTENIX.material (id, call_id, descr_l1, catalog_id, catalog_price, discount, costprice, supplier_id, price_type, sales_price_1, sales_price_2, sales_price_3)
VALUES (@n + 2, N'BUIS', N'Buis', 0, 10, 10, 9, @n, 1, 18, 0, 27);
INSERT INTO TALTENIX.mat_supplier (mat_id, supplier_id, seq_nr, supp_mat_id, supp_ref, catalog_price, cost_price, discount) VALUES (@n + 2, @n, 1, @n + 1, N'GH-1', 10, 9, 10);", New With {n})
        End Using
        Return n
    End Function

    Private Shared Async Function PrijzenAsync(db As PrivoNix.Data.TaltenixDatabase, art As Integer) As Task(Of (Decimal, Decimal, Decimal, Decimal))
        Using conn = Await db.OpenAsync()
            Return Await conn.QuerySingleAsync(Of (Decimal, Decimal, Decimal, Decimal))(
                "SELECT costprice, sales_price_1, sales_price_2, sales_price_3 FROM TALTENIX.material WHERE id = @art", New With {art})
        End Using
    End Function

    ''' <summary>As the screen runs it: first the preview, which changes nothing, then the update.</summary>
    <Fact>
    Public Async Function DeArtikelsVolgenDeCatalogusMetHunMarge() As Task
        Dim db = StandIn.Database("prijzen")
        Dim n = Await KlaarzettenAsync(db)
        Dim prijzen As New SqlArtikelLeveranciers(db)
        Dim nakijken = Await prijzen.PrijzenBijwerkenAsync(n, n, True, False)
        Assert.False(nakijken.Uitgevoerd)
        Assert.Equal(10.8, Assert.Single(nakijken.Wijzigingen).NieuweKost)
        Assert.Equal((9D, 18D, 0D, 27D), Await PrijzenAsync(db, n + 2))

        Dim res = Await prijzen.PrijzenBijwerkenAsync(n, n, True, True)
        Assert.True(res.Uitgevoerd)
        Assert.Equal(1, res.Leveranciersprijzen)
        Dim w = Assert.Single(res.Wijzigingen)
        Assert.Equal((n + 2, 9.0, 10.8, 18.0, 21.6), (w.ArtikelId, w.OudeKost, w.NieuweKost, w.OudeVerkoop, w.NieuweVerkoop))
        ' every sales price keeps its ratio to the cost; a zero one stays zero
        Assert.Equal((10.8D, 21.6D, 0D, 32.4D), Await PrijzenAsync(db, n + 2))
    End Function

End Class
