' Reacts to a selection change by refilling the group filter when the definition uses groups, then
' calling Herstart.
Imports System.Net.Http
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Interactivity
Imports Avalonia.Media
Imports Avalonia.Platform
Imports Avalonia.Threading
Imports PrivoNix.Relaties
Imports PrivoNix.Contract
Imports PrivoNix.Beheer
Imports PrivoNix.Etiketten
Imports System.Text.Json
Imports PrivoNix.Data
Imports Velopack

Partial Public Class BeheerPaneel
    Inherits UserControl

    ' ── Groepfilter ──

    Private Async Sub OnSelectionChangedAsync(s As Object, e As SelectionChangedEventArgs)
        ' Without MetGroep, the filter is left as is.
        If _definitie.MetGroep Then
            Await VulGroepfilterAsync()
        End If
        ' This runs only after the awaited refill finishes, so Herstart sees the updated group
        ' filter.
        Herstart()
    End Sub

End Class
