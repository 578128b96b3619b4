' Declares load and save of VerwerkRegels, a weekly processing read built from Tikkingen, and
' per-day booking.
Namespace Uren

   Public Interface IUrenVerwerking

      ' Verwerkingsregels
      Function VerwerkRegelsAsync() As Task(Of VerwerkRegels)

      Function BewaarVerwerkRegelsAsync(r As VerwerkRegels) As Task

      ' Modaal
      Function WeekAsync(maandag As Date, tikkingen As IEnumerable(Of Tikking)) As Task(Of Weekverwerking)

      ''' <summary>
      ''' Vervang decides whether the day's existing booking is replaced.
      ''' </summary>
      Function BoekDagAsync(d As DagVoorstel, vervang As Boolean) As Task(Of String)

   End Interface

End Namespace
