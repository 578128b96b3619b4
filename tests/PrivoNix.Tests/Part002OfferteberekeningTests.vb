Imports PrivoNix.Offertes

Public Class Part002OfferteberekeningTests

    <Fact>
    Public Sub ElementMetOnderdelenRekentMetDeOnderdelen()
        ' Een post met een element (art_type 5, 3 per eenheid) dat zelf een onderdeel heeft:
        ' 2 stuks van 10 materiaal en 0,5 uur aan 40 per stuk.
        Dim post As New OfferteLijn With {.Titel = "P", .ArtType = 5, .CompositionId = 7, .Aantal = 2, .FactorMateriaal = 10}
        Dim middelen As New List(Of ElementMiddel) From {
            New ElementMiddel With {.CompositionId = 7, .Niveau = 1, .SeqNr = 0, .ArtType = ArtType.Leiding, .Aantal = 3, .KostMateriaal = 999},
            New ElementMiddel With {.CompositionId = 7, .Niveau = 2, .ParentSeqNr = 0, .Aantal = 2, .KostMateriaal = 10, .Norm = 0.5, .Uurkost = 40}}

        Offerteberekening.BerekenAlles(New List(Of OfferteLijn) From {post}, middelen.ToLookup(Function(m) m.CompositionId))

        ' De kost komt van het onderdeel, niet van het element: 2 × 10 × 3 materiaal, 0,5 × 2 × 3 uur.
        Assert.Equal(60.0, post.KostMateriaal, 4)
        Assert.Equal(3.0, post.Norm, 6)
        Assert.Equal(40.0, post.Uurkost, 4)
        ' 60 × 1,10 + 3 × 40
        Assert.Equal(186.0, post.Eenheidsprijs, 4)
        Assert.Equal(372.0, post.Totaal, 4)
    End Sub

End Class
