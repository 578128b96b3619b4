Imports PrivoNix.App
Imports PrivoNix.Favorieten

''' <summary>
''' Recent items: a screen is noted as recent by its own recognition, which it has only once its record
''' is loaded; noting it again moves it to the front instead of adding a second row.
''' </summary>
Public Class Part005RecentTests

    ''' <summary>A screen that knows its record only after loading, as the relation fiche does.</summary>
    Private Class Fiche
        Implements IHerkenbaar
        Public Geladen As Boolean
        Public Sleutel As String
        Public Function Herkenning() As Favoriet Implements IHerkenbaar.Herkenning
            Return If(Geladen, New Favoriet With {.Sleutel = Sleutel, .Titel = Sleutel, .Icoon = "relaties", .Soort = "Relatie"}, Nothing)
        End Function
    End Class

    <Fact>
    Public Async Function EenSchermKomtInRecentZodraHetGeladenIs() As Task
        Dim d = Await Part005BeheerTests.DienstenAsync()
        ' As the main window does: the modules this user sees decide which recent screens show.
        d.Modules = Function() Modules.Alle.Where(Function(m) m.Zichtbaar(d))
        Await Favorietenlijst.LaadAsync(d)
        Dim eerste As New Fiche With {.Sleutel = "relatie:" & Guid.NewGuid().ToString("N")}
        Dim tweede As New Fiche With {.Sleutel = "relatie:" & Guid.NewGuid().ToString("N")}

        ' Before loading, the screen has no recognition and nothing is noted.
        Assert.Null(Favorietenlijst.VoorScherm(d, eerste, ""))
        Favorietenlijst.NoteerRecent(d, Favorietenlijst.VoorScherm(d, eerste, ""))
        Assert.DoesNotContain(Favorietenlijst.Recent(d), Function(f) f.Sleutel = eerste.Sleutel)

        eerste.Geladen = True
        tweede.Geladen = True
        For Each geopend In {eerste, tweede, eerste}
            Favorietenlijst.NoteerRecent(d, Favorietenlijst.VoorScherm(d, geopend, ""))
            ' Saved in the background: screens open one after the other, so each save ends before the next one starts.
            Await Task.Delay(300)
        Next
        Dim recent = Favorietenlijst.Recent(d).Select(Function(f) f.Sleutel).ToList()
        Assert.Equal({eerste.Sleutel, tweede.Sleutel}, recent.Take(2))
        Assert.Single(recent, eerste.Sleutel)

        ' The list is kept in erp_recent in the background, for the next sign-in.
        Dim bewaard As List(Of String) = Nothing
        For poging = 1 To 50
            bewaard = (Await d.Favorieten.RecentAsync(40)).Select(Function(f) f.Sleutel).ToList()
            If bewaard.Take(2).SequenceEqual(recent.Take(2)) Then Exit For
            Await Task.Delay(100)
        Next
        Assert.Equal({eerste.Sleutel, tweede.Sleutel}, bewaard.Take(2))
        Await d.Favorieten.WisRecentAsync(eerste.Sleutel)
        Await d.Favorieten.WisRecentAsync(tweede.Sleutel)
    End Function

End Class
