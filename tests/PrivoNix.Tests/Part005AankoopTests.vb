Imports Dapper
Imports PrivoNix.Aankoop
Imports PrivoNix.Data.Aankoop
Imports PrivoNix.Data.Voorraad
Imports PrivoNix.Voorraad

''' <summary>
''' Purchasing and stock against the SQL Server stand-in, through the classes the screens use: a purchase
''' order received into stock (BestelbonView's receive buttons), the SEPA payment file (BetalenView), the UBL import
''' (UblImportView). Each test makes its own supplier, articles and invoices.
''' </summary>
Public Class Part005AankoopTests

    ''' <summary>An id for a row a test writes itself, in a range of its own so tests running side by side do not meet.</summary>
    Private Shared Function NieuwId() As Integer
        ' Ids are random in 7000000–7999999, the same range some Part004 tests draw from.
        ' Randomness makes collisions unlikely, not impossible.
        Return 7000000 + Random.Shared.Next(1000000)
    End Function

    ''' <summary>
    ''' A BIC is written only when an IBAN is given. ref_supp is "L" + id. Returns the new relation
    ''' id.
    ''' </summary>
    Private Shared Async Function LeverancierAsync(naam As String, Optional iban As String = "", Optional btw As String = "") As Task(Of Integer)
        Dim id = NieuwId()
        Using c = Await StandIn.Database().OpenAsync()
            Await c.ExecuteAsync("INSERT INTO TALTENIX.relation (id, name, ref_supp, tp_supplier, iban1, bic1, vat, country) VALUES (@id, @naam, @ref, 1, @iban, @bic, @btw, 1)",
                                 New With {id, naam, .ref = $"L{id}", iban, .bic = If(iban = "", "", "GEBABEBB"), btw})
        End Using
        Return id
    End Function

    ''' <summary>
    ''' The code is used for both call_id and the description. costprice becomes the article's cost
    ''' price.
    ''' </summary>
    Private Shared Async Function ArtikelAsync(code As String, prijs As Double) As Task(Of Integer)
        Dim id = NieuwId()
        Using c = Await StandIn.Database().OpenAsync()
            Await c.ExecuteAsync("INSERT INTO TALTENIX.material (id, call_id, descr_l1, unit, costprice) VALUES (@id, @code, @code, N'st', @prijs)",
                                 New With {id, code, prijs})
        End Using
        Return id
    End Function

    ''' <summary>The default stock location (TALTENIX.location with fl_default), made once.</summary>
    Private Shared Async Function StandaardLocatieAsync() As Task
        ' A row is inserted only when no default location exists, so repeated calls from this
        ' class add at most one.
        Using c = Await StandIn.Database().OpenAsync()
            If Await c.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM TALTENIX.location WHERE fl_default = 1") > 0 Then Return
            Await c.ExecuteAsync("INSERT INTO TALTENIX.location (id, location, fl_default) VALUES (@id, N'Magazijn', 1)", New With {.id = NieuwId()})
        End Using
    End Function

    <Fact>
    Public Async Function EenBestelbonKomtBinnenInDeVoorraad() As Task
        Dim db = StandIn.Database()
        Dim leverancier = Await LeverancierAsync("Groothandel Ontvangst")
        ' Each code is "KAB-" or "BUI-" plus 8 hex characters, 12 in total. This makes the stock
        ' search below find only this test's articles.
        Dim kabelCode = $"KAB-{Guid.NewGuid():N}".Substring(0, 12), buisCode = $"BUI-{Guid.NewGuid():N}".Substring(0, 12)
        Dim kabel = Await ArtikelAsync(kabelCode, 1.5)
        Dim buis = Await ArtikelAsync(buisCode, 4)
        Await StandaardLocatieAsync()
        Dim bonnen As New SqlBestelbonnen(db)

        Dim bon = Await bonnen.NieuwAsync(leverancier)
        bon.Lijnen.Add(New BestelLijn With {.ArtId = kabel, .ArtType = 1, .Code = "KAB", .Omschrijving = "Kabel", .Besteld = 100, .Aankoopprijs = 1.5, .Doel = 3})
        bon.Lijnen.Add(New BestelLijn With {.ArtId = buis, .ArtType = 1, .Code = "BUI", .Omschrijving = "Buis", .Besteld = 20, .Aankoopprijs = 4, .Doel = 3})
        ' BewaarAsync returns the order number and an error text. An empty text means the order
        ' was saved.
        Dim bewaard = Await bonnen.BewaarAsync(bon)
        Assert.Equal("", bewaard.Item2)

        ' The order is reloaded to get the SeqNr the save assigned. Each receipt is matched to its
        ' line by that number.
        Dim geladen = Await bonnen.HaalAsync(bewaard.Item1)
        Assert.Equal(2, geladen.Lijnen.Count)
        ' Each line is received in full, into stock.
        Dim ontvangen = Await bonnen.OntvangAsync(bewaard.Item1, geladen.Lijnen.Select(Function(l) New Ontvangst With {.SeqNr = l.SeqNr, .Aantal = l.Besteld}), OntvangstNaar.Voorraad)

        ' Two lines received, no error.
        Assert.Equal((2, ""), ontvangen)
        ' The stock overview (VoorraadView's list) searched on the article code, over all locations.
        Dim beheer As New SqlVoorraadbeheer(db)
        ' Summed over every location's rows for this article, the stock equals the full 100
        ' ordered.
        Assert.Equal(100, (Await beheer.ZoekAsync(kabelCode, VoorraadFilter.Alle, 0, 50)).Where(Function(r) r.ArtId = kabel).Sum(Function(r) r.Aantal))
        Assert.Equal(20, (Await beheer.ZoekAsync(buisCode, VoorraadFilter.Alle, 0, 50)).Where(Function(r) r.ArtId = buis).Sum(Function(r) r.Aantal))
        Dim na = Await bonnen.HaalAsync(bewaard.Item1)
        ' After receiving, each line shows its ordered quantity as delivered.
        Assert.All(na.Lijnen, Sub(l) Assert.Equal(l.Besteld, l.Geleverd))
    End Function

    ''' <summary>The company's bank account the payment file pays from (invoice_companies.bankrelation1), made once.</summary>
    Private Shared Async Function BedrijfsrekeningAsync(betalen As SqlBetaalbestanden) As Task(Of Bankrekening)
        ' The constant contains spaces, but RekeningenAsync is expected to return it without them,
        ' hence the Replace below.
        Const Iban = "BE68 5390 0754 7034"
        Using c = Await StandIn.Database().OpenAsync()
            If Await c.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM TALTENIX.invoice_companies WHERE bankrelation1 = @Iban", New With {Iban}) = 0 Then
                ' The new row gets the highest existing id + 1. Single below fails if the account
                ' is listed twice.
                Await c.ExecuteAsync("INSERT INTO TALTENIX.invoice_companies (id, name, bankrelation1) SELECT ISNULL(MAX(id), 0) + 1, N'Demobedrijf', @Iban FROM TALTENIX.invoice_companies", New With {Iban})
            End If
        End Using
        Return (Await betalen.RekeningenAsync()).Single(Function(r) r.Iban = Iban.Replace(" ", ""))
    End Function

    ''' <summary>A purchase invoice entered as AankoopfactuurIngaveView saves it: one account line, 21% VAT.</summary>
    Private Shared Async Function AankoopfactuurAsync(facturen As SqlAankoopfacturen, leverancier As Integer, nummer As String, excl As Double, Optional soort As Integer = 1) As Task(Of Integer)
        ' soort 1 is used for invoices here and 2 for credit notes. Incl is excl × 1.21 rounded to
        ' cents: 1000 gives 1210, and 200 gives 242.
        Dim f = Await facturen.NieuweIngaveAsync(leverancier, soort)
        f.Factuurnummer = nummer
        f.Excl = excl
        f.Incl = Math.Round(excl * 1.21, 2)
        f.Lijnen.Add(New IngaveLijn With {.Rekening = "604000", .Bedrag = excl, .Btw = Math.Round(excl * 0.21, 2)})
        ' The assert inside the helper fails the calling test at once if the invoice cannot be
        ' saved.
        Dim r = Await facturen.BewaarIngaveAsync(f)
        Assert.Equal("", r.Fout)
        Return r.Id
    End Function

    <Fact>
    Public Async Function EenGoedgekeurdeFactuurKomtMetHaarBedragInHetSepaBestand() As Task
        Dim db = StandIn.Database()
        Dim betalen As New SqlBetaalbestanden(db)
        Dim rekening = Await BedrijfsrekeningAsync(betalen)
        Dim leverancier = Await LeverancierAsync("Groothandel Betaling", "BE71 0961 2345 6769")
        Dim facturen As New SqlAankoopfacturen(db)
        Dim id = Await AankoopfactuurAsync(facturen, leverancier, $"F-{Guid.NewGuid():N}".Substring(0, 12), 1000)

        ' "Goedgekeurd voor betaling" as the invoice screen sets it.
        Assert.Equal((1, ""), Await facturen.VlaggenAsync({id}, True, Nothing))
        ' Once flagged for payment, the invoice is listed as to pay with its amount including VAT:
        ' 1210.
        Dim teBetalen = (Await betalen.TeBetalenAsync()).Single(Function(t) t.Id = id)
        Assert.Equal(1210, teBetalen.Bedrag, 2)
        Dim bestand = Await betalen.MaakAsync({id}, New BetaalbestandOpties With {.Rekening = rekening})

        Assert.Equal("", bestand.Fout)
        ' Inhoud holds UTF-8 bytes. The namespace is taken from the root, so element lookups match
        ' whatever namespace the file declares.
        Dim document = System.Xml.Linq.XDocument.Parse(Text.Encoding.UTF8.GetString(bestand.Inhoud))
        Dim ns = document.Root.Name.Namespace
        ' Exactly one transfer is expected: Single fails on none or several.
        Dim betaling = document.Descendants(ns + "CdtTrfTxInf").Single()
        Assert.Equal("1210.00", betaling.Descendants(ns + "InstdAmt").Single().Value)
        ' The supplier's IBAN appears in the file without its spaces.
        Assert.Equal("BE71096123456769", betaling.Descendants(ns + "IBAN").Single().Value)
        ' In the file, the invoice no longer waits to be paid.
        Assert.DoesNotContain(Await betalen.TeBetalenAsync(), Function(t) t.Id = id)
    End Function

    <Fact>
    Public Async Function MeerOntvangenDanBesteldWordtGeweigerdEnBoektNiets() As Task
        Dim db = StandIn.Database()
        Dim leverancier = Await LeverancierAsync("Groothandel Teveel")
        Dim kabel = Await ArtikelAsync($"TEV-{Guid.NewGuid():N}".Substring(0, 12), 1)
        Await StandaardLocatieAsync()
        Dim bonnen As New SqlBestelbonnen(db)
        Dim bon = Await bonnen.NieuwAsync(leverancier)
        bon.Lijnen.Add(New BestelLijn With {.ArtId = kabel, .ArtType = 1, .Code = "TEV", .Omschrijving = "Kabel", .Besteld = 10, .Aankoopprijs = 1, .Doel = 3})
        Dim nummer = (Await bonnen.BewaarAsync(bon)).Item1
        Dim lijn = (Await bonnen.HaalAsync(nummer)).Lijnen.Single()

        ' 12 are received against 10 ordered.
        Dim r = Await bonnen.OntvangAsync(nummer, {New Ontvangst With {.SeqNr = lijn.SeqNr, .Aantal = 12}}, OntvangstNaar.Voorraad)

        ' Nothing is received, the error names the maximum of 10, the line keeps 0 delivered, and
        ' no stock_history row exists. The refusal therefore leaves no partial booking.
        Assert.Equal(0, r.Item1)
        Assert.Contains("hoogstens 10", r.Item2)
        Assert.Equal(0, (Await bonnen.HaalAsync(nummer)).Lijnen.Single().Geleverd)
        Using c = Await db.OpenAsync()
            Assert.Equal(0, Await c.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM TALTENIX.stock_history WHERE art_id = @kabel", New With {kabel}))
        End Using
    End Function

    <Fact>
    Public Async Function EenCreditnotaWordtVerrekendMetDeFactuurVanDezelfdeLeverancier() As Task
        Dim db = StandIn.Database()
        Dim betalen As New SqlBetaalbestanden(db)
        Dim rekening = Await BedrijfsrekeningAsync(betalen)
        Dim leverancier = Await LeverancierAsync("Groothandel Verrekening", "BE71 0961 2345 6769")
        Dim facturen As New SqlAankoopfacturen(db)
        Dim factuur = Await AankoopfactuurAsync(facturen, leverancier, $"F-{Guid.NewGuid():N}".Substring(0, 12), 1000)
        ' A credit note (soort 2) of 200, so 242 including VAT.
        Dim creditnota = Await AankoopfactuurAsync(facturen, leverancier, $"C-{Guid.NewGuid():N}".Substring(0, 12), 200, 2)
        Await facturen.VlaggenAsync({factuur, creditnota}, True, Nothing)

        ' With Verrekenen set, the credit note is netted against the invoice of the same supplier:
        ' 1210 - 242 = 968 in one transfer.
        Dim bestand = Await betalen.MaakAsync({factuur, creditnota}, New BetaalbestandOpties With {.Rekening = rekening, .Verrekenen = True})

        Assert.Equal("", bestand.Fout)
        ' One transfer: 1210 for the invoice less 242 for the credit note.
        Assert.Equal(968D, bestand.Overschrijvingen.Single().Bedrag)
        Assert.Contains(">968.00<", Text.Encoding.UTF8.GetString(bestand.Inhoud))
    End Function

    ''' <summary>UblImportView: reading the folder twice in a row (Inlezen clicked again before the first read is done) lists each file once.</summary>
    <Avalonia.Headless.XUnit.AvaloniaFact>
    Public Async Function TweeKeerInlezenToontElkBestandEenKeer() As Task
        ' A new temp folder holding a single UBL invoice. The screen should list exactly one row.
        Dim map = IO.Path.Combine(IO.Path.GetTempPath(), "proef-ubl-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(map)
        IO.File.WriteAllText(IO.Path.Combine(map, "factuur.xml"), Part004UblTests.Ubl("Invoice", "F1", "0" & (100000000 + Random.Shared.Next(800000000)).ToString()))
        ' The stored folder setting is read first and written back in Finally, so the test leaves
        ' the user setting as it found it. Nothing is written back as "".
        Dim bewaard = PrivoNix.App.TaltenixGebruikersinstellingen.LeesTekst("PurchaseSettings.xml", "FPurchasesImportUBL", "UBLDirectory", "UserSettings")
        Dim scherm As New PrivoNix.App.UblImportView(Await Part005BeheerTests.DienstenAsync())
        Dim venster As New Avalonia.Controls.Window With {.Content = scherm}
        venster.Show()
        Try
            Dim knoppen = Avalonia.LogicalTree.LogicalExtensions.GetLogicalDescendants(scherm).OfType(Of Avalonia.Controls.Button)().ToList()
            ' The read button is found by its content text "Inlezen".
            Dim inlezen = knoppen.First(Function(b) "Inlezen".Equals(b.Content))
            ' The first TextBox on the screen is taken as the folder field.
            Avalonia.LogicalTree.LogicalExtensions.GetLogicalDescendants(scherm).OfType(Of Avalonia.Controls.TextBox)().First().Text = map
            Dim grid = Avalonia.LogicalTree.LogicalExtensions.GetLogicalDescendants(scherm).OfType(Of Avalonia.Controls.DataGrid)().Single()
            ' The grid's ItemsSource is cast to a collection so its row count can be watched while
            ' the reads run.
            Dim rijen = CType(grid.ItemsSource, ICollection(Of PrivoNix.App.UblRij))

            ' Two clicks are raised back to back without waiting, so the second read starts while
            ' the first is still running.
            inlezen.RaiseEvent(New Avalonia.Interactivity.RoutedEventArgs(Avalonia.Controls.Button.ClickEvent))
            inlezen.RaiseEvent(New Avalonia.Interactivity.RoutedEventArgs(Avalonia.Controls.Button.ClickEvent))
            ' Polls every 50 ms, at most 100 times (5 s). Even when rows appear early, it waits
            ' past round 20 (about 1 s), giving a second read time to add duplicate rows.
            For wacht = 1 To 100
                Await Task.Delay(50)
                If rijen.Count > 0 AndAlso wacht > 20 Then Exit For
            Next

            Assert.Equal(1, rijen.Count)
        Finally
            ' Finally closes the window and restores the setting even when the assertion fails.
            venster.Close()
            PrivoNix.App.TaltenixGebruikersinstellingen.ZetTekst("PurchaseSettings.xml", "FPurchasesImportUBL", "UBLDirectory", If(bewaard, ""), "UserSettings")
        End Try
    End Function

    <Fact>
    Public Sub HetVolgendeJournaalnummerHoudtDeVoorloopnullen()
        ' The number before the slash goes from 41 to 42, keeping its four-digit width with
        ' leading zeros. The part after the slash stays the same.
        Assert.Equal("0042/2025", Journaalnummer.Volgende("0041/2025"))
    End Sub

    <Fact>
    Public Sub EenAantalMetEenPuntInDeBevestigingWordtHeelGelezen()
        ' No database is used: the order exists only in memory, with one line of 12.5 ordered.
        Dim bon As New Bestelbon
        bon.Lijnen.Add(New BestelLijn With {.SeqNr = 1, .Code = "KAB25", .Besteld = 12.5})
        Dim b As New Leveranciersbevestiging
        ' The confirmation line "KAB25 kabel 12.5 m" is matched to the order line by its code. The
        ' quantity is expected as 12.5, not split at the dot.
        SqlOrderkoppeling.ZoekLijnen(b, New List(Of String) From {"KAB25 kabel 12.5 m"}, bon)
        Assert.Equal(12.5, b.Lijnen.Single().Aantal)
    End Sub

End Class
