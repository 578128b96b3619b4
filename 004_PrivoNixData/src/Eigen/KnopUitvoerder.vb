Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json
Imports System.Text.Encodings.Web
Imports PrivoNix.Afdrukken
Imports PrivoNix.Chat
Imports PrivoNix.Documenten
Imports PrivoNix.Eigen
Imports PrivoNix.Taken
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Eigen

    ''' <summary>
    ''' Voert de stappen (knoppen) uit van een eigen tabel: per rij, of voor alle rijen tegelijk.
    ''' De diensten die ze nodig heeft, hangen aan <see cref="KnopDiensten"/>; ontbreekt een dienst,
    ''' dan meldt de bijbehorende stap dat het hier niet kan.
    ''' </summary>
    Public Class KnopUitvoerder

        ''' <summary>Wie de knop gebruikte bij een automatische ronde.</summary>
        Public Const Door As String = "ERP-auto"

        Private ReadOnly _d As KnopDiensten

        Private Shared ReadOnly Nl As CultureInfo = CultureInfo.GetCultureInfo("nl-BE")

        ''' <summary>
        ''' One shared client for every webhook call, so connections are reused instead of opened
        ''' per call.
        ''' </summary>
        Private Shared ReadOnly StandaardHttp As New HttpClient With {.Timeout = TimeSpan.FromSeconds(20)}

        Public Sub New(d As KnopDiensten)
            _d = d
        End Sub

