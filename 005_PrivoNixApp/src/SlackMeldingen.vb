Imports PrivoNix.Contract

''' <summary>Stuurt automatische Slack-meldingen via <see cref="SlackService"/> —
''' naar het in <c>Admin ▸ Slack ▸ Meldingen</c> gekozen kanaal of de
''' projectwebhook.</summary>
Public NotInheritable Class SlackMeldingen
    ''' <summary>
    ''' Maps each event name to its destination and a label: Item1 is a channel or the literal
    ''' "webhook", and Item2 is used only in log lines.
    ''' </summary>
    Private Shared _bestemmingen As Dictionary(Of String, (String, String))
    Private Shared _geladen As DateTime

    Private Sub New()
    End Sub

    ''' <summary>Vergeet de geladen bestemmingen (herladen bij de volgende melding) —
    ''' na het opslaan in <c>Admin ▸ Slack</c>.</summary>
    Public Shared Sub Vergeet()
        _bestemmingen = Nothing
    End Sub

    ''' <summary>Meldt <paramref name="tekst"/> voor de gebeurtenis
    ''' <paramref name="gebeurtenis"/> aan Slack — niets, zonder Slack-koppeling of
    ''' zonder bestemming. Fouten komen in een logbestand: meldingen raken de app niet.</summary>
    Public Shared Sub Meld(diensten As Diensten, gebeurtenis As String, tekst As String)
        If diensten?.Slack Is Nothing Then Return
        ' This call is not awaited, so the caller returns at once. MeldAsync catches its own
        ' exceptions, so failures end up in slack.log and never reach the caller.
        MeldAsync(diensten, gebeurtenis, tekst)
    End Sub

    ''' <summary>
    ''' Errors here are swallowed so that logging can never throw out of MeldAsync.
    ''' </summary>
    Private Shared Sub Log(regel As String)
        Try
            Dim map = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "PrivoNix")
            IO.Directory.CreateDirectory(map)
            IO.File.AppendAllText(IO.Path.Combine(map, "slack.log"),
                $"{Date.Now:yyyy-MM-dd HH:mm:ss}  {regel}{Environment.NewLine}")
        Catch
        End Try
    End Sub

    Private Shared Async Function MeldAsync(diensten As Diensten, gebeurtenis As String, tekst As String) As Task
        Try
            ' The destinations are reloaded at most every two minutes, or after Vergeet. For
            ' example, if they were loaded at 10:00, a notification at 10:03 reloads them.
            If _bestemmingen Is Nothing OrElse Date.Now - _geladen > TimeSpan.FromMinutes(2) Then
                _bestemmingen = Await diensten.SlackInstellingen.MeldingenAsync()
                _geladen = Date.Now
            End If
            Dim bestemming As (String, String) = Nothing
            ' An unknown event or a blank destination sends nothing.
            If Not _bestemmingen.TryGetValue(gebeurtenis, bestemming) OrElse
                    String.IsNullOrWhiteSpace(bestemming.Item1) Then Return
            Dim bericht = tekst & If(diensten.Gebruiker IsNot Nothing,
                $" _({diensten.Gebruiker.Naam})_", "")
            Dim fout As String
            If bestemming.Item1 = "webhook" Then
                fout = Await diensten.Slack.WebhookAsync(bericht)
            Else
                fout = Await diensten.Slack.PostAsync(bestemming.Item1, bericht)
            End If
            ' VB treats Nothing as equal to "", so both mean success.
            If fout <> "" Then Log($"{gebeurtenis} → {bestemming.Item2}: {fout}")
        Catch ex As Exception
            Log($"{gebeurtenis}: {ex.Message}")
        End Try
    End Function

End Class
