Imports System.Text

''' <summary>Maakt een PDF of PNG van HTML met een headless Chromium-browser (Microsoft Edge of Google Chrome) op de pc.</summary>
Public Module Chromium

    Private Const TeLang = "Het maken van de PDF duurde te lang."

    ''' <summary>Er draait steeds maar één Chromium tegelijk.</summary>
    Private ReadOnly EenTegelijk As New Threading.SemaphoreSlim(1, 1)

    ''' <summary>Pad naar msedge.exe/chrome/chromium. Leeg als niets geïnstalleerd is.</summary>
    Public Function Programma() As String

        Dim kandidaten As New List(Of String)

        Dim ProgramFilesX86 = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86)
        Dim ProgramFiles = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
        Dim LocalFiles = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        For Each programFolder In {ProgramFilesX86, ProgramFiles, LocalFiles}
            ' GetFolderPath gives an empty string where the folder does not exist, such as on
            ' Linux.
            If programFolder = "" Then Continue For
            kandidaten.Add(IO.Path.Combine({programFolder, "Microsoft", "Edge", "Application", "msedge.exe"}))
            kandidaten.Add(IO.Path.Combine({programFolder, "Google", "Chrome", "Application", "chrome.exe"}))
        Next

        ' Linux
        kandidaten.AddRange({"/usr/bin/microsoft-edge", "/usr/bin/google-chrome",
                           "/usr/bin/chromium", "/usr/bin/chromium-browser"})

        ' macOS
        kandidaten.AddRange({"/Applications/Microsoft Edge.app/Contents/MacOS/Microsoft Edge",
                            "/Applications/Google Chrome.app/Contents/MacOS/Google Chrome"})

        ' The first existing path wins. Per folder Edge comes before Chrome, and the x86
        ' program folder is checked first.
        Return If(kandidaten.FirstOrDefault(Function(p) IO.File.Exists(p)), "") ' Eerste hit
    End Function

    ''' <summary>Maakt een PDF uit <paramref name="html"/> en bewaart die in <paramref name="uit"/>.
    ''' Of alleen een foto van de eerste pagina, als <paramref name="png"/>.</summary>
    ''' <returns>Een kort foutbericht bij een probleem, anders een lege tekst.</returns>
    Public Async Function MaakAsync(html As String, uit As String, png As Boolean, Optional breedtePx As Integer = 794, Optional hoogtePx As Integer = 1123, Optional schaal As Double = 1.5) As Task(Of String)
        Dim fout = Await MaakEenKeerAsync(html, uit, png, breedtePx, hoogtePx, schaal, wachten:=25)
        ' Only a timeout gets a second try, with 45 s instead of 25. Any other message is
        ' returned as is.
        If fout = TeLang Then Return Await MaakEenKeerAsync(html, uit, png, breedtePx, hoogtePx, schaal, wachten:=45)

        Return fout
    End Function

    ''' <summary>Vult <paramref name="uit"/> uit <paramref name="html"/>. <paramref name="wachten"/> is het aantal seconden dat Chromium mag doen over het renderen.</summary>
    ''' <returns>Een kort foutbericht bij een probleem, anders een lege tekst.</returns>
    Private Async Function MaakEenKeerAsync(html As String, uit As String, png As Boolean, breedtePx As Integer, hoogtePx As Integer, schaal As Double, wachten As Integer) As Task(Of String)

        Dim chromium = Programma()
        If chromium = "" Then Return "Microsoft Edge (of Google Chrome) is niet gevonden op deze pc; die is nodig voor de eigen lay-out."

        Dim tempdir As String = IO.Path.Combine(IO.Path.GetTempPath(), "PrivoNix")
        IO.Directory.CreateDirectory(tempdir)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(uit))
        Dim inHtml = IO.Path.Combine(tempdir, $"layout-{Guid.NewGuid():N}.html")
        ' The polling loop counts any existing file at uit as output. A leftover file with a
        ' stable size would end the wait at once, so it must be gone before Chromium starts.
        If IO.File.Exists(uit) Then
            Try
                IO.File.Delete(uit)
            Catch
                Return $"{IO.Path.GetFileName(uit)} is nog open in een ander programma."
            End Try
        End If
        IO.File.WriteAllText(inHtml, html, New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False))

        ' This is taken before the Try, so Release in the Finally runs only after a successful
        ' wait, including on every early Return.
        Await EenTegelijk.WaitAsync
        ' Each run gets its own profile folder, so instances never share one profile.
        Dim gebruikersmap = IO.Path.Combine(tempdir, $"chromium-{Guid.NewGuid():N}")
        Try
            Dim procesInfo As New ProcessStartInfo(chromium) With {.UseShellExecute = False, .CreateNoWindow = True, .RedirectStandardError = True, .RedirectStandardOutput = True}
            For Each argument In {"--headless", "--disable-gpu", "--no-first-run", "--no-default-browser-check", "--disable-extensions", "--hide-scrollbars",
                                  "--user-data-dir=" & gebruikersmap}
                procesInfo.ArgumentList.Add(argument)
            Next
            ' Als root start Chromium alleen zonder sandbox.
            If Environment.UserName = "root" Then procesInfo.ArgumentList.Add("--no-sandbox")
            If png Then
                ' With the invariant culture, 1.5 stays "1.5" and does not become "1,5" under
                ' a Dutch culture.
                procesInfo.ArgumentList.Add("--force-device-scale-factor=" & schaal.ToString("0.##", Globalization.CultureInfo.InvariantCulture))
                ' Both window sides are at least 50 px.
                procesInfo.ArgumentList.Add($"--window-size={Math.Max(50, breedtePx)},{Math.Max(50, hoogtePx)}")
                procesInfo.ArgumentList.Add("--screenshot=" & uit)
            Else
                procesInfo.ArgumentList.Add("--no-pdf-header-footer")
                procesInfo.ArgumentList.Add("--print-to-pdf=" & uit)
            End If
            procesInfo.ArgumentList.Add(New Uri(inHtml).AbsoluteUri)
            Using proces = Process.Start(procesInfo)
                Dim fouten = proces.StandardError.ReadToEndAsync ' stdout/err moet gelezen worden, of de buffer loopt vol en het proces blokkeert.
                proces.StandardOutput.ReadToEndAsync ' fire and forget
                Dim uiterlijk = DateTime.Now.AddSeconds(wachten)
                Dim vorigeGrootte As Long = -1
                Do
                    Await Task.Delay(150)

                    ' Stabiele grootte en is het proces (of zijn stderr) klaar? Dan is het bestand af.
                    Dim grootte As Long
                    If IO.File.Exists(uit) Then
                        Try
                            grootte = New IO.FileInfo(uit).Length
                        Catch
                            grootte = -1
                        End Try
                        ' The file counts as done only when its size is above zero, unchanged
                        ' across two polls 150 ms apart, and the process or its stderr has
                        ' finished. A read error sets the size to -1, which restarts the
                        ' comparison.
                        If grootte > 0 AndAlso grootte = vorigeGrootte AndAlso (proces.HasExited OrElse fouten.IsCompleted) Then Exit Do
                        vorigeGrootte = grootte

                    ElseIf proces.HasExited AndAlso fouten.IsCompleted AndAlso DateTime.Now > uiterlijk.AddSeconds(15 - wachten) Then
                        ' Een stilgevallen proces zonder geschreven bestand? Dan staat de reden in stderr.
                        Return "Het maken van de PDF lukte niet. " & (Await fouten).Trim
                    End If

                    If DateTime.Now > uiterlijk Then
                        Try
                            ' Kill(True) also ends the child processes.
                            If Not proces.HasExited Then proces.Kill(True)
                        Catch
                        End Try
                        Return TeLang
                    End If
                Loop
            End Using
            Return ""
        Finally
            EenTegelijk.Release()
            Try
                IO.File.Delete(inHtml)
            Catch
            End Try
            Try
                For Each dir As String In IO.Directory.GetDirectories(tempdir, "chromium-*")
                    Try
                        ' Other profile folders younger than five minutes may belong to a
                        ' Chromium still running elsewhere, so they stay. This run's own
                        ' folder is always removed.
                        If dir <> gebruikersmap AndAlso IO.Directory.GetCreationTime(dir) >= DateTime.Now.AddMinutes(-5) Then Continue For ' Mogelijke tegenwerkers.
                        IO.Directory.Delete(dir, True)
                    Catch
                    End Try
                Next
            Catch
            End Try
        End Try
    End Function

End Module
