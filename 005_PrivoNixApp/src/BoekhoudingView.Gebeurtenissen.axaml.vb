' Event handlers for the bookkeeping view that open the selected log row's content, load the log
' when the "Logboek" tab is chosen, save, and test the connection. The connection test writes its
' result to _iMelding and, if the message holds an http(s) URL, stores that URL in _iLink.Tag and
' shows _iLink. The link handler reads that Tag, so it only acts after a test has found a link.
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports PrivoNix.Boekhouding

Partial Public Class BoekhoudingView
    Inherits UserControl

    ''' <summary>
    ''' Unlike the button handler below, a tap on a row without content does nothing and shows no
    ''' hint.
    ''' </summary>
    Private Async Sub ToonInhoud(sender As Object, e As TappedEventArgs)
        Dim regel = TryCast(_lGrid.SelectedItem, BoekhoudLogRegel)

        If regel IsNot Nothing AndAlso regel.HeeftInhoud Then
            Await ToonInhoudAsync(regel)
        End If
    End Sub

    Private Async Sub OnInhoudBekijkenClick(sender As Object, e As RoutedEventArgs)
        Dim regel = TryCast(_lGrid.SelectedItem, BoekhoudLogRegel)

        If regel IsNot Nothing AndAlso regel.HeeftInhoud Then
            Await ToonInhoudAsync(regel)
        Else
            _lMelding.Text = "Kies een regel met inhoud."
        End If
    End Sub

    Private Async Sub LogboekSelectieWijzig(sender As Object, e As SelectionChangedEventArgs)
        Dim tabblad = TryCast(_tabs.SelectedItem, TabItem)
        ' A missing tab or header yields Nothing, which VB compares as an empty string, so the
        ' handler returns.
        If tabblad?.Header?.ToString() <> "Logboek" Then Return
        Await LaadLogboekAsync()
    End Sub

    Private Async Sub OnSaveClick(sender As Object, e As RoutedEventArgs)
        Await BewaarAsync()
    End Sub

    ''' <summary>
    ''' toont/werkt de weergave tekst "verbinding testen ...";
    ''' vervangt eventueel de weergave door een een werkbare link
    ''' </summary>
    Private Async Sub OnTestConnectionClick(sender As Object, e As RoutedEventArgs)
        Dim k = Koppeling
        If k Is Nothing Then Return
        _iMelding.Text = "Testen…"
        Dim melding = Await _diensten.Boekhouding.TestAsync(k.Bedrijf)
        ' VB treats Nothing as equal to "", so a null or empty result both count as success.
        _iMelding.Text = If(melding = "", "Verbinding gelukt.", melding)
        Dim m = Text.RegularExpressions.Regex.Match(If(melding, ""), "https?://\S+")
        _iLink.IsVisible = m.Success
        ' Trailing punctuation is stripped repeatedly, so a match ending in ")." loses both
        ' characters.
        _iLink.Tag = If(m.Success, m.Value.TrimEnd("."c, ","c, ")"c), Nothing)

    End Sub

    ''' <summary> opent de met Verbindingsstatus geplaatste link </summary>
    Private Async Sub OnCopyLinkClick(sender As Object, e As RoutedEventArgs)
        Dim link = TryCast(_iLink.Tag, String)
        ' The Tag is Nothing when the last test found no URL.
        If String.IsNullOrEmpty(link) Then Return
        Try
            Dim klembord = TopLevel.GetTopLevel(Me)?.Clipboard
            If klembord IsNot Nothing Then Await klembord.SetTextAsync(link)
            Process.Start(New ProcessStartInfo(link) With {.UseShellExecute = True})
        Catch ex As Exception
            ' The error is appended to the test message rather than replacing it; a clipboard
            ' failure also ends here, before the link is opened.
            _iMelding.Text &= VertaalFuncties.Vt(" (De link openen lukte niet: ") & ex.Message & ")"
        End Try
    End Sub

End Class
