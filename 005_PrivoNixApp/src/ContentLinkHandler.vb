Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Interactivity

Partial Public Class MainWindow

    ''' <summary>
    ''' De knop Handleiding in de bovenbalk: zichtbaar zolang het getoonde scherm een sectie in de
    ''' handleiding heeft (Hulp.Voor); de knop of F1 opent die sectie.
    ''' </summary>
    Friend NotInheritable Class ContentLinkHandler
        Public Owner As MainWindow
        Public LinkButton As Button
        Public ContentHost As ContentControl

        ''' <summary>
        ''' Copies the three references from another handler. With Nothing, all three stay Nothing
        ''' and must be set before any handler runs, because the handlers dereference LinkButton and
        ''' ContentHost.
        ''' </summary>
        Public Sub New(other As ContentLinkHandler)
            If other IsNot Nothing Then
                Owner = other.Owner
                LinkButton = other.LinkButton
                ContentHost = other.ContentHost
            End If
        End Sub

        Friend Sub OnPropertyChanged(s As Object, e As AvaloniaPropertyChangedEventArgs)
            ' Only a change of the shown content matters: the button is visible exactly when
            ' Hulp.Voor finds a manual section for the new content.
            If e.Property Is ContentControl.ContentProperty Then
                LinkButton.IsVisible = Hulp.Voor(e.NewValue).HasValue
            End If
        End Sub

        Friend Sub OnLinkClick(s As Object, e As RoutedEventArgs)
            OpenHandleiding()
        End Sub

        Friend Sub OnKeyDown(s As Object, e As KeyEventArgs)
            ' F1 acts only without modifier keys and only while the button is visible, so it never
            ' opens a missing section.
            If e.Key = Key.F1 AndAlso e.KeyModifiers = KeyModifiers.None AndAlso LinkButton.IsVisible Then
                e.Handled = True
                OpenHandleiding()
            End If
        End Sub

        Private Sub OpenHandleiding()
            ' The section is looked up again from the current content at click time; with no
            ' section, nothing opens.
            Dim kaart = Hulp.Voor(ContentHost.Content)
            If kaart.HasValue Then Hulp.Open(Owner, kaart.Value.handleiding, kaart.Value.titel)
        End Sub
    End Class

End Class
