' An Avalonia control for managing scheduled data exports (`GeplandeExport`) and viewing their run
' log. The constructor builds the page: a header with a "new" button, the export grid, a row of
' action buttons with the status text `_staat`, a note about server scheduling, and the log grid.
' It then posts the first `LaadAsync` to the UI thread. `LaadAsync` reloads the exports, wraps
' them in `ExportRij` rows, restores the previous selection and refreshes the log. Each action
' except "new" first needs a selected row via `KiesEerstAsync`, then hands the work to
' `ExportDialoog`, `WeergaveExport` or `_diensten.Exports`, and reloads afterwards.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Lijsten

Public Class DatapushView
    Inherits UserControl

    ''' <summary>
    ''' Gives access to `Exports`, used here for listing, saving and reading the log.
    ''' </summary>
    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Single selection, because `Gekozen` reads only `SelectedItem` and every action works on that
    ''' one export.
    ''' </summary>
    Private ReadOnly _lijst As New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True,
                                                  .SelectionMode = DataGridSelectionMode.Single, .MinHeight = 160}
    Private ReadOnly _log As New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True,
                                                .MinHeight = 160}
    ''' <summary>
    ''' Shared status line: the actions write progress and error text here, and `LaadAsync` replaces
    ''' it with the empty-list hint or an empty string.
    ''' </summary>
    Private ReadOnly _staat As TextBlock = Kaart.CreateTextBlock("", "Muted")
    ''' <summary>
    ''' The most recently loaded exports; `LaadAsync` replaces the whole list on each call.
    ''' </summary>
    Private _exports As New List(Of GeplandeExport)

    Public Sub New(ByVal diensten As Diensten)
        _diensten = diensten
        Dim koptekst As New StackPanel With {.Spacing = 4}
        koptekst.Children.Add(Kaart.CreateTextBlock("Datapush", "PageTitle"))
        Dim deel As TextBlock = Kaart.CreateTextBlock("Gegevens op vaste tijden klaarzetten in een map of share: in Excel, CSV, JSON, NDJSON of Markdown, met een manifest, en als je wil enkel wat wijzigde sinds de vorige keer. Voor Power BI, de boekhouder, een AWS-koppeling of een andere tool. Ook de exports die vanuit Mijn weergave gemaakt werden, staan hier.", "PageSubtitle")
        deel.TextWrapping = TextWrapping.Wrap
        koptekst.Children.Add(deel)
        Dim nieuw As New Button With {.Content = "+  Nieuwe datapush", .VerticalAlignment = VerticalAlignment.Top}
        nieuw.Classes.Add("Primary")
        AddHandler nieuw.Click, AddressOf NieuweDatapushAsync
        Dim balk As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto"), .Margin = New Thickness(0, 0, 0, 12)}
        balk.Children.Add(koptekst)
        Grid.SetColumn(nieuw, 1)
        balk.Children.Add(nieuw)

        _lijst.Columns.Add(Kolom.Lang("Naam", "Naam", 200, Nothing, 2, True))
        _lijst.Columns.Add(Kolom.Tekst("Bron", "Bron", 170, 0, Nothing))
        _lijst.Columns.Add(Kolom.Tekst("Formaat", "Formaat", 150, 0, Nothing))
        _lijst.Columns.Add(Kolom.Tekst("Wanneer", "Wanneer", 170, 0, Nothing))
        _lijst.Columns.Add(Kolom.Tekst("Laatst", "Laatste", 140, 0, "dd/MM/yyyy HH:mm"))
        _lijst.Columns.Add(Kolom.Lang("Toestand", "Toestand", 160, Nothing, 2, True))
        _lijst.Columns.Add(Kolom.Tekst("Volgende", "Volgende", 140, 0, "dd/MM/yyyy HH:mm"))
        _lijst.Columns.Add(Kolom.Lang("Map", "Map", 200, Nothing, 2, True))
        ' Double-tapping a row does the same as the "Wijzigen…" button.
        AddHandler _lijst.DoubleTapped, Async Sub(s, e) Await WijzigAsync()
        ' Changing the selection reloads the log filtered to the newly selected export.
        AddHandler _lijst.SelectionChanged, Async Sub(s, e) Await LaadLogAsync()

        Dim knoppen As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8, .Margin = New Thickness(0, 8, 0, 0)}
        ' Pairs each caption with its action; the `CType` to `Func(Of Task)` gives `AddressOf` a
        ' delegate type so both items fit in one tuple array.
        For Each c In {("Wijzigen…", CType(AddressOf WijzigAsync, Func(Of Task))),
                       ("Proef", CType(AddressOf ProefAsync, Func(Of Task))),
                       ("Nu uitvoeren", CType(AddressOf NuAsync, Func(Of Task))),
                       ("Aan / uit", CType(AddressOf AanUitAsync, Func(Of Task))),
                       ("Vernieuwen", CType(AddressOf LaadAsync, Func(Of Task)))}
            Dim knop As New Button With {.Content = c.Item1}
            knop.Classes.Add("Secondary")
            Dim command As Func(Of Task) = c.Item2
            ' Each button runs its own command and awaits it inside an async event handler.
            AddHandler knop.Click, Async Sub(s, e) Await command.Invoke()
            knoppen.Children.Add(knop)
        Next
        knoppen.Children.Add(_staat)
        _staat.VerticalAlignment = VerticalAlignment.Center
        _staat.Margin = New Thickness(8, 0, 0, 0)

        ' The log grid binds to the records returned by `LogboekAsync`; each first argument is the
        ' header and the second the bound property.
        _log.Columns.Add(Kolom.Tekst("Wanneer", "Start", 140, 0, "dd/MM/yyyy HH:mm:ss"))
        _log.Columns.Add(Kolom.Lang("Datapush", "Naam", 180, Nothing, 1, True))
        _log.Columns.Add(Kolom.Tekst("Records", "Records", 90, 0, Nothing))
        _log.Columns.Add(Kolom.Tekst("Weg", "Verwijderd", 70, 0, Nothing))
        _log.Columns.Add(Kolom.Tekst("ms", "DuurMs", 70, 0, Nothing))
        _log.Columns.Add(Kolom.Lang("Fout", "Fout", 200, Nothing, 2, True))
        _log.Columns.Add(Kolom.Lang("Bestand", "Bestand", 240, Nothing, 2, True))
        _log.Columns.Add(Kolom.Tekst("Pc", "Pc", 120, 0, Nothing))
        _log.Columns.Add(Kolom.Tekst("Proef", "ProefTekst", 60, 0, Nothing))

        Dim buiten As TextBlock = Kaart.CreateTextBlock("Op de server, ook zonder dat iemand de ERP open heeft: een taak in Windows Taakplanner die elke 5 minuten ‘PrivoNix.exe --automatisaties’ start (met --server en --db voor een ander bedrijf). De datapush loopt dan op het ingestelde uur; de map moet vanaf die server bereikbaar zijn.", "Muted")
        buiten.TextWrapping = TextWrapping.Wrap
        buiten.Margin = New Thickness(0, 8, 0, 0)
        Dim inhoud As New StackPanel With {.Spacing = 6}
        inhoud.Children.Add(balk)
        inhoud.Children.Add(Kaart.CreateTextBlock("Datapushes", "SectionTitle"))
        inhoud.Children.Add(_lijst)
        inhoud.Children.Add(knoppen)
        inhoud.Children.Add(buiten)
        inhoud.Children.Add(Kaart.CreateTextBlock("Logboek (van de gekozen datapush, of van alle)", "SectionTitle"))
        inhoud.Children.Add(_log)
        Dim rol As New ScrollViewer()
        rol.Content = inhoud
        Content = rol
        ' Posting defers the first load until after the constructor has finished building the
        ' layout, so the grids exist when `LaadAsync` fills them.
        Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

    ''' <summary>
    ''' A view row around one `GeplandeExport` that turns its raw fields into the display values
    ''' bound by the `_lijst` columns; each property is computed on read.
    ''' </summary>
    Private Class ExportRij
        Public Property Export As GeplandeExport
        Public ReadOnly Property Naam As String
            Get
                Return Export.Naam
            End Get
        End Property
        Public ReadOnly Property Bron As String
            Get
                ' Finds the screen tuple whose `Item1` equals `Export.Scherm` and translates its
                ' `Item2`; when that result is `Nothing`, `If` falls back to the raw `Scherm`
                ' value.
                Return If(VertaalFuncties.Vt((WeergaveExport.Schermen.FirstOrDefault(Function(x) x.Item1 = Export.Scherm)).Item2), Export.Scherm)
            End Get
        End Property
        Public ReadOnly Property Formaat As String
            Get
                ' For example, format "csv" with `Incrementeel` set displays as "CSV" followed by
                ' the translated " · wijzigingen" suffix.
                Return Export.Formaat.ToUpperInvariant() & If(Export.Incrementeel, VertaalFuncties.Vt(" · wijzigingen"), "")
            End Get
        End Property
        Public ReadOnly Property Wanneer As String
            Get
                ' An inactive export shows "uit" instead of its schedule; `Volgende` is likewise
                ' blanked for inactive exports.
                Return If(Export.Actief, Export.Wanneer, "uit")
            End Get
        End Property
        Public ReadOnly Property Map As String
            Get
                Return Export.Map
            End Get
        End Property
        Public ReadOnly Property Laatste As Date?
            Get
                Return Export.Laatste
            End Get
        End Property
        Public ReadOnly Property Toestand As String
            Get
                ' Three states: never run when there is no `Laatste`; failed with the message when
                ' `LaatsteFout` is non-empty; otherwise OK.
                If Not Export.Laatste.HasValue Then Return VertaalFuncties.Vt("nog niet gelopen")
                Return If(Export.LaatsteFout <> "", VertaalFuncties.Vt("mislukt: ") & Export.LaatsteFout, VertaalFuncties.Vt("in orde"))
            End Get
        End Property
        Public ReadOnly Property Volgende As Date?
            Get
                Return If(Export.Actief, Export.Volgende, CType(Nothing, Date?))
            End Get
        End Property
    End Class

    ''' <summary>
    ''' `Nothing` when no row is selected; `TryCast` combined with `?.` avoids an exception in that
    ''' case.
    ''' </summary>
    Private ReadOnly Property Gekozen As GeplandeExport
        Get
            Return TryCast(_lijst.SelectedItem, ExportRij)?.Export
        End Get
    End Property

    Private Async Function LaadLogAsync() As Task
        Try
            ' An `Id` of 0 (no selection) requests the log of all exports, matching the section
            ' heading; at most 200 entries are asked for.
            _log.ItemsSource = Await _diensten.Exports.LogboekAsync(If(Gekozen?.Id, 0), 200)
        Catch ex As Exception
            _staat.Text = VertaalFuncties.Vt("Logboek lezen lukte niet: ") & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Guard used by every action that needs a selection: it shows a dialog and returns `False`
    ''' when nothing is chosen.
    ''' </summary>
    Private Async Function KiesEerstAsync() As Task(Of Boolean)
        If Gekozen IsNot Nothing Then Return True
        Await Dialoog.VraagAsync(Me, "Datapush", "Kies eerst een datapush in de lijst.", "OK")
        Return False
    End Function

    Private Async Sub NieuweDatapushAsync(sender As Object, e As RoutedEventArgs)
        ' Opens the editor on a new export prefilled with an NDJSON export of the `Facturen`
        ' screen; the list reloads only when the dialog reports `True`.
        If Await ExportDialoog.BewerkAsync(Me, _diensten, New GeplandeExport With {.Naam = "Facturen voor AWS", .Scherm = "Facturen", .Formaat = "ndjson"}, Nothing, "") Then Await LaadAsync()
    End Sub

    Private Async Function WijzigAsync() As Task
        If Not Await KiesEerstAsync() Then Return
        ' Passes the selected export object itself to the editor, then reloads only when the
        ' dialog reports a change.
        If Await ExportDialoog.BewerkAsync(Me, _diensten, Gekozen, Nothing, "") Then Await LaadAsync()
    End Function

    Private Async Function ProefAsync() As Task
        If Not Await KiesEerstAsync() Then Return
        _staat.Text = "Proef…"
        ' The result tuple holds the created file info in `Item1` (`Pad`, `Samenvatting`) and an
        ' error text in `Item2`; an empty `Item2` means success.
        Dim uitkomst = Await WeergaveExport.ProefAsync(_diensten, Gekozen)
        _staat.Text = ""
        If uitkomst.Item2 <> "" Then
            Await Dialoog.VraagAsync(Me, "Proef", VertaalFuncties.Vt("De proef lukte niet: ") & uitkomst.Item2, "OK")
        Else
            Dim keuze = Await Dialoog.VraagAsync(Me, "Proef", VertaalFuncties.VtF($"Gemaakt in een tijdelijke map ({uitkomst.Item1.Samenvatting}): {uitkomst.Item1.Pad}. Er werd niets aan de planning of de vergelijking gewijzigd."), "OK", "Map openen")
            ' The choice index counts the buttons from 0, so 1 is "Map openen"; the folder of the
            ' test file is opened through the shell, and any failure there is ignored.
            If keuze = 1 Then
                Try
                    Process.Start(New ProcessStartInfo(System.IO.Path.GetDirectoryName(uitkomst.Item1.Pad)) With {.UseShellExecute = True})
                Catch
                End Try
            End If
        End If
        ' Only the log is refreshed; according to the message shown, a test run leaves the
        ' planning and comparison untouched.
        Await LaadLogAsync()
    End Function

    Private Async Function NuAsync() As Task
        If Not Await KiesEerstAsync() Then Return
        _staat.Text = "Bezig…"
        Dim uitkomst = Await WeergaveExport.VoerUitAsync(_diensten, Gekozen)
        ' Shows either the error text or the created path with its summary, then `LaadAsync`
        ' refreshes the last-run, state and next-run columns.
        _staat.Text = If(uitkomst.Item2 <> "", VertaalFuncties.Vt("Mislukt: ") & uitkomst.Item2, VertaalFuncties.VtF($"Gemaakt: {uitkomst.Item1.Pad} ({uitkomst.Item1.Samenvatting})."))
        Await LaadAsync()
    End Function

    Private Async Function AanUitAsync() As Task
        If Not Await KiesEerstAsync() Then Return
        Dim rij = Gekozen
        ' The flag is flipped on the same object the selected row wraps, so if saving fails it is
        ' flipped back to keep that object equal to what is stored.
        rij.Actief = Not rij.Actief
        Try
            Await _diensten.Exports.BewaarAsync(rij)
        Catch ex As Exception
            rij.Actief = Not rij.Actief
            _staat.Text = VertaalFuncties.Vt("Bewaren lukte niet: ") & ex.Message
            Return
        End Try
        Await LaadAsync()
    End Function

    Private Async Function LaadAsync() As Task
        Try
            Dim rijen As List(Of ExportRij)
            ' The selected `Id` is read before `ItemsSource` is replaced, because the new rows are
            ' new objects; the selection is restored by `Id` and ends up `Nothing` if that export
            ' no longer exists.
            Dim exportId = If(Gekozen?.Id, 0)
            _exports = Await _diensten.Exports.LijstAsync("")
            ' Rows are sorted by name, whatever order `LijstAsync` returns.
            rijen = _exports.OrderBy(Function(x) x.Naam).Select(Function(x) New ExportRij With {.Export = x}).ToList()
            _lijst.ItemsSource = rijen
            _lijst.SelectedItem = rijen.FirstOrDefault(Function(r) r.Export.Id = exportId)
            _staat.Text = If(rijen.Count = 0, "Nog geen datapush. Klik op + Nieuwe datapush.", "")
            ' Runs after the selection is restored, so the log matches the restored export (or
            ' shows all exports when none is selected).
            Await LaadLogAsync()
        Catch ex As Exception
            _staat.Text = VertaalFuncties.Vt("Laden lukte niet: ") & ex.Message
        End Try
    End Function

End Class
