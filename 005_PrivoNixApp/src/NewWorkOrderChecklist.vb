Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media

''' <summary>De genummerde stappen voor een nieuwe werkbon vanuit de planning; een klare stap krijgt een vinkje.</summary>
Public Class NewWorkOrderChecklist
    ''' <summary>
    ''' Panel must be set before AddStep, which appends each step to its Children in call order.
    ''' </summary>
    Public Property Panel As Panel

    Public Sub AddStep(nummer As Integer, tekst As String, klaar As Boolean)
        Dim stap As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8, .Margin = New Thickness(0, 0, 18, 4)}
        ' A 22×22 border with corner radius 11 draws as a circle. A finished step turns green and
        ' shows a check mark instead of its number.
        Dim bol As New Border With {.Width = 22, .Height = 22, .CornerRadius = New CornerRadius(11),
                                    .Background = Thema.Borstel(If(klaar, "#81C019", "#0A72C2")),
                                    .Child = New TextBlock With {.Text = If(klaar, "✓", nummer.ToString()), .Foreground = Brushes.White,
                                                                .FontWeight = FontWeight.SemiBold, .FontSize = 12,
                                                                .HorizontalAlignment = HorizontalAlignment.Center, .VerticalAlignment = VerticalAlignment.Center}}
        stap.Children.Add(bol)
        ' Once the step is finished, its text is greyed to #5F6773; otherwise it keeps the dark
        ' text colour #1F2933.
        stap.Children.Add(New TextBlock With {.Text = tekst, .VerticalAlignment = VerticalAlignment.Center,
                                              .Foreground = Thema.Borstel(If(klaar, "#5F6773", "#1F2933"))})
        Panel.Children.Add(stap)
    End Sub
End Class
