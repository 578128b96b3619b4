Namespace Documenten

Public Class ArtikelPrijzen
  Public Property Kostprijs As Double
  Public Property Catalogusprijs As Double
  Public Property Verkoopprijs1 As Double
  Public Property Verkoopprijs2 As Double
  Public Property Verkoopprijs3 As Double
  Public Property GroepToeslag As Double

  Public Property GroepKorting1 As Double
  Public Property GroepKorting2 As Double
  Public Property GroepKorting3 As Double
  Public Property GroepKorting4 As Double
  Public Property GroepKorting5 As Double

  ''' <summary>
  ''' De Klantgebonden afspraakprijs uit de rij.
  ''' Als deze ingevuld is en de afspraak geldt dan is dit de te nemen prijs
  ''' (met korting etc.).
  ''' </summary>
  Public Property Afspraakprijs() As Double?

  ''' <summary>
  ''' Korting van de kortingsgroep in Prijsbepaling
  ''' </summary>
  Public Function GroepKorting(groep As Integer) As Double
    ' Groups 1 to 5 map to GroepKorting1 to GroepKorting5. Any other number, including 0 or a
    ' negative, returns 0, so it gives no discount.
    Select Case groep
      Case 1 : GroepKorting = GroepKorting1
      Case 2 : GroepKorting = GroepKorting2
      Case 3 : GroepKorting = GroepKorting3
      Case 4 : GroepKorting = GroepKorting4
      Case 5 : GroepKorting = GroepKorting5
      Case Else
        Return 0
    End Select
  End Function

End Class

End Namespace
