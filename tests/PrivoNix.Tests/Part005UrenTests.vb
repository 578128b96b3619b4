Imports Dapper
Imports PrivoNix.Data.Personeel
Imports PrivoNix.Data.Uren
Imports PrivoNix.Uren

''' <summary>
''' Staff and hours against the SQL Server stand-in, through the classes the screens use: clockings from a
''' file made into hours by the processing rules (UrenVerwerkenView), the week close (UrenView) and the payroll export
''' (LoonexportView). Each test makes its own employee and works in a month of its own.
''' </summary>
Public Class Part005UrenTests

    ''' <summary>A new employee as WerknemerView saves one.</summary>
    Private Shared Async Function WerknemerAsync(naam As String, Optional nummer As String = Nothing) As Task(Of Integer)
        Dim personeel As New SqlPersoneel(StandIn.Database())
        Dim fiche = Await personeel.NieuwAsync()
        fiche.Waarden("name") = naam
        fiche.Waarden("pers_registernr") = If(nummer, naam)
        ' The proposed number follows the textual highest one ("9" after "10"), so a test gives its own.
        fiche.Waarden("call_id") = Guid.NewGuid().ToString("N").Substring(0, 10)
        Dim r = Await personeel.BewaarAsync(fiche, False)
        Assert.Equal("", r.Fout)
        Return r.Id
    End Function

    ''' <summary>A project to book on, made once.</summary>
    Private Shared Async Function ProjectAsync() As Task(Of String)
        Using c = Await StandIn.Database().OpenAsync()
            If Await c.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM TALTENIX.project WHERE id = N'UREN1'") = 0 Then
                Await c.ExecuteAsync("INSERT INTO TALTENIX.project (id, descr, fl_active) VALUES (N'UREN1', N'Werf uren', 1)")
            End If
        End Using
        Return "UREN1"
    End Function

    ''' <summary>A Monday in a month no other test books in (the year differs per test).</summary>
    Private Shared Function MaandagIn(jaar As Integer) As Date
        Return UrenRegels.Maandag(New Date(jaar, 3, 12))
    End Function

    ''' <summary>One line of 07:30 to 16:00 with the usual break, as UrenWeekView saves it.</summary>
    Private Shared Async Function DagAsync(uren As SqlUren, mw As Integer, d As Date) As Task(Of String)
        Dim r = Await uren.BewaarAsync(New UrenLijn With {.MedewerkerId = mw, .Datum = d, .ProjectId = Await ProjectAsync(), .Looncode = 1,
                                                          .Van1 = New TimeSpan(7, 30, 0), .Tot1 = New TimeSpan(16, 0, 0), .Pauze = 0.5})
        Return r.Fout
    End Function

    <Fact>
    Public Async Function TikkingenUitEenBestandWordenUrenVolgensDeRegels() As Task
        Dim naam = $"Tikker {Guid.NewGuid():N}".Substring(0, 16)
        Dim mw = Await WerknemerAsync(naam)
        Dim project = Await ProjectAsync()
        Dim dag = MaandagIn(2031)
        Dim pad = IO.Path.Combine(IO.Path.GetTempPath(), $"tikkingen-{Guid.NewGuid():N}.csv")
        IO.File.WriteAllLines(pad, {
            "Werknemer;MedewerkerId;Tijdstip;Project",
            $"{naam};{mw};{dag:dd/MM/yyyy} 07:52;{project}",
            $"{naam};{mw};{dag:dd/MM/yyyy} 16:07;{project}"})
        Dim uren As New SqlUren(StandIn.Database())

        Dim import = Await uren.LeesAsync(pad)
        Assert.Empty(import.Meldingen)
        Dim week = Await uren.WeekAsync(dag, import.Tikkingen)
        Dim voorstel = week.Dagen.Single(Function(d) d.MedewerkerId = mw AndAlso d.Datum = dag)

        ' The standard rules: arrival rounded up and departure down to the quarter, the lunch 12:00-12:30 cut out.
        Dim lijn = voorstel.Voorstel.Single()
        Assert.Equal((New TimeSpan(8, 0, 0), New TimeSpan(12, 0, 0)), (lijn.Van1.Value, lijn.Tot1.Value))
        Assert.Equal((New TimeSpan(12, 30, 0), New TimeSpan(16, 0, 0)), (lijn.Van2.Value, lijn.Tot2.Value))
        Assert.Equal("", Await uren.BoekDagAsync(voorstel, False))
        Dim geboekt = (Await uren.WeekAsync(mw, dag)).Lijnen.Single()
        Assert.Equal(7.5, geboekt.Uren)
        Assert.Equal(project, geboekt.ProjectId.Trim())
    End Function

    <Fact>
    Public Async Function EenAfgeslotenWeekNeemtGeenUrenMeerAan() As Task
        Dim mw = Await WerknemerAsync($"Afsluiter {Guid.NewGuid():N}".Substring(0, 16))
        Dim maandag = MaandagIn(2032)
        Dim uren As New SqlUren(StandIn.Database())
        Assert.Equal("", Await DagAsync(uren, mw, maandag))

        Assert.Equal("", Await uren.AfsluitenAsync(mw, maandag.AddDays(2), True))

        Assert.True((Await uren.WeekoverzichtAsync(maandag)).Single(Function(s) s.MedewerkerId = mw).Afgesloten)
        Assert.Contains("afgesloten", Await DagAsync(uren, mw, maandag.AddDays(1)))
        ' Reopened, the week takes hours again.
        Assert.Equal("", Await uren.AfsluitenAsync(mw, maandag, False))
        Assert.Equal("", Await DagAsync(uren, mw, maandag.AddDays(1)))
    End Function

    <Fact>
    Public Async Function DeLoonexportToontDeUrenEnVergrendeltDeMaand() As Task
        Dim nummer = Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim mw = Await WerknemerAsync($"Loon {nummer}", nummer)
        Dim maandag = MaandagIn(2033)
        Dim uren As New SqlUren(StandIn.Database())
        Assert.Equal("", Await DagAsync(uren, mw, maandag))
        Assert.Equal("", Await DagAsync(uren, mw, maandag.AddDays(1)))
        Dim profiel As New LoonProfiel With {.WerknemerVeld = "pers_registernr"}
        profiel.Codes(1) = "P100"

        Dim maand = Await uren.LoonMaandAsync(maandag.Year, maandag.Month, profiel)
        Dim bestand = LoonBestand.Maak(profiel, New LoonMaand With {.Jaar = maand.Jaar, .Maand = maand.Maand, .Looncodes = maand.Looncodes,
                                                                     .Regels = maand.Regels.Where(Function(r) r.MedewerkerId = mw).ToList()})

        Dim regels = bestand.Split(vbCrLf, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal("Werknemernummer;Naam;Datum;Code;Uren", regels(0))
        Assert.Equal($"{nummer};Loon {nummer};{maandag:dd/MM/yyyy};P100;8", regels(1))
        Assert.Equal(3, regels.Length)
        ' Exported, the month is locked: no more hours in it.
        Await uren.VergrendelAsync(maandag.Year, maandag.Month, "loon.csv", 16, 2)
        Assert.Contains("vergrendeld", Await DagAsync(uren, mw, maandag.AddDays(2)))
        Await uren.OntgrendelAsync(maandag.Year, maandag.Month, "test")
    End Function

    <Fact>
    Public Sub EenNachtblokHoudtZijnUrenBijAfrondenOpKwartieren()
        Dim nacht As New Tikking With {.Werknemer = "Nachtwerker", .MedewerkerId = 1, .ProjectId = "UREN1",
                                       .Moment = New Date(2031, 3, 10, 22, 0, 0), .Tot = New Date(2031, 3, 11, 6, 0, 0)}

        Dim blok = TikkingOmzetter.Zet({nacht}, New OmzetOpties With {.Kwartier = True}).Single()

        Assert.Equal(8.0, blok.Uren)
        Assert.True(blok.Kiezen)
    End Sub

    ''' <summary>TikkingImportView: a second file without punches empties the lines of the first, so they can no longer be booked.</summary>
    <Avalonia.Headless.XUnit.AvaloniaFact>
    Public Async Function EenTweedeBestandZonderTikkingenMaaktDeLijnenLeeg() As Task
        Dim naam = $"Tikker {Guid.NewGuid():N}".Substring(0, 16)
        Dim mw = Await WerknemerAsync(naam)
        Dim project = Await ProjectAsync()
        Dim dag = MaandagIn(2034)
        Dim pad = IO.Path.Combine(IO.Path.GetTempPath(), $"tikkingen-{Guid.NewGuid():N}.csv")
        IO.File.WriteAllLines(pad, {
            "Werknemer;MedewerkerId;Tijdstip;Project",
            $"{naam};{mw};{dag:dd/MM/yyyy} 07:52;{project}",
            $"{naam};{mw};{dag:dd/MM/yyyy} 16:07;{project}"})
        Dim leeg = IO.Path.Combine(IO.Path.GetTempPath(), $"tikkingen-{Guid.NewGuid():N}.csv")
        IO.File.WriteAllLines(leeg, {"Werknemer;MedewerkerId;Tijdstip;Project"})
        ' Not shown: the grid's rows are not drawn, only its ItemsSource is read.
        Dim scherm As New PrivoNix.App.TikkingImportView(Await Part005BeheerTests.DienstenAsync())
        Dim pauze = Avalonia.LogicalTree.LogicalExtensions.GetLogicalDescendants(scherm).OfType(Of Avalonia.Controls.TextBox)().First(Function(t) t.Width = 60)
        For wacht = 1 To 200
            If pauze.Text <> "" Then Exit For
            Await Task.Delay(50)
        Next
        Dim grid = Avalonia.LogicalTree.LogicalExtensions.GetLogicalDescendants(scherm).OfType(Of Avalonia.Controls.DataGrid)().Single()

        Await scherm.LeesAsync(pad)
        Assert.NotEmpty(CType(grid.ItemsSource, IEnumerable(Of Werkblok)))
        Await scherm.LeesAsync(leeg)

        Assert.Empty(CType(grid.ItemsSource, IEnumerable(Of Werkblok)))
    End Function

    ''' <summary>A payroll export whose month loads wait until the test answers them, one per month.</summary>
    Private Class TraagLoon
        Implements ILoonExport
        Public ReadOnly Vragen As New Dictionary(Of Integer, TaskCompletionSource(Of LoonMaand))
        Public Function LoonProfielAsync() As Task(Of LoonProfiel) Implements ILoonExport.LoonProfielAsync
            Return Task.FromResult(New LoonProfiel)
        End Function
        Public Function LoonMaandAsync(jaar As Integer, maand As Integer, p As LoonProfiel) As Task(Of LoonMaand) Implements ILoonExport.LoonMaandAsync
            Vragen(maand) = New TaskCompletionSource(Of LoonMaand)
            Return Vragen(maand).Task
        End Function
        Public Function BewaarLoonProfielAsync(p As LoonProfiel) As Task Implements ILoonExport.BewaarLoonProfielAsync
            Throw New NotImplementedException()
        End Function
        Public Function VergrendelAsync(jaar As Integer, maand As Integer, bestand As String, uren As Double, lijnen As Integer) As Task Implements ILoonExport.VergrendelAsync
            Throw New NotImplementedException()
        End Function
        Public Function OntgrendelAsync(jaar As Integer, maand As Integer, reden As String) As Task Implements ILoonExport.OntgrendelAsync
            Throw New NotImplementedException()
        End Function
    End Class

    ''' <summary>LoonexportView: Exporteren clicked while the next month still loads exports the month on screen and
    ''' names that month.</summary>
    <Avalonia.Headless.XUnit.AvaloniaFact>
    Public Async Function ExporterenTijdensHetLadenVanDeVolgendeMaandNoemtDeGetoondeMaand() As Task
        Dim d = Await Part005BeheerTests.DienstenAsync()
        Dim loon As New TraagLoon
        GetType(PrivoNix.App.Diensten).GetField("_LoonExport", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(d, loon)
        Dim scherm As New PrivoNix.App.LoonexportView(d)
        Dim laag = StandIn.ToonMetDialoogLaag(scherm)
        Dim getoond = Date.Today.AddMonths(-1)
        For wacht = 1 To 100
            If loon.Vragen.ContainsKey(getoond.Month) Then Exit For
            Await Task.Delay(20)
        Next
        loon.Vragen(getoond.Month).SetResult(New LoonMaand With {.Jaar = getoond.Year, .Maand = getoond.Month,
                                                                   .Stand = New LoonMaandStand With {.Vergrendeld = True, .ExportOp = getoond}})
        Dim knoppen = Function() Avalonia.LogicalTree.LogicalExtensions.GetLogicalDescendants(scherm).OfType(Of Avalonia.Controls.Button)()
        For wacht = 1 To 100
            If knoppen().Any(Function(b) "Ontgrendelen…".Equals(b.Content)) Then Exit For
            Await Task.Delay(20)
        Next

        ' The next month is asked for and not yet answered when Exporteren is clicked.
        For Each tekst In {"▶", "Exporteren…"}
            knoppen().First(Function(b) tekst.Equals(b.Content)).RaiseEvent(New Avalonia.Interactivity.RoutedEventArgs(Avalonia.Controls.Button.ClickEvent))
        Next

        Dim vraag = Avalonia.LogicalTree.LogicalExtensions.GetLogicalDescendants(laag).OfType(Of Avalonia.Controls.TextBlock)().
            Select(Function(t) t.Text).First(Function(t) t IsNot Nothing AndAlso t.Contains("geëxporteerd"))
        PrivoNix.App.Dialoog.KlikKnop(scherm, "Annuleren")
        Assert.StartsWith(getoond.ToString("MMMM yyyy", PrivoNix.App.UrenTaal.Datumcultuur()), vraag)
    End Function

End Class
