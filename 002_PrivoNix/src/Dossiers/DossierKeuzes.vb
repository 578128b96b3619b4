' Holds the option lists for dossiers: four lists of Id/Naam pairs and one plain string list, each
' created empty so callers can add to them without null checks.
Namespace Dossiers
Public Class DossierKeuzes
	Public Property Statussen As New List(Of (Id As Integer, Naam As String))
	Public Property Soorten As New List(Of (Id As Integer, Naam As String))
	Public Property Herkomsten As New List(Of (Id As Integer, Naam As String))
	Public Property AanvragerStatussen As New List(Of (Id As Integer, Naam As String))
	Public Property Verantwoordelijken As New List(Of String)
End Class
End Namespace
