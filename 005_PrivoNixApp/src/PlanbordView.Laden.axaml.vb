Imports System.Diagnostics.CodeAnalysis
Imports System.Globalization
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports PrivoNix.Onderhoud
Imports PrivoNix.Uren

Partial Public Class PlanbordView
    Inherits UserControl

    ''' <summary>Laadt de openstaande onderhoudsbeurten (binnen 1 maand) in de zijlijst. Bij een fout blijft de lijst leeg en wordt een melding getoond.</summary>
    Private Async Function LaadBeurtenAsync() As Task
        Try
            Dim beurten = Await _diensten.Onderhoud.OpenBeurtenAsync(DateTime.Today.AddMonths(1))
            _beurten = (From b In beurten Select New PlanbordItem With {
                .Soort = "Beurt", .Sleutel = b.ContractId, .Beurt = b.Datum,
                .Klant = b.Klant, .Gemeente = b.Gemeente, .Omschrijving = b.Omschrijving,
                .Toestand = b.Toestand}).ToList()
        Catch ex As Exception
            ' On failure the list is set to empty instead of keeping earlier visits.
            _beurten = New List(Of PlanbordItem)()
            Melding(Vt("Onderhoudsbeurten laden lukte niet: ") & ex.Message, fout:=True)
        End Try
        ' The side list is redrawn only when it is showing maintenance visits.
        If _zijOnderhoud Then TekenZijlijst()
    End Function


    ''' <summary>Maakt voor een onderhoudsbeurt de werkbon voor één monteur op dag d, van de begintijd tot een uur later, en laadt daarna het bord en de beurten opnieuw.</summary>
    ''' <param name="mw">Monteur (Medewerker.Id) als technieker aan de werkbon.</param>
    ''' <param name="begin">Begintijd; niets betekent 8u.</param>
    Private Async Function BeurtInplannenAsync(i As PlanbordItem, mw As Integer, d As Date, begin As TimeSpan?) As Task
        ' The work order always lasts exactly one hour from the start time.
        Dim beginT = If(begin, New TimeSpan(8, 0, 0)), eindeT = beginT + TimeSpan.FromHours(1)
        Dim naam = _bord.Medewerkers.FirstOrDefault(Function(m) m.Item1 = mw).Item2
        Melding(VertaalFuncties.VtF($"Werkbon maken voor contract {i.Sleutel}…"))
        Dim res = Await _diensten.Onderhoud.WerkbonMakenAsync(i.Sleutel, i.Beurt, d, {mw}, beginT, eindeT)
        ' An empty message means success. Item1 is then the work order number and Item3 the
        ' component count.
        If res.Item2 <> "" Then
            Melding(Vt("Geen werkbon gemaakt: ") & res.Item2, fout:=True)
            Return
        End If
        Melding(VertaalFuncties.VtF($"Werkbon {res.Item1} gemaakt voor {i.Klant} (beurt van {i.Beurt:dd/MM/yyyy}) → {naam}, {UrenTaal.DagTitel(d.ToString("ddd d/MM", UrenTaal.Datumcultuur()))} {beginT:hh\:mm}–{eindeT:hh\:mm}") &
                If(res.Item3 > 0, VertaalFuncties.VtF($", met {res.Item3} componenten."), "."))
        SlackMeldingen.Meld(_diensten, "WerkbonOnderhoud",
            $"Werkbon {res.Item1} gemaakt voor onderhoudscontract {i.Sleutel} ({i.Klant}), beurt van {i.Beurt:dd/MM/yyyy}, gepland op {d:dd/MM/yyyy} voor {naam}.")
        ' Reloading the board shows the new work order, and reloading the visits refreshes the
        ' side list.
        Await LaadAsync()
        Await LaadBeurtenAsync()
    End Function


    ''' <summary>Schakelt de zijlijst tussen projecten en open werkbonnen; de onderhoudsmodus gaat uit.
    ''' De projecten worden geladen als die lijst nog leeg is.</summary>
    Private Async Sub ZijModus(projecten As Boolean)
        ' Switching to projects or work orders always turns maintenance mode off.
        _zijProjecten = projecten : _zijOnderhoud = False
        _knopZijOnderhoud.Classes.Set("Actief", False)
        _knopZijWerkbon.Classes.Set("Actief", Not projecten)
        _knopZijProject.Classes.Set("Actief", projecten)
        _zijUitleg.Text = If(projecten,
            "Actieve projecten. Sleep er een naar een medewerker (dag of uur), of kies eerst een plek met een klik op het bord.",
            "Open werkbonnen zonder technieker. Sleep er een naar een dag of uur.")
        _zoekZij.Watermark = If(projecten, "project, omschrijving, klant…", "klant, gemeente, nummer…")
        ' LaadProjectenAsync redraws the side list itself, so Return avoids drawing it twice. Both
        ' statements run only when the condition holds.
        If projecten AndAlso _projecten.Count = 0 Then Await LaadProjectenAsync() : Return
        TekenZijlijst()
    End Sub

    ''' <summary>Laadt de planbare projecten voor de zijlijst, gefilterd op de zoektekst van de zijlijst.</summary>
    Private Async Function LaadProjectenAsync() As Task
        Try
            _projecten = Await _diensten.Planbord.PlanbareProjectenAsync(If(_zoekZij.Text, ""), 60)
        Catch ex As Exception
            _projecten = New List(Of PlanbordItem)() : Melding(Vt("Projecten laden lukte niet: ") & ex.Message, fout:=True)
        End Try
        TekenZijlijst()
    End Function

    ''' <summary>De periode naar voor/achteren (richting = ±1) — één dag in de dag-modus (het weekend wordt overgeslagen), anders één week.</summary>
    Private Async Function StapAsync(richting As Integer) As Task
        _dag = _dag.AddDays(richting * If(_dagModus, 1, 7))
        ' Stepping back from Monday lands on Sunday and -2 gives Friday. Stepping forward from
        ' Saturday lands on Sunday and +1 gives Monday. Sunday is checked first so that this
        ' Friday result is not moved again.
        If _dagModus AndAlso _dag.DayOfWeek = DayOfWeek.Sunday Then _dag = _dag.AddDays(If(richting > 0, 1, -2))
        ' Stepping forward from Friday lands on Saturday and +2 gives Monday. Stepping back from
        ' Sunday lands on Saturday and -1 gives Friday.
        If _dagModus AndAlso _dag.DayOfWeek = DayOfWeek.Saturday Then _dag = _dag.AddDays(If(richting > 0, 2, -1))
        Await LaadAsync()
    End Function

    ''' <summary>Laadt het planbord vanaf <see cref="Van"/> (een dag of een week) en de lijst van in te plannen items,
    ''' en tekent daarna het bord en de zijlijst.</summary>
    Private Async Function LaadAsync() As Task
        _knopWeek.Classes.Set("Actief", Not _dagModus) : _knopDag.Classes.Set("Actief", _dagModus)
        _titel.Text = If(_dagModus, UrenTaal.DagTitel(_dag.ToString("dddd d MMMM yyyy", UrenTaal.Datumcultuur())),
            VertaalFuncties.VtF($"Week {ISOWeek.GetWeekOfYear(Van)} · {Van:dd/MM} – {Van.AddDays(6):dd/MM/yyyy}"))
        Try
            ' Both requests start before the await, so they run at the same time.
            Dim bordTask = _diensten.Planbord.PlanbordAsync(Van, If(_dagModus, 1, 7)), tePlannenTask = _diensten.Planbord.InTePlannenAsync(100)
            Await Task.WhenAll(bordTask, tePlannenTask)
            ' Result does not block here, because WhenAll has already completed both tasks.
            _bord = bordTask.Result : _inTePlannen = tePlannenTask.Result
            Teken()
            TekenZijlijst()
        Catch ex As Exception
            _raster.Content = Kaart.CreateTextBlock(Vt("Planning laden lukte niet: ") & ex.Message, "Muted") : Return
        End Try
        ' The mobile sync runs only after a successful load, because the Catch branch returns
        ' first.
        If Not _metTaltenixMobile Then Return
        Await TaltenixMobileAsync(_bord)
    End Function


End Class
