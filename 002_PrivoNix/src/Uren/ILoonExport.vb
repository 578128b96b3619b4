' Declares the LoonProfiel load and save calls, a per-month read built with a profiel, and month
' lock and unlock calls keyed by jaar and maand.
Namespace Uren

   Public Interface ILoonExport

      Function LoonProfielAsync() As Task(Of LoonProfiel)

      Function BewaarLoonProfielAsync(p As LoonProfiel) As Task

      Function LoonMaandAsync(jaar As Integer, maand As Integer, p As LoonProfiel) As Task(Of LoonMaand)

      ''' <summary>
      ''' Locking records a file name, an hour total and a line count for that month; unlocking
      ''' takes a reden instead.
      ''' </summary>
      Function VergrendelAsync(jaar As Integer, maand As Integer, bestand As String, uren As Double, lijnen As Integer) As Task

      Function OntgrendelAsync(jaar As Integer, maand As Integer, reden As String) As Task

   End Interface

End Namespace
