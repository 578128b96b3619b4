Imports System.IO
Imports Velopack
Imports PrivoNix.Data

''' <summary>
''' Automatische updates met Velopack.
''' De bron waar versies vandaan komen (Velopack-releasemap, netwerkschijf of
''' URL) komt uit de omgevingsvariabele <c>TALTENIX_UPDATEBRON</c> of uit updatebron.txt
''' naast de exe.
''' </summary>
Public NotInheritable Class Updates
    ''' <summary>
    ''' This is created once and then reused. It stays Nothing while no source is configured, so
    ''' Beheer reads the source again on each call.
    ''' </summary>
    Private Shared _beheer As UpdateManager

    Private Sub New()

    End Sub

    ''' <summary>Geef de bron voor Velopack: de omgevingsvariabele
    ''' <c>TALTENIX_UPDATEBRON</c>, anders <c>updatebron.txt</c> naast de exe. Leeg = geen.</summary>
    Public Shared Function Bron() As String
        Dim env = Environment.GetEnvironmentVariable("TALTENIX_UPDATEBRON")
        ' The environment variable wins over updatebron.txt. A value of only whitespace counts
        ' as not set.
        If Not String.IsNullOrWhiteSpace(env) Then Return env.Trim()
        Try

            Dim bestand = System.IO.Path.Combine(AppContext.BaseDirectory, "updatebron.txt")
            ' The file content is trimmed, so a trailing newline is dropped. A read error
            ' counts as no source.
            If File.Exists(bestand) Then Return File.ReadAllText(bestand).Trim()
        Catch
        End Try
        Return ""
    End Function

    ''' <summary>Velopack's UpdateManager klaarmaken mits er een bron is ingesteld</summary>
    Private Shared Function Beheer() As UpdateManager
        ' Once _beheer exists, a later change to the source is not picked up.
        If _beheer Is Nothing AndAlso Bron() <> "" Then
            _beheer = New UpdateManager(Bron())
        End If
        Return _beheer
    End Function

    ''' <summary>Geef de actieve versie van deze privoNix instantie</summary>
    ''' <remarks>In ontwikkeling wordt de versie van de hoofdassembly teruggegeven</remarks>
    Public Shared Function Versie() As String
        Try
            ' Without a source, a manager on "." is used only to ask IsInstalled. Any
            ' exception falls through to the assembly version.
            Dim m = If(Beheer(), New UpdateManager("."))
            If m.IsInstalled Then
                Return m.CurrentVersion.ToString()
            End If
        Catch
        End Try
        Return Reflection.Assembly.GetEntryAssembly?.GetName().Version?.ToString(3) & VertaalFuncties.Vt(" (ontwikkeling)")
    End Function

    ' Ook de verborgen achtergrond-bijwerker logt zijn resultaat → zelfde updates.log.
    Private Shared Sub Logregel(t As String)
        Try
            Dim map = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "PrivoNix")
            Directory.CreateDirectory(map)
            File.AppendAllText(Path.Combine(map, "updates.log"),
                               $"{DateTime.Now:yyyy-MM-dd HH:mm:ss}  {t}{Environment.NewLine}")
        Catch
        End Try
    End Sub

    ''' <summary>Controleer op een nieuwe versie en, wanneer er een is, download hem.
    ''' Geeft <c>Nothing</c> in dat geval er geen is, anders een <c>UpdateInfo</c>;
    ''' gebruik die door <c>ToepassenEnHerstarten(info)</c> te draaien om het programma bij te
    ''' werken met de nieuwere versie en het opnieuw op te starten.
    ''' </summary>
    ''' <remarks>
    ''' Ontwikkeling-build (niet geïnstalleerd door Velopack) kan niet bijwerken en krijgt Nothing</remarks>
    Public Shared Async Function ZoekEnDownloadAsync() As Task(Of UpdateInfo)
        Dim m = Beheer() ' geen bron: geen update
        ' Nothing means either no update or no way to update, and the caller cannot tell
        ' which.
        If m Is Nothing OrElse Not m.IsInstalled Then Return Nothing
        ' Bron (map, UNC, http...) nu eerst bereikbaarheid van de bron controleren.
        If Not Await BereikbaarAsync(Bron(), TimeSpan.FromSeconds(4)) Then
            Logregel($"Updatebron niet bereikbaar ({Bron()}): overgeslagen.")
            Return Nothing
        End If
        ' With ConfigureAwait(False) inside Task.Run, the check and download do not resume on
        ' the caller's thread.
        Return Await Task.Run(Async Function()
                                  Dim info = Await m.CheckForUpdatesAsync().ConfigureAwait(False)
                                  ' The CType gives the lambda the return type UpdateInfo on
                                  ' both paths.
                                  If info Is Nothing Then Return CType(Nothing, UpdateInfo)
                                  Await m.DownloadUpdatesAsync(info, Nothing).ConfigureAwait(False)
                                  Return info
                              End Function)
    End Function

    ''' <summary>Is de bron bereikbaar? Een http(s)-bron telt als bereikbaar; een map
    ''' moet binnen de wachttijd gevonden worden.</summary>
    Public Shared Async Function BereikbaarAsync(bronPad As String, wachten As TimeSpan) As Task(Of Boolean)
        If String.IsNullOrWhiteSpace(bronPad) Then Return False
        ' An http(s) source is not probed here. If it cannot be reached, the error comes from
        ' CheckForUpdatesAsync instead.
        If bronPad.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse bronPad.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then Return True
        Dim controle = Task.Run(Function() Directory.Exists(bronPad))
        Dim klaar = Await Task.WhenAny(controle, Task.Delay(wachten))
        ' After a timeout the Directory.Exists task keeps running and its result is ignored. A
        ' faulted check counts as unreachable before Result is read, so Result does not throw.
        Return klaar Is controle AndAlso Not controle.IsFaulted AndAlso controle.Result
    End Function

    ''' <summary>Achtergrond-bijwerker zonder venster: zoekt, downloadt en installeert een nieuwe versie.</summary>
    Public Shared Function BijwerkenZonderVenster() As Integer
        Dim schrijfLogregel As Action(Of String) = Sub(t)
                                                       Try
                                                           Dim map = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "PrivoNix")
                                                           Directory.CreateDirectory(map)
                                                           File.AppendAllText(Path.Combine(map, "updates.log"),
                                                                              $"{DateTime.Now:yyyy-MM-dd HH:mm:ss}  {t}{Environment.NewLine}")
                                                       Catch
                                                       End Try
                                                   End Sub

        Try
            Dim m = Beheer()
            ' The exit code is 1 for no source, a development build or an error. It is 0 when
            ' already up to date or when installing.
            If m Is Nothing Then schrijfLogregel("Geen updatebron ingesteld.") : Return 1
            If Not m.IsInstalled Then schrijfLogregel("Geen geïnstalleerde ERP (ontwikkelbuild): niets bijgewerkt.") : Return 1
            Dim info = m.CheckForUpdates()
            If info Is Nothing Then schrijfLogregel($"Versie {m.CurrentVersion} is de laatste ({Bron()}).") : Return 0
            m.DownloadUpdates(info)
            schrijfLogregel($"Versie {m.CurrentVersion} naar {info.TargetFullRelease.Version}: gedownload, wordt geïnstalleerd.")
            ' Velopack ends the process here after scheduling the file replacement.
            m.ApplyUpdatesAndExit(info.TargetFullRelease) ' vervangt de bestanden en sluit af
            Return 0
        Catch ex As Exception
            schrijfLogregel("Bijwerken mislukt: " & ex.Message)
            Return 1
        End Try
    End Function

    ''' <summary>Update toepassen en programma herstarten</summary>
    Public Shared Sub ToepassenEnHerstarten(info As UpdateInfo)
        ' Beheer() is Nothing when no source is set. Skip(1) drops the exe path so only the
        ' user's arguments are passed again.
        Beheer().ApplyUpdatesAndRestart(info.TargetFullRelease,
                                        [Environment].GetCommandLineArgs().Skip(1).ToArray()) ' start dezelfde exe opnieuw, met dezelfde argumenten
    End Sub

End Class
