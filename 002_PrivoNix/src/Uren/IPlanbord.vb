' Declares the planbord read over a date span, moves and plans of PlanbordItems, and project and
' employee lookups. Times are nullable TimeSpans, and the write calls return a String.
Namespace Uren

   Public Interface IPlanbord

      Function PlanbordAsync(van As Date, dagen As Integer) As Task(Of Planbord)

      ''' <summary>
      ''' The cap defaults to 100 items when omitted.
      ''' </summary>
      Function InTePlannenAsync(Optional max As Integer = 100) As Task(Of List(Of PlanbordItem))

      Function VerplaatsAsync(item As PlanbordItem, naarMedewerker As Integer, naarDatum As Date, van As TimeSpan?, tot As TimeSpan?) As Task(Of String)

      Function PlanProjectAsync(projectId As String, medewerker As Integer, dagen As IEnumerable(Of Date), van As TimeSpan?, tot As TimeSpan?) As Task(Of String)

      Function WisProjectdagAsync(projectId As String, medewerker As Integer, dag As Date) As Task(Of String)

      ' Zoeken en medewerkers
      Function PlanbareProjectenAsync(tekst As String, Optional max As Integer = 60) As Task(Of List(Of PlanbordItem))

      ''' <summary>
      ''' Returns (id, naam) pairs for the requested employee ids.
      ''' </summary>
      Function MedewerkersAsync(ids As IEnumerable(Of Integer)) As Task(Of List(Of (id As Integer, naam As String)))

   End Interface

End Namespace
