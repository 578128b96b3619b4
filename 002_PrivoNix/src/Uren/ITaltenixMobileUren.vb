' Declares two contracts around a TaltenixMobileVerbinding. SyncAanmeldingAsync returns one, and
' the fetch calls take it as input. Fetched CloudRegistratie lines come from WachtlijstAsync and
' go back to BoekWachtlijstAsync or NegeerAsync.
Namespace Uren

   Public Interface ITaltenixMobileUren

      ''' <summary>
      ''' Both registration kinds are fetched unless a flag is set to False.
      ''' </summary>
      Function OphalenAsync(v As TaltenixMobileVerbinding, Optional tijdsregistraties As Boolean = True, Optional jobregistraties As Boolean = True) As Task(Of OphaalResultaat)

      Function SyncAanmeldingAsync() As Task(Of TaltenixMobileVerbinding)

      ''' <summary>
      ''' Besides the connection it takes a cloud connection string, and it returns the result
      ''' together with a Fout string.
      ''' </summary>
      Function OphalenTestAsync(v As TaltenixMobileVerbinding, cloudConnectionString As String, Optional tijdsregistraties As Boolean = True, Optional jobregistraties As Boolean = True) As Task(Of (resultaat As OphaalResultaat, Fout As String))

      ''' <summary>
      ''' By default only lines not yet handled are requested.
      ''' </summary>
      Function WachtlijstAsync(Optional ookAfgehandeld As Boolean = False) As Task(Of List(Of CloudRegistratie))

      ''' <summary>
      ''' Returns the number of bookings and a list of strings named fouten.
      ''' </summary>
      Function BoekWachtlijstAsync(lijnen As IEnumerable(Of CloudRegistratie)) As Task(Of (boekingen As Integer, fouten As List(Of String)))

      ''' <summary>
      ''' One call serves both values of negeren for the given ids.
      ''' </summary>
      Function NegeerAsync(ids As IEnumerable(Of Integer), negeren As Boolean) As Task

   End Interface

   ''' <summary>
   ''' A separate contract from ITaltenixMobileUren, though both take the same
   ''' TaltenixMobileVerbinding.
   ''' </summary>
   Public Interface ITaltenixMobilePlanning

      ''' <summary>
      ''' Takes a cloud connection string next to the connection, bounded by van and tot.
      ''' </summary>
      Function PlanningAsync(cloudConnectionString As String, v As TaltenixMobileVerbinding, van As Date, tot As Date) As Task(Of TaltenixMobilePlanning)

      Function KeuzesAsync(v As TaltenixMobileVerbinding) As Task(Of TaltenixMobileKeuzes)

      Function BewaarAfspraakAsync(v As TaltenixMobileVerbinding, a As TaltenixMobileAfspraak) As Task(Of Integer)

      Function VerwijderAfspraakAsync(v As TaltenixMobileVerbinding, id As Integer) As Task

   End Interface

End Namespace
