' Wires the settings screen's buttons to their async actions and imports a HubSpot token from a
' chosen appsettings.json. The import opens a single-file picker, reads the root property
' HubspotApiKey, keeps the value in _hubspotUitBingo, ticks ChkHubspot and reports the outcome in
' TxtHubspotStaat. Saving runs TestAsync first, then stores the filled-in settings, makes them
' current and restarts the window.
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports Avalonia.Markup.Xaml
Imports Avalonia.Platform.Storage
Imports PrivoNix.Contract
Imports System.IO
Imports System.Text.Json

Partial Public Class InstellingenView
    Inherits UserControl

    ' --- Overige koppelingen -------------------------------------------------

    ''' <summary>
    ''' Leest de HubSpot-token uit het BingoSync-bestand appsettings.json
    ''' en neemt die over in dit scherm.
    ''' Geeft de token terug; Nothing als er geen gekozen is.
    ''' </summary>
    Private Async Function HubspotUitBingoSyncAsync() As Task(Of String)
        ' Only reached outcomes write to this status text; having no top level or a cancelled
        ' picker returns Nothing silently.
        Dim uitleg = Me.FindControl(Of TextBlock)("TxtHubspotStaat")
        Dim tl = TopLevel.GetTopLevel(Me)
        If tl Is Nothing Then Return Nothing

        Dim bestanden = Await tl.StorageProvider.OpenFilePickerAsync(
            New FilePickerOpenOptions() With {
                .Title = "appsettings.json van BingoSync",
                .AllowMultiple = False,
                .FileTypeFilter = New FilePickerFileType() {
                    New FilePickerFileType("appsettings.json") With {
                        .Patterns = New String() {"*.json"}}}})
        If bestanden Is Nothing OrElse bestanden.Count = 0 Then Return Nothing

        Try
            Using stream As Stream = Await bestanden(0).OpenReadAsync()
                Using doc = Await JsonDocument.ParseAsync(stream)
                    Dim token As JsonElement
                    ' A missing property or a blank or whitespace value both give the message and
                    ' Nothing; a non-string value makes GetString throw, which the Catch below
                    ' handles.
                    If Not doc.RootElement.TryGetProperty("HubspotApiKey", token) OrElse
                            String.IsNullOrWhiteSpace(token.GetString()) Then
                        uitleg.Text = "In dat bestand staat geen HubspotApiKey."
                        Return Nothing
                    End If
                    ' The field is set only once a non-blank token has been found.
                    _hubspotUitBingo = token.GetString()
                End Using
            End Using
            Me.FindControl(Of CheckBox)("ChkHubspot").IsChecked = True
            uitleg.Text = "Token gevonden in BingoSync. Klik op Bewaren om het " &
                "(versleuteld) te bewaren."
            Return _hubspotUitBingo
        Catch ex As Exception
            ' Any open, parse or read failure shows its message, and the function then ends
            ' without a Return, yielding Nothing.
            uitleg.Text = "Lezen lukte niet: " & ex.Message
        End Try
    End Function

    Private Async Sub OnSlackMeldingenButtonClick(s As Object, e As RoutedEventArgs)
        Await Me.SlackMeldingenAsync()
    End Sub

    Private Async Sub OnSlackUitlegButtonClick(s As Object, e As RoutedEventArgs)
        Await Dialoog.VraagAsync(Me, "De Slack-app aanmaken (eenmalig, 5 minuten)",
            SlackUitleg, New String() {"Sluiten"})
    End Sub

    Private Async Sub OnHubspotImportButtonClick(s As Object, e As RoutedEventArgs)
        Await Me.HubspotUitBingoSyncAsync()
    End Sub

    Private Async Sub OnTestButtonClick(s As Object, e As RoutedEventArgs)
        Await Me.TestAsync()
    End Sub

    Private Async Sub OnTestEnvironmentButtonClick(s As Object, e As RoutedEventArgs)
        Await Me.TestomgevingAsync()
    End Sub

    Private Async Sub OnSaveButtonClick(s As Object, e As RoutedEventArgs)
        ' Nothing is stored and no restart happens unless TestAsync reports True.
        If Await Me.TestAsync() Then
            Me.Ingevuld().Bewaar()
            ' Ingevuld is called a second time here rather than reusing the value that was saved.
            Instellingen.Huidig = Me.Ingevuld()
            ' The restart is skipped when _venster is Nothing.
            Me._venster?.Herstart()
        End If
    End Sub

End Class
