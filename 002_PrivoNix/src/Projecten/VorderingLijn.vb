Namespace Projecten

''' <summary>
''' Een lijn in een projectvordering – overeenstemmend met een lijn in de offerte.
''' </summary>
Public Class VorderingLijn

    ' --- Identificatie / mapping met de offerte ---

    Public Property SeqNr As Integer
    Public Property OfferteId As String = ""
    Public Property OfferteSeqNr As Integer
    Public Property Positie As String = ""

    ' --- Commerciele gegevens (vooraf ingevuld uit de offerte) ---

    Public Property Soort As WerkSoort = WerkSoort.Basis
    Public Property Titel As String = "P"
    Public Property Omschrijving As String = ""
    Public Property Eenheid As String = ""
    Public Property ArtikelId As String = ""
    Public Property Meetcode As Integer
    Public Property Hoeveelheid As Double
    Public Property Eenheidsprijs As Double
    Public Property TotaalPrijs As Double

    ' --- Uitgevoerde hoeveelheden (vorige en huidige uitvoering) ---

    Public Property Vorig As Double
    Public Property Nu As Double

    ' --- Leveringspercentages ---

    Public Property PercLeveringNu As Integer
    Public Property PercLeveringVorig As Integer

    ' --- Kostenverdeling (in % van het bedrag) ---

    Public Property PercProjectleider As Double
    Public Property PercReceptie As Double

    ' --- Herziening ---

    Public Property Herzienbaar As Boolean = True

    ' --- Toestand ---

    Public Property Afgewerkt As Boolean

    ' --- Berekende eigenschappen ---

    Public ReadOnly Property IsPost As Boolean
        Get
            Return Titel = "P"
        End Get
    End Property

    Public ReadOnly Property Uitgevoerd As Double
        Get
            Return Vorig + Nu
        End Get
    End Property

    Public ReadOnly Property PercUitgevoerd As Double
        Get
            ' A zero quantity gives 0 instead of an infinite or undefined percentage.
            If Hoeveelheid <> 0 Then
                Return Uitgevoerd / Hoeveelheid * 100
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property Bedrag As Double
        Get
            ' Only post lines (Titel "P") carry an amount; other lines give 0.
            If Not IsPost Then Return 0
            ' A zero delivery percentage means the full amount (factor 1), not nothing; 40 gives
            ' 0.4.
            Dim leveringsFactor As Double = If(PercLeveringNu <> 0, PercLeveringNu / 100.0, 1.0)
            ' Nv=0 + levering% ingevuld → percentage van totaal
            If Nu = 0 AndAlso PercLeveringNu <> 0 Then
                Return Math.Round(Hoeveelheid * Eenheidsprijs * leveringsFactor, 4, MidpointRounding.AwayFromZero)
            End If
            Return Math.Round(Nu * Eenheidsprijs * leveringsFactor, 4, MidpointRounding.AwayFromZero)
        End Get
    End Property

    ''' <summary>
    ''' Stel de 'nu' waarde in als kumulatieve hoeveelheid t.o.v. de vorige uitvoeringen.
    ''' </summary>
    Public Sub ZetUitgevoerd(cumul As Double)
        ' Nu turns negative when the cumulative total is below Vorig. Vorig 30, cumul 50 gives Nu
        ' 20.
        Nu = cumul - Vorig
    End Sub

    ''' <summary>
    ''' Stel de 'nu' waarde in als een kumulatief percentage van de hoeveelheid.
    ''' </summary>
    Public Sub ZetPercentage(perc As Double)
        ' The percentage is cumulative: quantity 200 at 25% with Vorig 30 gives Nu 20.
        ZetUitgevoerd(Hoeveelheid * perc / 100)
    End Sub

End Class

End Namespace
