Namespace Voorraad
    ''' <summary>
    ''' One counted quantity for an article at one location and place.
    ''' </summary>
    Public Class VoorraadTelling
        Public Property ArtId As Integer
        Public Property ArtType As Integer = 1
        Public Property LocatieId As Integer
        Public Property Plaats As String = ""
        Public Property Geteld As Double
    End Class
End Namespace
