' Maps extension codes to display names, with Alle listing every known code.
Namespace Extensies
Public Module ExtensieCodes

    Public Const Kbo As String = "KBO"

    Public ReadOnly Property Alle As IReadOnlyList(Of String) = {Kbo}

    Public Function Naam(code As String) As String
        ' Matching ignores case, so "kbo" gives "KBO Open Data"; unknown codes, including null,
        ' come back unchanged.
        Select Case If(code, "").ToUpperInvariant
            Case Kbo
                Return "KBO Open Data"
            Case Else
                Return code
        End Select
    End Function

End Module
End Namespace
