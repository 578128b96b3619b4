' Plain data record carrying changeable project settings: status, leader ids, a leader percentage
' and hours, hourly overhead cost and an optional distance.
Namespace Projecten
    Public Class ProjectWijziging

#Region "properties"

        Public Property Id As String = ""
        Public Property StatusCode As Integer
        Public Property ProjectleiderId As Integer
        Public Property WerfleiderId As Integer
        Public Property PctLeider As Double
        Public Property UrenLeider As Double
        Public Property BedrijfskostPerUur As Double
        Public Property Afstand As Double?

#End Region

    End Class
End Namespace
