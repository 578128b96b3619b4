' Builds a notification card for one incoming chat message as an Avalonia Border, slides it in
' from the right and lets it close itself after a while. The constructor builds the whole visual
' tree and wires every handler. Each way of closing ends in Sluit, which animates the card out and
' then hands it back to the ChatMelder through Weg. The flags _vast and _dicht are shared between
' the timer, the reply flow and Sluit. A reply is sent through the Diensten chat service, after
' which the card confirms it and closes with the conversation marked as read.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Documents
Imports Avalonia.Controls.Shapes
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Interactivity
Imports Avalonia.Threading
Imports PrivoNix.Chat

''' <summary>
''' Meldings-popup voor een nieuw chatbericht: een kaart met afzender en
''' bericht. Klikken opent het gesprek, het kruisje sluit de popup, en er
''' kan direct geantwoord worden. Verdwijnt vanzelf na een paar seconden.
''' </summary>
Public Class ChatPopup
    Inherits Border

    Private ReadOnly _melder As ChatMelder
    Private ReadOnly _d As Diensten
    Private ReadOnly _bericht As ChatBericht
    Private ReadOnly _klok As DispatcherTimer
    ''' <summary>
    ''' Only the Antwoorden button sets this flag and nothing resets it, so once the reply row has
    ''' been opened the timer can no longer close the card.
    ''' </summary>
    Private _vast As Boolean   ' gebruiker is aan het antwoorden → geen auto-sluiten
    ''' <summary>
    ''' Makes Sluit run only once even when the timer, the close button, Escape and card clicks fire
    ''' close together, so Weg is scheduled at most once.
    ''' </summary>
    Private _dicht As Boolean

    ''' <summary>
    ''' The number of messages this card stands for; any value above 1 adds the "+ n" line below the
    ''' message.
    ''' </summary>
    Public ReadOnly Property Aantal As Integer

    Public Sub New(melder As ChatMelder, d As Diensten, b As ChatBericht, aantal As Integer)
        _melder = melder
        _d = d
        _bericht = b
        Me.Aantal = aantal

        TextElement.SetFontFamily(Me, ChatUi.Lettertype)
        Width = 380
        CornerRadius = New CornerRadius(14)
        Padding = New Thickness(0)
        BorderThickness = New Thickness(1)
        ClipToBounds = False
        ' Binding to the resource observable rather than assigning a brush lets the card follow
        ' later changes to the AppWhite and Line resources.
        Bind(BackgroundProperty, Me.GetResourceObservable("AppWhite"))
        Bind(BorderBrushProperty, Me.GetResourceObservable("Line"))
        BoxShadow = BoxShadows.Parse("0 10 30 0 #38000000")

        ' Schuif van rechts in beeld.
        Opacity = 0
        ' The start position is shifted 40 to the right, with a matching negative right margin so
        ' the width stays the same; the transitions below animate back to zero once the card is
        ' attached.
        Margin = New Thickness(40, 0, -40, 0)
        Dim tr As New Animation.Transitions()
        tr.Add(New Animation.DoubleTransition() With {.Property = Visual.OpacityProperty, .Duration = TimeSpan.FromMilliseconds(220)})
        tr.Add(New Animation.ThicknessTransition() With {.Property = Layoutable.MarginProperty, .Duration = TimeSpan.FromMilliseconds(260), .Easing = New Animation.Easings.CubicEaseOut()})
        Transitions = tr
        Cursor = New Cursor(StandardCursorType.Hand)

        ' Messages to everyone get a fixed orange accent and a megaphone icon; all other messages
        ' are coloured from the sender id.
        Dim aanIedereen = b.GesprekSoort = Gesprekssoort.BerichtAlleAlleen
        Dim accent = If(aanIedereen, "#DD6B20", ChatUi.KleurVan(b.VanId))

        Dim paneel As New DockPanel()

        Dim balk As New Border() With {.Width = 5, .CornerRadius = New CornerRadius(14, 0, 0, 14), .Background = Thema.Borstel(accent)}
        DockPanel.SetDock(balk, Dock.Left)
        paneel.Children.Add(balk)

        Dim kern As New StackPanel() With {.Spacing = 6, .Margin = New Thickness(12, 12, 12, 12)}
        paneel.Children.Add(kern)

        ' — kop: avatar, naam + regel, tijd, sluiten —
        Dim kop As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("Auto,*,Auto,Auto")}
        kop.Children.Add(ChatUi.Avatar(b.VanNaam, b.VanId, 36, "", False))

        Dim tekstkolom As New StackPanel() With {.Margin = New Thickness(10, 0, 6, 0), .VerticalAlignment = VerticalAlignment.Center}
        tekstkolom.Children.Add(New TextBlock() With {.Text = b.VanNaam, .FontWeight = FontWeight.SemiBold, .FontSize = 14, .TextTrimming = TextTrimming.CharacterEllipsis})
        ' The subtitle row is only added when Ondertitel returns a non-empty string.
        Dim regel = Ondertitel(b)
        If regel <> "" Then
            Dim regelRij As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 4}
            If aanIedereen Then regelRij.Children.Add(Iconen.Maak("megafoon", 12, accent))
            regelRij.Children.Add(New TextBlock() With {.Text = regel, .FontSize = 11.5, .Foreground = Thema.Borstel(If(aanIedereen, accent, "#5F6773")), .FontWeight = If(aanIedereen, FontWeight.SemiBold, FontWeight.Normal)})
            tekstkolom.Children.Add(regelRij)
        End If
        Grid.SetColumn(tekstkolom, 1)
        kop.Children.Add(tekstkolom)

        Dim tijd = Kaart.CreateTextBlock(b.Verstuurd.ToString("HH:mm"), "Muted")
        tijd.VerticalAlignment = VerticalAlignment.Top
        tijd.Margin = New Thickness(0, 2, 6, 0)
        Grid.SetColumn(tijd, 2)
        kop.Children.Add(tijd)

        Dim sluiten As New Button() With {.Content = Iconen.Maak("verwijder", 14, ""), .Padding = New Thickness(6), .VerticalAlignment = VerticalAlignment.Top}
        sluiten.Classes.Add("Ghost")
        ToolTip.SetTip(sluiten, "Sluiten")
        ' The close button marks its click as handled so it does not travel further up the tree.
        AddHandler sluiten.Click, Sub(s, e)
                                      e.Handled = True
                                      Sluit(False)
                                  End Sub
        Grid.SetColumn(sluiten, 3)
        kop.Children.Add(sluiten)
        kern.Children.Add(kop)

        ' Image messages rely on BijlageId having a value, because .Value is read without a check.
        If b.IsAfbeelding Then
            Dim afb = ChatUi.Afbeelding(d.Chat, b.BijlageId.Value, 220, 130)
            afb.HorizontalAlignment = HorizontalAlignment.Left
            afb.Margin = New Thickness(46, 0, 0, 0)
            kern.Children.Add(afb)
        End If
        ' Text is shown when the message has text or is not an image; when the text is empty it
        ' falls back to Voorbeeld. An image with a caption shows both, and an image without one
        ' shows only the image.
        If b.Tekst <> "" OrElse Not b.IsAfbeelding Then
            ' A message that ChatUi.EnkelEmoji accepts is drawn at 28 points instead of 13.5, and
            ' long text is cut off after four lines.
            kern.Children.Add(New TextBlock() With {
                .Text = If(b.Tekst <> "", b.Tekst, b.Voorbeeld),
                .TextWrapping = TextWrapping.Wrap, .MaxLines = 4, .TextTrimming = TextTrimming.WordEllipsis,
                .FontSize = If(ChatUi.EnkelEmoji(b.Tekst), 28, 13.5),
                .Margin = New Thickness(46, 0, 0, 0)})
        End If
        ' The count includes the shown message, so aantal 3 gives "+ 2 andere berichten" and
        ' aantal 2 uses the singular "+ 1 ander bericht".
        If aantal > 1 Then
            Dim tekst As String = If(aantal = 2, VtF($"+ {aantal - 1} ander bericht"), VtF($"+ {aantal - 1} andere berichten"))
            Dim meer = Kaart.CreateTextBlock(tekst, "Muted")
            meer.Margin = New Thickness(46, 0, 0, 0)
            kern.Children.Add(meer)
        End If

        ' — antwoord-zone, verborgen onder de primaire acties —
        Dim antwoordrij As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("*,Auto"), .Margin = New Thickness(46, 2, 0, 0), .IsVisible = False}
        Dim antwoordveld As New TextBox() With {.Watermark = "Antwoord… (Enter = versturen)", .FontSize = 13, .MinHeight = 34, .TextWrapping = TextWrapping.Wrap}
        antwoordrij.Children.Add(antwoordveld)
        Dim verstuur As New Button() With {.Content = Iconen.Maak("verstuur", 15, ""), .Margin = New Thickness(6, 0, 0, 0), .Padding = New Thickness(10, 6)}
        verstuur.Classes.Add("Primary")
        Grid.SetColumn(verstuur, 1)
        antwoordrij.Children.Add(verstuur)

        ' — primaire acties —
        Dim actierij As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 6, .Margin = New Thickness(40, 0, 0, 0)}
        Dim beantwoord As New Button() With {.Content = Rij("antwoord", "Antwoorden"), .Padding = New Thickness(8, 4)}
        beantwoord.Classes.Add("Ghost")
        Dim dubbel As New Button() With {.Content = Rij("chat", "Gesprek openen"), .Padding = New Thickness(8, 4)}
        dubbel.Classes.Add("Ghost")
        actierij.Children.Add(beantwoord)
        actierij.Children.Add(dubbel)
        kern.Children.Add(actierij)
        kern.Children.Add(antwoordrij)

        ' — terugmelding (verstuurd / fout) —
        Dim msg = Kaart.CreateTextBlock("", "Muted")
        msg.Margin = New Thickness(46, 0, 0, 0)
        msg.IsVisible = False
        kern.Children.Add(msg)

        ' Pins the card against auto-closing, swaps the action row for the reply row and puts the
        ' focus in the text box.
        AddHandler beantwoord.Click, Sub(s, e)
                                         e.Handled = True
                                         _vast = True
                                         actierij.IsVisible = False
                                         antwoordrij.IsVisible = True
                                         antwoordveld.Focus()
                                     End Sub
        ' Closes the card first, then asks the melder to open the conversation of this message.
        AddHandler dubbel.Click, Sub(s, e)
                                     e.Handled = True
                                     Sluit(False)
                                     _melder.Open(_bericht.GesprekId)
                                 End Sub

        ' — antwoord versturen —
        Dim versturing = Async Function() As Task
                             Dim t = If(antwoordveld.Text, "").Trim()
                             If t = "" Then Return
                             antwoordveld.IsEnabled = False
                             verstuur.IsEnabled = False
                             Try
                                 ' For any conversation other than a private one, the id of the
                                 ' original message is passed as the last argument; private
                                 ' replies pass Nothing.
                                 Await _d.Chat.VerstuurAsync(_bericht.GesprekId, _d.Gebruiker.Id, t, Nothing,
                                                             If(_bericht.GesprekSoort <> Gesprekssoort.Prive, CType(_bericht.Id, Integer?), Nothing))
                                 ' A failure while marking as read is swallowed, so a reply that
                                 ' was sent is never reported as failed.
                                 Try
                                     Await _d.Chat.GelezenAsync(_bericht.GesprekId, _d.Gebruiker.Id)
                                 Catch
                                 End Try
                                 antwoordrij.IsVisible = False
                                 msg.Text = "✓ Verstuurd"
                                 msg.IsVisible = True
                                 _melder.Nu()
                                 ' The confirmation stays visible for 1200 ms before Sluit(True)
                                 ' slides the card away.
                                 Await Task.Delay(1200)
                                 Sluit(True)
                             Catch ex As Exception
                                 msg.Text = ex.Message
                                 msg.IsVisible = True
                                 antwoordveld.IsEnabled = True
                                 verstuur.IsEnabled = True
                             End Try
                         End Function

        AddHandler verstuur.Click, Sub(s, e)
                                       e.Handled = True
                                       ' The task is not awaited, but versturing catches its own
                                       ' errors.
                                       versturing()
                                   End Sub
        ' Registered for the tunnel phase so this handler sees Enter before the TextBox does;
        ' Shift+Enter is left to the TextBox, and Escape closes the card.
        antwoordveld.AddHandler(KeyDownEvent, Sub(s As Object, e As KeyEventArgs)
                                                  If e.Key = Key.Enter AndAlso Not e.KeyModifiers.HasFlag(KeyModifiers.Shift) Then
                                                      e.Handled = True
                                                      versturing()
                                                  ElseIf e.Key = Key.Escape Then
                                                      e.Handled = True
                                                      Sluit(False)
                                                  End If
                                              End Sub, RoutingStrategies.Tunnel, False)
        ' Clicking anywhere on the card opens the conversation, except while the reply row is
        ' visible, so clicks in the reply area do not close it.
        AddHandler PointerPressed, Sub(s, e)
                                       If Not antwoordrij.IsVisible Then
                                           Sluit(False)
                                           _melder.Open(_bericht.GesprekId)
                                       End If
                                   End Sub

        Child = paneel

        ' Na een korte tijd verdwijnt de popup vanzelf — hover houdt 'm vast,
        ' en terwijl je antwoordt ook.
        _klok = New DispatcherTimer() With {.Interval = TimeSpan.FromSeconds(8)}
        AddHandler _klok.Tick, Sub(s, e)
                                   If Not _vast AndAlso Not IsPointerOver Then Sluit(False)
                               End Sub
        ' The end values are posted at Background priority so the hidden start state is processed
        ' first and the transitions have something to animate from; the timer starts here, so the
        ' countdown begins when the card is shown.
        AddHandler AttachedToVisualTree, Sub(s, e)
                                              Dispatcher.UIThread.Post(Sub()
                                                                           Opacity = 1
                                                                           Margin = New Thickness(0)
                                                                       End Sub, DispatcherPriority.Background)
                                              _klok.Start()
                                          End Sub
    End Sub

    ''' <summary>
    ''' Groups show the group name, broadcasts a fixed text, and every other kind falls through to
    ''' "Privébericht".
    ''' </summary>
    Private Shared Function Ondertitel(b As ChatBericht) As String
        Select Case b.GesprekSoort
            Case Gesprekssoort.Groep : Return Vt("in ") & b.GesprekNaam
            Case Gesprekssoort.BerichtAlleAlleen : Return "Aan iedereen"
            Case Else : Return "Privébericht"
        End Select
    End Function

    ' Icoon + tekst in accentkleur
    Private Shared Function Rij(icoon As String, tekst As String) As Control
        Dim paneel As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 6}
        paneel.Children.Add(Iconen.Maak(icoon, 14, "#0A72C2"))
        paneel.Children.Add(New TextBlock() With {.Text = tekst, .FontSize = 12.5, .Foreground = Thema.Borstel("#0A72C2"), .FontWeight = FontWeight.SemiBold, .VerticalAlignment = VerticalAlignment.Center})
        Return paneel
    End Function

    ''' <summary> Haal deze popup weg: schuif naar rechts, dan weg. Met
    ''' gelezen = True wordt het gesprek ook als gelezen gemarkeerd. </summary>
    Public Sub Sluit(gelezen As Boolean)
        ' After the first call every later call returns here, so the animation and the call to Weg
        ' happen only once.
        If _dicht Then Return
        _dicht = True
        _klok.Stop()
        ' MarkeerAsync is not awaited and swallows its own errors, so closing never waits for the
        ' network.
        If gelezen Then MarkeerAsync()
        Opacity = 0
        Margin = New Thickness(40, 0, -40, 0)
        ' The 260 ms delay matches the margin transition, so the melder removes the card only
        ' after it has slid out.
        DispatcherTimer.RunOnce(Sub() _melder.Weg(Me), TimeSpan.FromMilliseconds(260))
    End Sub

    ' Het gesprek als gelezen markeren; fouten worden genegeerd.
    Private Async Function MarkeerAsync() As Task
        Try
            Await _d.Chat.GelezenAsync(_bericht.GesprekId, _d.Gebruiker.Id)
            ' _melder.Nu is only called when marking as read succeeded.
            _melder.Nu()
        Catch
        End Try
    End Function
End Class
