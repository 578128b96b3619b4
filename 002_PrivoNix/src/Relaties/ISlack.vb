' Declares two contracts. ISlack covers connection testing, channels, messages and webhook
' posting, and exposes whether a token and a webhook are present. ISlackInstellingen keeps
' (kanaalId, kanaalNaam) pairs, both per relatie and keyed by string for notifications.
Namespace Relaties

   Public Interface ISlack

      ''' <summary>
      ''' The tuple pairs an ok flag with a string named fout.
      ''' </summary>
      Function TestAsync() As Task(Of (ok As Boolean, fout As String))

      Function KanalenAsync() As Task(Of List(Of SlackKanaal))

      Function BerichtenAsync(kanaalId As String, maximum As Integer) As Task(Of SlackBerichten)

      Function PostAsync(kanaalId As String, tekst As String) As Task(Of String)

      Function WebhookAsync(tekst As String) As Task(Of String)

      Function KanaalInAsync(kanaalId As String) As Task(Of String)


      ReadOnly Property HeeftToken As Boolean

      ReadOnly Property HeeftWebhook As Boolean

   End Interface

   Public Interface ISlackInstellingen

      Function KanaalVanRelatieAsync(relatieId As Integer) As Task(Of (kanaalId As String, kanaalNaam As String))

      Function KoppelAsync(relatieId As Integer, kanaalId As String, kanaalNaam As String) As Task

      ''' <summary>
      ''' The shape returned here matches what BewaarMeldingenAsync takes, so the whole map can be
      ''' loaded, edited and saved back.
      ''' </summary>
      Function MeldingenAsync() As Task(Of Dictionary(Of String, (kanaalId As String, kanaalNaam As String)))

      Function BewaarMeldingenAsync(meldingen As Dictionary(Of String, (kanaalId As String, kanaalNaam As String))) As Task

   End Interface

End Namespace
