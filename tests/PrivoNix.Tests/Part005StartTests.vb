Imports PrivoNix.App

''' <summary>
''' The start of the program: the module registry, and the sign-in as the program does it (settings
''' with SQL sign-in, Diensten, SqlAanmelding) against the SQL Server stand-in (seed user admin / admin).
''' </summary>
Public Class Part005StartTests

    Private Shared Function StandInDiensten() As Diensten
        Dim poort = If(Environment.GetEnvironmentVariable("PRIVONIX_SQLPORT"), "14333")
        Return New Diensten(New Instellingen With {.Server = $"127.0.0.1,{poort}", .Database = "DEMO",
                                                   .WindowsAanmelding = False, .SqlGebruiker = "sa"})
    End Function

    <Fact>
    Public Sub ElkeModuleStaatInHetRegister()
        ' EigenTabelModule is made per own table (EigenTabelModule.Maak), not registered.
        Dim klassen = GetType(Modules).Assembly.GetTypes().
            Where(Function(t) t.IsClass AndAlso Not t.IsAbstract AndAlso GetType(IModule).IsAssignableFrom(t) AndAlso
                              t IsNot GetType(EigenTabelModule)).ToList()
        Dim geregistreerd = Modules.Alle.Select(Function(m) m.GetType()).ToList()
        Assert.Empty(klassen.Except(geregistreerd).Select(Function(t) t.Name))
        Assert.Equal(geregistreerd.Count, geregistreerd.Distinct().Count())
        Assert.Contains(Modules.Alle, Function(m) m.Sleutel = "Dashboards")
    End Sub

    <Fact>
    Public Async Function AanmeldenMetHetJuisteWachtwoord() As Task
        Dim d = StandInDiensten()
        Dim r = Await d.Aanmelding.AanmeldenAsync("admin", "admin")
        Assert.NotNull(r.Gebruiker)
        Assert.Equal("admin", r.Gebruiker.Login)
        ' Signed in, the menu holds the modules this user may see.
        d.Gebruiker = r.Gebruiker
        Dim menu = Modules.Alle.Where(Function(m) m.Zichtbaar(d)).Select(Function(m) m.Sleutel).ToList()
        Assert.Contains("Start", menu)
        Assert.Contains("Dashboards", menu)
    End Function

End Class
