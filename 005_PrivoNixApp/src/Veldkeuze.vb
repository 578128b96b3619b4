Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout

''' <summary>
''' Een tekstvak met een knop "@" ernaast: die toont de velden die in de tekst ingevuld worden
''' (@NAME, @datum, …) en zet het gekozen veld op de plaats van de cursor.
''' </summary>
Public NotInheritable Class Veldkeuze

    Private Sub New()
    End Sub

    Public Shared Function Met(vak As TextBox, velden As IEnumerable(Of (Veld As String, Omschrijving As String))) As Control
        Return Met(vak, Function() velden)
    End Function

    ''' <param name="velden">Wordt bij elke klik gelezen, zodat de lijst de huidige keuze volgt.</param>
    Public Shared Function Met(vak As TextBox, velden As Func(Of IEnumerable(Of (Veld As String, Omschrijving As String)))) As Control
        Dim knop As New Button With {.Content = "@", .VerticalAlignment = VerticalAlignment.Top, .Margin = New Thickness(6, 0, 0, 0)}
        knop.Classes.Add("Ghost")
        ToolTip.SetTip(knop, "Een veld invoegen dat bij het versturen ingevuld wordt")
        Dim lijst As New StackPanel With {.Spacing = 2}
        Dim uitklap As New Flyout With {.Content = New ScrollViewer With {.Content = lijst, .MaxHeight = 420}}
        knop.Flyout = uitklap
        AddHandler uitklap.Opening,
            Sub(s, e)
                lijst.Children.Clear()
                For Each v In velden()
                    Dim veld = v.Veld
                    Dim item As New Button With {.Content = veld & "  –  " & v.Omschrijving, .HorizontalAlignment = HorizontalAlignment.Stretch}
                    item.Classes.Add("Ghost")
                    AddHandler item.Click,
                        Sub(s2, e2)
                            Dim tekst = If(vak.Text, "")
                            Dim plaats = Math.Min(Math.Max(0, vak.CaretIndex), tekst.Length)
                            vak.Text = tekst.Insert(plaats, veld)
                            vak.CaretIndex = plaats + veld.Length
                            uitklap.Hide()
                            vak.Focus()
                        End Sub
                    lijst.Children.Add(item)
                Next
            End Sub
        Dim rij As New DockPanel
        DockPanel.SetDock(knop, Dock.Right)
        rij.Children.Add(knop)
        rij.Children.Add(vak)
        Return rij
    End Function

End Class
