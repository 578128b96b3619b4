' Shows one configured dashboard board as a start-page card, hidden until it has loaded. The
' constructor queues LaadAsync on the UI thread. LaadAsync fetches the user's boards and the
' datasets, then builds a header with the board name and a button that opens the Dashboards
' module. Below the header it places one TegelView per tile in a BordRaster. It sets the content
' and makes the control visible only once all of this is built.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Threading
Imports PrivoNix.Dashboards

''' Startpaneelkaart vertoont een geconfigureerd dashboard-bord onder 'Mijn werk'.
Public Class DashboardOpStart
    Inherits UserControl

    Public Sub New(d As Diensten)
        Me.IsVisible = False
        Me.Margin = New Thickness(0, 14, 0, 0)
        ' Posting defers loading past construction; every early return leaves the control
        ' invisible.
        Dispatcher.UIThread.Post(Async Sub() Await LaadAsync(d))
    End Sub

    Private Async Function LaadAsync(d As Diensten) As Task
        Try
            If d.Gebruiker Is Nothing OrElse d.Dashboards Is Nothing Then Return
            ' Takes the first board with OpStart set and Gevolgd not set, so boards [followed
            ' start board, own start board] yield the second.
            Dim bord = (Await d.Dashboards.BordenAsync(d.Gebruiker.Id)).FirstOrDefault(Function(b) b.OpStart AndAlso Not b.Gevolgd)
            If bord Is Nothing OrElse bord.Tegels.Count = 0 Then Return

            Dim datasets = Await d.Dashboards.DatasetsAsync(DashboardHulp.IsBeheerder(d), False)
            Dim koptekst = New Grid() With {.ColumnDefinitions = New ColumnDefinitions("*,Auto")}
            koptekst.Margin = New Thickness(0, 0, 0, 8)
            koptekst.Children.Add(Kaart.CreateTextBlock(bord.Naam, "SectionTitle"))

            Dim ga = New Button() With {.Content = "Naar Dashboards"}
            ga.Classes.Add("Ghost")
            AddHandler ga.Click, Sub() d.ToonModule?.Invoke("Dashboards")
            Grid.SetColumn(ga, 1)
            koptekst.Children.Add(ga)

            Dim raster = New BordRaster()
            For Each t In bord.Tegels
                ' Every tile reads the same datasets list through this lambda.
                Dim insluit = New TegelView(d, t, Function() datasets, True)
                raster.Children.Add(insluit)
                insluit.Laad(False, False)
            Next

            Dim inhoud = New StackPanel()
            inhoud.Children.Add(koptekst)
            inhoud.Children.Add(raster)
            Me.Content = inhoud
            Me.IsVisible = True
        Catch ex As Exception
            ' After a logged failure the control keeps IsVisible False, so a partial card never
            ' shows.
            Foutvanger.Schrijf(ex, "Mijn werk: dashboard")
        End Try
    End Function
End Class
