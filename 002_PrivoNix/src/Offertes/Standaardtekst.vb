' Holds a reusable text with its id and a short description.
Namespace Offertes

    Public Class Standaardtekst

        Public Property Id As Integer
        Public Property Omschrijving As String = ""
        Public Property Tekst As String = ""

        ''' <summary>
        ''' Gives only Omschrijving wherever the object is turned into text.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Omschrijving
        End Function

    End Class

End Namespace
