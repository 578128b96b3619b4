' Holds a table for display: a list of column names and a list of rows.
Namespace Lijsten
Public Class WeergaveData

    Public Property Kolommen As New List(Of String)

    Public Property Rijen As New List(Of WeergaveRij)

    Public Property Afgekapt As Boolean

End Class
End Namespace
