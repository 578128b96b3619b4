' Holds a percentage with its Id and Land, and formats the percentage for display.
Namespace Aankoop
Public Class BtwTarief

    Public Property Id As Integer

    Public Property Percentage As Double

    Public Property Land As Integer

    Public Overrides Function ToString() As String

        ' "0.##" drops trailing zeros and rounds to two decimals: 6 shows as "6 %", 21.5 as "21.5
        ' %", 12.345 as "12.35 %". The decimal separator follows the current culture.
        Return Percentage.ToString("0.##") & " %"

    End Function

End Class
End Namespace
