' Holds the accounts and phases offered as choices for document lines.
Namespace Documenten

    Public Class LijnKeuzes
        Public Property Rekeningen As New List(Of String)
        Public Property Fasen As New List(Of (Id As Integer, Nummer As String, Omschrijving As String))
    End Class

End Namespace
