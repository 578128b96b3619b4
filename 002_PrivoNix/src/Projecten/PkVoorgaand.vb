Namespace Projecten

''' <summary>
''' Wat de vorige vorderingen voor een Pk-herziening nalaten (<see cref="Vordering.PkVorig"/>).
''' </summary>
Public Class PkVoorgaand
    Public Property VorigHerzienbaarBasis As Double
    Public Property VorigHerzienbaarMeerwerk As Double
    ''' <summary>Werkdagen van de vorige vorderingen</summary>
    Public Property VorigeDagen As Integer
    ''' <summary>Σ(werkdagen × loonindex s) van de vorige vorderingen</summary>
    Public Property VorigeDagenS As Double
    ''' <summary>Mk van de laatste vorige vordering</summary>
    Public Property MkVorigBasis As Double
    Public Property MkVorigMeerwerk As Double
    Public Property AftrekBasis As Double
    Public Property AftrekMeerwerk As Double
End Class

End Namespace
