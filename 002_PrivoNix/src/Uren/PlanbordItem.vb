Namespace Uren

''' <summary>
''' Uren afschrijven per <see cref="PlanbordItem"/> satus/toestand voor 1 medewerker
''' </summary>
''' <remarks>
''' <see cref="MedewerkerId"/> is ingevuld voor de exporteerder.
''' </remarks>
Public Class PlanbordItem
    Public Property Soort As String = ""
    Public Property Sleutel As String = ""
    Public Property MedewerkerId As Integer
    Public Property Datum As Date?
    Public Property Van As TimeSpan?
    Public Property Tot As TimeSpan?
    Public Property Klant As String = ""
    Public Property Gemeente As String = ""
    Public Property Omschrijving As String = ""
    Public Property ProjectId As String = ""
    Public Property Status As String = ""
    Public Property Toestand As String = ""
    Public Property Ook As String = ""
    Public Property Kleur As String = ""
    Public Property Beurt As Date?
    Public Property Afspraak As TaltenixMobileAfspraak

    ''' <summary>
    ''' Duurt de hele dag
    ''' </summary>
    Public ReadOnly Property HeleDag As Boolean
        Get
            ' Counts as all day when either time is missing or Tot is not after Van, including
            ' equal times and ranges past midnight.
            Return Not Van.HasValue OrElse Not Tot.HasValue OrElse Tot.Value <= Van.Value
        End Get
    End Property

    ''' <summary>
    ''' Aantal uren
    ''' </summary>
    Public ReadOnly Property Uren As Double
        Get
            ' All-day items count as 0 hours. For example, 08:30 to 12:00 gives 3.5.
            Return If(Not HeleDag, (Tot.Value - Van.Value).TotalHours, 0)
        End Get
    End Property

End Class
End Namespace
