' Turns a day's clock-ins into proposed hour lines. Maak drops pause clock-ins, merges consecutive
' ones on the same project, fills a missing arrival or departure from the next project or the
' day's schedule, optionally rounds to quarters, and then hands the lines to Pauze to cut out the
' break. Every warning is written to the DagVoorstel's Meldingen, which Maak clears first. Afwezig
' and Standaarddag build lines without clock-ins, and Feestdagen computes a year's public
' holidays, including the Easter-based ones.
Namespace Uren

  ''' <summary>Bouwt een voorstel van urenlijnen, op basis van eerder uitgevoerde tikkingen</summary>
  Public NotInheritable Class VoorstelBouwer

    ''' <summary>
    ''' Private constructor: the class only has shared members and is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' With no clock-ins, a holiday gives a single absence line with the holiday pay code; any
    ''' other day gives an empty list.
    ''' </summary>
    Public Shared Function Maak(d As DagVoorstel, r As VerwerkRegels) As List(Of UrenLijn)

      d.Meldingen.Clear()

      Dim lijnen As New List(Of UrenLijn)

      If d.Feestdag <> "" AndAlso d.Tikkingen.Count = 0 Then
        lijnen.Add(Afwezig(d, r.LooncodeFeestdag, d.Feestdag))
        Return lijnen
      ElseIf d.Tikkingen.Count = 0 Then
        Return lijnen
      End If

      ' Maps a clock-in to a project key: its own ProjectId, otherwise the standard project for
      ' company clock-ins, otherwise the "?firma" marker. An empty key means the clock-in is
      ' ignored.
      Dim hh As Func(Of Tikking, String) =
          Function(t)
            If t.ProjectId <> "" Then Return t.ProjectId
            If t.OpFirma Then
              If r.StandaardProject <> "" Then Return r.StandaardProject
              Return "?firma"
            End If
            Return ""
          End Function

      ' Pauze tikkingen eruit filteren, gesorteerd op moment
      Dim tik As List(Of Tikking) = (From t In d.Tikkingen Where t.IsPauze = False).OrderBy(Function(t) t.Moment).ToList()

      ' Opeenvolgende (niet-pauze) tikkingen met hetzelfde project samenvoegen
      Dim lijst As New List(Of (projectId As String, van As TimeSpan, tot As TimeSpan, n As Integer))()
      For Each k In tik
        Dim project As String = hh(k)
        If project = "" Then Continue For
        Dim van As TimeSpan = k.Moment.TimeOfDay
        ' Only adjacent entries merge. For example, A 07:00, A 09:00, B 10:00, A 12:00 gives
        ' (A,07:00,09:00,2), (B,10:00,10:00,1) and (A,12:00,12:00,1).
        If lijst.Count > 0 AndAlso lijst.Last().projectId = project Then
          Dim l As (projectId As String, van As TimeSpan, tot As TimeSpan, n As Integer) = lijst.Last()
          lijst(lijst.Count - 1) = (project, l.van, van, l.n + 1)
        Else
          lijst.Add((project, van, van, 1))
        End If
      Next

      ' Controleren: geen tikkingen op een werf of de firma
      If lijst.Count = 0 Then
        d.Meldingen.Add("tikkingen, maar niet op een werf of de firma")
        Return lijnen
      End If

      ' Aanvullen met geplande begin- en eindtijd
      Dim roosterBegin As TimeSpan = d.Rooster.Begin
      ' Midpoint of the schedule, using integer tick division. For example, 07:00–16:00 gives
      ' 11:30.
      Dim roosterMidden As TimeSpan = roosterBegin + TimeSpan.FromTicks((d.Rooster.Einde - d.Rooster.Begin).Ticks \ 2)

      ' Projecten toewijzen. Bij maar één tikking op een werf wordt het vertrek aangevuld met de aankomst
      ' op de volgende werf, of voor de laatste werf de aankomst of het vertrek uit het uurrooster
      Dim toegewezen As New List(Of (projectId As String, van As TimeSpan, tot As TimeSpan))

      For i As Integer = 0 To lijst.Count - 1
        Dim t As (projectId As String, van As TimeSpan, tot As TimeSpan, n As Integer) = lijst(i)
        Dim aankomst As TimeSpan = t.van
        Dim vertrek As TimeSpan = t.tot
        ' A group with one clock-in has only one known moment. If it is not the last group, its
        ' departure becomes the next group's arrival. If it is the last group, the midpoint
        ' decides: for example, a lone 14:00 on schedule 07:00–16:00 with i = 0 is treated as a
        ' departure, so arrival becomes 07:00. With an empty schedule, arrival equals departure
        ' and the line is dropped later.
        If t.n = 1 Then
          If i < lijst.Count - 1 Then
            vertrek = lijst(i + 1).van
            d.Meldingen.Add($"{t.projectId}: vertrek aangevuld met de aankomst op de volgende werf")
          Else
            With d.Rooster
              If .IsLeeg Then
                d.Meldingen.Add($"{t.projectId}: maar één tikking ({t.van:hh\:mm}) en geen uurrooster")
              Else
                If t.van < roosterMidden OrElse i > 0 Then
                  vertrek = If(d.Rooster.Einde > t.van, d.Rooster.Einde, t.van)
                  d.Meldingen.Add($"{t.projectId}: vertrek aangevuld uit het uurrooster ({vertrek:hh\:mm})")
                Else
                  aankomst = If(d.Rooster.Begin < t.van, d.Rooster.Begin, t.van)
                  d.Meldingen.Add($"{t.projectId}: aankomst aangevuld uit het uurrooster ({aankomst:hh\:mm})")
                End If
              End If
            End With
          End If
        End If

        ' Bij ritten: aansluiten op het vertrek van de vorige werf
        If r.Ritten = 1 AndAlso toegewezen.Count > 0 AndAlso toegewezen.Last().tot < aankomst Then
          aankomst = toegewezen.Last().tot
        End If

        toegewezen.Add((t.projectId, aankomst, vertrek))
      Next

      ' Afronden op kwartieren...
      For Each t0 In toegewezen
        Dim van As TimeSpan = t0.van
        Dim tot As TimeSpan = t0.tot
        If r.Kwartier Then
          ' Start times round up and end times round down. For example, 07:05–15:52 becomes
          ' 07:15–15:45. A span that collapses to zero or less is skipped on the next line.
          van = TimeSpan.FromMinutes(Math.Ceiling(van.TotalMinutes / 15) * 15)
          tot = TimeSpan.FromMinutes(Math.Floor(tot.TotalMinutes / 15) * 15)
        End If
        If tot <= van Then Continue For

        Dim lijn As New UrenLijn() With {
          .Datum = d.Datum, .MedewerkerId = d.MedewerkerId, .ProjectId = t0.projectId,
          .Van1 = van, .Tot1 = tot, .Looncode = r.WerkLooncode, .Omschrijving = "TaltenixTrack"}
        ' Keys starting with "?" are unlinked markers. The line is still kept, but a warning is
        ' added.
        If t0.projectId.StartsWith("?") Then
          d.Meldingen.Add(If(t0.projectId = "?firma",
              "tikkingen op de firma: stel een standaardproject in",
              $"project {t0.projectId.TrimStart("?"c)} van TaltenixMobile is niet gekoppeld aan TALTENIX"))
        End If
        lijnen.Add(lijn)
      Next

      Pauze(lijnen, d, r)

      ' Totals hours after the break. Going over MaxUren only adds a warning.
      Dim uren As Double = lijnen.Sum(Function(l) l.UrenUitTijden().GetValueOrDefault() - l.Pauze)
      If uren > r.MaxUren Then d.Meldingen.Add($"{uren:0.##} u op één dag")
      If lijnen.Count = 0 Then d.Meldingen.Add("geen uren uit de tikkingen")

      Return lijnen
    End Function

    ''' <summary>De pauze verwerken in de urenlijnen</summary>
    Private Shared Sub Pauze(lijnen As List(Of UrenLijn), d As DagVoorstel, r As VerwerkRegels)
      ' No break is applied without lines, in mode 0, or when the total before the break is below
      ' PauzeVanafUren.
      If lijnen.Count = 0 OrElse r.PauzeModus = 0 Then Exit Sub
      If lijnen.Sum(Function(l) l.UrenUitTijden().GetValueOrDefault()) < r.PauzeVanafUren Then Exit Sub

      Dim start = r.PauzeVan
      Dim eind = r.PauzeTot

      ' Indien ingevuld: uit de pauze tikkingen
      If r.PauzeModus = 3 Then
        ' In mode 3, the first and last pause clock-ins set the break. With fewer than two, the
        ' configured PauzeVan–PauzeTot is kept.
        Dim tk = (From t In d.Tikkingen Where t.IsPauze).OrderBy(Function(t) t.Moment).ToList()
        If tk.Count >= 2 Then
          start = tk.First().Moment.TimeOfDay
          eind = tk.Last().Moment.TimeOfDay
        End If
      End If

      ' Ergens onder de dag
      If r.PauzeModus = 1 Then
        ' In mode 1, the break is stored as hours on the longest line and capped at that line's
        ' length. For example, 30 minutes gives 0.5.
        Dim lijn = lijnen.OrderByDescending(Function(l) l.UrenUitTijden().GetValueOrDefault()).First()
        lijn.Pauze = Math.Min(lijn.UrenUitTijden().GetValueOrDefault(), r.PauzeMinuten / 60)
        Exit Sub
      End If

      ' Een lunchpauze midden op de dag
      Dim lunch = lijnen.FirstOrDefault(Function(l) l.Van1.Value < start AndAlso l.Tot1.Value > eind)
      If lunch IsNot Nothing Then
        lunch.Van2 = eind
        lunch.Tot2 = lunch.Tot1
        lunch.Tot1 = start
      Else
        ' Otherwise, only the first line that starts or ends inside the break is trimmed: a start
        ' inside it moves to the break end, otherwise the end is cut to the break start.
        For Each lijn In lijnen
          If lijn.Van1.Value < start OrElse lijn.Van1.Value >= eind Then
            If lijn.Tot1.Value <= start OrElse lijn.Tot1.Value > eind Then
              Continue For
            End If
          End If
          If lijn.Van1.Value >= start AndAlso lijn.Van1.Value < eind Then
            lijn.Van1 = eind
          Else
            lijn.Tot1 = start
          End If
          Exit For
        Next
      End If
    End Sub

    ''' <summary>
    ''' Gives a line without times or a project, whose hours come from Dagtaak.Uren for the day's
    ''' schedule.
    ''' </summary>
    Public Shared Function Afwezig(d As DagVoorstel, looncode As Integer, omschrijving As String) As UrenLijn
      Return New UrenLijn() With {
        .Datum = d.Datum, .MedewerkerId = d.MedewerkerId, .Uren = Dagtaak.Uren(d.Rooster),
        .Looncode = looncode, .Omschrijving = omschrijving}
    End Function

    ''' <summary>
    ''' Gives one full-day line on the given project. It uses the day's schedule, or the first
    ''' RoosterBegin/RoosterEinde entry when that schedule is empty, and then applies the break.
    ''' </summary>
    Public Shared Function Standaarddag(d As DagVoorstel, project As String, r As VerwerkRegels) As List(Of UrenLijn)

      Dim rooster As Rooster = If(Not d.Rooster.IsLeeg, d.Rooster,
          New Rooster() With {.Begin = r.RoosterBegin(0), .Einde = r.RoosterEinde(0)})

      Dim lijnen As New List(Of UrenLijn) From {
        New UrenLijn() With {
          .Datum = d.Datum, .MedewerkerId = d.MedewerkerId, .ProjectId = project,
          .Van1 = rooster.Begin, .Tot1 = rooster.Einde, .Looncode = r.WerkLooncode, .Omschrijving = "standaarddag"}}
      Pauze(lijnen, d, r)
      Return lijnen
    End Function

    '''<summary>Bepaalt de wettelijke feestdagen van een jaar</summary>
    Public Shared Function Feestdagen(jaar As Integer) As Dictionary(Of Date, String)

      'https://stackoverflow.com/questions/2510383/c-sharp-find-date-for-easter-sunday == Vertaling van Meeus/Jones/Butcher
      Dim a As Integer = jaar Mod 19
      ' Gregorian Easter Sunday in integer arithmetic: n is the month and p the day. For 2024: a =
      ' 10, h = 4, l = 5, m = 0, n = 3 and p = 31, giving 31 March.
      Dim b As Integer = jaar \ 100
      Dim c As Integer = jaar Mod 100
      Dim d As Integer = b \ 4
      Dim e As Integer = b Mod 4
      Dim f As Integer = (b + 8) \ 25
      Dim g As Integer = (b - f + 1) \ 3
      Dim h As Integer = ((19 * a) + b - d - g + 15) Mod 30
      Dim i As Integer = c \ 4
      Dim k As Integer = c Mod 4
      Dim l As Integer = ((32 + (2 * e) + (2 * i)) - h - k) Mod 7
      Dim m As Integer = (a + (11 * h) + (22 * l)) \ 451
      Dim n As Integer = (h + l - (7 * m) + 114) \ 31
      Dim p As Integer = ((h + l - (7 * m) + 114) Mod 31) + 1
      Dim pasen As New Date(jaar, n, p)

      ' O.L.H. Hemelvaart kan op 1 mei vallen: dan worden de namen samengevoegd
      Dim feesten As New Dictionary(Of Date, String)
      ' Offsets from Easter Sunday: +1, +39 and +50. For 2024, these give 1 April, 9 May and 20
      ' May.
      For Each feest As (dag As Date, naam As String) In {
          (New Date(jaar, 1, 1), "Nieuwjaar"),
          (pasen.AddDays(1), "Paasmaandag"),
          (New Date(jaar, 5, 1), "Feest van de Arbeid"),
          (pasen.AddDays(39), "O.L.H. Hemelvaart"),
          (pasen.AddDays(50), "Pinkstermaandag"),
          (New Date(jaar, 7, 21), "Nationale feestdag"),
          (New Date(jaar, 8, 15), "O.L.V. Hemelvaart"),
          (New Date(jaar, 11, 1), "Allerheiligen"),
          (New Date(jaar, 11, 11), "Wapenstilstand"),
          (New Date(jaar, 12, 25), "Kerstmis")}
        ' Merging a second holiday on the same date avoids Dictionary.Add throwing on a duplicate
        ' key. For example, Ascension on 1 May yields "Feest van de Arbeid / O.L.H. Hemelvaart".
        If feesten.ContainsKey(feest.dag) Then
          feesten(feest.dag) &= " / " & feest.naam
        Else
          feesten.Add(feest.dag, feest.naam)
        End If
      Next
      Return feesten

    End Function

  End Class

End Namespace
