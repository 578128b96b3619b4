' Sums one article's movements as delivered and returned quantities, with a cost, an optional last
' date and a derived net figure.
Namespace Voorraad
    Public Class ProjectVoorraadRij
        Public Property ArtId As Integer
        Public Property ArtType As Integer = 1
        Public Property Code As String = ""
        Public Property Omschrijving As String = ""
        Public Property Eenheid As String = ""

        Public Property Geleverd As Double
        Public Property Retour As Double
        ''' <summary>
        ''' This is computed on each read and never stored. Geleverd 10 and Retour 3 give 7, and
        ''' returning more than was delivered gives a negative value.
        ''' </summary>
        Public ReadOnly Property Netto As Double
            Get
                Return Geleverd - Retour
            End Get
        End Property
        Public Property Kost As Double
        Public Property LaatsteDatum As DateTime?
    End Class
End Namespace
