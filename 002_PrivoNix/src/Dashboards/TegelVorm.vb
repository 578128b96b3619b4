' Defines the fixed codes for dashboard tile forms and number formats as string constants. Tile
' codes are paired with Dutch display names, which the label lookup and grouping check use.
Namespace Dashboards

  ''' <summary>Toegestane visualisatievormen voor een dashboardtegel.</summary>
  Public NotInheritable Class TegelVorm

    Public Const Kpi As String = "kpi"
    Public Const Lijn As String = "lijn"
    Public Const Staaf As String = "staaf"
    Public Const Balk As String = "balk"
    Public Const Ring As String = "ring"
    Public Const Tabel As String = "tabel"

    Public Shared ReadOnly Property Alle As IReadOnlyList(Of (Vorm As String, Naam As String)) = New List(Of (Vorm As String, Naam As String)) _
    From {
      (Kpi, "Kerncijfer"),
      (Lijn, "Lijngrafiek"),
      (Staaf, "Staafgrafiek"),
      (Balk, "Ranglijst"),
      (Ring, "Ringgrafiek"),
      (Tabel, "Tabel")
    }

    ''' <summary>
    ''' The private constructor blocks instances; only the shared members are used.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function Label(vorm As String) As String
      ' Unknown codes fall back to the code itself, so "taart" returns "taart". Matching is
      ' case-sensitive: "KPI" finds no name.
      Return Alle.Where(Function(v) v.Vorm = vorm).Select(Function(v) v.Naam).DefaultIfEmpty(vorm).First
    End Function

    ''' <summary>Of deze vorm naar meerdere rijen ge-group-by wordt.</summary>
    Public Shared Function Gegroepeerd(vorm As String) As Boolean
      ' Any value except exactly "kpi" counts as grouped, unknown codes included.
      Return vorm <> Kpi
    End Function

  End Class

  ''' <summary>Getalformaten voor dashboardmeetwaarden.</summary>
  Public NotInheritable Class Formaat

    Public Const Euro As String = "euro"
    Public Const Getal As String = "getal"
    Public Const Uren As String = "uren"
    Public Const Procent As String = "procent"
    Public Const Dagen As String = "dagen"

    Private Sub New()
    End Sub

  End Class

End Namespace
