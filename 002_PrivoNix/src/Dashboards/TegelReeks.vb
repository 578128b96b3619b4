Namespace Dashboards

    ''' <summary>
    ''' Een benoemde reeks waarden die op een tegel wordt afgebeeld.
    ''' </summary>
    Public Class TegelReeks

        ''' <summary>
        ''' De naam van de reeks.
        ''' </summary>
        Public Property Naam As String = ""

        ''' <summary>
        ''' De waarden van de reeks.
        ''' </summary>
        Public Property Waarden As New List(Of Double)()

    End Class

End Namespace
