Imports System.Text.Json
Imports Dapper
Imports PrivoNix.Uren

Namespace Uren

    ''' <summary>Uren verwerken uit tikkingen (IUrenVerwerking) en het maandoverzicht (IUrenOverzicht).</summary>
    Partial Public Class SqlUren
        Implements IUrenVerwerking, IUrenOverzicht

        ''' <summary>
        ''' The processing rules are stored under this key and also read by VerlofJaarAsync,
        ''' AfwezigheidAsync and LoonMaandAsync.
        ''' </summary>
        Private Const VerwerkSleutel As String = "PrivoNix.Uren.Verwerkregels"

        Public Async Function VerwerkRegelsAsync() As Task(Of VerwerkRegels) Implements IUrenVerwerking.VerwerkRegelsAsync
            Using c = Await OpenAsync()
                Return Await InstellingAsync(Of VerwerkRegels)(c, VerwerkSleutel)
            End Using
        End Function

        Public Async Function BewaarVerwerkRegelsAsync(r As VerwerkRegels) As Task Implements IUrenVerwerking.BewaarVerwerkRegelsAsync
            Using c = Await OpenAsync()
                Await BewaarInstellingAsync(c, VerwerkSleutel, JsonSerializer.Serialize(r))
            End Using
        End Function

        ''' <summary>
        ''' Per actieve medewerker zeven dagen: de tikkingen van die dag, wat al in TALTENIX staat en
        ''' het voorstel van de VoorstelBouwer volgens de regels en het uurrooster.
        ''' </summary>
        Public Async Function WeekAsync(maandag As Date, tikkingen As IEnumerable(Of Tikking)) As Task(Of Weekverwerking) Implements IUrenVerwerking.WeekAsync
            ' Any date is turned into the date UrenRegels.Maandag returns, and the seven days are
            ' counted from there.
            maandag = UrenRegels.Maandag(maandag)
            ' Clockings without an employee are dropped, and Nothing counts as no clockings. The
            ' lookup per employee and date returns an empty list for days without clockings.
            Dim tik = If(tikkingen, Enumerable.Empty(Of Tikking)()).Where(Function(t) t.MedewerkerId <> 0).ToLookup(Function(t) (t.MedewerkerId, t.Moment.Date))
            ' Holidays are looked up for Monday to Friday only, so weekend days carry no holiday
            ' name.
            Dim feest = Feestdagen(maandag, maandag.AddDays(4))
            Using c = Await OpenAsync()
                Dim w As New Weekverwerking With {.Maandag = maandag, .Regels = Await InstellingAsync(Of VerwerkRegels)(c, VerwerkSleutel)}
                Dim lijnen = (Await LijnenAsync(c, "l.[date] >= @van AND l.[date] < @tot", New With {.van = maandag, .tot = maandag.AddDays(7)})).
                    ToLookup(Function(l) (l.MedewerkerId, l.Datum))
                ' The employee's own hours (personnel file) win over the company's working day, as in AfwezigheidAsync:
                ' the day ends that many hours after its start, plus the half-hour break Dagtaak.Uren takes from 6 h on.
                Dim dagtaken = Await DagtakenAsync(c), eigen As Double
                For Each m In Await MedewerkerLijstAsync(c)
                    w.Medewerkers.Add((m.Id, m.Naam))
                    For i = 0 To 6
                        Dim d = maandag.AddDays(i)
                        Dim rooster = RoosterVan(w.Regels, d)
                        ' The day's end moves so that the work lasts the employee's own hours. A
                        ' start of 8:00 with 7.6 hours ends at 16:06 (7.6 plus 0.5 break), and 4
                        ' hours end at 12:00. This applies only when the roster has a day and the
                        ' own hours are above 0. The index i matches the Monday-0 weekday index of
                        ' DagtakenAsync.
                        If Not rooster.IsLeeg AndAlso dagtaken.TryGetValue((m.Id, i), eigen) AndAlso eigen > 0 Then rooster.Einde = rooster.Begin + TimeSpan.FromHours(If(eigen >= 6, eigen + 0.5, eigen))
                        Dim dag As New DagVoorstel With {.MedewerkerId = m.Id, .Naam = m.Naam, .Datum = d, .Rooster = rooster,
                            .Feestdag = If(feest.GetValueOrDefault(d), ""), .Tikkingen = tik((m.Id, d)).OrderBy(Function(t) t.Moment).ToList(),
                            .Bestaand = lijnen((m.Id, d)).ToList()}
                        ' The proposal is built only after the roster, holiday name, clockings and
                        ' existing lines are set on the day.
                        dag.Voorstel = VoorstelBouwer.Maak(dag, w.Regels)
                        w.Dagen.Add(dag)
                    Next
                Next
                Return w
            End Using
        End Function

        ''' <summary>
        ''' Boekt het voorstel van één dag. Wat al in TALTENIX staat, wordt enkel met vervang
        ''' weggehaald, en nooit als er een vaste lijn (werkbon, gefactureerd, afgesloten) bij is.
        ''' </summary>
        Public Async Function BoekDagAsync(d As DagVoorstel, vervang As Boolean) As Task(Of String) Implements IUrenVerwerking.BoekDagAsync
            ' A project id starting with "?" has not been resolved to a project, so nothing is
            ' booked while one is present.
            Dim open = d.Voorstel.FirstOrDefault(Function(l) l.ProjectId.StartsWith("?"))
            If open IsNot Nothing Then
                Return If(open.ProjectId = "?firma", "Tikkingen op de firma: stel een standaardproject in of kies een project.",
                          $"Project {open.ProjectId.TrimStart("?"c)} van TaltenixMobile is niet gekoppeld aan TALTENIX: kies een project.")
            End If
            ' With vervang, an empty proposal still runs and clears the day's existing lines.
            If d.Voorstel.Count = 0 AndAlso Not vervang Then Return "Niets om te boeken."
            ' Copies are made, so the proposal on d is left unchanged. Each copy gets the day's
            ' employee and date and Volgnr 0, and BronTrack when the day has clockings.
            Dim lijnen = d.Voorstel.Select(Function(l)
                                               Dim k = l.Kopie()
                                               k.MedewerkerId = d.MedewerkerId : k.Datum = d.Datum.Date : k.Volgnr = 0
                                               k.Bron = If(d.Tikkingen.Count > 0, BronTrack, BronIngave)
                                               Return k
                                           End Function).ToList()
            ' Every early Return below leaves without Commit, so disposing the transaction
            ' discards the DELETE.
            Using c = Await OpenAsync(), tx = c.BeginTransaction()
                Dim p = New With {.mw = d.MedewerkerId, .d = d.Datum.Date}
                Dim bestaand = (Await c.QueryAsync(Of Boolean)($"SELECT CAST(CASE WHEN {Vast} THEN 1 ELSE 0 END AS bit) FROM TALTENIX.followup_labor_analytical AS l WHERE l.employee_id = @mw AND l.[date] = @d", p, tx)).ToList()
                ' Existing lines block the booking unless vervang is set. Fixed lines block it
                ' even then, and a locked month blocks it always.
                If bestaand.Count > 0 AndAlso Not vervang Then Return "Er staan al uren in TALTENIX op deze dag."
                If bestaand.Any(Function(x) x) Then Return "Er staan vaste lijnen (werkbon, gefactureerd of afgesloten) op deze dag: niet vervangen."
                If Await VergrendeldAsync(c, tx, d.Datum) Then Return $"{d.Datum:MM/yyyy} is vergrendeld voor de loonexport."
                ' All the day's lines are removed before the new ones go in, inside the same
                ' transaction.
                Await c.ExecuteAsync("DELETE FROM TALTENIX.followup_labor_analytical WHERE employee_id = @mw AND [date] = @d", p, tx)
                Dim fout = Await BoekInAsync(c, tx, lijnen)
                If fout <> "" Then Return fout
                tx.Commit()
                Return ""
            End Using
        End Function

        Public Async Function MaandAsync(jaar As Integer, maand As Integer) As Task(Of MaandUren) Implements IUrenOverzicht.MaandAsync
            Dim eerste = New Date(jaar, maand, 1)
            Using c = Await OpenAsync()
                Dim m As New MaandUren With {.Jaar = jaar, .Maand = maand, .Feestdagen = Feestdagen(eerste, eerste.AddMonths(1).AddDays(-1)),
                    .Regels = Await InstellingAsync(Of VerwerkRegels)(c, VerwerkSleutel), .Looncodes = Await LooncodesAsync(c), .Ploegen = Await PloegenAsync(c),
                    .Lijnen = Await LijnenAsync(c, "l.[date] >= @van AND l.[date] < @tot", New With {.van = eerste, .tot = eerste.AddMonths(1)})}
                ' The leave codes come from the stored leave types, without their names.
                m.VerlofCodes = (Await InstellingAsync(Of List(Of VerlofSoort))(c, VerlofSleutel)).Select(Function(s) s.Looncode).ToHashSet()
                ' Employees who are no longer active but have lines in this month still get a row.
                Dim mensen = Await MedewerkerLijstAsync(c)
                ' These are employees with lines this month who are missing from the active list.
                Dim ander = m.Lijnen.Select(Function(l) l.MedewerkerId).Distinct().Where(Function(id) Not mensen.Any(Function(x) x.Id = id)).ToList()
                If ander.Count > 0 Then
                    ' Their names are read straight from the employee table, and all rows are
                    ' sorted by name below.
                    mensen.AddRange(Await c.QueryAsync(Of (Integer, String))("SELECT id, LTRIM(RTRIM(ISNULL(name, N''))) FROM TALTENIX.employee WHERE id IN @ander", New With {ander}))
                End If
                m.Medewerkers = mensen.OrderBy(Function(x) x.Naam).ToList()
                Return m
            End Using
        End Function

    End Class

End Namespace
