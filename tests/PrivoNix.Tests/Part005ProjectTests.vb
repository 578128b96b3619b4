Imports Avalonia.Controls
Imports Avalonia.Headless.XUnit
Imports Avalonia.Interactivity
Imports Avalonia.LogicalTree
Imports Dapper
Imports PrivoNix.App
Imports PrivoNix.Data.Documenten
Imports PrivoNix.Data.Onderhoud
Imports PrivoNix.Data.Personeel
Imports PrivoNix.Data.Projecten
Imports PrivoNix.Data.Uren
Imports PrivoNix.Documenten
Imports PrivoNix.Onderhoud
Imports PrivoNix.Projecten
Imports PrivoNix.Uren

''' <summary>
''' Projects, progress claims and maintenance contracts against the SQL Server stand-in, through the classes
''' the screens use: a project with costs and hours and its expected result (ProjectFicheView), a progress claim with a
''' P revision formula entered in the claim grid and invoiced (VorderingView), maintenance contracts invoiced for a
''' period (TeFacturerenPaneel). Each test makes its own customer; index values sit in months no other test uses.
''' </summary>
Public Class Part005ProjectTests

    Private Shared Async Function KlantAsync(naam As String) As Task(Of Integer)
        Using c = Await StandIn.Database().OpenAsync()
            Dim id = Await c.ExecuteScalarAsync(Of Integer)("SELECT ISNULL(MAX(id), 0) + 1 FROM TALTENIX.relation")
            Await c.ExecuteAsync("INSERT INTO TALTENIX.relation (id, name, ref, tp_customer, street, zipcode, city, country, vat_type) VALUES (@id, @naam, @ref, 1, N'Kerkstraat 1', N'9000', N'Gent', 1, 1)",
                                 New With {id, naam, .ref = $"K{id}"})
            Return id
        End Using
    End Function

    ''' <summary>A new project for the customer, as NieuwProjectView makes it.</summary>
    Private Shared Async Function ProjectAsync(klant As Integer, Optional budget As ProjectBudget = Nothing) As Task(Of String)
        Dim r = Await New SqlProjecten(StandIn.Database()).NieuwAsync(New NieuwProject With {.KlantId = klant, .Omschrijving = "Nieuwbouw", .Budget = budget})
        Assert.Equal("", r.Item2)
        Return r.Item1
    End Function

    Private Shared Async Function FactuurExclAsync(nummer As String) As Task(Of Double)
        Using c = Await StandIn.Database().OpenAsync()
            Return Await c.ExecuteScalarAsync(Of Double)("SELECT CAST(total_price_vat_excl AS float) FROM TALTENIX.invoice WHERE id = @nummer AND type = 1", New With {nummer})
        End Using
    End Function

    <Fact>
    Public Async Function EenProjectMetKostenEnUrenHeeftDeVerwachteEindkostEnMarge() As Task
        Dim db = StandIn.Database()
        Dim project = Await ProjectAsync(Await KlantAsync("Klant Resultaat"), New ProjectBudget With {.Materiaal = 1000, .Diversen = 200})
        Dim projecten As New SqlProjecten(db)
        ' Kosten ingeven: 10 × 30 materiaal, doorgerekend aan 45, en 50 diversen.
        Assert.Equal("", Await projecten.KostenIngevenAsync(project, {
            New ProjectKostInvoer With {.ArtType = 1, .Omschrijving = "Kabel", .Aantal = 10, .Kostprijs = 30, .Verkoopprijs = 45, .Doorrekenen = True, .Datum = Date.Today},
            New ProjectKostInvoer With {.ArtType = 0, .Omschrijving = "Container", .Aantal = 1, .Kostprijs = 50, .Datum = Date.Today}}))
        ' Uren ingeven (ploeg): 8 uren van een medewerker aan 25 bruto + 20 % toeslag = 30 per uur.
        Dim personeel As New SqlPersoneel(db)
        Dim fiche = Await personeel.NieuwAsync()
        fiche.Waarden("name") = "Arbeider Resultaat"
        fiche.Waarden("pers_registernr") = "Arbeider Resultaat"
        fiche.Waarden("call_id") = Guid.NewGuid().ToString("N").Substring(0, 10)
        Dim bewaard = Await personeel.BewaarAsync(fiche, False)
        Assert.Equal("", bewaard.Fout)
        Dim mw = bewaard.Id
        Using c = Await db.OpenAsync()
            Await c.ExecuteAsync("UPDATE TALTENIX.employee SET grossWage = 25, addition = 20 WHERE id = @mw", New With {mw})
        End Using
        Dim lijn As New UrenLijn With {.ProjectId = project, .Looncode = 1,
                                       .Van1 = New TimeSpan(7, 30, 0), .Tot1 = New TimeSpan(12, 0, 0),
                                       .Van2 = New TimeSpan(12, 30, 0), .Tot2 = New TimeSpan(16, 0, 0)}
        Assert.Equal((1, ""), Await New SqlUren(db).PloegAsync(lijn, {mw}, {Date.Today}))

        Dim p = (Await projecten.HaalAsync(project)).Kort

        ' Kost: 300 + 50 + 8 × 30 = 590, waarvan 240 arbeid over 8 uren.
        Assert.Equal(590, p.Kost, 2)
        Assert.Equal(8, p.UrenGepresteerd, 2)
        Assert.Equal(240, p.KostArbeid, 2)
        ' Het budget (1200) blijft de verwachte eindkost: de arbeid zonder budget gaat af van wat er nog te maken is,
        ' verdeeld naar het restbudget (700 materiaal, 150 diversen): (850 − 240) × 700/850 = 502,35.
        Dim materiaal = p.Kostsoorten.Single(Function(k) k.KostsoortId = 1)
        Assert.Equal((1000.0, 300.0), (materiaal.Budget, materiaal.Werkelijk))
        Assert.Equal(502.35, materiaal.NogTeMaken, 2)
        Assert.Equal(1200, p.VerwachteEindkost, 2)
        ' Enkel de doorgerekende kost is omzet: 450 tegenover 1200 geeft een verlies van 750.
        Assert.Equal(450, p.Verkoop, 2)
        Assert.Equal(-750, p.VerwachteMarge, 2)
        Assert.Equal("Verlieslatend", p.Gezondheid)
    End Function

    ''' <summary>Kosten ingeven (ProjectFicheView): with one line in the list and a typed line whose quantity is not a
    ''' number, Doorboeken keeps the dialog open with the message, and nothing is booked yet.</summary>
    <AvaloniaFact>
    Public Async Function EenGetypteLijnDieNietKloptHoudtHetDoorboekenTegen() As Task
        Dim d = Await Part005BeheerTests.DienstenAsync()
        Dim project = Await ProjectAsync(Await KlantAsync("Klant Kosten"))
        Dim laag As New Grid With {.IsVisible = False}
        Dim venster As New Window
        Dim namen As New NameScope
        NameScope.SetNameScope(venster, namen)
        namen.Register("DialoogLaag", laag)
        Dim scherm As New Border
        Dim basis As New Grid
        basis.Children.Add(scherm)
        basis.Children.Add(laag)
        venster.Content = basis
        venster.Show()
        Dim knop = Function(tekst As String) laag.GetLogicalDescendants().OfType(Of Button)().FirstOrDefault(Function(b) tekst.Equals(b.Content))
        Dim taak = KostenIngeven.ToonAsync(scherm, d, project)
        For wacht = 1 To 200
            If knop("Lijn toevoegen") IsNot Nothing OrElse taak.IsCompleted Then Exit For
            Await Task.Delay(25)
        Next
        Dim vakken = laag.GetLogicalDescendants().OfType(Of TextBox)().ToList()
        Dim i = vakken.FindIndex(Function(t) t.Watermark = "Omschrijving")
        ' Omschrijving, aantal, eenheid, kost: in this order on the second row.
        vakken(i).Text = "Kabel" : vakken(i + 1).Text = "2" : vakken(i + 3).Text = "10"
        knop("Lijn toevoegen").RaiseEvent(New RoutedEventArgs(Button.ClickEvent))
        vakken(i).Text = "Buis" : vakken(i + 1).Text = "twee"
        knop("Doorboeken naar het project").RaiseEvent(New RoutedEventArgs(Button.ClickEvent))
        For wacht = 1 To 40
            If taak.IsCompleted Then Exit For
            Await Task.Delay(25)
        Next
        Assert.False(taak.IsCompleted)
        Assert.Contains(laag.GetLogicalDescendants().OfType(Of TextBlock)(), Function(t) t.Text = "Vul een aantal in.")
        Assert.Equal("Buis", vakken(i).Text)
        Assert.Equal(0, (Await New SqlProjecten(StandIn.Database()).HaalAsync(project)).Kort.Kost, 2)
        knop("Annuleren").RaiseEvent(New RoutedEventArgs(Button.ClickEvent))
        Assert.Equal((0, ""), Await taak)
    End Function

    <Fact>
    Public Async Function EenVorderingMetPFormuleWordtHerzienEnGefactureerd() As Task
        Dim db = StandIn.Database()
        Dim project = Await ProjectAsync(Await KlantAsync("Klant Vordering"))
        Dim offerte = "0V" & project
        Using c = Await db.OpenAsync()
            Await c.ExecuteAsync("
INSERT INTO TALTENIX.estimate (id, descr, [date], total_price, fl_approved) VALUES (@offerte, N'Ruwbouw', '2041-03-01', 2700, 1);
INSERT INTO TALTENIX.estimate_item (estimate_id, seq_nr, estimate_position, title, descr, unit, quantity, unit_price, total_price, fl_approved, fl_variant)
VALUES (@offerte, 1, N'1.1', N'P', N'Metselwerk', N'm2', 100, 25, 2500, 1, 0), (@offerte, 2, N'1.2', N'P', N'Lateien', N'st', 10, 20, 200, 1, 0);",
                New With {offerte})
        End Using
        Dim vorderingen As New SqlVorderingen(db)
        Await vorderingen.KoppelAsync(project, offerte, WerkSoort.Basis)
        ' Het dossier: 5 % aftrek op de basis en de P-formule p = P × (0,4 · s/S + 0,4 · i/I + 0,2).
        Dim dossier = Await vorderingen.DossierAsync(project)
        dossier.AftrekBasis = 5
        dossier.Formule = New Herzieningsformule With {.Code = Herzieningsformule.P, .BasisS = 36.588}
        dossier.Formule.ZetWaarde("i2021", 141.64)
        Await vorderingen.BewaarDossierAsync(dossier)
        ' De indexen van mei 2041 (s) en april 2041 (I-2021, de maand ervoor), zoals IndexenView ze bewaart.
        Await vorderingen.BewaarIndexenAsync({New IndexMaand With {.Jaar = 2041, .Maand = 5, .S = 39.055},
                                              New IndexMaand With {.Jaar = 2041, .Maand = 4, .I2021 = 143.83}})

        Dim v = Await vorderingen.NieuweVorderingAsync(project)
        v.Van = New Date(2041, 5, 1) : v.Tot = New Date(2041, 5, 31)
        ' In het raster: 40 m² metselwerk, de lateien volledig en niet herzienbaar.
        Dim rijen = v.Lijnen.Select(Function(l) New VorderingRij(l)).ToList()
        rijen(0).Nu = "40"
        rijen(1).Procent = "100%"
        rijen(1).Herzienbaar = False
        ' Het concept zoals VorderingView het maakt: de indexen van de maand, dan rekenen.
        dossier = Await vorderingen.DossierAsync(project)
        Dim h = dossier.Formule.NieuweHerziening()
        For Each t In h.Termen.Where(Function(x) x.Reeks <> "")
            Dim maand = v.IndexMaand.AddMonths(t.MaandVerschuiving)
            t.Huidig = (Await vorderingen.ReeksWaardeAsync(If(t.Reeks = "LOON", dossier.Formule.LoonReeks, t.Reeks), maand.Year, maand.Month)).GetValueOrDefault()
        Next
        h.Reken()
        v.Herziening = h
        Assert.Equal(1, Await vorderingen.BewaarVorderingAsync(v))

        ' HC = 0,42697 + 0,40618 + 0,2 = 1,03315; herziening 1000 × 1,03315 − 1000 = 33,15 (niet op de 200 lateien).
        Assert.Equal(1.03315, h.HC, 5)
        Assert.Equal(33.15, h.BedragBasis, 2)
        ' (1000 + 200 + 33,15) × 0,95
        Assert.Equal(1171.49, Assert.Single((Await vorderingen.DossierAsync(project)).Vorderingen).Totaal, 2)
        Dim bewaard = Await vorderingen.VorderingAsync(project, 1)
        Assert.Equal({40.0, 10.0}, bewaard.Lijnen.Select(Function(l) l.Uitgevoerd))

        Dim facturen As New SqlFacturen(db)
        Dim factuur = Await facturen.VorderingFacturerenAsync(project, 1)
        Assert.Equal("", factuur.Fout)
        Assert.Equal(1171.49, Await FactuurExclAsync(factuur.Nummer), 2)
        Assert.Equal("Vordering 1 is al gefactureerd.", (Await facturen.VorderingFacturerenAsync(project, 1)).Fout)
        Dim fout = Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() vorderingen.BewaarVorderingAsync(bewaard))
        Assert.Contains("al gefactureerd", fout.Message)
        ' The hand-made quote goes again, so the program's quote numbering (MAX(id)) never continues from it on a fresh stand-in.
        Using c = Await db.OpenAsync()
            Await c.ExecuteAsync("DELETE FROM TALTENIX.estimate_item WHERE estimate_id = @offerte; DELETE FROM TALTENIX.estimate WHERE id = @offerte", New With {offerte})
        End Using
    End Function

    ''' <summary>A contract of 250 per quarter from 1 January 2040, saved with its invoice calendar filled.</summary>
    Private Shared Async Function ContractAsync(onderhoud As SqlOnderhoud, naam As String, indexeren As Boolean) As Task(Of String)
        Dim c = Await onderhoud.NieuwAsync(Await KlantAsync(naam))
        c.Datum = New Date(2040, 1, 15) : c.StartFacturatie = New Date(2040, 1, 1)
        c.FacturenPerJaar = 4 : c.Bedrag = 250 : c.Duurtijd = 1 : c.Indexeren = indexeren
        c.FactuurOmschrijving = "Onderhoud verwarming"
        Dim id = Await onderhoud.BewaarAsync(c)
        Assert.Equal((4, ""), Await onderhoud.KalenderAanvullenAsync(id, True))
        Return id
    End Function

    ''' <summary>The planned invoices of one contract through the given date, as rows of the to-invoice panel.</summary>
    Private Shared Async Function TeFacturerenAsync(onderhoud As SqlOnderhoud, contract As String, tot As Date) As Task(Of List(Of TeFacturerenRij))
        Return (Await onderhoud.TeFacturerenAsync(tot)).Where(Function(f) f.ContractId = contract).Select(Function(f) New TeFacturerenRij(f)).ToList()
    End Function

    <Fact>
    Public Sub EenVorderingsaantalMetDuizendtalpuntBlijftBijOngewijzigdeCel()
        ' The claim grid shows 1250 as "1.250"; committing those cells unchanged keeps 1250.
        Dim rij As New VorderingRij(New VorderingLijn With {.Titel = "P", .Hoeveelheid = 2000, .Nu = 1250})
        Assert.Equal("1.250", rij.Nu)
        rij.Nu = rij.Nu
        Assert.Equal(1250.0, rij.Lijn.Nu)
        rij.Cumul = rij.Cumul
        Assert.Equal(1250.0, rij.Lijn.Uitgevoerd)
    End Sub

    <Fact>
    Public Async Function EenOnderhoudscontractWordtPerPeriodeGefactureerd() As Task
        Dim onderhoud As New SqlOnderhoud(StandIn.Database())
        Dim contract = Await ContractAsync(onderhoud, "Klant Onderhoud", False)

        ' Tot en met juni: de eerste twee kwartalen, beide aangevinkt.
        Dim rijen = Await TeFacturerenAsync(onderhoud, contract, New Date(2040, 6, 30))
        Assert.Equal({New Date(2040, 1, 1), New Date(2040, 4, 1)}, rijen.Select(Function(r) r.Datum))
        Assert.All(rijen, Sub(r) Assert.True(r.Gekozen))
        Dim keuze = rijen.Where(Function(r) r.Gekozen AndAlso r.KanFactureren).Select(Function(x) (x.Contract, x.Rij.Datum)).ToList()
        Dim res = Await onderhoud.FacturerenAsync(keuze)

        Assert.Empty(res.Overgeslagen)
        Assert.Equal({250.0, 250.0}, res.Facturen.Select(Function(f) f.Item4))
        Assert.Equal(250, Await FactuurExclAsync(res.Facturen(0).Item3), 2)
        Using c = Await StandIn.Database().OpenAsync()
            Dim tekst = Await c.ExecuteScalarAsync(Of String)("SELECT CAST(descr AS nvarchar(max)) FROM TALTENIX.invoice_line WHERE invoice_id = @nr AND type = 1", New With {.nr = res.Facturen(0).Item3})
            Assert.Contains("Periode 01/01/2040 - 31/03/2040", tekst)
        End Using
        ' Gefactureerd staan ze niet meer te factureren, en een tweede keer factureren slaat ze over.
        Assert.Empty(Await TeFacturerenAsync(onderhoud, contract, New Date(2040, 6, 30)))
        Dim opnieuw = Await onderhoud.FacturerenAsync(keuze)
        Assert.Empty(opnieuw.Facturen)
        Assert.All(opnieuw.Overgeslagen, Sub(o) Assert.Equal("al gefactureerd", o.Item3))
    End Function

    <Fact>
    Public Async Function EenGeindexeerdContractVolgtDeLoonindexEnSlaatEenMaandZonderIndexOver() As Task
        Dim db = StandIn.Database()
        Dim onderhoud As New SqlOnderhoud(db)
        Await onderhoud.BewaarCoefficientenAsync(0.8, 0.2)
        ' So = s van januari 2040 (de contractdatum), Sn = s van de maand vóór de factuur; december 2039 ontbreekt.
        Await New SqlVorderingen(db).BewaarIndexenAsync({New IndexMaand With {.Jaar = 2040, .Maand = 1, .S = 100},
                                                         New IndexMaand With {.Jaar = 2040, .Maand = 3, .S = 110}})
        Dim contract = Await ContractAsync(onderhoud, "Klant Index", True)

        Dim rijen = Await TeFacturerenAsync(onderhoud, contract, New Date(2040, 4, 30))
        ' Januari kan niet geïndexeerd worden: niet te kiezen in het paneel.
        Assert.False(rijen(0).KanFactureren)
        Assert.False(rijen(0).Gekozen)
        Assert.Equal("geen loonindex s voor 12/2039", rijen(0).Opmerking)
        ' April: 250 × (0,8 × 110/100 + 0,2) = 270.
        Assert.Equal(270, rijen(1).TeFactureren.Value, 2)
        Dim res = Await onderhoud.FacturerenAsync(rijen.Where(Function(r) r.Gekozen AndAlso r.KanFactureren).Select(Function(x) (x.Contract, x.Rij.Datum)))

        Assert.Equal((New Date(2040, 4, 1), 270.0), (res.Facturen.Single().Item2, res.Facturen.Single().Item4))
        Assert.Equal(270, Await FactuurExclAsync(res.Facturen.Single().Item3), 2)
    End Function

    ''' <summary>"Andere klant…" on a new contract: the contract takes the new customer's VAT type and the customer's own
    ''' address, not what the previous customer had in those boxes.</summary>
    <AvaloniaFact>
    Public Async Function EenAndereKlantOpHetContractBrengtZijnBtwTypeEnAdresMee() As Task
        Dim eerste = Await KlantAsync("Klant Voor Wissel")
        Dim andere = Await KlantAsync("Klant Na Wissel")
        Using c = Await StandIn.Database().OpenAsync()
            Await c.ExecuteAsync("INSERT INTO TALTENIX.relation_delivery (relation_id, seq_nr, name, street, city, fl_active) VALUES (@eerste, 1, N'Werf', N'Dorp 2', N'Gent', 1);
UPDATE TALTENIX.relation SET vat_type = 3, name = @naam WHERE id = @andere", New With {eerste, andere, .naam = $"Wisselklant {andere}"})
        End Using
        Dim scherm As New OnderhoudFicheView(Await Part005BeheerTests.DienstenAsync(), "", eerste)
        Dim venster As New Window With {.Content = scherm}
        venster.Show()
        Await scherm.Geladen
        Dim vak = Function(naam As String) CType(GetType(OnderhoudFicheView).GetField(naam, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(scherm), ComboBox)
        ' The first customer's delivery address "Werf" is chosen as installation address.
        vak("_adres").SelectedIndex = vak("_adres").ItemCount - 1
        Dim zoeker = scherm.GetLogicalDescendants().OfType(Of ZoekVak)().First(Function(z) z.Watermark = "Andere klant…")
        zoeker.Typ($"Wisselklant {andere}")
        For wacht = 1 To 200
            If zoeker.HeeftResultaten Then Exit For
            Await Task.Delay(50)
        Next
        Dim voorheen = vak("_btwType")
        zoeker.KiesEerste()
        For wacht = 1 To 200
            If vak("_btwType") IsNot voorheen Then Exit For
            Await Task.Delay(50)
        Next

        Assert.Equal(3, CType(vak("_btwType").SelectedItem, PrivoNix.Relaties.Keuze).Waarde)
        Assert.Equal(0, CType(vak("_adres").SelectedItem, PrivoNix.Relaties.Keuze).Waarde)
    End Function

    ''' <summary>Two plan lines with the same text (as "+ Lijn" makes after a removal): the later one, edited and chosen, is
    ''' the one "Factuur maken…" offers after the save, with its own amount.</summary>
    <AvaloniaFact>
    Public Async Function DeGekozenVanTweeGelijkePlanlijnenWordtGefactureerd() As Task
        Dim project = Await ProjectAsync(Await KlantAsync("Klant Deelfactuur"))
        Dim facturen As New SqlFacturen(StandIn.Database())
        Dim plan = Await facturen.FacturenplanAsync(project)
        plan.Lijnen = New List(Of Planlijn) From {New Planlijn With {.Omschrijving = "Deelfactuur 2", .Datum = Date.Today, .Bedrag = 100},
                                                  New Planlijn With {.Omschrijving = "Deelfactuur 2", .Datum = Date.Today, .Bedrag = 200}}
        Assert.Equal("", Await facturen.BewaarFacturenplanAsync(plan))

        Dim paneel As New ProjectFacturatiePaneel(Await Part005BeheerTests.DienstenAsync(), project)
        Dim laag As New Grid With {.IsVisible = False}
        Dim venster As New Window
        Dim namen As New NameScope
        NameScope.SetNameScope(venster, namen)
        namen.Register("DialoogLaag", laag)
        Dim basis As New Grid
        basis.Children.Add(paneel)
        basis.Children.Add(laag)
        venster.Content = basis
        venster.Show()
        Dim tabel As DataGrid = Nothing
        For wacht = 1 To 200
            tabel = paneel.GetLogicalDescendants().OfType(Of DataGrid)().FirstOrDefault()
            If tabel IsNot Nothing Then Exit For
            Await Task.Delay(50)
        Next
        ' The second line gets 250 and is chosen; then Factuur maken… (which saves first).
        Dim rijen = tabel.ItemsSource.Cast(Of Object)().ToList()
        rijen(1).BedragTekst = "250"
        tabel.SelectedIndex = 1
        paneel.GetLogicalDescendants().OfType(Of Button)().First(Function(b) "Factuur maken…".Equals(b.Content)) _
            .RaiseEvent(New RoutedEventArgs(Button.ClickEvent))
        Dim vraag As TextBlock = Nothing
        For wacht = 1 To 200
            vraag = laag.GetLogicalDescendants().OfType(Of TextBlock)().FirstOrDefault(Function(t) If(t.Text, "").StartsWith("Er komt een factuur"))
            If vraag IsNot Nothing Then Exit For
            Await Task.Delay(50)
        Next
        Assert.Contains(Fmt.Prijs(250), vraag.Text)
        laag.GetLogicalDescendants().OfType(Of Button)().First(Function(b) "Annuleren".Equals(b.Content)) _
            .RaiseEvent(New RoutedEventArgs(Button.ClickEvent))
    End Function

End Class
