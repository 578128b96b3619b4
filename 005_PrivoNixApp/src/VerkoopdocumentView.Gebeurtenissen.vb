' Routes the sales document view's button, key and load events to its asynchronous methods by
' awaiting each one inside an Async Sub handler, and supplies the client search used for relation
' number lookup.
Imports System.Net.Mail
Imports System.Threading
Imports System.Threading.Tasks
Imports Avalonia.Controls
Imports Avalonia.Controls.ApplicationLifetimes
Imports Avalonia.Controls.Primitives
Imports Avalonia.Controls.Shapes
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Styling
Imports PrivoNix.Afdrukken
Imports PrivoNix.Contract
Imports PrivoNix.Data
Imports PrivoNix.Relaties
Imports Velopack

Partial Public Class VerkoopdocumentView
    Inherits UserControl
    Implements IHerkenbaar

    Private Async Sub OnSelectieAanpassen(s As Object, e As RoutedEventArgs)
        Await Me.SelectieAanpassenAsync()

    End Sub

    Private Async Sub OnVersturen(s As Object, e As RoutedEventArgs)
        Await Me.VersturenAsync()
    End Sub

    Private Async Sub OnLatenTekenen(s As Object, e As RoutedEventArgs)
        Await Me.LatenTekenenAsync
    End Sub

    Private Async Sub OnBestandenTonen(s As Object, e As RoutedEventArgs)

        ' Without a loaded work order, or with an empty number, there is no folder to show, so
        ' nothing opens.
        If _bon Is Nothing OrElse _bon.Nummer = "" Then Return
        ' The panel shows the work order folder for this number at a fixed 900 by 480 size, inside
        ' a 960-wide dialog whose only button is Sluiten.
        Dim paneel As New BestandenPaneel(_diensten, Documenten.Mapsoort.Werkbon, _bon.Nummer, Nothing) With {.Height = 480, .Width = 900}
        Await Dialoog.ToonAsync(Me, VtF($"Bestanden van werkbon {_bon.Nummer}"), paneel, 960, New String() {"Sluiten"}) : Return

    End Sub

    Private Async Sub OnKeyDown(s As Object, e As KeyEventArgs)

        If e.Key = Key.S AndAlso e.KeyModifiers.HasFlag(KeyModifiers.Control) Then
            ' Handled is set before the first await because key routing resumes as soon as the
            ' handler yields; the Ctrl+P branch below follows the same order.
            e.Handled = True
            Await BewaarAsync()
        ElseIf e.Key = Key.P AndAlso e.KeyModifiers.HasFlag(KeyModifiers.Control) Then
            e.Handled = True
            Await PdfAsync()
        End If
    End Sub

    Private Async Sub OnLineButton(s As Object, e As RoutedEventArgs)
        Await LijnKnopAsync()
    End Sub

    Private Async Sub LoadDocument()
        Await LaadAsync()
    End Sub

    Private Async Sub OnBack(s As Object, e As RoutedEventArgs)
        Await TerugAsync()
    End Sub

    Private Async Sub OnVatCheck(s As Object, e As RoutedEventArgs)
        Await Me.BtwNakijkenAsync(False, True)
    End Sub

    Private Async Function ZoekRelatieNummer(query As String, cancellationToken As CancellationToken) As Task(Of IList)
        ' The search covers client relations only, returns at most 30 results, and passes the
        ' caller's token through for cancellation.
        Return (Await _diensten.Relaties.ZoekAsync(query, RelatieFilter.Klant, False, 30, cancellationToken))
    End Function

End Class
