Imports Avalonia.Controls
Imports Avalonia.Threading

Partial Public Class MainWindow

    ''' <summary>Het rode bolletje op de chatknop met het aantal ongelezen berichten.</summary>
    Friend NotInheritable Class ChatBadgeHandler
        Public Window As MainWindow
        Public ChatButton As Button

        Friend Sub OnUnreadChanged(aantal As Integer)
            Dispatcher.UIThread.Post(
                Sub()
                    Window.FindControl(Of Border)("ChatTeller").IsVisible = aantal > 0
                    Window.FindControl(Of TextBlock)("ChatTellerTekst").Text = If(aantal > 99, "99+", aantal.ToString())
                End Sub)
        End Sub
    End Class

End Class
