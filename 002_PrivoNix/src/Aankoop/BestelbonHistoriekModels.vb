' Holds the filter criteria for a purchase order history query and the row type that query
' returns. Each row stores its quantities and cost price as plain properties, and the read-only
' properties derive open quantity, destination label and line values from them on every read.
Namespace Aankoop
Public Class BestelHistoriekFilter
    Public Property LeverancierId As Integer
    Public Property StatusCode As Integer
    Public Property Artikel As String = ""
    Public Property ProjectId As String = ""
    Public Property Soort As BestelHistoriekSoort
    Public Property Datum As BestelHistoriekDatum
    Public Property Van As Date?
    Public Property Tot As Date?
    Public Property EnkelActief As Boolean
End Class

Public Class BestelHistoriekLijn
    Public Property Bestelbon As String = ""
    Public Property Volgnr As Integer
    Public Property Besteldatum As Date?
    Public Property Leverdatum As Date?
    Public Property Leverancier As String = ""
    Public Property Code As String = ""
    Public Property Omschrijving As String = ""
    Public Property Besteld As Double
    Public Property Gefactureerd As Double
    Public Property Geleverd As Double
    Public Property Eenheid As String = ""
    Public Property Kostprijs As Double
    Public Property Verkoopprijs As Double
    Public Property Korting As Double
    Public Property DoelCode As Integer
    Public Property Bestemming As String = ""
    Public Property ProjectId As String = ""
    Public Property Rekening As String = ""
    Public Property Doorgeboekt As String = ""
    Public Property DoorgeboektNaar As String = ""

    ''' <summary>
    ''' Open quantity is Besteld minus Geleverd; Gefactureerd plays no part. Over-delivery makes it
    ''' negative, for example Besteld 10 and Geleverd 12 give -2.
    ''' </summary>
    Public ReadOnly Property TeLeveren As Double
        Get
            Return Me.Besteld - Me.Geleverd
        End Get
    End Property

    ''' <summary>
    ''' Only codes 1, 2 and 4 have their own label, so 0, 3 and any other value read as "Voorraad".
    ''' </summary>
    Public ReadOnly Property Doel As String
        Get
            Select Case Me.DoelCode
                Case 1
                    Return "Project"
                Case 2
                    Return "Klant"
                Case 4
                    Return "Werkbon"
                Case Else
                    Return "Voorraad"
            End Select
        End Get
    End Property

    ''' <summary>
    ''' All three values multiply by Kostprijs, so Verkoopprijs and Korting never affect them. For
    ''' example, Besteld 10, Geleverd 4 and Kostprijs 2.5 give 25 ordered, 10 delivered and 15 still
    ''' to deliver.
    ''' </summary>
    Public ReadOnly Property WaardeBesteld As Double
        Get
            Return Me.Besteld * Me.Kostprijs
        End Get
    End Property

    Public ReadOnly Property WaardeGeleverd As Double
        Get
            Return Me.Geleverd * Me.Kostprijs
        End Get
    End Property

    ''' <summary>
    ''' Goes negative together with TeLeveren when more was delivered than ordered.
    ''' </summary>
    Public ReadOnly Property WaardeTeLeveren As Double
        Get
            Return Me.TeLeveren * Me.Kostprijs
        End Get
    End Property
End Class
End Namespace
