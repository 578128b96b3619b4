Imports Avalonia.Controls
Imports Avalonia.Threading

Partial Public Class MainWindow

    ''' <summary>
    ''' Opent de verbindingen met de database al op de achtergrond, zodat het eerste scherm niet
    ''' wacht, en houdt de vooruitknop bij met de navigatiegeschiedenis.
    ''' </summary>
    Friend NotInheritable Class DatabaseWarmup
        Public Owner As MainWindow
        Public Database As Data.TaltenixDatabase
        Public History As Navigatiegeschiedenis

        Friend Function WarmUpDatabaseAsync() As Task
            Return Database.OpwarmenAsync()
        End Function

        Friend Sub OnNavigationChanged(s As Object, e As EventArgs)
            Dispatcher.UIThread.Post(Sub() Owner.FindControl(Of Button)("BtnNavVooruit").IsEnabled = History.KanVooruit)
        End Sub
    End Class

End Class
