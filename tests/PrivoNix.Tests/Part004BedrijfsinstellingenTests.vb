Imports Dapper
Imports PrivoNix.Beheer
Imports PrivoNix.Data.Beheer

''' <summary>SqlBedrijfsinstellingen against the SQL Server stand-in: company settings save in both [system] rows.</summary>
Public Class Part004BedrijfsinstellingenTests

    <Fact>
    Public Async Function BedrijfsinstellingenBewarenInBeideSystemRijen() As Task
        ' The user name given here is what user_modif must show after the save.
        Dim db = StandIn.Database("admin")
        Dim instellingen As New SqlBedrijfsinstellingen(db)
        Dim voor = Await instellingen.LeesAsync()
        Dim straat = "Proefstraat " & Random.Shared.Next(1000000)
        ' The term is chosen to differ from the current one ("6" becomes "4", anything else "6"),
        ' so the save is visible.
        Dim termijn = If(voor("Systeem:payment_term") = "6", "4", "6")
        Await instellingen.BewaarAsync(New Dictionary(Of String, String) From {{"Bedrijf:street", straat}, {"Systeem:payment_term", termijn}})

        Dim na = Await instellingen.LeesAsync()
        ' The old values are saved back before the assertions, so a failing assertion leaves no
        ' test values behind.
        Await instellingen.BewaarAsync(New Dictionary(Of String, String) From {{"Bedrijf:street", voor("Bedrijf:street")}, {"Systeem:payment_term", voor("Systeem:payment_term")}})
        Assert.Equal(straat, na("Bedrijf:street"))
        Assert.Equal(termijn, na("Systeem:payment_term"))
        Using conn = Await db.OpenAsync()
            ' Both [system] rows, in TALTENIX and under the database's own schema prefix, must
            ' record the saving user.
            Assert.Equal("admin", Await conn.ExecuteScalarAsync(Of String)("SELECT TOP (1) user_modif FROM TALTENIX.[system]"))
            Assert.Equal("admin", Await conn.ExecuteScalarAsync(Of String)($"SELECT TOP (1) user_modif FROM {db.SchemaPrefix}[system]"))
        End Using
    End Function

    <Fact>
    Public Async Function BtwTariefDatVandaagEindigtStaatInDeKeuzelijst() As Task
        ' A rate for the own country that is saved to end today still holds all day today.
        Dim db = StandIn.Database("admin")
        Dim instellingen As New SqlBedrijfsinstellingen(db)
        Dim land As Integer
        Using conn = Await db.OpenAsync()
            ' The company's own country, with 1 where it is NULL.
            land = Await conn.ExecuteScalarAsync(Of Integer)($"SELECT TOP (1) ISNULL(country, 1) FROM {db.SchemaPrefix}[system]")
        End Using
        ' The rate runs from a year ago up to and including today.
        Dim id = Await instellingen.BewaarBtwTariefAsync(New BtwTariefFiche With {.Land = land, .Percentage = 17.25, .Van = Date.Today.AddYears(-1), .Tot = Date.Today})
        Dim codes = (Await instellingen.KeuzelijstenAsync())("BtwCode").Select(Function(k) k.Waarde).ToList()
        ' The rate is removed before the assertion, so it goes even when the assertion fails.
        Await instellingen.VerwijderBtwTariefAsync(id)
        Assert.Contains(id, codes)
    End Function

End Class
