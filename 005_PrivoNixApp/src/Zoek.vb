Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Media

''' <summary>
''' Klikbare namen in een lijst: de naam van een artikel in een samenstelling opent het artikel.
''' </summary>
Public NotInheritable Class Zoek

    Private Sub New()
    End Sub

    ''' <summary>De tekst als link; een klik voert <paramref name="open"/> uit.</summary>
    Public Shared Function Artikel(tekst As String, open As Action) As Control
        Dim t As New TextBlock With {.Text = tekst, .TextTrimming = TextTrimming.CharacterEllipsis,
                                     .Foreground = Thema.Borstel("#0A72C2"), .Cursor = New Cursor(StandardCursorType.Hand)}
        AddHandler t.Tapped, Sub(s, e) open()
        Return t
    End Function

End Class
