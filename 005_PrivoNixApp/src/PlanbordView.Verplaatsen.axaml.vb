' Handles the planning board's item interactions: opening an item, moving it to another employee,
' day or start time, changing its hours, and dragging a project's span longer or shorter. Each
' change goes to _diensten.Planbord, which returns an empty string on success or error text
' otherwise. The result is shown through Melding, and the board is then reloaded with LaadAsync. A
' pending target cell in _wachtPlek turns the next open of an unplanned project or a Beurt into a
' move to that cell.
Option Strict On
Option Explicit On

Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Shapes
Imports Avalonia.Input
Imports PrivoNix.Uren

Partial Public Class PlanbordView
    Inherits UserControl


    ' ==== Interacties ======================================================================

    ' Open item: afspraak, werkbon, project of beurt
    Private Async Sub Open(i As PlanbordItem)

        ' The pending cell is cleared before awaiting, so it is consumed once. A cell without an
        ' hour (Item3 empty) counts as a whole-day cell.
        If (i.Soort = "Project" AndAlso i.MedewerkerId = 0 OrElse i.Soort = "Beurt") AndAlso _wachtPlek IsNot Nothing Then
            Dim plek = _wachtPlek.Value
            _wachtPlek = Nothing
            Await VerplaatsAsync(i, plek.Item1, plek.Item2, plek.Item3, Not plek.Item3.HasValue)

        ElseIf i.Soort = "TaltenixMobile" AndAlso i.Afspraak IsNot Nothing AndAlso i.Afspraak.Bewerkbaar AndAlso MagAfspraak(Aanmelding.Toegang.Beheer) Then
            ' An item without a date opens the appointment editor on today.
            Await AfspraakAsync(i.Afspraak, i.MedewerkerId, If(i.Datum, Date.Today), i.Van)
        Else
            ' Beurt and Werkbon are checked before ProjectId, so a werkbon tied to a project still
            ' opens as a werkbon. An item matching no branch does nothing.
            If i.Soort = "Beurt" Then
                _diensten.GaMetTerug(Function() New OnderhoudFicheView(_diensten, i.Sleutel, 0), Me)

            ElseIf i.Soort = "Werkbon" Then
                _diensten.GaMetTerug(Function() VerkoopdocumentView.Werkbon(_diensten, i.Sleutel), Me)

            ElseIf i.ProjectId <> "" Then
                _diensten.GaMetTerug(Function() New ProjectFicheView(_diensten, i.ProjectId, Nothing), Me)

            ElseIf i.Soort = "TaltenixMobile" Then
                OpenTaltenixMobile()
            End If
        End If
    End Sub

    ' Verplaats item naar medewerker, dag en begin
    Private Async Function VerplaatsAsync(i As PlanbordItem, mw As Integer, d As Date, begin As TimeSpan?, celZonderUur As Boolean) As Task

        ' A Beurt is handed over whole to BeurtInplannenAsync, with no time calculation here.
        If i.Soort = "Beurt" Then
            Await BeurtInplannenAsync(i, mw, d, begin) : Exit Function
        End If

        ' Bereken nieuwe tijden
        Dim van = i.Van, tot = i.Tot
        Dim duur As TimeSpan
        If begin IsNot Nothing Then
            ' The move keeps the item's length, and an all-day item gets two hours. For example, a
            ' 09:00–11:30 item dropped at 22:30 would end at 25:00, so it is clamped to 23:45.
            duur = If(Not i.HeleDag, i.Tot.Value - i.Van.Value, TimeSpan.FromHours(2))
            van = begin
            tot = van + duur
            If tot > TimeSpan.FromHours(23.75) Then tot = TimeSpan.FromHours(23.75)

        ElseIf celZonderUur AndAlso _dagModus Then ' Hele dag in dagmodus: geen uren doorgeven
            van = Nothing : tot = Nothing

        End If

        ' Geen wijziging?
        If i.MedewerkerId = mw AndAlso
           i.Datum IsNot Nothing AndAlso i.Datum.Value.Date = d.Date AndAlso
           Nullable.Equals(van, i.Van) AndAlso Nullable.Equals(tot, i.Tot) Then Exit Function

        ' Verplaatsen
        Dim naam = _bord.Medewerkers.FirstOrDefault(Function(m) m.Item1 = mw).Item2
        ' A project with MedewerkerId 0 is not yet on the board, so it is planned for this single
        ' day instead of moved.
        Dim ingepland = (i.Soort = "Project" AndAlso i.MedewerkerId = 0)
        Dim fout = If(ingepland, Await _diensten.Planbord.PlanProjectAsync(i.ProjectId, mw, {d}, van, tot),
                                        Await _diensten.Planbord.VerplaatsAsync(i, mw, d, van, tot))
        Select Case fout
            Case ""
                ' The message names the target employee and day, plus the hours, or "(hele dag)"
                ' when either hour is missing.
                Melding($"{SoortTekst(i.Soort)} {i.Sleutel} {If(ingepland, Vt("ingepland voor"), "→")} {naam}, {UrenTaal.DagTitel(d.ToString("ddd d/MM", UrenTaal.Datumcultuur()))}" _
                        & If(van IsNot Nothing AndAlso tot IsNot Nothing, $" {van:hh\:mm}–{tot:hh\:mm}", Vt(" (hele dag)")), False)
                ' The board is reloaded only after success. A failure shows the server's text and
                ' leaves the board as it was.
                Await LaadAsync()

            Case Else
                Melding(Vt(If(ingepland, "Niet ingepland: ", "Niet verplaatst: ")) & fout, True)
        End Select
    End Function

    ' Wijzig begin- en einduur van een item
    Private Async Function ZetUurAsync(i As PlanbordItem, van As TimeSpan, tot As TimeSpan) As Task
        With i : Dim oudVan = .Van, oudTot = .Tot
            ' The server is contacted only when at least one hour differs from the current value.
            If Not (Nullable.Equals(Of TimeSpan)(van, oudVan) AndAlso Nullable.Equals(Of TimeSpan)(tot, oudTot)) Then
                ' Nieuwe uren aan de server doorgeven
                Dim fout = Await _diensten.Planbord.VerplaatsAsync(i, .MedewerkerId, .Datum.Value, van, tot)
                Select Case fout
                    Case ""
                        ' The duration comes from the new hours. For example, 08:00–12:30 shows
                        ' "4.5 u".
                        Melding(VtF($"{SoortTekst(.Soort)} {.Sleutel}: {van:hh\:mm}–{tot:hh\:mm} ({(tot - van).TotalHours:0.##} u)"), False)

                    Case Else
                        Melding(Vt("Niet gewijzigd: ") & fout, True)
                End Select
                ' The board reloads after failure as well, so the dragged hours snap back to the
                ' stored ones.
                Await LaadAsync()
            End If
        End With
    End Function

    ' Sleep project horizontaal meer of minder dagen toe
    Private Async Function TrekProjectAsync(i As PlanbordItem, rechts As Boolean, doel As Date) As Task
        ' Only dates are compared. Releasing the drag on the item's own day changes nothing.
        With i : Dim begin = .Datum.Value.Date : doel = doel.Date
            If doel = begin Then Exit Function

            ' Te verschuiven datums bepalen
            Dim weekend = Function(x As Date) x.DayOfWeek = DayOfWeek.Saturday OrElse x.DayOfWeek = DayOfWeek.Sunday
            ' A weekend day only counts when the project is already planned on it (to wipe it).
            Dim schuifbaar As New DayAvailabilityFilter(Nothing) With {.OriginalDate = begin, .Item = i, .Owner = Me}
            ' A weekend day counts only if the same project is already on it, so it can be wiped.
            schuifbaar.IsBlocked = Function(x As Date) weekend(x) AndAlso Not schuifbaar.HasSameProject(x)
            Dim met = Function(van As Date, tot As Date) schuifbaar.GetDays(van, tot)

            Dim toe As List(Of Date) = Nothing, af As List(Of Date) = Nothing
            ' The right edge past begin adds the days after begin up to doel. The right edge
            ' before begin removes doel+1 through begin. The left edge before begin adds doel
            ' through the day before begin. Otherwise begin through the day before doel is
            ' removed.
            If rechts Then
                If doel > begin Then
                    toe = met(begin.AddDays(1), doel)
                Else
                    af = met(doel.AddDays(1), begin)
                End If
            Else
                If doel < begin Then toe = met(doel, begin.AddDays(-1)) Else af = met(begin, doel.AddDays(-1))
            End If

            Dim fout = ""
            ' When the list is Nothing, the null-conditional yields Nothing, which the If treats
            ' as false.
            If toe?.Count > 0 Then
                fout = Await _diensten.Planbord.PlanProjectAsync(.ProjectId, .MedewerkerId, toe, .Van, .Tot)
                If fout = "" Then Melding(If(toe.Count = 1, VtF($"Project {.ProjectId}: {toe.Count} dag erbij ({toe.First:dd/MM} – {toe.Last:dd/MM})"),
                                                            VtF($"Project {.ProjectId}: {toe.Count} dagen erbij ({toe.First:dd/MM} – {toe.Last:dd/MM})")), False)

            ElseIf af?.Count > 0 Then
                ' The item's own day is never wiped. The days are wiped one by one, and the first
                ' error stops the loop, leaving earlier days already removed.
                Dim legeDagen = af.Where(Function(a) a <> begin).ToList
                For Each dag In legeDagen
                    fout = Await _diensten.Planbord.WisProjectdagAsync(.ProjectId, .MedewerkerId, dag)
                    If fout <> "" Then Exit For
                Next
                If fout = "" Then Melding(If(legeDagen.Count = 1, VtF($"Project {.ProjectId}: {legeDagen.Count} dag geschrapt"),
                                                                  VtF($"Project {.ProjectId}: {legeDagen.Count} dagen geschrapt")), False)
            End If

            If fout <> "" Then Melding(Vt("Niet gewijzigd: ") & fout, True)
            ' The board always reloads, so it matches whatever the server applied.
            Await LaadAsync()
        End With
    End Function

End Class
