' Lets a user paste, save or clear a company extension key, which is stored as the company setting
' "Extensies\Sleutel", and shows what that key unlocks. The constructor builds the controls and
' enables editing only with write rights on the settings menu, then queues the first load of the
' stored key. ToonAsync fills the text box and a status line from the stored text and from the key
' currently loaded in the services object. Both buttons go through BewaarAsync, which checks a
' non-empty key before storing it and then reloads and redisplays everything.
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Afdrukken
Imports PrivoNix.Extensies

''' <summary>
''' Instellingen-paneel "Extensies": hier plakt een gebruiker de extensiesleutel van
''' Taltenix. De sleutel hoort bij een bedrijf (zijn btw-nummer) en ontgrendelt de geldige
''' extensies daarvan voor iedereen van het bedrijf.
''' </summary>
Public Class ExtensiesleutelPaneel
    Inherits UserControl

    Private ReadOnly _d As Diensten
    ''' <summary>
    ''' Write right on the settings menu; it disables the text box and both buttons, and BewaarAsync
    ''' itself does not test it.
    ''' </summary>
    Private ReadOnly _mag As Boolean
    ''' <summary>
    ''' Caller's callback, invoked only after a successful save or clear and after the status has
    ''' been redrawn; it may be Nothing.
    ''' </summary>
    Private ReadOnly _gewijzigd As Action
    Private ReadOnly _sleutel As TextBox
    Private ReadOnly _staat As TextBlock
    Private ReadOnly _melding As TextBlock
    ''' <summary>
    ''' Shown by ToonAsync only while some key text is stored.
    ''' </summary>
    Private ReadOnly _wis As Button

    Public Sub New(diensten As Diensten, gewijzigd As Action)
        _d = diensten
        _gewijzigd = gewijzigd
        _mag = diensten.Mag(Aanmelding.TaltenixMenu.Instellingen, Aanmelding.Toegang.Schrijfrecht)

        _sleutel = New TextBox With {
            .Watermark = "Plak hier de extensiesleutel van Taltenix (begint met TALTENIX1-)",
            .TextWrapping = TextWrapping.Wrap,
            .MaxWidth = 640,
            .HorizontalAlignment = HorizontalAlignment.Left,
            .MinWidth = 480,
            .FontFamily = New FontFamily("Consolas, Cascadia Mono, monospace"),
            .FontSize = 12,
            .IsEnabled = _mag}
        _staat = Kaart.CreateTextBlock("", "Muted")
        _melding = Kaart.CreateTextBlock("", "Muted")
        _wis = New Button With {.Content = "Sleutel wissen", .IsVisible = False, .IsEnabled = _mag}
        _wis.Classes.Add("Secondary")

        Dim bewaar = New Button With {.Content = "Bewaren", .IsEnabled = _mag}
        bewaar.Classes.Add("Primary")
        AddHandler bewaar.Click, AddressOf OpBewaarClick
        AddHandler _wis.Click, AddressOf OpWisClick

        Dim uitleg = Kaart.CreateTextBlock("Sommige extensies (zoals KBO Open Data) vragen een sleutel van Taltenix. De sleutel hoort bij het btw-nummer van je bedrijf in TALTENIX en geldt eventueel tot een datum. Plak ze hieronder en klik op Bewaren: de extensie wordt dan voor iedereen van dit bedrijf beschikbaar.", "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        _staat.TextWrapping = TextWrapping.Wrap
        _melding.TextWrapping = TextWrapping.Wrap

        Dim knoppen = New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 10}
        knoppen.Children.Add(bewaar)
        knoppen.Children.Add(_wis)

        Dim paneel = New StackPanel With {.Spacing = 8}
        paneel.Children.Add(uitleg)
        paneel.Children.Add(_sleutel)
        paneel.Children.Add(_staat)
        paneel.Children.Add(knoppen)
        paneel.Children.Add(_melding)
        If Not _mag Then _melding.Text = Vt("Enkel bekijken: je hebt in TALTENIX geen recht om de instellingen te wijzigen.")
        Content = paneel

        ' A constructor cannot await, so the first load is posted to the UI thread and runs after
        ' construction; ToonAsync catches its own errors.
        Avalonia.Threading.Dispatcher.UIThread.Post(Async Sub() Await ToonAsync())
    End Sub

    Private Async Function ToonAsync() As Task
        Try
            Dim tekst = Await _d.Bedrijfsinstellingen.ErpWaardeAsync("Extensies\Sleutel")
            _sleutel.Text = tekst
            ' Based on the stored text rather than on validity, so a stored key that fails
            ' validation can still be cleared.
            _wis.IsVisible = (tekst <> "")
            ' Wat er nu te doen staat, naast de sleutel zelf.
            Dim sl = _d.Extensiesleutel
            ' The status uses the key held by the services object, not the text just read, so
            ' stored text that was rejected falls through to the second branch and shows the
            ' reason kept by the services object.
            If sl IsNot Nothing Then
                _staat.Text = VtF($"Geldig voor {Extensiesleutel.ToonBtw(sl.Btw)}: {String.Join(", ", sl.Extensies.Select(Function(c) ExtensieCodes.Naam(c)))}") & If(sl.Tot.HasValue, VtF($", tot {sl.Tot.Value:dd/MM/yyyy}"), Vt(", onbeperkt")) & VtF($" (sleutel {sl.Nummer}).")
            ElseIf tekst <> "" Then
                _staat.Text = Vt("Deze sleutel geldt niet: ") & _d.ExtensiesleutelReden
            Else
                _staat.Text = Vt("Nog geen sleutel: extensies zoals KBO Open Data staan uit. Vraag een sleutel aan Taltenix.")
            End If
        Catch ex As Exception
            _staat.Text = Vt("Laden lukte niet: ") & ex.Message
        End Try
    End Function

    Private Async Function BewaarAsync(tekst As String) As Task
        ' Strips every whitespace character, so a key pasted across several lines becomes one
        ' string; input made only of spaces becomes empty and clears the key.
        tekst = New String(tekst.Where(Function(c) Not Char.IsWhiteSpace(c)).ToArray())
        Try
            If tekst <> "" Then
                ' Eerst de sleutel nalezen en toetsen aan het btw-nummer van het bedrijf.
                Dim reden As String = ""
                ' Nothing here means the text could not be read, and the message shown below then
                ' uses whatever reden holds.
                Dim sl = Extensiesleutel.Lees(tekst, reden, Nothing)
                If sl IsNot Nothing Then
                    Dim bedrijf = Await _d.Huisstijlen.BedrijfAsync(0)
                    ' A company without a record or without a VAT number is checked against an
                    ' empty VAT number.
                    Dim btw = If(bedrijf Is Nothing, Nothing, bedrijf.Btw)
                    ' The key must match the company's VAT number and still be valid today;
                    ' otherwise it is discarded and nothing is stored.
                    If Not sl.Geldig(If(btw, ""), Date.Today, reden) Then sl = Nothing
                End If
                If sl Is Nothing Then
                    _melding.Text = Vt("Niet bewaard: ") & reden
                    Return
                End If
            End If
            ' Order matters: store first, then reload extensions so the services object holds the
            ' new key, then refresh the menu, and only then redraw the status from that fresh
            ' state.
            Await _d.Bedrijfsinstellingen.BewaarErpWaardeAsync("Extensies\Sleutel", tekst)
            Await _d.LaadExtensiesAsync()
            _d.MenuVernieuwen?.Invoke()
            _melding.Text = If(tekst = "", Vt("Sleutel gewist: de extensies met een sleutel staan uit."), Vt("Bewaard. De extensies van de sleutel staan nu open voor iedereen van dit bedrijf."))
            Await ToonAsync()
            _gewijzigd?.Invoke()
        Catch ex As Exception
            ' Failures while storing or reloading replace any earlier message in the same label.
            _melding.Text = Vt("Bewaren lukte niet: ") & ex.Message
        End Try
    End Function

    Private Async Sub OpBewaarClick(sender As Object, e As Avalonia.Interactivity.RoutedEventArgs)
        ' A null text box value counts as empty and therefore clears the key.
        Await BewaarAsync(If(_sleutel.Text, ""))
    End Sub

    Private Async Sub OpWisClick(sender As Object, e As Avalonia.Interactivity.RoutedEventArgs)
        ' Clearing stores an empty string and skips all key validation.
        Await BewaarAsync("")
    End Sub

End Class
