' Declares group maintenance, group membership and mailing calls. Groups and members are addressed
' by Integer ids, and relaties are added or removed in bulk per groepId.
Namespace Relaties

   Public Interface IRelatieGroepen

      ' Groepenbeheer
      Function GroepenAsync() As Task(Of List(Of RelatieGroep))

      Function BewaarGroepAsync(g As RelatieGroep) As Task(Of Integer)

      Function VerwijderGroepAsync(id As Integer) As Task

      ' Leden
      Function LedenAsync(groepId As Integer) As Task(Of List(Of RelatieLid))

      ''' <summary>
      ''' Adding yields an Integer, while VerwijderenAsync returns a plain Task.
      ''' </summary>
      Function ToevoegenAsync(groepId As Integer, relatieIds As IEnumerable(Of Integer)) As Task(Of Integer)

      Function VerwijderenAsync(groepId As Integer, relatieIds As IEnumerable(Of Integer)) As Task

      Function GroepenVanAsync(relatieId As Integer) As Task(Of List(Of RelatieGroep))

      ' Mailings
      Function OntvangersAsync(d As MailingDoelgroep) As Task(Of MailingOntvangers)

      Function MailingGelogdAsync(onderwerp As String, doelgroep As String, aantal As Integer) As Task

      ''' <summary>
      ''' Maximum caps how many MailingLog entries come back.
      ''' </summary>
      Function MailingsAsync(maximum As Integer) As Task(Of List(Of MailingLog))

   End Interface

End Namespace
