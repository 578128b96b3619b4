' Shows a status strip for long tasks. Start shows a blue bar with a step counter, and Bezig
' advances it and estimates the remaining time from a stopwatch. Klaar and Fout stop the clock and
' turn the strip green or red with text only, and Verberg hides it. Bezig depends on the total and
' stopwatch set by Start, so Start must come first.
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media

Public Class Voortgangsbalk
    Inherits Border

    Public Sub New()
        _titel.FontSize = 15.0
        _titel.FontWeight = FontWeight.SemiBold
        _titel.TextWrapping = TextWrapping.Wrap
        _detail.FontSize = 13.0
        _detail.TextWrapping = TextWrapping.Wrap

        _teller.FontSize = 15.0
        _teller.FontWeight = FontWeight.SemiBold
        _teller.VerticalAlignment = VerticalAlignment.Top
        _balk.Height = 10.0
        _balk.Minimum = 0.0
        _balk.Margin = New Avalonia.Thickness(0, 8, 0, 0)

        ' Starts hidden and borderless. Kleur adds the 4-pixel left stripe once a state is shown.
        CornerRadius = New Avalonia.CornerRadius(8.0)
        BorderThickness = New Avalonia.Thickness(0, 0, 0, 0)
        Padding = New Avalonia.Thickness(16, 12)
        Margin = New Avalonia.Thickness(0, 0, 0, 10)
        IsVisible = False

        Dim kop = New DockPanel()
        ' The counter is docked right and added first, so the title fills the remaining width and
        ' wraps beside it.
        DockPanel.SetDock(_teller, Dock.Right)
        kop.Children.Add(_teller)
        kop.Children.Add(_titel)
        Dim doos = New StackPanel() With {.Spacing = 2.0}
        doos.Children.Add(kop)
        doos.Children.Add(_detail)
        doos.Children.Add(_balk)
        Child = doos
    End Sub

    Private Sub Kleur(achter As String, rand As String, tekst As String)
        Background = Thema.Borstel(achter)
        BorderBrush = Thema.Borstel(rand)
        BorderThickness = New Avalonia.Thickness(4, 0, 0, 0)
        Dim t = Thema.Borstel(tekst)
        _titel.Foreground = t
        _teller.Foreground = t
        _detail.Foreground = t
        _balk.Foreground = Thema.Borstel(rand)
    End Sub

    ' Begint een lange taak van `totaal` stappen.
    Public Sub Start(wat As String, totaal As Integer)
        _wat = wat
        ' At least 1, so the bar's Maximum stays positive. The counter text still shows the total
        ' as passed in.
        _totaal = Math.Max(1, totaal)
        _klok.Restart()
        Kleur("#EAF2FB", "#2B6CB0", "#1A365D")
        _balk.IsVisible = True
        _balk.Maximum = _totaal
        _balk.Value = 0
        _titel.Text = Vt(wat) & "…"
        _teller.Text = $"0 / {totaal}"
        _detail.Text = "Even geduld."
        _detail.IsVisible = True
        IsVisible = True
    End Sub

    ' Werkt de stand bij: `gedaan` stappen klaar, nu bezig met `wie`, met een schatting van de resterende tijd.
    Public Sub Bezig(gedaan As Integer, wie As String, stap As String)
        _balk.Value = gedaan
        ' Shows the step in progress, one-based: with 3 steps done of 10 the counter reads 4 / 10.
        _teller.Text = $"{gedaan + 1} / {_totaal}"
        _titel.Text = VtF($"{Vt(_wat)}: {wie}")
        Dim ramen = ""

        ' Skipping zero avoids dividing by zero.
        If gedaan > 0 Then
            ' Average seconds per finished step times the steps left: 20 s for 4 of 10 steps gives
            ' 5 × 6 = 30 s. Under a minute this is rounded up to a multiple of 5 (31 s shows 35 s,
            ' with 1 s as the floor). Longer estimates are rounded up to whole minutes (61 s shows
            ' 2 min).
            Dim nog = _klok.Elapsed.TotalSeconds / gedaan * (_totaal - gedaan)

            If nog < 60 Then
                ramen = VtF($" · nog ongeveer {Math.Max(1, CInt(Math.Ceiling(nog / 5.0) * 5))} s")
            Else
                ramen = VtF($" · nog ongeveer {Math.Ceiling(nog / 60.0)} min")
            End If
        End If

        _detail.Text = VtF($"{Vt(stap)}{ramen} · bezig sinds {_klok.Elapsed.TotalSeconds:0} s")
    End Sub

    Public Sub Klaar(titel As String, Optional detail As String = "")
        Kleur("#E8F5EC", "#2F855A", "#1C4532")
        Toon(titel, detail)
    End Sub

    Public Sub Fout(titel As String, Optional detail As String = "")
        Kleur("#FDECEC", "#C53030", "#63171B")
        Toon(titel, detail)
    End Sub

    Private Sub Toon(titel As String, detail As String)
        _klok.Stop()
        ' The bar and counter are cleared, and an empty detail hides the detail line.
        _balk.IsVisible = False
        _teller.Text = ""
        _titel.Text = titel
        _detail.Text = detail
        _detail.IsVisible = detail <> ""
        IsVisible = True
    End Sub

    Public Sub Verberg()
        IsVisible = False
        ' Brings back the detail line that Toon may have hidden.
        _detail.IsVisible = True
    End Sub

    Private ReadOnly _titel As New TextBlock()
    Private ReadOnly _detail As New TextBlock()
    Private ReadOnly _teller As New TextBlock()
    Private ReadOnly _balk As New ProgressBar()
    Private ReadOnly _klok As New Stopwatch()
    Private _wat As String = ""
    Private _totaal As Integer
End Class
