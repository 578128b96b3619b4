Namespace Documenten

''' <summary>
''' Herkomst: soort en nummer van een document.
''' </summary>
Public Class Herkomst
    ' Herkomst
    Public Property Soort As Integer
    Public Property Nummer As String = ""
    ''' <summary>
    ''' An empty Nummer leaves a trailing space after the name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return $"{Doorboekspoor.Naam(Soort)} {Nummer}"
    End Function
End Class

End Namespace
