' Exports the shown view to Excel, sets up scheduled exports of the current view, and handles
' changes to the chosen view and period. Both export paths start from the current view settings in
' _instelling and the screen key _sleutel. The selection handlers call Bewaar before reloading.
' The _vullen flag stops the period handler from reacting while the view handler sets the period
' itself.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Data
Imports Avalonia.Interactivity
Imports PrivoNix.Contract.Models
Imports PrivoNix.Data
Imports PrivoNix.Lijsten
Imports System.Text.Json

Partial Public Class EigenWeergave
    Inherits UserControl

    Private Async Function ExportInstellenAsync() As Task
        ' The null-conditional also catches the case where Diensten itself is Nothing.
        If Diensten?.Exports Is Nothing Then
            Await Dialoog.VraagAsync(Me, "Automatisch exporteren", "Exporteren kan pas na het aanmelden.", "OK")
            Return
        End If
        ' These run before _instelling is serialized below, so the spec reflects the current grid
        ' columns.
        LeesKolommenUitTabel()
        Bewaar()
        Dim bestaand As List(Of GeplandeExport) = Nothing
        Dim lijstFout = ""
        ' The message is kept and shown after the Try because Visual Basic does not allow Await
        ' inside a Catch block.
        Try
            bestaand = Await Diensten.Exports.LijstAsync(_sleutel)
        Catch ex As Exception
            lijstFout = ex.Message
        End Try
        If lijstFout <> "" Then
            Await Dialoog.VraagAsync(Me, "Automatisch exporteren", VertaalFuncties.Vt("De exports lezen lukte niet: ") & lijstFout, "OK")
            Return
        End If
        Dim gekozen As GeplandeExport = Nothing
        If bestaand.Count > 0 Then
            Dim keuze As New ComboBox() With {.HorizontalAlignment = Layout.HorizontalAlignment.Left, .SelectedIndex = 0}
            ' Index 0 is the new-export entry, so existing export i sits at index i+1. For
            ' example, picking index 2 selects bestaand(1).
            keuze.ItemsSource = (New String() {"+ Nieuwe export van deze weergave"}).
                Concat(bestaand.Select(Function(b) $"{b.Naam} ({b.Wanneer})" & If(b.Actief, "", VertaalFuncties.Vt(" – uit")))).ToList()
            keuze.SelectedIndex = 0
            Dim inhoud As New StackPanel() With {.Spacing = 8}
            Dim nota As TextBlock = Kaart.CreateTextBlock("Alle exports samen staan in Beheer › Datapush.", "Muted")
            nota.TextWrapping = Media.TextWrapping.Wrap
            inhoud.Children.Add(keuze)
            inhoud.Children.Add(nota)
            Dim antwoord = Await Dialoog.ToonAsync(Me, "Automatisch exporteren", inhoud, 560, "Annuleren", "Verder")
            ' Any answer other than 1 ends without changes.
            If antwoord <> 1 Then Return
            If keuze.SelectedIndex >= 1 Then gekozen = bestaand(keuze.SelectedIndex - 1)
        End If
        ' Still Nothing when no exports exist or the new-export entry was picked, so a fresh
        ' export is named after the view and tied to this screen.
        If gekozen Is Nothing Then
            gekozen = New GeplandeExport() With {.Naam = _instelling.Naam, .Scherm = _sleutel}
        End If
        Dim spec As String = JsonSerializer.Serialize(_instelling)
        Await ExportDialoog.BewerkAsync(Me, Diensten, gekozen, spec, _instelling.Naam)
    End Function

    Private Async Function ExcelAsync() As Task
        ' Keeps the visible columns in display order, dropping any whose GetColumnInfo index is
        ' negative.
        Dim kolommen As List(Of (WeergaveKolom, Integer, Double)) = _grid.Columns.
            Where(Function(co) co.IsVisible).
            OrderBy(Function(co) co.DisplayIndex).
            Select(Function(co) GetColumnInfo(co)).
            Where(Function(t) t.Item2 >= 0).ToList()
        ' The rows are copied into a list before the export runs on a background thread.
        Dim rijen As List(Of WeergaveTabelRij) = _getoond.ToList()
        Dim titel As String = String.Format("{0} - {1}", _sleutel, _instelling.Naam)
        Dim fout = ""
        Try
            Dim pad As String = Await Task.Run(Function() (New ExcelExport With {.Kolommen = kolommen, .Tabel = rijen, .ExportName = titel, .View = Me}).ExportToExcel())
            ' UseShellExecute lets the operating system open the file with its associated
            ' application.
            Process.Start(New ProcessStartInfo(pad) With {.UseShellExecute = True})
        Catch ex As Exception
            fout = ex.Message
        End Try
        If fout <> "" Then
            Await Dialoog.VraagAsync(Me, "Naar Excel lukte niet", fout, "Sluiten")
        End If
    End Function

    Private Async Sub OnViewSelectionChanged(s As Object, e As SelectionChangedEventArgs)
        If _vullen OrElse _keuze.SelectedIndex < 0 Then Return
        _instelling = _scherm.Weergaven(_keuze.SelectedIndex)
        Opschonen(_instelling)
        _scherm.Actief = _instelling.Naam
        Bewaar()
        ' Setting the period here would otherwise fire OnPeriodeSelectionChanged and load a second
        ' time.
        _vullen = True
        _periode.SelectedIndex = PeriodeIndex(_instelling.Periode)
        _vullen = False
        Await LaadAsync()
    End Sub

    Private Async Sub OnPeriodeSelectionChanged(s As Object, e As SelectionChangedEventArgs)
        If _vullen OrElse _periode.SelectedIndex < 0 Then Return
        ' Only the first tuple item of the chosen period entry is stored in the settings.
        _instelling.Periode = Periodes(_periode.SelectedIndex).Item1
        Bewaar()
        Await LaadAsync()
    End Sub

    Private Async Sub OnKolommenKiezenClick(s As Object, e As RoutedEventArgs)
        Await KolommenKiezenAsync()
    End Sub

    Private Async Function ReloadAsync() As Task
        _geladenPeriode = Nothing
        Await LaadAsync()
    End Function

End Class
