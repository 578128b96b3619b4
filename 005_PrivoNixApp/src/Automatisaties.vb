' Runs the PrivoNix automation rounds, either repeatedly inside the running app on a one-minute
' dispatcher timer or once from the command line for a scheduled task. A round runs the Uitvoerder
' built from the Diensten first, then WeergaveExport, EigenKnopUitvoeren and ImportUitvoeren, in
' that order, and joins their non-empty messages with " · ". In the app, the result and its time
' are kept in Laatste and LaatsteTijd, and _bezig keeps two rounds from overlapping. The
' command-line path instead returns an exit code and appends a line to a log file. InTaakplanner
' registers that command-line call with schtasks to run every five minutes.
Imports Avalonia.Threading
Imports System.IO
Imports PrivoNix.Automatisatie
Imports PrivoNix.Data.Automatisatie
Imports PrivoNix.Relaties

Public Module Automatisaties

    Private _timer As DispatcherTimer
    ''' <summary>
    ''' True while RondeAsync is running; a tick that arrives during a slow round gets an "already
    ''' running" result instead of starting a second round.
    ''' </summary>
    Private _bezig As Boolean
    ''' <summary>
    ''' The log lives in the user's ApplicationData folder, in a PrivoNix subfolder; only Opdracht
    ''' writes to it.
    ''' </summary>
    Private _Logbestand As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "PrivoNix", "automatisaties.log")
    Private _Laatste As AutoRonde
    Private _LaatsteTijd As DateTime?

    Public Property Laatste As AutoRonde
        Get
            Return _Laatste
        End Get
        Set(value As AutoRonde)
            _Laatste = value
        End Set
    End Property

    Public Property LaatsteTijd As DateTime?
        Get
            Return _LaatsteTijd
        End Get
        Set(value As DateTime?)
            _LaatsteTijd = value
        End Set
    End Property

    ''' <summary>
    ''' Stopzetten runs first so that calling Start again never leaves two timers firing. Nothing
    ''' starts unless the setting is on and an automation service exists. The timer's first tick
    ''' comes only after a minute, so one round is also posted at background priority to run soon
    ''' after start.
    ''' </summary>
    Public Sub Start(d As Diensten)
        Stopzetten()
        If Instellingen.Huidig.AutomatisatiesUitvoeren AndAlso d?.Automatisatie IsNot Nothing Then
            _timer = New DispatcherTimer With {.Interval = TimeSpan.FromMinutes(1)}
            AddHandler _timer.Tick, Async Sub(s, e) Await RondeAsync(d)
            _timer.Start()

            Avalonia.Threading.Dispatcher.UIThread.Post(
                Async Sub() Await RondeAsync(d), Avalonia.Threading.DispatcherPriority.Background)
        End If
    End Sub

    ''' <summary>
    ''' Stops later ticks only; a round that is already running carries on to the end.
    ''' </summary>
    Public Sub Stopzetten()
        If _timer IsNot Nothing Then _timer.Stop()
        _timer = Nothing
    End Sub

    ''' <summary>
    ''' Wraps the app services as delegates for Uitvoerder. The mail delegate returns an empty
    ''' string on success, or otherwise a message for the user. Slack stays Nothing without a Slack
    ''' service; an empty channel goes to the webhook, and any other channel is posted to by name.
    ''' </summary>
    Private Function MaakUitvoerder(d As Diensten) As Uitvoerder
        Dim slackDienst As ISlack = d.Slack
        Dim aut As IAutomatisatie = d.Automatisatie

        Dim mailen As Func(Of Afdrukken.MailBericht, String) =
            Function(m)
                If Not Mailprogramma.KanDirectVersturen() Then Return "Op deze pc kan het ERP niet zelf mailen (Outlook)."
                Mailprogramma.Verstuur(m, m.ExtraBijlagen)
                Return ""
            End Function
        Dim vertaalHtml As Func(Of String, String) = AddressOf Mailprogramma.NaarHtml

        Dim uitvoerDiensten As New AutoDiensten With {.Orderbevestigingen = d.Orderbevestigingen, .Werkvoorbereidingen = d.Werkvoorbereidingen, .Onderhoud = d.Onderhoud,
            .Slack = If(slackDienst Is Nothing, Nothing,
                        Function(kanaal As String, tekst As String) If(kanaal = "", slackDienst.WebhookAsync(tekst), slackDienst.PostAsync(kanaal, tekst)))}
        Return New Uitvoerder(aut, mailen, vertaalHtml, uitvoerDiensten)
    End Function

    Public ReadOnly Property Logbestand As String
        Get
            Return _Logbestand
        End Get
    End Property

    ''' <summary>
    ''' Command-line entry point; a non-empty server or database overrides the loaded settings. Each
    ''' async round is blocked on in turn. The exit code becomes 1 on Uitvoerder errors, on
    ''' "mislukt" or "fout" in a later message, or on any exception. For example, "2 orders" plus
    ''' "export ok" gives "2 orders · export ok".
    ''' </summary>
    Public Function Opdracht(server As String, database As String) As Integer
        Dim melding As String
        Dim exitCode As Integer = 0
        Try
            Instellingen.Laad()
            If server <> "" Then Instellingen.Huidig.Server = server
            If database <> "" Then Instellingen.Huidig.Database = database
            Dim d = New Diensten(Instellingen.Huidig)
            Dim AutoUitvoerder = MaakUitvoerder(d)
            Dim ronde = AutoUitvoerder.RondeAsync().GetAwaiter().GetResult()
            melding = ronde.Melding
            If ronde.Fouten > 0 Then exitCode = 1
            Dim demoronde = WeergaveExport.RondeAsync(d).GetAwaiter().GetResult()
            If demoronde <> "" Then melding = If(melding <> "", $"{melding} · ", "") & demoronde
            If demoronde.Contains("mislukt") Then exitCode = 1
            Dim eigenrondes = EigenKnopUitvoeren.RondeAsync(d).GetAwaiter().GetResult()
            If eigenrondes <> "" Then melding = If(melding <> "", $"{melding} · ", "") & eigenrondes
            If eigenrondes.Contains("fout") Then exitCode = 1
            Dim importronde = ImportUitvoeren.RondeAsync(d).GetAwaiter().GetResult()
            If importronde <> "" Then melding = If(melding <> "", $"{melding} · ", "") & importronde
            If importronde.Contains("fout") Then exitCode = 1
        Catch ex As Exception
            melding = "FOUT: " & ex.Message
            exitCode = 1
        End Try
        ' Any failure while writing the log is swallowed, so the exit code is still returned.
        Try
            Directory.CreateDirectory(Path.GetDirectoryName(Automatisaties.Logbestand))
            File.AppendAllLines(Automatisaties.Logbestand, {$"{DateTime.Now:yyyy-MM-dd HH:mm} {Instellingen.Huidig.Database}: {melding}"})
        Catch
        End Try
        Return exitCode
    End Function

    Public Function TaakplannerArgumenten() As String
        ' Met een profiel volstaat --profiel, anders gaan server en database mee via --server/--db.
        Return "--automatisaties " & If(Instellingen.Profiel <> "",
            $"--profiel ""{Instellingen.Profiel}""",
            $"--server ""{Instellingen.Huidig.Server}"" --db ""{Instellingen.Huidig.Database}""")
    End Function

    Public Function InTaakplanner() As String
        ' Geeft een lege string bij succes, anders de melding voor de gebruiker.
        Dim taak As String = $"PRIVONIX automatisaties ({Instellingen.Huidig.Database})"
        ' /F overwrites an existing task, and /SC MINUTE /MO 5 sets a five-minute interval. The
        ' database name in the task name gives each database its own task. ArgumentList passes
        ' each argument separately, so the /TR value keeps its inner quotes.
        Dim start As New ProcessStartInfo("schtasks.exe") With {.UseShellExecute = False, .CreateNoWindow = True, .RedirectStandardError = True, .RedirectStandardOutput = True}
        For Each arg In {"/Create", "/F", "/SC", "MINUTE", "/MO", "5", "/TN", taak,
            "/TR", $"""{Environment.ProcessPath}"" {TaakplannerArgumenten()}"}
            start.ArgumentList.Add(arg)
        Next
        Using pr = Process.Start(start)
            ' When schtasks fails, its error output becomes the message; if that output is blank,
            ' a translated text with the exit code is used.
            Dim schtasksFout = pr.StandardError.ReadToEnd()
            pr.WaitForExit(30000)
            Return If(pr.ExitCode = 0, "",
                    If(schtasksFout.Trim() <> "", schtasksFout.Trim(),
                    VertaalFuncties.VtF($"schtasks gaf code {pr.ExitCode}")))
        End Using
    End Function

    ''' <summary>
    ''' The same "already running" message also comes back when d or its automation service is
    ''' missing. The Finally block resets _bezig even when a step throws. Laatste is set before the
    ''' later steps run, so after an exception it holds a partial result.
    ''' </summary>
    Public Async Function RondeAsync(d As Diensten) As Task(Of AutoRonde)
        If _bezig OrElse d?.Automatisatie Is Nothing Then Return New AutoRonde With {.Melding = "Er loopt al een ronde."}
        _bezig = True
        Try
            Laatste = Await MaakUitvoerder(d).RondeAsync()

            Dim demoronde As String = Await WeergaveExport.RondeAsync(d)
            If demoronde <> "" Then Laatste.Melding = If(Laatste.Melding <> "", Laatste.Melding & " · ", "") & demoronde

            Dim eigenrondes As String = Await EigenKnopUitvoeren.RondeAsync(d)
            If eigenrondes <> "" Then Laatste.Melding = If(Laatste.Melding <> "", Laatste.Melding & " · ", "") & eigenrondes

            Dim importronde As String = Await ImportUitvoeren.RondeAsync(d)
            If importronde <> "" Then Laatste.Melding = If(Laatste.Melding <> "", Laatste.Melding & " · ", "") & importronde

            ' Set only when every step has finished without an exception.
            LaatsteTijd = DateTime.Now
            Return Laatste
        Finally
            _bezig = False
        End Try
    End Function
End Module
