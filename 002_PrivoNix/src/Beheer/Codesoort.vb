' Holds one code kind: a number, a name that ToString returns, edit and delete flags, and a count.
Namespace Beheer
''' <summary>Een codesoort.</summary>
Public Class Codesoort

    Public Property Code As Integer

    Public Property Naam As String = ""

    Public Property Aanpasbaar As Boolean

    Public Property VerwijderenKan As Boolean

    Public Property Aantal As Integer

    Public Overrides Function ToString() As String
        Return Naam
    End Function

End Class
End Namespace
