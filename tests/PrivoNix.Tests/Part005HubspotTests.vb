Imports Avalonia.Controls
Imports Avalonia.Headless.XUnit
Imports Avalonia.Input
Imports Avalonia.Threading
Imports PrivoNix.App

''' <summary>
''' Mentioning a colleague in a HubSpot ticket note: once "@Jan" is chosen, the list does not reopen for "Jan
''' Peeters", so the next Enter keeps the finished mention.
''' </summary>
Public Class Part005HubspotTests

    <AvaloniaFact>
    Public Sub EenGekozenNaamBlijftStaanAlsEenLangereNaamErmeeBegint()
        Dim vak As New TextBox
        Dim vermelder As New Vermelden(vak, {New Collega With {.Naam = "Jan"}, New Collega With {.Naam = "Jan Peeters"}})
        Call New Window With {.Content = vermelder.Geheel}.Show()
        Dim enter = Sub() vak.RaiseEvent(New KeyEventArgs With {.RoutedEvent = InputElement.KeyDownEvent, .Key = Key.Enter})

        vak.Text = "Hoi @Jan"
        vak.CaretIndex = vak.Text.Length
        Dispatcher.UIThread.RunJobs()
        enter()
        Dispatcher.UIThread.RunJobs()
        Assert.Equal("Hoi @Jan ", vak.Text)

        enter()
        Dispatcher.UIThread.RunJobs()
        Assert.Equal("Hoi @Jan ", vak.Text)
        Assert.Equal("Jan", Assert.Single(vermelder.Gekozen).Naam)
    End Sub

End Class
