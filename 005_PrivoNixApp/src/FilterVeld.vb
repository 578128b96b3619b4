''' <summary>
''' Plain data holder: three strings defaulting to empty, a Boolean flag, and a function turning any
''' object into strings.
''' </summary>
Public Class FilterVeld

    Public Property Naam As String = ""

    Public Property Titel As String = ""

    Public Property Kolom As String = ""

    Public Property InPaneel As Boolean

    Public Property Waarden As Func(Of Object, IEnumerable(Of String))

End Class
