Imports Dapper
Imports PrivoNix.App
Imports PrivoNix.Automatisatie
Imports PrivoNix.Documenten
Imports PrivoNix.Eigen

''' <summary>
''' Administration and the command-line jobs against the SQL Server stand-in, through the code the jobs and
''' screens run: one automation round (--automatisaties), an own table that gets a row and a menu entry, and the
''' selection of the automatic payment reminders (--aanmaningen --proef). Each test makes its own rows.
''' </summary>
Public Class Part005BeheerTests

    ''' <summary>An id for a row a test writes itself, in a range of its own so tests running side by side do not meet.</summary>
    Private Shared Function NieuwId() As Integer
        Return 16000000 + Random.Shared.Next(1000000)
    End Function

    Friend Shared Async Function DienstenAsync() As Task(Of Diensten)
        Dim poort = If(Environment.GetEnvironmentVariable("PRIVONIX_SQLPORT"), "14333")
        Dim d As New Diensten(New Instellingen With {.Server = $"127.0.0.1,{poort}", .Database = "DEMO",
                                                    .WindowsAanmelding = False, .SqlGebruiker = "sa"})
        d.Gebruiker = (Await d.Aanmelding.AanmeldenAsync("admin", "admin")).Gebruiker
        Return d
    End Function

    ''' <summary>A customer with one open invoice that fell due <paramref name="dagenTeLaat"/> days ago.</summary>
    Private Shared Async Function KlantMetFactuurAsync(email As String, bedrag As Double, dagenTeLaat As Integer,
                                                       Optional niveau As Integer = 0) As Task(Of (Relatie As Integer, Factuur As String))
        Dim id = NieuwId(), nummer = $"0T16{id}"
        Using c = Await StandIn.Database().OpenAsync()
            Await c.ExecuteAsync("INSERT INTO TALTENIX.relation (id, name, email) VALUES (@id, @naam, @email)",
                                 New With {id, .naam = $"Klant {id}", email})
            Await c.ExecuteAsync("INSERT INTO TALTENIX.invoice (id, type, relation_id, name, [date], date_expiration, total_price, total_paid, fl_paid, fl_printoverdue, count_reminders_sent, print_date, language)
VALUES (@nummer, 1, @id, @naam, @datum, @vervaldag, @bedrag, 0, 0, 1, @niveau, @aangemaand, 1)",
                                 New With {nummer, id, .naam = $"Klant {id}", .datum = Date.Today.AddDays(-dagenTeLaat - 30),
                                           .vervaldag = Date.Today.AddDays(-dagenTeLaat), bedrag, niveau,
                                           .aangemaand = If(niveau > 0, CType(Date.Today.AddDays(-dagenTeLaat), Date?), Nothing)})
        End Using
        Return (id, nummer)
    End Function

    Private Shared Async Function RuimOpAsync(ParamArray klanten As (Relatie As Integer, Factuur As String)()) As Task
        Using c = Await StandIn.Database().OpenAsync()
            For Each k In klanten
                Await c.ExecuteAsync("DELETE FROM TALTENIX.invoice WHERE id = @Factuur AND type = 1", New With {k.Factuur})
                Await c.ExecuteAsync("DELETE FROM TALTENIX.relation WHERE id = @Relatie", New With {k.Relatie})
            Next
        End Using
    End Function

    Private Shared Async Function TicketsAsync(voor As String, relatie As Integer) As Task(Of Integer)
        Using c = Await StandIn.Database().OpenAsync()
            Return Await c.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM TALTENIX.ticket WHERE resource_1 = @voor AND relation_id = @relatie",
                                                          New With {voor, relatie})
        End Using
    End Function

    <Fact>
    Public Async Function EenRondeVoertDeTijdregelUitEnMaaktDeTaak() As Task
        Dim d = Await DienstenAsync()
        Dim factuur = Await KlantMetFactuurAsync("", 100, 0)
        ' Invoices and credit notes are numbered per type: a credit note of another customer with the same number,
        ' due the same day, is no invoice and does not stop the round.
        Using c = Await StandIn.Database().OpenAsync()
            Await c.ExecuteAsync("INSERT INTO TALTENIX.invoice (id, type, relation_id, [date], date_expiration, total_price, fl_paid) VALUES (@Factuur, 2, @ander, @vandaag, @vandaag, 50, 0)",
                                 New With {factuur.Factuur, .ander = factuur.Relatie + 1, .vandaag = Date.Today})
        End Using
        Dim voor = $"t16-{factuur.Relatie}"
        Dim regel As New AutoRegel With {
            .Naam = $"Test vervaldag {factuur.Relatie}", .Actief = True, .Proef = False, .Trigger = "tijd", .Soort = "factuur",
            .Datum = "vervaldag", .Dagen = 0, .Sinds = Date.Today,
            .Acties = New List(Of AutoActie) From {New AutoActie With {.Soort = "taak", .Aan = voor, .Tekst = "Factuur vervalt vandaag"}}}
        regel.Id = Await d.Automatisatie.BewaarRegelAsync(regel)
        Try
            Dim ronde = Await Automatisaties.RondeAsync(d)
            Assert.Contains("actie(s) uitgevoerd", ronde.Melding)
            ' The task is a TALTENIX ticket for that employee, linked to the invoice's customer.
            Assert.Equal(1, Await TicketsAsync(voor, factuur.Relatie))
            ' The same due date is handled once per rule: a second round makes no second task.
            Await Automatisaties.RondeAsync(d)
            Assert.Equal(1, Await TicketsAsync(voor, factuur.Relatie))
        Finally
            d.Automatisatie.VerwijderRegelAsync(regel.Id).GetAwaiter().GetResult()
            RuimOpAsync(factuur).GetAwaiter().GetResult()
            Using c = StandIn.Database().OpenAsync().GetAwaiter().GetResult()
                c.Execute("DELETE FROM TALTENIX.invoice WHERE id = @Factuur AND type = 2", New With {factuur.Factuur})
                c.Execute("DELETE FROM TALTENIX.ticket WHERE resource_1 = @voor", New With {voor})
            End Using
        End Try
    End Function

    <Fact>
    Public Async Function EenEigenTabelKrijgtEenRijEnStaatInHetMenu() As Task
        Dim d = Await DienstenAsync()
        Dim naam = $"Testsleutels {NieuwId()}"
        Dim tabel = Await d.EigenTabellen.BewaarTabelAsync(New EigenTabel With {
            .Naam = naam, .Enkelvoud = "Testsleutel", .Groep = "EIGEN", .InMenu = True, .Actief = True,
            .Velden = New List(Of EigenVeld) From {New EigenVeld With {.Label = "Nummer", .Verplicht = True}}})
        Try
            Dim veld = Assert.Single(tabel.Velden)
            Dim rij As New EigenRij With {.TabelId = tabel.Id}
            rij.Waarden(veld.Sleutel) = "S-17"
            Dim rijId = Await d.EigenTabellen.BewaarRijAsync(rij)
            Dim rijen = Await d.EigenTabellen.RijenAsync(tabel.Id)
            Assert.Equal("S-17", Assert.Single(rijen, Function(r) r.Id = rijId).Waarden(veld.Sleutel))

            Dim menu = EigenTabelModule.Maak(Await d.EigenTabellen.TabellenAsync(), Modules.Alle)
            Dim eigen = Assert.Single(menu, Function(m) m.Sleutel = "eigen:" & tabel.Sleutel)
            Assert.Equal(naam, eigen.Titel)
            Assert.True(eigen.Zichtbaar(d))
        Finally
            d.EigenTabellen.VerwijderTabelAsync(tabel.Id).GetAwaiter().GetResult()
        End Try
    End Function

    <Fact>
    Public Async Function DeProefKiestDeKlantenDieAanDeBeurtZijn() As Task
        Dim d = Await DienstenAsync()
        Dim aanDeBeurt = Await KlantMetFactuurAsync("boekhouding@klant.example", 1210, 70)
        Dim zonderAdres = Await KlantMetFactuurAsync("", 500, 70)
        Dim teKlein = Await KlantMetFactuurAsync("klein@klant.example", 10, 70)
        Dim nogTeVroeg = Await KlantMetFactuurAsync("vroeg@klant.example", 800, 5)
        Dim derdeNiveau = Await KlantMetFactuurAsync("derde@klant.example", 900, 200, niveau:=2)
        Try
            Dim run = Await Aanmanen.VoerUitAsync(d, New AanmaningAutomatisch With {.Aan = True, .MaxPerRun = 100000}, True)
            Dim verstuurd = run.Verstuurd.Select(Function(v) v.Item1.RelatieId).ToList()
            Dim manueel = run.Manueel.ToDictionary(Function(m) m.Item1.RelatieId, Function(m) m.Item2)

            Assert.Equal("boekhouding@klant.example", Assert.Single(run.Verstuurd, Function(v) v.Item1.RelatieId = aanDeBeurt.Relatie).Item2)
            Assert.Equal("geen e-mailadres", manueel(zonderAdres.Relatie))
            Assert.StartsWith("niveau 3: manueel", manueel(derdeNiveau.Relatie))
            For Each overgeslagen In {teKlein.Relatie, nogTeVroeg.Relatie, zonderAdres.Relatie, derdeNiveau.Relatie}
                Assert.DoesNotContain(overgeslagen, verstuurd)
            Next
            Assert.False(manueel.ContainsKey(teKlein.Relatie) OrElse manueel.ContainsKey(nogTeVroeg.Relatie))
            ' A trial marks nothing: the invoice keeps its reminder level.
            Using c = Await StandIn.Database().OpenAsync()
                Assert.Equal(0, Await c.ExecuteScalarAsync(Of Integer)("SELECT ISNULL(count_reminders_sent, 0) FROM TALTENIX.invoice WHERE id = @Factuur AND type = 1", New With {aanDeBeurt.Factuur}))
            End Using
        Finally
            RuimOpAsync(aanDeBeurt, zonderAdres, teKlein, nogTeVroeg, derdeNiveau).GetAwaiter().GetResult()
        End Try
    End Function

    ''' <summary>Imports: "Velden voorstellen" for a new profile on a sample file fills a group's fields from the paths
    ''' inside its sublist (contact: contactpersonen), not from the record's own paths.</summary>
    <Avalonia.Headless.XUnit.AvaloniaFact>
    Public Async Function VeldenVoorstellenNeemtEenGroepUitZijnSublijst() As Task
        Dim d = Await DienstenAsync()
        Dim pad = IO.Path.Combine(IO.Path.GetTempPath(), $"privonix-import-{NieuwId()}.json")
        IO.File.WriteAllText(pad, "[{""naam"": ""Bouw NV"", ""contactpersonen"": [{""naam"": ""Jan"", ""functie"": ""zaakvoerder""}]}]")
        Try
            Dim scherm As New ImportsView(d)
            Call New Avalonia.Controls.Window With {.Content = scherm}.Show()
            Dim nieuw = Avalonia.LogicalTree.LogicalExtensions.GetLogicalDescendants(scherm).OfType(Of Avalonia.Controls.Button)().
                First(Function(b) "+  Nieuw profiel".Equals(b.Content))
            nieuw.RaiseEvent(New Avalonia.Interactivity.RoutedEventArgs(Avalonia.Controls.Button.ClickEvent))
            Dim soort = GetType(ImportsView), bindend = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
            ' What "Voorbeeldbestand kiezen…" does with the chosen file.
            soort.GetMethod("LeesVoorbeeld", bindend).Invoke(scherm, {pad})
            Dim bronnen = CType(soort.GetField("_bronnen", bindend).GetValue(scherm), Dictionary(Of String, Avalonia.Controls.TextBox))
            Assert.Equal("functie", bronnen("contact.functie").Text)
        Finally
            IO.File.Delete(pad)
        End Try
    End Function

End Class
