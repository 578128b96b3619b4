Imports Avalonia.Controls
Imports Avalonia.Headless.XUnit
Imports Avalonia.LogicalTree
Imports Dapper
Imports PrivoNix.App
Imports PrivoNix.Data.Voorraad
Imports PrivoNix.Voorraad

''' <summary>
''' The stock screens: after a location without plaatsen, a location with plaatsen no longer says "Nog geen
''' plaatsen." (LocatiesView); an amount typed with a decimal point under Dutch settings, "2.5", is booked as 2.5 in the
''' "Voorraad bij of af" dialog, not with the dot read as a thousands separator; the list opened with a search text keeps it.
''' </summary>
Public Class Part005VoorraadTests

    <AvaloniaFact>
    Public Async Function NaEenLegeLocatieToontEenLocatieMetPlaatsenGeenLeegMelding() As Task
        Dim d = Await Part005BeheerTests.DienstenAsync()
        Dim beheer As New SqlVoorraadbeheer(StandIn.Database())
        ' The random suffix keeps this run's location names apart from those left by other runs.
        Dim n = Random.Shared.Next(1000000)
        Dim leeg = Await beheer.LocatieBewaarAsync(New Locatie With {.Naam = $"Werf {n}"})
        Dim vol = Await beheer.LocatieBewaarAsync(New Locatie With {.Naam = $"Magazijn {n}"})
        ' Item2 of the returned pair must be empty for the plaats to count as saved.
        Assert.Equal("", (Await beheer.PlaatsBewaarAsync(New Plaats With {.LocatieId = vol.Id, .Naam = "Rek A1"})).Item2)
        Dim scherm As New LocatiesView(d)
        Dim venster As New Window With {.Content = scherm}
        venster.Show()
        Dim grids = Function() scherm.GetLogicalDescendants().OfType(Of DataGrid)().ToList()
        ' The first grid lists the locations and the second the plaatsen; ElementAtOrDefault and
        ' ?. give Nothing while the second grid is not there yet.
        Dim locaties = Function() TryCast(grids()(0).ItemsSource, IEnumerable(Of Locatie))
        Dim plaatsen = Function() TryCast(grids().ElementAtOrDefault(1)?.ItemsSource, IEnumerable(Of Plaats))
        Dim melding = Function() scherm.GetLogicalDescendants().OfType(Of TextBlock)().Any(Function(t) t.Text = "Nog geen plaatsen.")
        ' Polls the condition every 25 ms, up to 200 times (about five seconds), and returns
        ' without failing; the asserts afterwards decide the outcome.
        Dim wacht = Async Function(klaar As Func(Of Boolean)) As Task
                        For i = 1 To 200
                            If klaar() Then Exit For
                            Await Task.Delay(25)
                        Next
                    End Function

        Await wacht(Function() locaties() IsNot Nothing AndAlso locaties().Any(Function(l) l.Id = vol.Id))
        ' The empty location is chosen first so that "Nog geen plaatsen." appears; the test then
        ' checks that it is gone once the location with a plaats is chosen.
        grids()(0).SelectedItem = locaties().First(Function(l) l.Id = leeg.Id)
        Await wacht(melding)
        Dim eerst = melding()
        grids()(0).SelectedItem = locaties().First(Function(l) l.Id = vol.Id)
        Await wacht(Function() plaatsen()?.Any() = True)
        Dim getoond = plaatsen()?.Select(Function(p) p.Naam).ToList()
        Dim daarna = melding()
        ' The window is closed and both locations deleted before the asserts, so a failing assert
        ' leaves no rows behind.
        venster.Close()
        For Each l In {vol.Id, leeg.Id}
            Await beheer.LocatieVerwijderAsync(l)
        Next

        Assert.True(eerst)
        Assert.Equal({"Rek A1"}, getoond)
        Assert.False(daarna)
    End Function


    ''' <summary>
    ''' The same polling as the lambda in the test above, at 50 ms steps and up to about ten
    ''' seconds.
    ''' </summary>
    Private Shared Async Function WachtAsync(klaar As Func(Of Boolean)) As Task
        For wacht = 1 To 200
            If klaar() Then Return
            Await Task.Delay(50)
        Next
    End Function

    <AvaloniaFact>
    Public Async Function EenDecimalePuntWordtAlsDecimaalGeboekt() As Task
        Dim cultuur = Globalization.CultureInfo.CurrentCulture
        ' Under nl-BE the comma is the decimal separator and the point groups thousands, so "2.5"
        ' tests that the point is still read as a decimal; Finally restores the earlier culture.
        Globalization.CultureInfo.CurrentCulture = Globalization.CultureInfo.GetCultureInfo("nl-BE")
        Dim d = Await Part005BeheerTests.DienstenAsync()
        ' The article id has a random part, so each run inserts a fresh article.
        Dim art = 42000000 + Random.Shared.Next(1000000)
        Using c = Await StandIn.Database().OpenAsync()
            Await c.ExecuteAsync("INSERT INTO TALTENIX.material (id, call_id, descr_l1, unit, costprice) VALUES (@art, N'M42F', N'Schroef', N'st', 2)", New With {art})
        End Using
        Dim loc = Await d.Voorraadbeheer.LocatieBewaarAsync(New Locatie With {.Naam = "Magazijn " & art})
        Try
            Assert.Equal("", loc.Fout)
            Dim vanaf As New Border
            Dim laag As New Grid With {.IsVisible = False}
            Dim venster As New Window
            Dim namen As New NameScope
            NameScope.SetNameScope(venster, namen)
            namen.Register("DialoogLaag", laag)
            Dim basis As New Grid
            basis.Children.Add(vanaf)
            basis.Children.Add(laag)
            venster.Content = basis
            venster.Show()

            ' The dialog is started without Await; its task ends when the booking is made, and its
            ' result must not be Nothing.
            Dim boeking = VoorraadDialogen.BijAfAsync(vanaf, d, New VoorraadRij With {.ArtId = art, .Code = "M42F", .LocatieId = loc.Id, .Aankoopprijs = 2})
            Dim aantal As TextBox = Nothing
            Await WachtAsync(Function()
                                 ' The amount field is found by its watermark "bv. 5".
                                 aantal = laag.GetLogicalDescendants().OfType(Of TextBox)().FirstOrDefault(Function(t) t.Watermark = "bv. 5")
                                 Return aantal IsNot Nothing
                             End Function)
            aantal.Text = "2.5"
            Dialoog.KlikKnop(vanaf, "Boeken")
            Assert.NotNull(Await boeking)

            ' Stock is summed over all of the article's locations; this booking is the only one,
            ' so the total must be 2.5.
            Assert.Equal(2.5, (Await d.Voorraadbeheer.FicheAsync(art, 1)).Locaties.Sum(Function(r) r.Aantal), 4)
        Finally
            Globalization.CultureInfo.CurrentCulture = cultuur
            Using c = StandIn.Database().OpenAsync().GetAwaiter().GetResult()
                ' Removes the history, per-location stock, stock, article and location made by
                ' this test.
                c.Execute("DELETE FROM TALTENIX.stock_history WHERE art_id = @art; DELETE FROM TALTENIX.stock_location WHERE art_id = @art;
DELETE FROM TALTENIX.stock WHERE art_id = @art; DELETE FROM TALTENIX.material WHERE id = @art; DELETE FROM TALTENIX.location WHERE id = @loc",
                          New With {art, .loc = loc.Id})
            End Using
        End Try
    End Function

    <AvaloniaFact>
    Public Async Function DeLijstMetEenZoektekstHoudtDieZoektekst() As Task
        Dim scherm As New VoorraadView(Await Part005BeheerTests.DienstenAsync())
        Call New Window With {.Content = scherm}.Show()

        ' The list is opened through the ILijstScherm interface with the search text "M42F", which
        ' the search box must then show.
        CType(scherm, ILijstScherm).ToonLijst(0, "M42F")

        Assert.Equal("M42F", scherm.GetLogicalDescendants().OfType(Of TextBox)().First(Function(t) If(t.Watermark, "").StartsWith("Zoek op artikelnummer")).Text)
    End Function

    <Fact>
    Public Sub EenBladZonderTitelsLeestOokDeEersteRijAlsLocatie()
        ' Neither row is taken as column titles, so both rows come back as location and plaats
        ' pairs.
        Dim r = LocatieImportRegels.HerkenLocaties(New List(Of String()) From {New String() {"Depot Noord", "Rek 1"}, New String() {"Depot Zuid", "Rek 2"}})
        Assert.Equal({"Depot Noord|Rek 1", "Depot Zuid|Rek 2"}, r.rijen.Select(Function(x) x.Locatie & "|" & x.Plaats))
    End Sub

End Class
