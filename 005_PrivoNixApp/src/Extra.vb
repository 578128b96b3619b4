Imports System.IO
Imports Avalonia.Controls.ApplicationLifetimes
Imports PrivoNix.Afdrukken

''' <summary>Vangt fouten op die nergens anders opgevangen worden. De ERP blijft open: de fout komt in een logbestand, en een fout op de UI-thread toont één keer een venster, zodat een klik niet in stilte mislukt.</summary>
Public Module Foutvanger

    ''' <summary>
    ''' Set while a notice is queued or open and cleared only when it closes, so a burst of UI
    ''' errors gives one notice, not a stack of them.
    ''' </summary>
    Private _toont As Boolean

    Public ReadOnly Property Logbestand As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "PrivoNix", "fouten.log")
        End Get
    End Property

    ''' <summary>Haakt in op drie plaatsen: de UI-thread, achtergrond-taken en het hele programma. Alles komt in hetzelfde logbestand; enkel fouten op de UI-thread tonen een venster.</summary>
    Public Sub Koppel()
        AddHandler Avalonia.Threading.Dispatcher.UIThread.UnhandledException,
            Sub(s As Object, e As Avalonia.Threading.DispatcherUnhandledExceptionEventArgs)
                Schrijf(e.Exception, "scherm")
                ' Marking it handled stops the dispatcher from rethrowing, which is what keeps the
                ' ERP open after the error.
                e.Handled = True
                Toon(e.Exception)
            End Sub
        AddHandler TaskScheduler.UnobservedTaskException,
            Sub(s As Object, e As UnobservedTaskExceptionEventArgs)
                Schrijf(e.Exception, "achtergrond")
                ' Marked as observed, so the failed task's exception does not escalate further.
                e.SetObserved()
            End Sub
        AddHandler AppDomain.CurrentDomain.UnhandledException,
            Sub(s As Object, e As UnhandledExceptionEventArgs)
                ' This event cannot keep the process alive; it only gets logged. A non-Exception
                ' object becomes Nothing, and Schrijf then writes nothing.
                Schrijf(TryCast(e.ExceptionObject, Exception), "programma")
            End Sub
    End Sub

    ''' <summary>Schrijf de fout naar het logbestand. Geen dialoog; mislukt het schrijven, dan blijft dat stil. Is het bestand groter dan 2 MB, dan wordt het eerst gewist.</summary>
    Public Sub Schrijf(ex As Exception, waar As String)
        If ex Is Nothing Then Return
        Try
            Directory.CreateDirectory(Path.GetDirectoryName(Logbestand))
            ' Past 2 MB (2,097,152 bytes) the whole file is deleted, not trimmed, so the log
            ' restarts with this entry and older entries are lost.
            If File.Exists(Logbestand) AndAlso New FileInfo(Logbestand).Length > 2 * 1024 * 1024 Then
                File.Delete(Logbestand)
            End If
            File.AppendAllText(Logbestand, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss}  versie {Updates.Versie()}  ({waar}){Environment.NewLine}{ex}{Environment.NewLine}{Environment.NewLine}")
        Catch
            ' Loggen mag zelf nooit een fout geven (bv. op een volle schijf).
        End Try
    End Sub

    Private Sub Toon(ex As Exception)
        ' Niet twee overlappende vensters: als er al één staat, laat dat het doen.
        If _toont Then Return
        ' Without a desktop main window, as when running as a command, the error is only logged.
        Dim venster = TryCast(Avalonia.Application.Current?.ApplicationLifetime, IClassicDesktopStyleApplicationLifetime)?.MainWindow
        If venster Is Nothing Then Return
        ' Set before Post, so a second error arriving before the dialog opens is skipped too.
        _toont = True
        ' Post: de kapotte UI-handler is uitgelopen, de dialoog start op een schone dispatcherlus-iteratie.
        Avalonia.Threading.Dispatcher.UIThread.Post(
            Async Sub()
                Try
                    Await Dialoog.VraagAsync(venster, "Er liep iets mis", Vt("Dit lukte niet: ") & ex.Message & Environment.NewLine & Environment.NewLine &
                                           VtF($"De ERP blijft open; je kan verder werken. De details staan in {Logbestand} (handig om door te sturen)."), "OK")
                Catch
                Finally
                    ' Reset in Finally, so a dialog that fails to show does not block every later
                    ' notice.
                    _toont = False
                End Try
            End Sub)
    End Sub

End Module

''' <summary>De periodieke herinnering aan goedkeurders met wachtende aankoopfacturen: berekenen, versturen en loggen op één plek.</summary>
Public Module GoedkeurHerinnering

    ''' <summary>Logbestand van de verstuurde herinneringen, bij de applicatiegegevens.</summary>
    Public ReadOnly Property Logbestand As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "PrivoNix", "herinneringen.log")

    ''' <summary>Verstuur een lijst reeds berekende herinneringen. Mislukt één mail, dan houdt dat de overige niet tegen. Bij een leeg testadres gaat elke mail naar het echte adres; met een testadres gaat alles naar dat adres, met de echte ontvanger in het onderwerp.</summary>
    Public Function Verstuur(herinneringen As IEnumerable(Of Aankoop.Herinnering), testAdres As String) As List(Of (Naam As String, Verstuurd As Boolean, Detail As String))
        Dim resultaat As New List(Of (Naam As String, Verstuurd As Boolean, Detail As String))

        ' Nothing or blank counts as no test address.
        testAdres = If(testAdres, "").Trim
        For Each h In herinneringen
            ' With a test address, a recipient without an e-mail address is still sent; the
            ' subject then says "geen adres".
            Dim aan As String = If(testAdres <> "", testAdres, h.Email)
            If aan = "" Then
                resultaat.Add((h.Naam, False, "geen e-mailadres"))
            Else
                Dim mail As New MailBericht With {
                    .Aan = aan,
                    .Onderwerp = If(testAdres <> "", $"[test, voor {h.Naam} <{If(h.Email = "", "geen adres", h.Email)}>] ", "") & h.Onderwerp,
                    .Html = h.Html
                }
                Try
                    Mailprogramma.Verstuur(mail, Array.Empty(Of String)())
                    resultaat.Add((h.Naam, True, $"{h.Facturen.Count} facturen → {aan}"))
                Catch fout As Exception
                    resultaat.Add((h.Naam, False, fout.Message))
                End Try
            End If
        Next

        ' One log write after all sends, failed ones included.
        Schrijf(resultaat.Select(Function(x) $"{x.Item1}: {If(x.Item2, "", "NIET verstuurd, ")}{x.Item3}"))
        Return resultaat
    End Function

    Private Sub Schrijf(regels As IEnumerable(Of String))
        Try
            Directory.CreateDirectory(Path.GetDirectoryName(Logbestand))
            File.AppendAllLines(Logbestand, regels.Select(Function(r) $"{DateTime.Now:yyyy-MM-dd HH:mm} {r}"))
        Catch
            ' Loggen mag het versturen nooit laten mislukken.
        End Try
    End Sub

    ''' <summary>Draait de herinnering als opdracht: laadt de instellingen, kijkt of een herinnering nodig is (tenzij 'altijd'), verstuurt en noteert het tijdstip. Geeft 0 als alles lukte, anders 1.</summary>
    Public Function Opdracht(server As String, database As String, altijd As Boolean) As Integer
        Try
            Instellingen.Laad()
            If server <> "" Then Instellingen.Huidig.Server = server
            If database <> "" Then Instellingen.Huidig.Database = database
            Dim dienstverlening As New Diensten(Instellingen.Huidig)
            Dim f = dienstverlening.Aankoopfacturen
            ' Only the SQL implementation gets this user name.
            If TypeOf f Is Data.Aankoop.SqlAankoopfacturen Then DirectCast(f, Data.Aankoop.SqlAankoopfacturen).GebruikerNaam = "ERP herinnering"
            Dim nu = DateTime.Now
            ' One timestamp for both the check and the record below, so they cannot drift apart.
            If Not altijd AndAlso Not f.HerinneringNodigAsync(nu).GetAwaiter().GetResult() Then Return 0
            Dim goedkeuring = f.GoedkeurInstellingenAsync().GetAwaiter().GetResult()
            Dim herinneringen = f.HerinneringenAsync().GetAwaiter().GetResult()
            Schrijf({$"{Instellingen.Huidig.Database}: {herinneringen.Count} goedkeurder(s) met wachtende facturen" & If(goedkeuring.TestAdres <> "", $" (testadres {goedkeuring.TestAdres})", "")})
            Dim verstuurd = Verstuur(herinneringen, goedkeuring.TestAdres)
            ' Recorded even if some mails failed; those show up in the exit code.
            f.HerinneringVerstuurdAsync(nu).GetAwaiter().GetResult()
            ' A missing address is not a failure. That detail text is matched literally, so it
            ' must stay equal to the one set in Verstuur.
            Return If(verstuurd.All(Function(x) x.Item2 OrElse x.Item3 = "geen e-mailadres"), 0, 1)
        Catch fout As Exception
            ' Also covers errors loading settings or reaching the database; only the message is
            ' logged.
            Schrijf({"FOUT: " & fout.Message})
            Return 1
        End Try
    End Function

End Module
