Imports Dapper
Imports PrivoNix.Data.Uren
Imports PrivoNix.Uren

''' <summary>Leave and holidays (VerlofView) against the SQL Server stand-in: the employee's own hours, only while in service.</summary>
Public Class Part004VerlofTests

    <Fact>
    Public Async Function FeestdagenMetDeEigenDagtaakEnAlleenInDienst() As Task
        Dim db = StandIn.Database("proef")
        Dim mw = 3000000 + Random.Shared.Next(1000000)
        Using c = Await db.OpenAsync()
            Await c.ExecuteAsync("INSERT INTO TALTENIX.employee (id, name, fl_active, uren_per_week, aantal_dagen, in_dienst, uit_dienst) VALUES (@mw, N'Deeltijds', 1, 38, 5, @van, @tot)",
                                 New With {mw, .van = New Date(2031, 6, 1), .tot = New Date(2031, 11, 30)})
        End Using
        Dim uren As New SqlUren(db)
        ' as VerlofView books the year's holidays for everyone
        Dim invoer As New AfwezigheidInvoer With {.Medewerkers = {mw}.ToList(), .Dagen = VoorstelBouwer.Feestdagen(2031).Keys.ToList(), .Looncode = 9, .OokFeestdagen = True}

        Dim r = Await uren.AfwezigheidAsync(invoer, False)

        Assert.Equal("", r.Fout)
        ' 38 h over 5 days; Whit Monday 2/6, 21/7, 15/8 and 11/11 fall in service, 1/11 is a Saturday
        Assert.Equal({(New Date(2031, 6, 2), 7.6), (New Date(2031, 7, 21), 7.6), (New Date(2031, 8, 15), 7.6), (New Date(2031, 11, 11), 7.6)},
                     r.Dagen.Where(Function(d) d.Geboekt).Select(Function(d) (d.Datum, d.Uren)))
        Assert.Equal({New Date(2031, 1, 1), New Date(2031, 4, 14), New Date(2031, 5, 1), New Date(2031, 5, 22), New Date(2031, 12, 25)},
                     r.Dagen.Where(Function(d) d.Reden = "niet in dienst").Select(Function(d) d.Datum))
        Using c = Await db.OpenAsync()
            Assert.Equal(30.4, Await c.ExecuteScalarAsync(Of Double)("SELECT SUM(CAST(hours AS float)) FROM TALTENIX.followup_labor_analytical WHERE employee_id = @mw", New With {mw}), 2)
        End Using
    End Function

End Class
