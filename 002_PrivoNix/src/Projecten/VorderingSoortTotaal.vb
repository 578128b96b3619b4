Namespace Projecten

''' <summary>
''' De bedragen van één werksoort in een vordering (<see cref="Vordering.Totalen"/>).
''' </summary>
Public Class VorderingSoortTotaal

    Public Property Soort As WerkSoort
    ''' <summary>Aangenomen bedrag van de posten</summary>
    Public Property Aanneming As Double
    ''' <summary>Bedrag van de vorige vorderingen</summary>
    Public Property Vorig As Double
    ''' <summary>Aftrekpercentage uit het dossier, 5 = 5 %</summary>
    Public Property AftrekPerc As Double
    Public Property NuHerzienbaar As Double
    Public Property NuNietHerzienbaar As Double
    ''' <summary>Herzieningsbedrag op deze werksoort</summary>
    Public Property Herziening As Double

    ''' <summary>Uitgevoerd in deze vordering</summary>
    Public ReadOnly Property Nu As Double
        Get
            Return Vordering.Rond(NuHerzienbaar + NuNietHerzienbaar)
        End Get
    End Property

    ''' <summary>Uitgevoerd tot nu, deze vordering inbegrepen</summary>
    Public ReadOnly Property Cumul As Double
        Get
            Return Vorig + Nu
        End Get
    End Property

    ''' <summary>
    ''' Te vorderen, excl. btw: de aftrek geldt op het bedrag met de herziening, zoals op de
    ''' factuur; 1000 + 50 herziening met 10 % aftrek geeft 945.
    ''' </summary>
    Public ReadOnly Property Excl As Double
        Get
            Return Vordering.Rond((Nu + Herziening) * (1 - AftrekPerc / 100))
        End Get
    End Property

    Public ReadOnly Property Aftrek As Double
        Get
            Return Vordering.Rond(Nu + Herziening - Excl)
        End Get
    End Property

End Class

End Namespace
