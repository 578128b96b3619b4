' Bridges KboView's click, timer-tick and startup events to async methods, awaiting each one
' because event handlers must be Subs.
Imports Avalonia.Controls
Imports Avalonia.Interactivity

Partial Public Class KboView
    Inherits UserControl

    Private Async Sub ProspectClickHandler(s As Object, e As RoutedEventArgs)
        Await ProspectToevoegenAsync()
    End Sub

    Private Async Sub TellingenTimerTick(s As Object, e As EventArgs)
        ' Stopping first makes each tick run once per timer start, so a slow reload is not
        ' re-entered by later ticks.
        _tellingenKlok.Stop()
        Await TellingenAsync()
    End Sub

    Private Async Sub LijstTimerTick(s As Object, e As EventArgs)
        ' Same one-shot pattern as the counts timer.
        _lijstKlok.Stop()
        Await LijstAsync()
    End Sub

    Private Async Sub RunStartupAsync()
        Await StartAsync()
    End Sub

    Private Async Sub ToonKeuzesClick(s As Object, e As RoutedEventArgs)
        Await ToonKeuzesAsync()
    End Sub

    Private Async Sub BewaarAlsClick(s As Object, e As RoutedEventArgs)
        Await BewaarAlsAsync()
    End Sub

End Class
