' Declares WensStatus, WensenProbleem and WensReactieSoort and the IWensen contract. The contract
' covers setup checks, listing, detail, new wishes, votes, reactions and reviews, plus customer
' and key management. WensStatus is stored as a Byte. Both the status and problem enums give
' several names to each value.
Namespace Wensen

   ''' <summary>
   ''' The eight base values run from 0 to 7. Duplicaat, Samenvoegt and AlIngebouwd all equal
   ''' Samengevoegd (6), so naming a value as text may give any of its aliases.
   ''' </summary>
   Public Enum WensStatus As Byte

      Nieuw

      InOverweging

      Gepland

      InOntwikkeling

      Klaar

      NietAanvaard

      Samengevoegd

      Ingetrokken
      InWacht = Nieuw
      Bekeken = InOverweging
      InBehandeling = InOverweging
      Aanvaard = Gepland
      Ingepland = Gepland
      Geplaatst = InOntwikkeling
      InUitvoering = InOntwikkeling
      Geleverd = Klaar
      Uitgevoerd = Klaar
      Geweigerd = NietAanvaard
      Afgekeurd = NietAanvaard
      Duplicaat = Samengevoegd
      Samenvoegt = Samengevoegd
      AlIngebouwd = Samengevoegd
   End Enum

   ''' <summary>
   ''' The five base values run from 0 to 4. Geweigerd, ToegangGeweigerd and SleutelNietGoed equal
   ''' SleutelGeweigerd (2), and Tijdelijk equals Onbereikbaar (3).
   ''' </summary>
   Public Enum WensenProbleem

      Geen

      GeenSleutel

      SleutelGeweigerd

      Onbereikbaar

      Onbekend
      NietIngesteld = GeenSleutel
      Geweigerd = SleutelGeweigerd
      ToegangGeweigerd = SleutelGeweigerd
      SleutelNietGoed = SleutelGeweigerd
      NietBereikbaar = Onbereikbaar
      EindpuntNietBereikbaar = Onbereikbaar
      Tijdelijk = Onbereikbaar
   End Enum

   ''' <summary>
   ''' De soort van een reactie (WensReactie.Soort): vrije tekst, een statuswijziging, of het
   ''' samenvoegen naar een andere wens. Soort 2 is het publiceren (zie WensenTeksten.Geschiedenis).
   ''' </summary>
   Public Enum WensReactieSoort
      Normaal = 0
      Statuswijziging = 1
      SamenvoegenNaar = 3
   End Enum

   Public Interface IWensen

      Function IsIngesteldAsync() As Task(Of Boolean)

      ''' <summary>
      ''' Opnieuw defaults to False when omitted.
      ''' </summary>
      Function WieAsync(Optional opnieuw As Boolean = False) As Task(Of WensenAanmelding)

      Function LijstAsync() As Task(Of List(Of Wens))

      Function DetailAsync(id As Integer) As Task(Of WensDetail)

      Function NieuwAsync(wens As NieuweWens) As Task(Of Integer)

      ''' <summary>
      ''' One call handles both setting and removing a vote through aan, and returns an Integer.
      ''' </summary>
      Function StemAsync(id As Integer, aan As Boolean) As Task(Of Integer)

      Function ReageerAsync(id As Integer, tekst As String, door As String) As Task

      Function TeBeoordelenAsync() As Task(Of Integer)

      Function BeoordeelAsync(id As Integer, beoordeling As WensBeoordeling) As Task


      Function KlantenAsync() As Task(Of List(Of WensKlant))

      ''' <summary>
      ''' Both KlantNieuwAsync and NieuweSleutelAsync return a WensSleutel.
      ''' </summary>
      Function KlantNieuwAsync(bedrijf As String, contact As String, opmerking As String, beheerder As Boolean) As Task(Of WensSleutel)

      Function NieuweSleutelAsync(klantId As Integer) As Task(Of WensSleutel)

      Function KlantActiefAsync(klantId As Integer, actief As Boolean) As Task

   End Interface

End Namespace
