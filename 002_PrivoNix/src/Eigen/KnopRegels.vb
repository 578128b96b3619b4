Option Strict On
Option Explicit On

Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace Eigen
''' <summary>
''' De regels van de knoppen: één plaats voor wat een knop teksten weet en doet.
''' 
''' Een knop zet gegevens klaar en doet dan iets: een mail sturen, een PDF bewaren,
''' een chat sturen, een rij in een andere tabel maken, een waarde invullen.
''' </summary>
Public NotInheritable Class KnopRegels
    Private Sub New()
    End Sub

    Private Shared ReadOnly Nl As CultureInfo = CultureInfo.GetCultureInfo("nl-BE")

    ''' <summary>De rij-gegevens die de gebruiker altijd krijgt, ook buiten de tabel.</summary>
    Private Shared _VasteVelden As IReadOnlyList(Of (Sleutel As String, Label As String)) = New List(Of (String, String)) From {
        ("@id", "nummer van de rij"),
        ("@klant", "naam van de klant van de rij"),
        ("@project", "project van de rij"),
        ("@tabel", "naam van de tabel"),
        ("@enkelvoud", "naam van één rij, bv. Keuring"),
        ("@datum", "datum van vandaag"),
        ("@door", "wie de knop gebruikt")}

    Public Shared ReadOnly Property VasteVelden As IReadOnlyList(Of (Sleutel As String, Label As String))
        Get
            Return _VasteVelden
        End Get
    End Property

    ''' <summary>De rij-gegevens voor de knop: eerst de velden van de tabel, dan de vaste gegevens.</summary>
    Public Shared Function Velden(t As EigenTabel) As List(Of (Sleutel As String, Label As String))
        Dim lijst As List(Of (Sleutel As String, Label As String)) =
            t.Velden.Where(Function(v) EigenRegels.IsGeldigeSleutel(v.Sleutel)).Select(Function(v) ("@" & v.Sleutel, v.Label)).ToList()
        ' Table fields come first and a fixed key is skipped when a table field already uses it,
        ' so the table's own field wins.
        lijst.AddRange(VasteVelden.Where(Function(x) Not lijst.Any(Function(y) y.Item1 = x.Item1)))
        Return lijst
    End Function

    ''' <summary>
    ''' Vul in een tekst de gegevens in: elke '@sleutel' verandert in de waarde van die plaats
    ''' (''@geteld_aantal aantal'', ''@naam van @klant''). De tekst zonder '@' krijgt niets in.
    ''' </summary>
    ''' <param name="extra">Gegevens die niet uit de rij komen, bv. @door (wie de knop gebruikt).</param>
    Public Shared Function VulIn(tekst As String, t As EigenTabel, r As EigenRij, Optional extra As IDictionary(Of String, String) = Nothing) As String
        If String.IsNullOrEmpty(tekst) OrElse Not tekst.Contains("@"c) Then Return If(tekst, "")
        ' A key is letters, digits and underscores, so '@naam.' stops before the dot. Lookup order
        ' is extra, then table field, then fixed key. An unknown key stays as written, e.g.
        ' '@xyz'.
        Return Regex.Replace(tekst, "@([A-Za-z0-9_]+)",
            Function(m)
                Dim sleutel As String = m.Groups(1).Value
                Dim vraag As String = Nothing
                ' A Nothing value in extra gives an empty text, not the row's value.
                If extra IsNot Nothing AndAlso extra.TryGetValue(sleutel, vraag) Then Return If(vraag, "")

                Dim v As EigenVeld = t.Velden.FirstOrDefault(Function(x) String.Equals(x.Sleutel, sleutel, StringComparison.OrdinalIgnoreCase))
                If v IsNot Nothing Then Return EigenRegels.Toon(v, r)

                Select Case sleutel.ToLowerInvariant()
                    ' An unsaved row (Id 0) shows no number.
                    Case "id" : Return If(r.Id = 0, "", r.Id.ToString(CultureInfo.InvariantCulture))
                    Case "klant" : Return KlantNaam(t, r)
                    Case "project" : Return ProjectNaam(t, r)
                    Case "tabel" : Return t.Naam
                    Case "enkelvoud" : Return t.Enkelvoud
                    ' Shown in the Belgian day/month/year form, not the stored yyyy-MM-dd.
                    Case "datum" : Return Date.Today.ToString("dd/MM/yyyy", Nl)
                    Case Else : Return m.Value
                End Select
            End Function)
    End Function

    ''' <summary>De naam van de klant bij deze rij.</summary>
    Public Shared Function KlantNaam(t As EigenTabel, r As EigenRij) As String
        ' The name on the row wins. After that, the first klant field that has a non-empty name is
        ' used.
        If r.RelatieNaam <> "" Then Return r.RelatieNaam

        For Each v As EigenVeld In t.Velden.Where(Function(x) x.Soort = "klant")
            Dim naam As String = Nothing
            If r.Namen.TryGetValue(v.Sleutel, naam) AndAlso naam <> "" Then Return naam
        Next

        Return ""
    End Function

    ''' <summary>De naam van het project bij deze rij.</summary>
    Public Shared Function ProjectNaam(t As EigenTabel, r As EigenRij) As String
        If r.ProjectNaam <> "" Then Return r.ProjectNaam
        ' With no name known, the project key itself is shown.
        If r.ProjectId <> "" Then Return r.ProjectId

        For Each v As EigenVeld In t.Velden.Where(Function(x) x.Soort = "project")
            Dim naam As String = Nothing
            If r.Namen.TryGetValue(v.Sleutel, naam) AndAlso naam <> "" Then Return naam
            If r.Waarde(v.Sleutel) <> "" Then Return r.Waarde(v.Sleutel)
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Het Id van de klant van deze rij — anders 0. Eerst de klant-Id op de rij zelf (Relatie_Id),
    ''' anders de waarde van een klant-veld.
    ''' </summary>
    Public Shared Function KlantId(t As EigenTabel, r As EigenRij) As Integer
        ' A RelatieId of Nothing makes this comparison false, so it falls through to the fields.
        If r.RelatieId > 0 Then Return r.RelatieId.Value

        For Each v As EigenVeld In t.Velden.Where(Function(x) x.Soort = "klant")
            Dim id As Integer
            ' NumberStyles.None accepts digits only: no sign, spaces or separators.
            If Integer.TryParse(r.Waarde(v.Sleutel), NumberStyles.None, CultureInfo.InvariantCulture, id) AndAlso id > 0 Then Return id
        Next

        Return 0
    End Function

    ''' <summary>
    ''' De sleutel van het project van deze rij — leeg als onbekend.
    ''' De project-Id staat op de rij zelf (Rij.Project_Id), naast de naam: gewoon de waarde.
    ''' </summary>
    Public Shared Function ProjectId(t As EigenTabel, r As EigenRij) As String
        If Not String.IsNullOrWhiteSpace(r.ProjectId) Then Return r.ProjectId.Trim()

        For Each v As EigenVeld In t.Velden.Where(Function(x) x.Soort = "project")
            If r.Waarde(v.Sleutel) <> "" Then Return r.Waarde(v.Sleutel)
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Maak van wat de gebruiker schrijft de echte waarde: datums worden tot '2026-07-04',
    ''' getallen en bedragen worden genormaliseerd. Herkent ook datumtermen, bv. ''vandaag + 14''.
    ''' </summary>
    ''' <param name="tekst">Wat de gebruiker schreef.</param>
    ''' <param name="vandaag">De dag van vandaag (voor de datumtermen).</param>
    Public Shared Function Waarde(soort As String, tekst As String, vandaag As Date) As String
        Dim t As String = If(tekst, "").Trim()

        If soort = "datum" Then
            ' 'vandaag + n' telt dagen bij, 'vandaag - n' telt dagen af
            Dim m As Match = Regex.Match(t, "^vandaag\s*(?:([+-])\s*(\d{1,4}))?$", RegexOptions.IgnoreCase)
            If m.Success Then
                Dim da As Integer = If(m.Groups(2).Success, Integer.Parse(m.Groups(2).Value, CultureInfo.InvariantCulture), 0)
                Return vandaag.AddDays(If(m.Groups(1).Value = "-", -da, da)).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            End If
            Dim d As Date
            ' Text that matches no date form falls through and is returned trimmed.
            If Date.TryParseExact(t, {"dd/MM/yyyy", "d/M/yyyy"}, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
                Return d.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            End If
        End If

        If soort = "getal" OrElse soort = "bedrag" Then
            ' The euro sign is removed first. When Normaliseer returns Nothing, the trimmed input
            ' is kept.
            Dim normaal As String = EigenRegels.Normaliseer(soort, t.Replace("€", ""))
            If normaal IsNot Nothing Then Return normaal
        End If

        Return t
    End Function

    ''' <summary>
    ''' Geldt de voorwaarde van deze knop hiervoor? Geen voorwaarde geldt altijd.
    ''' </summary>
    Public Shared Function VoorwaardeKlopt(k As EigenKnop, t As EigenTabel, r As EigenRij) As Boolean
        If String.IsNullOrEmpty(k.VoorwaardeVeld) Then Return True

        Dim veld As EigenVeld = t.Velden.FirstOrDefault(Function(x) String.Equals(x.Sleutel, k.VoorwaardeVeld, StringComparison.OrdinalIgnoreCase))
        Dim soort As String = If(veld?.Soort, "tekst")
        Dim waarde As String = r.Waarde(k.VoorwaardeVeld).Trim()
        Dim gezocht As String = If(k.VoorwaardeWaarde, "").Trim()
        ' een janee zonder antwoord is 0 (zelfde regel als de zoekfilter)
        If soort = "janee" Then
            ' An unanswered yes/no reads as "0" on both sides, so an empty condition value matches
            ' rows that were never ticked.
            If waarde = "" Then waarde = "0"
            If gezocht = "" Then gezocht = "0"
        End If
        ' hetzelfde omzetten als een zoekfilter, juist genoeg voor de vergelijking
        If gezocht <> "" Then gezocht = If(EigenRegels.Normaliseer(soort, KnopRegels.Waarde(soort, gezocht, Date.Today)), gezocht)
        Dim klopt As Boolean = String.Equals(waarde, gezocht, StringComparison.OrdinalIgnoreCase)
        Return If(k.VoorwaardeNiet, Not klopt, klopt)
    End Function

    ''' <summary>
    ''' Gaat de knop (vanzelf) in bij het bewaren van deze aanpassing? 'oud' is de rij zoals
    ''' ze was (Nothing bij een nieuwe rij), 'nieuw' is wat de gebruiker erin zet.
    ''' Alleen bij een overgang: de voorwaarde wordt pas waargemaakt door deze bewaring.
    ''' </summary>
    Public Shared Function BijBewaren(k As EigenKnop, t As EigenTabel, oud As EigenRij, nieuw As EigenRij) As Boolean
        If Not k.Actief OrElse k.Wanneer <> "bewaren" Then Return False
        ' Without a condition the button fires on every save of this table, edits included, not
        ' only on a change.
        If String.IsNullOrEmpty(k.VoorwaardeVeld) Then Return True
        ' Fires only on a transition: the condition holds after this save but did not hold before
        ' it. A new row (oud is Nothing) counts as a transition as soon as the condition holds,
        ' and re-saving a row that already met it does nothing.
        Return VoorwaardeKlopt(k, t, nieuw) AndAlso (oud Is Nothing OrElse Not VoorwaardeKlopt(k, t, oud))
    End Function

    ''' <summary>
    ''' Gaat deze dag (vanzelf) door voor deze rij: de geplande dag, minus de dagen ervoor,
    ''' komt op of voor vandaag — en niet in het verleden als 'ook verleden' uit staat.
    ''' Geeft de dag waarop de knop gaat.
    ''' </summary>
    Public Shared Function DatumGaatAf(k As EigenKnop, r As EigenRij, vandaag As Date) As Date?
        Dim dag As Date
        ' Only the stored yyyy-MM-dd form is read. An empty or differently written value never
        ' fires.
        If Not Date.TryParseExact(r.Waarde(k.DatumVeld), "yyyy-MM-dd",
                                  CultureInfo.InvariantCulture, DateTimeStyles.None, dag) Then Return Nothing
        ' A negative Dagen counts as 0. If the date is 10 days ahead, Dagen 14 fires now and Dagen
        ' 7 waits three more days.
        If dag.AddDays(-Math.Max(0, k.Dagen)) > vandaag.Date Then Return Nothing
        ' Today itself always passes. Earlier days pass only with OokVerleden. The result is the
        ' field's date, not today.
        If dag < vandaag.Date AndAlso Not k.OokVerleden Then Return Nothing
        Return dag
    End Function

    ''' <summary>Is dit een beveiligd webadres (https)? Alleen zo'n adres wordt gebeld.</summary>
    Public Shared Function IsHttps(url As String) As Boolean
        Dim u As Uri = Nothing
        ' Must be absolute, https and have a host. A relative path or mailto is refused.
        Return Uri.TryCreate(If(url, "").Trim(), UriKind.Absolute, u) AndAlso u.Scheme = Uri.UriSchemeHttps AndAlso u.Host <> ""
    End Function

    ''' <summary>Is dit een adres op deze computer zelf (voor wie knop-feeds aanbiedt)?</summary>
    Public Shared Function IsLokaal(url As String) As Boolean
        Dim u As Uri = Nothing
        ' Only plain http to a loopback host. https to loopback already passes IsHttps.
        Return Uri.TryCreate(If(url, "").Trim(), UriKind.Absolute, u) AndAlso u.Scheme = Uri.UriSchemeHttp AndAlso u.IsLoopback
    End Function

    ''' <summary>
    ''' Is deze knop af? Geeft de opmerkingen — of niets als alles klopt.
    ''' 'tabellen' zijn de tabellen waarin een stap een nieuwe rij kan maken.
    ''' </summary>
    Public Shared Function Controle(k As EigenKnop, t As EigenTabel, tabellen As IEnumerable(Of EigenTabel), Optional lokaalToegestaan As Boolean = False) As String
        Dim opm As New List(Of String)

        ' The check also trims and stores the name on the button itself.
        k.Naam = If(k.Naam, "").Trim()
        If k.Naam = "" Then opm.Add("Geef de knop een naam.")
        If k.Naam.Length > 100 Then opm.Add("De naam is te lang (hooguit 100 tekens).")

        If Not {"", "bewaren", "dagelijks", "datum"}.Contains(k.Wanneer) Then opm.Add(VtF($"Onbekend moment '{k.Wanneer}'."))
        ' A button needs at least one way to run: a click, an automatic moment, or both.
        If Not k.Klik AndAlso k.Wanneer = "" Then opm.Add("Kies wanneer de knop loopt: om op te klikken, of vanzelf.")

        Dim veld As Func(Of String, EigenVeld) = Function(sl) t.Velden.FirstOrDefault(Function(x) String.Equals(x.Sleutel, sl, StringComparison.OrdinalIgnoreCase))

        If k.Wanneer = "datum" Then
            ' A missing field gives a Nothing kind, which also differs from "datum", so it gets
            ' the same remark.
            If veld(k.DatumVeld)?.Soort <> "datum" Then opm.Add("Kies het datumveld.")
            If k.Dagen < 0 OrElse k.Dagen > 3650 Then opm.Add("Het aantal dagen moet tussen 0 en 3650 liggen.")
        End If
        ' The hour is checked whatever Wanneer holds.
        If k.VanafUur < 0 OrElse k.VanafUur > 23 Then opm.Add("Het uur moet tussen 0 en 23 liggen.")

        If k.VoorwaardeVeld <> "" AndAlso veld(k.VoorwaardeVeld) Is Nothing Then opm.Add("Het veld van de voorwaarde bestaat niet meer.")

        If k.Stappen.Count = 0 Then opm.Add("Geef de knop minstens één stap.")

        ' Een stap die een klant of project nodig heeft, weet die van de tabel zelf:
        ' via de koppeling, of met een veld van de soort klant of project.
        Dim omslag As Boolean = t.Koppeling <> "" OrElse t.Velden.Any(Function(x) x.Soort = "klant" OrElse x.Soort = "project")

        For i = 0 To k.Stappen.Count - 1
            Dim s As KnopStap = k.Stappen(i)
            Dim pre As String = VtF($"Stap {i + 1} ({Vt(StapSoort.Label(s.Soort))}): ")
            Select Case s.Soort
                Case "veld"
                    If veld(s.Veld) Is Nothing Then opm.Add(pre & Vt("kies het veld."))
                Case "taak"
                    If String.IsNullOrWhiteSpace(s.Tekst) Then opm.Add(pre & Vt("schrijf wat er moet gebeuren."))
                    If s.Dagen < 0 Then opm.Add(pre & Vt("het aantal dagen mag niet negatief zijn."))
                Case "werkbon", "offerte"
                    If Not omslag Then opm.Add(pre & Vt("de tabel heeft geen klant (koppeling, of een veld klant of project)."))
                Case "mail"
                    If String.IsNullOrWhiteSpace(s.Onderwerp) Then opm.Add(pre & Vt("vul het onderwerp in."))
                    If s.Aan.Trim() = "" AndAlso Not omslag Then opm.Add(pre & Vt("vul het e-mailadres in (de tabel heeft geen klant)."))
                Case "chat"
                    If String.IsNullOrWhiteSpace(s.Aan) Then opm.Add(pre & Vt("kies aan wie."))
                    If String.IsNullOrWhiteSpace(s.Tekst) Then opm.Add(pre & Vt("schrijf het bericht."))
                Case "rij"
                    Dim doel As EigenTabel = tabellen.FirstOrDefault(Function(x) String.Equals(x.Sleutel, s.Tabel, StringComparison.OrdinalIgnoreCase))
                    If doel Is Nothing Then
                        opm.Add(pre & Vt("kies de tabel."))
                    ElseIf doel.Id = t.Id Then
                        opm.Add(pre & Vt("kies een andere tabel."))
                    Else
                        ' The keys are copied first because entries are removed while looping.
                        ' This check also changes the step: values for fields the target table
                        ' lacks are dropped.
                        For Each sl As String In s.Waarden.Keys.ToList()
                            If Not doel.Velden.Any(Function(x) String.Equals(x.Sleutel, sl, StringComparison.OrdinalIgnoreCase)) Then s.Waarden.Remove(sl)
                        Next
                        ' All() is true on an empty set, so a step left with no values also gets
                        ' this remark.
                        If s.Waarden.Values.All(Function(w) String.IsNullOrWhiteSpace(w)) Then opm.Add(pre & Vt("vul minstens één veld van de nieuwe rij in."))
                    End If
                Case "excel"
                    If String.IsNullOrWhiteSpace(s.Map) Then opm.Add(pre & Vt("kies de map."))
                Case "webhook"
                    ' Plain http is accepted only for a loopback address, and only when the caller
                    ' allows it.
                    If Not IsHttps(s.Url) AndAlso Not (lokaalToegestaan AndAlso IsLokaal(s.Url)) Then opm.Add(pre & Vt("het adres moet met https:// beginnen."))
                Case "pdf"
                    ' De opmaak bepaalt zelf wat ze wil hebben — nooit een verplicht veld.
                Case Else
                    opm.Add(pre & VtF($"onbekende stap '{s.Soort}'."))
            End Select
        Next

        ' An empty string means the button is complete. Remarks are joined by spaces into one
        ' line.
        Return String.Join(" ", opm)
    End Function

    ''' <summary>
    ''' De knop als zin, in taal van de gebruiker:
    ''' ''Met een klik: elke dag (vanaf 8 uur): maak taak.''
    ''' </summary>
    Public Shared Function Zin(k As EigenKnop, t As EigenTabel) As String
        ' het label per veld (de gebruiker leest letterlijke veldnamen liever niet)
        Dim label As Func(Of String, String) = Function(s)
                                                   ' Falls back to the key when the table has no such
                                                   ' field.
                                                   Return If(t.Velden.FirstOrDefault(Function(x) String.Equals(x.Sleutel, s, StringComparison.OrdinalIgnoreCase))?.Label, s)
                                               End Function

        Dim delen As New List(Of String)
        If k.Klik Then delen.Add(Vt("met een klik"))
        Select Case k.Wanneer
            Case "bewaren" : delen.Add(Vt("bij het bewaren"))
            Case "dagelijks" : delen.Add(VtF($"elke dag (vanaf {k.VanafUur} uur)"))
            Case "datum" : delen.Add(VtF($"als '{label(k.DatumVeld)}' binnen {k.Dagen} dag(en) valt") &
                                     If(k.OokVerleden, Vt(" (ook voorbij)"), ""))
        End Select

        ' An empty condition value is shown as "(leeg)" so the sentence still reads.
        Dim waarde As String = If(k.VoorwaardeWaarde = "", Vt("(leeg)"), k.VoorwaardeWaarde)
        Dim voorwaarde As String = If(k.VoorwaardeVeld = "", "",
                If(k.VoorwaardeNiet, VtF($", als '{label(k.VoorwaardeVeld)}' niet '{waarde}' is"),
                                     VtF($", als '{label(k.VoorwaardeVeld)}' '{waarde}' is")))

        ' French puts a space before the colon. Step labels are lowercased with the Belgian Dutch
        ' culture.
        Return $"{Hoofdletter(String.Join(Vt(" en "), delen))}{voorwaarde}{If(Vertaling.IsFrans, " : ", ": ")}{String.Join(", ", k.Stappen.Select(Function(s) Vt(StapSoort.Label(s.Soort)).ToLower(Nl)))}."
    End Function

    Private Shared Function Hoofdletter(s As String) As String
        ' Guards the empty case: with no click and no moment there are no parts to capitalise.
        Return If(s <> "", Char.ToUpper(s(0), Nl) & s.Substring(1), s)
    End Function
End Class
End Namespace
