Imports Avalonia.Controls
Imports PrivoNix.Eigen

Public Module EigenTabbladen

    ' Voegt de zelfgemaakte tabbladen (eigen tabellen) die aan deze koppeling zijn
    ' gekoppeld als extra tabbladen bij aan een bestaande tabelweergave. De inhoud
    ' van een tabblad wordt pas geladen wanneer het voor het eerst geselecteerd wordt.
    Public Async Function VoegToeAsync(diensten As Diensten, tabs As TabControl, koppeling As String,
            relatieId As Integer?, projectId As String, pagina As Func(Of Control)) As Task
        Dim tabellen As List(Of EigenTabel)
        ' If loading the tables fails for any reason, no extra tabs are added and the method
        ' returns without an error.
        Try
            tabellen = (Await diensten.EigenTabellen.TabellenAsync(False, Nothing)).Where(Function(t) t.Koppeling = koppeling).ToList()
        Catch
            Return
        End Try
        For Each t In tabellen
            Dim tabblad As New TabItem With {.Header = t.Naam, .FontSize = 14}
            tabblad.Tag = "eigen:" & t.Sleutel
            Dim inhoud As New ContentControl With {.Content = Kaart.CreateTextBlock("Laden…", "Muted")}
            tabblad.Content = inhoud
            ' Each iteration gets its own flag, tab and table, so every handler tracks only its
            ' own tab and builds its view at most once.
            Dim geladen = False
            AddHandler tabblad.PropertyChanged, Sub(s, e)
                ' PropertyChanged fires for every property, so only continue when IsSelected has
                ' just become true for a tab that is not loaded yet.
                If e.Property IsNot TabItem.IsSelectedProperty OrElse Not tabblad.IsSelected OrElse geladen Then Return
                geladen = True
                ' The callback keeps the header in step with the count. For example, n = 3 gives
                ' "Naam (3)", and 0 or less shows the name alone.
                inhoud.Content = New EigenTabelView(diensten, t, relatieId, projectId,
                    pagina, Sub(n) tabblad.Header = If(n > 0, $"{t.Naam} ({n})", t.Naam))
            End Sub
            tabs.Items.Add(tabblad)
            ' Handig voor documentatie en screenshots: een eigen tabblad rechtstreeks openen
            If Environment.GetEnvironmentVariable("TALTENIX_EIGEN") = t.Sleutel Then
                ' The tab is selected after a 1500 ms delay, posted to the UI thread. This only
                ' happens when the variable equals this table's key.
                Avalonia.Threading.Dispatcher.UIThread.Post(
                    Async Sub()
                        Await System.Threading.Tasks.Task.Delay(1500)
                        tabs.SelectedItem = tabblad
                    End Sub)
            End If
        Next
    End Function

End Module
