Imports PrivoNix.Data.Documenten
Imports PrivoNix.Documenten

''' <summary>The cash book (SqlKasboek): an entry and the list of a period, whose last day counts in full.</summary>
Public Class Part004KasboekTests

    <Fact>
    Public Async Function OntvangstStaatInDeLijst() As Task
        Dim kas As New SqlKasboek(StandIn.Database("kassa"))
        Dim naam = "Klant " & Random.Shared.Next(1000000)
        Assert.Equal("", Await kas.VrijeIngaveAsync(New Kasboekrij With {.In = 25.5, .Naam = naam, .Opmerking = "contant"}))
        ' all periods (no dates) and today up to today
        For Each periode In {(CType(Nothing, Date?), CType(Nothing, Date?)), (CType(Date.Today, Date?), CType(Date.Today, Date?))}
            Dim rij = Assert.Single((Await kas.LijstAsync(periode.Item1, periode.Item2, False)).Where(Function(r) r.Naam = naam))
            Assert.Equal(25.5, rij.In)
        Next
        Assert.DoesNotContain(Await kas.LijstAsync(Nothing, Date.Today.AddDays(-1), False), Function(r) r.Naam = naam)
    End Function

End Class
