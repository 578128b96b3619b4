' Builds a settings panel for KBO Open Data, with fields for the portal login, password, address
' and database name, and buttons to save, load a full zip extract, stop a running job or finish an
' interrupted one. LeesAsync fills the fields and then calls ToonStandAsync to describe the
' database. BewaarAsync writes the fields back, and LaadAsync saves them first so the load uses
' what is on screen. Loading and finishing run on a worker through Task.Run, with progress text
' posted to _melding. _annuleer is the shared marker of a running job: it is set at the start and
' cleared in Finally.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Platform.Storage
Imports Avalonia.Threading
Imports PrivoNix.Aanmelding

''' <summary>
''' Instellingenpaneel voor KBO Open Data: de portal-login en naam van de KBO-
''' database, plus het laden van het volledige bestand. De database staat op
''' dezelfde SQL Server als de ERP, maar naast de bedrijfsdatabases zodat
''' alle bedrijven op die server haar delen.
''' </summary>
Public Class KboPaneel
    Inherits UserControl

    Private ReadOnly _d As Diensten
    ''' <summary>
    ''' True when the user has the Beheer right checked in the constructor. It gates editing in
    ''' ZetToegang and decides whether _laden is re-enabled after a job.
    ''' </summary>
    Private ReadOnly _mag As Boolean
    Private ReadOnly _login As TextBox
    Private ReadOnly _wachtwoord As TextBox
    Private ReadOnly _adres As TextBox
    Private ReadOnly _database As TextBox
    ''' <summary>
    ''' _staat holds the database status written by ToonStandAsync or a read error. _melding holds
    ''' progress text and the outcome of save, load and finish.
    ''' </summary>
    Private ReadOnly _staat As TextBlock
    Private ReadOnly _melding As TextBlock
    Private ReadOnly _laden As Button
    Private ReadOnly _stop As Button
    Private ReadOnly _afwerken As Button
    ''' <summary>
    ''' Non-Nothing only while a load or finish job runs. ToonStandAsync and the Stop button both
    ''' rely on this, so it must be cleared once the job ends.
    ''' </summary>
    Private _annuleer As System.Threading.CancellationTokenSource
    Private ReadOnly _bewaar As Button
    ''' <summary>
    ''' Warning shown by ZetToegang only while the KBO extension key is missing.
    ''' </summary>
    Private ReadOnly _zonderSleutel As TextBlock

    ''' <summary>De webpagina van de KBO-portal.</summary>
    Public Const PortalAdres As String = "https://kbopub.economie.fgov.be/kbo-open-data"

    Public Sub New(ByVal diensten As Diensten)
        _login = New TextBox With {.Width = 320, .HorizontalAlignment = HorizontalAlignment.Left}
        _wachtwoord = New TextBox With {.PasswordChar = "●"c, .Width = 320, .HorizontalAlignment = HorizontalAlignment.Left,
            .Watermark = "(leeg = ongewijzigd)"}
        _adres = New TextBox With {.Width = 320, .HorizontalAlignment = HorizontalAlignment.Left, .Watermark = PortalAdres}
        _database = New TextBox With {.Width = 320, .HorizontalAlignment = HorizontalAlignment.Left, .Watermark = "TaltenixKbo"}
        _staat = Kaart.CreateTextBlock("", "Muted")
        _melding = Kaart.CreateTextBlock("", "Muted")
        _laden = New Button With {.Content = "Volledig bestand laden…"}
        _stop = New Button With {.Content = "Stoppen", .IsVisible = False}
        _afwerken = New Button With {.Content = "Laden afwerken", .IsVisible = False}
        _bewaar = New Button With {.Content = "Bewaren"}
        _zonderSleutel = Kaart.CreateTextBlock("Voor KBO Open Data is een extensiesleutel van Taltenix nodig: vul ze hierboven in bij Extensiesleutel.", "Muted")
        _d = diensten
        ' Assigned after the controls are built but before ZetToegang runs, which reads both _d
        ' and _mag.
        _mag = diensten.Mag(19, Toegang.Beheer)

        _laden.Classes.Add("Secondary")
        _stop.Classes.Add("Secondary")
        _afwerken.Classes.Add("Primary")
        ToolTip.SetTip(_afwerken, "Het vorige laden werd onderbroken nadat alles ingelezen was (bv. de ERP " &
            "werd gesloten). Afwerken maakt de lijsten voor het scherm uit wat er al staat, zonder opnieuw in te lezen.")
        ToolTip.SetTip(_laden, "Kies het volledige bestand (KboOpenData_…_Full.zip) dat je op de KBO-portal " &
            "downloadde. Het laden duurt enkele minuten; wie intussen zoekt, ziet de vorige stand.")
        ToolTip.SetTip(_database, "Een aparte database op dezelfde SQL Server als TALTENIX, voor alle bedrijven " &
            "op die server samen. Ze wordt aangemaakt bij het eerste laden.")
        _bewaar.Classes.Add("Primary")
        _zonderSleutel.TextWrapping = TextWrapping.Wrap
        _zonderSleutel.Foreground = Thema.Borstel("#B7791F")
        Dim portal = New Button With {.Content = "KBO-portal openen ↗"}
        portal.Classes.Add("Secondary")
        ToolTip.SetTip(portal, "Opent de KBO-portal in je browser: registreren (gratis), aanmelden en het " &
            "volledige bestand downloaden.")

        AddHandler _bewaar.Click, Async Sub(s, e) Await BewaarAsync()
        AddHandler _laden.Click, Async Sub(s, e) Await LaadAsync()
        AddHandler _stop.Click, Sub(s, e) _annuleer?.Cancel()
        AddHandler _afwerken.Click, Async Sub(s, e) Await AfwerkenAsync()
        AddHandler portal.Click, Sub(s, e) ContactLinks.Open(PortalAdres)

        Dim intro = Kaart.CreateTextBlock("Met KBO Open Data (FOD Economie) zoekt verkoop in Relaties › Prospectie (KBO) " &
            "nieuwe bedrijven per activiteit en periode, en ziet meteen wie al in TALTENIX staat. De gegevens komen " &
            "in een aparte database op dezelfde SQL Server, niet in de TALTENIX-database. De login van de " &
            "KBO-portal wordt versleuteld bewaard in de database van dit bedrijf.", "Muted")
        intro.TextWrapping = TextWrapping.Wrap
        Dim afwerking = Kaart.CreateTextBlock("Download nu het volledige bestand (…_Full.zip) zelf op de KBO-portal en " &
            "kies het hier met Volledig bestand laden. Het automatisch ophalen en bijwerken met de dagelijkse " &
            "updates volgt.", "Muted")
        afwerking.TextWrapping = TextWrapping.Wrap
        _staat.TextWrapping = TextWrapping.Wrap
        _melding.TextWrapping = TextWrapping.Wrap

        Dim acties = New WrapPanel With {.Orientation = Orientation.Horizontal}
        ' The right and bottom margins keep the spacing even when the WrapPanel moves buttons to a
        ' second row.
        For Each b In New Button() {_bewaar, _afwerken, _laden, _stop, portal}
            b.Margin = New Thickness(0, 0, 10, 6)
            acties.Children.Add(b)
        Next
        Dim inhoud = New StackPanel With {.Spacing = 8}
        inhoud.Children.Add(intro)
        inhoud.Children.Add(_zonderSleutel)
        inhoud.Children.Add(Kaart.CreateTextBlock("Login (KBO-portal)", "FieldLabel"))
        inhoud.Children.Add(_login)
        inhoud.Children.Add(Kaart.CreateTextBlock("Wachtwoord", "FieldLabel"))
        inhoud.Children.Add(_wachtwoord)
        inhoud.Children.Add(Kaart.CreateTextBlock("Adres (leeg = de KBO-portal van de FOD Economie)", "FieldLabel"))
        inhoud.Children.Add(_adres)
        inhoud.Children.Add(Kaart.CreateTextBlock("Database (op dezelfde SQL Server)", "FieldLabel"))
        inhoud.Children.Add(_database)
        inhoud.Children.Add(_staat)
        inhoud.Children.Add(afwerking)
        inhoud.Children.Add(acties)
        inhoud.Children.Add(_melding)
        ' Without the right this message replaces the empty _melding, though later actions may
        ' overwrite it.
        If Not _mag Then _melding.Text = VertaalFuncties.Vt("Enkel bekijken: je hebt in TALTENIX geen recht om de instellingen te wijzigen.")

        Content = inhoud
        ZetToegang()
        ' The constructor cannot await, so the first read is posted to the UI thread and runs
        ' after construction finishes.
        Dispatcher.UIThread.Post(Async Sub() Await LeesAsync())
    End Sub

    ''' <summary>Werkt de toegang bij en leest de instellingen opnieuw.</summary>
    Public Sub Vernieuw()
        ' Access is rechecked because the extension key or rights may have changed since the panel
        ' was built.
        ZetToegang()
        Dispatcher.UIThread.Post(Async Sub() Await LeesAsync())
    End Sub

    ''' <summary>
    ''' Editing needs both the right and the "KBO" extension. For example, with _mag True but no
    ''' key, every input and action button except Stop and the portal link is disabled and the
    ''' warning is shown.
    ''' </summary>
    Private Sub ZetToegang()
        Dim heeftSleutel = _d.HeeftExtensie("KBO")
        Dim actief = _mag AndAlso heeftSleutel
        ' _stop is not in this list, so a running job can still be stopped whatever the access
        ' state.
        For Each c As Control In New Control() {_login, _wachtwoord, _adres, _database, _bewaar, _laden, _afwerken}
            c.IsEnabled = actief
        Next
        _zonderSleutel.IsVisible = Not heeftSleutel
    End Sub

    ''' <summary>Laadt eerst de instellingen, dan de stand van het laden.</summary>
    Private Async Function LeesAsync() As Task
        ' Any failure in reading settings, the address or the status ends up as a single message
        ' in _staat; fields already filled keep their values.
        Try
            Dim kboInstellingen = Await _d.Kbo.InstellingenAsync()
            _login.Text = kboInstellingen.Login
            _adres.Text = Await _d.Bedrijfsinstellingen.ErpWaardeAsync(Data.Kbo.SqlKbo.UrlSleutel)
            ' A stored empty name is shown as the default, so saving without editing stores
            ' TaltenixKbo.
            _database.Text = If(kboInstellingen.Database = "", "TaltenixKbo", kboInstellingen.Database)
            ' The password itself is never read back. Only the watermark tells whether one is
            ' stored.
            _wachtwoord.Watermark = If(kboInstellingen.HeeftWachtwoord, VertaalFuncties.Vt("(ingevuld; leeg = ongewijzigd)"),
                VertaalFuncties.Vt("(nog niet ingevuld)"))
            Await ToonStandAsync()
        Catch ex As Exception
            _staat.Text = VertaalFuncties.Vt("Laden lukte niet: ") & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' The cases are checked in order and the first match wins. An empty database name takes
    ''' precedence over an error text, which takes precedence over a missing database, then an empty
    ''' one, then the loaded summary.
    ''' </summary>
    Private Async Function ToonStandAsync() As Task
        Dim s = Await _d.Kbo.StandAsync()
        If s.Database = "" Then
            _staat.Text = VertaalFuncties.Vt("Nog niet ingesteld: vul de database in en bewaar.")
        ElseIf s.Fout <> "" Then
            _staat.Text = s.Fout
        ElseIf Not s.Bestaat Then
            _staat.Text = VertaalFuncties.VtF($"De database {s.Database} bestaat nog niet: Volledig bestand laden maakt ze aan.")
        ElseIf Not s.Geladen Then
            _staat.Text = VertaalFuncties.VtF($"De database {s.Database} bestaat, maar er is nog niets geladen.")
        Else
            ' The load-time part appears only when GeladenOp has a value, and N0 groups the counts
            ' by thousands.
            _staat.Text = VertaalFuncties.VtF($"Geladen: extract {s.Extract} met de gegevens van {s.Gegevensdatum:dd/MM/yyyy}") &
                If(s.GeladenOp.HasValue, VertaalFuncties.VtF($" (geladen op {s.GeladenOp.Value:dd/MM/yyyy HH:mm})"), "") &
                VertaalFuncties.VtF($": {s.Ondernemingen:N0} ondernemingen, {s.Activiteiten:N0} activiteiten.")
        End If
        ' When called from inside LaadAsync, _annuleer is still set, so the finish button stays
        ' hidden until a later status read. AfwerkenAsync calls this after clearing _annuleer, so
        ' the button can reappear if the database is still interrupted.
        _afwerken.IsVisible = s.Onderbroken AndAlso _annuleer Is Nothing
        ' This note is appended to whichever status line was chosen above.
        If s.Onderbroken Then _staat.Text &= " " & VertaalFuncties.Vt("Het laden van het volledige bestand werd onderbroken nadat alles ingelezen was (de ERP werd waarschijnlijk gesloten). Klik op Laden afwerken: de ERP werkt het af zonder opnieuw in te lezen.")
    End Function

    ''' <summary>
    ''' Mirrors LaadAsync but without a file or prior save. There is no separate cancellation catch,
    ''' so stopping is reported through the general failure message.
    ''' </summary>
    Private Async Function AfwerkenAsync() As Task
        _annuleer = New System.Threading.CancellationTokenSource()
        _afwerken.IsVisible = False
        _laden.IsEnabled = False
        _stop.IsVisible = True
        ' Progress is created on the UI thread and captures its synchronization context, so
        ' reports from the worker update _melding on the UI thread.
        Dim voortgang = New Progress(Of String)(Sub(t) _melding.Text = t)
        Try
            _melding.Text = VertaalFuncties.Vt("Afwerken gestart… Laat de ERP open tot het klaar is.")
            ' The token is taken here on the UI thread, so the worker never reads the shared
            ' field, which Finally sets to Nothing.
            Dim token = _annuleer.Token
            ' Task.Run unwraps the returned Task, so the await lasts until the asynchronous finish
            ' itself completes, not only until it starts.
            Await Task.Run(Function()
                               Return _d.Kbo.AfwerkenAsync(voortgang, token)
                           End Function)
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("Afwerken lukte niet: ") & ex.Message
        Finally
            _laden.IsEnabled = _mag
            _stop.IsVisible = False
            _annuleer.Dispose()
            _annuleer = Nothing
        End Try
        ' This runs after Finally, so the status is refreshed whether finishing succeeded, failed
        ' or was stopped.
        Await ToonStandAsync()
    End Function

    Private Async Function BewaarAsync() As Task
        Try
            ' Text can be Nothing. An empty name falls back to TaltenixKbo, the same default
            ' LeesAsync shows.
            Dim database = (If(_database.Text, "")).Trim()
            If database = "" Then database = "TaltenixKbo"
            ' An empty password is passed as Nothing, which matches the "(leeg = ongewijzigd)"
            ' watermark and leaves the stored password in place.
            Dim wachtwoord = If(_wachtwoord.Text, "")
            Await _d.Kbo.BewaarInstellingenAsync(database, _login.Text,
                If(wachtwoord = "", Nothing, wachtwoord))
            Await _d.Bedrijfsinstellingen.BewaarErpWaardeAsync(Data.Kbo.SqlKbo.UrlSleutel, If(_adres.Text, "").Trim())
            ' The box is cleared after saving, so a later save without typing again sends Nothing
            ' rather than the same password.
            _wachtwoord.Text = ""
            ' The menu is refreshed so the Prospectie (KBO) entry follows the current key state.
            _d.KboActief = _d.HeeftExtensie("KBO")
            _d.MenuVernieuwen?.Invoke()
            _melding.Text = VertaalFuncties.Vt("Bewaard. Prospectie (KBO) staat in het menu onder Relaties.")
            ' Reading again updates the password watermark and the status for the new database
            ' name.
            Await LeesAsync()
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("Bewaren lukte niet: ") & ex.Message
        End Try
    End Function

    Private Async Function LaadAsync() As Task
        ' Without a top-level window there is no storage provider, so the load silently does
        ' nothing.
        Dim venster As TopLevel = TopLevel.GetTopLevel(Me)
        If venster Is Nothing Then Return
        Dim bestanden = Await venster.StorageProvider.OpenFilePickerAsync(New FilePickerOpenOptions With {
            .Title = VertaalFuncties.Vt("Volledig bestand van KBO Open Data kiezen"),
            .AllowMultiple = False,
            .FileTypeFilter = New FilePickerFileType() {
            New FilePickerFileType(VertaalFuncties.Vt("KBO Open Data (zip)")) With {.Patterns = New String() {"KboOpenData*.zip", "*.zip"}}}
        })
        If bestanden Is Nothing OrElse bestanden.Count = 0 Then Return
        Dim pad = bestanden(0).TryGetLocalPath()
        If String.IsNullOrEmpty(pad) Then Return
        ' Saving first means the load targets the database name currently on screen, or the
        ' default when the field is blank.
        Await BewaarAsync()
        ' Controls are switched to running mode before the worker starts, so a second click on
        ' Load cannot start a parallel job.
        _annuleer = New System.Threading.CancellationTokenSource()
        _afwerken.IsVisible = False
        _laden.IsEnabled = False
        _stop.IsVisible = True
        Dim voortgang = New Progress(Of String)(Sub(t) _melding.Text = t)
        Try
            _melding.Text = VertaalFuncties.Vt("Laden gestart… Laat de ERP open tot het klaar is.")
            Dim token = _annuleer.Token
            Await Task.Run(Function()
                               Return _d.Kbo.LaadVolledigAsync(pad, voortgang, token)
                           End Function)
            Await ToonStandAsync()
        Catch ex As OperationCanceledException
            _melding.Text = VertaalFuncties.Vt("Gestopt. De vorige stand blijft gelden.")
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("Laden lukte niet: ") & ex.Message
        Finally
            ' Finally always restores the buttons and disposes and clears the token source,
            ' whatever the outcome.
            _laden.IsEnabled = _mag
            _stop.IsVisible = False
            _annuleer.Dispose()
            _annuleer = Nothing
        End Try
    End Function
End Class
