Namespace Dashboards

    ''' <summary>
    ''' Eén filter-regel op een tegel: naam van het veld en een of
    ''' meer geselecteerde waarden.
    ''' </summary>
    Public Class TegelFilter

        ''' <summary>
        ''' Naam-string van het veld waarop gefilterd wordt
        ''' (<see cref="DatasetVeld.Sleutel"/>).
        ''' </summary>
        Public Property Veld As String = ""

        ''' <summary>De geselecteerde (of ingetypte) waarden.</summary>
        Public Property Waarden As New List(Of String)

        ''' <summary>
        ''' True als dit filter een negatieve keuze is: de geselecteerde
        ''' waarden worden <b>uitgesloten</b> in plaats van geselecteerd.
        ''' </summary>
        Public Property Niet As Boolean

    End Class

End Namespace
