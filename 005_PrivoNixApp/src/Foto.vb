Imports Avalonia.Media.Imaging

''' <summary>Afbeeldingen die als bytes bewaard zijn (een logo per bedrijf, ...), om te tonen.</summary>
Public NotInheritable Class Foto

    Private Sub New()
    End Sub

    ''' <summary>De afbeelding, of Nothing als er geen is of ze niet te lezen is.</summary>
    Public Shared Function Beeld(data As Byte()) As Bitmap
        If data Is Nothing OrElse data.Length = 0 Then Return Nothing
        Try
            Using stroom As New IO.MemoryStream(data)
                Return New Bitmap(stroom)
            End Using
        Catch
            Return Nothing
        End Try
    End Function

End Class
