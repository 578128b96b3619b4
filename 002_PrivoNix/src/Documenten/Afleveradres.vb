' Holds one delivery address with its sequence number, and ToString returns only Tekst, so
' formatting the object shows that text.
Namespace Documenten

    Public Class Afleveradres
        Public Property Volgnr As Integer
        Public Property Tekst As String = ""
        Public Property Straat As String = ""
        Public Property Postcode As String = ""
        Public Property Gemeente As String = ""

        Public Overrides Function ToString() As String
            Return Tekst
        End Function
    End Class

End Namespace
