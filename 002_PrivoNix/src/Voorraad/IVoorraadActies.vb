' Declares stock actions on articles identified by (artId, artType): weighted cost prices,
' automatic default locations, place edits, and cancellable searches. Computed Prijswijziging rows
' can be applied back with KostprijzenToepassenAsync.
Namespace Voorraad

   Public Interface IVoorraadActies

      ' Gewogen kostprijzen
      Function GewogenKostprijzenAsync(artikels As IEnumerable(Of (artId As Integer, artType As Integer)), van As Date, tot As Date, ookGeblokkeerd As Boolean) As Task(Of List(Of Prijswijziging))

      ''' <summary>
      ''' Takes the Prijswijziging type that GewogenKostprijzenAsync returns and reports an Integer.
      ''' </summary>
      Function KostprijzenToepassenAsync(wijzigingen As IEnumerable(Of Prijswijziging)) As Task(Of Integer)

      ' Standaardlocaties
      Function StandaardlocatieAutomatischAsync(alleenTellen As Boolean) As Task(Of Integer)

      ' Plaatsen
      Function VanLocatieVerwijderenAsync(artId As Integer, artType As Integer, locatieId As Integer, plaats As String) As Task(Of String)

      ''' <summary>
      ''' A place is identified by article, location and the place text being changed.
      ''' </summary>
      Function PlaatsWijzigenAsync(artId As Integer, artType As Integer, locatieId As Integer, vanPlaats As String, naarPlaats As String) As Task(Of String)

      ' Zoeken
      Function ZoekSnelAsync(tekst As String, maximum As Integer, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of VoorraadRij))

      ''' <summary>
      ''' An omitted annuleer is the default token, which never cancels.
      ''' </summary>
      Function MutatiesAsync(f As MutatieFilter, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of VoorraadMutatieRij))

   End Interface

End Namespace
