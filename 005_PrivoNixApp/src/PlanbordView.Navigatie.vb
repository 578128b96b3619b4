' Reloads the board each time the view is attached to the visual tree after its first showing,
' using a flag so the initial attach triggers no reload.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.ApplicationLifetimes
Imports Avalonia.Controls.Primitives
Imports Avalonia.Data
Imports Avalonia.Data.Converters
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports Avalonia.VisualTree
Imports PrivoNix.Afdrukken
Imports PrivoNix.Contract
Imports PrivoNix.Data
Imports PrivoNix.Onderhoud
Imports PrivoNix.Settings
Imports PrivoNix.Uren

Partial Public Class PlanbordView
    Inherits UserControl

#Region "Velden"

    ' Is de view al eerder getoond?

#End Region

#Region "Navigatie"

    ' Bij het opnieuw tonen wordt het bord herladen.
    Protected Overrides Sub OnAttachedToVisualTree(e As VisualTreeAttachmentEventArgs)

        ' The base implementation runs first, so normal attachment handling completes before any
        ' reload is queued.
        MyBase.OnAttachedToVisualTree(e)

        If Me._alGetoond Then
            ' Post defers LaadAsync to a later UI-thread turn, so attaching is not held up while
            ' the board reloads.
            Dispatcher.UIThread.Post(Async Sub() Await Me.LaadAsync())
        End If

        ' Set after the check, so only the first attach skips the reload and every later attach
        ' triggers one.
        Me._alGetoond = True

    End Sub


#End Region

End Class
