Namespace Uren
''' <summary>
'''     Een <b>lijn met looncode en uren</b> voor een medewerker op een datum, zoals
'''     ze naar de loon-software gaat.
''' </summary>
Public Class LoonRegel
    ''' <summary>Het Id van de medewerker.</summary>
    Public Property MedewerkerId As Integer

    '''<summary>
    ''' De naam van de medewerker en zijn nummer volgens het <see cref="LoonProfiel.WerknemerVeld"/>
    ''' van het <see cref="LoonProfiel"/>.
    '''</summary>
    Public Property Naam As String = ""
    ''' <summary>
    ''' Starts empty, not Nothing. As text, it holds a value from any of the WerknemerVelden
    ''' unchanged, including leading zeros, which an Integer would drop.
    ''' </summary>
    Public Property Nummer As String = ""

    ''' <summary>De datum.</summary>
    Public Property Datum As Date

    ''' <summary>De looncode.</summary>
    Public Property Looncode As Integer

    ''' <summary>De hoeveelheid in uren.</summary>
    Public Property Uren As Double

    ''' <summary>Het aantal uren van een werkdag van de medewerker.</summary>
    Public Property Dagtaak As Double = 8.0
End Class
End Namespace
