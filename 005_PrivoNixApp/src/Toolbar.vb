Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports Avalonia.Layout

''' <summary>Knoppen voor de actiebalk boven een tabel.</summary>
Public NotInheritable Class Toolbar

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Een secundaire knop met de tekst, met het icoon ervoor als er een is, de klik als die er
    ''' is en de uitleg als tip.
    ''' </summary>
    Public Shared Function Knop(tekst As String, icoon As String, klik As EventHandler(Of RoutedEventArgs), uitleg As String) As Button
        Dim k As New Button With {.Content = tekst, .Margin = New Thickness(0, 0, 8, 6)}
        k.Classes.Add("Secondary")
        If icoon IsNot Nothing Then
            Dim inhoud As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 6}
            inhoud.Children.Add(Iconen.Maak(icoon, 14))
            inhoud.Children.Add(New TextBlock With {.Text = tekst})
            k.Content = inhoud
        End If
        If klik IsNot Nothing Then AddHandler k.Click, klik
        If uitleg IsNot Nothing Then ToolTip.SetTip(k, uitleg)
        Return k
    End Function

End Class
