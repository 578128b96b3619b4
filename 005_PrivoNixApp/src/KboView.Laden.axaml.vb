' Loads the KBO company view in stages. StartAsync first checks whether data is loaded and shows a
' message card if not; otherwise it fills the status line, builds the NACE code tree, applies the
' selection from KeuzeAsync, and then runs the count and list queries. TellingenAsync and
' LijstAsync each stamp their call with an incremented version counter and drop results from any
' call that a newer one has overtaken. As a result, only the latest filter updates the tree counts
' or the grid.
Imports System.Threading
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports PrivoNix.Kbo
Imports PrivoNix.Data

Partial Public Class KboView
    Inherits UserControl
    Implements ILaadbaar

    '-------------------------------------------------------------------------------

    Private Async Function StartAsync() As Task
        ' Stays True while the tree and selection are being built; the Finally block resets it on
        ' every path.
        _bezigMetLaden = True
        Try
            Dim stand = Await _services.Kbo.StandAsync()
            If Not stand.Geladen Then
                ' Message priority is a reported error first, then an interrupted load, and
                ' otherwise the never-loaded text.
                _inhoud.Content = Kaart.Leeg(If(stand.Fout <> "", stand.Fout,
                    If(stand.Onderbroken, VertaalFuncties.Vt("Het laden van de KBO-gegevens werd onderbroken. Werk het af in Beheer › Bedrijfsinstellingen › Extensies › KBO Open Data met Laden afwerken."),
                    VertaalFuncties.Vt("Er zijn nog geen KBO-gegevens geladen. Laad het volledige bestand in Beheer › Bedrijfsinstellingen › Extensies › KBO Open Data."))), "gebouw")
                ' Exit Try still runs the Finally block, which sets the result again; TrySetResult
                ' makes that second call harmless.
                _klaar.TrySetResult(True)
                Exit Try
            End If
            _stand.Text = VertaalFuncties.VtF($"KBO-gegevens van {stand.Gegevensdatum:dd/MM/yyyy} (extract {stand.Extract}): {stand.Ondernemingen:N0} ondernemingen.")
            Dim naceCodes = Await _services.Kbo.NaceCodesAsync(2025, _taal)
            _nace = naceCodes.ToDictionary(Function(c) c.Code, Function(c) c.Omschrijving)
            BouwBoom(naceCodes)
            Dim gekozen = Await _services.Kbo.KeuzeAsync("")
            ZetKeuze(gekozen)
            _bezigMetLaden = False
            Await TellingenAsync()
            Await LijstAsync()
        Catch ex As Exception
            _inhoud.Content = Kaart.Leeg(VertaalFuncties.Vt("Laden lukte niet: ") & ex.Message, "gebouw")
        Finally
            _bezigMetLaden = False
            _klaar.TrySetResult(True)
        End Try
    End Function

    '-------------------------------------------------------------------------------

    Private Async Function TellingenAsync() As Task
        ' Each call gets a new version. If call 1 gets 1 and call 2 then gets 2, call 1's results
        ' are discarded because 1 <> 2.
        Dim versie = Interlocked.Increment(_versieTellingen)
        Try
            Dim f = Filter()
            ' Task.Run unwraps the async lambda's task, so the query runs off the UI thread and
            ' its result is awaited directly.
            Dim tellingen = Await Task.Run(Function() _services.Kbo.TellingenAsync(f))
            If versie <> _versieTellingen Then Return
            For Each k In _knopen.Values
                Dim n As Integer
                ' Codes missing from the result show a count of 0 instead of keeping a stale
                ' number.
                k.Aantal = If(tellingen.TryGetValue(k.Code, n), n, 0)
            Next
        Catch ex As Exception
            If versie = _versieTellingen Then _gekozenTekst.Text = VertaalFuncties.Vt("Tellen lukte niet: ") & ex.Message
        End Try
    End Function

    '-------------------------------------------------------------------------------

    Private Async Function LijstAsync() As Task
        Dim versie = Interlocked.Increment(_versieLijst)
        Dim f = Filter()
        ' No query runs without codes or a follow-up choice, but the version was already bumped,
        ' so any older query still running is ignored.
        If f.Codes.Count = 0 AndAlso f.Opvolging = "" Then
            _aantal.Text = ""
            _inhoud.Content = Kaart.Leeg(VertaalFuncties.Vt("Vink links een of meer activiteiten aan om de bedrijven te zien, of kies bij Opvolging je prospectenlijst."), "gebouw")
            Return
        End If
        _aantal.Text = VertaalFuncties.Vt("Zoeken…")
        Try
            Dim resultaat = Await Task.Run(Function() _services.Kbo.OndernemingenAsync(f))
            If versie <> _versieLijst Then Return
            For Each o In resultaat.Ondernemingen
                ' Appends the description to the code in place, separated by two spaces.
                If o.Hoofdactiviteit <> "" Then o.Hoofdactiviteit = o.Hoofdactiviteit & "  " & Omschrijving(o.Hoofdactiviteit)
            Next
            _grid.ItemsSource = resultaat.Ondernemingen
            ' CObj gives both branches of If the common type Object.
            _inhoud.Content = If(resultaat.Ondernemingen.Count = 0,
                Kaart.Leeg(VertaalFuncties.Vt("Geen bedrijven met deze activiteiten in deze periode en regio."), "gebouw"), CObj(_grid))
            Dim inTaltenix = resultaat.Ondernemingen.Where(Function(o) o.RelatieId > 0).Count
            ' With Totaal 1200 and 500 rows, the "newest shown" part is added because 1200 > 500.
            _aantal.Text = VertaalFuncties.VtF($"{resultaat.Totaal:N0} bedrijven") &
                           If(resultaat.Totaal > resultaat.Ondernemingen.Count, VertaalFuncties.VtF($" (de {resultaat.Ondernemingen.Count:N0} nieuwste getoond)"), "") &
                           If(inTaltenix > 0, VertaalFuncties.VtF($"; {inTaltenix:N0} daarvan staan al in TALTENIX."), ".")
        Catch ex As Exception
            If versie = _versieLijst Then _aantal.Text = VertaalFuncties.Vt("Zoeken lukte niet: ") & ex.Message
        End Try
    End Function

    '-------------------------------------------------------------------------------

End Class
