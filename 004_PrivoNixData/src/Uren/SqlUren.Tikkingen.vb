Imports System.Globalization
Imports System.IO
Imports System.Text.Json
Imports Dapper
Imports ExcelDataReader
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Importeren
Imports PrivoNix.Uren

Namespace Uren

    Partial Public Class SqlUren

        ''' <summary>Sleutels in TALTENIX.settings: de omzetopties en de gekende koppelingen werknemer → medewerker.</summary>
        Private Const OmzetSleutel As String = "PrivoNix.Uren.Omzetopties", KoppelSleutel As String = "PrivoNix.Uren.Tikkingkoppeling"

        ''' <summary>Kolomkoppen van een tikkingbestand per veld van de tikking (kleine letters, zonder spaties).</summary>
        Private Shared ReadOnly Koppen As New Dictionary(Of String, String()) From {
            {"Werknemer", {"werknemer", "medewerker", "naam", "employee", "name", "personeel"}},
            {"Badge", {"badge", "kaart", "card"}},
            {"MedewerkerId", {"medewerkerid", "employeeid"}},
            {"ProjectId", {"project", "projectid", "projectnummer", "werf"}},
            {"Moment", {"moment", "tijdstip", "datumtijd", "timestamp", "van", "begin", "start"}},
            {"Datum", {"datum", "date", "dag"}},
            {"Tijd", {"tijd", "uur", "time"}},
            {"Tot", {"tot", "einde", "eind", "end", "stop"}},
            {"Soort", {"soort", "type", "actie", "reden"}},
            {"Adres", {"adres", "locatie", "address", "location"}},
            {"Omschrijving", {"omschrijving", "opmerking", "description", "melding"}}}

        ''' <summary>
        ''' Reads a tick file into raw string rows and hands them to LeesRijen, which does all
        ''' header matching and parsing. Only the extension picks the reader: .csv and .txt in any
        ''' case take the text path, and every other extension is opened as a workbook.
        ''' </summary>
        Public Async Function LeesAsync(pad As String) As Task(Of TikkingImport) Implements ITikkingen.LeesAsync
            Dim rijen As List(Of String())
            If {".csv", ".txt"}.Contains(Path.GetExtension(pad).ToLowerInvariant()) Then
                ' The whole file is read as bytes first, so ImportBestand.Tekst can turn them into
                ' text before LeesCsv splits it into cells.
                rijen = ImportBestand.LeesCsv(ImportBestand.Tekst(Await File.ReadAllBytesAsync(pad)))
            Else
                rijen = New List(Of String())
                ' FileShare.ReadWrite lets the workbook be read while another program still has it
                ' open for writing.
                Using bestand As New FileStream(pad, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), lezer = ExcelReaderFactory.CreateReader(bestand)
                    ' Enkel het eerste werkblad.
                    Do While lezer.Read()
                        ' Each row array is sized to that row's FieldCount, so rows can differ in
                        ' length; veld in LeesRijen guards against indexes past the end.
                        Dim r(lezer.FieldCount - 1) As String
                        For i = 0 To lezer.FieldCount - 1
                            Dim v = lezer.GetValue(i)
                            ' Date cells are written as invariant "yyyy-MM-dd HH:mm:ss", so
                            ' Tijdstip can read them back whatever the sheet's display format.
                            ' Other values go through Convert.ToString, where a null cell becomes
                            ' an empty string.
                            r(i) = If(TypeOf v Is Date, CDate(v).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture),
                                      Convert.ToString(v, CultureInfo.InvariantCulture)).Trim()
                        Next
                        rijen.Add(r)
                    Loop
                End Using
            End If
            ' Both paths meet here, so a text file and a workbook with the same headers give the
            ' same result.
            Return LeesRijen(rijen)
        End Function

        ''' <summary>De eerste rij met inhoud is de koprij; elke volgende rij met een werknemer en een tijdstip is een tikking.</summary>
        Friend Shared Function LeesRijen(rijen As IList(Of String())) As TikkingImport
            Dim uit As New TikkingImport
            ' Leading blank rows are passed over, and the first row with any non-blank cell is the
            ' header, wherever it stands.
            Dim kop = rijen.FirstOrDefault(Function(r) r.Any(Function(c) Not String.IsNullOrWhiteSpace(c)))
            If kop Is Nothing Then
                ' Only the message is filled; the caller gets no ticks.
                uit.Meldingen.Add("Het bestand is leeg.")
                Return uit
            End If
            uit.Kolommen = kop.Select(Function(c) If(c, "").Trim()).ToList()
            Dim plaats As New Dictionary(Of String, Integer)
            For Each k In Koppen
                ' Spaces are removed and the header is lower-cased before matching, so "Medewerker
                ' Id" matches "medewerkerid". For each field, the leftmost matching column wins.
                Dim i = uit.Kolommen.FindIndex(Function(c) k.Value.Contains(c.Replace(" ", "").ToLowerInvariant()))
                If i >= 0 Then plaats(k.Key) = i
            Next
            ' A file without an identity column or without a time column stops with messages and
            ' no ticks. Both checks run first, so both problems are reported together.
            If Not plaats.ContainsKey("Werknemer") AndAlso Not plaats.ContainsKey("Badge") Then uit.Meldingen.Add("Geen kolom met de werknemer of de badge gevonden.")
            If Not plaats.ContainsKey("Moment") AndAlso Not plaats.ContainsKey("Datum") Then uit.Meldingen.Add("Geen kolom met het tijdstip of de datum gevonden.")
            If uit.Meldingen.Count > 0 Then Return uit

            ' Gives the trimmed cell for a field, or "" when the field has no column or the row is
            ' shorter than the header.
            Dim veld = Function(r As String(), naam As String) As String
                           Dim i As Integer
                           Return If(plaats.TryGetValue(naam, i) AndAlso i < r.Length, If(r(i), "").Trim(), "")
                       End Function
            ' IndexOf is 0-based, so nr starts at the header's 1-based row number and is raised
            ' before each row. For example, a header at index 0 gives nr 1, and the first data row
            ' is reported as "Rij 2".
            Dim nr = rijen.IndexOf(kop) + 1
            For Each r In rijen.Skip(nr)
                nr += 1
                ' Blank rows are skipped silently but were already counted in nr, so later
                ' messages keep the right row number.
                If r.All(Function(c) String.IsNullOrWhiteSpace(c)) Then Continue For
                ' A Moment column is preferred. Otherwise Datum and Tijd are joined with a space,
                ' so "31/12/2024" and "07:30" become "31/12/2024 07:30", and a date without a time
                ' parses as midnight.
                Dim moment = Tijdstip(If(veld(r, "Moment") <> "", veld(r, "Moment"), (veld(r, "Datum") & " " & veld(r, "Tijd")).Trim()))
                If Not moment.HasValue Then
                    ' A row with no readable time is reported and dropped without stopping the
                    ' rest of the import.
                    uit.Meldingen.Add($"Rij {nr}: geen geldig tijdstip.")
                    Continue For
                End If
                ' An end of just "16:00" parses with Date.MinValue's day. Moved onto the start's
                ' day, it becomes, for example, 31/12/2024 16:00.
                Dim tot = Tijdstip(veld(r, "Tot"))
                ' Een einde met enkel een uur hoort bij de dag van het begin.
                If tot.HasValue AndAlso tot.Value.Date = Date.MinValue Then tot = moment.Value.Date.Add(tot.Value.TimeOfDay)
                ' Type and description are searched together in lower case, so "thuis", "firma",
                ' "pauze" or "werf" count in either column, also as part of a longer word.
                Dim soort = (veld(r, "Soort") & " " & veld(r, "Omschrijving")).ToLowerInvariant()
                Dim mw As Integer
                ' An empty or non-numeric MedewerkerId leaves mw at 0, meaning no employee.
                Integer.TryParse(veld(r, "MedewerkerId"), mw)
                ' A project column wins and is upper-cased; otherwise Tikking.ProjectUit takes the
                ' project from the description.
                Dim t As New Tikking With {
                    .Werknemer = veld(r, "Werknemer"), .Badge = veld(r, "Badge"), .MedewerkerId = mw, .Moment = moment.Value, .Tot = tot,
                    .Adres = veld(r, "Adres"), .Omschrijving = veld(r, "Omschrijving"),
                    .ProjectId = If(veld(r, "ProjectId") <> "", veld(r, "ProjectId").ToUpperInvariant(), Tikking.ProjectUit(veld(r, "Omschrijving"))),
                    .Thuis = soort.Contains("thuis"), .OpFirma = soort.Contains("firma"), .IsPauze = soort.Contains("pauze")}
                ' A tick counts as a site report when it has a project or its text mentions
                ' "werf".
                t.Werfmelding = t.ProjectId <> "" OrElse soort.Contains("werf")
                uit.Tikkingen.Add(t)
            Next
            Return uit
        End Function

        ''' <summary>Een datum en tijd uit een cel: ISO, of zoals in België geschreven (31/12/2024 07:30). Enkel een uur geeft Date.MinValue als dag.</summary>
        Private Shared Function Tijdstip(tekst As String) As Date?
            Dim d As Date
            ' An empty cell, which is what veld returns for a missing column, gives no time.
            If tekst = "" Then Return Nothing
            ' The nl-BE culture is tried first, so "05/06/2024" is read day-first as 5 June. The
            ' invariant culture is tried only when that fails.
            If Date.TryParse(tekst, CultureInfo.GetCultureInfo("nl-BE"), DateTimeStyles.NoCurrentDateDefault, d) OrElse
               Date.TryParse(tekst, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, d) Then Return d
            Return Nothing
        End Function

        ''' <summary>
        ''' Tikkingen rechtstreeks uit de clouddatabase van TaltenixMobile, via de procedure
        ''' IMPORT.erp.tikkingen; werknemer en project komen uit de mappingdatabase.
        ''' </summary>
        Public Async Function LeesCloudAsync(cloudConnectionString As String, bedrijf As String, van As Date, tot As Date, Optional mappingDatabase As String = "MAPPING") As Task(Of TikkingImport) Implements ITikkingen.LeesCloudAsync
            ' The company code is checked before any connection is opened.
            If String.IsNullOrWhiteSpace(bedrijf) Then Throw New InvalidOperationException("Geen bedrijf voor TaltenixMobile (instellingen van de synctool in deze database).")
            Dim uit As New TikkingImport
            Using cn As New SqlConnection(cloudConnectionString)
                Await cn.OpenAsync()
                ' OBJECT_ID with type 'P' tests that the stored procedure exists, so its absence
                ' gives a readable message instead of an error from the call.
                If (Await cn.ExecuteScalarAsync(Of Integer)("SELECT CASE WHEN OBJECT_ID(N'IMPORT.erp.tikkingen', N'P') IS NULL THEN 0 ELSE 1 END")) = 0 Then
                    Throw New InvalidOperationException("De procedure IMPORT.erp.tikkingen bestaat nog niet op de cloudserver (cafcamobile-export/erp-procedures.sql).")
                End If
                ' Only an active company with this exact code counts. ExecuteScalarAsync(Of
                ' Integer?) yields Nothing when no row matches, and TOP (1) picks one when several
                ' do.
                Dim companyId = Await cn.ExecuteScalarAsync(Of Integer?)("SELECT TOP (1) CompanyID FROM Companys WHERE CompanyCode = @bedrijf AND CompanyActive = 1", New With {bedrijf})
                If Not companyId.HasValue Then Throw New InvalidOperationException($"Bedrijf {bedrijf} niet gevonden in TaltenixMobile.")
                ' Dapper maps the procedure's columns onto Tikking properties by name. Only whole
                ' dates are passed, so any time of day in the range is dropped, and a null mapping
                ' name is sent as "".
                uit.Tikkingen = (Await cn.QueryAsync(Of Tikking)("IMPORT.erp.tikkingen",
                    New With {.CompanyID = companyId.Value, .Van = van.Date, .Tot = tot.Date, .Mapping = If(mappingDatabase, "")},
                    commandType:=CommandType.StoredProcedure, commandTimeout:=120)).Select(AddressOf Opgeschoond).ToList()
            End Using
            ' Meldingen stays empty on this path; problems come back as exceptions instead.
            Return uit
        End Function

        ''' <summary>Tikkingen via de export van TaltenixMobile (query "tikkingen").</summary>
        Public Async Function LeesExportAsync(url As String, v As TaltenixMobileVerbinding, van As Date, tot As Date) As Task(Of TikkingImport) Implements ITikkingen.LeesExportAsync
            If v Is Nothing OrElse Not v.IsVolledig Then Throw New InvalidOperationException("Geen aanmelding van de synctool in deze database.")
            Dim opties As New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}
            ' Each returned JSON element becomes a Tikking with case-insensitive property names,
            ' so "werknemer" also fills Werknemer.
            Dim rijen = Await New TaltenixMobilePlanningLezer With {.Url = url}.OpvragingAsync(v, "tikkingen", van.Date, tot.Date)
            Return New TikkingImport With {.Tikkingen = rijen.Select(Function(e) Opgeschoond(e.Deserialize(Of Tikking)(opties))).ToList()}
        End Function

        ''' <summary>Ontbrekende teksten worden leeg; een project zonder nummer wordt uit de omschrijving gehaald.</summary>
        Private Shared Function Opgeschoond(t As Tikking) As Tikking
            ' The same object is changed and returned. Werknemer and Badge are trimmed, while
            ' Adres and Omschrijving are only made non-null.
            t.Werknemer = If(t.Werknemer, "").Trim() : t.Badge = If(t.Badge, "").Trim() : t.Adres = If(t.Adres, "")
            t.Omschrijving = If(t.Omschrijving, "")
            ' An existing project number is trimmed but, unlike in LeesRijen, not upper-cased.
            t.ProjectId = If(String.IsNullOrWhiteSpace(t.ProjectId), Tikking.ProjectUit(t.Omschrijving), t.ProjectId.Trim())
            Return t
        End Function

        ''' <summary>
        ''' Zoekt de medewerker van elk werkblok (gekende koppeling, anders dezelfde naam), vult de
        ''' projectnaam aan en duidt aan wat al als tikking geboekt staat.
        ''' </summary>
        Public Async Function KoppelAsync(blokken As List(Of Werkblok)) As Task Implements ITikkingen.KoppelAsync
            ' A null or empty list returns without opening a connection.
            If blokken Is Nothing OrElse blokken.Count = 0 Then Return
            Using c = Await OpenAsync()
                ' The stored links are copied into a case-insensitive dictionary, so "JANSSENS"
                ' finds a link saved as "Janssens".
                Dim koppeling = New Dictionary(Of String, Integer)(Await InstellingAsync(Of Dictionary(Of String, Integer))(c, KoppelSleutel), StringComparer.OrdinalIgnoreCase)
                ' Employees are keyed by name, case-insensitively; when two share a name, the
                ' first one listed wins.
                Dim namen = (Await MedewerkerLijstAsync(c)).GroupBy(Function(m) m.Naam, StringComparer.OrdinalIgnoreCase).ToDictionary(Function(g) g.Key, Function(g) g.First().Id, StringComparer.OrdinalIgnoreCase)
                Dim mw As Integer
                ' Only unlinked blocks are touched, so an employee set earlier is never
                ' overwritten. A remembered link beats a name match.
                For Each b In blokken.Where(Function(x) x.MedewerkerId = 0)
                    If koppeling.TryGetValue(b.Werknemer.Trim(), mw) OrElse namen.TryGetValue(b.Werknemer.Trim(), mw) Then b.MedewerkerId = mw
                Next
                ' The names of all distinct non-empty project numbers are fetched in one query;
                ' Dapper expands IN @projecten into a parameter list.
                Dim projecten = blokken.Select(Function(b) b.ProjectId).Where(Function(p) p <> "").Distinct(StringComparer.OrdinalIgnoreCase).ToList()
                If projecten.Count > 0 Then
                    ' Ids are trimmed as keys, so a padded id column still matches the block's
                    ' project number.
                    Dim projectNamen = (Await c.QueryAsync(Of (Id As String, Naam As String))("SELECT id, ISNULL(descr, N'') FROM TALTENIX.project WHERE id IN @projecten", New With {projecten})).
                        ToDictionary(Function(p) p.Id.Trim(), Function(p) p.Naam, StringComparer.OrdinalIgnoreCase)
                    For Each b In blokken.Where(Function(x) x.ProjectId <> "")
                        Dim naam As String = Nothing
                        ' A found name only fills an empty ProjectNaam. An unknown project gets
                        ' one message, unless a message already mentions that number.
                        If projectNamen.TryGetValue(b.ProjectId, naam) Then
                            If b.ProjectNaam = "" Then b.ProjectNaam = naam
                        ElseIf Not b.Meldingen.Any(Function(m) m.Contains(b.ProjectId)) Then
                            b.Meldingen.Add($"project {b.ProjectId} bestaat niet")
                        End If
                    Next
                End If
                ' Only linked blocks are compared with booked lines; when none is linked,
                ' InTaltenix and AlGeboekt stay as they were.
                Dim gekend = blokken.Where(Function(b) b.MedewerkerId <> 0).ToList()
                If gekend.Count = 0 Then Return
                ' One query covers every linked employee from the earliest to the latest block
                ' date. It can return days with no block, and the lookup below ignores those.
                Dim lijnen = Await LijnenAsync(c, "l.employee_id IN @mws AND l.[date] >= @van AND l.[date] <= @tot",
                    New With {.mws = gekend.Select(Function(b) b.MedewerkerId).Distinct().ToList(), .van = gekend.Min(Function(b) b.Datum).Date, .tot = gekend.Max(Function(b) b.Datum).Date})
                ' Lines are grouped per employee and day. A day without lines gives an empty
                ' group, so InTaltenix becomes 0.
                Dim perDag = lijnen.ToLookup(Function(l) (l.MedewerkerId, l.Datum.Date))
                For Each b In gekend
                    Dim dag = perDag((b.MedewerkerId, b.Datum.Date)).ToList()
                    ' InTaltenix is the day's total already booked from any source, rounded to two
                    ' decimals.
                    b.InTaltenix = Math.Round(dag.Sum(Function(l) l.Uren), 2)
                    ' Dezelfde tikking: een lijn uit de tikkingen met hetzelfde begin en project.
                    b.AlGeboekt = dag.Any(Function(l) l.Bron = BronTrack AndAlso l.Van1 = b.Van AndAlso String.Equals(l.ProjectId.Trim(), b.ProjectId, StringComparison.OrdinalIgnoreCase))
                Next
            End Using
        End Function

        ''' <summary>De gekozen, klare werkblokken als urenlijnen boeken (bron TaltenixTrack), elk apart.</summary>
        Public Async Function BoekAsync(blokken As IEnumerable(Of Werkblok)) As Task(Of (boekingen As Integer, ongeboekt As List(Of String))) Implements ITikkingen.BoekAsync
            Dim ongeboekt As New List(Of String)
            Dim n = 0
            Using c = Await OpenAsync()
                ' Only chosen blocks that report IsKlaar are booked; the others appear neither in
                ' the count nor in ongeboekt.
                For Each b In blokken.Where(Function(x) x.Kiezen AndAlso x.IsKlaar)
                    ' A block without a project uses a new ProjectStandaard's defaults. Otherwise
                    ' the project's phase, validation and invoicing defaults are looked up, once
                    ' per block.
                    Dim std = If(b.ProjectId = "", New ProjectStandaard, Await ProjectStandaardAsync(b.ProjectId))
                    Dim l As New UrenLijn With {.Datum = b.Datum.Date, .MedewerkerId = b.MedewerkerId, .ProjectId = b.ProjectId, .ProjectNaam = b.ProjectNaam,
                        .Van1 = b.Van, .Tot1 = b.Tot, .Pauze = b.Pauze, .Uren = b.Uren, .Looncode = b.Looncode, .Fase = std.Fase,
                        .Validatie = std.Validatie, .Factureren = std.Factureren, .Omschrijving = If(b.IsRit, "Rit", ""), .Bron = BronTrack}
                    ' Each block is booked on its own, so a failure leaves earlier bookings in
                    ' place and the loop goes on.
                    Dim r = Await BoekLijnenAsync(c, {l})
                    If r.Fout = "" Then
                        b.Geboekt = True
                        ' n adds the count that BoekLijnenAsync reports, not one per block.
                        n += r.Aantal
                    Else
                        ' An error text containing a colon is kept as it is; otherwise the worker,
                        ' date and times are put in front.
                        ongeboekt.Add(If(r.Fout.Contains(":"), r.Fout, $"{b.Werknemer} {b.Datum:dd/MM} {b.TijdTekst}: {r.Fout}"))
                    End If
                Next
            End Using
            Return (n, ongeboekt)
        End Function

        ''' <summary>Onthoudt welke medewerker bij een naam op de tikkingen hoort; 0 vergeet de koppeling.</summary>
        Public Async Function OnthoudKoppelingAsync(werknemer As String, medewerkerId As Integer) As Task Implements ITikkingen.OnthoudKoppelingAsync
            ' The name is trimmed, as KoppelAsync trims before its lookup.
            werknemer = If(werknemer, "").Trim()
            If werknemer = "" Then Return
            Using c = Await OpenAsync()
                Dim koppeling = New Dictionary(Of String, Integer)(Await InstellingAsync(Of Dictionary(Of String, Integer))(c, KoppelSleutel), StringComparer.OrdinalIgnoreCase)
                ' 0 removes the link, and removing a missing name does nothing; any other id adds
                ' or replaces the link, matching names case-insensitively.
                If medewerkerId = 0 Then koppeling.Remove(werknemer) Else koppeling(werknemer) = medewerkerId
                ' The whole map is written back as JSON under KoppelSleutel.
                Await BewaarInstellingAsync(c, KoppelSleutel, JsonSerializer.Serialize(koppeling))
            End Using
        End Function

        ''' <summary>
        ''' The options are read from the settings under OmzetSleutel.
        ''' </summary>
        Public Async Function OmzetOptiesAsync() As Task(Of OmzetOpties) Implements ITikkingen.OmzetOptiesAsync
            Using c = Await OpenAsync()
                Return Await InstellingAsync(Of OmzetOpties)(c, OmzetSleutel)
            End Using
        End Function

        ''' <summary>
        ''' The options are stored as JSON under the same key that OmzetOptiesAsync reads.
        ''' </summary>
        Public Async Function BewaarOmzetOptiesAsync(o As OmzetOpties) As Task Implements ITikkingen.BewaarOmzetOptiesAsync
            Using c = Await OpenAsync()
                Await BewaarInstellingAsync(c, OmzetSleutel, JsonSerializer.Serialize(o))
            End Using
        End Function

    End Class

End Namespace
