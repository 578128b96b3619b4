Imports Dapper
Imports PrivoNix.Data.Uren
Imports PrivoNix.Uren

''' <summary>SqlUren against the SQL Server stand-in: hours in followup_labor_analytical.</summary>
Public Class Part004UrenTests

    <Fact>
    Public Async Function WeekUrenBewaardEnTeruggelezenOverlapGeweigerd() As Task
        ' The employee id is random in 1000000–1999999, so the week read below holds only this
        ' test's lines.
        Dim db = StandIn.Database("proef")
        Dim mw = 1000000 + Random.Shared.Next(1000000)
        Using conn = Await db.OpenAsync()
            ' grossWage 20 with addition 50 gives a cost of 20 × 1.5 = 30 per hour. salesPrice 45
            ' is the sale price per hour.
            Await conn.ExecuteAsync("INSERT INTO TALTENIX.employee (id, name, fl_active, grossWage, addition, salesPrice) VALUES (@mw, N'Proef', 1, 20, 50, 45)", New With {mw})
        End Using
        Dim uren As New SqlUren(db)
        Dim maandag = New Date(2024, 3, 4)
        ' Monday to Friday, 8:00–16:30 with a 0.5 hour pause each day: 8 hours a day, 40 for the
        ' week.
        For d = 0 To 4
            Dim r = Await uren.BewaarAsync(New UrenLijn With {.MedewerkerId = mw, .Datum = maandag.AddDays(d), .Van1 = TimeSpan.FromHours(8), .Tot1 = TimeSpan.FromHours(16.5),
                                                              .Pauze = 0.5, .Factureren = True, .Omschrijving = "Werf"})
            Assert.Equal("", r.Fout)
            ' volgnr is 1 on every day because each line is the first on its own date.
            Assert.Equal(1, r.volgnr)
        Next

        ' A Thursday is passed in, and the week is expected to start on the Monday before it.
        Dim week = Await uren.WeekAsync(mw, maandag.AddDays(3))
        Assert.Equal(maandag, week.Maandag)
        Assert.Equal(5, week.Lijnen.Count)
        Dim eerste = week.Lijnen(0)
        Assert.Equal((maandag, 8.0, 0.5, TimeSpan.FromHours(8)), (eerste.Datum, eerste.Uren, eerste.Pauze, eerste.Van1.Value))
        ' kost = 20 × (1 + 50%), verkoop = 45 per uur
        Assert.Equal((30.0, 240.0, 45.0, 360.0), (eerste.Kostprijs, eerste.TotaalKost, eerste.Verkoopprijs, eerste.TotaalVerkoop))
        Assert.Equal(40.0, week.Lijnen.Sum(Function(l) l.Uren))

        ' 16:00–18:00 overlaps Monday's 8:00–16:30. It is refused with volgnr 0 and, as the final
        ' count shows, nothing is stored.
        Dim overlap = Await uren.BewaarAsync(New UrenLijn With {.MedewerkerId = mw, .Datum = maandag, .Van1 = TimeSpan.FromHours(16), .Tot1 = TimeSpan.FromHours(18)})
        Assert.Equal(0, overlap.volgnr)
        Assert.StartsWith("Overlapt met 08:00–16:30", overlap.Fout)
        Assert.Equal(5, (Await uren.WeekAsync(mw, maandag)).Lijnen.Count)
    End Function

End Class
