Imports Avalonia.Controls
Imports Avalonia.LogicalTree

''' <summary>
''' Voert de testen en het bewaren van een instellingenscherm uit en meldt hoe het ging: de
''' uitkomst komt in de resultaatregel (TxtResultaat), een mededeling of fout in een dialoog.
''' </summary>
Public Class Donker

    Private ReadOnly _scherm As Control

    ''' <summary>The fields the last test was about.</summary>
    Private _getest As New HashSet(Of String)

    Public Sub New(scherm As Control)
        _scherm = scherm
        ' An outcome holds for the values that were tested: typing in one of those fields clears
        ' it, since it no longer tells about what is on screen.
        scherm.AddHandler(TextBox.TextChangedEvent,
            Sub(s As Object, e As TextChangedEventArgs) If _getest.Contains(TryCast(e.Source, Control)?.Name) Then Staat.Text = "")
    End Sub

    Private ReadOnly Property Staat As TextBlock
        Get
            Return _scherm.FindControl(Of TextBlock)("TxtResultaat")
        End Get
    End Property

    ''' <summary>
    ''' Test met wat op het scherm staat: p geeft van elk benoemd tekstvak de tekst en van elk
    ''' vinkvak "True" of "False". Geen uitzondering betekent dat de test gelukt is.
    ''' </summary>
    Public Async Function TestNaarState(velden As HashSet(Of String), test As Func(Of Dictionary(Of String, String), Task)) As Task
        Dim p = _scherm.GetLogicalDescendants().OfType(Of Control)().
            Where(Function(c) c.Name <> "" AndAlso (TypeOf c Is TextBox OrElse TypeOf c Is CheckBox)).
            ToDictionary(Function(c) c.Name, Function(c) If(TypeOf c Is TextBox, If(DirectCast(c, TextBox).Text, ""),
                                                             DirectCast(c, CheckBox).IsChecked.GetValueOrDefault().ToString()))
        _getest = velden
        Staat.Text = "Testen…"
        Try
            Await test(p)
            Staat.Text = "✓ Gelukt."
        Catch ex As Exception
            Staat.Text = "Niet gelukt: " & ex.Message
        End Try
    End Function

    ''' <summary>A test that does not wait runs on the thread pool, so the screen stays usable.</summary>
    Public Function TestNaarState(velden As HashSet(Of String), test As Action(Of Dictionary(Of String, String))) As Task
        Return TestNaarState(velden, Function(p) Task.Run(Sub() test(p)))
    End Function

    ''' <summary>Doet het werk met wat <paramref name="maak"/> geeft en toont de tekst die het teruggeeft, of de fout.</summary>
    Public Async Function DoeHetState(Of T)(maak As Func(Of T), doe As Func(Of T, Task(Of String))) As Task
        Staat.Text = ""
        Try
            Staat.Text = Await doe(maak())
        Catch ex As Exception
            Staat.Text = "Niet gelukt: " & ex.Message
        End Try
    End Function

    Public Function ZegIets(tekst As String) As Task
        Return Dialoog.VraagAsync(_scherm, "Instellingen", tekst, "OK")
    End Function

    Public Function Foutmelding(fout As Exception) As Task
        Return Dialoog.VraagAsync(_scherm, "Niet gelukt", fout.Message, "OK")
    End Function

End Class
