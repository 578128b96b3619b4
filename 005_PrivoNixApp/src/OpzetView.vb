' Builds a three-step setup screen: it finds the location files, connects to each file's system
' database to list its companies, lets the user pick companies and optional test copies, then
' saves settings profiles and desktop shortcuts and restarts the window. Steps 2 and 3 stay dimmed
' until ZoekAsync has filled _bedrijven. Samenvatten recomputes the summary text and the start
' button whenever a row checkbox or the icon option changes. InstellenAsync makes two passes over
' the checked rows. The first saves a profile for each company, and the second creates the
' requested test copies one at a time. The _bedrijven list and the _rijen panel are cleared and
' rebuilt together on each search.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Styling
Imports Avalonia.Threading
Imports PrivoNix.Data
Imports PrivoNix.Data.Beheer
Imports Microsoft.Data.SqlClient

''' <summary>De opzetwizard, in beeld: bedrijven zoeken in alle TALTENIX-locatiebestanden, kiezen wat
''' je er gebruikt, testomgevingen maken en de ERP starten. Werkt naast TALTENIX, op dezelfde
''' gegevens; aan TALTENIX zelf verandert niets.</summary>
Partial Public Class OpzetView
    Inherits UserControl

    ''' <summary>Eén rij per gevonden bedrijf, met wat je er precies van wil: gebruiken, nog een
    ''' testomgeving ernaast of allebei.</summary>
    Private Class Rij
        Public Bedrijf As GevondenBedrijf
        ''' <summary>
        ''' The location file whose connection listed this company. Aanmelding uses it to decide
        ''' which login ends up in this company's saved settings.
        ''' </summary>
        Public Loc As LocBestand
        ''' <summary>
        ''' Gebruik, Test and Status are created only in VoegRijToe. Samenvatten, Vergrendel and
        ''' InstellenAsync read them for every row in _bedrijven, so each row must have gone through
        ''' VoegRijToe before those run.
        ''' </summary>
        Public Gebruik As CheckBox
        Public Test As CheckBox
        Public Status As TextBlock
    End Class

    Private ReadOnly _venster As MainWindow
    Private ReadOnly _locs As List(Of LocBestand)
    Private ReadOnly _gebruiker As New TextBox With {.Text = "TALTENIX"}
    Private ReadOnly _wachtwoord As New TextBox With {.PasswordChar = "●"c,
                                                      .Watermark = "Wachtwoord van de SQL-gebruiker TALTENIX"}
    Private ReadOnly _windows As New CheckBox With {.Content = "Aanmelden met mijn Windows-account"}
    Private ReadOnly _verbindKnop As New Button With {.Content = "Verbinden"}
    Private ReadOnly _verbonden As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _rijen As New StackPanel With {.Spacing = 0}
    ''' <summary>
    ''' _stap2 and _stap3 are assigned only when at least one location file exists, otherwise they
    ''' stay Nothing. ZoekAsync returns at its first check in that case, before it touches them.
    ''' </summary>
    Private ReadOnly _stap2 As Border
    Private ReadOnly _stap3 As Border
    Private ReadOnly _iconen As New CheckBox With {.Content = "Iconen op het bureaublad (oranje = testomgeving)",
                                                   .IsChecked = True}
    Private ReadOnly _samenvatting As TextBlock = Kaart.CreateTextBlock("", "Body")
    Private ReadOnly _startKnop As New Button With {.Content = "Nu instellen", .IsEnabled = False,
                                                    .MinWidth = 160}
    Private ReadOnly _bezig As New ProgressBar With {.IsIndeterminate = True, .Height = 6, .IsVisible = False}
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    ''' <summary>
    ''' Rows in the order the companies were found, without duplicates. The display order and the
    ''' default ticks are worked out separately in ZoekAsync, and InstellenAsync processes rows in
    ''' this found order.
    ''' </summary>
    Private ReadOnly _bedrijven As New List(Of Rij)

    ''' <summary>De opzetwizard.</summary>
    Public Sub New(venster As MainWindow)
        _venster = venster
        ' The location files are read once, here. "Opnieuw zoeken" searches the same list again,
        ' so a file that appears later is only seen by a new instance of this view.
        _locs = TaltenixZoeker.LocBestanden()
        _melding.TextWrapping = TextWrapping.Wrap
        _samenvatting.TextWrapping = TextWrapping.Wrap
        _verbonden.TextWrapping = TextWrapping.Wrap
        _verbindKnop.Classes.Add("Primary")
        _startKnop.Classes.Add("Primary")

        Dim inhoud As New StackPanel With {.Spacing = 14, .MaxWidth = 760, .HorizontalAlignment = HorizontalAlignment.Left}
        inhoud.Children.Add(Kaart.CreateTextBlock("PRIVONIX instellen", "PageTitle"))
        Dim intro = Kaart.CreateTextBlock("In drie stappen klaar. De ERP werkt naast TALTENIX, op dezelfde gegevens: aan TALTENIX zelf verandert niets.", "PageSubtitle")
        intro.TextWrapping = TextWrapping.Wrap
        inhoud.Children.Add(intro)

        ' Without any location file, only this message and the manual-settings button are shown,
        ' and none of the three steps is built.
        If _locs.Count = 0 Then
            Dim geen = Kaart.CreateTextBlock("Geen sqlserver.loc van TALTENIX gevonden (niet in %APPDATA%\TALTENIX_NV en niet in de map van TALTENIX). Vul de server en de database zelf in.", "Muted")
            geen.TextWrapping = TextWrapping.Wrap
            inhoud.Children.Add(InKaart(geen))
        Else
            inhoud.Children.Add(Stap1())
            _stap2 = Stap(2, "Kies je bedrijven", MaakStap2())
            _stap3 = Stap(3, "Starten", MaakStap3())
            ' Steps 2 and 3 start disabled and are enabled only after a search has found at least
            ' one company.
            ZetActief(_stap2, False)
            ZetActief(_stap3, False)
            inhoud.Children.Add(_stap2)
            inhoud.Children.Add(_stap3)
        End If
        inhoud.Children.Add(_melding)
        ' Wie liever zelf de server en de database invult, gaat naar de instellingen.
        Dim zelf As New Button With {.Content = "Zelf instellen (server en database invullen)"}
        zelf.Classes.Add("Ghost")
        AddHandler zelf.Click, Sub(s, e) _venster.Toon("Instellingen")
        inhoud.Children.Add(zelf)

        AddHandler _verbindKnop.Click, Async Sub(s, e) Await ZoekAsync()
        AddHandler _startKnop.Click, Async Sub(s, e) Await InstellenAsync()
        AddHandler _iconen.IsCheckedChanged, Sub(s, e) Samenvatten()
        ' Pressing Enter in the password box starts the same search as the button. Marking the
        ' event as handled keeps the key from going any further.
        AddHandler _wachtwoord.KeyDown, Async Sub(s, e)
                                            If e.Key = Key.Enter Then
                                                e.Handled = True
                                                Await ZoekAsync()
                                            End If
                                        End Sub
        Content = New ScrollViewer With {.Content = inhoud}

        ' Staat de aanmelding in elk bestand, dan meteen zoeken.
        If _locs.Count > 0 Then
            ' When every file carries its own login, no password is needed. The search is then
            ' posted to the UI thread, so it runs after the constructor has finished and the
            ' content exists. Otherwise the password box gets focus once the view is attached.
            If _locs.All(Function(l) l.MetAanmelding) Then
                Dispatcher.UIThread.Post(Async Sub() Await ZoekAsync())
            Else
                AddHandler AttachedToVisualTree, Sub(s, e) _wachtwoord.Focus()
            End If
        End If
    End Sub

    ' ---------------------------------------------------------------------------- de kaarten

    ''' <summary>Een stap: het bolletje met het nummer, de titel en de inhoud in één kaart.</summary>
    Private Shared Function Stap(nummer As Integer, titel As String, inhoud As Control) As Border
        ' A 26×26 border with a corner radius of 13 (half the size) draws a full circle around the
        ' step number.
        Dim bolletje As New Border With {.Width = 26, .Height = 26, .CornerRadius = New CornerRadius(13),
                                         .VerticalAlignment = VerticalAlignment.Center,
                                         .Child = New TextBlock With {.Text = nummer.ToString(), .FontWeight = FontWeight.Bold, .FontSize = 13,
                                                                      .HorizontalAlignment = HorizontalAlignment.Center,
                                                                      .VerticalAlignment = VerticalAlignment.Center}}
        ' The colours come from resource observables, so a change to the AppBlue or OpBlauw
        ' resource recolours the circle without rebuilding it.
        bolletje.Bind(Border.BackgroundProperty, bolletje.GetResourceObservable("AppBlue"))
        DirectCast(bolletje.Child, TextBlock).Bind(TextBlock.ForegroundProperty, bolletje.GetResourceObservable("OpBlauw"))
        Dim kop As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 10}
        kop.Children.Add(bolletje)
        Dim kopTekst = Kaart.CreateTextBlock(titel, "SectionTitle")
        kopTekst.VerticalAlignment = VerticalAlignment.Center
        kop.Children.Add(kopTekst)
        Dim geheel As New StackPanel With {.Spacing = 10}
        geheel.Children.Add(kop)
        geheel.Children.Add(inhoud)
        Return InKaart(geheel)
    End Function

    Private Shared Sub ZetActief(stapKaart As Border, actief As Boolean)
        stapKaart.IsEnabled = actief
        stapKaart.Opacity = If(actief, 1, 0.55)
    End Sub

    ''' <summary>Stap 1: per gevonden TALTENIX een regel, en de aanmelding als die niet in het bestand staat.</summary>
    Private Function Stap1() As Border
        Dim inhoud As New StackPanel With {.Spacing = 8}
        ' Files are grouped by server and system database, ignoring case. For example, two files
        ' pointing at "srv · ERPSYS" and "SRV · erpsys" give one line, and its tooltip lists both
        ' paths.
        For Each groep In _locs.GroupBy(Function(l) (l.Server.ToUpperInvariant(), l.SysteemDatabase.ToUpperInvariant()))
            Dim eerste = groep.First()
            ' The login note reflects only the first file in the group, even if other files in the
            ' same group have no login of their own.
            Dim t = Kaart.CreateTextBlock("✓ " & VtF($"TALTENIX gevonden: {eerste.Server} · {eerste.SysteemDatabase}") & If(eerste.MetAanmelding, "  ·  " & Vt("aanmelding uit het bestand"), ""), "Body")
            t.TextWrapping = TextWrapping.Wrap
            ToolTip.SetTip(t, String.Join(Environment.NewLine, groep.Select(Function(x) x.Pad).Distinct(StringComparer.OrdinalIgnoreCase)))
            inhoud.Children.Add(t)
        Next

        ' The password field and the connect button are put into the tree only when at least one
        ' file lacks a login. In the other branch, the same _verbindKnop is restyled and reused as
        ' a search-again button.
        If _locs.Any(Function(l) Not l.MetAanmelding) Then
            Dim uitleg = Kaart.CreateTextBlock("Vul het wachtwoord in van de SQL-gebruiker TALTENIX: de login waarmee TALTENIX zelf met SQL Server verbindt. Dat is niet het wachtwoord van sa en niet dat van je gebruiker in TALTENIX. Iemand van TALTENIX vult dit in en klikt op Verbinden.", "Muted")
            uitleg.TextWrapping = TextWrapping.Wrap
            inhoud.Children.Add(uitleg)
            Dim veld As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,10,Auto")}
            veld.Children.Add(_wachtwoord)
            Grid.SetColumn(_verbindKnop, 2)
            veld.Children.Add(_verbindKnop)
            inhoud.Children.Add(veld)
            Dim andere As New StackPanel With {.Spacing = 8, .IsVisible = False}
            Dim keuze As New StackPanel With {.Spacing = 4}
            keuze.Children.Add(Kaart.CreateTextBlock("SQL-gebruiker", "FieldLabel"))
            _gebruiker.MaxWidth = 280
            _gebruiker.HorizontalAlignment = HorizontalAlignment.Left
            keuze.Children.Add(_gebruiker)
            andere.Children.Add(keuze)
            andere.Children.Add(_windows)
            ' Choosing Windows login hides the user name field and disables the password box.
            ' Aanmelding then ignores both values for files without their own login.
            AddHandler _windows.IsCheckedChanged, Sub(o, e)
                                                      Dim w = _windows.IsChecked.GetValueOrDefault()
                                                      keuze.IsVisible = Not w
                                                      _wachtwoord.IsEnabled = Not w
                                                  End Sub
            Dim andereKnop As New Button With {.Content = "Andere aanmelding…"}
            andereKnop.Classes.Add("Ghost")
            ' The alternative-login panel starts hidden, and this button only toggles its
            ' visibility.
            AddHandler andereKnop.Click, Sub(o, e) andere.IsVisible = Not andere.IsVisible
            inhoud.Children.Add(andereKnop)
            inhoud.Children.Add(andere)
        Else
            _verbindKnop.Content = "Opnieuw zoeken"
            _verbindKnop.Classes.Remove("Primary")
            _verbindKnop.Classes.Add("Secondary")
            _verbindKnop.HorizontalAlignment = HorizontalAlignment.Left
            inhoud.Children.Add(_verbindKnop)
        End If

        inhoud.Children.Add(_verbonden)
        Return Stap(1, "Verbinden met TALTENIX", inhoud)
    End Function

    Private Function MaakStap2() As Control
        Dim inhoud As New StackPanel With {.Spacing = 10}
        Dim uitleg = Kaart.CreateTextBlock("Vink aan welke bedrijven je in de ERP wil gebruiken. Een testomgeving is een kopie van dat bedrijf om veilig te proberen: wat je daarin doet, komt niet in je echte TALTENIX.", "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        inhoud.Children.Add(uitleg)
        inhoud.Children.Add(_rijen)
        inhoud.Children.Add(_iconen)
        Return inhoud
    End Function

    Private Function MaakStap3() As Control
        Dim inhoud As New StackPanel With {.Spacing = 10}
        inhoud.Children.Add(_samenvatting)
        inhoud.Children.Add(_startKnop)
        inhoud.Children.Add(_bezig)
        Return inhoud
    End Function

    Private Shared Function InKaart(inhoud As Control) As Border
        Dim rand As New Border With {.Child = inhoud}
        rand.Classes.Add("Card")
        Return rand
    End Function

    ' ------------------------------------------------------------------- de rijen in stap 2

    Private Function Kolommen() As Grid
        ' The header and every row share these column definitions: a flexible name column, a
        ' 16-pixel gap, and a fixed 250-pixel test column. This keeps the two columns aligned.
        Return New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,16,250")}
    End Function

    Private Sub VoegKopToe()
        Dim kop As Grid = Kolommen()
        kop.Margin = New Thickness(0, 0, 0, 4)
        kop.Children.Add(Kaart.CreateTextBlock("Gebruiken in de ERP", "FieldLabel"))
        Dim v = Kaart.CreateTextBlock("Testomgeving (kopie)", "FieldLabel")
        Grid.SetColumn(v, 2)
        kop.Children.Add(v)
        _rijen.Children.Add(kop)
    End Sub

    ''' <summary>
    ''' Zero or negative sizes give an empty string. Values under 1024 stay in MB, for example 512
    ''' gives "512 MB". Larger values are divided by 1024, so 2048 gives "2.0 GB" with the current
    ''' culture's decimal separator.
    ''' </summary>
    Private Shared Function Grootte(mb As Long) As String
        If mb <= 0 Then Return ""
        If mb < 1024 Then Return $"{mb:N0} MB"
        Return $"{mb / 1024.0:N1} GB"
    End Function

    ''' <summary>
    ''' standaard is the suggested tick for the company. A company whose database was not found is
    ''' always shown unticked and disabled, whatever standaard says.
    ''' </summary>
    Private Sub VoegRijToe(r As Rij, standaard As Boolean)
        Dim b As GevondenBedrijf = r.Bedrijf
        Dim rij As Grid = Kolommen()
        rij.Margin = New Thickness(0, 6, 0, 6)

        Dim tekst As New StackPanel With {.Spacing = 1}
        tekst.Children.Add(New TextBlock With {.Text = b.Naam, .FontWeight = FontWeight.SemiBold,
                                               .TextWrapping = TextWrapping.Wrap})
        ' The second line is the database name, followed only by the tags that apply: size,
        ' archived, or missing database, each separated by a dot.
        Dim onder = b.Database &
            If(b.GrootteMb > 0, "  ·  " & Grootte(b.GrootteMb), "") &
            If(b.Gearchiveerd, "  ·  " & Vt("gearchiveerd"), "") &
            If(Not b.Bestaat, "  ·  " & Vt("database niet gevonden"), "")
        tekst.Children.Add(Kaart.CreateTextBlock(onder, "Muted"))
        r.Gebruik = New CheckBox With {.Content = tekst, .IsEnabled = b.Bestaat,
                                       .IsChecked = If(Not b.Bestaat, False, standaard)}
        ToolTip.SetTip(r.Gebruik, VtF($"Server {b.Server}, systeemdatabase {b.SysteemDatabase} (uit {r.Loc.Pad})"))
        rij.Children.Add(r.Gebruik)

        Dim rest As New StackPanel With {.Spacing = 1}
        ' When a test copy already exists, the checkbox means "copy again" and starts unticked, so
        ' nothing is overwritten by default. Otherwise it starts with the same state as Gebruik.
        If b.TestBestaat Then
            r.Test = New CheckBox With {.Content = "Opnieuw kopiëren", .IsChecked = False}
            rest.Children.Add(r.Test)
            rest.Children.Add(Kaart.CreateTextBlock(VtF($"{Testomgeving.TestNaam(b.Database)} bestaat al en krijgt ook een icoon"), "Muted"))
        Else
            r.Test = New CheckBox With {.Content = "Testomgeving maken", .IsChecked = r.Gebruik.IsChecked}
            rest.Children.Add(r.Test)
            ' 5120 MB is 5 GB. From that size on, the row warns that copying can take long.
            rest.Children.Add(Kaart.CreateTextBlock(If(b.GrootteMb >= 5120, Vt("grote database: kan lang duren"), Vt("duurt enkele minuten")), "Muted"))
        End If
        r.Status = New TextBlock With {.IsVisible = False, .FontWeight = FontWeight.SemiBold,
                                       .TextWrapping = TextWrapping.Wrap}
        rest.Children.Add(r.Status)
        ' The whole test column is hidden for a company whose database does not exist.
        rest.IsVisible = b.Bestaat
        Grid.SetColumn(rest, 2)
        rij.Children.Add(rest)

        ' A test copy can only be chosen for a company that is also chosen for use.
        r.Test.IsEnabled = r.Gebruik.IsChecked.GetValueOrDefault()
        ' Unticking a company also clears its test tick. Ticking it switches the test on only when
        ' no copy exists yet, so an existing copy is never recopied without an explicit tick.
        AddHandler r.Gebruik.IsCheckedChanged, Sub(s, e)
                                                   Dim aan = r.Gebruik.IsChecked.GetValueOrDefault()
                                                   r.Test.IsEnabled = aan
                                                   If Not aan Then r.Test.IsChecked = False
                                                   If aan AndAlso Not r.Bedrijf.TestBestaat Then r.Test.IsChecked = True
                                                   Samenvatten()
                                               End Sub
        AddHandler r.Test.IsCheckedChanged, Sub(s, e) Samenvatten()

        ' A separator line goes before each row, including the first one under the header.
        Dim streep As New Border With {.Height = 1, .Margin = New Thickness(0, 0, 0, 0)}
        streep.Bind(Border.BackgroundProperty, streep.GetResourceObservable("Line"))
        _rijen.Children.Add(streep)
        _rijen.Children.Add(rij)
    End Sub

    ' -------------------------------------------------------------------- aanmelden en zoeken

    ''' <summary>De samenvatting onderaan: wat er gebeurt.</summary>
    Private Sub Samenvatten()
        ' Test copies are counted only among companies ticked for use, matching the rows that
        ' InstellenAsync's second pass will process.
        Dim gekozen = _bedrijven.Where(Function(r) r.Gebruik.IsChecked.GetValueOrDefault()).ToList()
        Dim testen = gekozen.Where(Function(r) r.Test.IsChecked.GetValueOrDefault()).ToList()
        ' With nothing ticked, the start button is disabled. This is the only place in this view
        ' that switches it back on after a search.
        If gekozen.Count = 0 Then
            _samenvatting.Text = Vt("Vink in stap 2 minstens één bedrijf aan.")
            _startKnop.IsEnabled = False
            Return
        End If
        Dim tekst = If(gekozen.Count = 1, VtF($"{gekozen(0).Bedrijf.Naam} wordt ingesteld"),
                       VtF($"{gekozen.Count} bedrijven worden ingesteld"))
        ' IsChecked is nullable, so the comparison with True treats an undetermined state as no
        ' icons.
        If _iconen.IsChecked = True Then tekst &= Vt(", met een icoon op het bureaublad")
        If testen.Count = 0 Then
            tekst &= ". " & Vt("Dat is zo gebeurd.")
        Else
            tekst &= ". " & If(testen.Count = 1, Vt("Daarna wordt de testomgeving gemaakt"),
                               VtF($"Daarna worden {testen.Count} testomgevingen gemaakt")) & ": " &
                     Vt("hoe lang dat duurt, hangt af van de grootte van de database en van de SQL Server (enkele minuten, bij een grote database langer). Laat dit venster open; TALTENIX mag gewoon open blijven en je kan er verder in werken.")
        End If
        _samenvatting.Text = tekst
        _startKnop.IsEnabled = True
    End Sub

    ''' <summary>Welke aanmelding bij dit bestand hoort: uit het bestand zelf, met Windows, of de
    ''' SQL-gebruiker van dit scherm.</summary>
    Private Function Aanmelding(l As LocBestand) As (Windows As Boolean, Gebruiker As String, Wachtwoord As String)
        ' A login stored in the location file always wins over this screen. The Windows option and
        ' the typed user and password apply only to files without a login of their own.
        If l.MetAanmelding Then Return (False, l.AanmeldGebruiker, l.Wachtwoord)
        If _windows.IsChecked = True Then Return (True, "", "")
        ' The user name is trimmed but the password is passed exactly as typed. Nothing becomes an
        ' empty string.
        Return (False, If(_gebruiker.Text, "").Trim(), If(_wachtwoord.Text, ""))
    End Function

    Private Function Verbinding(l As LocBestand) As String
        Dim a = Aanmelding(l)
        ' The 10-second connect timeout limits how long an unreachable server stalls the search.
        ' Files are tried one after another, so each dead server can add up to that delay.
        Dim cs As New SqlConnectionStringBuilder With {
            .DataSource = l.Server, .InitialCatalog = l.SysteemDatabase, .TrustServerCertificate = True,
            .ApplicationName = "PRIVONIX", .ConnectTimeout = 10}
        If a.Windows Then
            cs.IntegratedSecurity = True
        Else
            cs.UserID = a.Gebruiker
            cs.Password = a.Wachtwoord
        End If
        Return cs.ConnectionString
    End Function

    ''' <summary>
    ''' Error 18456 maps to a refused-login message and 4060 to a missing-or-inaccessible system
    ''' database. Every other number is reported as unreachable. ZoekAsync keeps the full exception
    ''' text separately for the tooltip.
    ''' </summary>
    Private Shared Function KorteFout(l As LocBestand, ex As SqlException) As String
        Dim naam = $"{l.Server} · {l.SysteemDatabase}"
        Select Case ex.Number
            Case 18456
                Return "⚠ " & VtF($"{naam}: aanmelding geweigerd. Klopt het wachtwoord?")
            Case 4060
                Return "⚠ " & VtF($"{naam}: de systeemdatabase bestaat niet of je hebt er geen toegang toe.")
            Case Else
                Return "⚠ " & VtF($"{naam}: niet bereikbaar (server niet gevonden of geen verbinding).")
        End Select
    End Function

    Private Shared Function ProfielNaam(database As String) As String
        ' Only letters, digits, "-" and "_" are kept. For example "Firma B.V." becomes "FirmaBV",
        ' and Nothing becomes an empty name.
        Return New String((If(database, "")).Where(Function(c) Char.IsLetterOrDigit(c) OrElse c = "-"c OrElse c = "_"c).ToArray())
    End Function

    Private Shared Sub ZetStatus(r As Rij, tekst As String)
        r.Status.Text = tekst
        ' An empty text hides the status line, so ZetStatus(r, "") clears a row's status.
        r.Status.IsVisible = tekst <> ""
    End Sub

    ''' <summary>Bewaart een profiel voor de testomgeving van dit bedrijf, met een eigen icoon als
    ''' dat gevraagd is.</summary>
    Private Sub TestProfiel(b As GevondenBedrijf, inst As Instellingen, iconen As Boolean)
        Dim testNaam = Testomgeving.TestNaam(b.Database)
        Dim profiel As String = "test-" & ProfielNaam(b.Database)
        Dim testInst = inst.Kopie()
        testInst.Database = testNaam
        testInst.SysteemDatabase = ""
        testInst.ZonderKoppelingen()
        Instellingen.BewaarProfiel(profiel, testInst)
        If iconen Then
            Snelkoppeling.OpBureaublad($"PRIVONIX - {b.Naam} (TEST)", $"--profiel {profiel}",
                                       VtF($"PRIVONIX op de testomgeving {testNaam} (een kopie: niets echt versturen)"),
                                       System.IO.Path.Combine(AppContext.BaseDirectory, "app-test.ico"))
        End If
    End Sub

    ''' <summary>Vastzetten tijdens het werk en loskoppelen als het klaar is.</summary>
    Private Sub Vergrendel(aan As Boolean)
        _verbindKnop.IsEnabled = Not aan
        _wachtwoord.IsEnabled = Not aan
        _startKnop.IsEnabled = Not aan
        _iconen.IsEnabled = Not aan
        For Each r In _bedrijven
            r.Gebruik.IsEnabled = Not aan AndAlso r.Bedrijf.Bestaat
            r.Test.IsEnabled = Not aan AndAlso r.Gebruik.IsChecked.GetValueOrDefault()
        Next
        _bezig.IsVisible = aan
    End Sub

    ''' <summary>
    ''' Searches every location file in turn and rebuilds the company rows from scratch. It enables
    ''' steps 2 and 3 only when at least one company was found.
    ''' </summary>
    Private Async Function ZoekAsync() As Task
        If _locs.Count = 0 Then Return
        ' A password is required only when Windows login is off and at least one file has no login
        ' of its own.
        If Not _windows.IsChecked.GetValueOrDefault() AndAlso
           _locs.Any(Function(l) Not l.MetAanmelding) AndAlso String.IsNullOrEmpty(_wachtwoord.Text) Then
            _verbonden.Text = Vt("Vul eerst het wachtwoord in.")
            _wachtwoord.Focus()
            Return
        End If
        _verbindKnop.IsEnabled = False
        _startKnop.IsEnabled = False
        ZetActief(_stap2, False)
        ZetActief(_stap3, False)
        ' Earlier rows and their checkboxes are discarded, so a new search never mixes with the
        ' previous result.
        _rijen.Children.Clear()
        _bedrijven.Clear()
        _melding.Text = ""
        _verbonden.Text = Vt("Verbinden…")
        Dim fouten As New List(Of String)
        Dim ruw As New List(Of String)
        Try
            For Each l In _locs
                Try
                    ' A SqlException only marks that one file as failed, and the remaining files
                    ' are still searched. Any other exception falls through to the outer Catch and
                    ' ends the whole search.
                    For Each b In Await Bedrijvenzoeker.BedrijvenAsync(Verbinding(l), l.SysteemDatabase)
                        ' A company counts as a duplicate when ServerNaam and Database match,
                        ' ignoring case. The first file that lists it wins, and that file's path
                        ' is stored in Bron.
                        If Not _bedrijven.Any(Function(r) String.Equals(r.Bedrijf.ServerNaam, b.ServerNaam, StringComparison.OrdinalIgnoreCase) AndAlso
                                                           String.Equals(r.Bedrijf.Database, b.Database, StringComparison.OrdinalIgnoreCase)) Then
                            b.Bron = l.Pad
                            _bedrijven.Add(New Rij With {.Bedrijf = b, .Loc = l})
                        End If
                    Next
                Catch ex As SqlException
                    fouten.Add(KorteFout(l, ex))
                    ruw.Add($"{l.Server} · {l.SysteemDatabase}: {ex.Message}")
                End Try
            Next
            ' With no companies found, the short errors are shown under the message and the raw
            ' messages go into its tooltip. Steps 2 and 3 stay disabled.
            If _bedrijven.Count = 0 Then
                _verbonden.Text = "✗ " & Vt("Geen bedrijven gevonden.") & If(fouten.Count > 0, Environment.NewLine & String.Join(Environment.NewLine, fouten), "")
                ToolTip.SetTip(_verbonden, If(ruw.Count > 0, String.Join(Environment.NewLine, ruw), Nothing))
                Return
            End If
            ' Staat er een bruikbaar bedrijf in sqlserver.loc zelf? Dan staan standaard alleen de
            ' bedrijven uit dat bestand aangevinkt, en komen ze bovenaan.
            Dim uitLoc As RowFunc(Of Rij, Boolean) = Function(x) System.IO.Path.GetFileName(x.Loc.Pad).Equals("sqlserver.loc", StringComparison.OrdinalIgnoreCase)
            Dim inHoofdArchief = _bedrijven.Any(Function(x) x.Bedrijf.Bestaat AndAlso Not x.Bedrijf.Gearchiveerd AndAlso uitLoc(x))
            VoegKopToe()
            ' Rows are ordered so usable companies (existing and not archived) come first. Within
            ' each group, rows from the main file come before the rest, and then rows are sorted
            ' by name.
            For Each r In _bedrijven.OrderBy(Function(x) If(x.Bedrijf.Bestaat AndAlso Not x.Bedrijf.Gearchiveerd, 0, 1)).ThenBy(Function(x) If(Not uitLoc(x), 1, 0)).ThenBy(Function(x) x.Bedrijf.Naam)
                ' Default tick: not archived, and either the main file has no usable company or
                ' the row comes from the main file. For example, main file A usable plus other
                ' file B gives A ticked and B not. If the main file only has an archived C, B is
                ' ticked.
                VoegRijToe(r, Not r.Bedrijf.Gearchiveerd AndAlso (Not inHoofdArchief OrElse uitLoc(r)))
            Next
            Dim n = _bedrijven.Count
            _verbonden.Text = "✓ " & If(n = 1, Vt("Verbonden: 1 bedrijf gevonden."), VtF($"Verbonden: {n} bedrijven gevonden.")) & If(fouten.Count > 0, Environment.NewLine & String.Join(Environment.NewLine, fouten), "")
            ToolTip.SetTip(_verbonden, If(ruw.Count > 0, String.Join(Environment.NewLine, ruw), Nothing))
            ZetActief(_stap2, True)
            ZetActief(_stap3, True)
            ' Samenvatten runs after the rows exist, and it decides whether the start button
            ' becomes enabled.
            Samenvatten()
        Catch ex As Exception
            _verbonden.Text = "✗ " & ex.Message
        Finally
            ' Only the connect button is re-enabled here. The start button is left as Samenvatten
            ' set it, or disabled when nothing was found.
            _verbindKnop.IsEnabled = True
        End Try
    End Function

    ''' <summary>
    ''' Applies the ticked companies in found order. It saves profiles and shortcuts first, then
    ''' creates test copies, and finally makes the first company's settings current and restarts the
    ''' window.
    ''' </summary>
    Private Async Function InstellenAsync() As Task
        Dim gekozen = _bedrijven.Where(Function(r) r.Gebruik.IsChecked.GetValueOrDefault()).ToList()
        If gekozen.Count = 0 Then
            _melding.Text = Vt("Vink minstens één bedrijf aan.")
            Return
        End If
        Vergrendel(True)
        Dim klaar As New List(Of String)
        Dim hoofdInst As Instellingen = Nothing
        Dim iconen As Boolean = _iconen.IsChecked.GetValueOrDefault()
        Dim vooraf As New Dictionary(Of Rij, Instellingen)
        Dim regelIndex As New Dictionary(Of Rij, Integer)
        Try
            For Each r In gekozen
                Dim b = r.Bedrijf
                ' The login follows the row's own location file, so companies from different files
                ' can end up with different logins.
                Dim a = Aanmelding(r.Loc)
                ' Each company starts from a copy of the current settings, so everything except
                ' connection and login carries over.
                Dim inst = Instellingen.Huidig.Kopie()
                inst.Server = b.Server
                inst.Database = b.Database
                ' Heet de systeemdatabase gewoon naar de database met SYSTEM erachter, dan hoeft
                ' die niet apart in de instellingen.
                inst.SysteemDatabase = If(String.Equals(b.SysteemDatabase, b.Database & "SYSTEM", StringComparison.OrdinalIgnoreCase), "", b.SysteemDatabase)
                inst.WindowsAanmelding = a.Windows
                inst.SqlGebruiker = a.Gebruiker
                inst.ZetWachtwoord(a.Wachtwoord)
                ' The first ticked company in _bedrijven order is saved under the current profile
                ' name and keeps its links. Each later company gets its own profile from
                ' ProfielNaam, with the links removed.
                Dim profiel As String = If(hoofdInst Is Nothing, Instellingen.Profiel, ProfielNaam(b.Database))
                If hoofdInst IsNot Nothing Then inst.ZonderKoppelingen()
                Instellingen.BewaarProfiel(profiel, inst)
                If hoofdInst Is Nothing Then hoofdInst = inst
                ' The second pass needs each row's saved settings and the position of its line in
                ' klaar, so it can append the test result to the right line.
                vooraf(r) = inst
                regelIndex(r) = klaar.Count
                If iconen Then
                    ' When the profile name is empty, the shortcut is created without a profile
                    ' argument.
                    Snelkoppeling.OpBureaublad($"PRIVONIX - {b.Naam}", If(profiel = "", "", $"--profiel {profiel}"), VtF($"PRIVONIX op {b.Database}"), "")
                End If
                ' An existing test copy that is not being recopied still gets its profile and,
                ' optionally, its icon right away.
                If b.TestBestaat AndAlso Not r.Test.IsChecked.GetValueOrDefault() Then TestProfiel(b, inst, iconen)
                ZetStatus(r, If(r.Test.IsChecked.GetValueOrDefault(), "⏳ " & Vt("wacht…"), "✓ " & Vt("klaar")))
                klaar.Add(VtF($"✓ {b.Naam} ingesteld") & If(iconen, Vt(", icoon op het bureaublad"), "") &
                          If(b.TestBestaat AndAlso Not r.Test.IsChecked.GetValueOrDefault(), VtF($", testomgeving {Testomgeving.TestNaam(b.Database)}"), ""))
            Next
            ' Daarna de testomgevingen, één voor één. Ontbreken de rechten op de SQL Server, dan
            ' worden de volgende overgeslagen.
            Dim geenRechten As Boolean = False
            ' Test copies are made one at a time, in the same order as the first pass.
            For Each r In gekozen.Where(Function(x) x.Test.IsChecked.GetValueOrDefault())
                Dim b = r.Bedrijf
                Dim inst = vooraf(r)
                Dim regel = regelIndex(r)
                ' After one permission failure, every remaining test copy is skipped without
                ' another check.
                If geenRechten Then
                    ZetStatus(r, "– " & Vt("overgeslagen (rechten op SQL Server)"))
                    Continue For
                End If
                ZetStatus(r, "⏳ " & Vt("bezig…"))
                _melding.Text = VtF($"{b.Naam}: testomgeving maken…")
                Dim rechten = Await Testomgeving.RechtenAsync(inst.ConnectionString(), b.Database, b.SysteemDatabase)
                ' The permissions dialog is shown only when the check fails. When it reports
                ' success, the permissions are checked once more before deciding.
                If Not rechten.InOrde AndAlso Await Testomgevingdialoog.ToonRechtenAsync(Me, rechten, inst.ConnectionString()) Then
                    rechten = Await Testomgeving.RechtenAsync(inst.ConnectionString(), b.Database, b.SysteemDatabase)
                End If
                If Not rechten.InOrde Then
                    geenRechten = True
                    ZetStatus(r, "✗ " & Vt("geen rechten op SQL Server"))
                    klaar(regel) &= Vt(", geen testomgeving (rechten op SQL Server)")
                    Continue For
                End If
                ' Progress reports arrive through the UI thread and can come in after MaakAsync
                ' has returned. This flag drops those late reports so they do not overwrite the
                ' final status.
                Dim afgelopen = False
                Dim fout As String = Await Testomgeving.MaakAsync(inst.ConnectionString(), b.Database,
                    New Progress(Of String)(Sub(t)
                                                If afgelopen OrElse String.IsNullOrEmpty(t) Then Return
                                                _melding.Text = b.Naam & ": " & t
                                                ZetStatus(r, "⏳ " & t)
                                            End Sub), Global.System.Threading.CancellationToken.None, b.SysteemDatabase)
                afgelopen = True
                ' An empty string from MaakAsync means success. Any other text is shown as the
                ' failure reason on the row and in the summary line.
                If fout <> "" Then
                    ZetStatus(r, "✗ " & fout)
                    klaar(regel) &= ", " & Vt("testomgeving lukte niet: ") & fout
                Else
                    TestProfiel(b, inst, iconen)
                    ZetStatus(r, "✓ " & Vt("testomgeving klaar"))
                    klaar(regel) &= VtF($", testomgeving {Testomgeving.TestNaam(b.Database)}")
                End If
            Next
            ' Geen verbindingen uit het werk hierboven in de pool laten hangen.
            SqlConnection.ClearAllPools()
            _bezig.IsVisible = False
            _melding.Text = String.Join(Environment.NewLine, klaar.Select(Function(v) v & "."))
            ' The restart waits until the user has closed this dialog.
            Await Dialoog.VraagAsync(Me, Vt("Klaar"),
                String.Join(Environment.NewLine, klaar.Select(Function(v) v & ".")) & Environment.NewLine & Environment.NewLine &
                VtF($"De ERP start nu op {gekozen(0).Bedrijf.Naam}. Meld aan met je gebruiker van TALTENIX."), {"OK"})
            ' Het eerste bedrijf wordt de huidige instelling; daarna start de ERP opnieuw.
            Instellingen.Huidig = hoofdInst
            _venster.Herstart()
        Catch ex As Exception
            ' Profiles and shortcuts saved before the exception stay in place. Only the controls
            ' are unlocked so the user can try again.
            _melding.Text = Vt("Instellen lukte niet: ") & ex.Message
            Vergrendel(False)
        Finally
            ' De beheerdersaanmelding van de rechtendialoog niet bewaren.
            Testomgevingdialoog.VergeetBeheerder()
        End Try
    End Function
End Class
