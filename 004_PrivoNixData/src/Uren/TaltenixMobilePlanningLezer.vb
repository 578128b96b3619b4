' Builds a staff planning board from one of two sources: stored procedures on a cloud SQL Server
' database, or form posts to an HTTP export endpoint that answers in JSON. PlanningAsync picks the
' source and turns rows into PlanningRij and BordRij objects. On the cloud path Dapper maps
' columns by name; on the export path NaarPlanningRij and NaarBordRij read them through the small
' JSON helpers. Zet then expands the rows into per-day board items and boards. Reads go through
' ExportAsync and writes through ActieAsync, and both end in PostAsync, which unpacks the shared
' ok/rows/error envelope.
Imports System.Globalization
Imports System.Net.Http
Imports System.Text.Json
Imports PrivoNix.Uren
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Uren
Public Class TaltenixMobilePlanningLezer
    Implements ITaltenixMobilePlanning


#Region "Functionaliteit"

    ''' <summary>
    ''' Shared, so one client with its connection pool serves every instance and every call. The
    ''' 120-second timeout covers writes as well as reads.
    ''' </summary>
    Private Shared ReadOnly Http As New HttpClient With {.Timeout = TimeSpan.FromSeconds(120)}

    ''' <summary>
    ''' Every post from ExportAsync and ActieAsync goes to this address, so it must be set before
    ''' any async method runs.
    ''' </summary>
    Public Property Url As String = "https://planning.example/Util/ErpExport.ashx"

    ''' <summary>
    ''' Appends to r.Items, r.Meldingen and r.Borden and replaces r.NietGekoppeld; it never clears
    ''' the lists it appends to. van and tot are an inclusive day range and should carry no time
    ''' part, as PlanningAsync ensures.
    ''' </summary>
    Public Shared Sub Zet(r As TaltenixMobilePlanning, rijen As IEnumerable(Of PlanningRij), borden As IEnumerable(Of BordRij), van As Date, tot As Date)
        ' The key (row Id, employee, day) lets an identical row that arrives twice produce only
        ' one item per day.
        Dim rijset As New HashSet(Of (Id As Integer, Mw As Integer, Datum As Date))
        ' Sorted and case-insensitive, so a name met several times is listed once, and the list
        ' comes out alphabetical.
        Dim nietGekoppeld As New SortedSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim herhalingen As Integer = 0

        For Each rij In rijen
            ' Rows tied to a work order are dropped entirely; they are neither placed nor reported
            ' as unlinked.
            If rij.CloudWerkbon <> 0 Then Continue For
            ' The employee id counts only when Firma is 0 or missing. For example, Firma 3 with
            ' MedewerkerId 12 gives mw 0, so the row lands in NietGekoppeld rather than on the
            ' board.
            Dim mw As Integer = If(rij.Firma.GetValueOrDefault() <> 0, 0, rij.MedewerkerId.GetValueOrDefault())
            If mw = 0 Then
                ' Falls back to the cloud employee number when the row carries no name.
                nietGekoppeld.Add(If(rij.Werknemer <> "", rij.Werknemer, $"cloudmedewerker {rij.CloudMedewerker}"))
                Continue For
            End If
            ' Counted once per linked row, not once per day it covers.
            If rij.Herhaling Then herhalingen += 1

            ' Een einde om middernacht hoort nog bij de dag ervoor.
            Dim rijTot As Date = If(rij.Tot.HasValue AndAlso rij.Tot.Value > rij.Van, rij.Tot.Value, rij.Van)
            ' rijTot falls back to Van when Tot is missing or not after Van, so such a row stays on
            ' its start day only. Example: day 1 09:00 to day 3 00:00 gives an end of day 2, so
            ' the row is placed on days 1 and 2.
            Dim eind As Date = If(rijTot > rij.Van AndAlso rijTot.TimeOfDay = TimeSpan.Zero, rijTot.AddDays(-1).Date, rijTot.Date)
            ' Guards the invariant eind >= start day, so the day loop always runs at least once
            ' when the start day lies in range.
            If eind < rij.Van.Date Then eind = rij.Van.Date
            ' A row that still spans several calendar days after the midnight rule is shown as
            ' all-day on each of those days.
            Dim meerdaags As Boolean = eind > rij.Van.Date
            ' Rows that began before the range are clipped to van. Example: range days 10 to 16
            ' and a row on days 8 to 12 give items on days 10, 11 and 12 only.
            Dim d As Date = If(rij.Van.Date >= van, rij.Van.Date, van)
            Do While d <= eind AndAlso d <= tot
                ' HashSet.Add returns False for a key already seen, and that skips the duplicate.
                If rijset.Add((rij.Id, mw, d)) Then
                    Dim helDag As Boolean = rij.HeleDag OrElse meerdaags
                    ' Each day gets its own item and its own TaltenixMobileAfspraak. All-day items
                    ' have null Van/Tot times, and their appointment runs from the start date to
                    ' eind. The title falls back from trimmed Onderwerp to Label to "Afspraak".
                    ' The description joins the trimmed text with a note about an unlinked
                    ' project, and empty parts are dropped before the join. Only positive-Id rows
                    ' that are not leave, not recurring and not tied to a work order are marked
                    ' editable.
                    r.Items.Add(New PlanbordItem With {
                        .Soort = "TaltenixMobile",
                        .Sleutel = If(rij.Onderwerp <> "", rij.Onderwerp.Trim(), If(rij.Label <> "", rij.Label, "Afspraak")),
                        .MedewerkerId = mw,
                        .Datum = d,
                        .Van = If(helDag, New TimeSpan?(), rij.Van.TimeOfDay),
                        .Tot = If(helDag, New TimeSpan?(), rijTot.TimeOfDay),
                        .Klant = rij.Locatie.Trim(),
                        .ProjectId = (If(rij.ProjectId, "")).Trim(),
                        .Omschrijving = String.Join(" · ", {
                            rij.Omschrijving.Trim(),
                            If(String.IsNullOrWhiteSpace(rij.ProjectId) AndAlso rij.CloudProject <> 0,
                               $"project {rij.CloudProject} van TaltenixMobile is niet gekoppeld aan TALTENIX", "")
                        }.Where(Function(t) t <> "")),
                        .Status = rij.Label.Trim(),
                        .Toestand = If(rij.Verlof, "Verlof", ""),
                        .Kleur = Kleur(rij.Kleur),
                        .Afspraak = New TaltenixMobileAfspraak With {
                            .Id = rij.Id,
                            .MedewerkerId = mw,
                            .CloudMedewerker = rij.CloudMedewerker,
                            .HeleDag = helDag,
                            .Van = If(helDag, rij.Van.Date, rij.Van),
                            .Tot = If(helDag, eind, rijTot),
                            .Onderwerp = rij.Onderwerp.Trim(),
                            .Omschrijving = rij.Omschrijving,
                            .Locatie = rij.Locatie.Trim(),
                            .LabelId = rij.LabelId,
                            .Bewerkbaar = Not rij.Verlof AndAlso Not rij.Herhaling AndAlso rij.CloudWerkbon = 0 AndAlso rij.Id > 0
                        }
                    })
                End If
                ' Whole-day steps: a timed single-day row visits exactly one day.
                d = d.AddDays(1)
            Loop
        Next
        ' Rows that were skipped as unlinked contribute names here even when they fall outside the
        ' date range.
        r.NietGekoppeld = nietGekoppeld.ToList()
        If herhalingen > 0 Then r.Meldingen.Add($"{herhalingen} herhalende afspraken: enkel hun eerste datum staat op het bord.")

        ' Rows sharing a Bord number form one board. Code and Naam come from the first row of the
        ' group.
        For Each groep In borden.GroupBy(Function(b) b.Bord)
            Dim b0 = groep.First()
            ' Applies the same Firma rule as the appointments. Distinct keeps the first
            ' occurrence, so the lowest Volgorde decides the position. Example: (Volgorde 2, mw
            ' 7), (1, mw 5), (3, mw 7) gives [5, 7].
            Dim volgorde = groep.OrderBy(Function(b) b.Volgorde).Where(Function(b) b.Firma.GetValueOrDefault() = 0 AndAlso b.MedewerkerId.GetValueOrDefault() <> 0).Select(Function(b) b.MedewerkerId.Value).Distinct().ToList()
            ' Any row of the board that carries a cloud employee number switches AllesBehalve off
            ' for the whole board.
            Dim metCloudMedewerker As Boolean = groep.Any(Function(b) b.CloudMedewerker <> 0)
            r.Borden.Add(New PlanbordBord With {
                .Code = b0.Code.Trim(),
                .Naam = b0.Naam.Trim(),
                .AllesBehalve = b0.AllesBehalve AndAlso Not metCloudMedewerker,
                .Medewerkers = volgorde
            })
        Next
    End Sub

    ''' <summary>
    ''' Normalises a colour to "#RRGGBB", or "" when it cannot. A decimal integer keeps its low 24
    ''' bits, so -16776961 (&amp;HFF0000FF) becomes "#0000FF". A nine-character "#AARRGGBB" loses
    ''' its two alpha digits, so "#80FF0000" becomes "#FF0000". A seven-character value starting
    ''' with "#" passes through unchanged.
    ''' </summary>
    Public Shared Function Kleur(k As String) As String
        k = If(k, "").Trim()
        If k = "" Then Return ""
        Dim argb As Integer
        If Integer.TryParse(k, NumberStyles.Integer, CultureInfo.InvariantCulture, argb) Then
            Return "#" & (argb And &HFFFFFF).ToString("X6")
        ElseIf k.StartsWith("#") AndAlso k.Length = 9 Then
            Return "#" & k.Substring(3)
        ElseIf k.StartsWith("#") AndAlso k.Length = 7 Then
            Return k
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Returns Nothing both when the property is absent and when it is not a JSON string; callers
    ''' turn that into "" with If(...).
    ''' </summary>
    Private Shared Function Tekst(e As JsonElement, n As String) As String
        Dim p As JsonElement
        If Not e.TryGetProperty(n, p) OrElse p.ValueKind <> JsonValueKind.String Then Return Nothing
        Return p.GetString()
    End Function

    ''' <summary>
    ''' Only a JSON number counts. A quoted "12" is treated like an absent property and yields
    ''' Nothing.
    ''' </summary>
    Private Shared Function Getal(e As JsonElement, n As String) As Integer?
        Dim p As JsonElement
        If Not e.TryGetProperty(n, p) OrElse p.ValueKind <> JsonValueKind.Number Then Return Nothing
        Return p.GetInt32()
    End Function

    ''' <summary>
    ''' Only the literal true gives True; 1, "1" or "true" as a string give False.
    ''' </summary>
    Private Shared Function Waar(e As JsonElement, n As String) As Boolean
        Dim p As JsonElement
        Return e.TryGetProperty(n, p) AndAlso p.ValueKind = JsonValueKind.True
    End Function

    ''' <summary>
    ''' Accepts only the exact second-precision form without fraction or offset; anything else
    ''' becomes Nothing.
    ''' </summary>
    Private Shared Function Datum(e As JsonElement, n As String) As Date?
        Dim s As String = Tekst(e, n)
        Dim dt As Date
        If s Is Nothing OrElse Not Date.TryParseExact(s, "yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then Return Nothing
        Return dt
    End Function

    ''' <summary>
    ''' MedewerkerId, Firma, Tot and ProjectId keep Nothing when absent, because Zet tells absent
    ''' from zero or empty for them. A missing Van becomes Date.MinValue through GetValueOrDefault.
    ''' </summary>
    Private Shared Function NaarPlanningRij(e As JsonElement) As PlanningRij
        Return New PlanningRij With {
            .Id = Getal(e, "Id").GetValueOrDefault(),
            .CloudMedewerker = Getal(e, "CloudMedewerker").GetValueOrDefault(),
            .Werknemer = If(Tekst(e, "Werknemer"), ""),
            .MedewerkerId = Getal(e, "MedewerkerId"),
            .Firma = Getal(e, "Firma"),
            .Van = Datum(e, "Van").GetValueOrDefault(),
            .Tot = Datum(e, "Tot"),
            .HeleDag = Waar(e, "HeleDag"),
            .Onderwerp = If(Tekst(e, "Onderwerp"), ""),
            .Omschrijving = If(Tekst(e, "Omschrijving"), ""),
            .Locatie = If(Tekst(e, "Locatie"), ""),
            .Label = If(Tekst(e, "Label"), ""),
            .Kleur = If(Tekst(e, "Kleur"), ""),
            .LabelId = Getal(e, "LabelId").GetValueOrDefault(),
            .ProjectId = Tekst(e, "ProjectId"),
            .CloudProject = Getal(e, "CloudProject").GetValueOrDefault(),
            .CloudWerkbon = Getal(e, "CloudWerkbon").GetValueOrDefault(),
            .Verlof = Waar(e, "Verlof"),
            .Herhaling = Waar(e, "Herhaling")
        }
    End Function

    ''' <summary>
    ''' Same defaulting scheme as NaarPlanningRij: MedewerkerId and Firma stay nullable, everything
    ''' else falls back to 0, "" or False.
    ''' </summary>
    Private Shared Function NaarBordRij(e As JsonElement) As BordRij
        Return New BordRij With {
            .Bord = Getal(e, "Bord").GetValueOrDefault(),
            .Code = If(Tekst(e, "Code"), ""),
            .Naam = If(Tekst(e, "Naam"), ""),
            .CloudMedewerker = Getal(e, "CloudMedewerker").GetValueOrDefault(),
            .MedewerkerId = Getal(e, "MedewerkerId"),
            .Firma = Getal(e, "Firma"),
            .Volgorde = Getal(e, "Volgorde").GetValueOrDefault(),
            .Kleur = If(Tekst(e, "Kleur"), ""),
            .AllesBehalve = Waar(e, "AllesBehalve")
        }
    End Function

    ''' <summary>
    ''' On the cloud path Dapper fills this by column name; on the export path NaarPlanningRij fills
    ''' it from JSON properties of the same names.
    ''' </summary>
    Public Class PlanningRij

        Public Property Id As Integer

        Public Property CloudMedewerker As Integer

        Public Property Werknemer As String = ""

        Public Property MedewerkerId As Integer?

        Public Property Firma As Integer?

        Public Property Van As Date

        Public Property Tot As Date?

        Public Property HeleDag As Boolean

        Public Property Onderwerp As String = ""

        Public Property Omschrijving As String = ""

        Public Property Locatie As String = ""

        Public Property Label As String = ""

        Public Property Kleur As String = ""

        Public Property LabelId As Integer

        Public Property ProjectId As String

        Public Property CloudProject As Integer

        Public Property CloudWerkbon As Integer

        Public Property Verlof As Boolean

        Public Property Herhaling As Boolean

    End Class

    ''' <summary>
    ''' One row per board entry; Zet groups these by Bord.
    ''' </summary>
    Public Class BordRij

        Public Property Bord As Integer

        Public Property Code As String = ""

        Public Property Naam As String = ""

        Public Property CloudMedewerker As Integer

        Public Property MedewerkerId As Integer?

        Public Property Firma As Integer?

        Public Property Volgorde As Integer

        Public Property Kleur As String = ""

        Public Property AllesBehalve As Boolean

    End Class

#End Region


#Region "Keuzes"

    ''' <summary>
    ''' Runs two export queries with today as both range dates. Every label is kept with its
    ''' normalised colour. An employee is kept only when Firma is 0 and MedewerkerId is nonzero, as
    ''' the tuple (cloud number, employee id, trimmed name).
    ''' </summary>
    Public Async Function KeuzesAsync(v As TaltenixMobileVerbinding) As Task(Of TaltenixMobileKeuzes) Implements ITaltenixMobilePlanning.KeuzesAsync
        If v Is Nothing OrElse Not v.IsVolledig Then Throw New InvalidOperationException("Geen aanmelding van de synctool in deze database.")
        Dim r As New TaltenixMobileKeuzes
        Dim Today As Date = Date.Today
        For Each rij In Await ExportAsync(v, "planninglabels", Today, Today)
            r.Labels.Add((Getal(rij, "Id").GetValueOrDefault(), If(Tekst(rij, "Naam"), "").Trim(), Kleur(Tekst(rij, "Kleur"))))
        Next
        For Each rij In Await ExportAsync(v, "planningmedewerkers", Today, Today)
            Dim mw As Integer = If(Getal(rij, "Firma").GetValueOrDefault() = 0, Getal(rij, "MedewerkerId").GetValueOrDefault(), 0)
            If mw <> 0 Then r.Medewerkers.Add((Getal(rij, "CloudMedewerker").GetValueOrDefault(), mw, If(Tekst(rij, "Werknemer"), "").Trim()))
        Next
        Return r
    End Function

#End Region


#Region "Afspraken"

    ''' <summary>
    ''' All checks run before any network call. A timed appointment needs an end strictly after its
    ''' start. An all-day one compares dates only, so start and end may be the same day. Times are
    ''' sent to the minute, so seconds are dropped.
    ''' </summary>
    Public Async Function BewaarAfspraakAsync(v As TaltenixMobileVerbinding, a As TaltenixMobileAfspraak) As Task(Of Integer) Implements ITaltenixMobilePlanning.BewaarAfspraakAsync
        If v Is Nothing OrElse Not v.IsVolledig Then Throw New InvalidOperationException("Geen aanmelding van de synctool in deze database.")
        If a.CloudMedewerker = 0 Then Throw New InvalidOperationException("Deze medewerker is niet gekoppeld aan TaltenixMobile.")
        If String.IsNullOrWhiteSpace(a.Onderwerp) Then Throw New InvalidOperationException("Geef een onderwerp.")
        If Not a.HeleDag AndAlso a.Tot <= a.Van Then Throw New InvalidOperationException("Het einde moet na het begin liggen.")
        If a.HeleDag AndAlso a.Tot.Date < a.Van.Date Then Throw New InvalidOperationException("De laatste dag ligt voor de eerste.")
        Dim f As String = "yyyy-MM-ddTHH:mm"
        Dim r = Await ActieAsync(v, "afspraak", New Dictionary(Of String, String) From {
            {"id", a.Id.ToString(CultureInfo.InvariantCulture)},
            {"medewerker", a.CloudMedewerker.ToString(CultureInfo.InvariantCulture)},
            {"van", a.Van.ToString(f, CultureInfo.InvariantCulture)},
            {"tot", a.Tot.ToString(f, CultureInfo.InvariantCulture)},
            {"heledag", If(a.HeleDag, "1", "0")},
            {"onderwerp", If(a.Onderwerp, "").Trim()},
            {"omschrijving", If(a.Omschrijving, "")},
            {"locatie", If(a.Locatie, "").Trim()},
            {"label", a.LabelId.ToString(CultureInfo.InvariantCulture)}
        })
        ' The new or kept number must come back as a positive numeric Id in the first row;
        ' anything else is an error.
        Dim id As Integer? = If(r.Count > 0, Getal(r(0), "Id"), Nothing)
        If Not id.HasValue OrElse id.Value <= 0 Then Throw New InvalidOperationException("TaltenixMobile gaf geen nummer terug voor de afspraak.")
        Return id.Value
    End Function

    ''' <summary>
    ''' No result is inspected; failures surface only as exceptions from PostAsync.
    ''' </summary>
    Public Async Function VerwijderAfspraakAsync(v As TaltenixMobileVerbinding, id As Integer) As Task Implements ITaltenixMobilePlanning.VerwijderAfspraakAsync
        If v Is Nothing OrElse Not v.IsVolledig Then Throw New InvalidOperationException("Geen aanmelding van de synctool in deze database.")
        Await ActieAsync(v, "afspraakweg", New Dictionary(Of String, String) From {
            {"id", id.ToString(CultureInfo.InvariantCulture)}
        })
    End Function

    ''' <summary>
    ''' The "actie" field marks a write where ExportAsync sends "query". Because the extra entries
    ''' are written by key, an extra field with a base name such as "id" replaces the base value.
    ''' </summary>
    Private Async Function ActieAsync(v As TaltenixMobileVerbinding, actie As String, extra As Dictionary(Of String, String)) As Task(Of List(Of JsonElement))
        Dim velden As New Dictionary(Of String, String) From {
            {"company", v.Bedrijf},
            {"companykey", v.Sleutel},
            {"login", v.Gebruiker},
            {"password", v.Wachtwoord},
            {"actie", actie}
        }
        For Each e In extra
            velden(e.Key) = e.Value
        Next
        Return Await PostAsync(velden, $"(staat IMPORT.erpschrijf.{actie} al op de cloudserver, en de nieuwe ErpExport.ashx?)")
    End Function

#End Region


#Region "Cloud"

    ''' <summary>
    ''' Public pass-through to ExportAsync for arbitrary query names. Unlike the other entry points
    ''' it does not check the connection for completeness itself.
    ''' </summary>
    Public Function OpvragingAsync(v As TaltenixMobileVerbinding, query As String, van As Date, tot As Date) As Task(Of List(Of JsonElement))
        Return ExportAsync(v, query, van, tot)
    End Function

#End Region


    ''' <summary>
    ''' The source is chosen by cloudConnectionString; in Visual Basic, Nothing compares equal to
    ''' "", so both select the export path. The cloud path needs only a company code, while the
    ''' export path needs a complete connection.
    ''' </summary>
    Public Async Function PlanningAsync(cloudConnectionString As String, v As TaltenixMobileVerbinding, van As Date, tot As Date) As Task(Of TaltenixMobilePlanning) Implements ITaltenixMobilePlanning.PlanningAsync
        van = van.Date
        tot = tot.Date
        If tot < van Then Throw New ArgumentException("De einddatum ligt voor de begindatum.")
        Dim Planning As New TaltenixMobilePlanning()
        Dim rijen As List(Of PlanningRij)
        Dim borden As List(Of BordRij)

        If cloudConnectionString <> "" Then
            ' Cloud: rechtstreeks op de clouddatabase.
            If v Is Nothing OrElse String.IsNullOrWhiteSpace(v.Bedrijf) Then Throw New InvalidOperationException("Geen bedrijf voor TaltenixMobile (instellingen van de synctool in deze database).")
            Planning.Bron = "clouddatabase"
            Dim BordenEmpty As Boolean
            Using cn As New SqlConnection(cloudConnectionString)
                Await cn.OpenAsync()
                ' Checks that the procedure exists first, so a missing procedure gives a readable
                ' message instead of a SQL error.
                If (Await cn.ExecuteScalarAsync(Of Integer)("SELECT CASE WHEN OBJECT_ID(N'IMPORT.erp.planning', N'P') IS NULL THEN 0 ELSE 1 END")) = 0 Then
                    Throw New InvalidOperationException("De procedure IMPORT.erp.planning bestaat nog niet op de cloudserver (cafcamobile-export/erp-procedures.sql).")
                End If
                ' Only an active company with this exact code is accepted; TOP (1) picks one if
                ' several match.
                Dim CompanyId = Await cn.ExecuteScalarAsync(Of Integer?)("SELECT TOP (1) CompanyID FROM Companys WHERE CompanyCode = @bedrijf AND CompanyActive = 1", New With {.bedrijf = v.Bedrijf})
                If Not CompanyId.HasValue Then Throw New InvalidOperationException($"Bedrijf {v.Bedrijf} niet gevonden in TaltenixMobile.")
                rijen = (Await cn.QueryAsync(Of PlanningRij)("IMPORT.erp.planning", New With {.CompanyID = CompanyId.Value, .Van = van, .Tot = tot}, commandType:=CommandType.StoredProcedure, commandTimeout:=120)).ToList()
                ' A missing boards procedure leaves the board list empty without adding a message,
                ' unlike the export path below.
                BordenEmpty = (Await cn.ExecuteScalarAsync(Of Integer)("SELECT CASE WHEN OBJECT_ID(N'IMPORT.erp.planningborden', N'P') IS NULL THEN 0 ELSE 1 END")) = 0
                If BordenEmpty Then
                    borden = New List(Of BordRij)
                Else
                    borden = (Await cn.QueryAsync(Of BordRij)("IMPORT.erp.planningborden", New With {.CompanyID = CompanyId.Value}, commandType:=CommandType.StoredProcedure, commandTimeout:=60)).ToList()
                End If
            End Using
        Else
            ' Klantenserver: via de export.
            If v Is Nothing OrElse Not v.IsVolledig Then Throw New InvalidOperationException("Geen aanmelding van de synctool in deze database.")
            Planning.Bron = "export"
            rijen = (Await ExportAsync(v, "planning", van, tot)).Select(AddressOf NaarPlanningRij).ToList()
            ' A boards failure on the export path is reported in Meldingen and does not stop the
            ' planning; a planning failure still propagates.
            Try
                borden = (Await ExportAsync(v, "planningborden", van, tot)).Select(AddressOf NaarBordRij).ToList()
            Catch ex As Exception
                borden = New List(Of BordRij)
                Planning.Meldingen.Add("Borden: " & ex.Message)
            End Try
        End If
        ' Both paths meet here with the same row types, so the board logic does not depend on the
        ' source.
        Zet(Planning, rijen, borden, van, tot)
        Return Planning
    End Function

    ''' <summary>
    ''' Dates go out as invariant yyyy-MM-dd, so the time part and the machine culture never reach
    ''' the server.
    ''' </summary>
    Private Async Function ExportAsync(v As TaltenixMobileVerbinding, query As String, van As Date, tot As Date) As Task(Of List(Of JsonElement))
        Dim r = Await PostAsync(New Dictionary(Of String, String) From {
            {"company", v.Bedrijf},
            {"companykey", v.Sleutel},
            {"login", v.Gebruiker},
            {"password", v.Wachtwoord},
            {"query", query},
            {"van", van.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)},
            {"tot", tot.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)}
        }, $"(staat IMPORT.erp.{query} al op de cloudserver?)")
        Return r
    End Function

    ''' <summary>
    ''' Eén toegangspunt voor alle posts naar de export: geeft de rijen
    ''' terug of gooit de fout. uitleg400 voegt uitleg toe aan een 400
    ''' ("Onbekende..."- en "Ongeldige..."-fouten).
    ''' </summary>
    Private Async Function PostAsync(velden As Dictionary(Of String, String), uitleg400 As String) As Task(Of List(Of JsonElement))
        ' A non-JSON body, such as an HTML error page, becomes a generic error carrying only the
        ' status code. On success each row is cloned, because the elements would become unusable
        ' once the JsonDocument is disposed at the end of this method.
        Using inhoud As New FormUrlEncodedContent(velden)
            Using response = Await Http.PostAsync(Url, inhoud)
                Dim tekst As String = Await response.Content.ReadAsStringAsync()
                Dim doc As JsonDocument
                Try
                    doc = JsonDocument.Parse(tekst)
                Catch
                    Throw New InvalidOperationException($"Onverwacht antwoord van de export ({CInt(response.StatusCode)}).")
                End Try
                Using d = doc
                    Dim root = doc.RootElement
                    Dim ok As JsonElement
                    If root.TryGetProperty("ok", ok) AndAlso ok.ValueKind = JsonValueKind.True Then
                        Return root.GetProperty("rows").EnumerateArray().Select(Function(e) e.Clone()).ToList()
                    End If
                    Dim fout As JsonElement
                    ' Uses the server's error text when present, otherwise a message built from
                    ' the HTTP status number.
                    Dim boodschap As String = If(root.TryGetProperty("error", fout), fout.GetString(), $"fout {CInt(response.StatusCode)}")
                    ' The hint is added only for a 400 whose message starts with one of the two
                    ' prefixes; other errors are passed on unchanged.
                    If response.StatusCode = Net.HttpStatusCode.BadRequest AndAlso (boodschap.StartsWith("Onbekende") OrElse boodschap.StartsWith("Ongeldige")) Then
                        boodschap &= " " & uitleg400
                    End If
                    Throw New InvalidOperationException("TaltenixMobile: " & boodschap)
                End Using
            End Using
        End Using
    End Function

End Class
End Namespace
