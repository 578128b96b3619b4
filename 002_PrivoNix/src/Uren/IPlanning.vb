' Declares week planning keyed by a Monday date, bulk plan and wipe calls over employees and days,
' week copying and hour budgets.
Namespace Uren

   Public Interface IPlanning

      Function PlanWeekAsync(maandag As Date) As Task(Of PlanWeek)

      ''' <summary>
      ''' Vervang selects whether existing planning is replaced; the tuple pairs a booking count
      ''' with fout.
      ''' </summary>
      Function PlanAsync(medewerkers As IEnumerable(Of Integer), dagen As IEnumerable(Of Date), projectId As String, omschrijving As String, vervang As Boolean) As Task(Of (boekingen As Integer, fout As String))

      Function WisPlanningAsync(medewerkers As IEnumerable(Of Integer), dagen As IEnumerable(Of Date), projectId As String) As Task(Of Integer)

      Function KopieerPlanWeekAsync(vanMaandag As Date, naarMaandag As Date) As Task(Of Integer)

      ''' <summary>
      ''' Extra defaults to Nothing when omitted.
      ''' </summary>
      Function UrenBudgetAsync(maandag As Date, Optional extra As IEnumerable(Of String) = Nothing) As Task(Of List(Of ProjectUrenBudget))

   End Interface

End Namespace
