Imports System.Text.Json
Imports Dapper
Imports ExcelDataReader
Imports PrivoNix.App
Imports PrivoNix.Data.Relaties
Imports PrivoNix.Lijsten
Imports PrivoNix.Relaties

''' <summary>
''' The relations screens and the shared list machinery against the SQL Server stand-in: a relation saved
''' the way RelatieFicheView saves it (SqlRelaties: NieuwAsync, BewaarAsync, HaalAsync), the Relaties list and its
''' filter (SqlRelaties.ZoekAsync, RelatiesView), and a view of that list filtered and written to Excel by
''' WeergaveExport (EigenWeergave's automatic export), read back with ExcelDataReader.
''' </summary>
Public Class Part005LijstTests

    ''' <summary>
    ''' Returns the first ten hex characters of a new GUID. Names, numbers and towns get this suffix
    ''' so runs and parallel tests never find each other's rows.
    ''' </summary>
    Private Shared Function Uniek() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    ''' <summary>The host's 21 % VAT code (seeded reference data) that the relations of these tests are given as the
    ''' fiche's VAT-rate list would.</summary>
    Private Shared ReadOnly Tarief As New Lazy(Of Task(Of Integer))(
        Async Function()
            ' The Lazy holds the Task itself, so the query runs at most once per test run and
            ' every caller awaits the same result. MIN(id) picks one code when several have
            ' percentage 21.
            Dim db = StandIn.Database()
            Using c = Await db.OpenAsync()
                Return Await c.ExecuteScalarAsync(Of Integer)($"SELECT MIN(id) FROM {db.SchemaPrefix}vat_code WHERE percentage = 21")
            End Using
        End Function)

    Private Shared Function StandInDiensten() As Diensten
        Dim poort = If(Environment.GetEnvironmentVariable("PRIVONIX_SQLPORT"), "14333")
        Return New Diensten(New Instellingen With {.Server = $"127.0.0.1,{poort}", .Database = "DEMO",
                                                   .WindowsAanmelding = False, .SqlGebruiker = "sa"})
    End Function

    ''' <summary>A new relation as the fiche makes it: the defaults of NieuwAsync, the fields filled in, then saved.</summary>
    Private Shared Async Function BewaarNieuweAsync(relaties As SqlRelaties, naam As String, gemeente As String,
                                                    Optional klant As Boolean = True, Optional leverancier As Boolean = False,
                                                    Optional archief As Boolean = False) As Task(Of Integer)
        ' Starting from NieuwAsync keeps every default a new fiche gets; only the fields set below
        ' are overwritten.
        Dim f = Await relaties.NieuwAsync()
        f.BtwCode = Await Tarief.Value
        f.Naam = naam : f.Gemeente = gemeente : f.Straat = "Kerkstraat 1" : f.Postcode = "2440"
        f.IsKlant = klant : f.IsLeverancier = leverancier : f.Gearchiveerd = archief
        ' A customer or supplier number is set only for the role the relation has, and left empty
        ' otherwise. The random suffix keeps these numbers clear of the uniqueness check tested
        ' further down.
        f.Klantnummer = If(klant, "K" & Uniek(), "") : f.Leveranciersnummer = If(leverancier, "L" & Uniek(), "")
        Dim r = Await relaties.BewaarAsync(f)
        ' An empty Fout means the save succeeded, so a failed save stops the calling test at this
        ' point.
        Assert.Equal("", r.Fout)
        Return r.Id
    End Function

    <Fact>
    Public Async Function EenRelatieWordtBewaardGewijzigdEnTeruggevonden() As Task
        Dim relaties As New SqlRelaties(StandIn.Database())
        Dim naam = "Bouwwerken " & Uniek()

        ' NieuwAsync starts a fiche as a customer, which is why the supplier role must be added
        ' explicitly later.
        Dim nieuw = Await relaties.NieuwAsync()
        Assert.True(nieuw.IsKlant)
        nieuw.BtwCode = Await Tarief.Value
        nieuw.Naam = naam : nieuw.Straat = "Markt 3" : nieuw.Postcode = "2440" : nieuw.Gemeente = "Geel"
        nieuw.Email = "info@bouw.be" : nieuw.Klantnummer = "K" & Uniek()
        Dim eerste = Await relaties.BewaarAsync(nieuw)
        Assert.Equal("", eerste.Fout)
        Assert.True(eerste.Id > 0)

        ' Saved again from the reloaded fiche (its GewijzigdOp), as the fiche does after Bewaren.
        Dim fiche = Await relaties.HaalAsync(eerste.Id)
        Assert.Equal(naam, fiche.Naam)
        Assert.Equal("Markt 3", fiche.Straat)
        Assert.Equal("info@bouw.be", fiche.Email)
        ' The fiche was reloaded, so it carries the stored GewijzigdOp. That is why this second
        ' save is expected to pass the change check.
        fiche.Gemeente = "Mol" : fiche.IsLeverancier = True : fiche.Leveranciersnummer = "L" & Uniek()
        Assert.Equal("", (Await relaties.BewaarAsync(fiche)).Fout)

        Dim terug = Await relaties.HaalAsync(eerste.Id)
        Assert.Equal("Mol", terug.Gemeente)
        ' Adding the supplier role must not drop the customer role the relation already had.
        Assert.True(terug.IsLeverancier AndAlso terug.IsKlant)
        ' The unique name makes the search return exactly one row, with archived relations
        ' excluded and at most 50 results.
        Dim gevonden = Assert.Single(Await relaties.ZoekAsync(naam, RelatieFilter.Alle, False, 50))
        Assert.Equal(eerste.Id, gevonden.Id)
    End Function

    <Fact>
    Public Async Function EenIntussenGewijzigdeRelatieWordtNietOverschreven() As Task
        ' Two copies of the same fiche are loaded. One is saved through a connection for
        ' "collega"; the other, now stale, must then be refused, and the colleague's town must
        ' stay.
        Dim relaties As New SqlRelaties(StandIn.Database())
        Dim id = Await BewaarNieuweAsync(relaties, "Dakwerken " & Uniek(), "Geel")
        Dim mijne = Await relaties.HaalAsync(id)
        Dim andere = Await relaties.HaalAsync(id)
        andere.Gemeente = "Mol"
        ' StandIn.Database("collega") saves as a different user, and the refusal message is
        ' expected to name that user.
        Assert.Equal("", (Await New SqlRelaties(StandIn.Database("collega")).BewaarAsync(andere)).Fout)

        mijne.Gemeente = "Dessel"
        Dim r = Await relaties.BewaarAsync(mijne)
        Assert.Contains("intussen gewijzigd door collega", r.Fout)
        Assert.Equal("Mol", (Await relaties.HaalAsync(id)).Gemeente)
    End Function

    <Fact>
    Public Async Function EenKlantnummerInGebruikWordtGeweigerd() As Task
        Dim relaties As New SqlRelaties(StandIn.Database())
        Dim id = Await BewaarNieuweAsync(relaties, "Eerste " & Uniek(), "Geel")
        Dim tweede = Await relaties.NieuwAsync()
        tweede.BtwCode = Await Tarief.Value
        ' Copies the customer number of the relation just saved, so the new relation collides with
        ' it.
        tweede.Naam = "Tweede " & Uniek() : tweede.Klantnummer = (Await relaties.HaalAsync(id)).Klantnummer
        Dim r = Await relaties.BewaarAsync(tweede)
        Assert.StartsWith($"Het klantnummer {tweede.Klantnummer} is al in gebruik", r.Fout)
        ' An Id of 0 means nothing was stored for the refused relation.
        Assert.Equal(0, r.Id)
    End Function

    ''' <summary>A new relation is stored with an empty remark, not with the number 0.</summary>
    <Fact>
    Public Async Function EenNieuweRelatieKrijgtEenLegeOpmerking() As Task
        Dim id = Await BewaarNieuweAsync(New SqlRelaties(StandIn.Database()), "Opmerking " & Uniek(), "Geel")
        Using c = Await StandIn.Database().OpenAsync()
            ' NULL is mapped to an empty string, so either NULL or empty text passes; only stored
            ' text such as "0" fails.
            Assert.Equal("", Await c.ExecuteScalarAsync(Of String)("SELECT ISNULL(CAST(remark AS nvarchar(max)), N'') FROM TALTENIX.relation WHERE id = @id", New With {id}))
        End Using
    End Function

    ''' <summary>
    ''' Three relations share one random town: a customer, a supplier only, and an archived
    ''' customer. The town as search text selects exactly these three.
    ''' </summary>
    <Fact>
    Public Async Function DeRelatielijstFiltertOpSoortArchiefEnAlleWoorden() As Task
        Dim relaties As New SqlRelaties(StandIn.Database())
        Dim gemeente = "Gem" & Uniek()
        Dim klant = Await BewaarNieuweAsync(relaties, "Klant Peeters", gemeente)
        Dim leverancier = Await BewaarNieuweAsync(relaties, "Groothandel Peeters", gemeente, klant:=False, leverancier:=True)
        Dim oud = Await BewaarNieuweAsync(relaties, "Oud Peeters", gemeente, archief:=True)

        ' The ids are sorted so each comparison does not depend on the order ZoekAsync returns
        ' rows in.
        Dim ids = Async Function(tekst As String, filter As RelatieFilter, archief As Boolean) _
            (Await relaties.ZoekAsync(tekst, filter, archief, 100)).Select(Function(r) r.Id).OrderBy(Function(x) x).ToArray()
        ' Without archive the archived one is absent. With the Klanten filter the supplier-only
        ' relation drops out. With archive, the archived customer comes back.
        Assert.Equal({klant, leverancier}, Await ids(gemeente, RelatieFilter.Alle, False))
        Assert.Equal({klant}, Await ids(gemeente, RelatieFilter.Klanten, False))
        Assert.Equal({leverancier}, Await ids(gemeente, RelatieFilter.Leveranciers, False))
        Assert.Equal({klant, oud}, Await ids(gemeente, RelatieFilter.Klanten, True))
        ' Every word must match somewhere: the name and the town together.
        Assert.Equal({leverancier}, Await ids("groothandel " & gemeente, RelatieFilter.Alle, True))
    End Function

    <Fact>
    Public Async Function EenGefilterdeWeergaveVanDeRelatiesGaatNaarExcel() As Task
        Dim d = StandInDiensten()
        Dim relaties As New SqlRelaties(StandIn.Database())
        Dim gemeente = "Gem" & Uniek(), elders = "Gem" & Uniek()
        Dim naamA = "Aannemer " & Uniek(), naamB = "Bakkerij " & Uniek()
        ' Two relations go in one town and a third elsewhere. The export filtered on the first
        ' town must hold exactly two records.
        Await BewaarNieuweAsync(relaties, naamA, gemeente)
        Await BewaarNieuweAsync(relaties, naamB, gemeente, klant:=False, leverancier:=True)
        Await BewaarNieuweAsync(relaties, "Chocolatier " & Uniek(), elders)

        ' The view as EigenWeergave keeps it: its columns, a filter on a column's shown text, and the sorting.
        Dim weergave As New WeergaveInstelling With {.Naam = "Per gemeente", .Periode = "", .Sorteer = "Naam", .Aflopend = True}
        ' The columns are kept in this order, which is the header order checked in the first sheet
        ' row.
        weergave.Kolommen.AddRange({New WeergaveKolomKeuze With {.Sleutel = "Naam"}, New WeergaveKolomKeuze With {.Sleutel = "Gemeente"},
                                    New WeergaveKolomKeuze With {.Sleutel = "Klant"}})
        ' The filter value is upper-cased while the town is stored in mixed case, yet both rows
        ' are exported. The filter therefore matches the shown text regardless of case.
        weergave.Filters("Gemeente") = New List(Of String) From {gemeente.ToUpperInvariant()}
        Dim map = IO.Path.Combine(IO.Path.GetTempPath(), "privonix-test-" & Uniek())
        Dim export As New GeplandeExport With {.Naam = "Per gemeente", .Scherm = "Relaties", .Formaat = "xlsx", .Manifest = False,
                                               .Map = map, .Weergave = JsonSerializer.Serialize(weergave)}

        ' Records counts data rows only; the header row is not included.
        Dim uit = Await WeergaveExport.MaakAsync(d, export)
        Assert.Equal(2, uit.Records)
        Assert.Equal(".xlsx", IO.Path.GetExtension(uit.Pad))

        Dim rijen As New List(Of Object())
        ' On .NET, ExcelDataReader needs the code-pages encoding provider registered before it
        ' reads a file.
        Text.Encoding.RegisterProvider(Text.CodePagesEncodingProvider.Instance)   ' as Tabelbestand does before reading
        Using s = IO.File.OpenRead(uit.Pad), lezer = ExcelReaderFactory.CreateReader(s)
            While lezer.Read()
                rijen.Add(Enumerable.Range(0, lezer.FieldCount).Select(Function(i) lezer.GetValue(i)).ToArray())
            End While
        End Using
        ' The folder is removed before the assertions, so a failing assertion leaves no export
        ' behind.
        IO.Directory.Delete(map, True)
        Assert.Equal(New Object() {"Naam", "Gemeente", "Klant"}, rijen(0))
        ' Sorting Naam descending puts "Bakkerij" before "Aannemer". The supplier-only relation
        ' gets an empty Klant cell and the customer gets "ja".
        Assert.Equal(New Object() {naamB, gemeente, ""}, rijen(1))
        Assert.Equal(New Object() {naamA, gemeente, "ja"}, rijen(2))
        ' One header plus two rows: the relation in the other town is not exported.
        Assert.Equal(3, rijen.Count)
    End Function

    ''' <summary>Relations whose postcode lookups wait until the test answers them, one per postcode.</summary>
    Private Class TraagPostcodes
        Implements IRelaties
        ''' <summary>
        ''' Each lookup stores a fresh source under its postcode, so the test can answer the lookups
        ''' by key in any order it chooses.
        ''' </summary>
        Public ReadOnly Vragen As New Dictionary(Of String, TaskCompletionSource(Of List(Of PostcodeGemeente)))
        Public Function PostcodesAsync(land As Integer, postcode As String, gemeente As String) As Task(Of List(Of PostcodeGemeente)) Implements IRelaties.PostcodesAsync
            Vragen(postcode) = New TaskCompletionSource(Of List(Of PostcodeGemeente))
            Return Vragen(postcode).Task
        End Function
        ''' <summary>
        ''' Every member except PostcodesAsync throws, so calling any other member fails the test
        ''' with an exception.
        ''' </summary>
        Public Function ZoekAsync(tekst As String, filter As RelatieFilter, inclusiefArchief As Boolean, maximum As Integer, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of RelatieKort)) Implements IRelaties.ZoekAsync
            Throw New NotImplementedException()
        End Function
        Public Function MetBtwAsync(btw As String) As Task(Of List(Of RelatieKort)) Implements IRelaties.MetBtwAsync
            Throw New NotImplementedException()
        End Function
        Public Function MetTelefoonAsync(nummer As String) As Task(Of List(Of Beller)) Implements IRelaties.MetTelefoonAsync
            Throw New NotImplementedException()
        End Function
        Public Function KeuzelijstenAsync() As Task(Of RelatieKeuzelijsten) Implements IRelaties.KeuzelijstenAsync
            Throw New NotImplementedException()
        End Function
        Public Function NieuwAsync() As Task(Of RelatieFiche) Implements IRelaties.NieuwAsync
            Throw New NotImplementedException()
        End Function
        Public Function HaalAsync(id As Integer) As Task(Of RelatieFiche) Implements IRelaties.HaalAsync
            Throw New NotImplementedException()
        End Function
        Public Function VolgendNummerAsync(leverancier As Boolean) As Task(Of String) Implements IRelaties.VolgendNummerAsync
            Throw New NotImplementedException()
        End Function
        Public Function BewaarAsync(fiche As RelatieFiche) As Task(Of BewaarResultaat) Implements IRelaties.BewaarAsync
            Throw New NotImplementedException()
        End Function
    End Class

    <Avalonia.Headless.XUnit.AvaloniaFact>
    Public Async Function EenVerbeterdePostcodeKrijgtDeGemeenteVanDeNieuwePostcode() As Task
        ' 9000 is typed and quickly corrected to 9030; the lookup of 9000 answers last.
        Dim postcode As New Avalonia.Controls.TextBox With {.Name = "TxtPostcode"}
        ' The controls are found under these names in the panel's name scope, and the panel is the
        ' only control handed to Koppel.
        Dim gemeente As New Avalonia.Controls.AutoCompleteBox With {.Name = "TxtGemeente"}
        ' A single country (value 1, code BE) is preselected, so a country is set before any
        ' postcode is typed.
        Dim land As New Avalonia.Controls.ComboBox With {.Name = "CmbLand", .ItemsSource = {New Keuze With {.Waarde = 1, .Tekst = "België", .Code = "BE"}}, .SelectedIndex = 0}
        Dim scherm As New Avalonia.Controls.StackPanel
        Dim namen As New Avalonia.Controls.NameScope
        Avalonia.Controls.NameScope.SetNameScope(scherm, namen)
        For Each c As Avalonia.Controls.Control In {postcode, gemeente, land}
            scherm.Children.Add(c) : namen.Register(c.Name, c)
        Next
        Call New Avalonia.Controls.Window With {.Content = scherm}.Show()
        ' The screen is idle before the typing starts: the municipality box has its template and has taken over its
        ' inner text box's (empty) text.
        Avalonia.Threading.Dispatcher.UIThread.RunJobs()
        Dim relaties As New TraagPostcodes
        PostcodeKoppeling.Koppel(relaties, scherm)
        postcode.Focus()
        postcode.Text = "9000"
        ' The 50 ms pauses let the lookup for 9000 start before the correction to 9030. Both
        ' entries in Vragen are used below.
        Await Task.Delay(50)
        postcode.Text = "9030"
        Await Task.Delay(50)
        ' The newer postcode is answered first. The loop then waits up to 2 seconds for the town
        ' to be filled.
        relaties.Vragen("9030").SetResult(New List(Of PostcodeGemeente) From {New PostcodeGemeente With {.Postcode = "9030", .Gemeente = "Mariakerke"}})
        For wacht = 1 To 40
            If gemeente.Text <> "" Then Exit For
            Await Task.Delay(50)
        Next
        ' The stale answer for 9000 arrives last. The loop exits early if the town changes away
        ' from Mariakerke, so any overwrite is caught by the assertion.
        relaties.Vragen("9000").SetResult(New List(Of PostcodeGemeente) From {New PostcodeGemeente With {.Postcode = "9000", .Gemeente = "Gent"}})
        For wacht = 1 To 20
            If gemeente.Text <> "Mariakerke" Then Exit For
            Await Task.Delay(50)
        Next
        Assert.Equal("Mariakerke", gemeente.Text)
    End Function

    ''' <summary>An incremental export run again under a display culture with another calendar (Thai) finds no row
    ''' changed: its fingerprints take dates in invariant form.</summary>
    <Fact>
    Public Async Function EenIncrementeleExportZietNaEenAndereCultuurGeenWijziging() As Task
        Dim d = StandInDiensten()
        Dim gemeente = "Gem" & Uniek()
        Await BewaarNieuweAsync(New SqlRelaties(StandIn.Database()), "Aannemer " & Uniek(), gemeente)
        Dim weergave As New WeergaveInstelling With {.Naam = "Nieuwe relaties", .Periode = ""}
        weergave.Kolommen.AddRange({New WeergaveKolomKeuze With {.Sleutel = "Naam"}, New WeergaveKolomKeuze With {.Sleutel = "Gemeente"},
                                    New WeergaveKolomKeuze With {.Sleutel = "Datum"}})
        ' Unlike the Excel test, this filter value keeps its original case.
        weergave.Filters("Gemeente") = New List(Of String) From {gemeente}
        Dim map = IO.Path.Combine(IO.Path.GetTempPath(), "privonix-test-" & Uniek())
        ' The export is incremental and inactive. It is saved first so that it has the Id the
        ' Finally block deletes.
        Dim export As New GeplandeExport With {.Naam = "Nieuwe relaties " & Uniek(), .Scherm = "Relaties", .Formaat = "csv", .Manifest = False,
                                               .Incrementeel = True, .Actief = False, .Map = map, .Weergave = JsonSerializer.Serialize(weergave)}
        Await d.Exports.BewaarAsync(export)
        ' The current culture is captured so Finally can restore it even when an assertion fails.
        ' Otherwise the rest of the thread's work would run under th-TH.
        Dim cultuur = Globalization.CultureInfo.CurrentCulture
        Try
            Dim eerste = Await WeergaveExport.VoerUitAsync(d, export)
            Assert.Equal("", eerste.storing)
            ' The first run sees the one relation as new.
            Assert.Equal(1, eerste.uitkomst.Nieuw)
            ' th-TH uses the Thai Buddhist calendar, whose year is 543 ahead of the Gregorian one.
            ' A culture-formatted date would differ here and look like a change.
            Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("th-TH")
            Dim tweede = Await WeergaveExport.VoerUitAsync(d, export)
            Assert.Equal("", tweede.storing)
            ' No row counts as changed, and no record is written.
            Assert.Equal(0, tweede.uitkomst.Gewijzigd)
            Assert.Equal(0, tweede.uitkomst.Records)
        Finally
            Globalization.CultureInfo.CurrentCulture = cultuur
            d.Exports.VerwijderAsync(export.Id).GetAwaiter().GetResult()
            If IO.Directory.Exists(map) Then IO.Directory.Delete(map, True)
        End Try
    End Function

    ''' <summary>Prospectie (KBO): a contact noted without choosing a status ("Contact noteren…", Bewaren) keeps the
    ''' company's follow-up status.</summary>
    <Avalonia.Headless.XUnit.AvaloniaFact>
    Public Async Function EenContactZonderGekozenStatusHoudtDeStatus() As Task
        Dim d = Await Part005BeheerTests.DienstenAsync()
        ' The Long id is at least 990000000000 plus a random offset, which keeps it apart from
        ' other prospects.
        Dim o As New PrivoNix.Kbo.KboOnderneming With {.Id = 990000000000L + Random.Shared.Next(1000000), .Naam = "Prospect " & Uniek()}
        ' The status is stored in the database and also set on the object, so the dialog opens
        ' with "Afspraak" already chosen.
        Await d.Kbo.ZetStatusAsync(o, "Afspraak", Nothing)
        o.Status = "Afspraak"
        Try
            Dim scherm As New KboView(d)
            Dim laag = StandIn.ToonMetDialoogLaag(scherm)
            ' The private ContactVensterAsync is invoked by reflection with the company and False.
            ' Its task is kept and awaited after the click, so the save has finished before the
            ' database is read.
            Dim bezig = CType(GetType(KboView).GetMethod("ContactVensterAsync", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
                              Invoke(scherm, New Object() {o, False}), Task)
            ' The dialog is awaited for up to 5 seconds, until something appears in the layer.
            For wacht = 1 To 100
                If laag.Children.Count > 0 Then Exit For
                Await Task.Delay(50)
            Next
            ' Bewaren is clicked without a status ever being chosen.
            Avalonia.LogicalTree.LogicalExtensions.GetLogicalDescendants(laag).OfType(Of Avalonia.Controls.Button)().
                First(Function(b) "Bewaren".Equals(b.Content)).RaiseEvent(New Avalonia.Interactivity.RoutedEventArgs(Avalonia.Controls.Button.ClickEvent))
            Await bezig
            Using c = Await StandIn.Database().OpenAsync()
                ' Exactly one contact row must exist, and the status must still be "Afspraak".
                Assert.Equal(1, Await c.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM TALTENIX.erp_prospect_contact WHERE onderneming = @Id", New With {o.Id}))
                Assert.Equal("Afspraak", Await c.ExecuteScalarAsync(Of String)("SELECT status FROM TALTENIX.erp_prospect WHERE onderneming = @Id", New With {o.Id}))
            End Using
        Finally
            Using c = StandIn.Database().OpenAsync().GetAwaiter().GetResult()
                ' Both tables are cleaned in one batch, the contact rows before the prospect row.
                c.Execute("DELETE FROM TALTENIX.erp_prospect_contact WHERE onderneming = @Id; DELETE FROM TALTENIX.erp_prospect WHERE onderneming = @Id", New With {o.Id})
            End Using
        End Try
    End Function

End Class
