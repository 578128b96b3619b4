Namespace Projecten

    ''' <summary>
    ''' Percentages here are whole numbers, so 15 means 15%. Amounts are in euro. The doc comment's
    ''' 5R example differs from the 10 default.
    ''' </summary>
    Public Class ProjectInstellingen

        ''' <summary>
        ''' Doel marge
        ''' </summary>
        Public Property MargeDoel As Double = 15R

        ''' <summary>
        ''' Voorsprong in factuur ivm werkelijke uren, percentage ivm geplande uren (15% = 15)
        ''' </summary>
        Public Property UrenVoorsprong As Double = 15R

        ''' <summary>
        ''' Toegelaten achterstand in facturatie in euro
        ''' </summary>
        Public Property FacturatieAchterstandBedrag As Double = 5000.0R

        ''' <summary>
        ''' Toegelaten achterstand in facturatie in een percentage van de te factureren waarde (5% = 5R)
        ''' </summary>
        Public Property FacturatieAchterstandPct As Double = 10.0R

        Public Property EigenBedrijf As String = ""

    End Class

End Namespace
