' Builds a settings panel for the company-wide route settings: the encrypted route key, the
' departure address, the auto-calculate flag and the service address, all stored under ERP setting
' keys. The constructor lays out the controls and enables editing only when the permission check
' passes. It then posts LaadAsync to the UI thread so the stored values are filled in after the
' control exists. Save, test and clear each report in the message line. Save and clear then
' reload, so the status line and the clear button follow the stored key; the key itself is never
' read back into the key box.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Afdrukken
Imports PrivoNix.Beheer
Imports PrivoNix.Data
Imports PrivoNix.Data.Beheer
Imports PrivoNix.Data.Routes

''' <summary>
'''   Instellingenpaneel voor de routeberekening (OpenRouteService-sleutel, vertrekadres,
'''   km vanzelf berekenen). De sleutel wordt versleuteld bewaard en gemaskeerd getoond;
'''   wissen vraagt eerst een bevestiging.
''' </summary>
Public Class RouteSleutelPaneel
    Inherits UserControl

    Private ReadOnly _d As Diensten
    ''' <summary>
    ''' Result of the edit-permission check in the constructor; it enables the four inputs and the
    ''' save and clear buttons, while testing and the sign-up link stay available to view-only
    ''' users.
    ''' </summary>
    Private ReadOnly _mag As Boolean

    ''' <summary>
    ''' Masked and never filled from storage, so an empty box on save means the stored key is kept.
    ''' </summary>
    Private ReadOnly _sleutel As New TextBox With {
        .PasswordChar = "●"c,
        .Watermark = "(leeg = ongewijzigd)",
        .Width = 480,
        .HorizontalAlignment = HorizontalAlignment.Left,
        .FontFamily = New FontFamily("Consolas, Cascadia Mono, monospace")
    }
    Private ReadOnly _vertrek As New TextBox With {
        .Width = 480,
        .HorizontalAlignment = HorizontalAlignment.Left
    }
    ''' <summary>
    ''' When empty, the watermark shows the default service URL.
    ''' </summary>
    Private ReadOnly _adres As New TextBox With {
        .Watermark = OpenRouteService.StandaardUrl,
        .Width = 480,
        .HorizontalAlignment = HorizontalAlignment.Left
    }
    Private ReadOnly _vanzelf As New CheckBox With {
        .Content = "Km vanzelf berekenen en bewaren als er een nieuw of gewijzigd adres " &
                   "bewaard wordt (relatie of leveringsadres)",
        .IsChecked = True
    }
    ''' <summary>
    ''' Status of the stored key; _melding below holds the outcome of the last button action.
    ''' </summary>
    Private ReadOnly _staat As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    ''' <summary>
    ''' Stays hidden until LaadAsync finds a stored key that decrypts to non-empty text.
    ''' </summary>
    Private ReadOnly _wis As New Button With {.Content = "Sleutel wissen", .IsVisible = False}

    Public Sub New(diensten As Diensten)
        _d = diensten
        ' The setting number and Bewerken access decide whether this user may edit; without it the
        ' panel is read-only and _melding says so.
        _mag = diensten.Mag(19, Aanmelding.Toegang.Bewerken)

        _sleutel.IsEnabled = _mag
        _vertrek.IsEnabled = _mag
        _adres.IsEnabled = _mag
        _vanzelf.IsEnabled = _mag
        ToolTip.SetTip(_vanzelf, "Na Bewaren zoekt de ERP de km op de achtergrond op en bewaart ze, " &
            "tenzij je ze zelf invulde of enkel de gemeente gevonden werd. Je ziet het onder het adres.")
        _wis.IsEnabled = _mag
        _wis.Classes.Add("Secondary")

        Dim bewaar = New Button With {.Content = "Bewaren", .IsEnabled = _mag}
        bewaar.Classes.Add("Primary")
        ' Not gated by _mag, so a user who may only view can still check the stored key.
        Dim test = New Button With {.Content = "Testen"}
        test.Classes.Add("Secondary")
        Dim aanvraag = New Button With {.Content = "Gratis sleutel aanvragen…"}
        aanvraag.Classes.Add("Secondary")
        ToolTip.SetTip(aanvraag, "Opent openrouteservice.org in je browser. Maak er een account " &
            "(gratis) en kopieer de sleutel (API key) hierheen.")
        AddHandler bewaar.Click, Async Sub(s, e) Await BewaarAsync()
        AddHandler test.Click, Async Sub(s, e) Await TestAsync()
        AddHandler _wis.Click, Async Sub(s, e) Await WisAsync()
        AddHandler aanvraag.Click, Sub(s, e) ContactLinks.Open("https://openrouteservice.org/dev/#/signup")

        Dim uitleg = Kaart.CreateTextBlock(
            "Met een sleutel van OpenRouteService berekent de knop Berekenen bij een " &
            "relatie, een leveringsadres of een werkbon het aantal km met de auto van je " &
            "bedrijf naar dat adres (enkele rit, met de wegen van OpenStreetMap). De sleutel is " &
            "gratis (tot 2000 routes per dag) en wordt versleuteld bewaard in de database van dit " &
            "bedrijf: zo heeft elke collega ze meteen. Naar OpenRouteService gaat enkel het " &
            "adres, geen naam.", "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        _staat.TextWrapping = TextWrapping.Wrap
        _melding.TextWrapping = TextWrapping.Wrap

        Dim knoppen = New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 10}
        knoppen.Children.Add(bewaar)
        knoppen.Children.Add(test)
        knoppen.Children.Add(_wis)
        knoppen.Children.Add(aanvraag)

        Dim inhoud = New StackPanel With {.Spacing = 8}
        inhoud.Children.Add(uitleg)
        inhoud.Children.Add(Kaart.CreateTextBlock("Sleutel (API key)", "FieldLabel"))
        inhoud.Children.Add(_sleutel)
        inhoud.Children.Add(Kaart.CreateTextBlock("Adres (leeg = de server van OpenRouteService)", "FieldLabel"))
        inhoud.Children.Add(_adres)
        inhoud.Children.Add(Kaart.CreateTextBlock("Vertrekadres (leeg = het adres van je bedrijf in TALTENIX)", "FieldLabel"))
        inhoud.Children.Add(_vertrek)
        inhoud.Children.Add(_vanzelf)
        inhoud.Children.Add(_staat)
        inhoud.Children.Add(knoppen)
        inhoud.Children.Add(_melding)
        If Not _mag Then
            _melding.Text = "Enkel bekijken: je hebt in TALTENIX geen recht om de instellingen te wijzigen."
        End If

        Content = inhoud

        ' The constructor cannot await, so loading is queued on the UI thread and runs after
        ' construction finishes.
        Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

    Private Async Function TestAsync() As Task
        _melding.Text = Vt("Even kijken bij OpenRouteService…")
        Try
            Dim ors As OpenRouteService
            ' A typed key takes precedence, which lets a key be tried before saving it; it is
            ' paired with the typed service address. Otherwise the service is built from the
            ' stored settings.
            If If(_sleutel.Text, "").Trim() <> "" Then
                ors = New OpenRouteService(_sleutel.Text.Trim(), If(_adres.Text, ""))
            Else
                ors = Await RouteInstellingen.DienstAsync(_d.Bedrijfsinstellingen)
            End If
            Dim van = If(_vertrek.Text, "").Trim()
            ' Falls back to the company address, the same value LaadAsync shows as the watermark.
            If van = "" Then
                Dim b = Await _d.Huisstijlen.BedrijfAsync(0)
                van = If(b?.Adres, "")
            End If
            If van = "" Then
                _melding.Text = Vt("Er is geen vertrekadres: vul er hierboven een in, " &
                                   "of het adres van je bedrijf in TALTENIX.")
                Return
            End If
            ' Only the departure address is looked up; no route is calculated. An approximate
            ' match still counts as working, with a warning appended.
            Dim plaats = Await ors.ZoekAsync(Routeadres.VanTekst(van))
            _melding.Text = VertaalFuncties.VtF($"In orde: de sleutel werkt en het vertrekpunt is {plaats.Label}.") &
                            If(plaats.IsBenaderend, " " & Vt("Let op: het precieze adres werd niet gevonden, enkel " &
                            "de buurt of de gemeente. Vul het vertrekadres vollediger in."), "")
        Catch fout As RouteFout
            _melding.Text = fout.Message
        Catch fout As Exception
            _melding.Text = Vt("Testen lukte niet: ") & fout.Message
        End Try
    End Function

    Private Async Function BewaarAsync() As Task
        Dim s = If(_sleutel.Text, "").Trim()
        ' Rough format check. A non-empty key shorter than 20 characters, or with a space inside
        ' it after trimming, is refused; for example, a 19-character paste is rejected. An empty
        ' box passes and keeps the stored key.
        If s <> "" AndAlso (s.Length < 20 OrElse s.Contains(" "c)) Then
            _melding.Text = "Dit lijkt geen sleutel van OpenRouteService: kopieer de volledige API key."
            Return
        End If
        Try
            ' The key is written only when one was typed. The other three settings are always
            ' overwritten, including with empty text.
            If s <> "" Then
                Await _d.Bedrijfsinstellingen.BewaarErpWaardeAsync(
                    "Extensies\Route\Sleutel", Bedrijfsgeheim.Versleutel(s))
            End If
            Await _d.Bedrijfsinstellingen.BewaarErpWaardeAsync(
                "Extensies\Route\Vertrek", If(_vertrek.Text, "").Trim())
            Await _d.Bedrijfsinstellingen.BewaarErpWaardeAsync(
                "Extensies\Route\Vanzelf", If(_vanzelf.IsChecked, "1", "0"))
            Await _d.Bedrijfsinstellingen.BewaarErpWaardeAsync(
                RouteInstellingen.AdresInstelling, If(_adres.Text, "").Trim())
        Catch fout As Exception
            _melding.Text = Vt("Niet bewaard: ") & fout.Message
            ' On a failed write this returns before Vergeet and before clearing the box, so the
            ' typed key stays there for a retry. Writes that finished before the failure stay
            ' stored.
            Return
        End Try
        ' Runs only after all four writes succeeded.
        Afstandberekening.Vergeet()

        ' Empties the key box again so it shows nothing after a save, matching how it looks after
        ' loading.
        _sleutel.Text = ""
        _melding.Text = "Bewaard. De knop Berekenen gebruikt nu deze sleutel en dit vertrekadres."
        Await LaadAsync()
    End Function

    Private Async Function WisAsync() As Task
        ' Any dialog result other than 1 leaves the stored key untouched.
        If (Await Dialoog.VraagAsync(Me, "Sleutel wissen?",
                "Zonder sleutel kan niemand van dit bedrijf nog km berekenen. " &
                "De knoppen Kaart en Route (Google Maps) blijven werken.",
                "Annuleren", "Wissen")) <> 1 Then
            Return
        End If
        Try
            Await _d.Bedrijfsinstellingen.BewaarErpWaardeAsync("Extensies\Route\Sleutel", "")
            _melding.Text = "De sleutel is gewist."
        Catch fout As Exception
            _melding.Text = Vt("Niet gewist: ") & fout.Message
        End Try
        ' Reloads even after a failed write, so the status line and clear button reflect what is
        ' actually stored.
        Await LaadAsync()
    End Function

    Private Async Function LaadAsync() As Task
        Try
            Dim cipher = Await _d.Bedrijfsinstellingen.ErpWaardeAsync("Extensies\Route\Sleutel")
            ' Only whether a decrypted key exists is used; the decrypted text is not shown
            ' anywhere.
            Dim aanwezig = Bedrijfsgeheim.Ontsleutel(cipher) <> ""
            _vertrek.Text = Await _d.Bedrijfsinstellingen.ErpWaardeAsync("Extensies\Route\Vertrek")
            ' Every stored value other than "0" counts as checked.
            _vanzelf.IsChecked = (Await _d.Bedrijfsinstellingen.ErpWaardeAsync(
                "Extensies\Route\Vanzelf")) <> "0"
            _adres.Text = Await _d.Bedrijfsinstellingen.ErpWaardeAsync(RouteInstellingen.AdresInstelling)
            ' Leeg vertrekveld toont het bedrijfsadres als grijze suggestie.
            Dim suggestie = ""
            ' Its own Try, so a failing company lookup does not stop the status line and clear
            ' button from updating.
            Try
                Dim b = Await _d.Huisstijlen.BedrijfAsync(0)
                suggestie = If(b?.Adres, "")
            Catch
                ' Suggestie is volledig optioneel.
            End Try
            _vertrek.Watermark = If(suggestie <> "", suggestie, Vt(""))
            _staat.Text = If(aanwezig,
                Vt("Er is een sleutel ingevuld voor dit bedrijf."),
                Vt("Nog geen sleutel voor dit bedrijf."))
            ' The clear button shows only when a key is present.
            _wis.IsVisible = aanwezig
        Catch fout As Exception
            ' On a load failure, the status line shows the error and the clear button keeps its
            ' previous visibility.
            _staat.Text = Vt("Laden lukte niet: ") & fout.Message
        End Try
    End Function

End Class
