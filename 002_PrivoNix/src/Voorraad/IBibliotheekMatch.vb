' Declares library matching and price-change reads for articles identified by (artId, artType)
' pairs, plus a stock-article count.
Namespace Voorraad


   Public Interface IBibliotheekMatch

      ' Bibliotheekartikels matchen
      Function MatchenMetBibliotheekAsync(artikels As IEnumerable(Of (artId As Integer, artType As Integer)), velden As Matchvelden) As Task(Of Matchresultaat)

      ' Laatste prijswijzigingen condities
      Function PrijswijzigingenAsync(artikels As IEnumerable(Of (artId As Integer, artType As Integer))) As Task(Of List(Of Prijswijziging))

      ''' <summary>
      ''' Returns only a count.
      ''' </summary>
      Function AantalVoorraadartikelsAsync() As Task(Of Integer)

   End Interface

End Namespace
