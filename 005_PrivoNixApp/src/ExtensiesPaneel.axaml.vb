' Builds the settings panel for company-wide extensions. The HubSpot card is editable here, and it
' sits between cards made by other panels and a Slack note. The constructor builds and wires the
' controls, then posts LaadAsync to the UI thread. LaadAsync reads the company's HubSpot switch
' and token plus this pc's own HubSpot settings, and from them sets the checkbox, the status text
' and whether the take-over button shows. BewaarAsync writes the token and the switch to the
' company settings, reloads the extensions and the menu, then runs LaadAsync again. The fields
' _tokenInDatabase and _vanPc are filled by LaadAsync and read later by the save path and the
' take-over button.
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Data.Beheer

Public Class ExtensiesPaneel
    Inherits UserControl

    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Result of the permission check in the constructor; it only decides whether the inputs and
    ''' buttons are enabled.
    ''' </summary>
    Private ReadOnly _mag As Boolean
    Private ReadOnly _aan As New CheckBox With {.Content = "HubSpot-extensie aan, voor iedereen van dit bedrijf"}
    ''' <summary>
    ''' An empty box means keep the stored token, because BewaarAsync writes a token only when the
    ''' trimmed text is not empty.
    ''' </summary>
    Private ReadOnly _token As New TextBox With {.PasswordChar = "●"c, .Watermark = "private-app-token (leeg = ongewijzigd)", .MinWidth = 420}
    Private ReadOnly _staat As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _overnemen As New Button With {.Content = "Token van deze pc overnemen", .IsVisible = False}

    ''' <summary>
    ''' True when the company setting holds any token; it lets a save with the switch on and an
    ''' empty box go through.
    ''' </summary>
    Private _tokenInDatabase As Boolean
    ''' <summary>
    ''' The decrypted token of this pc, or empty when the pc stores none; set by LaadAsync.
    ''' </summary>
    Private _vanPc As String = ""

    Public Sub New(diensten As Diensten)
        _diensten = diensten
        _mag = diensten.Mag(19, Aanmelding.Toegang.Uitvoeren)

        _aan.IsEnabled = _mag
        _token.IsEnabled = _mag
        _overnemen.IsEnabled = _mag
        _overnemen.Classes.Add("Secondary")
        ' Copies the pc token into the box and ticks the switch, but stores nothing until Bewaren
        ' is clicked.
        AddHandler _overnemen.Click, Sub(s, e)
                                         _token.Text = _vanPc
                                         _aan.IsChecked = True
                                         _melding.Text = "Het token van deze pc staat klaar. Klik op Bewaren."
                                     End Sub

        Dim opslaan As New Button With {.Content = "Bewaren", .IsEnabled = _mag, .HorizontalAlignment = HorizontalAlignment.Left}
        opslaan.Classes.Add("Primary")
        AddHandler opslaan.Click, Async Sub(s, e) Await BewaarAsync()

        Dim tokenRij As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 10}
        tokenRij.Children.Add(_token)
        tokenRij.Children.Add(_overnemen)

        Dim uitleg As TextBlock = Kaart.CreateTextBlock("Met HubSpot zie je op de klantfiche de tickets, deals, wie de klant opvolgt en de open taken, en op Mijn werk je eigen taken, deals en tickets. Het token wordt versleuteld bewaard in de database van dit bedrijf: zo heeft elke collega het meteen, op elke pc.",
                                          "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        _staat.TextWrapping = TextWrapping.Wrap
        _melding.TextWrapping = TextWrapping.Wrap

        Dim rij As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 12}
        rij.Children.Add(opslaan)
        _melding.VerticalAlignment = VerticalAlignment.Center
        rij.Children.Add(_melding)

        Dim inhoud As New StackPanel With {.Spacing = 10}
        inhoud.Children.Add(uitleg)
        inhoud.Children.Add(_aan)
        inhoud.Children.Add(tokenRij)
        inhoud.Children.Add(_staat)
        inhoud.Children.Add(rij)

        Dim slackUitleg As TextBlock = Kaart.CreateTextBlock("Slack stel je (nog) per pc in: Instellingen onderaan links. De meldingen per gebeurtenis gelden wel voor het hele bedrijf.",
                                               "Muted")
        slackUitleg.TextWrapping = TextWrapping.Wrap

        Dim breed As New StackPanel With {
            .Spacing = 14, .MaxWidth = 1000, .HorizontalAlignment = HorizontalAlignment.Left,
            .Margin = New Avalonia.Thickness(0, 0, 14, 20)
        }
        Dim kbo As New KboPaneel(diensten)
        ' The key panel gets a callback that refreshes the KBO panel, so kbo must exist before
        ' this card is built.
        breed.Children.Add(Projectoverzicht.Kaartje("Extensiesleutel", "Van Taltenix: zet extensies zoals KBO Open Data open voor dit bedrijf.", New ExtensiesleutelPaneel(diensten, Sub() kbo.Vernieuw())))
        breed.Children.Add(Projectoverzicht.Kaartje("HubSpot", "Voor het hele bedrijf.", inhoud))
        breed.Children.Add(Projectoverzicht.Kaartje("Slack", "", slackUitleg))
        breed.Children.Add(Projectoverzicht.Kaartje("Wensen en ideeën", "Voor het hele bedrijf: de sleutel van Taltenix.", New WensenSleutelPaneel(diensten)))
        breed.Children.Add(Projectoverzicht.Kaartje("Afstanden (OpenStreetMap)", "Voor het hele bedrijf: km berekenen met een gratis sleutel van OpenRouteService.", New RouteSleutelPaneel(diensten)))
        breed.Children.Add(Projectoverzicht.Kaartje("KBO Open Data", "Voor het hele bedrijf: nieuwe bedrijven per activiteit zoeken (prospectie).", kbo))

        If Not _mag Then _melding.Text = "Enkel bekijken: je hebt in TALTENIX geen recht om de instellingen te wijzigen."
        Content = New ScrollViewer With {.Content = breed}

        ' Loading is posted instead of awaited because a constructor cannot await, so the fields
        ' stay empty until the values arrive.
        Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

    Private Async Function LaadAsync() As Task
        Try
            Dim aan As String = Await _diensten.Bedrijfsinstellingen.ErpWaardeAsync("Extensies\Hubspot\Aan")
            ' Only whether the stored token is empty is checked; it is not decrypted here.
            _tokenInDatabase = (Await _diensten.Bedrijfsinstellingen.ErpWaardeAsync("Extensies\Hubspot\Token")) <> ""
            Dim inst As Instellingen.HubspotBedrijf = _diensten.Instellingen.Hubspot()
            _vanPc = If(inst.TokenVersleuteld <> "", _diensten.Instellingen.HubspotToken(), "")

            ' An empty switch value means the company key was never written, so the pc's own
            ' setting still decides.
            If aan = "" Then
                ' Sleutel nog nergens gezet: de pc-instelling geldt nog zoals bij een oude installatie.
                _aan.IsChecked = inst.Aan
                _staat.Text = Vt("Nog niet ingesteld voor het bedrijf: elke pc gebruikt nu zijn eigen token (Instellingen op die pc).") &
                    If(_vanPc <> "", Vt(" Deze pc heeft er een: neem het over om het voor iedereen te gebruiken."), Vt(" Deze pc heeft er geen."))
                _overnemen.IsVisible = _vanPc <> ""
            Else
                ' Any stored value other than "1" shows as off.
                _aan.IsChecked = (aan = "1")
                _staat.Text = If(_tokenInDatabase, Vt("Token ingevuld voor dit bedrijf."), Vt("Nog geen token voor dit bedrijf.")) &
                Vt(" Het token in Instellingen op een pc wordt niet meer gebruikt.")
                ' Taking over is offered only when the company has no token yet and this pc has
                ' one.
                _overnemen.IsVisible = Not _tokenInDatabase AndAlso _vanPc <> ""
            End If
        Catch ex As Exception
            ' On failure only the status text changes; the controls keep whatever they showed
            ' before.
            _staat.Text = Vt("Laden lukte niet: ") & ex.Message
        End Try
    End Function

    Private Async Function BewaarAsync() As Task
        ' An indeterminate checkbox (Nothing) counts as off.
        Dim aan As Boolean = _aan.IsChecked.GetValueOrDefault()
        Dim token As String = If(_token.Text, "").Trim()

        ' Example: switch on, empty box and no company token stops here. Switch off with an empty
        ' box passes and only writes "0".
        If aan AndAlso token = "" AndAlso Not _tokenInDatabase Then
            _melding.Text = "Vul het token in (of neem dat van deze pc over)."
            Return
        End If

        Try
            ' Langs de database, voor het hele bedrijf: niet per pc.
            If token <> "" Then Await _diensten.Bedrijfsinstellingen.BewaarErpWaardeAsync("Extensies\Hubspot\Token", Bedrijfsgeheim.Versleutel(token))

            ' The switch is written after the token, so if the token write throws, the switch
            ' keeps its old value.
            Await _diensten.Bedrijfsinstellingen.BewaarErpWaardeAsync("Extensies\Hubspot\Aan", If(aan, "1", "0"))

            ' Het hoofdmenu hangt af van deze sleutel: laad de extensies opnieuw
            ' en vernieuw het menu.
            Await _diensten.LaadExtensiesAsync()
            ' The null-conditional call skips the refresh when no menu handler is set.
            _diensten.MenuVernieuwen?.Invoke()
        Catch ex As Exception
            _melding.Text = Vt("Niet bewaard: ") & ex.Message
            ' Returning early keeps the typed token in the box so the user can retry.
            Return
        End Try

        ' Clearing the box after success leaves it empty, which matches the rule that an empty box
        ' keeps the stored token.
        _token.Text = ""
        _melding.Text = If(aan, "Bewaard. HubSpot staat aan voor iedereen van dit bedrijf (bij collega's na opnieuw aanmelden).", "Bewaard. HubSpot staat uit voor dit bedrijf.")
        ' Reloading recomputes _tokenInDatabase and the status text, so a following save sees the
        ' newly stored token.
        Await LaadAsync()
    End Function

End Class
