Imports System.Text.Json.Serialization

Namespace Projecten
    ''' <summary>
    ''' Text properties start as an empty string, so a new line holds no Nothing values unless one
    ''' is assigned.
    ''' </summary>
    Public Class ProjectKostLijn

#Region "Properties"

        ''' <summary>
        ''' Unieke identifier van de kostlijn.
        ''' </summary>
        Public Property Id As Integer

        ''' <summary>
        ''' EÃ©n van de "Handmatig" velden geeft aan dat deze lijn niet uit externe bron komt
        ''' </summary>
        Public Property Handmatig As Boolean

        ''' <summary>
        ''' Nullable, so a line can have no date.
        ''' </summary>
        Public Property Datum As Date?

        ''' <summary>
        ''' Bv. voorsc, meerw., ... 
        ''' </summary>
        Public Property Soort As String = ""

        ''' <summary>
        ''' Bv. soort materieel: CtoCV, CO2, ... 
        ''' Veive broncode: VKtyp.key
        ''' </summary>
        Public Property Bron As String = ""

        ''' <summary>
        ''' Bv. nummer aankoopfactuur. 
        ''' Veive broncode: VKobj.type + VKobj.veive
        ''' </summary>
        Public Property Document As String = ""

        Public Property Omschrijving As String = ""
        ''' <summary>
        ''' Aantal is a Double, so fractional quantities are allowed.
        ''' </summary>
        Public Property Aantal As Double
        Public Property Eenheid As String = ""

        ''' <summary>
        ''' Kostprijs van het item, per eenheid.
        ''' </summary>
        Public Property Kost As Double
        Public Property Verkoop As Double
        ''' <summary>
        ''' Kept per line, separate from the sale price in Verkoop.
        ''' </summary>
        Public Property Doorrekenen As Boolean

        ''' <summary>
        ''' Foutboodschap
        ''' </summary>
        Public Property Validatie As String = ""

#End Region

    End Class
End Namespace
