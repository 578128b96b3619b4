Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Chat

''' <summary>
''' Het chatscherm: links de gesprekken van de aangemelde gebruiker, rechts de berichten van het
''' gekozen gesprek met een vak om te antwoorden. Een gekozen gesprek wordt als gelezen gemarkeerd.
''' </summary>
Public Class ChatView
    Inherits UserControl

    Private ReadOnly _d As Diensten
    Private ReadOnly _gesprekken As New ListBox With {.MinWidth = 260}
    Private ReadOnly _berichten As New StackPanel With {.Spacing = 10, .Margin = New Thickness(4, 4, 12, 4)}
    Private ReadOnly _scroller As New ScrollViewer
    Private ReadOnly _invoer As New TextBox With {.Watermark = "Bericht… (Enter = versturen)", .TextWrapping = TextWrapping.Wrap, .MinHeight = 36}
    Private ReadOnly _titel As TextBlock = Kaart.CreateTextBlock("", "SectionTitle")
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private _lijst As New List(Of ChatGesprek)
    Private _gesprekId As Integer
    ' A private conversation with a colleague (IChat.PriveAsync) is started from here.
    Private ReadOnly _prive As New ComboBox With {.PlaceholderText = "Nieuw gesprek met…", .MinWidth = 260, .HorizontalAlignment = HorizontalAlignment.Right}

    Public Sub New(d As Diensten)
        _d = d
        Dim rooster As New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,*"), .RowDefinitions = New RowDefinitions("Auto,*")}
        rooster.Children.Add(Kaart.CreateTextBlock("Chat", "PageTitle"))
        Grid.SetColumn(_prive, 1)
        rooster.Children.Add(_prive)
        AddHandler _prive.SelectionChanged,
            Async Sub(s, e)
                Dim ander = TryCast(_prive.SelectedItem, ComboBoxItem)?.Tag
                If ander Is Nothing Then Return
                _prive.SelectedItem = Nothing
                Try
                    Await LaadGesprekkenAsync(Await _d.Chat.PriveAsync(_d.Gebruiker.Id, CInt(ander)))
                Catch ex As Exception
                    _melding.Text = ex.Message
                End Try
            End Sub

        Grid.SetRow(_gesprekken, 1)
        _gesprekken.Margin = New Thickness(0, 12, 16, 0)
        rooster.Children.Add(_gesprekken)
        AddHandler _gesprekken.SelectionChanged,
            Sub(s, e)
                Dim g = TryCast(_gesprekken.SelectedItem, ListBoxItem)?.Tag
                If g IsNot Nothing Then LaadGesprekAsync(CInt(g))
            End Sub

        Dim rechts As New DockPanel With {.Margin = New Thickness(0, 12, 0, 0)}
        DockPanel.SetDock(_titel, Dock.Top)
        rechts.Children.Add(_titel)
        Dim onder As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto"), .Margin = New Thickness(0, 8, 0, 0)}
        onder.Children.Add(_invoer)
        Dim verstuur As New Button With {.Content = "Versturen", .Margin = New Thickness(8, 0, 0, 0), .VerticalAlignment = VerticalAlignment.Bottom}
        verstuur.Classes.Add("Primary")
        Grid.SetColumn(verstuur, 1)
        onder.Children.Add(verstuur)
        DockPanel.SetDock(onder, Dock.Bottom)
        rechts.Children.Add(onder)
        DockPanel.SetDock(_melding, Dock.Bottom)
        rechts.Children.Add(_melding)
        _scroller.Content = _berichten
        rechts.Children.Add(_scroller)
        Grid.SetRow(rechts, 1)
        Grid.SetColumn(rechts, 1)
        rooster.Children.Add(rechts)
        Content = rooster

        AddHandler verstuur.Click, Sub(s, e) VerstuurAsync()
        ' Shift+Enter stays a new line in the box.
        _invoer.AddHandler(KeyDownEvent, Sub(s As Object, e As KeyEventArgs)
                                             If e.Key = Key.Enter AndAlso Not e.KeyModifiers.HasFlag(KeyModifiers.Shift) Then
                                                 e.Handled = True
                                                 VerstuurAsync()
                                             End If
                                         End Sub, Interactivity.RoutingStrategies.Tunnel)
        LaadGesprekkenAsync(0)
    End Sub

    ''' <summary>Toont dit gesprek.</summary>
    Public Sub Open(gesprekId As Integer)
        LaadGesprekkenAsync(gesprekId)
    End Sub

    Private Async Function LaadGesprekkenAsync(kies As Integer) As Task
        Try
            ' The conversation with everyone always exists, so there is always someone to write to.
            Await _d.Chat.IedereenAsync(_d.Gebruiker.Id)
            _lijst = Await _d.Chat.GesprekkenAsync(_d.Gebruiker.Id)
            If _prive.Items.Count = 0 Then
                For Each g In (Await _d.Chat.GebruikersAsync()).Where(Function(x) x.Id <> _d.Gebruiker.Id)
                    _prive.Items.Add(New ComboBoxItem With {.Content = If(g.Naam <> "", g.Naam, g.Login), .Tag = g.Id})
                Next
            End If
        Catch ex As Exception
            _melding.Text = ex.Message
            Return
        End Try
        _gesprekken.Items.Clear()
        For Each g In _lijst
            Dim rij As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 10}
            rij.Children.Add(ChatUi.GesprekAvatar(g, _d.Gebruiker.Id))
            Dim tekst As New StackPanel With {.VerticalAlignment = VerticalAlignment.Center}
            tekst.Children.Add(New TextBlock With {.Text = g.Naam & If(g.Ongelezen > 0, $"  ({g.Ongelezen})", ""),
                                                   .FontWeight = If(g.Ongelezen > 0, FontWeight.Bold, FontWeight.SemiBold)})
            tekst.Children.Add(New TextBlock With {.Text = g.LaatsteTekst, .FontSize = 11.5, .MaxWidth = 200,
                                                   .TextTrimming = TextTrimming.CharacterEllipsis, .Foreground = Thema.Borstel("#5F6773")})
            rij.Children.Add(tekst)
            _gesprekken.Items.Add(New ListBoxItem With {.Content = rij, .Tag = g.Id})
        Next
        If _lijst.Count = 0 Then _melding.Text = Vt("Nog geen gesprekken.")
        Dim doel = If(kies <> 0, kies, If(_gesprekId <> 0, _gesprekId, _lijst.FirstOrDefault()?.Id))
        _gesprekken.SelectedItem = _gesprekken.Items.OfType(Of ListBoxItem)().FirstOrDefault(Function(i) CInt(i.Tag) = doel)
    End Function

    Private Async Function LaadGesprekAsync(id As Integer) As Task
        _gesprekId = id
        _titel.Text = If(_lijst.FirstOrDefault(Function(g) g.Id = id)?.Naam, "")
        Dim lijst As List(Of ChatBericht)
        Try
            lijst = Await _d.Chat.BerichtenAsync(id, _d.Gebruiker.Id)
            Await _d.Chat.GelezenAsync(id, _d.Gebruiker.Id)
        Catch ex As Exception
            _melding.Text = ex.Message
            Return
        End Try
        ' A slower load for an earlier choice must not overwrite the conversation chosen since.
        If id <> _gesprekId Then Return
        _berichten.Children.Clear()
        For Each b In lijst
            _berichten.Children.Add(Bericht(b))
        Next
        _scroller.ScrollToEnd()
        ChatMelder.Huidig?.Nu()
    End Function

    Private Function Bericht(b As ChatBericht) As Control
        Dim rij As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 10}
        rij.Children.Add(ChatUi.Avatar(b.VanNaam, b.VanId, 32))
        Dim kern As New StackPanel With {.Spacing = 2}
        kern.Children.Add(New TextBlock With {.Text = b.VanNaam & "  ·  " & ChatUi.KorteTijd(b.Verstuurd), .FontSize = 11.5, .Foreground = Thema.Borstel("#5F6773")})
        If b.IsAfbeelding AndAlso Not b.Verwijderd.HasValue Then kern.Children.Add(ChatUi.Afbeelding(_d.Chat, b.BijlageId.Value, 320, 200))
        If b.Tekst <> "" OrElse Not b.IsAfbeelding Then
            kern.Children.Add(New SelectableTextBlock With {.Text = If(b.Verwijderd.HasValue OrElse b.Tekst = "", b.Voorbeeld, b.Tekst),
                                                            .TextWrapping = TextWrapping.Wrap, .MaxWidth = 640,
                                                            .FontSize = If(ChatUi.EnkelEmoji(b.Tekst), 28, 13.5)})
        End If
        rij.Children.Add(kern)
        Return rij
    End Function

    Private Async Function VerstuurAsync() As Task
        Dim tekst = If(_invoer.Text, "").Trim()
        If tekst = "" OrElse _gesprekId = 0 Then Return
        _invoer.IsEnabled = False
        Try
            Dim b = Await _d.Chat.VerstuurAsync(_gesprekId, _d.Gebruiker.Id, tekst, Nothing)
            _invoer.Text = ""
            _berichten.Children.Add(Bericht(b))
            _scroller.ScrollToEnd()
            _melding.Text = ""
        Catch ex As Exception
            _melding.Text = ex.Message
        Finally
            _invoer.IsEnabled = True
            _invoer.Focus()
        End Try
    End Function

End Class
