' Holds one employee's hours for a week as seven daily entries, with Totaal recomputed from PerDag
' on every read.
Namespace Uren
Public Class WeekStand

    Public Property MedewerkerId As Integer
    Public Property Naam As String = ""
    Public Property PerDag As Double() = New Double(6) {}
    Public Property Afgesloten As Boolean
    Public ReadOnly Property Totaal As Double
        Get
            Return PerDag.Sum()
        End Get
    End Property
    Public Property Ontbrekend As Integer

End Class
End Namespace
