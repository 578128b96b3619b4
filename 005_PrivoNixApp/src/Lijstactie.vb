' Describes one list action: its text, explanation, async handler, allowed selection range and
' toolbar visibility.
Imports Avalonia.Controls

Public Class Lijstactie
    Public Property Tekst As String = ""
    Public Property Uitleg As String = ""
    Public Property Doe As Func(Of Control, List(Of String), Task(Of String))
    Public Property Minimum As Integer = 1
    Public Property Maximum As Integer = Integer.MaxValue
    Public Property InBalk As Boolean = True
End Class