#Region "Uitvoeren"

        ''' <summary>Na het bewaren van een rij: voert de knoppen uit die bij bewaren horen.</summary>
        Public Async Function NaBewarenAsync(t As EigenTabel, oud As EigenRij, nieuw As EigenRij,
                wie As KnopWie) As Task(Of KnopUitkomst)
            Dim uit As New KnopUitkomst
            Dim knoppen = (Await _d.Knoppen.KnoppenAsync(t.Id)) _
                .Where(Function(k) KnopRegels.BijBewaren(k, t, oud, nieuw)).ToList
            For Each k In knoppen
                uit.Voeg(Await VoerUitAsync(t, k, {nieuw}, "bewaren", wie))
            Next
            Return uit
        End Function

        ''' <summary>De geplande ronde: elke automatische knop die vandaag nog niet liep, doet zijn werk.</summary>
        Public Async Function RondeAsync(Optional nu As Date? = Nothing) As Task(Of KnopUitkomst)
            ' A caller can pin the moment through nu; without it the clock is used.
            Dim moment = If(nu, Date.Now)
            Dim uit As New KnopUitkomst
            ' Example: with VanafUur 7, a knop that last ran yesterday is skipped at 06:59 and
            ' taken at 07:00.
            Dim teDoen = (Await _d.Knoppen.KnoppenAsync(0)) _
                .Where(Function(k) k.Actief AndAlso k.Automatisch AndAlso moment.Hour >= k.VanafUur _
                        AndAlso (Not k.LaatsteDag.HasValue OrElse k.LaatsteDag.Value < moment.Date)).ToList
            If teDoen.Count = 0 Then Return uit
            Dim tabellen = Await _d.Tabellen.TabellenAsync(False)

            For Each k In teDoen
                Try
                    Dim t = tabellen.FirstOrDefault(Function(x) x.Id = k.TabelId)
                    ' Een tabel kan verdwijnen; dan slaat de ronde de knop over.
                    If t Is Nothing Then Continue For
                    ' A knop goes on only when its claim for this day succeeds; a refused claim
                    ' skips it silently, without counting an error.
                    If Not Await _d.Knoppen.DagOpeisenAsync(k.Id, moment.Date) Then Continue For

                    ' At most 200000 rows are read; rows beyond that are not considered in this
                    ' round.
                    Dim rijen = (Await _d.Tabellen.RijenAsync(t.Id, Nothing, Nothing, 200000)) _
                        .Where(Function(r) KnopRegels.VoorwaardeKlopt(k, t, r)).ToList
                    ' The rows are handled in reverse of the order RijenAsync returned them, which
                    ' also sets the order of the date claims below.
                    rijen.Reverse()
                    If k.Wanneer = "datum" Then
                        ' De datumknop: enkel de rijen waarvan de datum is aangebroken en die nog niet
                        ' aan de beurt kwamen. In proef wordt niets opgeëist.
                        Dim klaar As New List(Of EigenRij)
                        For Each r In rijen
                            Dim wanneer = KnopRegels.DatumGaatAf(k, r, moment.Date)
                            If wanneer Is Nothing Then Continue For
                            ' Without a claim in proef, the row stays due and a later real round
                            ' still picks it up. The day claim above is taken in proef as well.
                            If Not k.Proef AndAlso Not Await _d.Knoppen.DatumOpeisenAsync(k.Id, r.Id, wanneer.Value) Then Continue For
                            klaar.Add(r)
                        Next
                        rijen = klaar
                        ' Geen rij aan de beurt: niets te doen.
                        If rijen.Count = 0 Then Continue For
                    End If

                    uit.Voeg(Await VoerUitAsync(t, k, rijen, k.Wanneer, New KnopWie With {.Naam = Door, .Id = k.DoorId}))
                Catch ex As Exception
                    uit.Fouten += 1
                    uit.Melding &= If(uit.Melding = "", "", " ") & String.Format("Knop '{0}': {1}", k.Naam, ex.Message)
                End Try
            Next
            Return uit
        End Function

        ''' <summary>
        ''' Voert een knop uit op de gegeven rijen — in proef of echt.
        ''' </summary>
        Public Async Function VoerUitAsync(t As EigenTabel, k As EigenKnop, rijen As IEnumerable(Of EigenRij),
                wanneer As String, wie As KnopWie) As Task(Of KnopUitkomst)
            Dim uit As New KnopUitkomst
            ' Op een klik gebeurt het altijd echt; elders geldt de proefstand van de knop.
            Dim proef = k.Proef AndAlso wanneer <> "klik"
            ' Een mail als concept tonen kan enkel als er iemand bij is: bij een klik of bij bewaren.
            Dim tonen = wanneer = "klik" OrElse wanneer = "bewaren"
            ' One timestamp for every log line of this run.
            Dim tijd = Date.Now

            ' Bij een klik de rij vers uit de database; bestaat ze niet meer, dan de meegegeven rij.
            Dim stand As New List(Of RijStand)
            For Each r In rijen
                ' A row with Id 0 has never been saved and is used as given.
                Dim rij = If(wanneer = "klik" AndAlso r.Id <> 0, If(Await _d.Tabellen.RijAsync(r.Id), r), r)
                stand.Add(New RijStand With {.Rij = rij})
            Next

            ' The extra values are filled once, before any step runs, so @door and @klant keep the
            ' values they had at the start even if a later "veld" step changes the row's relation.
            For Each s In stand
                Await VulExtraAsync(t, s, wie)
            Next

            ' Each log line raises exactly one counter. Any outcome other than gedaan, proef or
            ' fout counts as overgeslagen.
            Dim regel = Sub(rijId As Long?, stap As String, uitkomst As String, melding As String)
                            uit.Regels.Add(New KnopLogRegel With {.Tijd = tijd, .TabelId = t.Id,
                                           .KnopId = k.Id, .Knop = k.Naam, .RijId = rijId, .Wanneer = wanneer,
                                           .Stap = stap, .Uitkomst = uitkomst, .Melding = If(melding, ""),
                                           .Door = wie.Naam, .Pc = Environment.MachineName})
                            Select Case uitkomst
                                Case "gedaan"
                                    uit.Gedaan += 1
                                Case "proef"
                                    uit.Proef += 1
                                Case "fout"
                                    uit.Fouten += 1
                                Case Else
                                    uit.Overgeslagen += 1
                            End Select
                        End Sub

            ' Dan, per stap, in volgorde. Een rij waarvoor een stap mislukte, slaat de volgende
            ' stappen over; de andere rijen gaan door.
            For i = 0 To k.Stappen.Count - 1
                Dim s = k.Stappen(i)
                If StapSoort.VoorAlleRijen(s.Soort) Then
                    ' De stap voor alle rijen gaat bij de hele groep: een stap, niet per rij.
                    Dim partij = stand.Where(Function(x) Not x.Mislukt).ToList
                    Dim stap = $"{i + 1}. {StapSoort.Label(s.Soort)}"
                    Try
                        Dim resultaat = Await VoorAlleRijenAsync(t, k, s, partij, proef, wie, uit)
                        regel(Nothing, $"{stap}: {resultaat.Item1}", If(proef, "proef", "gedaan"), resultaat.Item2)
                    Catch ex As Exception
                        regel(Nothing, stap, "fout", ex.Message)
                    End Try
                Else
                    ' De stap per rij. Een mislukte rij slaat hij over, maar staat in het logboek.
                    For Each st In stand
                        Dim stap = $"{i + 1}. {StapSoort.Label(s.Soort)}"
                        If st.Mislukt Then
                            regel(st.Rij.Id, stap, "overgeslagen", "Een vorige stap lukte niet voor deze rij.")
                            Continue For
                        End If
                        Try
                            Dim resultaat = Await PerRijAsync(t, k, s, st, proef, tonen, wie, uit, wanneer)
                            regel(st.Rij.Id, stap & If(resultaat.Item1 = "", "", ": " & resultaat.Item1), If(proef, "proef", "gedaan"), resultaat.Item2)
                        Catch ex As Exception
                            ' Only a failure in a per-row step marks the row, and that makes the
                            ' row skip all later steps.
                            st.Mislukt = True
                            regel(st.Rij.Id, stap, "fout", ex.Message)
                        End Try
                    Next
                End If
            Next

            ' Zijn er geen rijen en doet de knop enkel werk per rij, dan zegt het logboek waarom.
            ' Dit is geen fout: er was gewoon niets om op te doen.
            If stand.Count = 0 AndAlso k.Stappen.All(Function(x) Not StapSoort.VoorAlleRijen(x.Soort)) Then
                regel(Nothing, "(geen rijen)", "overgeslagen",
                      "Er waren geen rijen om de knop voor uit te voeren.")
            End If

            ' Het logboek bewaren; lukt dat niet, dan blijft het werk toch gedaan.
            Try
                Await _d.Knoppen.LogAsync(uit.Regels)
            Catch ex As Exception
                uit.Melding = "Het logboek bewaren lukte niet: " & ex.Message
            End Try
            Return uit
        End Function

        ''' <summary>
        ''' The state of one row during a single run: its current data, whether a step failed, the
        ''' PDFs made so far and its extra fill-in values.
        ''' </summary>
        Private Class RijStand
            Public Rij As EigenRij
            Public Mislukt As Boolean
            Public Pdfs As New List(Of String)
            ' Extra waarden bij het invullen, zoals wie de knop gebruikte.
            Public Extra As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        End Class

        Private Function VulIn(tekst As String, t As EigenTabel, st As RijStand) As String
            Return KnopRegels.VulIn(tekst, t, st.Rij, st.Extra)
        End Function

        ' Extra waarden voor het invullen: wie de knop gebruikte (@door) en, als de rij die niet
        ' zelf toont, de naam van de klant (@klant).
        Private Async Function VulExtraAsync(t As EigenTabel, st As RijStand, wie As KnopWie) As Task
            st.Extra("door") = wie.Naam
            ' The database is only asked when the row itself gives no client name.
            If KnopRegels.KlantNaam(t, st.Rij) = "" Then
                Dim klant = Await KlantVanRijAsync(t, st.Rij)
                If klant > 0 Then
                    Using db = Await _d.Database.OpenAsync()
                        ' ISNULL covers an empty name, and If covers a relation id with no row.
                        Dim naam = Await db.ExecuteScalarAsync(Of String)("SELECT ISNULL(name, N'') FROM TALTENIX.relation WHERE id = @id", New With {.id = klant})
                        st.Extra("klant") = If(naam, "")
                    End Using
                End If
            End If
        End Function

        ''' <summary>De klant van de rij: de relatie-kolom, of bij een projecttabel de relatie van het project.</summary>
        Private Async Function KlantVanRijAsync(t As EigenTabel, r As EigenRij) As Task(Of Integer)
            ' The row's own relation column wins; the project's relation is only used when that
            ' column gives nothing.
            Dim klant = KnopRegels.KlantId(t, r)
            If klant > 0 Then Return klant
            Dim project = KnopRegels.ProjectId(t, r)
            If project = "" Then Return 0
            ' Een project bewaart zijn eigen relatie.
            Using db = Await _d.Database.OpenAsync()
                ' ISNULL turns a project without a relation into 0, which callers treat as no
                ' client.
                Return Await db.ExecuteScalarAsync(Of Integer)("SELECT ISNULL(relation_id, 0) FROM TALTENIX.project WHERE id = @project", New With {.project = project})
            End Using
        End Function

        ''' <summary>Een stap die één keer voor alle rijen samen gebeurt.</summary>
        Private Async Function VoorAlleRijenAsync(t As EigenTabel, k As EigenKnop, s As KnopStap, standen As List(Of RijStand),
                proef As Boolean, wie As KnopWie, uit As KnopUitkomst) As Task(Of (String, String))
            Select Case s.Soort
                Case "excel"
                    ' The group has no single row: an empty row with only the table id lets the
                    ' file name template be filled, and @id is forced empty.
                    Dim st As New RijStand With {.Rij = New EigenRij With {.TabelId = t.Id}}
                    st.Extra("door") = wie.Naam
                    st.Extra("id") = ""
                    Dim naam = Bestandsnaam(KnopRegels.VulIn(s.Bestand, t, st.Rij, st.Extra), String.Format("{0} {1:yyyy-MM-dd HHmm}", t.Naam, Date.Now))
                    Dim bestand = Path.Combine(s.Map.Trim, naam & ".xlsx")
                    Dim stap = String.Format("Excel met {0} rij(en) → {1}", standen.Count, bestand)
                    ' Proef returns before the service check, so a proef run also works where
                    ' Excel cannot be made. The other steps follow the same order.
                    If proef Then Return (stap, "Zou het bestand maken.")
                    If _d.Excel Is Nothing Then Throw New InvalidOperationException("Excel maken kan hier niet.")

                    ' The header order here must match the cell order built below: the link
                    ' column, then the fields, then number, created and changed.
                    Dim koppen As New List(Of String)
                    If t.Koppeling = "relatie" Then koppen.Add("Klant of leverancier")
                    If t.Koppeling = "project" Then koppen.Add("Project")
                    koppen.AddRange(t.Velden.Select(Function(v) v.Label))
                    koppen.AddRange({"Nummer", "Aangemaakt", "Gewijzigd"})

                    Dim rijen As New List(Of Object())
                    For Each rs In standen
                        Dim r = rs.Rij
                        Dim cellen As New List(Of Object)
                        If t.Koppeling = "relatie" Then cellen.Add(r.RelatieNaam)
                        If t.Koppeling = "project" Then cellen.Add(r.ProjectNaam)
                        For Each v In t.Velden
                            cellen.Add(ExcelWaarde(v, r))
                        Next
                        ' The number is written as a Double, like the numbers from ExcelWaarde, so
                        ' the cell is numeric.
                        cellen.Add(CDbl(r.Id))
                        cellen.Add(If(r.Aangemaakt.HasValue, CObj(r.Aangemaakt.Value), Nothing))
                        cellen.Add(If(r.Gewijzigd.HasValue, CObj(r.Gewijzigd.Value), Nothing))
                        rijen.Add(cellen.ToArray)
                    Next

                    Directory.CreateDirectory(Path.GetDirectoryName(bestand))
                    ' Eerst onder een tijdelijke naam, zodat er nooit een half bestand klaarstaat.
                    Dim bezig = bestand & ".bezig"
                    _d.Excel.Invoke(bezig, koppen, rijen)
                    File.Move(bezig, bestand, True)
                    uit.Bestanden.Add(bestand)
                    Return (stap, bestand)

                Case Else
                    Throw New InvalidOperationException($"Onbekende stap '{s.Soort}'.")
            End Select
        End Function

        Private Async Function PerRijAsync(t As EigenTabel, k As EigenKnop, s As KnopStap, st As RijStand,
                proef As Boolean, tonen As Boolean, wie As KnopWie, uit As KnopUitkomst,
                wanneer As String) As Task(Of (String, String))
            Dim r = st.Rij
            Select Case s.Soort
                Case "veld"
                    ' Een veld zetten.
                    Dim veld = t.Velden.FirstOrDefault(Function(v) String.Equals(v.Sleutel, s.Veld, StringComparison.OrdinalIgnoreCase))
                    If veld Is Nothing Then Throw New InvalidOperationException($"Het veld '{s.Veld}' bestaat niet meer.")
                    Dim waarde = KnopRegels.Waarde(veld.Soort, VulIn(s.Waarde, t, st), Date.Today)
                    Dim stap = $"{veld.Label} = {If(waarde = "", "(leeg)", waarde)}"
                    If proef Then Return (stap, "Zou het veld zetten.")
                    r.Waarden(veld.Sleutel) = waarde
                    Await _d.Tabellen.BewaarRijAsync(r)
                    ' The row is re-read after saving so later steps see the stored values. If the
                    ' re-read returns nothing, the in-memory row is kept.
                    st.Rij = Await _d.Tabellen.RijAsync(r.Id)
                    If st.Rij Is Nothing Then st.Rij = r
                    Return (stap, "")

                Case "taak"
                    Dim omschrijving = VulIn(s.Tekst, t, st).Trim
                    ' Voor wie de taak is: de medewerker uit de stap, anders wie de knop gebruikte;
                    ' bij een automatische ronde op wie de knop staat.
                    Dim medewerker = If(s.Aan.Trim <> "", s.Aan.Trim, If(wie.Naam = Door, k.DoorNaam, wie.Naam))
                    Dim klant = Await KlantVanRijAsync(t, r)
                    Dim stapTekst = $"taak voor {If(medewerker = "", "(niemand)", medewerker)}: {Eerste(omschrijving)}"
                    If proef Then Return (stapTekst, "Zou de taak maken.")
                    If _d.Taken Is Nothing Then Throw New InvalidOperationException("Taken maken kan hier niet.")
                    Dim taak = New Taak With {.Omschrijving = omschrijving, .RelatieId = klant, .ProjectId = KnopRegels.ProjectId(t, r),
                                              .Medewerker1 = medewerker,
                                              .Datum = Date.Today, .Einddatum = If(s.Dagen > 0, Date.Today.AddDays(s.Dagen), New Date?())}
                    Dim uitT = Await _d.Taken.BewaarAsync(taak)
                    If uitT.Fout <> "" Then Throw New InvalidOperationException(uitT.Fout)
                    Return ($"taak {uitT.Nummer} voor {If(medewerker = "", "(niemand)", medewerker)}", Eerste(omschrijving))

                Case "werkbon"
                    Dim relatie = Await KlantVanRijAsync(t, r)
                    ' The client check comes before the proef return, so a row without a client
                    ' fails in proef too.
                    If relatie = 0 Then Throw New InvalidOperationException("De rij heeft geen klant.")
                    Dim opmerking = VulIn(s.Tekst, t, st).Trim
                    Dim project = KnopRegels.ProjectId(t, r)
                    If proef Then Return ($"werkbon voor {KlantTekst(st, t)}" & If(project <> "", ", project " & project, ""),
                                          "Zou de werkbon maken.")
                    If _d.Werkbonnen Is Nothing Then Throw New InvalidOperationException("Werkbonnen maken kan hier niet.")
                    Dim werkbon = Await _d.Werkbonnen.NieuwAsync(relatie)
                    If werkbon Is Nothing Then Throw New InvalidOperationException("De klant van de rij bestaat niet meer.")
                    ' The hook runs before the remark is set, so a remark from the step overrides
                    ' an Opmerking1 the hook filled in.
                    _d.NieuweWerkbon?.Invoke(werkbon)
                    If opmerking <> "" Then werkbon.Opmerking1 = opmerking
                    Dim uitB = Await _d.Werkbonnen.BewaarAsync(werkbon)
                    If uitB.Fout <> "" Then Throw New InvalidOperationException(uitB.Fout)
                    ' De werkbon zelf weet van geen project: de projectkoppeling legt de band.
                    Dim fout = Await KoppelProjectAsync("werkbon", uitB.Nummer, project)
                    Return ($"werkbon {uitB.Nummer}", fout)

                Case "offerte"
                    Dim relatie = Await KlantVanRijAsync(t, r)
                    If relatie = 0 Then Throw New InvalidOperationException("De rij heeft geen klant.")
                    Dim opmerking = VulIn(s.Tekst, t, st).Trim
                    Dim project = KnopRegels.ProjectId(t, r)
                    If proef Then Return ($"verkoopofferte voor {KlantTekst(st, t)}", "Zou de offerte maken.")
                    If _d.Verkoopoffertes Is Nothing Then Throw New InvalidOperationException("Offertes maken kan hier niet.")
                    Dim offerte = Await _d.Verkoopoffertes.NieuwAsync(relatie)
                    If offerte Is Nothing Then Throw New InvalidOperationException("De klant van de rij bestaat niet meer.")
                    ' Een offerte-opmerking wordt op 100 tekens afgekapt.
                    If opmerking <> "" Then offerte.Opmerking1 = If(opmerking.Length > 100, opmerking.Substring(0, 100), opmerking)
                    Dim uitO = Await _d.Verkoopoffertes.BewaarAsync(offerte)
                    If uitO.Fout <> "" Then Throw New InvalidOperationException(uitO.Fout)
                    Dim fout = Await KoppelProjectAsync("verkoopofferte", uitO.Nummer, project)
                    Return ($"verkoopofferte {uitO.Nummer}", fout)

                Case "mail"
                    ' Het adres uit de stap; zo niet, het adres van de klant.
                    Dim aan = VulIn(s.Aan, t, st).Trim
                    ' The client's address is only used when the step's address is blank after
                    ' filling in.
                    If aan = "" Then aan = Await KlantEmailAsync(t, r)
                    Dim onderwerp = VulIn(s.Onderwerp, t, st).Trim
                    Dim tekst = VulIn(s.Tekst, t, st)
                    Dim stapTekst = $"mail aan {If(aan = "", "(geen adres)", aan)}: {onderwerp}"
                    If proef Then Return (stapTekst, If(tonen, "Zou de mail als concept openen.", "Zou de mail versturen."))
                    ' Versturen zonder geldig adres lukt niet; een concept openen mag wel.
                    If Not tonen AndAlso Not aan.Contains("@"c) Then Throw New InvalidOperationException("Geen e-mailadres (de klant heeft er geen).")
                    If _d.Mail Is Nothing Then Throw New InvalidOperationException("Mailen kan hier niet.")
                    ' De PDF's van eerdere stappen gaan als bijlage mee.
                    Dim fout = _d.Mail.Invoke(New MailBericht With {.Aan = aan, .Onderwerp = onderwerp, .Html = NaarHtml(tekst)},
                                              st.Pdfs.ToList, tonen)
                    If fout <> "" Then Throw New InvalidOperationException(fout)
                    Return (stapTekst, If(tonen, "Als concept geopend.", "Verstuurd.") & If(st.Pdfs.Count > 0, $" Met {st.Pdfs.Count} PDF als bijlage.", ""))

                Case "chat"
                    ' Wie het bericht stuurt: wie de knop gebruikte, anders op wie de knop staat.
                    ' Waar het bericht heen gaat: naar alle gebruikers, een gebruiker, of in een groepsgesprek.
                    Dim tekst = VulIn(s.Tekst, t, st).Trim
                    Dim stapTekst = $"chat aan {s.Aan}: {Eerste(tekst)}"
                    If proef Then Return (stapTekst, "Zou het bericht versturen.")
                    ' In a round, wie.Id already equals k.DoorId; the fallback covers a user
                    ' without an id.
                    Return (stapTekst, Await ChatAsync(s.Aan, tekst, If(wie.Id <> 0, wie.Id, k.DoorId)))

                Case "pdf"
                    Dim titel = VulIn(If(s.Tekst.Trim = "", "@enkelvoud @id", s.Tekst), t, st).Trim
                    ' With no folder in the step, the PDF goes to a fixed folder under the system
                    ' temp path.
                    Dim mapnaam = If(s.Map.Trim = "", Path.Combine(Path.GetTempPath(), "PrivoNix", "eigen-pdf"), s.Map.Trim)
                    ' Bestandsnaam uit het sjabloon van de stap, anders de tabel en het rijnummer.
                    Dim bestand = Path.Combine(mapnaam, Bestandsnaam(VulIn(s.Bestand, t, st), $"{t.Enkelvoud} {r.Id}") & ".pdf")
                    If proef Then Return ("PDF " & bestand, "Zou de PDF maken.")
                    If _d.Pdf Is Nothing Then Throw New InvalidOperationException("Een PDF maken kan hier niet.")
                    ' Altijd een nieuw bestand, met de gegevens van de rij zoals ze nu is.
                    Dim vraag = New EigenPdfVraag With {.Titel = titel, .Tabel = t.Naam}
                    vraag.RelatieId = Await KlantVanRijAsync(t, r)
                    vraag.Project = KnopRegels.ProjectNaam(t, r)
                    vraag.Sjabloon = s.Sjabloon
                    For Each v In t.Velden
                        Dim getoond = EigenRegels.Toon(v, r)
                        ' Long text goes in as stored instead of in its display form.
                        If v.Soort = "lang" Then getoond = r.Waarde(v.Sleutel)
                        vraag.Velden.Add(New KeyValuePair(Of String, String)(v.Label, getoond))
                        vraag.Waarden(v.Sleutel) = getoond
                    Next
                    Directory.CreateDirectory(mapnaam)
                    Dim fout = Await _d.Pdf.Invoke(vraag, bestand)
                    If fout <> "" Then Throw New InvalidOperationException(fout)
                    ' Later steps of the same row attach this file, so a pdf step must come before
                    ' the mail step that should carry it.
                    st.Pdfs.Add(bestand)
                    uit.Bestanden.Add(bestand)
                    Return ("PDF " & Path.GetFileName(bestand), bestand)

                Case "rij"
                    ' Een rij maken in de tabel die de stap aanwijst, gevuld met de waarden uit de stap.
                    Dim alleTabellen = Await _d.Tabellen.TabellenAsync(True)
                    Dim doel = alleTabellen.FirstOrDefault(Function(x) String.Equals(x.Sleutel, s.Tabel, StringComparison.OrdinalIgnoreCase))
                    If doel Is Nothing Then Throw New InvalidOperationException($"De tabel '{s.Tabel}' bestaat niet (meer).")
                    Dim nieuw = New EigenRij With {.TabelId = doel.Id}
                    Select Case doel.Koppeling
                        Case "relatie"
                            Dim klant = Await KlantVanRijAsync(t, r)
                            ' The relation is only set when a client was found; otherwise the new
                            ' row has none.
                            If klant > 0 Then nieuw.RelatieId = klant
                        Case "project"
                            nieuw.ProjectId = KnopRegels.ProjectId(t, r)
                    End Select
                    For Each w In s.Waarden
                        Dim veld = doel.Velden.FirstOrDefault(Function(x) String.Equals(x.Sleutel, w.Key, StringComparison.OrdinalIgnoreCase))
                        ' Keys that match no field of the target table are skipped without an
                        ' error.
                        If veld Is Nothing Then Continue For
                        nieuw.Waarden(veld.Sleutel) = KnopRegels.Waarde(veld.Soort, VulIn(w.Value, t, st), Date.Today)
                    Next
                    If proef Then Return ("rij in " & doel.Naam, "Zou de rij maken.")
                    Dim nummer = Await _d.Tabellen.BewaarRijAsync(nieuw)
                    Return ($"rij {nummer} in {doel.Naam}", "")

                Case "webhook"
                    ' Een webhook gaat enkel naar een https-adres; een lokaal adres mag zonder als dat
                    ' is toegestaan.
                    Dim url = s.Url.Trim
                    If Not KnopRegels.IsHttps(url) AndAlso Not (_d.LokaalHttpToegestaan AndAlso KnopRegels.IsLokaal(url)) Then
                        Throw New InvalidOperationException("Een webhook gaat enkel naar een https-adres.")
                    End If
                    ' A malformed address makes new Uri throw, and VoerUitAsync logs that as a
                    ' fout for the row.
                    Dim host = New Uri(url).Host
                    If proef Then Return ($"webhook naar {host}", "Zou de rij versturen.")
                    Dim stapTekst = $"webhook naar {host}"
                    Return (stapTekst, Await WebhookAsync(url, t, k, r, wanneer))

                Case Else
                    Throw New InvalidOperationException($"Onbekende stap '{s.Soort}'.")
            End Select
        End Function

        ''' <summary>
        ''' Koppelt een nieuw document aan het project van de rij. Lukt dat niet (een vergrendeld of
        ''' onbekend project), dan is dat geen fout: het document bestaat ook zonder project.
        ''' </summary>
        Private Async Function KoppelProjectAsync(soort As String, nummer As String, project As String) As Task(Of String)
            ' With no project, or no linking service, nothing is linked and no message is
            ' returned.
            If project = "" OrElse _d.Projectkoppeling Is Nothing Then Return ""
            Dim voorbeeld = Await _d.Projectkoppeling.VoorbeeldAsync(soort, nummer, project)
            If voorbeeld.Fout <> "" Then Return "Project niet gekoppeld: " & voorbeeld.Fout
            ' Aan een vergrendeld project wordt niets gekoppeld.
            If voorbeeld.Vergrendeld Then Return $"Project {voorbeeld.ProjectId} is vergrendeld: niet gekoppeld."
            Dim fout = Await _d.Projectkoppeling.KoppelAsync(soort, nummer, voorbeeld.ProjectId,
                voorbeeld.Standaard().Select(Function(x) x.Sleutel))
            Return If(fout = "", $"Gekoppeld aan project {voorbeeld.ProjectId}.", "Project niet gekoppeld: " & fout)
        End Function

        ' Het e-mailadres van de klant van de rij.
        Private Async Function KlantEmailAsync(t As EigenTabel, r As EigenRij) As Task(Of String)
            Dim klant = Await KlantVanRijAsync(t, r)
            If klant = 0 Then Return ""
            Using db = Await _d.Database.OpenAsync()
                Return If(Await db.ExecuteScalarAsync(Of String)("SELECT LTRIM(RTRIM(ISNULL(email, N''))) FROM TALTENIX.relation WHERE id = @klant", New With {.klant = klant}), "")
            End Using
        End Function

        ' Een chatbericht gaat naar iedereen, een gebruiker (in een privégesprek) of een groepsgesprek
        ' van de afzender. Meerdere ontvangers worden gescheiden door ; of ,.
        Private Async Function ChatAsync(aan As String, tekst As String, vanId As Integer) As Task(Of String)
            If _d.Chat Is Nothing Then Throw New InvalidOperationException("Chatten kan hier niet.")
            If vanId = 0 Then Throw New InvalidOperationException("Geen afzender: laat een beheerder de knop opnieuw bewaren.")
            If tekst = "" Then Throw New InvalidOperationException("Het bericht is leeg.")
            Dim gebruikers = Await _d.Chat.GebruikersAsync()
            Dim gesprekken As List(Of ChatGesprek) = Nothing
            Dim verstuurd As New List(Of String)
            ' Empty entries and blanks are dropped: "a;b,,c" gives a, b and c.
            For Each naam In If(aan, "").Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(x) x.Trim).Where(Function(x) x <> "")
                Dim gesprekId As Integer
                If naam.Equals("iedereen", StringComparison.OrdinalIgnoreCase) Then
                    gesprekId = Await _d.Chat.IedereenAsync(vanId)
                Else
                    ' A user matches on login or name, case-insensitively, and is tried before the
                    ' groups, so a user wins over a group with the same name.
                    Dim gebruiker = gebruikers.FirstOrDefault(Function(x) x.Login.Equals(naam, StringComparison.OrdinalIgnoreCase) OrElse x.Naam.Equals(naam, StringComparison.OrdinalIgnoreCase))
                    If gebruiker IsNot Nothing Then
                        ' A self-match is recorded in the sent list, so a list naming only the
                        ' sender still counts as handled and does not end in "Aan niemand".
                        If gebruiker.Id = vanId Then verstuurd.Add(naam & " (zichzelf: overgeslagen)") : Continue For
                        gesprekId = Await _d.Chat.PriveAsync(vanId, gebruiker.Id)
                    Else
                        ' The sender's conversations are fetched once, only when a name is not a
                        ' user.
                        If gesprekken Is Nothing Then gesprekken = Await _d.Chat.GesprekkenAsync(vanId)
                        Dim groep = gesprekken.FirstOrDefault(Function(x) x.Soort = Gesprekssoort.Groep AndAlso x.Naam.Equals(naam, StringComparison.OrdinalIgnoreCase))
                        ' An unknown name stops the loop after earlier recipients already got the
                        ' message; the exception marks the row as failed.
                        If groep Is Nothing Then Throw New InvalidOperationException($"'{naam}' is geen gebruiker en geen groepsgesprek van de afzender.")
                        gesprekId = groep.Id
                    End If
                End If
                Await _d.Chat.VerstuurAsync(gesprekId, vanId, tekst, Nothing, Nothing)
                verstuurd.Add(naam)
            Next
            If verstuurd.Count = 0 Then Throw New InvalidOperationException("Aan niemand.")
            Return "Verstuurd aan " & String.Join(", ", verstuurd) & "."
        End Function

        ' Een webhook post de rij als json naar een adres, bv. om ze in een andere dienst te verwerken.
        Private Async Function WebhookAsync(url As String, t As EigenTabel, k As EigenKnop,
                r As EigenRij, wanneer As String) As Task(Of String)
            Dim json = KnopUitvoerder.WebhookJson(t, k, r, wanneer, _d.Bedrijf)

            Using content = New StringContent(json, Encoding.UTF8, "application/json")
                Using bericht = New HttpRequestMessage(HttpMethod.Post, url)
                    bericht.Content = content
                    ' Sommige diensten antwoorden niet zonder user-agent.
                    bericht.Headers.UserAgent.ParseAdd("PrivoNix-EigenTabellen/1.0")
                    ' Without a client from the services, the shared client with its 20-second
                    ' timeout is used.
                    Using antwoord = Await (If(_d.Http, StandaardHttp)).SendAsync(bericht)
                        ' The body is read before the status check so an error can quote it.
                        Dim reactie = Await antwoord.Content.ReadAsStringAsync()
                        If Not antwoord.IsSuccessStatusCode Then
                            Throw New InvalidOperationException(
                                $"Het adres antwoordde {CInt(antwoord.StatusCode)} {antwoord.ReasonPhrase}" &
                                If(reactie.Trim = "", ".", ": " & Eerste(reactie)))
                        End If
                        ' Bij succes houden we enkel de status bij.
                        Return $"Antwoord {CInt(antwoord.StatusCode)}."
                    End Using
                End Using
            End Using
        End Function

        ''' <summary>De json die naar de webhook gaat: de tabel, de knop en de rij met haar waarden, namen en labels.</summary>
        Public Shared Function WebhookJson(t As EigenTabel, k As EigenKnop, r As EigenRij,
                wanneer As String, bedrijf As String) As String
            Using d = New MemoryStream()
                ' The relaxed encoder leaves accented letters and characters such as < and &
                ' unescaped in the output.
                Using schrijver = New Utf8JsonWriter(d, New JsonWriterOptions With {.Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping})
                    schrijver.WriteStartObject()
                    schrijver.WriteString("bron", "taltenix-erp")
                    schrijver.WriteString("bedrijf", If(bedrijf, ""))
                    schrijver.WriteString("tabel", t.Sleutel)
                    schrijver.WriteString("tabelNaam", t.Naam)
                    schrijver.WriteString("knop", k.Naam)
                    schrijver.WriteString("wanneer", wanneer)
                    ' Local time, written without an offset.
                    schrijver.WriteString("tijd", Date.Now.ToString("yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture))
                    schrijver.WriteStartObject("rij")
                    schrijver.WriteNumber("id", r.Id)
                    If r.RelatieId IsNot Nothing Then schrijver.WriteNumber("relatieId", r.RelatieId.Value) Else schrijver.WriteNull("relatieId")
                    schrijver.WriteString("relatie", r.RelatieNaam)
                    schrijver.WriteString("projectId", r.ProjectId)
                    schrijver.WriteString("project", r.ProjectNaam)
                    ' Waarden naar hun soort: een getal wordt een getal, een tekst blijft een tekst.
                    schrijver.WriteStartObject("waarden")
                    For Each v In t.Velden
                        Dim w = r.Waarde(v.Sleutel)
                        ' An empty value becomes null, whatever the field's kind.
                        If w Is Nothing OrElse w = "" Then schrijver.WriteNull(v.Sleutel) : Continue For
                        Select Case v.Soort
                            Case "getal", "bedrag"
                                Dim getal As Decimal
                                ' Parsing uses the invariant culture and allows thousands
                                ' separators: "12.50" gives 12.50, but "12,50" gives 1250.
                                If Decimal.TryParse(w, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, getal) Then
                                    schrijver.WriteNumber(v.Sleutel, getal)
                                Else
                                    ' Geen geldig getal: als tekst.
                                    schrijver.WriteString(v.Sleutel, w)
                                End If
                            Case "janee"
                                ' Only "1" gives true; every other value gives false.
                                schrijver.WriteBoolean(v.Sleutel, w = "1")
                            Case Else
                                schrijver.WriteString(v.Sleutel, w)
                        End Select
                    Next
                    schrijver.WriteEndObject()
                    schrijver.WriteStartObject("namen")
                    For Each n In r.Namen
                        schrijver.WriteString(n.Key, n.Value)
                    Next
                    schrijver.WriteEndObject()
                    ' De labels bij de waarden.
                    schrijver.WriteStartObject("labels")
                    For Each v In t.Velden
                        schrijver.WriteString(v.Sleutel, v.Label)
                    Next
                    schrijver.WriteEndObject()
                    If r.Aangemaakt.HasValue Then schrijver.WriteString("aangemaakt", r.Aangemaakt.Value.ToString("yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture))
                    If r.Gewijzigd.HasValue Then schrijver.WriteString("gewijzigd", r.Gewijzigd.Value.ToString("yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture))
                    schrijver.WriteEndObject()
                    schrijver.WriteEndObject()
                End Using
                ' The writer is disposed before the stream is read, which flushes its buffer;
                ' reading d inside the writer's Using could return an incomplete document.
                Return Encoding.UTF8.GetString(d.ToArray())
            End Using
        End Function

        ' Een cel voor excel: getallen als getal, datums als datum, lange tekst zoals ze is,
        ' de rest zoals ze getoond wordt. Een lege cel blijft leeg.
        Private Shared Function ExcelWaarde(v As EigenVeld, r As EigenRij) As Object
            Dim waarde = r.Waarde(v.Sleutel)
            ' In Visual Basic, Nothing = "" is True, so a missing value also gives an empty cell.
            If waarde = "" Then Return Nothing
            Select Case v.Soort
                Case "getal", "bedrag"
                    Dim getal As Decimal
                    Return If(Decimal.TryParse(waarde, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, getal),
                              CType(getal, Double), CType(waarde, Object))
                Case "datum"
                    Dim dag As Date
                    ' Only the exact form yyyy-MM-dd becomes a date cell; any other text stays
                    ' text.
                    Return If(Date.TryParseExact(waarde, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dag), CType(dag, Object), waarde)
                Case "lang"
                    Return waarde
                Case Else
                    Return EigenRegels.Toon(v, r)
            End Select
        End Function

        ''' <summary>
        ''' Een veilige bestandsnaam: ongeldige tekens worden een streepje, hoogstens 120 tekens.
        ''' Is de naam leeg, dan geldt de standaardnaam.
        ''' </summary>
        Private Shared Function Bestandsnaam(s As String, standaard As String) As String
            ' Example: "offerte/12." becomes "offerte-12": the invalid character turns into a dash
            ' and the trailing dot is removed. A name that ends up empty gives "bestand".
            Dim naam = If(String.IsNullOrWhiteSpace(s), standaard, s).Trim
            Dim verbod = Path.GetInvalidFileNameChars()
            naam = New String(naam.Select(Function(c) If(verbod.Contains(c), "-"c, c)).ToArray).Trim.TrimEnd("."c)
            If naam = "" Then Return "bestand"
            Return If(naam.Length <= 120, naam, naam.Substring(0, 120))
        End Function

        ''' <summary>Zet tekst om naar html: tekens worden veilig gemaakt, regeleinden worden &lt;br&gt;.</summary>
        Private Shared Function NaarHtml(tekst As String) As String
            ' Encoding comes before the line-break replacement so the inserted <br> tags stay
            ' markup; CRLF is folded to LF first so a Windows line break gives one <br>, not two.
            Return WebUtility.HtmlEncode(If(tekst, "")).Replace(vbCrLf, vbLf).Replace(vbLf, "<br>")
        End Function

        ' De eerste niet-lege regel, hoogstens 80 tekens.
        Private Shared Function Eerste(tekst As String) As String
            Dim r = (If(tekst, "")).Replace(vbCr, "").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault
            r = (If(r, "")).Trim
            ' A line of 80 characters stays whole; a 100-character line becomes its first 77
            ' characters and an ellipsis.
            Return If(r.Length <= 80, r, r.Substring(0, 77) & "…")
        End Function

        ' De klant zoals @klant ze invult; lukt dat niet, dan gewoon "de klant".
        Private Shared Function KlantTekst(st As RijStand, t As EigenTabel) As String
            Dim wie = KnopRegels.VulIn("@klant", t, st.Rij, st.Extra)
            ' When VulIn leaves @klant unreplaced or gives nothing, the text falls back to "de
            ' klant".
            Return If(wie = "" OrElse wie = "@klant", "de klant", wie)
        End Function

#End Region

    End Class

End Namespace
