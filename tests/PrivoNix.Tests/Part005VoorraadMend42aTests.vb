Imports Avalonia.Controls
Imports Avalonia.Headless.XUnit
Imports Avalonia.LogicalTree
Imports PrivoNix.App
Imports PrivoNix.Data.Voorraad
Imports PrivoNix.Voorraad

''' <summary>
''' The locations screen (LocatiesView, issue 42): after a location without plaatsen, a location with plaatsen no longer
''' says "Nog geen plaatsen." beside its listed plaatsen.
''' </summary>
Public Class Part005VoorraadMend42aTests

    <AvaloniaFact>
    Public Async Function NaEenLegeLocatieToontEenLocatieMetPlaatsenGeenLeegMelding() As Task
        Dim d = Await Part005BeheerTests.DienstenAsync()
        Dim beheer As New SqlVoorraadbeheer(StandIn.Database())
        Dim n = Random.Shared.Next(1000000)
        Dim leeg = Await beheer.LocatieBewaarAsync(New Locatie With {.Naam = $"Werf {n}"})
        Dim vol = Await beheer.LocatieBewaarAsync(New Locatie With {.Naam = $"Magazijn {n}"})
        Assert.Equal("", (Await beheer.PlaatsBewaarAsync(New Plaats With {.LocatieId = vol.Id, .Naam = "Rek A1"})).Item2)
        Dim scherm As New LocatiesView(d)
        Dim venster As New Window With {.Content = scherm}
        venster.Show()
        Dim grids = Function() scherm.GetLogicalDescendants().OfType(Of DataGrid)().ToList()
        Dim locaties = Function() TryCast(grids()(0).ItemsSource, IEnumerable(Of Locatie))
        Dim plaatsen = Function() TryCast(grids().ElementAtOrDefault(1)?.ItemsSource, IEnumerable(Of Plaats))
        Dim melding = Function() scherm.GetLogicalDescendants().OfType(Of TextBlock)().Any(Function(t) t.Text = "Nog geen plaatsen.")
        Dim wacht = Async Function(klaar As Func(Of Boolean)) As Task
                        For i = 1 To 200
                            If klaar() Then Exit For
                            Await Task.Delay(25)
                        Next
                    End Function

        Await wacht(Function() locaties() IsNot Nothing AndAlso locaties().Any(Function(l) l.Id = vol.Id))
        grids()(0).SelectedItem = locaties().First(Function(l) l.Id = leeg.Id)
        Await wacht(melding)
        Dim eerst = melding()
        grids()(0).SelectedItem = locaties().First(Function(l) l.Id = vol.Id)
        Await wacht(Function() plaatsen()?.Any() = True)
        Dim getoond = plaatsen()?.Select(Function(p) p.Naam).ToList()
        Dim daarna = melding()
        venster.Close()
        For Each l In {vol.Id, leeg.Id}
            Await beheer.LocatieVerwijderAsync(l)
        Next

        Assert.True(eerst)
        Assert.Equal({"Rek A1"}, getoond)
        Assert.False(daarna)
    End Function

End Class
