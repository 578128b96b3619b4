' Contract for favourites, saved as a whole list, and for recent items, which are noted one at a
' time, read up to a maximum and removed by key.
Namespace Favorieten

''' <summary>Favorieten en recent geopende items van de gebruiker.</summary>
Public Interface IFavorieten

    Function FavorietenAsync() As Task(Of List(Of Favoriet))

    Function BewaarFavorietenAsync(lijst As IEnumerable(Of Favoriet)) As Task

    Function RecentAsync(maximum As Integer) As Task(Of List(Of Favoriet))

    Function NoteerRecentAsync(f As Favoriet) As Task

    Function WisRecentAsync(sleutel As String) As Task

End Interface

End Namespace
