' Collects one week's day proposals per employee together with the rules used to build them.
Namespace Uren
Public Class Weekverwerking
    Public Property Maandag As Date
    Public Property Medewerkers As New List(Of (Integer, String))
    Public Property Dagen As New List(Of DagVoorstel)
    Public Property Regels As New VerwerkRegels
    Public Function Dag(medewerker As Integer, datum As Date) As DagVoorstel
        ' Only the argument's time part is stripped. The first match is returned, or Nothing if no
        ' day matches.
        Return Me.Dagen.FirstOrDefault(Function(d) d.MedewerkerId = medewerker AndAlso d.Datum = datum.Date)
    End Function
End Class
End Namespace
