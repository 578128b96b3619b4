' Shows a customer's linked Slack channel on the customer card, lets the user link or unlink a
' channel, and posts new messages into it. The constructor only builds the layout. The first
' attach to the visual tree triggers LaadAsync, which reads the stored link and the channel list,
' and then LaadBerichtenAsync fills the message list. Linking, unlinking, refreshing and posting
' all end by calling LaadBerichtenAsync again. The header text, the post button and the external
' heading callback are all recomputed from _kanaal there.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Relaties

''' <summary>Het Slack-paneel op de klantkaart: toont de berichten van het aan de klant gekoppelde kanaal en post erin.</summary>
Public Class SlackPaneel
    Inherits UserControl

    Private ReadOnly _diensten As Diensten
    Private ReadOnly _relatieId As Integer
    ''' <summary>
    ''' _koptekst may be Nothing; it receives "Slack" or "Slack · #name" each time the messages
    ''' reload.
    ''' </summary>
    Private ReadOnly _klant As String, _koptekst As Action(Of String)
    Private ReadOnly _kanaalTekst As TextBlock, _kanalen As ComboBox, _berichten As StackPanel
    Private ReadOnly _nieuw As TextBox, _posten As Button, _melding As TextBlock
    ''' <summary>
    ''' _kanaal holds the currently linked channel. An empty Id means no link, and a default tuple
    ''' holds Nothing, which VB's = also treats as equal to "". _geladen makes the initial load run
    ''' once per control.
    ''' </summary>
    Private _kanaal As (Id As String, Naam As String), _geladen As Boolean

    Public Sub New(diensten As Diensten, relatieId As Integer, klant As String, koptekst As Action(Of String))
        _diensten = diensten : _relatieId = relatieId : _klant = klant : _koptekst = koptekst

        _kanaalTekst = Kaart.CreateTextBlock("", "SectionTitle")
        _kanalen = New ComboBox With {.MinWidth = 260, .PlaceholderText = Vt("Kies een Slack-kanaal…")}
        _berichten = New StackPanel With {.Spacing = 8}
        _nieuw = New TextBox With {.AcceptsReturn = True, .TextWrapping = TextWrapping.Wrap, .MinHeight = 60,
                                   .Watermark = "Bericht in het kanaal van deze klant…"}
        _posten = New Button With {.Content = Vt("Posten", "slack")}
        _melding = Kaart.CreateTextBlock("", "Muted")
        _posten.Classes.Add("Primary") : _melding.TextWrapping = TextWrapping.Wrap

        Dim koppel = New Button With {.Content = "Koppelen"} : koppel.Classes.Add("Secondary")
        AddHandler koppel.Click, AddressOf KoppelKlik
        Dim los = New Button With {.Content = "Loskoppelen"} : los.Classes.Add("Secondary")
        AddHandler los.Click, AddressOf LosMaken
        Dim vernieuw = New Button With {.Content = "Vernieuwen"} : vernieuw.Classes.Add("Secondary")
        AddHandler vernieuw.Click, AddressOf VernieuwenKlik
        AddHandler _posten.Click, AddressOf PostKlik

        Dim koppelRij = New WrapPanel With {.Orientation = Orientation.Horizontal}
        For Each c As Control In New Control() {_kanalen, koppel, los, vernieuw}
            c.Margin = New Thickness(0, 0, 8, 6) : koppelRij.Children.Add(c)
        Next

        ' The compose row puts the text box in the stretching first column, an 8-pixel gap, and
        ' the post button in an Auto column aligned to the bottom of a multi-line box.
        Dim schrijf = New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,8,Auto"),
                                     .Margin = New Thickness(0, 8, 0, 8)}
        schrijf.Children.Add(_nieuw)
        _posten.VerticalAlignment = VerticalAlignment.Bottom : Grid.SetColumn(_posten, 2) : schrijf.Children.Add(_posten)

        Dim inhoud = New StackPanel With {.Spacing = 6}
        inhoud.Children.Add(_kanaalTekst) : inhoud.Children.Add(koppelRij) : inhoud.Children.Add(_melding)
        inhoud.Children.Add(schrijf) : inhoud.Children.Add(_berichten)
        Content = New ScrollViewer With {.Content = inhoud, .Padding = New Thickness(0, 0, 14, 0)}

        ' Loading waits until the control is attached, so no Slack calls happen for cards that are
        ' never shown.
        AddHandler AttachedToVisualTree, AddressOf Bij
    End Sub

    ''' <summary>
    ''' Builds a match key by lowercasing and keeping only letters and digits. For example, "De
    ''' Vries B.V." becomes "devriesbv", so punctuation and spacing differences in channel names
    ''' don't matter.
    ''' </summary>
    Private Shared Function Stukje(t As String) As String
        Dim v = If(t, "").ToLowerInvariant()
        Return New String(v.Where(Function(ch) Char.IsLetterOrDigit(ch)).ToArray())
    End Function

    Private Shared Function Bericht(b As SlackBericht) As Control
        Dim blok = New StackPanel With {.Spacing = 2}
        Dim kop = New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        kop.Children.Add(New TextBlock With {.Text = b.Wie, .FontWeight = FontWeight.SemiBold})
        ' Messages from today show only the time, such as 14:05. Older ones show the full date
        ' plus time.
        kop.Children.Add(New TextBlock With {.Text = If(b.Tijd.Date = Date.Today, b.Tijd.ToString("HH:mm"), b.Tijd.ToString("dd/MM/yyyy HH:mm")),
                                             .FontSize = 11.5, .Foreground = Thema.Borstel("#5F6773"),
                                             .VerticalAlignment = VerticalAlignment.Bottom})
        ' The reply count appears only when the message has at least one reply.
        If b.Antwoorden > 0 Then _
            kop.Children.Add(New TextBlock With {.Text = VtF($"{b.Antwoorden} antwoorden"), .FontSize = 11.5,
                                                 .Foreground = Thema.Borstel("#0A72C2"), .VerticalAlignment = VerticalAlignment.Bottom})
        blok.Children.Add(kop)
        blok.Children.Add(New SelectableTextBlock With {.Text = b.Tekst, .TextWrapping = TextWrapping.Wrap})
        Return New Border With {.Child = blok, .Padding = New Thickness(12, 8), .CornerRadius = New CornerRadius(8),
                                .Background = Thema.Borstel("#F7F8FA"), .BorderBrush = Thema.Borstel("#E3E7EC"),
                                .BorderThickness = New Thickness(1)}
    End Function

    ''' <summary>
    ''' Async Sub because it is an event handler. The flag is set before awaiting, so a reattach
    ''' during loading does not start a second load.
    ''' </summary>
    Private Async Sub Bij(s As Object, e As VisualTreeAttachmentEventArgs)
        If _geladen Then Return
        _geladen = True
        Await LaadAsync()
    End Sub

    Private Async Function LaadAsync() As Task
        ' Without a bot token, nothing is read and posting stays disabled. The message list is
        ' never filled in this case.
        If Not _diensten.Slack.HeeftToken Then
            _kanaalTekst.Text = "Geen bot-token"
            _melding.Text = "Met enkel een webhook kan de ERP meldingen posten, maar geen kanaal per klant lezen. Vul een bot-token in bij Instellingen."
            _posten.IsEnabled = False
            Return
        End If
        Dim kanalen As List(Of SlackKanaal)
        Try
            _kanaal = Await _diensten.SlackInstellingen.KanaalVanRelatieAsync(_relatieId)
            kanalen = Await _diensten.Slack.KanalenAsync()
            _kanalen.ItemsSource = kanalen
            ' Preselects the stored channel if it still appears in the list. Otherwise the
            ' selection is cleared.
            _kanalen.SelectedItem = kanalen.FirstOrDefault(Function(k) k.Id = _kanaal.Id)
            ' A name-based guess is tried only when no link exists at all. Keys shorter than 4
            ' characters are skipped to avoid matching almost any channel. The guess only selects
            ' it in the combo box; nothing is saved until Koppelen is clicked.
            If _kanalen.SelectedItem Is Nothing AndAlso _kanaal.Id = "" Then
                Dim sleutel = Stukje(_klant)
                If sleutel.Length >= 4 Then _kanalen.SelectedItem = kanalen.FirstOrDefault(Function(k) Stukje(k.Naam).Contains(sleutel))
            End If
        Catch ex As Exception
            _melding.Text = Vt("Slack-kanalen lezen lukte niet: ") & ex.Message
        End Try
        Await LaadBerichtenAsync()
    End Function

    ''' <summary>
    ''' Passing Nothing unlinks by storing empty id and name.
    ''' </summary>
    Private Async Function KoppelAsync(k As SlackKanaal) As Task
        Try
            ' The bot joins a channel it is not yet a member of before the link is saved. A
            ' non-empty error string stops everything, so no link is stored to a channel the bot
            ' cannot read.
            If k IsNot Nothing AndAlso Not k.IsLid Then
                Dim fout = Await _diensten.Slack.KanaalInAsync(k.Id)
                If fout <> "" Then : _melding.Text = fout : Return : End If
                ' Marks the cached list item, so relinking the same item does not join again.
                k.IsLid = True
            End If
            Await _diensten.SlackInstellingen.KoppelAsync(_relatieId, If(k?.Id, ""), If(k?.Naam, ""))
            _kanaal = If(k Is Nothing, ("", ""), (k.Id, k.Naam))
            _melding.Text = If(k Is Nothing, "Losgekoppeld.", VtF($"Gekoppeld aan #{k.Naam}, voor iedereen die deze klant opent."))
            Await LaadBerichtenAsync()
        Catch ex As Exception
            _melding.Text = Vt("Koppelen lukte niet: ") & ex.Message
        End Try
    End Function

    Private Async Function LaadBerichtenAsync() As Task
        ' The list is cleared and the header and post button are reset first, so an unlinked state
        ' never shows stale messages.
        _berichten.Children.Clear()
        _kanaalTekst.Text = If(_kanaal.Id = "", "Nog geen Slack-kanaal gekoppeld", "#" & _kanaal.Naam)
        _posten.IsEnabled = _kanaal.Id <> ""
        _koptekst?.Invoke(If(_kanaal.Id = "", "Slack", "Slack · #" & _kanaal.Naam))
        If _kanaal.Id = "" Then
            _berichten.Children.Add(Kaart.CreateTextBlock("Kies hierboven het Slack-kanaal van deze klant en klik op Koppelen.", "Muted")) : Return
        End If
        _berichten.Children.Add(Kaart.CreateTextBlock("Berichten laden…", "Muted"))
        ' Asks for up to 50 messages. The "loading" placeholder is replaced once the result
        ' arrives.
        Dim resultaat = Await _diensten.Slack.BerichtenAsync(_kanaal.Id, 50)
        _berichten.Children.Clear()
        ' A non-empty Melding from the result is shown instead of any messages.
        If resultaat.Melding <> "" Then : _berichten.Children.Add(Kaart.CreateTextBlock(resultaat.Melding, "Muted")) : Return : End If
        If resultaat.Berichten.Count = 0 Then _berichten.Children.Add(Kaart.CreateTextBlock("Nog geen berichten in dit kanaal.", "Muted"))
        For Each b In resultaat.Berichten : _berichten.Children.Add(Bericht(b)) : Next
    End Function

    Private Async Function PostAsync() As Task
        ' Whitespace-only input, or no linked channel, does nothing.
        Dim t = If(_nieuw.Text, "").Trim() : If t = "" OrElse _kanaal.Id = "" Then Return
        ' Disabled during the call to prevent double posts.
        _posten.IsEnabled = False
        Try
            Dim fout = Await _diensten.Slack.PostAsync(_kanaal.Id, t)
            ' On failure, the typed text is kept so the user can retry. The Return still runs the
            ' Finally block, which re-enables the button.
            If fout <> "" Then : _melding.Text = Vt("Posten lukte niet: ") & fout : Return : End If
            _nieuw.Text = "" : _melding.Text = ""
            Await LaadBerichtenAsync()
        Finally
            ' Re-enabled only while a channel is linked, matching the rule in LaadBerichtenAsync.
            _posten.IsEnabled = _kanaal.Id <> ""
        End Try
    End Function

    Private Async Sub KoppelKlik(s As Object, e As RoutedEventArgs)
        Await KoppelAsync(TryCast(_kanalen.SelectedItem, SlackKanaal))
    End Sub
    Private Async Sub LosMaken(s As Object, e As RoutedEventArgs)
        Await KoppelAsync(Nothing)
    End Sub
    Private Async Sub VernieuwenKlik(s As Object, e As RoutedEventArgs)
        Await LaadBerichtenAsync()
    End Sub
    Private Async Sub PostKlik(s As Object, e As RoutedEventArgs)
        Await PostAsync()
    End Sub
End Class
