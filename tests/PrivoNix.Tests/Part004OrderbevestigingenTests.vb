Imports Dapper
Imports PrivoNix.Data.Documenten

''' <summary>SqlOrderbevestigingen against the SQL Server stand-in.</summary>
Public Class Part004OrderbevestigingenTests

    ''' <summary>Two lines of one order for the same article share the free stock: together they reserve no more than is free.</summary>
    <Fact>
    Public Async Function EnkelVrijReserveertSamenNietMeerDanVrij() As Task
        Dim db = StandIn.Database()
        ' Article ids from 5000000 upward keep clear of existing articles.
        Dim art = 5000000 + Random.Shared.Next(1000000)
        Dim nummer = "OBR" & art
        Using conn = Await db.OpenAsync()
            ' Six pieces are on stock at location 1, and two lines ask 5 each, so 10 are asked
            ' against 6 free.
            Await conn.ExecuteAsync("
INSERT INTO TALTENIX.material (id, call_id, descr_l1, unit) VALUES (@art, N'BOUT', N'Bout', N'st');
INSERT INTO TALTENIX.stock_location (art_id, art_type, location_id, position, qty_on_stock, fl_default) VALUES (@art, 1, 1, N'A1', 6, 1);
INSERT INTO TALTENIX.order_customer (id, relation_id) VALUES (@nummer, 0);
INSERT INTO TALTENIX.order_line_customer (invoice_id, seq_nr, art_id, art_type, call_id, quantity, qty_delivered) VALUES (@nummer, 1, @art, 1, N'BOUT', 5, 0);
INSERT INTO TALTENIX.order_line_customer (invoice_id, seq_nr, art_id, art_type, call_id, quantity, qty_delivered) VALUES (@nummer, 2, @art, 1, N'BOUT', 5, 0);", New With {art, nummer})
        End Using

        ' enkelVrij True reserves only from free stock. Item3 is the error text, empty on success.
        Dim resultaat = Await New SqlOrderbevestigingen(db).ReserverenAsync(nummer, enkelVrij:=True)
        Assert.Equal("", resultaat.Item3)

        Using conn = Await db.OpenAsync()
            ' The sum over every reservation of the article is 6, not 10, so the second line saw
            ' the stock already taken by the first.
            Dim gereserveerd = Await conn.ExecuteScalarAsync(Of Double)("SELECT SUM(qty_reserved) FROM TALTENIX.stock_reservation WHERE art_id = @art AND art_type = 1", New With {art})
            Assert.Equal(6.0, gereserveerd)
        End Using
    End Function

End Class
