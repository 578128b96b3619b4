' Declares relatie search, lookups by btw and by phone number, fiche load and save, numbering and
' postcode calls. The fiche is obtained from NieuwAsync or HaalAsync, and BewaarAsync takes it
' back.
Namespace Relaties

   ''' <summary>
   ''' The three base values are 0, 1 and 2. LeverancierBestellingen equals Leveranciers (2), so an
   ''' implementation cannot tell those two apart.
   ''' </summary>
   Public Enum RelatieFilter
      Alle
      Klanten
      Leveranciers
      Alles = Alle
      Klant = Klanten
      Leverancier = Leveranciers
      LeverancierBestellingen = Leveranciers
   End Enum

   Public Interface IRelaties

      ''' <summary>
      ''' When annuleer is omitted it is the default CancellationToken, which never signals
      ''' cancellation.
      ''' </summary>
      Function ZoekAsync(tekst As String, filter As RelatieFilter, inclusiefArchief As Boolean, maximum As Integer, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of RelatieKort))

      Function MetBtwAsync(btw As String) As Task(Of List(Of RelatieKort))

      Function MetTelefoonAsync(nummer As String) As Task(Of List(Of Beller))

      Function KeuzelijstenAsync() As Task(Of RelatieKeuzelijsten)

      Function NieuwAsync() As Task(Of RelatieFiche)

      Function HaalAsync(id As Integer) As Task(Of RelatieFiche)

      Function VolgendNummerAsync(leverancier As Boolean) As Task(Of String)

      Function BewaarAsync(fiche As RelatieFiche) As Task(Of BewaarResultaat)

      Function PostcodesAsync(land As Integer, postcode As String, gemeente As String) As Task(Of List(Of PostcodeGemeente))

   End Interface

End Namespace
