' Models subcontracting on a project. A dossier per subcontractor holds a deduction percentage for
' each work type and lists of order forms, claim summaries and purchase invoices. A claim is made
' of lines, and each line's amount comes either from the quantity done since the previous claim or
' from a delivery percentage. The claim sums its line amounts per work type, and Totaal applies
' the dossier's deduction for each type before adding the types.
Namespace Projecten

    Public Class OnderaannemingDossier

        Public Property ProjectId As String = ""
        Public Property RelatieId As Integer
        Public Property Naam As String = ""

        Public Property AftrekBasis As Double
        Public Property AftrekMeerwerk As Double
        Public Property AftrekExtra As Double

        Public Property Actief As Boolean = True

        Public Property Bestelbonnen As New List(Of OnderaannemingBestelbon)
        Public Property Vorderingen As New List(Of OnderaannemingVorderingKort)
        Public Property Aankoopfacturen As New List(Of OnderaannemingAankoop)

        ''' <summary>
        ''' Meerwerk and Extra each have their own deduction percentage, and any other work type
        ''' falls back to the basis deduction.
        ''' </summary>
        Public Function Aftrek(ByVal soort As WerkSoort) As Double
            Select Case soort
                Case WerkSoort.Meerwerk
                    Return AftrekMeerwerk
                Case WerkSoort.Extra
                    Return AftrekExtra
                Case Else
                    Return AftrekBasis
            End Select
        End Function

    End Class

    Public Class OnderaannemingBestelbon

        Public Property Nummer As String = ""
        Public Property Datum As Date?
        Public Property Omschrijving As String = ""
        Public Property Bedrag As Double
        Public Property Soort As Integer

    End Class

    Public Class OnderaannemingVorderingKort

        Public Property Nr As Integer
        Public Property Van As Date?
        Public Property Tot As Date?
        Public Property Totaal As Double

        Public Property Status As Integer
        Public Property StatusTekst As String = ""
        Public Property Goedgekeurd As Boolean
        Public Property Afgesloten As Boolean

    End Class

    Public Class OnderaannemingAankoop

        Public Property Id As Integer
        Public Property Nummer As String = ""
        Public Property Datum As Date?
        Public Property Excl As Double

    End Class

    Public Class OnderaannemingVordering

        Public Property ProjectId As String = ""
        Public Property RelatieId As Integer

        Public Property Nr As Integer
        Public Property Van As Date?
        Public Property Tot As Date?
        Public Property Status As Integer

        Public Property Goedgekeurd As Boolean
        Public Property Afgesloten As Boolean
        Public Property Eindstaat As Boolean

        Public Property Opmerking As String = ""

        Public Property Lijnen As New List(Of OnderaannemingLijn)

        ''' <summary>
        ''' Sums the amounts of the lines of one work type and rounds to cents with halves away from
        ''' zero; with no matching lines the result is 0.
        ''' </summary>
        Public Function Nu(ByVal soort As WerkSoort) As Double
            Return Math.Round(Lijnen _
                .Where(Function(l) l.Soort = soort) _
                .Sum(Function(l) l.Bedrag), 2, MidpointRounding.AwayFromZero)

        End Function

        Public Function Totaal(ByVal dossier As OnderaannemingDossier) As Double
            Dim tot As Double = 0.0R
            For Each soort As WerkSoort In {WerkSoort.Basis, WerkSoort.Meerwerk, WerkSoort.Extra}
                ' Each type's subtotal is reduced by its deduction percentage and rounded before
                ' adding. Example: Basis 1000 with a deduction of 5 gives 950, and Meerwerk 200
                ' with 0 gives 200, so the total is 1150.
                tot += Math.Round(Nu(soort) * (1 - dossier.Aftrek(soort) / 100R), 2, MidpointRounding.AwayFromZero)
            Next
            Return tot
        End Function

    End Class

    Public Class OnderaannemingLijn

        Public Property Volgnr As Integer
        Public Property Bestelbon As String = ""
        Public Property BestelVolgnr As Integer = -1

        Public Property Soort As WerkSoort = WerkSoort.Basis
        Public Property Code As String = ""
        Public Property Omschrijving As String = ""
        Public Property Eenheid As String = ""
        Public Property Hoeveelheid As Double
        Public Property Eenheidsprijs As Double

        Public Property Uitgevoerd As Double
        Public Property Vorig As Double
        Public Property PercLeveringNu As Integer
        Public Property PercLeveringVorig As Integer

        Public Property Afgewerkt As Boolean

        Public Property ArtikelId As Integer
        Public Property ArtikelType As Integer

        ''' <summary>
        ''' The quantity executed in this claim is the cumulative executed quantity minus what
        ''' earlier claims already covered.
        ''' </summary>
        Public ReadOnly Property Nu As Double
            Get
                Return Uitgevoerd - Vorig
            End Get
        End Property

        Public ReadOnly Property Bedrag As Double
            Get
                ' A delivery percentage of 0 means none is set, so the factor becomes 1 and the
                ' full price applies.
                Dim perc As Double = If(PercLeveringNu <> 0, PercLeveringNu / 100.0R, 1)

                ' When nothing was executed this period but a percentage is set, the whole
                ' quantity is billed at that percentage: 10 × 50 at 30 gives 150. Otherwise the
                ' result is Nu × price × factor, e.g. 4 × 50 = 200. It is rounded to four
                ' decimals, finer than the cents of the claim sums.
                Return Math.Round(If(Nu = 0.0R AndAlso PercLeveringNu <> 0, Hoeveelheid * Eenheidsprijs * perc, Nu * Eenheidsprijs * perc), 4, MidpointRounding.AwayFromZero)
            End Get
        End Property

    End Class

End Namespace
