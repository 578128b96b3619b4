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
        ''' <summary>Het aantal dat vóór de telling geboekt stond, en een opmerking bij de telling.</summary>
        Public Property Geboekt As Double
        Public Property Opmerking As String = ""
    End Class
End Namespace
