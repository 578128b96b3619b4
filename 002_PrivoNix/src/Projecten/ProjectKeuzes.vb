' Holds the choice lists for statuses and employees, each entry pairing an integer code with a
' display name.
Namespace Projecten
    ''' <summary>
    ''' Lijsten van keuzemogelijkheden
    ''' </summary>
    Public Class ProjectKeuzes

#Region "Properties"

        Public Property Statussen As New List(Of (Code As Integer, Naam As String))
        Public Property Medewerkers As New List(Of (Code As Integer, Naam As String))

#End Region


    End Class
End Namespace
