Namespace Dashboards

    Public Class TegelResultaat
        ' opmaak van de waarden (standaard "getal")
        Public Property Formaat As String = "getal"
        ' opmaak van de tweede waarden (standaard "getal")
        Public Property Formaat2 As String = "getal"

        ' de as-labels (maanden, groepen), in volgorde
        Public Property Labels As New List(Of String)

        ' de interne sleutels van elk label, voor drilldown;
        ' een lege sleutel volgt het label
        Public Property Sleutels As New List(Of String)

        ' de volledige naam van elk groeplabel, indien afgekort (bv. de stad)
        Public Property Voluit As New List(Of String)

        ' de opgevulde reeksen, parallel met de labels
        Public Property Reeksen As New List(Of TegelReeks)

        ' de totaalwaarde (voor kpi-tegels), anders Nothing
        Public Property Totaal As Double?

        ' de overeenkomstige waarde van de vergelijkperiode
        Public Property Vergelijking As Double?
        ' de naam van de vergelijkperiode ("vorig jaar", ...)
        Public Property VergelijkNaam As String = ""
        ' het verloop over meerdere vergelijkperioden
        Public Property Verloop As New List(Of Double)

        ' of de reeks is afgekapt tot de top-n
        Public Property Afgekapt As Boolean
        ' de index van de 'overige'-reeks (-1 indien geen)
        Public Property OverigeIndex As Integer = -1

        ' de periode-tekst (van ... tot ...)
        Public Property PeriodeTekst As String = ""

        ' de effectieve venster-grenzen
        Public Property Van As Date?
        Public Property Tot As Date?

        ' hoe het resultaat opgebouwd werd
        Public Property Bijgewerkt As Date = Date.Now
        Public Property UitCache As Boolean
        Public Property Ms As Long
        Public Property Melding As String = ""
        Public Property IsTijd As Boolean

        ''' <summary>
        ''' MemberwiseClone is shallow: the copy shares Labels, Sleutels, Voluit, Reeksen and
        ''' Verloop with the original. Changing a list's contents in one changes the other, so
        ''' assign a new list in the copy before editing.
        ''' </summary>
        Public Function Kopie() As TegelResultaat
            Return DirectCast(MemberwiseClone(), TegelResultaat)
        End Function
    End Class

    Public Class BiDatabase
        Public Property Naam As String = ""
        Public Property TaltenixDatabase As String = ""
        Public Property Versie As String = ""
        Public Property Gedeployed As Date?
    End Class

    Public Class BiToestand
        Public Property Database As String = ""
        ''' <summary>
        ''' A new status starts with source "geen", an empty database name and no candidates.
        ''' </summary>
        Public Property Bron As String = "geen"
        Public Property Kandidaten As New List(Of BiDatabase)
        Public Property Melding As String = ""
    End Class
End Namespace
