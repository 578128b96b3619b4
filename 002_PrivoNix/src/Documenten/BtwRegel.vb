' Data holders for VAT: one line per code with percentage, base and tax, and a code whose text
' shows its percentage.
Namespace Documenten

Public Class BtwRegel
    Public Property BtwCode As Integer
    Public Property Percentage As Double
    Public Property Basis As Double
    Public Property Btw As Double
End Class

Public Class BtwCode
    Public Property Code As Integer
    Public Property Percentage As Double
    Public Overrides Function ToString() As String
        ' Shows 21 as "21 %" and 5.5 as "5.5 %".
        Return $"{Percentage:0.##} %"
    End Function
End Class

End Namespace
