Namespace Relaties
''' <summary>Waarden van een combinatie postcode-gemeente.</summary>
Public Class PostcodeGemeente

    ''' <summary>Postcode.</summary>
    Public Property Postcode As String = ""

    ''' <summary>Gemeente.</summary>
    Public Property Gemeente As String = ""

    ''' <summary>Geeft de gemeentenaam · postcode.</summary>
    Public Overrides Function ToString() As String
        ' Municipality comes first, with two spaces on each side of the dot.
        Return $"{Gemeente}  ·  {Postcode}"
    End Function

End Class
End Namespace
