' Plain data record for one project document: identifying texts, an optional date, its amount,
' status texts and a separate open amount.
Namespace Projecten
    Public Class ProjectDocument

#Region "Properties"

        Public Property Soort As String = ""
        Public Property Nummer As String = ""
        Public Property Datum As Date?
        Public Property Omschrijving As String = ""
        Public Property Bedrag As Double
        Public Property Status As String = ""
        Public Property Toestand As String = ""
        Public Property Open As Double

#End Region

    End Class
End Namespace
