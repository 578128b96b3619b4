' Holds one project's figures for one cost type. It keeps the budget amount and budget hours next
' to the actual costs and hours, the orders, the remaining hours and the work still to do. From
' these it derives the expected total and its deviation from the budget.
Namespace Projecten

    Public Class Kostsoortcijfers

        Public Property ProjectId As String = ""
        Public Property KostsoortId As Integer
        Public Property Kostsoort As String = ""
        Public Property Budget As Double
        Public Property BudgetUren As Double

        ''' <summary>
        ''' Werkelijke kosten uit urencontrole
        ''' </summary>
        Public Property Werkelijk As Double

        ''' <summary>
        ''' Werkelijke uren uit urencontrole
        ''' </summary>
        Public Property WerkelijkeUren As Double

        ''' <summary>
        ''' Bestellingen
        ''' </summary>
        Public Property Besteld As Double

        Public Property ResterendeUren As Double?

        ''' <summary>
        ''' Nog te maken
        ''' </summary>
        Public Property NogTeMaken As Double

        ''' <summary>
        ''' Expected cost is the actual cost plus the ordered amount plus the cost still to make,
        ''' e.g. 1000 + 500 + 300 = 1800.
        ''' </summary>
        Public ReadOnly Property Verwacht As Double
            Get
                Return Werkelijk + Besteld + NogTeMaken
            End Get
        End Property

        ''' <summary>
        ''' A positive result means under budget and a negative one an overrun: Budget 2000 against
        ''' Verwacht 1800 gives 200.
        ''' </summary>
        Public ReadOnly Property Afwijking As Double
            Get
                Return Budget - Verwacht
            End Get
        End Property

    End Class

End Namespace
