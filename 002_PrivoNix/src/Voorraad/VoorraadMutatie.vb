' Describes one stock movement of an article at a location and place. It carries a quantity,
' integer source and mutation codes, a supplier id, a document reference and a remark.
Namespace Voorraad
    Public Class VoorraadMutatie
        Public Property ArtId As Integer
        Public Property ArtType As Integer = 1
        Public Property LocatieId As Integer
        Public Property Plaats As String = ""
        Public Property Aantal As Double
        Public Property Bron As Integer = 1
        Public Property LeverancierId As Integer
        Public Property Document As String = ""
        ''' <summary>
        ''' Both the document date and the cost price are nullable, so they can stay unset instead
        ''' of holding a default value.
        ''' </summary>
        Public Property DocumentDatum As DateTime?
        Public Property Kostprijs As Double?
        ''' <summary>Soort mutatie en een opmerking bij de beweging.</summary>
        Public Property Mut As Integer
        Public Property Opmerking As String = ""
    End Class
End Namespace
