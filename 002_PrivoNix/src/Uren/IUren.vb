' Declares the weekly hour-entry contract. Because it inherits ITikkingen, any implementation must
' also supply every time-punch import and booking member. Lines are read per medewerkerId and
' Monday date.
Namespace Uren

   Public Interface IUren
      Inherits ITikkingen

      Function KeuzesAsync() As Task(Of UrenKeuzes)

      ''' <summary>
      ''' Max defaults to 30 results.
      ''' </summary>
      Function ProjectenAsync(zoek As String, Optional max As Integer = 30) As Task(Of List(Of ProjectKeuze))

      Function ProjectStandaardAsync(projectId As String) As Task(Of ProjectStandaard)


      Function WeekAsync(medewerkerId As Integer, maandag As Date) As Task(Of UrenWeek)

      ''' <summary>
      ''' The returned volgnr, with medewerkerId and datum, is the triple that VerwijderAsync takes.
      ''' </summary>
      Function BewaarAsync(l As UrenLijn) As Task(Of (volgnr As Integer, Fout As String))

      Function VerwijderAsync(medewerkerId As Integer, datum As Date, volgnr As Integer) As Task(Of String)

      Function KopieerDagAsync(medewerkerId As Integer, van As Date, naar As Date) As Task(Of (Aantal As Integer, fout As String))

      ''' <summary>
      ''' A single sjabloon line is applied for the given employees and days, and the number created
      ''' is returned.
      ''' </summary>
      Function PloegAsync(sjabloon As UrenLijn, medewerkers As IEnumerable(Of Integer), dagen As IEnumerable(Of Date)) As Task(Of (aangemaakt As Integer, Fout As String))

      Function AfsluitenAsync(medewerkerId As Integer, maandag As Date, afsluiten As Boolean) As Task(Of String)

      Function WeekoverzichtAsync(maandag As Date) As Task(Of List(Of WeekStand))

   End Interface

End Namespace
