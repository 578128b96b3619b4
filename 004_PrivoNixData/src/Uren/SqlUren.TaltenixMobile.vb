Imports System.Globalization
Imports System.IO
Imports System.Net.Http
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Uren

Namespace Uren

    ''' <summary>
    ''' Tijds- en jobregistraties uit TaltenixMobile: ophalen met GetTable van de dienst (zoals de
    ''' synctool), in de wachtlijst TALTENIX.erp_cloudregistratie zetten, nakijken en als uren boeken.
    ''' </summary>
    Partial Public Class SqlUren
        Implements ITaltenixMobileUren

        Private Const SyncSleutel As String = "PrivoNix.Uren.Synctool"
        Private Shared ReadOnly Http As New HttpClient With {.Timeout = TimeSpan.FromSeconds(120)}

        ''' <summary>De aanmelding van de synctool in deze database; onvolledig als ze er niet is.</summary>
        Public Async Function SyncAanmeldingAsync() As Task(Of TaltenixMobileVerbinding) Implements ITaltenixMobileUren.SyncAanmeldingAsync
            Using c = Await OpenAsync()
                Return Await InstellingAsync(Of TaltenixMobileVerbinding)(c, SyncSleutel)
            End Using
        End Function

        Public Async Function OphalenAsync(v As TaltenixMobileVerbinding, Optional tijdsregistraties As Boolean = True, Optional jobregistraties As Boolean = True) As Task(Of OphaalResultaat) Implements ITaltenixMobileUren.OphalenAsync
            If v Is Nothing OrElse Not v.IsVolledig Then Throw New InvalidOperationException("Geen aanmelding voor TaltenixMobile.")
            Dim r As New OphaalResultaat With {.Opgehaald = Date.Now, .AntwoordMap = AntwoordMap}
            Dim fouten As New List(Of String)
            For Each t In {(Soort:="TC", Tabel:="BO_TimeClocks", Prefix:="TimeClock", Aan:=tijdsregistraties),
                           (Soort:="JR", Tabel:="BO_JobRegistrations", Prefix:="JobRegistration", Aan:=jobregistraties)}.Where(Function(x) x.Aan)
                ' One failing table does not stop the other; its error goes into Fout.
                Try
                    Dim rijen = Await GetTableAsync(v, t.Tabel)
                    r.PerTabel.Add((t.Tabel, rijen.Count, ""))
                    Await InWachtlijstAsync(t.Soort, t.Prefix, rijen, r)
                Catch ex As Exception
                    fouten.Add($"{t.Tabel}: {ex.Message}")
                End Try
            Next
            r.Fout = String.Join(" ", fouten)
            Return r
        End Function

        ''' <summary>Roept GetTable van de dienst op en geeft de rijen van het antwoord als kolom → tekst.</summary>
        Private Async Function GetTableAsync(v As TaltenixMobileVerbinding, tabel As String) As Task(Of List(Of Dictionary(Of String, String)))
            Dim ns As XNamespace = "http://tempuri.org/", soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
            Dim vraag As New XDocument(New XElement(soap + "Envelope", New XElement(soap + "Body", New XElement(ns + "GetTable",
                New XElement(ns + "company", v.Bedrijf), New XElement(ns + "companykey", v.Sleutel), New XElement(ns + "login", v.Gebruiker),
                New XElement(ns + "password", v.Wachtwoord), New XElement(ns + "table", tabel)))))
            Using inhoud As New StringContent(vraag.ToString(), Text.Encoding.UTF8, "text/xml")
                inhoud.Headers.Add("SOAPAction", """http://tempuri.org/GetTable""")
                Using antwoord = Await Http.PostAsync(v.Url, inhoud)
                    Dim tekst = Await antwoord.Content.ReadAsStringAsync()
                    Schrijf($"{tabel}_{Date.Now:yyyyMMdd_HHmmss}.xml", tekst)
                    Dim doc As XDocument
                    Try
                        doc = XDocument.Parse(tekst)
                    Catch
                        Throw New InvalidOperationException($"Onverwacht antwoord van TaltenixMobile ({CInt(antwoord.StatusCode)}).")
                    End Try
                    Dim fout = doc.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "faultstring")
                    If fout IsNot Nothing Then Throw New InvalidOperationException(fout.Value)
                    If Not antwoord.IsSuccessStatusCode Then Throw New InvalidOperationException($"fout {CInt(antwoord.StatusCode)}")
                    ' A row is an element holding only simple elements, outside the schema part of a DataSet.
                    Return doc.Descendants().Where(Function(e) e.Name.NamespaceName <> "http://www.w3.org/2001/XMLSchema" AndAlso e.Elements().Count() > 1 AndAlso
                                                              e.Elements().All(Function(x) Not x.HasElements)).
                        Select(Function(e) e.Elements().GroupBy(Function(x) x.Name.LocalName, StringComparer.OrdinalIgnoreCase).
                            ToDictionary(Function(g) g.Key, Function(g) g.First().Value.Trim(), StringComparer.OrdinalIgnoreCase)).ToList()
                End Using
            End Using
        End Function

        Private Sub Schrijf(naam As String, inhoud As String)
            If AntwoordMap = "" Then Return
            Directory.CreateDirectory(AntwoordMap)
            File.WriteAllText(Path.Combine(AntwoordMap, naam), inhoud)
        End Sub

        ''' <summary>
        ''' Zet de rijen in de wachtlijst; een registratie die er al staat (soort en cloud-Id) blijft.
        ''' Kolommen heten zoals in de export (MedewerkerId, Van, Tot, ProjectId…) of met het voorvoegsel
        ''' van de cloudtabel (TimeClockID…); zonder medewerker wordt hij op naam gezocht.
        ''' </summary>
        Private Async Function InWachtlijstAsync(soort As String, prefix As String, rijen As List(Of Dictionary(Of String, String)), r As OphaalResultaat) As Task
            Dim tekst = Function(rij As Dictionary(Of String, String), namen As String()) If(namen.Select(Function(n) rij.GetValueOrDefault(n)).FirstOrDefault(Function(x) x <> ""), "")
            Dim getal = Function(rij As Dictionary(Of String, String), namen As String()) As Double
                            Dim d As Double
                            Double.TryParse(tekst(rij, namen), NumberStyles.Float, CultureInfo.InvariantCulture, d)
                            Return d
                        End Function
            Dim moment = Function(rij As Dictionary(Of String, String), namen As String()) As Date?
                             Dim d As Date
                             Return If(Date.TryParse(tekst(rij, namen), CultureInfo.InvariantCulture, DateTimeStyles.None, d), d, CType(Nothing, Date?))
                         End Function
            Using c = Await OpenAsync()
                Dim mensen = Await MedewerkerLijstAsync(c)
                For Each rij In rijen
                    Dim id = CInt(getal(rij, {prefix & "ID", "Id"}))
                    If id = 0 Then Continue For
                    If soort = "TC" Then r.TijdsregistratieIds.Add(id) Else r.JobregistratieIds.Add(id)
                    Dim van = moment(rij, {"Van", prefix & "Start"}), tot = moment(rij, {"Tot", prefix & "End"})
                    Dim datum = If(moment(rij, {"Datum", prefix & "Date"}), van)
                    Dim naam = tekst(rij, {"Werknemer", "Medewerker", prefix & "EmployeeName"})
                    Dim mw = CInt(getal(rij, {"MedewerkerId", prefix & "ErpEmployeeID"}))
                    Dim gelijk = mensen.Where(Function(m) TikkingOmzetter.ZelfdeNaam(naam, m.Naam)).ToList()
                    If mw = 0 AndAlso gelijk.Count = 1 Then mw = gelijk(0).Id
                    Dim uren = getal(rij, {"Uren", prefix & "Hours"})
                    If uren = 0 AndAlso van.HasValue AndAlso tot.HasValue Then uren = Math.Round((tot.Value - van.Value).TotalHours, 2)
                    Dim n = Await c.ExecuteAsync("
INSERT INTO TALTENIX.erp_cloudregistratie (soort, cloud_id, employee_id, medewerker, datum, van, tot, uren, project_id, firma, uurcode, looncode, fase,
    omschrijving, opmerking, km, vervoer, pauze, document, opgehaald, status)
SELECT @soort, @id, @mw, @naam, @datum, @van, @tot, @uren, @project, @firma, @uurcode, @looncode, @fase, @omschrijving, @opmerking, @km, @vervoer, @pauze, @document, @opgehaald, 0
WHERE NOT EXISTS (SELECT 1 FROM TALTENIX.erp_cloudregistratie WHERE soort = @soort AND cloud_id = @id)",
                        New With {soort, id, mw, .naam = Left(naam, 100), .datum = If(datum, r.Opgehaald).Date, .van = van?.TimeOfDay, .tot = tot?.TimeOfDay, uren,
                            .project = tekst(rij, {"ProjectId", prefix & "ErpProjectID"}).ToUpperInvariant(), .firma = CInt(getal(rij, {"Firma"})),
                            .uurcode = CInt(getal(rij, {"Uurcode"})), .looncode = CInt(getal(rij, {"Looncode"})), .fase = CInt(getal(rij, {"Fase"})),
                            .omschrijving = Left(tekst(rij, {"Omschrijving", prefix & "Description"}), 400), .opmerking = Left(tekst(rij, {"Opmerking", prefix & "Remark"}), 400),
                            .km = getal(rij, {"Km"}), .vervoer = CInt(getal(rij, {"Vervoer"})), .pauze = {"1", "true"}.Contains(tekst(rij, {"Pauze", prefix & "IsPause"}).ToLowerInvariant()),
                            .document = Left(tekst(rij, {"Document"}), 50), .opgehaald = r.Opgehaald})
                    If n > 0 Then r.Nieuw += 1 Else r.AlInWachtlijst += 1
                Next
            End Using
        End Function

        ''' <summary>
        ''' Test: eerst een back-up in de clouddatabase (TaltenixMobileRegels stap 1), dan ophalen, dan
        ''' alles terugzetten (stap 2), zodat de synctool dezelfde lijnen nog krijgt. De skripts komen
        ''' in de antwoordmap; het verslag begint met OPGELET als het terugzetten niet klopt.
        ''' </summary>
        Public Async Function OphalenTestAsync(v As TaltenixMobileVerbinding, cloudConnectionString As String, Optional tijdsregistraties As Boolean = True, Optional jobregistraties As Boolean = True) As Task(Of (resultaat As OphaalResultaat, Fout As String)) Implements ITaltenixMobileUren.OphalenTestAsync
            If String.IsNullOrWhiteSpace(cloudConnectionString) Then Return (New OphaalResultaat With {.Fout = "Geen clouddatabase."}, "OPGELET: zonder clouddatabase geen back-up; er is niets opgehaald.")
            If v Is Nothing OrElse Not v.IsVolledig Then Throw New InvalidOperationException("Geen aanmelding voor TaltenixMobile.")
            Dim stempel = Date.Now.ToString("yyyyMMdd_HHmmss", CultureInfo.InvariantCulture)
            Dim stap1 = TaltenixMobileRegels.VoorbereidSql(v.Bedrijf, stempel)
            Schrijf($"stap1_{stempel}.sql", stap1)
            Dim bewaard As (Tijd As Integer, Sync As Integer)
            Using cn As New SqlConnection(cloudConnectionString)
                Await cn.OpenAsync()
                Using m = Await cn.QueryMultipleAsync(stap1, commandTimeout:=120)
                    Await m.ReadAsync()
                    bewaard = Await m.ReadFirstAsync(Of (Integer, Integer))()
                End Using
            End Using
            Dim r = Await OphalenAsync(v, tijdsregistraties, jobregistraties)
            Dim stap2 = TaltenixMobileRegels.TerugzetSql(r, v.Bedrijf, stempel)
            Schrijf($"stap2_{stempel}.sql", stap2)
            Dim verslag = $"Back-up: {bewaard.Tijd} tijdsregistraties en {bewaard.Sync} synchronisatielijnen. Opgehaald: {r.TijdsregistratieIds.Count} tijdsregistraties en {r.JobregistratieIds.Count} jobregistraties."
            Try
                Dim terug As Integer
                Using cn As New SqlConnection(cloudConnectionString)
                    Await cn.OpenAsync()
                    Using m = Await cn.QueryMultipleAsync(stap2, commandTimeout:=120)
                        Await m.ReadAsync()
                        terug = Await m.ReadFirstAsync(Of Integer)()
                    End Using
                End Using
                verslag &= $" Teruggezet: {terug} tijdsregistraties staan weer open voor de synctool."
                If terug <> bewaard.Tijd Then verslag = $"OPGELET: {verslag} Dat zouden er {bewaard.Tijd} moeten zijn: kijk de clouddatabase na."
            Catch ex As Exception
                verslag = $"OPGELET: {verslag} Terugzetten lukte niet ({ex.Message}): voer stap2_{stempel}.sql met de hand uit."
            End Try
            Return (r, verslag)
        End Function

        Public Async Function WachtlijstAsync(Optional ookAfgehandeld As Boolean = False) As Task(Of List(Of CloudRegistratie)) Implements ITaltenixMobileUren.WachtlijstAsync
            Using c = Await OpenAsync()
                Dim lijst = (Await c.QueryAsync(Of CloudRegistratie)("
SELECT w.id AS Id, w.soort AS Soort, w.cloud_id AS CloudId, w.employee_id AS MedewerkerId, COALESCE(LTRIM(RTRIM(e.name)), w.medewerker, N'') AS Medewerker,
       w.datum AS Datum, w.van AS Van, w.tot AS Tot, w.uren AS Uren, ISNULL(w.project_id, N'') AS ProjectId, ISNULL(p.descr, N'') AS ProjectNaam,
       w.firma AS Firma, w.uurcode AS Uurcode, w.looncode AS Looncode, w.fase AS Fase, ISNULL(w.omschrijving, N'') AS Omschrijving, ISNULL(w.opmerking, N'') AS Opmerking,
       w.km AS Km, w.vervoer AS Vervoer, w.pauze AS IsPauze, ISNULL(w.document, N'') AS Document, w.opgehaald AS Opgehaald, w.status AS Status,
       CAST(CASE WHEN ISNULL(w.project_id, N'') = N'' OR p.id IS NOT NULL THEN 1 ELSE 0 END AS bit) AS Kiezen
FROM TALTENIX.erp_cloudregistratie AS w LEFT JOIN TALTENIX.employee AS e ON e.id = w.employee_id LEFT JOIN TALTENIX.project AS p ON p.id = w.project_id
WHERE @alles = 1 OR w.status = 0 ORDER BY w.datum, Medewerker, w.van", New With {.alles = If(ookAfgehandeld, 1, 0)})).ToList()
                ' Kiezen arrives as "the project is known"; it becomes the tick for open lines without messages.
                For Each r In lijst
                    If r.MedewerkerId = 0 Then r.Meldingen.Add("medewerker niet gekoppeld")
                    If r.Uren <= 0 Then r.Meldingen.Add("geen uren")
                    If r.IsPauze Then r.Meldingen.Add("pauze")
                    If Not r.Kiezen Then r.Meldingen.Add($"project {r.ProjectId} niet in TALTENIX")
                    If r.ProjectId = "" AndAlso r.Firma = 0 Then r.Meldingen.Add("geen project")
                    r.Kiezen = r.Status = 0 AndAlso r.Meldingen.Count = 0
                Next
                Return lijst
            End Using
        End Function

        ''' <summary>Boekt de open lijnen als uren (bron TaltenixMobile), elk apart; lijnen zonder medewerker of uren en pauzes niet.</summary>
        Public Async Function BoekWachtlijstAsync(lijnen As IEnumerable(Of CloudRegistratie)) As Task(Of (boekingen As Integer, fouten As List(Of String))) Implements ITaltenixMobileUren.BoekWachtlijstAsync
            Dim fouten As New List(Of String)
            Dim n = 0
            Using c = Await OpenAsync()
                Dim regels = Await InstellingAsync(Of VerwerkRegels)(c, VerwerkSleutel)
                For Each r In lijnen.Where(Function(x) x.Status = 0)
                    If r.MedewerkerId = 0 OrElse r.Uren <= 0 OrElse r.IsPauze Then
                        fouten.Add($"{r.Medewerker} {r.Datum:dd/MM}: {If(r.MeldingTekst <> "", r.MeldingTekst, "niet te boeken")}")
                        Continue For
                    End If
                    Dim l As New UrenLijn With {.Datum = r.Datum.Date, .MedewerkerId = r.MedewerkerId, .ProjectId = r.ProjectId, .Fase = r.Fase, .Van1 = r.Van, .Tot1 = r.Tot,
                        .Uren = r.Uren, .Looncode = If(r.Looncode <> 0, r.Looncode, regels.WerkLooncode), .Uurcode = r.Uurcode, .Km = r.Km, .Vervoer = r.Vervoer,
                        .Omschrijving = If(r.Omschrijving <> "", r.Omschrijving, r.SoortTekst), .Bron = BronMobiel, .Document = r.Sleutel}
                    ' The registration's hours win over its times: the difference counts as a break.
                    l.Pauze = Math.Max(0, Math.Round(If(l.UrenUitTijden(), r.Uren) - r.Uren, 2))
                    Using tx = c.BeginTransaction()
                        Dim fout = Await BoekInAsync(c, tx, {l})
                        If fout <> "" Then fouten.Add(fout) : Continue For
                        Await c.ExecuteAsync("UPDATE TALTENIX.erp_cloudregistratie SET status = 1 WHERE id = @id", New With {r.Id}, tx)
                        tx.Commit()
                    End Using
                    r.Status = 1
                    n += 1
                Next
            End Using
            Return (n, fouten)
        End Function

        ''' <summary>Negeert lijnen of zet ze terug open; geboekte lijnen blijven geboekt.</summary>
        Public Async Function NegeerAsync(ids As IEnumerable(Of Integer), negeren As Boolean) As Task Implements ITaltenixMobileUren.NegeerAsync
            Dim lijst = ids.Distinct().ToList()
            If lijst.Count = 0 Then Return
            Using c = Await OpenAsync()
                Await c.ExecuteAsync("UPDATE TALTENIX.erp_cloudregistratie SET status = @status WHERE id IN @lijst AND status <> 1", New With {.status = If(negeren, 2, 0), lijst})
            End Using
        End Function

    End Class

End Namespace
