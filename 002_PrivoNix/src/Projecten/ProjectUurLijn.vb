' Plain data record for one hours line on a project: date, employee, work type, hours, cost and
' sales amounts, and text fields.
Namespace Projecten
    Public Class ProjectUurLijn

#Region "Properties"

        Public Property Datum As Date?
        Public Property Medewerker As String = ""
        Public Property Arbeid As String = ""

        ''' <summary>
        ''' Gewerkte uren
        ''' </summary>
        Public Property Uren As Double

        Public Property Kost As Double
        Public Property Verkoop As Double
        Public Property Doorrekenen As Boolean

        Public Property Document As String = ""

        ''' <summary>
        ''' Holds a message text, unlike the integer Validatie in ProjectKostStandaard.
        ''' </summary>
        Public Property Validatie As String = ""
        Public Property Opmerking As String = ""

#End Region

    End Class
End Namespace
