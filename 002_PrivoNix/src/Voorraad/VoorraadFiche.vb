' Gathers an article's stock card: purchase and reorder figures, supplier text, and two lists
' holding per-location rows and reservations.
Namespace Voorraad
    Public Class VoorraadFiche
        Public Property ArtId As Integer
        Public Property ArtType As Integer = 1
        Public Property Code As String = ""
        Public Property Omschrijving As String = ""
        Public Property Eenheid As String = ""

        Public Property Aankoopprijs As Double
        Public Property Minimum As Double
        Public Property Maximum As Double
        Public Property Bestelhoeveelheid As Double
        Public Property Besteld As Double
        Public Property Leverancier As String = ""
        Public Property RefLeverancier As String = ""

        ''' <summary>
        ''' Both lists are created with the object, so they start empty rather than Nothing and
        ''' Totaal can sum them at once.
        ''' </summary>
        Public Property Locaties As New List(Of VoorraadRij)
        Public Property Reservaties As New List(Of Reservatie)

        ''' <summary>
        ''' This is recomputed from Locaties with LINQ Sum on each read, and no rows give 0. For
        ''' example, rows of 4 and 2.5 give 6.5, with reservations left out.
        ''' </summary>
        Public ReadOnly Property Totaal As Double
            Get
                Return Locaties.Sum(Function(l) l.Aantal)
            End Get
        End Property
    End Class
End Namespace
