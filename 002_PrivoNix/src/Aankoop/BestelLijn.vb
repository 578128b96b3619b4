' Holds one order line's quantities, prices and booking fields, and derives from them whether the
' line may still change, the quantity still open and the line total.
Namespace Aankoop
Public Class BestelLijn
    Property SeqNr As Integer
    Property ArtType As Integer
    Property ArtId As Integer
    Property Code As String = ""
    Property Omschrijving As String = ""
    Property Eenheid As String = ""
    Property Besteld As Double
    Property GewichtPerEenheid As Double
    Property Geleverd As Double
    Property Backorder As Double
    Property Aankoopprijs As Double
    Property Verkoopprijs As Double
    Property ProjectId As String = ""
    Property Leverdatum As Date?
    Property Doorgeboekt As Integer
    Property DoorgeboektNaar As String = ""
    Property Locatie As Integer
    Property Positie As String = ""
    Property Catalogusprijs As Double
    Property Korting As Double
    Property RefLeverancier As String = ""
    Property Opmerking As String = ""
    Property Doel As Integer
    Property BtwPercent As Double

    ''' <summary>
    ''' True only while Doorgeboekt, Geleverd and Backorder are all exactly zero; any nonzero value,
    ''' negative included, blocks changes.
    ''' </summary>
    ReadOnly Property KanWijzigen As Boolean
        Get
            Return Doorgeboekt = 0 AndAlso Geleverd = 0 AndAlso Backorder = 0
        End Get
    End Property

    ''' <summary>
    ''' Besteld 10, Geleverd 4 and Backorder 3 give 3; nothing clamps the result, so delivering more
    ''' than was ordered gives a negative value.
    ''' </summary>
    ReadOnly Property NogTeOntvangen As Double
        Get
            Return Besteld - Geleverd - Backorder
        End Get
    End Property

    ''' <summary>
    ''' Uses the ordered quantity and ignores Korting and BtwPercent: 5 × 2.5 gives 12.5.
    ''' </summary>
    ReadOnly Property Totaal As Double
        Get
            Return Besteld * Aankoopprijs
        End Get
    End Property

    ReadOnly Property IsVoorraadartikel As Boolean
        Get
            ' Only ArtType 1 or 3 counts.
            Return ArtType = 1 OrElse ArtType = 3
        End Get
    End Property
End Class
End Namespace
