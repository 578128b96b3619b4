Imports Avalonia.Controls

Partial Public Class MainWindow

    ''' <summary>Het uitklappaneel met de favorieten onder de ★-knop.</summary>
    Friend NotInheritable Class FavoritesFlyoutState
        Public Flyout As Flyout

        Friend Sub HideFlyout()
            Flyout?.Hide()
        End Sub
    End Class

End Class
