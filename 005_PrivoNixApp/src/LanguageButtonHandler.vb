Imports Avalonia.Interactivity

Partial Public Class MainWindow

    ''' <summary>Een taalknop in de bovenbalk (1 Nederlands, 2 Frans).</summary>
    Friend NotInheritable Class LanguageButtonHandler
        Public Host As ContentLinkHandler
        Public LanguageIndex As Integer

        ''' <summary>
        ''' Copies the host and index from another handler; Nothing leaves Host unset, and OnClick
        ''' then needs it filled in first.
        ''' </summary>
        Public Sub New(other As LanguageButtonHandler)
            If other IsNot Nothing Then
                Host = other.Host
                LanguageIndex = other.LanguageIndex
            End If
        End Sub

        ''' <summary>
        ''' Passes the stored index unchanged to KiesTaal on the host's Owner, so Host and
        ''' Host.Owner must be set.
        ''' </summary>
        Friend Sub OnClick(s As Object, e As RoutedEventArgs)
            Host.Owner.KiesTaal(LanguageIndex)
        End Sub
    End Class

End Class
