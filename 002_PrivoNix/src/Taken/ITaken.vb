' Declares the TaakWie and TaakStaat filters and the ITaken contract for listing, loading, saving
' and finishing tasks. The caller identifies itself through ikId, ikNaam and ikLogin, and saving
' returns a DocumentResultaat.
Imports PrivoNix.Documenten

Namespace Taken

   ''' <summary>
   ''' Mij and IkBetrokken equal Mijn (0); Gemaakt and IkGemaakt equal DoorMij (1).
   ''' </summary>
   Public Enum TaakWie
      Mijn
      DoorMij
      Iedereen
      Mij = Mijn
      IkBetrokken = Mijn
      Gemaakt = DoorMij
      IkGemaakt = DoorMij
   End Enum

   ''' <summary>
   ''' Klaar is an alias of Afgewerkt (1), and Alles is 2.
   ''' </summary>
   Public Enum TaakStaat
      Open
      Afgewerkt
      Alles
      Klaar = Afgewerkt
   End Enum

   Public Interface ITaken

      Function KeuzesAsync() As Task(Of TaakKeuzes)

      Function LijstAsync(filter As TaakFilter, ikId As Integer, ikNaam As String, ikLogin As String) As Task(Of List(Of Taak))

      Function HaalAsync(id As String) As Task(Of Taak)

      Function BewaarAsync(t As Taak) As Task(Of DocumentResultaat)

      ''' <summary>
      ''' A single call handles both directions through klaar.
      ''' </summary>
      Function AfwerkenAsync(id As String, klaar As Boolean) As Task

      Function NaarWerkbonAsync(ticketId As String, werkbon As String) As Task

      Function MijnAantalAsync(ikId As Integer, ikNaam As String) As Task(Of (open As Integer, overtijd As Integer, laatste As String))

   End Interface

End Namespace
