Namespace Uren

  ''' <summary>Een werkdag waarop een medewerker geen ingeplande uren heeft.</summary>
  Public Class AfwezigheidDag

    Public Property MedewerkerId As Integer

    Public Property Naam As String = ""

    Public Property Datum As Date

    ''' <summary>Aantal uren voor deze dag.</summary>
    Public Property Uren As Double

    ''' <summary>Toelichting; een dag met een reden telt niet als geboekt.</summary>
    Public Property Reden As String = ""

    ''' <summary>
    ''' True only when Reden is empty or Nothing and Uren is above zero. A day with zero hours, or
    ''' with any reason, is not booked.
    ''' </summary>
    ReadOnly Property Geboekt As Boolean
      Get
        Return Reden = "" AndAlso Uren > 0
      End Get
    End Property

  End Class

  ''' <summary>Resultaat van een scan op werkdagen zonder ingeplande uren.</summary>
  Public Class AfwezigheidResultaat

    Property Dagen As New List(Of AfwezigheidDag)

    Property Fout As String = ""

    ''' <summary>
    ''' Aantal and Uren count only booked days, so Dagen may hold more. Example: days with 4 h, 0 h,
    ''' and 3 h plus a reason give Aantal 1 and Uren 4.
    ''' </summary>
    ReadOnly Property Aantal As Integer
      Get
        Return Dagen.Where(Function(d) d.Geboekt).Count
      End Get
    End Property

    ReadOnly Property Uren As Double
      Get
        Return Dagen.Where(Function(d) d.Geboekt).Sum(Function(d) d.Uren)
      End Get
    End Property

  End Class

End Namespace
