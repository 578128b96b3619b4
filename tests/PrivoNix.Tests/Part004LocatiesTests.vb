Imports PrivoNix.Data.Voorraad
Imports PrivoNix.Voorraad

''' <summary>Locations as LocatiesView saves them against the SQL Server stand-in: the full save with its flags.</summary>
Public Class Part004LocatiesTests

    <Fact>
    Public Async Function EenStandaardlocatieHoudtHaarVlaggenEnIsDeEnige() As Task
        ' All locations live in the shared database "proef", so the random n keeps names unique
        ' between runs.
        Dim beheer As New SqlVoorraadbeheer(StandIn.Database("proef"))
        Dim n = Random.Shared.Next(1000000)
        Dim depot = Await beheer.LocatieBewaarAsync(New Locatie With {.Naam = $"Depot {n}", .IsStandaard = True, .ZonderMinimum = True})
        Assert.Equal("", depot.Fout)
        ' The van is saved as standard as well. After this save the depot is no longer standard,
        ' because only one location stays standard.
        Dim wagen = Await beheer.LocatieBewaarAsync(New Locatie With {.Naam = $"Bestelwagen {n}", .IsStandaard = True, .IsVoorkeur = True, .IsVoertuig = True})
        Assert.Equal("", wagen.Fout)
        ' renamed by its id: the same location, with the flags sent
        Assert.Equal((depot.Id, ""), Await beheer.LocatieBewaarAsync(New Locatie With {.Id = depot.Id, .Naam = $"Depot Noord {n}", .ZonderMinimum = True}))

        ' The resave by id sent IsStandaard False and left IsVoorkeur and IsVoertuig unset, so the
        ' stored flags are exactly the ones sent and are not merged with the earlier values.
        Dim alle = Await beheer.LocatiesAsync()
        Dim d = alle.Single(Function(l) l.Id = depot.Id), w = alle.Single(Function(l) l.Id = wagen.Id)
        Assert.Equal(($"Depot Noord {n}", False, False, False, True), (d.Naam, d.IsStandaard, d.IsVoorkeur, d.IsVoertuig, d.ZonderMinimum))
        Assert.Equal((True, True, True, False), (w.IsStandaard, w.IsVoorkeur, w.IsVoertuig, w.ZonderMinimum))
        ' Across the whole table exactly one location is standard, and it is the van saved last.
        Assert.Equal(wagen.Id, alle.Single(Function(l) l.IsStandaard).Id)
        Assert.DoesNotContain(alle, Function(l) l.Naam = $"Depot {n}")
    End Function

    <Fact>
    Public Async Function EenTweedeLocatieMetDezelfdeNaamWordtGeweigerd() As Task
        Dim beheer As New SqlVoorraadbeheer(StandIn.Database("proef"))
        Dim naam = $"Loods {Random.Shared.Next(1000000)}"
        Assert.Equal("", (Await beheer.LocatieBewaarAsync(New Locatie With {.Naam = naam})).Fout)
        ' trimmed and case ignored
        Dim r = Await beheer.LocatieBewaarAsync(New Locatie With {.Naam = "  " & naam.ToUpper() & " "})
        ' The duplicate check trims the name and ignores case. The result is id 0, and the message
        ' quotes the trimmed name in the case it was sent.
        Assert.Equal((0, $"Er is al een locatie '{naam.ToUpper()}'."), r)
        ' Only the first save stored a row for this name.
        Assert.Single((Await beheer.LocatiesAsync()).Where(Function(l) l.Naam.Equals(naam, StringComparison.OrdinalIgnoreCase)))
    End Function

End Class
