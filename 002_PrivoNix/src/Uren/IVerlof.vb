' Declares leave types, yearly leave rights per employee and looncode, and entry or removal of
' absences over a date range.
Namespace Uren

   Public Interface IVerlof

      ' Verlofsoorten
      Function VerlofSoortenAsync() As Task(Of List(Of VerlofSoort))

      Function BewaarVerlofSoortenAsync(soorten As IEnumerable(Of VerlofSoort)) As Task

      ' Verlofrechten
      Function VerlofJaarAsync(jaar As Integer) As Task(Of VerlofJaar)

      ''' <summary>
      ''' Uren is nullable, so the call can also store a right with no hour value.
      ''' </summary>
      Function BewaarRechtAsync(jaar As Integer, medewerkerId As Integer, looncode As Integer, uren As Double?) As Task

      ' Afwezigheid invoeren
      Function AfwezigheidAsync(invoer As AfwezigheidInvoer, proef As Boolean) As Task(Of AfwezigheidResultaat)

      ''' <summary>
      ''' Returns a count and a Fout string for the employees and date range removed.
      ''' </summary>
      Function WisAfwezigheidAsync(medewerkers As IEnumerable(Of Integer), van As Date, tot As Date, looncode As Integer) As Task(Of (aantal As Integer, Fout As String))

   End Interface

End Namespace
