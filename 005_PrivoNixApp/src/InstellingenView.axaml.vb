' Settings screen: the constructor loads the XAML, fills the controls from Instellingen.Huidig and
' wires every button. Theme and language are stored the moment their button is clicked, while
' every other field waits for BtnBewaar. Ingevuld builds a new Instellingen from what is on screen
' and keeps each stored secret whose box was left empty. SlackVanScherm and the connection test
' build their settings from that unsaved input, so changes can be tried before they are saved.
' _hubspotUitBingo carries a token chosen in the Hubspot Bingo dialog until Ingevuld picks it up.
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports Avalonia.Markup.Xaml
Imports Dapper

Partial Public Class InstellingenView
    Inherits UserControl

    ''' <summary>
    ''' Nothing when the parameterless constructor is used. Each use below goes through ?. or an
    ''' IsNot Nothing check, so the window-dependent actions then do nothing.
    ''' </summary>
    Private ReadOnly _venster As MainWindow

    ''' <summary>
    ''' Shown as a message through _uitvoerder.ZegIets when BtnSlackUitleg is clicked. The lines are
    ''' joined with vbLf.
    ''' </summary>
    Private Const SlackUitleg As String =
        "1. Ga naar api.slack.com/apps › Create New App › From scratch, kies een naam (bv. PRIVONIX) en jullie werkruimte." & vbLf &
        "2. OAuth & Permissions › Bot Token Scopes: chat:write, channels:read, groups:read, channels:history, groups:history, channels:join, users:read." & vbLf &
        "3. Install to Workspace en kopieer het Bot User OAuth Token (xoxb-…) naar het veld 'bot-token' hier." & vbLf &
        "4. Optioneel: Incoming Webhooks aanzetten, een webhook voor één kanaal maken en de URL in het veld 'webhook' plakken (enkel posten, zonder token)." & vbLf &
        "5. Privékanalen: nodig de app daar in Slack uit met /invite @PRIVONIX. Openbare kanalen gaat de app zelf in." & vbLf &
        "6. Bewaren, dan 'Slack testen' en 'Meldingen…' om te kiezen welke gebeurtenissen naar welk kanaal gaan." & vbLf & vbLf &
        "Op een gratis Slack-plan zie je maar een beperkte geschiedenis van de berichten."

    ''' <summary>
    ''' Stays Nothing until the Hubspot Bingo dialog returns a choice. From then on Ingevuld uses it
    ''' instead of the text in TxtHubspotToken. It lives only in memory and is lost if the screen is
    ''' left without saving.
    ''' </summary>
    Private _hubspotUitBingo As String

    ''' <summary>
    ''' Runs the tests and the save of this screen and reports how they went.
    ''' </summary>
    Private ReadOnly _uitvoerder As New Donker(Me)

    Public Sub New()
        ' Chains with a Nothing window, so language changes are stored but not applied, and the
        ' manual and TALTENIX buttons do nothing.
        Me.New(Nothing)
    End Sub

    Public Sub New(venster As MainWindow)
        _venster = venster
        ' Must run before any FindControl call below, because the named controls exist only once
        ' the XAML is loaded.
        AvaloniaXamlLoader.Load(Me)
        PopulateView(Nothing, Me)

        ' Hier zie je alleen of er een handtekening bewaard is.
        Dim verversHandtekening = Sub()
                                      Me.FindControl(Of TextBlock)("TxtHandtekening").Text =
                                          If(String.IsNullOrWhiteSpace(Instellingen.Huidig.Handtekening),
                                             "Nog geen handtekening.", "Ingesteld.")
                                  End Sub
        ' Called once at start-up and again after each signature edit. A whitespace-only signature
        ' counts as not set.
        verversHandtekening()

        AddHandler Me.FindControl(Of Button)("BtnHandtekening").Click,
            Async Sub(sender, e)
                Await HandtekeningBewerkenAsync(Me)
                ' Runs only after the dialog has been awaited, so the label reflects what was just
                ' stored.
                verversHandtekening()
            End Sub

        ' Pairs of (value stored in Weergave, button name).
        Dim themaKnoppen = {("Licht", "BtnLicht"), ("Donker", "BtnDonker"),
                            ("Systeem", "BtnSysteem")}
        Dim verversThema = Sub()
                               For Each knop In themaKnoppen
                                   ' Gives the "Actief" class only to the button whose value
                                   ' equals Weergave. If Weergave matches none of the three
                                   ' values, no button is highlighted.
                                   Me.FindControl(Of Button)(knop.Item2).Classes.Set("Actief",
                                       knop.Item1 = Instellingen.Huidig.Weergave)
                               Next
                           End Sub
        For Each knop In themaKnoppen
            ' The click handler captures this per-button copy, so each button stores its own
            ' theme.
            Dim thema = knop.Item1
            AddHandler Me.FindControl(Of Button)(knop.Item2).Click,
                Sub(sender, e)
                    ' Theme is saved at once, without Bewaren. BewaarWeergave saves none of the
                    ' unsaved edits on this screen.
                    Instellingen.BewaarWeergave(thema)
                    ' Applies the theme only after it is stored, so the look and the saved value
                    ' agree.
                    Global.PrivoNix.App.Thema.Zet(thema)
                    verversThema()
                End Sub
        Next
        verversThema()

        ' Button order does not matter, but each number must match the value ErpTaal uses for
        ' that language.
        Dim taalKnoppen = {(0, "BtnTaalTaltenix"), (1, "BtnTaalNl"), (2, "BtnTaalFr")}
        Dim verversTaal = Sub()
                              For Each knop In taalKnoppen
                                  Me.FindControl(Of Button)(knop.Item2).Classes.Set("Actief",
                                      knop.Item1 = Instellingen.Huidig.ErpTaal)
                              Next
                          End Sub
        For Each knop In taalKnoppen
            Dim taal = knop.Item1
            AddHandler Me.FindControl(Of Button)(knop.Item2).Click,
                Sub(sender, e)
                    ' Like the theme, language is saved immediately. The integer is what ErpTaal
                    ' stores and what PasTaalToe reads.
                    Instellingen.BewaarTaal(taal, Instellingen.Huidig.LaatsteTaal)
                    ' Without a window the language is stored but nothing on screen changes until
                    ' the next start.
                    _venster?.PasTaalToe()
                    verversTaal()
                End Sub
        Next
        verversTaal()

        ' Snapshot used to fill the fields below. Later edits on screen do not touch it.
        Dim i = Instellingen.Huidig

        ' With an empty Bron the text is "Versie " plus Updates.Versie alone. Otherwise " ·
        ' updates uit " and the source are appended.
        Me.FindControl(Of TextBlock)("TxtVersie").Text = $"Versie {Updates.Versie}" &
                             If(Updates.Bron <> "", $" · updates uit {Updates.Bron}", "")

        AddHandler Me.FindControl(Of Button)("BtnHandleiding").Click,
            Sub(s, e) _venster?.ToonHandleiding("installatie")

        ' Database
        Me.FindControl(Of TextBox)("TxtServer").Text = i.Server
        Me.FindControl(Of TextBox)("TxtDatabase").Text = i.Database
        Me.FindControl(Of TextBox)("TxtGebruiker").Text = i.SqlGebruiker

        ' TALTENIX
        Me.FindControl(Of TextBox)("TxtLayoutMap").Text = i.LayoutMap

        ' The Peppol login is only reported as present or absent, never shown.
        Me.FindControl(Of TextBlock)("TxtPeppolStaat").Text =
            If(i.PeppolAanmelding <> "",
               "Ingevuld.",
               "Nog niet ingevuld: versturen via Peppol kan dan niet.")

        ' Taltenix Mobile
        Me.FindControl(Of TextBox)("TxtCmBedrijf").Text = i.TaltenixMobileBedrijf
        Me.FindControl(Of TextBox)("TxtCmGebruiker").Text = i.TaltenixMobileGebruiker
        Me.FindControl(Of TextBox)("TxtCmUrl").Text = i.TaltenixMobileUrl
        ' Both the key and the password must be stored before the status reads as complete.
        Me.FindControl(Of TextBlock)("TxtCmStaat").Text = If(i.TaltenixMobileSleutelVersleuteld <> "" AndAlso
             i.TaltenixMobileWachtwoordVersleuteld <> "",
            "Sleutel en wachtwoord ingevuld.",
            "Nog niet volledig: tijdsregistraties ophalen kan dan niet.")

        ' Cloud
        Me.FindControl(Of TextBox)("TxtCloudServer").Text = i.CloudServer
        Me.FindControl(Of TextBox)("TxtCloudDatabase").Text = i.CloudDatabase
        Me.FindControl(Of TextBox)("TxtCloudGebruiker").Text = i.CloudGebruiker
        ' Index 1 means CloudViaEindpunt is True. Ingevuld maps the index back the same way.
        Me.FindControl(Of ComboBox)("CmbCloudRoute").SelectedIndex =
            If(i.CloudViaEindpunt, 1, 0)
        Dim chkCloudWindows = Me.FindControl(Of CheckBox)("ChkCloudWindows")
        chkCloudWindows.IsChecked = i.CloudWindowsAanmelding
        ' Sets the initial visibility from storage. The handler below keeps it in step with later
        ' clicks.
        Me.FindControl(Of Grid)("GridCloudSql").IsVisible = Not i.CloudWindowsAanmelding
        AddHandler chkCloudWindows.IsCheckedChanged,
            Sub() Me.FindControl(Of Grid)("GridCloudSql").IsVisible = Not chkCloudWindows.IsChecked
        ' Three states: an empty CloudServer gives "Niet ingevuld". Windows login or a stored
        ' password gives "Ingevuld". Otherwise it gives "Wachtwoord ontbreekt".
        Me.FindControl(Of TextBlock)("TxtCloudStaat").Text =
            If(i.CloudServer = "", "Niet ingevuld: de testmodus kan dan niets terugzetten.",
            If(i.CloudWindowsAanmelding OrElse i.CloudWachtwoordVersleuteld <> "",
               "Ingevuld.", "Wachtwoord ontbreekt."))
        AddHandler Me.FindControl(Of Button)("BtnCloudTest").Click, AddressOf OnTestCloudClick

        ' Hubspot
        Me.FindControl(Of CheckBox)("ChkHubspot").IsChecked = i.Hubspot.Aan
        Me.FindControl(Of CheckBox)("ChkPlanbordTaltenixMobile").IsChecked = i.PlanbordTaltenixMobile

        ' Slack: het token staat versleuteld; de webhook ook (die is
        ' eigenlijk ook een geheim); meldingen worden in een venster op
        ' zich gekozen (gebeurtenis → kanaal).
        Me.FindControl(Of CheckBox)("ChkSlack").IsChecked = i.SlackAan
        ' For example, a stored token with no webhook gives "Token ingevuld. ", and nothing stored
        ' gives "Nog geen token. ".
        Me.FindControl(Of TextBlock)("TxtSlackStaat").Text =
            $"{If(i.SlackTokenVersleuteld <> "", "Token ingevuld. ", "Nog geen token. ")}" &
            $"{If(i.SlackWebhookVersleuteld <> "", "Webhook ingevuld.", "")}"
        AddHandler Me.FindControl(Of Button)("BtnSlackTest").Click, AddressOf OnTestSlackClick
        AddHandler Me.FindControl(Of Button)("BtnSlackMeldingen").Click,
            Async Sub()
                Dim geplaatst = Await SlackMeldingenAsync()
                ' An empty result leaves the screen silent. Any other text is shown together with
                ' a reminder that the choice still needs Bewaren.
                If geplaatst <> "" Then
                    Await _uitvoerder.ZegIets(geplaatst & vbLf &
                                         "Vergeet niet op de knop 'Bewaren' te drukken.")
                End If
            End Sub
        AddHandler Me.FindControl(Of Button)("BtnSlackUitleg").Click,
            Async Sub()
                Await _uitvoerder.ZegIets(SlackUitleg)
            End Sub

        ' The token is named per database shown, because Ingevuld stores Hubspot settings per
        ' server and database pair.
        Me.FindControl(Of TextBlock)("TxtHubspotStaat").Text =
            $"{If(i.Hubspot.TokenVersleuteld <> "", "Token ingevuld", "Nog geen token")} voor {i.Database} (elk bedrijf heeft een eigen token)."

        ' Hubspot Bingo
        AddHandler Me.FindControl(Of Button)("BtnHubspotBingo").Click,
            Async Sub()
                Dim gekozen = Await HubspotUitBingoSyncAsync()
                ' Nothing means the dialog produced no choice, so an earlier pick stays in place.
                If gekozen IsNot Nothing Then
                    ' Niet meteen bewaren: dat gebeurt pas met 'Bewaren'.
                    _hubspotUitBingo = gekozen
                    Await _uitvoerder.ZegIets("De Hubspot Bingo is opgezet." & vbLf &
                                         "Vergeet niet op de knop 'Bewaren' te drukken.")
                End If
            End Sub

        ' Windows-aanmelding vs SQL-aanmelding
        Dim chkWindows = Me.FindControl(Of CheckBox)("ChkWindows")
        chkWindows.IsChecked = i.WindowsAanmelding
        Me.FindControl(Of StackPanel)("PanelSql").IsVisible = Not i.WindowsAanmelding
        AddHandler chkWindows.IsCheckedChanged,
            Sub() Me.FindControl(Of StackPanel)("PanelSql").IsVisible = Not chkWindows.IsChecked

        AddHandler Me.FindControl(Of Button)("BtnTest").Click,
            Async Sub()
                ' TestNaarState gets the names of the fields that must be filled and a function
                ' that receives p, the screen values keyed by control name. The checkbox arrives
                ' as the string "True" or another value. The test builds a throwaway Instellingen,
                ' so Huidig is neither read nor changed here.
                Await _uitvoerder.TestNaarState(New HashSet(Of String) From {"TxtServer", "TxtDatabase"},
                    Async Function(p)
                        Dim testInstellingen As New Instellingen() With {
                            .Server = p("TxtServer"),
                            .Database = p("TxtDatabase"),
                            .SqlGebruiker = p("TxtGebruiker"),
                            .SqlWachtwoordVersleuteld = Instellingen.Versleutel(p("TxtWachtwoord")),
                            .WindowsAanmelding = p("ChkWindows") = "True"
                        }
                        Using db As New PrivoNix.Data.TaltenixDbContext(testInstellingen)
                            Await db.KanVerbindenAsync()
                        End Using
                    End Function)
            End Sub

        AddHandler Me.FindControl(Of Button)("BtnTestomgeving").Click, AddressOf OnTestEnvironmentButtonClick

        ' Opzetten via TALTENIX
        AddHandler Me.FindControl(Of Button)("BtnTaltenixZoeken").Click,
            Sub(s, e)
                If _venster IsNot Nothing Then
                    ' Swaps the window's Inhoud for OpzetView. Unsaved edits on this screen are
                    ' not stored first.
                    _venster.FindControl(Of ContentControl)("Inhoud").Content =
                        New OpzetView(_venster)
                End If
            End Sub

        ' Bewaren
        AddHandler Me.FindControl(Of Button)("BtnBewaar").Click, AddressOf OnSaveButtonClick
    End Sub

    ''' <summary>
    ''' Starts from Huidig.Kopie() and overwrites only the fields this screen edits, so settings not
    ''' on screen pass through unchanged.
    ''' </summary>
    Private Function Ingevuld() As Instellingen
        Dim nieuw = Instellingen.Huidig.Kopie()
        ' A null Text stays Nothing here, whereas the TALTENIX and cloud fields below turn it into
        ' "".
        nieuw.Server = Me.FindControl(Of TextBox)("TxtServer").Text?.Trim()
        nieuw.Database = Me.FindControl(Of TextBox)("TxtDatabase").Text?.Trim()
        nieuw.WindowsAanmelding = Me.FindControl(Of CheckBox)("ChkWindows").IsChecked.GetValueOrDefault()
        nieuw.SqlGebruiker = Me.FindControl(Of TextBox)("TxtGebruiker").Text?.Trim()
        nieuw.LayoutMap = If(Me.FindControl(Of TextBox)("TxtLayoutMap").Text, "").Trim()
        nieuw.TaltenixMobileBedrijf = If(Me.FindControl(Of TextBox)("TxtCmBedrijf").Text, "").Trim()
        nieuw.TaltenixMobileGebruiker = If(Me.FindControl(Of TextBox)("TxtCmGebruiker").Text, "").Trim()
        nieuw.TaltenixMobileUrl = If(Me.FindControl(Of TextBox)("TxtCmUrl").Text, "").Trim()

        ' Alleen iets veranderen bij een nieuw ingevulde waarde; een
        ' bewaarde sleutel en wachtwoord staan hier niet in het scherm.
        Dim sleutelWaarde = Me.FindControl(Of TextBox)("TxtCmSleutel").Text
        ' An empty box keeps the stored key. Because the check is IsNullOrEmpty, a whitespace-only
        ' entry is encrypted as typed, without trimming.
        nieuw.TaltenixMobileSleutelVersleuteld = If(String.IsNullOrEmpty(sleutelWaarde),
                                          Instellingen.Huidig.TaltenixMobileSleutelVersleuteld,
                                          Instellingen.Versleutel(sleutelWaarde))
        Dim cmWachtwoord = Me.FindControl(Of TextBox)("TxtCmWachtwoord").Text
        nieuw.TaltenixMobileWachtwoordVersleuteld = If(String.IsNullOrEmpty(cmWachtwoord),
                                             Instellingen.Huidig.TaltenixMobileWachtwoordVersleuteld,
                                             Instellingen.Versleutel(cmWachtwoord))
        nieuw.CloudServer = If(Me.FindControl(Of TextBox)("TxtCloudServer").Text, "").Trim()
        nieuw.CloudDatabase = If(Me.FindControl(Of TextBox)("TxtCloudDatabase").Text, "").Trim()
        nieuw.CloudWindowsAanmelding = Me.FindControl(Of CheckBox)("ChkCloudWindows").IsChecked.GetValueOrDefault()
        nieuw.CloudViaEindpunt = Me.FindControl(Of ComboBox)("CmbCloudRoute").SelectedIndex = 1
        nieuw.CloudGebruiker = If(Me.FindControl(Of TextBox)("TxtCloudGebruiker").Text, "").Trim()

        ' Als er geen nieuw wachtwoord is ingevuld, dan wordt de bewaarde
        ' waarde gebruikt; anders wordt het nieuwe versleuteld.
        Dim wachtwoordCloudWaarde = Me.FindControl(Of TextBox)("TxtCloudWachtwoord").Text
        nieuw.CloudWachtwoordVersleuteld = If(String.IsNullOrEmpty(wachtwoordCloudWaarde),
                                           Instellingen.Huidig.CloudWachtwoordVersleuteld,
                                           Instellingen.Versleutel(wachtwoordCloudWaarde))
        Dim peppolAanmelding = Me.FindControl(Of TextBox)("TxtPeppolAanmelding").Text
        ' Whitespace-only input counts as empty here, so the stored Peppol login is kept.
        If String.IsNullOrWhiteSpace(peppolAanmelding) Then
            nieuw.PeppolAanmeldingVersleuteld =
                Instellingen.Huidig.PeppolAanmeldingVersleuteld
        Else
            nieuw.ZetPeppolAanmelding(peppolAanmelding)
        End If
        nieuw.PlanbordTaltenixMobile = Me.FindControl(Of CheckBox)("ChkPlanbordTaltenixMobile").IsChecked.GetValueOrDefault()
        nieuw.SlackAan = Me.FindControl(Of CheckBox)("ChkSlack").IsChecked.GetValueOrDefault()
        Dim slackToken = Me.FindControl(Of TextBox)("TxtSlackToken").Text
        ' Slack values are trimmed before encryption, and a whitespace-only box keeps the stored
        ' value.
        nieuw.SlackTokenVersleuteld = If(String.IsNullOrWhiteSpace(slackToken),
                                      Instellingen.Huidig.SlackTokenVersleuteld,
                                      Instellingen.Versleutel(slackToken.Trim()))
        Dim slackWebhook = Me.FindControl(Of TextBox)("TxtSlackWebhook").Text
        nieuw.SlackWebhookVersleuteld = If(String.IsNullOrWhiteSpace(slackWebhook),
                                        Instellingen.Huidig.SlackWebhookVersleuteld,
                                        Instellingen.Versleutel(slackWebhook.Trim()))
        ' A Bingo choice takes precedence over anything typed in TxtHubspotToken.
        Dim hubspotToken = If(_hubspotUitBingo, Me.FindControl(Of TextBox)("TxtHubspotToken").Text)
        ' A new Dictionary built from the current map, or from an empty one when the map is
        ' Nothing. The current company's entry is then written into this new dictionary rather
        ' than into the one held by Huidig.
        nieuw.HubspotPerBedrijf = New Dictionary(Of String, Instellingen.HubspotBedrijf)(
            If(Instellingen.Huidig.HubspotPerBedrijf,
                New Dictionary(Of String, Instellingen.HubspotBedrijf)))
        ' Read before the entry below is replaced, so it supplies the previous token when no new
        ' one is given.
        Dim huidigeHubspot = nieuw.Hubspot()
        ' The key comes from the server and database now on screen. Entries for other companies
        ' are carried over untouched, and this company's entry is always rebuilt.
        nieuw.HubspotPerBedrijf(Instellingen.BedrijfSleutel(nieuw.Server, nieuw.Database)) =
            New Instellingen.HubspotBedrijf() With {
                .Aan = Me.FindControl(Of CheckBox)("ChkHubspot").IsChecked.GetValueOrDefault(),
                .TokenVersleuteld = If(String.IsNullOrWhiteSpace(hubspotToken),
                    huidigeHubspot.TokenVersleuteld, Instellingen.Versleutel(hubspotToken.Trim()))}

        ' Als er geen nieuw wachtwoord is ingevuld, dan wordt de bewaarde
        ' waarde gebruikt; anders wordt het nieuwe versleuteld.
        Dim wachtwoordWaarde = Me.FindControl(Of TextBox)("TxtWachtwoord").Text
        ' An empty box keeps the stored SQL password. Any other input, whitespace included, goes
        ' to ZetWachtwoord.
        If String.IsNullOrEmpty(wachtwoordWaarde) Then
            nieuw.SqlWachtwoordVersleuteld = Instellingen.Huidig.SqlWachtwoordVersleuteld
        Else
            nieuw.ZetWachtwoord(wachtwoordWaarde)
        End If

        Return nieuw
    End Function

    ''' <summary>
    ''' Builds the Slack link from the unsaved screen values. The lambdas read from the uitScherm
    ''' snapshot taken at call time, not from later edits.
    ''' </summary>
    Private Function SlackVanScherm() As PrivoNix.Data.Relaties.SlackKoppeling
        Dim uitScherm = Ingevuld()
        Return New PrivoNix.Data.Relaties.SlackKoppeling(
            Function() uitScherm.SlackToken,
            Function() uitScherm.SlackWebhook,
            Nothing) With {.Adres = uitScherm.SlackUrl}
    End Function

    ''' <summary>
    ''' Maakt van de databasenaam de naam van een testprofiel: "test-"
    ''' gevolgd door enkel letters, cijfers, streepjes en liggende streepjes.
    ''' </summary>
    Private Shared Function TestProfiel(bron As String) As String
        ' Keeps only letters, digits, '-' and '_'. For example, "Prod DB.01" becomes
        ' "test-ProdDB01", and Nothing gives just "test-".
        Return "test-" & New String(If(bron, "").Where(
                       Function(c) Char.IsLetterOrDigit(c) OrElse c = "-"c OrElse c = "_"c).ToArray())
    End Function

End Class
