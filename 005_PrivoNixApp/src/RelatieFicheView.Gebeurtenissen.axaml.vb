' Event handlers that request a next number and run the follow-up, plus ToonSnel, which shows the
' quick-entry card for a new record and either runs the quick lookup with a preset VAT number or
' focuses its input.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Threading
Imports PrivoNix.Relaties

Partial Public Class RelatieFicheView
    Inherits UserControl
    Implements IHerkenbaar

    Private Async Sub OpKlantnrVraagNummer(sender As Object, e As Avalonia.Interactivity.RoutedEventArgs)
        Await VolgendNummerAsync(False)
    End Sub

    ''' <summary>
    ''' Same request as the customer-number handler, but passes True to VolgendNummerAsync.
    ''' </summary>
    Private Async Sub OpLevnrVraagNummer(sender As Object, e As Avalonia.Interactivity.RoutedEventArgs)
        Await VolgendNummerAsync(True)
    End Sub

    Private Async Sub RunOpvolging()
        Await OpvolgingAsync()
    End Sub

    Private Sub ToonSnel()
        Dim snelKaart = Me.FindControl(Of Border)("KaartSnel")
        ' Card shows only when a record is loaded, its Id is still 0, and _magBewaren is set.
        snelKaart.IsVisible = _fiche IsNot Nothing AndAlso _fiche.Id = 0 AndAlso _magBewaren
        If snelKaart.IsVisible Then
            Dim snelBtw = Me.FindControl(Of TextBox)("TxtSnelBtw")
            If _startBtw <> "" Then
                snelBtw.Text = _startBtw
                ' Clearing it means the preset value triggers SnelAsync only once; later calls
                ' take the focus branch.
                _startBtw = ""
                Dispatcher.UIThread.Post(
                 Async Sub()
                     Await SnelAsync()
                 End Sub)
            Else
                ' Background priority delays the focus until higher-priority queued UI work has
                ' run.
                Dispatcher.UIThread.Post(Sub() snelBtw.Focus(), Avalonia.Threading.DispatcherPriority.Background)
            End If
        End If
    End Sub

End Class
