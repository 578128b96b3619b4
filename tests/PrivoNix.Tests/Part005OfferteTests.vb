Imports Dapper
Imports PrivoNix.App
Imports PrivoNix.Data.Offertes
Imports PrivoNix.Offertes

''' <summary>
''' The priced quotes: the calculation the quote screen runs (factors per kind, sales prices from the
''' library, a typed unit price as target, diverse costs, the title subtotals and the margin), and a quote saved and
''' reopened through SqlOffertes against the SQL Server stand-in.
''' </summary>
Public Class Part005OfferteTests

    ''' <summary>A calculated post: material cost, norm (hours) at an hourly cost, and a quantity.</summary>
    Private Shared Function Post(kostMateriaal As Double, norm As Double, uurkost As Double, aantal As Double) As OfferteLijn
        Dim l As New OfferteLijn With {.Titel = "P", .KostMateriaal = kostMateriaal, .Norm = norm, .Uurkost = uurkost, .Aantal = aantal}
        Offerteberekening.BerekenPost(l)
        Return l
    End Function

    <Fact>
    Public Sub FactorenPerSoortGevenDeEenheidsprijs()
        ' Calculatie › Factoren per soort: 10 % on material, 20 % on labour, and 10 % on top of the unit price.
        Dim factoren As New OfferteView.ExtraCostClosure With {.MaterialFactorValue = 10, .LaborFactorValue = 20, .ExtraCostPercent = 10}
        Dim l = Post(100, 1, 50, 2)
        Assert.True(factoren.HasCostToPrice(New OfferteRij(l)))

        factoren.ApplyExtraCost(l)
        Offerteberekening.BerekenPost(l)

        ' 100 × 1.10 + 50 × 1.20 = 170, plus 10 % = 187; the 17 goes into the extra cost.
        Assert.Equal(17.0, l.ExtraKost, 6)
        Assert.Equal(187.0, l.Eenheidsprijs, 4)
        Assert.Equal(374.0, l.Totaal, 4)
    End Sub

    <Fact>
    Public Sub FactorenPerSoortLatenElementenEnVerkoopprijzenStaan()
        Dim factoren As New OfferteView.ExtraCostClosure With {.MaterialFactorValue = 10}
        Dim element As New OfferteLijn With {.Titel = "P", .ArtType = 5, .KostMateriaal = 100}
        Dim verkoop = Post(100, 0, 0, 1)
        verkoop.Prijstype = 2 : verkoop.FactorMateriaal = 25

        Assert.False(factoren.HasCostToPrice(New OfferteRij(element)))
        Assert.False(factoren.HasCostToPrice(New OfferteRij(verkoop)))
        factoren.ApplyExtraCost(verkoop)
        Assert.Equal(25.0, verkoop.FactorMateriaal)
    End Sub

    <Fact>
    Public Sub VerkoopprijsUitDeBibliotheekWordtDeFactor()
        ' With the margin VerkoopprijzenToepassenAsync hands to the closure: (sales price − cost) / cost in %.
        ' Sales price 1 of article 1:57: 120 for material that costs 100, labour 60 per hour (cost 40, norm 0.5).
        Dim prijzen As New Dictionary(Of String, ArtikelVerkoopprijs) From {{"1:57", New ArtikelVerkoopprijs With {.Materiaal = 120, .PerUur = 60}}}
        Dim prijstype As New OfferteView.PriceTypeClosure With {.PriceType = 1, .SalesPrices = prijzen, .FactorCalculator = OfferteView.Verkoopmarge}
        Dim l = Post(100, 0.5, 40, 1)
        l.ArtType = 1 : l.ArtId = 57 : l.ExtraKost = 5
        Dim zonderPrijs = Post(100, 0, 0, 1)
        zonderPrijs.ArtType = 1 : zonderPrijs.ArtId = 58 : zonderPrijs.FactorMateriaal = 30

        prijstype.ApplyPriceType(l)
        prijstype.ApplyPriceType(zonderPrijs)
        Offerteberekening.BerekenPost(l)

        Assert.Equal(20.0, l.FactorMateriaal, 4)
        Assert.Equal(50.0, l.FactorArbeid, 4)
        Assert.Equal(0.0, l.ExtraKost)
        ' The unit price becomes the sales price: 120 + 60 × 0.5.
        Assert.Equal(150.0, l.Eenheidsprijs, 4)
        ' Without a sales price in the library the post falls back to its cost price.
        Assert.Equal(0, zonderPrijs.Prijstype)
        Assert.Equal(0.0, zonderPrijs.FactorMateriaal)
    End Sub

    <Fact>
    Public Sub EenGetypteEenheidsprijsIsHetDoel()
        Dim l = Post(100, 1, 50, 1)
        l.FactorMateriaal = 10 : l.FactorArbeid = 20
        Dim rij As New OfferteRij(l)

        rij.Eenheidsprijs = "200"
        rij.Aantal = "=2*3"
        Offerteberekening.BerekenPost(l)

        ' 100 × 1.10 + 50 × 1.20 = 170: the extra cost takes the 30 up to the typed 200.
        Assert.Equal(30.0, l.ExtraKost, 6)
        Assert.Equal(200.0, l.Eenheidsprijs, 4)
        ' The formula gives the quantity and is noted in the remark.
        Assert.Equal(6.0, l.Aantal)
        Assert.Equal("[=2*3]", l.Opmerking)
        Assert.Equal(1200.0, l.Totaal, 4)
    End Sub

    <Fact>
    Public Sub TitelsTellenHunPostenEnHunHoeveelheid()
        ' Title "Ruwbouw" counted twice, two posts under it, and a variant that does not count.
        Dim titel As New OfferteLijn With {.Titel = "T", .Omschrijving = "Ruwbouw", .Aantal = 2}
        Dim a = Post(100, 1, 50, 2)
        a.FactorMateriaal = 10 : a.FactorArbeid = 20
        Dim b = Post(10, 0, 0, 5)
        b.FactorMateriaal = 50
        Dim variantPost = Post(1000, 0, 0, 1)
        variantPost.IsVariant = True
        Dim lijnen As New List(Of OfferteLijn) From {titel, a, b, variantPost}

        Offerteberekening.BerekenAlles(lijnen, Enumerable.Empty(Of ElementMiddel)().ToLookup(Function(m) m.CompositionId))
        Dim t = Offerteberekening.Totalen(lijnen)

        ' 2 × 170 + 5 × 15 under the title, and twice that in the quote.
        Assert.Equal(415.0, titel.Totaal, 4)
        Assert.Equal(830.0, t.Verkoop, 4)
        ' Cost 2 × (2 × 150 + 5 × 10) = 700, so 130 profit, a margin of 15.66 %.
        Assert.Equal(700.0, t.Kost, 4)
        Assert.Equal(130.0, t.Winst, 4)
        Assert.Equal(15.66, t.WinstPct.Value, 2)
    End Sub

    Private Shared Async Function KlantAsync(naam As String) As Task(Of Integer)
        Using c = Await StandIn.Database().OpenAsync()
            Dim id = Await c.ExecuteScalarAsync(Of Integer)("SELECT ISNULL(MAX(id), 0) + 1 FROM TALTENIX.relation")
            Await c.ExecuteAsync("INSERT INTO TALTENIX.relation (id, name, ref, tp_customer, street, zipcode, city, country) VALUES (@id, @naam, @ref, 1, N'Kerkstraat 1', N'9000', N'Gent', 1)",
                                 New With {id, naam, .ref = $"K{id}"})
            Return id
        End Using
    End Function

    <Fact>
    Public Sub EenAantalMetDuizendtalpuntBlijftBijOngewijzigdeCel()
        ' In Dutch the grid shows 1250 as "1.250"; committing that cell text unchanged keeps 1250.
        Dim cultuur = Globalization.CultureInfo.CurrentCulture
        Globalization.CultureInfo.CurrentCulture = Globalization.CultureInfo.GetCultureInfo("nl-BE")
        Try
            Dim rij As New OfferteRij(New OfferteLijn With {.Titel = "P", .Aantal = 1250})
            Assert.Equal("1.250", rij.Aantal)
            rij.Aantal = rij.Aantal
            Assert.Equal(1250.0, rij.Lijn.Aantal)
            Dim middel As New MiddelRij(New ElementMiddel With {.Aantal = 1250}, Nothing)
            middel.Aantal = middel.Aantal
            Assert.Equal(1250.0, middel.Middel.Aantal.GetValueOrDefault())
            ' A single dot with other than three digits after it, or a leading 0, stays decimal.
            rij.Aantal = "1.5"
            Assert.Equal(1.5, rij.Lijn.Aantal)
            rij.Aantal = "0.125"
            Assert.Equal(0.125, rij.Lijn.Aantal)
        Finally
            Globalization.CultureInfo.CurrentCulture = cultuur
        End Try
    End Sub

    <Fact>
    Public Async Function EenOfferteBewarenEnHeropenen() As Task
        Dim offertes As New SqlOffertes(StandIn.Database())
        Dim id = Await offertes.NieuwAsync(Await KlantAsync("Offerteklant"), "Renovatie badkamer", New NieuweOfferteOpties)
        Assert.True((Await offertes.VergrendelAsync(id, False)).Gelukt)
        Dim o = Await offertes.HaalAsync(id)
        ' A new quote opens with its first title, which the user names.
        Assert.Equal("T", Assert.Single(o.Lijnen).Titel)
        o.Lijnen(0).Omschrijving = "Sanitair"
        o.GeldigTot = Date.Today.AddDays(30) : o.Opvolgen = Date.Today.AddDays(14)
        ' New lines have SeqNr -1 (no stored row yet), as the screen's "+ Post" makes them.
        ' The quantity typed as a formula, as in the quote grid.
        Dim lavabo As New OfferteRij(New OfferteLijn With {.SeqNr = -1, .Titel = "P", .Omschrijving = "Lavabo", .Eenheid = "st",
                                                           .KostMateriaal = 100, .Norm = 1.5, .Uurkost = 40, .FactorMateriaal = 10, .FactorArbeid = 20})
        lavabo.Aantal = "=2*3"
        o.Lijnen.Add(lavabo.Lijn)
        o.Lijnen.Add(New OfferteLijn With {.SeqNr = -1, .Titel = "P", .Omschrijving = "Kraan", .Eenheid = "st", .Aantal = 2, .KostMateriaal = 50, .FactorMateriaal = 30})
        Offerteberekening.BerekenAlles(o.Lijnen, o.Middelen.ToLookup(Function(m) m.CompositionId))

        Assert.Equal("", Await offertes.BewaarAsync(o))
        Await offertes.OntgrendelAsync(id)
        Dim terug = Await offertes.HaalAsync(id)

        Assert.Equal(Date.Today.AddDays(30), terug.GeldigTot.GetValueOrDefault())
        Assert.Equal({"T", "P", "P"}, terug.Lijnen.Select(Function(l) l.Titel))
        Assert.Equal({"Sanitair", "Lavabo", "Kraan"}, terug.Lijnen.Select(Function(l) l.Omschrijving))
        Dim lavaboTerug = terug.Lijnen(1)
        Assert.Equal(6.0, lavaboTerug.Aantal)
        Assert.Equal(1.5, lavaboTerug.Norm, 6)
        Assert.Equal(20.0, lavaboTerug.FactorArbeid, 4)
        Assert.Contains("[=2*3]", lavaboTerug.Opmerking)
        ' 100 × 1.10 + 1.5 × 40 × 1.20 = 182 per lavabo, 50 × 1.30 = 65 per tap.
        Assert.Equal(182.0, lavaboTerug.Eenheidsprijs, 4)
        Assert.Equal(65.0, terug.Lijnen(2).Eenheidsprijs, 4)
        Dim totalen = Offerteberekening.Totalen(terug.Lijnen)
        Assert.Equal(6 * 182 + 2 * 65, totalen.Verkoop, 4)
        Assert.Equal(6 * 160 + 2 * 50, totalen.Kost, 4)
    End Function

    <Avalonia.Headless.XUnit.AvaloniaFact>
    Public Async Function LopendInDeUitkomstringToontDeLopendeOffertes() As Task
        ' Overzicht › Uitkomst (12 maanden): a click on "Lopend" opens the list with the filter of the open quotes.
        Dim scherm As New OffertesView(Await Part005BeheerTests.DienstenAsync())
        Dim venster As New Avalonia.Controls.Window With {.Content = scherm}
        venster.Show()
        Dim alles = Function() Avalonia.LogicalTree.LogicalExtensions.GetLogicalDescendants(scherm)
        Dim lopend As Avalonia.Controls.Grid = Nothing
        For wacht = 1 To 200
            ' The ring's legend row: a clickable grid holding the label "Lopend".
            lopend = alles().OfType(Of Avalonia.Controls.TextBlock)().Where(Function(t) t.Text = "Lopend").
                Select(Function(t) TryCast(t.Parent, Avalonia.Controls.Grid)).FirstOrDefault(Function(g) g IsNot Nothing AndAlso g.Background IsNot Nothing)
            If lopend IsNot Nothing Then Exit For
            Await Task.Delay(50)
        Next
        Dim filter = alles().OfType(Of Avalonia.Controls.ComboBox)().First(Function(c) TypeOf c.ItemsSource Is String() AndAlso CType(c.ItemsSource, String()).Contains("Alle offertes"))
        filter.SelectedIndex = 2
        lopend.RaiseEvent(New Avalonia.Input.PointerPressedEventArgs(lopend, New Avalonia.Input.Pointer(Avalonia.Input.Pointer.GetNextFreeId(), Avalonia.Input.PointerType.Mouse, True),
            venster, New Avalonia.Point(1, 1), 0UL, New Avalonia.Input.PointerPointProperties(Avalonia.Input.RawInputModifiers.None, Avalonia.Input.PointerUpdateKind.LeftButtonPressed),
            Avalonia.Input.KeyModifiers.None))
        Assert.Equal(CInt(OffertesFilter.Lopend), filter.SelectedIndex)
    End Function

End Class
