Namespace Projecten

''' <summary>
''' Een herzieningsterm berekend door formule H = coef × (huidig / basis).
''' Als HeeftExtra wordt dit nog vermenigvuldigd met (ExtraHuidig / ExtraBasis).
''' </summary>
Public Class HerzieningsTerm

    Public Property Sleutel As String = ""
    Public Property Label As String = ""
    Public Property BasisLabel As String = ""
    Public Property CoefNaam As String = ""
    Public Property Coef As Double
    Public Property Basis As Double
    Public Property Huidig As Double
    Public Property Reeks As String = ""
    Public Property MaandVerschuiving As Integer
    Public Property HeeftExtra As Boolean
    Public Property ExtraBasis As Double
    Public Property ExtraHuidig As Double
    Public Property Id As Integer

    ''' <summary>
    ''' Bereken de waarde met de herzieningsformule, gecorrigeerd met extra termen.
    ''' Retourneer 0 als noodzakelijke termen ontbreken.
    ''' </summary>
    Public Function Waarde() As Double
        ' A zero coefficient or base gives 0 instead of dividing by zero.
        If Coef = 0 OrElse Basis = 0 Then Return 0
        ' The extra ratio counts only when HeeftExtra is set and ExtraBasis is nonzero; otherwise
        ' the factor is 1.
        Dim extraFactor As Double = If(Not HeeftExtra OrElse ExtraBasis = 0, 1.0, Herziening.R5(ExtraHuidig / ExtraBasis))
        ' The product uses the Herziening.R5 values of both ratios, not the raw ratios.
        Return Herziening.R5(Coef * extraFactor * Herziening.R5(Huidig / Basis))
    End Function

End Class

End Namespace
