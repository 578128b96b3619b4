Namespace Uren

  ''' <summary>Berekent de aangepaste uren van een dagtaak op basis van het gekoppelde dagrooster.</summary>
  Public NotInheritable Class Dagtaak

    Private Sub New()
    End Sub

    Public Shared Function Uren(r As Rooster) As Double
      ' An empty schedule counts as a full 8 hours.
      If r.IsLeeg Then Return 8
      Dim u = (r.Einde - r.Begin).TotalHours
      ' Example: 8:00–16:30 is 8.5 h, and the half-hour break leaves 8.0 h.
      If u >= 6 Then u -= 0.5
      Return Math.Round(u, 2)
    End Function

  End Class

End Namespace
