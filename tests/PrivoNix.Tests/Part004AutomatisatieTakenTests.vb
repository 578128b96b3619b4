Imports Dapper
Imports PrivoNix.Automatisatie
Imports PrivoNix.Data.Automatisatie

''' <summary>
''' The tasks automations make: one place, the TALTENIX ticket, which is what Mijn taken lists for the
''' employee and what Gedaan closes.
''' </summary>
Public Class Part004AutomatisatieTakenTests

    <Fact>
    Public Async Function DeTaakVanEenAutomatisatieStaatBijMijnTakenTotZeGedaanIs() As Task
        Dim db = StandIn.Database()
        Dim auto As New SqlAutomatisatie(db)
        Dim regel = $"Testregel {Random.Shared.Next(1000000)}"
        Await auto.TaakMakenAsync(New ErpTaak With {.Voor = "admin", .Tekst = "Offerte opvolgen", .Soort = "offerte", .DocumentId = "O23", .Regel = regel})
        Dim taak As ErpTaak = Nothing
        Try
            taak = Assert.Single(Await auto.TakenAsync("admin"), Function(t) t.Regel = regel)
            Assert.Equal(("Offerte opvolgen", "offerte", "O23"), (taak.Tekst, taak.Soort, taak.DocumentId))
            ' Not in another user's list, but in everyone's.
            Assert.DoesNotContain(Await auto.TakenAsync("niemand"), Function(t) t.Regel = regel)
            Assert.Contains(Await auto.TakenAsync(""), Function(t) t.Regel = regel)

            Await auto.TaakGedaanAsync(taak.Id, "admin")
            Assert.DoesNotContain(Await auto.TakenAsync("admin"), Function(t) t.Regel = regel)
        Finally
            Using c = db.OpenAsync().GetAwaiter().GetResult()
                c.Execute("DELETE FROM TALTENIX.ticket WHERE user_crea = N'Automatisatie' AND id = @id", New With {.id = CStr(If(taak?.Id, -1))})
            End Using
        End Try
    End Function

End Class
