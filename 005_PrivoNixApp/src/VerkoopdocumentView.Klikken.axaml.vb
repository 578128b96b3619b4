Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Media
Imports PrivoNix.Contract
Imports PrivoNix.Data
Imports SkiaSharp

Partial Public Class VerkoopdocumentView
    Inherits UserControl

    ''' <summary>
    ''' Async Sub is required for an event handler, so the caller cannot await it; an exception
    ''' escaping an awaited call surfaces on the UI synchronization context.
    ''' </summary>
    Private Async Sub Terug(s As Object, e As RoutedEventArgs)
        ' Each click or back event is forwarded to an asynchronous method of this view and awaited
        ' inside an Async Sub, so the sender and event arguments are ignored and nothing is
        ' returned to the raiser.
        Await TerugAsync()
    End Sub

    Private Async Sub OnSaveClicked(s As Object, e As RoutedEventArgs)
        Await BewaarAsync()
    End Sub

    Private Async Sub OnProjectClicked(s As Object, e As RoutedEventArgs)
        Await ProjectAsync()
    End Sub

    Private Async Sub OnPdfClicked(s As Object, e As RoutedEventArgs)
        Await PdfAsync()
    End Sub

    Private Async Sub OnActionClicked(s As Object, e As RoutedEventArgs)
        ' ActieAsync gets False here, while the override handler passes True, which is the only
        ' difference between the two action buttons.
        Await ActieAsync(False)
    End Sub

    Private Async Sub OnActionOverrideClicked(s As Object, e As RoutedEventArgs)
        Await ActieAsync(True)
    End Sub

    Private Async Sub OnChooseActionClicked(s As Object, e As RoutedEventArgs)
        ' This handler and the alternate choose-action handler both call KeuzeActieAsync with no
        ' arguments, so the two buttons behave the same.
        Await KeuzeActieAsync()
    End Sub

    Private Async Sub OnAdjustSelectionClicked(s As Object, e As RoutedEventArgs)
        Await SelectieAanpassenAsync()
    End Sub

    Private Async Sub OnChooseActionAltClicked(s As Object, e As RoutedEventArgs)
        Await KeuzeActieAsync()
    End Sub

    Private Async Sub OnCopySelectedClicked(s As Object, e As RoutedEventArgs)
        ' The copy and delete handlers pass nothing to their async methods.
        Await KopieerGekozenAsync()
    End Sub

    Private Async Sub OnDeleteSelectedClicked(s As Object, e As RoutedEventArgs)
        Await VerwijderGekozenAsync()
    End Sub

End Class
