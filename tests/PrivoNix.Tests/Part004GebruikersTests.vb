Imports Dapper
Imports PrivoNix.Aanmelding
Imports PrivoNix.Data.Aanmelding
Imports PrivoNix.Data.Gebruikers
Imports PrivoNix.Gebruikers

''' <summary>SqlGebruikers against the SQL Server stand-in; the sign-in reads what it writes.</summary>
Public Class Part004GebruikersTests

    <Fact>
    Public Async Function NieuweGebruikerMetRechtenKanAanmelden() As Task
        ' The users and the menu row are written through database "admin", while the sign-in
        ' further down opens StandIn.Database() with no name and still finds this login and its
        ' rights.
        Dim db = StandIn.Database("admin")
        Dim gebruikers As New SqlGebruikers(db)
        ' Random suffixes let repeated runs share one database without clashing on login or menu
        ' id. Menu ids start at 1000000, which keeps them apart from the fixed menus 10 and 11
        ' used below.
        Dim login = "proef" & Random.Shared.Next(1000000)
        Dim menu = 1000000 + Random.Shared.Next(1000000)
        Using conn = Await db.OpenAsync()
            Await conn.ExecuteAsync($"INSERT INTO {db.Sys}[menu] (id, descr_l1, mod_id) VALUES (@menu, N' Relaties ', 0)", New With {menu})
        End Using
        ' The description was inserted as ' Relaties ' with spaces around it, and SchermmenusAsync
        ' returns it trimmed.
        Assert.Equal("Relaties", Assert.Single(Await gebruikers.SchermmenusAsync(), Function(m) m.Id = menu).Naam)
        ' With an empty login this record is the group that the user joins below. Item1 is the new
        ' id and Item2 the error text, which is empty on success.
        Dim groep = Await gebruikers.NieuwAsync("", login & "-ploeg", "", True, 0)
        Assert.Equal("", groep.Item2)
        Await gebruikers.BewaarRechtenAsync(groep.Item1, {New Recht With {.MenuId = menu, .Scherm = 1, .Detail = 1}})

        Dim nieuw = Await gebruikers.NieuwAsync(login, "Jan Proef", "geheim", False, 0)
        Assert.Equal("", nieuw.Item2)
        ' MenuId 11 is sent with Scherm and Detail at 0, and it comes back neither from
        ' RechtenAsync nor in the sign-in's Rechten, so a right without levels is not kept.
        Await gebruikers.BewaarRechtenAsync(nieuw.Item1, {New Recht With {.MenuId = 10, .Scherm = 3, .Detail = 2}, New Recht With {.MenuId = 11}})
        Await gebruikers.BewaarLedenAsync(groep.Item1, {nieuw.Item1})

        Dim fiche = Await gebruikers.HaalAsync(nieuw.Item1)
        Assert.Equal(login, fiche.Login)
        Assert.True(fiche.Actief)
        Assert.Equal({login & "-ploeg"}, fiche.Groepen)
        Dim recht = Assert.Single(Await gebruikers.RechtenAsync(nieuw.Item1))
        Assert.Equal((10, 3, 2), (recht.MenuId, recht.Scherm, recht.Detail))

        Dim aanmelding = Await New SqlAanmelding(StandIn.Database()).AanmeldenAsync(login, "geheim")
        Assert.Equal("", aanmelding.Fout)
        Assert.False(aanmelding.Gebruiker.IsAdministrator)
        ' Level 3 reads as Toevoegen and 2 as Wijzigen. The menu right of level 1 reaches the user
        ' only through the group membership.
        Assert.Equal(Toegang.Toevoegen, aanmelding.Gebruiker.Rechten(10))
        Assert.Equal(Toegang.Wijzigen, aanmelding.Gebruiker.DetailRechten(10))
        Assert.Equal(Toegang.Lezen, aanmelding.Gebruiker.Rechten(menu))
        Assert.False(aanmelding.Gebruiker.Rechten.ContainsKey(11))

        ' The uniqueness check ignores case: the upper-cased login is refused with id 0, and the
        ' message quotes the name as it was sent.
        Dim dubbel = login.ToUpperInvariant()
        Assert.Equal((0, $"De loginnaam {dubbel} bestaat al."), Await gebruikers.NieuwAsync(dubbel, "Ander", "x", False, 0))
    End Function

End Class
