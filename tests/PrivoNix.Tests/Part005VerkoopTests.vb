Imports Dapper
Imports PrivoNix.Data.Documenten
Imports PrivoNix.Documenten

''' <summary>
''' The sales documents against the SQL Server stand-in, through the classes the document editor and its
''' actions call: an invoice with two article lines and its totals, a delivery note, a work order and an order
''' confirmation invoiced into an invoice (Leveringsbonnen/Werkbonnen "factureren", the line selection of a bon or an
''' order), a sales quote converted into an order confirmation and into an invoice. Each test makes its own customer.
''' </summary>
Public Class Part005VerkoopTests

    ''' <summary>A new id for a table whose id the program does not number itself.</summary>
    Private Shared Async Function NieuwIdAsync(tabel As String) As Task(Of Integer)
        ' The next id is the highest id plus one, and ISNULL turns an empty table into 1.
        Using c = Await StandIn.Database().OpenAsync()
            Return Await c.ExecuteScalarAsync(Of Integer)($"SELECT ISNULL(MAX(id), 0) + 1 FROM TALTENIX.{tabel}")
        End Using
    End Function

    Friend Shared Async Function KlantAsync(naam As String) As Task(Of Integer)
        ' The customer gets that id, the ref "K" followed by the id, and fixed address and type
        ' fields; the id is returned for the documents' NieuwAsync calls.
        Dim id = Await NieuwIdAsync("relation")
        Using c = Await StandIn.Database().OpenAsync()
            Await c.ExecuteAsync("INSERT INTO TALTENIX.relation (id, name, ref, tp_customer, street, zipcode, city, country, vat_type) VALUES (@id, @naam, @ref, 1, N'Kerkstraat 1', N'9000', N'Gent', 1, 1)",
                                 New With {id, naam, .ref = $"K{id}"})
        End Using
        Return id
    End Function

    ''' <summary>The id of a VAT code with this percentage (system database), made when there is none.</summary>
    Private Shared Async Function BtwCodeAsync(pct As Double) As Task(Of Integer)
        Dim db = StandIn.Database()
        Using c = Await db.OpenAsync()
            ' The lowest-id code with this percentage is reused; ISNULL turns "none found" into 0,
            ' which the next line reads as absent.
            Dim id = Await c.ExecuteScalarAsync(Of Integer)($"SELECT ISNULL(MIN(id), 0) FROM {db.Sys}vat_code WHERE percentage = @pct", New With {pct})
            If id <> 0 Then Return id
            ' When there is none, a code with the next id is added to the vat_code table behind
            ' the db.Sys prefix.
            id = Await c.ExecuteScalarAsync(Of Integer)($"SELECT ISNULL(MAX(id), 0) + 1 FROM {db.Sys}vat_code")
            Await c.ExecuteAsync($"INSERT INTO {db.Sys}vat_code (id, country, percentage) VALUES (@id, 1, @pct)", New With {id, pct})
            Return id
        End Using
    End Function

    ''' <summary>A line of an article with this code (TALTENIX.material, made once per code) at 21 % unless told.</summary>
    Friend Shared Async Function LijnAsync(code As String, aantal As Double, prijs As Double, Optional btwPct As Double = 21) As Task(Of DocumentLijn)
        Dim id As Integer
        Using c = Await StandIn.Database().OpenAsync()
            ' The article is looked up by code and made only once; later calls with the same code
            ' reuse it, so its costprice stays at half the price given on the first call.
            id = Await c.ExecuteScalarAsync(Of Integer)("SELECT ISNULL(MIN(id), 0) FROM TALTENIX.material WHERE call_id = @code", New With {code})
            If id = 0 Then
                id = Await NieuwIdAsync("material")
                Await c.ExecuteAsync("INSERT INTO TALTENIX.material (id, call_id, descr_l1, unit, costprice) VALUES (@id, @code, @code, N'st', @kost)",
                                     New With {id, code, .kost = prijs / 2})
            End If
        End Using
        ' The line is only built in memory; it is stored with the document it is added to when
        ' that document is saved.
        Return New DocumentLijn With {.ArtikelId = id, .ArtikelType = 1, .Artikelcode = code, .Omschrijving = code, .Aantal = aantal,
                                      .Eenheid = "st", .Eenheidsprijs = prijs, .BtwCode = Await BtwCodeAsync(btwPct), .BtwType = 1}
    End Function

    Private Shared Function Codes(d As Verkoopdocument) As IEnumerable(Of String)
        ' Text lines are left out, so the comparisons see only article codes, in the document's
        ' line order.
        Return d.Lijnen.Where(Function(l) Not l.IsTekstlijn).Select(Function(l) l.Artikelcode)
    End Function

    <Fact>
    Public Async Function EenFactuurMetTweeLijnenHeeftDeJuisteTotalen() As Task
        Dim facturen As New SqlFacturen(StandIn.Database())
        Dim f = Await facturen.NieuwAsync(Await KlantAsync("Klant Totalen"), FactuurSoort.Factuur)
        ' KABEL gives 10 × 2.5 = 25 and BOEK gives 3 × 20 = 60, at 6 % VAT through the optional
        ' argument.
        f.Lijnen.Add(Await LijnAsync("KABEL", 10, 2.5))
        f.Lijnen.Add(Await LijnAsync("BOEK", 3, 20, 6))

        Dim bewaard = Await facturen.BewaarAsync(f)

        Assert.Equal("", bewaard.Fout)
        Dim geladen = Await facturen.HaalAsync(bewaard.Nummer, FactuurSoort.Factuur)
        Assert.Equal({"KABEL", "BOEK"}, Codes(geladen))
        ' 25 at 21 % and 60 at 6 %: the editor's totals and the stored ones agree
        Dim t = Rekenen.Totalen(geladen.Lijnen, (Await facturen.KeuzelijstenAsync()).BtwCodes)
        Assert.Equal(85, t.Excl, 2)
        ' 25 × 21 % = 5.25 and 60 × 6 % = 3.6, so the VAT totals 8.85.
        Assert.Equal(5.25 + 3.6, t.Btw, 2)
        Assert.Equal(85, geladen.TotaalExcl, 2)
        ' 85 excl plus 8.85 VAT gives 93.85 incl.
        Assert.Equal(93.85, geladen.TotaalIncl, 2)
    End Function

    <Fact>
    Public Async Function EenLeveringsbonWordtGefactureerd() As Task
        Dim db = StandIn.Database()
        Dim klant = Await KlantAsync("Klant Levering")
        Dim bonnen As New SqlLeveringsbonnen(db)
        Dim bon = Await bonnen.NieuwAsync(klant)
        bon.Lijnen.Add(Await LijnAsync("BUIS", 4, 12.5))
        bon.Lijnen.Add(Await LijnAsync("BOCHT", 8, 1.25))
        Dim nummer = (Await bonnen.BewaarAsync(bon)).Nummer
        Dim facturen As New SqlFacturen(db)

        ' The call takes a list of bon numbers and returns the invoices made and the bons skipped;
        ' here one bon must give exactly one invoice.
        Dim r = Await facturen.DoorboekenAsync({nummer}, 0)

        Dim gemaakt = Assert.Single(r.Facturen)
        Assert.Equal(FactuurSoort.Factuur, gemaakt.Soort)
        Dim f = Await facturen.HaalAsync(gemaakt.Nummer, FactuurSoort.Factuur)
        Assert.Equal(klant, f.RelatieId)
        Assert.Equal({"BUIS", "BOCHT"}, Codes(f))
        ' BUIS gives 4 × 12.5 = 50 and BOCHT gives 8 × 1.25 = 10, so 60 excl; 21 % adds 12.6, so
        ' 72.6 incl.
        Assert.Equal(60, f.TotaalExcl, 2)
        Assert.Equal(72.6, f.TotaalIncl, 2)
        Assert.True((Await bonnen.HaalAsync(nummer)).IsDoorgeboekt)
        ' an invoiced bon is skipped the next time, with its reason
        Dim opnieuw = Await facturen.DoorboekenAsync({nummer}, 0)
        Assert.Empty(opnieuw.Facturen)
        Assert.NotEmpty(opnieuw.Overgeslagen)
    End Function

    <Fact>
    Public Async Function GekozenLijnenVanEenLeveringsbonWordenGefactureerdEnDeRestBlijftOpen() As Task
        Dim db = StandIn.Database()
        Dim bonnen As New SqlLeveringsbonnen(db)
        Dim bon = Await bonnen.NieuwAsync(Await KlantAsync("Klant Deellevering"))
        bon.Lijnen.Add(Await LijnAsync("EERSTE", 1, 100))
        bon.Lijnen.Add(Await LijnAsync("TWEEDE", 2, 50))
        Dim nummer = (Await bonnen.BewaarAsync(bon)).Nummer
        Dim eerste = (Await bonnen.HaalAsync(nummer)).Lijnen.Single(Function(l) l.Artikelcode = "EERSTE")
        Dim facturen As New SqlFacturen(db)

        ' Only the EERSTE line, chosen by its stored Volgnr, goes to the invoice.
        Dim r = Await facturen.BonDoorboekenAsync(nummer, {eerste.Volgnr}, 0)

        Dim f = Await facturen.HaalAsync(Assert.Single(r.Facturen).Nummer, FactuurSoort.Factuur)
        Assert.Equal({"EERSTE"}, Codes(f))
        Dim na = Await bonnen.HaalAsync(nummer)
        ' The bon as a whole stays open while a line is left; the carried-over flag is kept for
        ' each line separately.
        Assert.False(na.IsDoorgeboekt)
        Assert.True(na.Lijnen.Single(Function(l) l.Artikelcode = "EERSTE").IsDoorgeboekt)
        Assert.False(na.Lijnen.Single(Function(l) l.Artikelcode = "TWEEDE").IsDoorgeboekt)
    End Function

    <Fact>
    Public Async Function EenWerkbonWordtGefactureerd() As Task
        Dim db = StandIn.Database()
        Dim werkbonnen As New SqlWerkbonnen(db)
        Dim wb = Await werkbonnen.NieuwAsync(Await KlantAsync("Klant Werkbon"))
        wb.Lijnen.Add(Await LijnAsync("ZEKERING", 3, 10))
        Dim bewaard = Await werkbonnen.BewaarAsync(wb)
        Assert.Equal("", bewaard.Fout)
        Dim facturen As New SqlFacturen(db)

        Dim r = Await facturen.WerkbonnenDoorboekenAsync({bewaard.Nummer}, 0)

        Dim f = Await facturen.HaalAsync(Assert.Single(r.Facturen).Nummer, FactuurSoort.Factuur)
        ' Quantity and unit price reach the invoice unchanged, so 3 × 10 gives the 30 excl checked
        ' next.
        Assert.Contains(f.Lijnen, Function(l) l.Artikelcode = "ZEKERING" AndAlso l.Aantal = 3 AndAlso l.Eenheidsprijs = 10)
        Assert.Equal(30, f.TotaalExcl, 2)
        ' A work order shows it was invoiced through IsGefactureerd, where a delivery note uses
        ' IsDoorgeboekt.
        Assert.True((Await werkbonnen.HaalAsync(bewaard.Nummer)).IsGefactureerd)
    End Function

    <Fact>
    Public Async Function GekozenLijnenVanEenOrderbevestigingWordenGefactureerd() As Task
        Dim db = StandIn.Database()
        Dim orders As New SqlOrderbevestigingen(db)
        Dim order = Await orders.NieuwAsync(Await KlantAsync("Klant Order"))
        order.Lijnen.Add(Await LijnAsync("POMP", 1, 250))
        order.Lijnen.Add(Await LijnAsync("FILTER", 2, 15))
        Dim nummer = (Await orders.BewaarAsync(order)).Nummer
        Dim pomp = (Await orders.HaalAsync(nummer)).Lijnen.Single(Function(l) l.Artikelcode = "POMP")
        Dim facturen As New SqlFacturen(db)

        ' Unlike BonDoorboekenAsync, this call takes the chosen line numbers as its last argument.
        Dim r = Await facturen.OrderNaarFactuurAsync(nummer, 0, {pomp.Volgnr})

        Assert.Equal("", r.Fout)
        Assert.Equal({"POMP"}, Codes(Await facturen.HaalAsync(r.Nummer, FactuurSoort.Factuur)))
        ' the filter line is still to be invoiced
        Assert.Equal(1, Await facturen.OrderTeFacturerenAsync(nummer))
    End Function

    ''' <summary>
    ''' A shared quote setup: KAST 1 × 400 and PLANK 5 × 20, 500 excl, saved without error; the
    ''' quote's number is returned.
    ''' </summary>
    Private Shared Async Function OfferteAsync(db As PrivoNix.Data.TaltenixDatabase, klant As Integer) As Task(Of String)
        Dim offertes As New SqlVerkoopoffertes(db)
        Dim o = Await offertes.NieuwAsync(klant)
        o.Lijnen.Add(Await LijnAsync("KAST", 1, 400))
        o.Lijnen.Add(Await LijnAsync("PLANK", 5, 20))
        Dim bewaard = Await offertes.BewaarAsync(o)
        Assert.Equal("", bewaard.Fout)
        Return bewaard.Nummer
    End Function

    <Fact>
    Public Async Function EenVerkoopofferteWordtEenOrderbevestiging() As Task
        Dim db = StandIn.Database()
        Dim klant = Await KlantAsync("Klant Offerte")
        Dim nummer = Await OfferteAsync(db, klant)
        Dim orders As New SqlOrderbevestigingen(db)

        ' The quote is turned into an order confirmation with the dossier option switched off.
        Dim r = Await orders.UitVerkoopofferteAsync(nummer, New DoorboekOpties With {.DossierMaken = False})

        Assert.Equal("", r.Fout)
        Dim order = Await orders.HaalAsync(r.Nummer)
        Assert.Equal(klant, order.RelatieId)
        Assert.Equal({"KAST", "PLANK"}, Codes(order))
        Dim offerte = Await New SqlVerkoopoffertes(db).HaalAsync(nummer)
        ' After a full conversion, the quote counts as fully converted and each of its lines as
        ' carried over.
        Assert.True(offerte.IsVolledigOmgezet)
        Assert.All(offerte.Lijnen, Sub(l) Assert.True(l.IsDoorgeboekt))
    End Function

    <Fact>
    Public Async Function EenVerkoopofferteWordtEenFactuur() As Task
        Dim db = StandIn.Database()
        Dim nummer = Await OfferteAsync(db, Await KlantAsync("Klant Offerte Factuur"))

        Dim r = Await New SqlVerkoopoffertes(db).OmzettenAsync(nummer, OfferteDoel.Factuur, 0)

        Assert.Equal("", r.Fout)
        Dim f = Await New SqlFacturen(db).HaalAsync(r.Nummer, FactuurSoort.Factuur)
        Assert.Equal({"KAST", "PLANK"}, Codes(f))
        ' 500 excl at 21 % VAT gives 605 incl.
        Assert.Equal(605, f.TotaalIncl, 2)
    End Function

    ''' <summary>Versions 3 (now), 2 and 1 of a document, whose differences wait until the test answers them.</summary>
    Private Class TraagVerschil
        Implements IVersies
        ''' <summary>
        ''' Holds one completion source per version id, made when the dialog asks for that version's
        ''' differences; the test completes them in the order it chooses, which is how a late answer
        ''' is staged.
        ''' </summary>
        Public ReadOnly Vragen As New Dictionary(Of Long, TaskCompletionSource(Of List(Of VersieVerschil)))
        Public Function LijstAsync(soort As String, nummer As String) As Task(Of List(Of DocumentVersie)) Implements IVersies.LijstAsync
            ' Returns three versions with ids 3, 2 and 1, in that order, each dated today plus its
            ' id in days.
            Return Task.FromResult({3L, 2L, 1L}.Select(Function(id) New DocumentVersie With {.Id = id, .Tijd = Date.Today.AddDays(id)}).ToList())
        End Function
        Public Function VerschilAsync(soort As String, nummer As String, versieId As Long) As Task(Of List(Of VersieVerschil)) Implements IVersies.VerschilAsync
            ' A second request for the same version replaces the earlier source.
            Vragen(versieId) = New TaskCompletionSource(Of List(Of VersieVerschil))
            Return Vragen(versieId).Task
        End Function
        Public Function KanTerugzettenAsync(soort As String, nummer As String) As Task(Of String) Implements IVersies.KanTerugzettenAsync
            Return Task.FromResult("")
        End Function
        Public Function VastleggenAsync(soort As String, nummer As String, bron As String) As Task(Of Boolean) Implements IVersies.VastleggenAsync
            ' The members this test does not reach throw.
            Throw New NotImplementedException()
        End Function
        Public Function TerugzettenAsync(soort As String, nummer As String, versieId As Long) As Task(Of String) Implements IVersies.TerugzettenAsync
            Throw New NotImplementedException()
        End Function
        Public Function OfferteLijnenAsync(nummer As String, versieId As Long) As Task(Of List(Of PrivoNix.Offertes.OfferteLijn)) Implements IVersies.OfferteLijnenAsync
            Throw New NotImplementedException()
        End Function
    End Class

    ''' <summary>Versiegeschiedenis: version 1 is chosen while version 2's differences still load; version 2's
    ''' late answer does not replace version 1's differences.</summary>
    <Avalonia.Headless.XUnit.AvaloniaFact>
    Public Async Function EenLaatVerschilVanEenVorigeKeuzeVervangtHetGetoondeNiet() As Task
        Dim d = Await Part005BeheerTests.DienstenAsync()
        Dim versies As New TraagVerschil
        ' The private _Versies field of Diensten is set through reflection so that the dialog uses
        ' this fake; the field name has to match.
        GetType(PrivoNix.App.Diensten).GetField("_Versies", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(d, versies)
        Dim vanaf As New Avalonia.Controls.Border
        Dim laag = StandIn.ToonMetDialoogLaag(vanaf)
        ' The dialog task is not awaited yet, because it ends only when "Sluiten" is clicked
        ' below.
        Dim open = PrivoNix.App.Versiegeschiedenis.ToonAsync(vanaf, d, "factuur", "F1", True)
        Dim teksten = Function() Avalonia.LogicalTree.LogicalExtensions.GetLogicalDescendants(laag).OfType(Of Avalonia.Controls.TextBlock)().Select(Function(t) t.Text).ToList()
        ' Waits, for up to about two seconds, until the dialog asks for version 2's differences;
        ' that request is left unanswered.
        For wacht = 1 To 100
            If versies.Vragen.ContainsKey(2) Then Exit For
            Await Task.Delay(20)
        Next

        ' With the list ordered 3, 2, 1, index 2 is version 1, so its differences are asked for
        ' while version 2's are still pending.
        Avalonia.LogicalTree.LogicalExtensions.GetLogicalDescendants(laag).OfType(Of Avalonia.Controls.ListBox)().Single().SelectedIndex = 2
        ' Version 1 answers first with a Klant change, and the loop waits until a text starting
        ' with "Klant:" shows.
        versies.Vragen(1).SetResult(New List(Of VersieVerschil) From {New VersieVerschil With {.Waar = "Kop", .Veld = "Klant", .Toen = "A", .Nu = "B"}})
        For wacht = 1 To 100
            If teksten().Any(Function(t) t IsNot Nothing AndAlso t.StartsWith("Klant:")) Then Exit For
            Await Task.Delay(20)
        Next
        ' Version 2's late answer carries a Totaal change; the 200 ms delay gives it time to reach
        ' the screen before the texts are read.
        versies.Vragen(2).SetResult(New List(Of VersieVerschil) From {New VersieVerschil With {.Waar = "Kop", .Veld = "Totaal", .Toen = "1", .Nu = "2"}})
        Await Task.Delay(200)

        ' The texts are captured before closing, so the checks see the dialog as it was shown.
        Dim getoond = teksten()
        PrivoNix.App.Dialoog.KlikKnop(vanaf, "Sluiten")
        Await open
        Assert.Contains(getoond, Function(t) t IsNot Nothing AndAlso t.StartsWith("Klant:"))
        Assert.DoesNotContain(getoond, Function(t) t IsNot Nothing AndAlso t.StartsWith("Totaal:"))
    End Function

End Class
