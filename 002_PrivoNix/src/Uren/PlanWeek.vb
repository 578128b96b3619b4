Namespace Uren
''' <summary>
''' Welke medewerker doet er wat op welke dag.
''' </summary>
Public Class PlanItem
    Public Property Datum As Date
    Public Property MedewerkerId As Integer
    Public Property ProjectId As String = ""
    Public Property ProjectNaam As String = ""
    Public Property Omschrijving As String = ""
    '''<summary>True bij de werfleider.</summary>
    Public Property Werfleider As Boolean
End Class

''' <summary>
''' Budget versus wat al geboekt én gepland staat, per project.
''' </summary>
Public Class ProjectUrenBudget
    Public Property ProjectId As String = ""
    Public Property Naam As String = ""
    Public Property Klant As String = ""
    Public Property BudgetUren As Double
    Public Property GepresteerdeUren As Double
    Public Property GeplandeUren As Double
    Public Property DezeWeek As Double
    Public ReadOnly Property Rest As Double
        Get
            ' Goes negative once booked plus planned passes the budget, e.g. 100 − 60 − 50 = −10.
            ' DezeWeek is not subtracted.
            Return BudgetUren - GepresteerdeUren - GeplandeUren
        End Get
    End Property
    Public ReadOnly Property HeeftBudget As Boolean
        Get
            Return BudgetUren > 0
        End Get
    End Property
    '''<summary>Geboekt én gepland samen, als percentage van het budget.</summary>
    Public ReadOnly Property Procent As Double?
        Get
            ' Nothing instead of dividing by zero when there is no budget. For example, (60 + 30)
            ' / 120 × 100 = 75. It can exceed 100.
            Return If(BudgetUren <= 0, Nothing, CType((GepresteerdeUren + GeplandeUren) / BudgetUren * 100, Double?))
        End Get
    End Property
End Class

''' <summary>
''' De planning van één week: wie kan er, wie doet er wat.
''' </summary>
Public Class PlanWeek
    ''' <summary>De maandag van de week.</summary>
    Public Property Maandag As Date
    Public Property Medewerkers As New List(Of (Id As Integer, Naam As String))
    Public Property Items As New List(Of PlanItem)
    Public Property Afwezig As New Dictionary(Of (Mw As Integer, Datum As Date), String)
    Public Property Geboekt As New Dictionary(Of (Mw As Integer, Datum As Date), Double)
    Public Property Feestdagen As New Dictionary(Of Date, String)
    ''' <summary>Geplande uren per medewerker, per dag van de week (0=maandag…).
    ''' Ontbreekt de sleutel: de standaarddagtaak (8u wd, 0u we).</summary>
    Public Property Dagtaken As New Dictionary(Of (Mw As Integer, Dag As Integer), Double)
    Public Property Ploegen As New List(Of Ploeg)

    ''' <summary>De items van één medewerker op één dag.</summary>
    Public Function Op(mw As Integer, d As Date) As List(Of PlanItem)
        ' Datum is compared exactly with the date part of d, so a PlanItem whose Datum carries a
        ' time of day is never found.
        Return Items.Where(Function(i) i.MedewerkerId = mw AndAlso i.Datum = d.Date).ToList()
    End Function

    ''' <summary>De dagtaak van een medewerker op deze week — de standaard, tenzij
    ''' anders ingesteld.</summary>
    Public Function DagtaakVan(mw As Integer, d As Date) As Double
        ' Same Monday-0 to Sunday-6 mapping and 8/0 default as Planbord.DagtaakVan, so both give
        ' the same hours.
        Dim dag As Integer = CInt(d.DayOfWeek + 6) Mod 7
        Dim uur As Double
        If Dagtaken.TryGetValue((mw, dag), uur) Then Return uur
        Return If(dag < 5, 8, 0)
    End Function
End Class
End Namespace
