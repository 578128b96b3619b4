' A display row with a key and cell values; both default to empty rather than null.
Namespace Lijsten
Public Class WeergaveRij

    Public Property Sleutel As String = ""

    Public Property Waarden As Object() = Array.Empty(Of Object)()

End Class
End Namespace
